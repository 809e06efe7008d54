Imports Microsoft.Win32
Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.JK_Rejestry
Imports JK_OPT2Zalando

''' <summary>
''' What the window does itself: settings, interval, automatic export, tray and autostart.
''' </summary>
Public Class OknoTests

    <Fact>
    Sub Ustawienia_pokazuja_parametry_i_zapisuja_je_na_nastepny_start()
        ' The old login is saved before any window exists, so the dialog must show it.
        Rejestr_Zapisz("Login", "stary")
        Using Okno As New Form1
            Okno.Show()
            Dim Lista As New List(Of String)
            Dim Dialog As New Timer With {.Interval = 200, .Enabled = True}
            AddHandler Dialog.Tick,
                Sub()
                    Dim Ustawienia = Application.OpenForms.OfType(Of Form_Ustawienia).FirstOrDefault()
                    If Ustawienia Is Nothing Then Exit Sub
                    ' The timer stops first so that later ticks do not touch the dialog again.
                    Dialog.Stop()
                    ' Controls.Find with searchAllChildren True looks into the dialog's table,
                    ' where each field is named after its parameter.
                    Lista.AddRange({Ustawienia.Controls.Find("Serwer SQL", True)(0).Text, Ustawienia.Controls.Find("Login", True)(0).Text})
                    ' The zero-quantity parameter has allowed values, so its field is a ComboBox
                    ' whose items are expected to be Tak and Nie.
                    Dim Zerowe = CType(Ustawienia.Controls.Find("Wysyłaj towary z ilością zero <Tak/Nie>", True)(0), ComboBox)
                    Lista.AddRange(Zerowe.Items.Cast(Of String))
                    Ustawienia.Controls.Find("Login", True)(0).Text = "nowy"
                    Ustawienia.AcceptButton.PerformClick()
                End Sub
            Okno.TSMI_Ustawienia.PerformClick()
            Assert.Equal({"localhost", "stary", "Tak", "Nie"}, Lista)
        End Using
        ' A second window must read the login saved by the first window's dialog.
        Using Okno As New Form1
            Okno.Show()
            Assert.Equal("nowy", Okno._login)
        End Using
    End Sub

    <Fact>
    Sub Interwal_i_eksport_automatyczny_sa_zapisywane()
        ' Stored as "0" before the window opens, so the timer is expected to be off from the
        ' start.
        Rejestr_Zapisz("Automat", "0")
        Using Okno As New Form1
            Okno.Show()
            Assert.False(Okno.Timer1.Enabled)
            ' Changing the value must save Interwal and update the label at once, without any
            ' other step.
            Okno.NumericUpDown1.Value = 15
            Assert.Equal("15", Rejestr_Odczytaj("Interwal"))
            Assert.Equal("Kojejny eksport za 15 min.", Okno.Label_kolejne.Text)
            ' Ticking the box must store "1" and enable both GroupBox1 and Timer1; unticking must
            ' reverse all three.
            Okno.CheckBox_Automat.Checked = True
            Assert.Equal("1", Rejestr_Odczytaj("Automat"))
            Assert.True(Okno.GroupBox1.Enabled And Okno.Timer1.Enabled)
            Okno.CheckBox_Automat.Checked = False
            Assert.Equal("0", Rejestr_Odczytaj("Automat"))
            Assert.False(Okno.GroupBox1.Enabled Or Okno.Timer1.Enabled)
        End Using
    End Sub

    <Fact>
    Sub Zminimalizowane_okno_znika_z_paska_a_ikona_je_przywraca()
        Using Okno As New Form1
            Okno.Show()
            ' Minimized again until the window manager, which may not hold the new window yet, takes it.
            Czekaj_na(Function()
                          Okno.WindowState = FormWindowState.Minimized
                          Return Not Okno.ShowInTaskbar
                      End Function)
            ' The handler is private, so it is invoked through reflection with a left-button
            ' double-click.
            Okno.GetType().GetMethod("NotifyIcon1_MouseDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
                Invoke(Okno, {Okno.NotifyIcon1, New MouseEventArgs(MouseButtons.Left, 2, 0, 0, 0)})
            ' Restoring must put the window back in the taskbar and in the Normal state.
            Czekaj_na(Function() Okno.ShowInTaskbar And Okno.WindowState = FormWindowState.Normal)
        End Using
    End Sub

    ''' <summary>
    ''' Lets the window and the window manager work until the condition holds, 5 s at most.
    ''' </summary>
    Private Shared Sub Czekaj_na(Warunek As Func(Of Boolean))
        ' The deadline is 5 s; with a 50 ms sleep each round, that allows about a hundred rounds
        ' of message pumping.
        Dim Koniec = Now.AddSeconds(5)
        Do Until Warunek() Or Now > Koniec
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        Loop
        ' The condition is checked again after the loop, so a timeout fails the test rather than
        ' passing silently.
        Assert.True(Warunek())
    End Sub

    <Fact>
    Sub Autostart_dodaje_i_usuwa_program_z_uruchamianych()
        ' Reads every value under the current user's Run key, whatever its name.
        Dim Programy = Function()
                           Using Run = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Run")
                               Return Run.GetValueNames().Select(Function(Nazwa) Run.GetValue(Nazwa)).ToList()
                           End Using
                       End Function
        Using Okno As New Form1
            Okno.Show()
            ' Starts from an unchecked state whatever earlier runs left behind, since clicking a
            ' checked item deletes the entry.
            If Okno.TSMI_AutoStart.Checked Then Okno.TSMI_AutoStart.PerformClick()
            Assert.DoesNotContain(Application.ExecutablePath, Programy())
            Okno.TSMI_AutoStart.PerformClick()
            Assert.Contains(Application.ExecutablePath, Programy())
            Assert.True(Okno.TSMI_AutoStart.Checked)
        End Using
        ' The window is not shown: the base form's constructor reads the Run key, so the entry
        ' written above must already make the item checked. The final click removes the entry
        ' again.
        Using Okno As New Form1
            Assert.True(Okno.TSMI_AutoStart.Checked)
            Okno.TSMI_AutoStart.PerformClick()
            Assert.DoesNotContain(Application.ExecutablePath, Programy())
        End Using
    End Sub

End Class
