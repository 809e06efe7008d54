Imports JK_Bibliotekax_4.JK_Rejestry
Imports JK_OPT2Zalando

Public Class StartTests

    <Fact>
    Sub Start_otwiera_okno_z_zapisanym_interwalem_i_tworzy_funkcje_SQL()
        Sql("DROP FUNCTION IF EXISTS dbo.JK_Dostepne_MagTwr")
        Rejestr_Zapisz("Interwal", 7)
        Using Okno As New Form1
            Okno.Show()
            Assert.Equal("Eksport do Zalando", Okno.Text)
            Assert.Equal(7D, Okno.NumericUpDown1.Value)
            Assert.Equal("Oczekiwanie na eksport...", Okno.TSL_Status.Text)
        End Using
        ' count(*) is a PostgreSQL bigint, hence 1L; unquoted names are stored in lower case.
        Assert.Equal(1L, Sql("SELECT count(*) FROM pg_proc WHERE proname = 'jk_dostepne_magtwr'"))
    End Sub

End Class
