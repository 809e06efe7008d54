' Stand-in for the maker's library JK_Bibliotekax_4: the program's log file, beside the program.
Imports System.IO

Public Module Module_LOG

    Public writeFileLOG As New StreamWriter(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "JK_LOG.txt"), True) With {.AutoFlush = True}

    Public Sub LOG_Zapisz_do_LOGu(Tekst As String)
        writeFileLOG.WriteLine(Format(Now, "yyyy-MM-dd HH:mm:ss") & " ; " & Tekst)
    End Sub

End Module
