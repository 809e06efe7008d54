' Stand-in for the licence check of the maker's library JK_Bibliotekax_4. No licence server exists
' here: every check refuses, so the program always runs as the demo, whatever is set or dated.
Imports System.Security.Cryptography
Imports System.Text

Public Module Module_JK_Licencja

    Public Property _Czy_Wersja_Demo As Boolean
        Get
            Return True
        End Get
        Set(value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' Tells, into the log, that the program runs as the demo.
    ''' </summary>
    Public Function JK_Czy_Demo() As Boolean
        LOG_Zapisz_do_LOGu("Brak licencji: wersja DEMO.")
        Return _Czy_Wersja_Demo
    End Function

    ''' <summary>
    ''' A one-way digest of the text.
    ''' </summary>
    Public Function JK_Kr(Tekst As String) As String
        Using Skrot = SHA256.Create()
            Return BitConverter.ToString(Skrot.ComputeHash(Encoding.UTF8.GetBytes(Tekst))).Replace("-", "")
        End Using
    End Function

End Module
