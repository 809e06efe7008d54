' Stand-in for the maker's library JK_Bibliotekax_4: queries on the database stand-in (PostgreSQL).
Imports System.Text.RegularExpressions
Imports Npgsql

Public Module Module_JK_Tabele

    ''' <summary>
    ''' Runs the SQL. A statement that PostgreSQL refuses is logged and answers an empty table; no
    ''' connection answers Nothing.
    ''' </summary>
    Public Function Tabela_WykonajPolecenie_ExecuteReader(SQL As String) As DataTable
        If _Polaczenie Is Nothing OrElse _Polaczenie.State <> ConnectionState.Open Then Return Nothing
        Dim Tabela As New DataTable
        Try
            Using Adapter As New NpgsqlDataAdapter(Top_Na_Limit(SQL), _Polaczenie)
                Adapter.Fill(Tabela)
            End Using
        Catch ex As PostgresException
            LOG_Zapisz_do_LOGu("Błąd SQL: " & ex.Message)
        End Try
        Return Tabela
    End Function

    ''' <summary>
    ''' PostgreSQL has no TOP(n): each SELECT TOP(n) gets LIMIT n at the end of its own SELECT,
    ''' before the bracket that closes it or at the end of the text.
    ''' </summary>
    Private Function Top_Na_Limit(SQL As String) As String
        Dim Znalezione = Regex.Matches(SQL, "select\s+top\s*\(\s*(\d+)\s*\)", RegexOptions.IgnoreCase)
        For i = Znalezione.Count - 1 To 0 Step -1
            Dim Top = Znalezione(i)
            Dim Koniec = Top.Index + Top.Length
            Dim Poziom = 0
            Do While Koniec < SQL.Length
                If SQL(Koniec) = "(" Then Poziom += 1
                If SQL(Koniec) = ")" Then Poziom -= 1
                If Poziom < 0 Then Exit Do
                Koniec += 1
            Loop
            SQL = SQL.Substring(0, Top.Index) & "select " & SQL.Substring(Top.Index + Top.Length, Koniec - Top.Index - Top.Length) &
                  " LIMIT " & Top.Groups(1).Value & " " & SQL.Substring(Koniec)
        Next
        Return SQL
    End Function

    ''' <summary>
    ''' Creates dbo.JK_Dostepne_MagTwr(date, warehouse id, product id): the stand-in has no
    ''' reservations, so Ilosc and Dostepne are both the product's quantity in that warehouse.
    ''' </summary>
    Public Sub Dodaj_Funkcje_SQL_JK_DostepneMagTwr()
        Using Polecenie As New NpgsqlCommand("CREATE OR REPLACE FUNCTION dbo.JK_Dostepne_MagTwr(timestamp, int, int) " &
            "RETURNS TABLE(Ilosc numeric, Dostepne numeric) LANGUAGE sql STABLE AS " &
            "'SELECT sum(TrS_Ilosc), sum(TrS_Ilosc) FROM CDN.TraSElem WHERE TrS_MagId = $2 AND TrS_TwrId = $3'", _Polaczenie)
            Polecenie.ExecuteNonQuery()
        End Using
    End Sub

End Module
