' Stand-in for the Zalando merchants' import API, on 127.0.0.1 (HttpListener). It checks the login
' in the path and the x-api-key header, validates the CSV feed, and stores accepted uploads in a folder.
' Start: mono ZalandoApi.exe <port> <login> <api key> <folder>
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

Module ZalandoApi

    Const Naglowek As String = "store;ean;price;retail_price;quantity;product_number;product_name;article_number;article_color;article_size;store_article_location"

    Sub Main(args As String())
        Dim Serwer As New HttpListener
        Serwer.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        Serwer.Start()
        Do
            Dim Kontekst = Serwer.GetContext()
            Dim Zapytanie = Kontekst.Request
            Dim Sciezka = Zapytanie.Url.AbsolutePath.Trim("/"c).Split("/"c)
            Dim Tresc = New StreamReader(Zapytanie.InputStream, Encoding.UTF8).ReadToEnd()
            Dim Odpowiedz As String
            Kontekst.Response.StatusCode = 200
            If Zapytanie.HttpMethod <> "PUT" OrElse Sciezka.Length <> 2 Then
                Kontekst.Response.StatusCode = 404
                Odpowiedz = "{""message"":""Not Found""}"
            ElseIf Sciezka(0) <> args(1) OrElse Zapytanie.Headers("x-api-key") <> args(2) Then
                Kontekst.Response.StatusCode = 403
                Odpowiedz = "{""message"":""Forbidden""}"
            ElseIf Sciezka(1) = "validate" Then
                Dim Bledy = Sprawdz(Tresc)
                Odpowiedz = "{""result"":""" & IIf(Bledy.Count = 0, "Success", "Failure") & """,""warnings"":[],""errors"":[" &
                            String.Join(",", Bledy.Select(Function(b) """" & b & """")) & "]}"
            Else
                File.WriteAllText(Path.Combine(args(3), Path.GetFileName(Uri.UnescapeDataString(Sciezka(1)))), Tresc)
                Odpowiedz = "{""message"":""Uploaded""}"
            End If
            Console.WriteLine(Zapytanie.HttpMethod & " " & Zapytanie.Url.AbsolutePath & " " & Kontekst.Response.StatusCode & " " & Odpowiedz)
            Dim Bajty = Encoding.UTF8.GetBytes(Odpowiedz)
            Kontekst.Response.ContentType = "application/json"
            Kontekst.Response.OutputStream.Write(Bajty, 0, Bajty.Length)
            Kontekst.Response.Close()
        Loop
    End Sub

    ''' <summary>
    ''' Every fault of the feed with its line: the header, 11 fields a line, store and quantity whole
    ''' numbers, prices numbers with a point, ean not empty.
    ''' </summary>
    Function Sprawdz(Csv As String) As List(Of String)
        Dim Bledy As New List(Of String)
        Dim Linie = Csv.Split({vbCrLf, vbLf}, StringSplitOptions.None)
        If Linie(0) <> Naglowek Then Bledy.Add("line 1: wrong header")
        For n = 1 To Linie.Length - 1
            If Linie(n) = "" Then Continue For
            Dim Pola = Regex.Split(Linie(n), ";(?=(?:[^""]*""[^""]*"")*[^""]*$)")
            Dim Linia = "line " & n + 1 & ": "
            If Pola.Length <> 11 Then
                Bledy.Add(Linia & Pola.Length & " fields, 11 expected")
                Continue For
            End If
            If Not Regex.IsMatch(Pola(0), "^\d+$") Then Bledy.Add(Linia & "store is not a whole number")
            If Pola(1).Trim = "" Then Bledy.Add(Linia & "ean is empty")
            If Not Regex.IsMatch(Pola(2), "^\d+(\.\d+)?$") Then Bledy.Add(Linia & "price is not a number")
            If Not Regex.IsMatch(Pola(3), "^\d+(\.\d+)?$") Then Bledy.Add(Linia & "retail_price is not a number")
            If Not Regex.IsMatch(Pola(4), "^\d+$") Then Bledy.Add(Linia & "quantity is not a whole number")
        Next
        Return Bledy
    End Function

End Module
