' Stand-in for the base form of the maker's library JK_Bibliotekax_4: the status strips and the
' options menu with the settings and the start with the user.
Imports Microsoft.Win32

Public Class Form_Pusta
    Inherits Form

    Private Const Klucz_Run As String = "Software\Microsoft\Windows\CurrentVersion\Run"

    Public SS_Gorny As New StatusStrip With {.Dock = DockStyle.Top, .SizingGrip = False, .Visible = False}
    Public SS_Dolny As New StatusStrip With {.Visible = False}
    Public TSL_Status As New ToolStripStatusLabel
    Public TS_ProgressBar As New ToolStripProgressBar With {.Visible = False, .Style = ProgressBarStyle.Marquee}
    Public _Form_Opcje As New ContextMenuStrip
    Public WithEvents TSMI_Ustawienia As New ToolStripMenuItem("Ustawienia...")
    Public WithEvents TSMI_AutoStart As New ToolStripMenuItem("Uruchamiaj z systemem") With {.Visible = False}

    Public Sub New()
        _Form_Opcje.Items.AddRange({TSMI_Ustawienia, TSMI_AutoStart})
        SS_Gorny.Items.Add(New ToolStripDropDownButton("Opcje") With {.DropDown = _Form_Opcje})
        SS_Dolny.Items.AddRange({TSL_Status, TS_ProgressBar})
        Controls.AddRange({SS_Gorny, SS_Dolny})
        Using Run = Registry.CurrentUser.CreateSubKey(Klucz_Run)
            TSMI_AutoStart.Checked = Run.GetValue(Application.ProductName, "").ToString = Application.ExecutablePath
        End Using
    End Sub

    Private Sub TSMI_Ustawienia_Click(sender As Object, e As EventArgs) Handles TSMI_Ustawienia.Click
        Call New Form_Ustawienia().ShowDialog(Me)
    End Sub

    ''' <summary>
    ''' Adds the program to the user's start entries, or takes it out.
    ''' </summary>
    Private Sub TSMI_AutoStart_Click(sender As Object, e As EventArgs) Handles TSMI_AutoStart.Click
        Using Run = Registry.CurrentUser.CreateSubKey(Klucz_Run)
            If TSMI_AutoStart.Checked Then
                Run.DeleteValue(Application.ProductName, False)
            Else
                Run.SetValue(Application.ProductName, Application.ExecutablePath)
            End If
        End Using
        TSMI_AutoStart.Checked = Not TSMI_AutoStart.Checked
    End Sub

End Class
