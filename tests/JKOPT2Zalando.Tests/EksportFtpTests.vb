Imports System.IO
Imports System.Text.RegularExpressions
Imports JK_Bibliotekax_4.JK_Rejestry
Imports JK_OPT2Zalando

''' <summary>
''' The timed export: XML files of "Katalog na dysku" to the FTP stand-in.
''' </summary>
Public Class EksportFtpTests
    Implements IDisposable

    ''' <summary>
    ''' Each test class instance gets its own random temp folder, and xUnit builds a new instance
    ''' for every test, so no test sees another test's files.
    ''' </summary>
    Private ReadOnly Katalog As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly Serwer As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/data/ftp")
    Private ReadOnly Plik As String = Path.GetRandomFileName() & ".xml"
    Private ReadOnly Okno As Form1

    ''' <summary>
    ''' The registry is pointed at the fresh folders before Form1 is built: one XML file to send,
    ''' plus empty "wyslane" and "log" subfolders.
    ''' </summary>
    Sub New()
        Directory.CreateDirectory(Path.Combine(Katalog, "wyslane"))
        Directory.CreateDirectory(Path.Combine(Katalog, "log"))
        File.WriteAllText(Path.Combine(Katalog, Plik), "<data></data>")
        Rejestr_Zapisz("Katalog LOG na dysku", Path.Combine(Katalog, "log"))
        Rejestr_Zapisz("Katalog na dysku", Katalog)
        Rejestr_Zapisz("Katalog wysłanych na dysku", Path.Combine(Katalog, "wyslane"))
        Rejestr_Zapisz("Adres FTP", "ftp://127.0.0.1:2121")
        Rejestr_Zapisz("Hasło FTP", "jk")
        Rejestr_Zapisz("Automat", "1")
        Rejestr_Zapisz("Interwal", "3")
        Okno = New Form1
        Okno.Show()
    End Sub

    ''' <summary>
    ''' Mono's NotifyIcon does not join the form's components, so the form leaves it undisposed, and
    ''' with a balloon showing its finalizer fails once the test domain's X connection is gone.
    ''' </summary>
    Sub Dispose() Implements IDisposable.Dispose
        Okno.NotifyIcon1.Dispose()
        Okno.Dispose()
    End Sub

    ''' <summary>
    ''' One tick of Timer1 with Czas minutes left; answers the export's log.
    ''' </summary>
    Private Function Tyknij(Czas As Long) As String
        ' Writing __czas directly picks the branch of the tick. A value of 0 means the export is
        ' due; a value above 0 only counts down.
        Okno.__czas = Czas
        ' Timer1_Tick is private, so it is reached through reflection and run at once on this
        ' thread, without waiting for the timer's interval.
        Okno.GetType().GetMethod("Timer1_Tick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Okno, {Okno.Timer1, EventArgs.Empty})
        ' Joins every file in the export's own log folder. This log is separate from the library
        ' log that Log() reads.
        Return String.Join("", Directory.GetFiles(Path.Combine(Katalog, "log")).Select(Function(Log) File.ReadAllText(Log)))
    End Function

    <Fact>
    Sub Eksport_wysyla_pliki_XML_na_FTP_i_przenosi_je_do_wyslanych()
        Dim Przed = Log().Length
        ' The file name may appear with or without a leading slash inside the brackets.
        Assert.Matches("Eksport przebiegł pomyślnie. \[/?" & Plik & "\]", Tyknij(0))
        Assert.Equal("<data></data>", File.ReadAllText(Path.Combine(Serwer, Plik)))
        Assert.True(File.Exists(Path.Combine(Katalog, "wyslane", Plik)))
        Assert.False(File.Exists(Path.Combine(Katalog, Plik)))
        Assert.True(Okno.Timer1.Enabled)
        ' The value 2 is Interwal 3 less the one tick that just ran.
        Assert.Equal(2, Okno.__czas)
        Assert.Equal("Oczekiwanie na eksport...", Okno.TSL_Status.Text)
        Assert.Contains("Błąd SQL", Log().Substring(Przed))
    End Sub

    <Fact>
    Sub Odrzucone_logowanie_lub_brak_serwera_zostawiaja_plik()
        Rejestr_Zapisz("Hasło FTP", "zle")
        Assert.Contains("Eksport z błędami!", Tyknij(0))
        Rejestr_Zapisz("Adres FTP", "ftp://127.0.0.1:2122")
        ' Tyknij returns the whole log, which keeps growing, so two matches mean that both the
        ' refused login and the missing server were logged.
        Assert.Equal(2, Regex.Matches(Tyknij(0), "Eksport z błędami!").Count)
        Assert.True(File.Exists(Path.Combine(Katalog, Plik)))
    End Sub

    <Fact>
    Sub Blad_eksportu_nie_zatrzymuje_licznika()
        ' Points the export at a folder that does not exist, so the export fails without any
        ' upload being tried.
        Rejestr_Zapisz("Katalog na dysku", Path.Combine(Katalog, "brak"))
        Assert.Contains("Eksport z błędami!", Tyknij(0))
        Assert.True(Okno.Timer1.Enabled)
        Assert.Equal(2, Okno.__czas)
    End Sub

    <Fact>
    Sub Licznik_odlicza_minuty_do_eksportu()
        ' With 5 minutes left, the label is expected to show 5 and __czas to drop to 4, with no
        ' export and the file left in place.
        Tyknij(5)
        Assert.Equal("Kojejny eksport za 5 min.", Okno.Label_kolejne.Text)
        Assert.Equal(4, Okno.__czas)
        Assert.True(File.Exists(Path.Combine(Katalog, Plik)))
    End Sub

End Class
