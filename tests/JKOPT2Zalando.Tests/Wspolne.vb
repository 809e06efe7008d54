Imports System.IO
Imports Npgsql
Imports JK_Bibliotekax_4.Module_LOG

''' <summary>
''' The database stand-in with the program's default connection settings, and the program's log.
''' </summary>
Module Wspolne

    Function Sql(Polecenie As String) As Object
        Using Polaczenie As New NpgsqlConnection("Host=localhost;Database=jkopt2zalando;Username=jk;Password=jk")
            Polaczenie.Open()
            Using Komenda As New NpgsqlCommand(Polecenie, Polaczenie)
                Return Komenda.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' A product NK{Id} with price numbers 4 and 5 (12.50 and 15) and its quantity in a warehouse.
    ''' </summary>
    Sub Towar(Id As Integer, Ilosc As Integer, Optional Magazyn As Integer = 1, Optional NieAktywny As Integer = 0)
        Sql("INSERT INTO cdn.towary VALUES (" & Id & ", 'T" & Id & "', 'NK" & Id & "', '590000000000" & Id & "', 'Towar " & Id & "', " & NieAktywny & ");" &
            "INSERT INTO cdn.twrceny VALUES (" & Id & ", 4, 15), (" & Id & ", 5, 12.5);" &
            "INSERT INTO cdn.traselem VALUES (" & Id & ", " & Magazyn & ", " & Ilosc & ")")
    End Sub

    Function Log() As String
        Using Strumien As New FileStream(CType(writeFileLOG.BaseStream, FileStream).Name, FileMode.Open, FileAccess.Read, FileShare.ReadWrite),
              Czytnik As New StreamReader(Strumien)
            Return Czytnik.ReadToEnd()
        End Using
    End Function

End Module
