Imports Npgsql

''' <summary>
''' Commands on the database stand-in, with the program's default connection settings.
''' </summary>
Module Baza

    Function Sql(Polecenie As String) As Object
        Using Polaczenie As New NpgsqlConnection("Host=localhost;Database=jkopt2zalando;Username=jk;Password=jk")
            Polaczenie.Open()
            Using Komenda As New NpgsqlCommand(Polecenie, Polaczenie)
                Return Komenda.ExecuteScalar()
            End Using
        End Using
    End Function

End Module
