' Stand-in for a form of the maker's library JK_Bibliotekax_4 that Form1 imports and does not call.
Public Class Form_Wybor
    Inherits Form
End Class
