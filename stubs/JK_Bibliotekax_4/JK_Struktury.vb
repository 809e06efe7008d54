' Stand-in for the maker's library JK_Bibliotekax_4: the lists of the program's parameters.
Public Module JK_Struktury

    Public Class Parametr
        Public Nazwa As String
        Public Domyslna As String
        Public Opis As String
        Public Dozwolone As String()
    End Class

    Public Class Lista_Parametrow
        Inherits List(Of Parametr)

        ''' <summary>
        ''' Registers a parameter once and writes its default into the registry where the key is missing.
        ''' </summary>
        Public Sub AddNew(Nazwa As String, Domyslna As String, Optional Opis As String = "", Optional Dozwolone As String() = Nothing)
            If Exists(Function(p) p.Nazwa = Nazwa) Then Exit Sub
            Add(New Parametr With {.Nazwa = Nazwa, .Domyslna = Domyslna, .Opis = Opis, .Dozwolone = Dozwolone})
            If Not Rejestr_Czy_jest(Nazwa) Then Rejestr_Zapisz(Nazwa, Domyslna)
        End Sub
    End Class

End Module
