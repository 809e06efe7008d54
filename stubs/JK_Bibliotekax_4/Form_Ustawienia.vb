' Stand-in for the settings dialog of the maker's library JK_Bibliotekax_4: every registered
' parameter with its value, saved to the registry on OK.
Public Class Form_Ustawienia
    Inherits Form

    Private Tabela As New TableLayoutPanel With {.Dock = DockStyle.Fill, .AutoScroll = True, .ColumnCount = 2}

    Public Sub New()
        Text = "Ustawienia"
        ClientSize = New Size(640, 480)
        For Each Parametr In MyApp_Par.Concat(MyApp_Par_Dodatkowe)
            Dim Pole As Control = New TextBox
            If Parametr.Dozwolone IsNot Nothing Then
                Pole = New ComboBox
                CType(Pole, ComboBox).Items.AddRange(Parametr.Dozwolone)
            End If
            Pole.Name = Parametr.Nazwa
            Pole.Text = Rejestr_Odczytaj(Parametr.Nazwa)
            Pole.Width = 300
            Tabela.Controls.Add(New Label With {.Text = Parametr.Nazwa, .AutoSize = True})
            Tabela.Controls.Add(Pole)
        Next
        Dim OK As New Button With {.Text = "OK", .Dock = DockStyle.Bottom}
        AddHandler OK.Click, AddressOf Zapisz
        Controls.AddRange({Tabela, OK})
        AcceptButton = OK
    End Sub

    Private Sub Zapisz(sender As Object, e As EventArgs)
        For Each Pole As Control In Tabela.Controls
            If Not TypeOf Pole Is Label Then Rejestr_Zapisz(Pole.Name, Pole.Text)
        Next
        DialogResult = DialogResult.OK
    End Sub

End Class
