' Stand-in for the maker's library JK_Bibliotekax_4: the program's settings in the registry
' (under Mono in ~/.mono/registry).
Imports Microsoft.Win32

Public Module JK_Rejestry

    Private ReadOnly _Klucz As String = "Software\JK\" & Application.ProductName

    Private Function Klucz() As RegistryKey
        Return Registry.CurrentUser.CreateSubKey(_Klucz)
    End Function

    Public Sub Rejestr_Zapisz(Nazwa As String, Wartosc As Object)
        Using k = Klucz()
            k.SetValue(Nazwa, Wartosc.ToString)
        End Using
    End Sub

    ''' <summary>
    ''' A missing key reads as "".
    ''' </summary>
    Public Function Rejestr_Odczytaj(Nazwa As String) As String
        Using k = Klucz()
            Return k.GetValue(Nazwa, "").ToString
        End Using
    End Function

    Public Function Rejestr_Czy_jest(Nazwa As String) As Boolean
        Using k = Klucz()
            Return k.GetValue(Nazwa) IsNot Nothing
        End Using
    End Function

End Module
