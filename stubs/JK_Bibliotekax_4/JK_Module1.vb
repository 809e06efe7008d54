' Stand-in for the maker's library JK_Bibliotekax_4: the parameter lists and the database connection
' (PostgreSQL here, in place of the accounting system's SQL Server).
Imports Npgsql

Public Module JK_Module1

    Public _Wspolpraca_Z_Optima As Boolean
    Public _Sprawdzac_Wersje As Boolean
    Friend _Polaczenie As NpgsqlConnection

    ''' <summary>
    ''' The library's own parameters: the database connection and the settings of the timed export.
    ''' </summary>
    Public MyApp_Par As Lista_Parametrow = Parametry_Biblioteki()
    ''' <summary>
    ''' The program's own parameters.
    ''' </summary>
    Public MyApp_Par_Dodatkowe As New Lista_Parametrow

    Private Function Parametry_Biblioteki() As Lista_Parametrow
        Dim Lista As New Lista_Parametrow
        Lista.AddNew("Serwer SQL", "localhost")
        Lista.AddNew("Baza danych SQL", "jkopt2zalando")
        Lista.AddNew("Użytkownik SQL", "jk")
        Lista.AddNew("Hasło SQL", "jk")
        Lista.AddNew("Katalog LOG na dysku", "c:\JK_OPT2Zalando\LOG")
        Lista.AddNew("Katalog na dysku", "c:\JK_OPT2Zalando\XML")
        Lista.AddNew("Katalog wysłanych na dysku", "c:\JK_OPT2Zalando\XML\Wyslane")
        Lista.AddNew("Adres FTP", "ftp://localhost:2121/")
        Lista.AddNew("Użytkownik FTP", "jk")
        Lista.AddNew("Hasło FTP", "jk")
        Lista.AddNew("FTP active <Tak/Nie>", "Nie", "", {"Tak", "Nie"})
        Lista.AddNew("FTP Timeout (ms)", "10000")
        Lista.AddNew("Kod rrupy do wysyłki", "")
        Lista.AddNew("Kod magazynu do wysyłki", "MAGAZYN")
        Lista.AddNew("Numer ceny brutto", "2")
        Lista.AddNew("Numer ceny netto", "1")
        Lista.AddNew("Nazwa pliku wynikowego <1- stała / 2 - stała + datetime>", "2", "", {"1", "2"})
        Return Lista
    End Function

    ''' <summary>
    ''' Opens the database from the saved connection settings and sets Formularz.Tag True. When it
    ''' can't, it says why and, with Pytaj, opens the settings once and tries again; then Tag is False.
    ''' _Bazy names the maker's databases; the stand-in has one.
    ''' </summary>
    Public Sub Ustal_Connection(Formularz As Form, _Bazy As String, Pytaj As Boolean)
        Do
            Try
                If _Polaczenie IsNot Nothing Then _Polaczenie.Dispose()
                _Polaczenie = New NpgsqlConnection(New NpgsqlConnectionStringBuilder With {
                    .Host = Rejestr_Odczytaj("Serwer SQL"), .Database = Rejestr_Odczytaj("Baza danych SQL"),
                    .Username = Rejestr_Odczytaj("Użytkownik SQL"), .Password = Rejestr_Odczytaj("Hasło SQL")}.ConnectionString)
                _Polaczenie.Open()
                Formularz.Tag = True
                Exit Sub
            Catch ex As Exception
                LOG_Zapisz_do_LOGu("Brak połączenia z bazą danych: " & ex.Message)
                If Not Pytaj Then Exit Do
                MessageBox.Show("Brak połączenia z bazą danych: " & ex.Message, Formularz.Text)
                Pytaj = False
                Call New Form_Ustawienia().ShowDialog()
            End Try
        Loop
        Formularz.Tag = False
    End Sub

    ''' <summary>
    ''' Lets the window catch up.
    ''' </summary>
    Public Sub oo()
        Application.DoEvents()
    End Sub

End Module
