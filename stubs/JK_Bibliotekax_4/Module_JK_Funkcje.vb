' Stand-in for the maker's library JK_Bibliotekax_4: text helpers.
Imports System.Text

Public Module Module_JK_Funkcje

    ''' <summary>
    ''' The text ending in Znak.
    ''' </summary>
    Public Function JK_LastChar(Tekst As String, Znak As String) As String
        Return IIf(Tekst.EndsWith(Znak), Tekst, Tekst & Znak)
    End Function

    ''' <summary>
    ''' The text passed through Windows-1250 into UTF-8: characters that Windows-1250 lacks become "?".
    ''' </summary>
    Public Function JK_Konwertuj_Tekst_WIN_UTF8(Tekst As String) As String
        Dim Win1250 As Encoding = Encoding.GetEncoding(1250)
        Return Encoding.UTF8.GetString(Encoding.Convert(Win1250, Encoding.UTF8, Win1250.GetBytes(Tekst)))
    End Function

End Module
