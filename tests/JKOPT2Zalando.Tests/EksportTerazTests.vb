Imports System.IO
Imports JK_Bibliotekax_4.JK_Rejestry
Imports JK_OPT2Zalando

''' <summary>
''' "Eksportuj teraz": the CSV feed from the database to the import API stand-in.
''' </summary>
Public Class EksportTerazTests

    Private ReadOnly Katalog As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly Wyslane As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/data/zalando")

    Sub New()
        Directory.CreateDirectory(Katalog)
        ' CASCADE also empties every table with a foreign key to cdn.towary, so each test starts
        ' with no products.
        Sql("TRUNCATE cdn.towary CASCADE")
        Rejestr_Zapisz("Adres API", "http://127.0.0.1:8090")
        Rejestr_Zapisz("Login", "jk")
        Rejestr_Zapisz("ApiKey", "jk")
        Rejestr_Zapisz("Katalog wysłanych plików", Katalog)
        Rejestr_Zapisz("Wysyłaj stany z magazynu - ID magazynu", "1")
        ' Towar stores price 4 as 15 and price 5 as 12.5, so each row should read price 12.50 and
        ' retail_price 15.00.
        Rejestr_Zapisz("Wysyłaj jako aktualną cenę sprzedaży cenę numer", "5")
        Rejestr_Zapisz("Wysyłaj jako cenę detaliczną cenę numer", "4")
        Rejestr_Zapisz("Filtr SQL towarów", "Twr_NieAktywny = 0")
        ' Colour attribute 3 matches the twratrybuty row added in the filter test. The size
        ' attribute set to "BRAK" comes out as an empty article_size.
        Rejestr_Zapisz("Id atrybutu Kolor", "3")
        Rejestr_Zapisz("Id atrybutu Rozmiar", "BRAK")
        Rejestr_Zapisz("Wysyłaj towary z ilością zero <Tak/Nie>", "Nie")
    End Sub

    ''' <summary>
    ''' The status is checked right after PerformClick, so the whole export must finish inside the
    ''' click. Only the library-log text written during the export is returned.
    ''' </summary>
    Private Function Eksportuj() As String
        Dim Przed = Log().Length
        Using Okno As New Form1
            Okno.Show()
            Okno.Button_Eksportuj.PerformClick()
            Assert.Equal("Koniec eksportu.", Okno.TSL_Status.Text)
        End Using
        Return Log().Substring(Przed)
    End Function

    ''' <summary>
    ''' Calls the private Przygotuj_Dane through reflection to get the CSV text without saving or
    ''' sending it.
    ''' </summary>
    Private Function Plik() As String
        Using Okno As New Form1
            Okno.Show()
            Return Okno.GetType().GetMethod("Przygotuj_Dane", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Okno, Nothing)
        End Using
    End Function

    <Fact>
    Sub Eksport_zapisuje_plik_i_wysyla_go_po_czystej_weryfikacji()
        For Id = 1 To 12
            Towar(Id, Id)
        Next
        Dim Log = Eksportuj()
        Dim Csv = File.ReadAllText(Assert.Single(Directory.GetFiles(Katalog, "*.csv")))
        Assert.Equal(11, Csv.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries).Length)
        Assert.Contains(Directory.GetFiles(Wyslane), Function(Wyslany) File.ReadAllText(Wyslany) = Csv)
        Assert.Contains("Wynik testu danych: {""result"":""Success""", Log)
        Assert.Contains("Wynik wysyłki danych: OK {200}", Log)
    End Sub

    <Fact>
    Sub Do_pliku_trafiaja_aktywne_towary_z_obiema_cenami_i_iloscia_w_magazynie()
        ' Traced through the current settings, only products 1 and 3 stay. Product 2 has quantity
        ' 0, product 4 has 10000, product 5 is inactive, product 6 sits in warehouse 2 and product
        ' 7 lacks price 4.
        Towar(1, 5)
        Sql("INSERT INTO cdn.twratrybuty VALUES (1, 3, 'Czerwony')")
        Towar(2, 0)
        Towar(3, 9999)
        Towar(4, 10000)
        Towar(5, 5, NieAktywny:=1)
        Towar(6, 5, Magazyn:=2)
        Towar(7, 5)
        Sql("DELETE FROM cdn.twrceny WHERE twc_twrid = 7 AND twc_twcnumer = 4")
        Dim Linie = Plik().Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal("store;ean;price;retail_price;quantity;product_number;product_name;article_number;article_color;article_size;store_article_location", Linie(0))
        ' Rows are sorted because their order is not fixed. Store is always 100, prices have two
        ' decimals and a point, and text fields are quoted, empty ones included.
        Assert.Equal({"100;5900000000001;12.50;15.00;5;""NK1"";""Towar 1"";""T1"";""Czerwony"";"""";""""",
                      "100;5900000000003;12.50;15.00;9999;""NK3"";""Towar 3"";""T3"";"""";"""";"""""}, Linie.Skip(1).OrderBy(Function(Linia) Linia))
        Rejestr_Zapisz("Wysyłaj stany z magazynu - ID magazynu", "2")
        ' With warehouse 2 chosen, only product 6 is left, with quantity 5.
        Assert.Contains(";5;""NK6"";", Assert.Single(Plik().Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries).Skip(1)))
        Rejestr_Zapisz("Wysyłaj towary z ilością zero <Tak/Nie>", "Tak")
        Sql("UPDATE cdn.towary SET twr_nazwa = 'Buty ""Max""' WHERE twr_twrid = 2")
        ' Once zero quantities are allowed, product 2 must appear with quantity 0. The quotes in
        ' its name must be doubled inside the quoted field: Buty "Max" becomes "Buty ""Max""".
        Assert.Contains(";0;""NK2"";""Buty """"Max"""""";", Plik())
    End Sub

    <Fact>
    Sub Odrzucony_klucz_lub_bledna_weryfikacja_zostawiaja_plik_niewyslany()
        Towar(1, 5)
        Dim Przed = Directory.GetFiles(Wyslane).Length
        Rejestr_Zapisz("ApiKey", "zly")
        Assert.Contains("Wynik wysyłki danych: #CBłąd", Eksportuj())
        Rejestr_Zapisz("ApiKey", "jk")
        Sql("UPDATE cdn.towary SET twr_ean = ' '")
        Assert.Contains("""result"":""Failure"",""warnings"":[],""errors"":[""line 2: ean is empty""]", Eksportuj())
        Assert.Equal(Przed, Directory.GetFiles(Wyslane).Length)
    End Sub

    <Fact>
    Sub Niedostepny_serwer_lub_brak_katalogu_nie_blokuja_okna()
        Towar(1, 5)
        ' No server listens here, so the validation request itself fails. Eksportuj still requires
        ' "Koniec eksportu.", which means the window must not hang.
        Rejestr_Zapisz("Adres API", "http://127.0.0.1:8091")
        Assert.Contains("Wynik testu danych: #CBłąd", Eksportuj())
        Rejestr_Zapisz("Katalog wysłanych plików", Path.Combine(Katalog, "brak"))
        Assert.Contains("Błąd! ", Eksportuj())
    End Sub

End Class
