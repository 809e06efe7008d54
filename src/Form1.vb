' Runs a stock and price export from the database behind a desktop form, along two separate paths.
' The export button builds a semicolon-separated CSV with Przygotuj_Dane and keeps a copy in
' _folder. It then sends the CSV to the HTTP API's validate endpoint through
' __header_post_Validate and uploads it with __header_post_Data only when that reply shows success
' with no warnings or errors. The timer path counts __czas down once per tick and at zero calls
' Eksport, which builds an XML document in one SQL batch through Przygotuj_Plik and uploads every
' .xml file in the disk folder over FTP. Settings are registered with defaults in the constructor
' and copied into fields in Form1_Load, and _load stays True until that load ends so control
' events fired while settings are applied neither save them back nor start an export.
Imports System.Net
Imports System.Text
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Xml.Linq
Imports JK_Bibliotekax_4.JK_Module1
Imports JK_Bibliotekax_4.JK_Rejestry
Imports JK_Bibliotekax_4.Form_Wybor
Imports JK_Bibliotekax_4.Form_Pusta
Imports JK_Bibliotekax_4.JK_Struktury
Imports JK_Bibliotekax_4.Module_JK_Tabele
Imports JK_Bibliotekax_4.Module_JK_Licencja
Imports JK_Bibliotekax_4.Module_LOG
Imports JK_Bibliotekax_4.Module_JK_Funkcje

Imports System.IO
Imports System.Text.Encoding


Public Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta


    ''' <summary>
    ''' Countdown shown to the user as minutes; Timer1_Tick lowers it by one per tick and runs
    ''' Eksport when it reaches 0, and both Eksport and a change of NumericUpDown1 reload it from
    ''' the chosen interval.
    ''' </summary>
    Public __czas As Long
    ''' <summary>
    ''' True until Form1_Load finishes; the NumericUpDown1, Timer1 and CheckBox_Automat handlers
    ''' check it, so values set during load are neither saved back nor acted on.
    ''' </summary>
    Public _load As Boolean = True

    ''' <summary>
    ''' _magazyn, _cenadetal, _cena and _numerSklepu come from numeric settings in Form1_Load: the
    ''' warehouse ID passed to dbo.JK_Dostepne_MagTwr, the two TwC_TwCNumer price numbers used for
    ''' retail_price and price, and the value written in each CSV row's store column.
    ''' </summary>
    Dim _magazyn As Integer
    Dim _cenadetal As Integer
    Dim _cena As Integer
    ''' <summary>
    ''' Folder where the button export keeps a time-stamped copy of each CSV before it is validated.
    ''' </summary>
    Dim _folder As String
    Dim _numerSklepu As Integer
    ''' <summary>
    ''' Raw SQL condition ANDed into the CSV query's WHERE clause; an empty or blank value adds
    ''' nothing.
    ''' </summary>
    Dim _FiltrSQL As String
    ''' <summary>
    ''' Attribute definition IDs (TwA_DeAId) for the color, size and location columns; the text
    ''' BRAK, in any letter case, makes that column an empty string instead of a lookup.
    ''' </summary>
    Dim Atr_Kolor As String
    Dim Atr_Rozmiar As String
    Dim Atr_Lokalizacja As String
    ''' <summary>
    ''' True when the zero-quantity setting is Tak, which lets rows with zero or negative
    ''' availability into the CSV.
    ''' </summary>
    Dim Zerowe As Boolean = False

    ''' <summary>
    ''' Login, API key and base address for the HTTP API; the login becomes a path segment of both
    ''' request URLs and the key goes in the x-api-key header.
    ''' </summary>
    Public _login As String = ""
    Public _apiKey As String = ""
    Public _adresApi As String = ""

    Sub New()

        ' To jest wymagane przez Konstruktor formularzy systemu Windows.Form.
        InitializeComponent()

        ' Dodaj dowolny kod inicjowania po wywołaniu elementu InitializeComponent().
        MyApp_Par_Dodatkowe.AddNew("Login", "xxx")
        ' Each setting is registered with a default; Form1_Load reads them back by the same key
        ' text, so a key renamed here must be renamed there too.
        MyApp_Par_Dodatkowe.AddNew("ApiKey", "xxx")
        MyApp_Par_Dodatkowe.AddNew("Numer sklepu", "100")
        MyApp_Par_Dodatkowe.AddNew("Filtr SQL towarów", "Twr_NieAktywny = 0")
        MyApp_Par_Dodatkowe.AddNew("Wysyłaj stany z magazynu - ID magazynu", "1")
        MyApp_Par_Dodatkowe.AddNew("Wysyłaj jako cenę detaliczną cenę numer", "5")
        MyApp_Par_Dodatkowe.AddNew("Wysyłaj jako aktualną cenę sprzedaży cenę numer", "5")
        ' This setting also gets a list of allowed answers; Form1_Load treats only Tak (trimmed,
        ' any case) as yes, so any other value means no.
        MyApp_Par_Dodatkowe.AddNew("Wysyłaj towary z ilością zero <Tak/Nie>", "Nie", "", {"Tak", "Nie"})
        ' BRAK is the value Przygotuj_Dane checks for to leave an attribute column empty; any
        ' other value is placed into the SQL as an attribute definition ID.
        MyApp_Par_Dodatkowe.AddNew("Id atrybutu Kolor", "BRAK")
        MyApp_Par_Dodatkowe.AddNew("Id atrybutu Rozmiar", "BRAK")
        MyApp_Par_Dodatkowe.AddNew("Id atrybutu Lokalizacja", "BRAK")
        MyApp_Par_Dodatkowe.AddNew("Katalog wysłanych plików", "c:\JK_OPT2Zalando")
        MyApp_Par_Dodatkowe.AddNew("Adres API", "https://merchants-connector-importer.zalandoapis.com/")

        'Opcje Formularza
        TSMI_AutoStart.Visible = True

        '.............................................
        '0 - Start - MySQL = False; MSSQL = True
        '......................................
        _Wspolpraca_Z_Optima = True '.............. czy współpracujemy z Optimą ?
        '....................................
        _Sprawdzac_Wersje = False '...............
        '...................................................................

        TSMI_AutoStart.Visible = True ' w tym projekcie zawsze jest włączony auto start
        ' Ustal_Connection reports its outcome through Me.Tag; when it is False the End statement
        ' stops the whole process here, before the form is shown or any export can run.
        Ustal_Connection(Me, "KB;KP", True)
        If Me.Tag = False Then
            End
        End If

        ' Reached only after the connection check passed; both query builders below call
        ' dbo.JK_Dostepne_MagTwr.
        Dodaj_Funkcje_SQL_JK_DostepneMagTwr()

    End Sub

    ''' <summary>
    ''' Fires also when Form1_Load assigns the stored interval, hence the _load guard. A user change
    ''' restarts the countdown from the new value and saves it under Interwal; switching to 15 makes
    ''' the countdown start again from 15.
    ''' </summary>
    Private Sub NumericUpDown1_ValueChanged(sender As System.Object, e As System.EventArgs) Handles NumericUpDown1.ValueChanged
        If _load Then Exit Sub
        __czas = NumericUpDown1.Value
        Rejestr_Zapisz("Interwal", NumericUpDown1.Value)

        Label_kolejne.Text = "Kojejny eksport za " & __czas & " min."
        Label_kolejne.Visible = True
    End Sub

    ''' <summary>
    ''' Copies the stored settings into fields in a fixed order and clears _load only at the end, so
    ''' the handlers fired while controls are filled in skip their saving.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load


        'Ustaw Supper Status Lewy i Prawy 
        SS_Dolny.Visible = True
        SS_Gorny.Visible = True
        _Czy_Wersja_Demo = _Czy_Wersja_Demo
        TSL_Status.Visible = True
        TSL_Status.Text = "Oczekiwanie na eksport..."


        Rejestr_Zapisz("Parametry2", JK_Kr(JK_Kr(Now.ToString & 12345)))


        ' On first run the interval defaults to 60 and is saved, so the read below always finds a
        ' value.
        If Not Rejestr_Czy_jest("Interwal") Then
            Rejestr_Zapisz("Interwal", 60)
        End If
        ' Setting Value fires NumericUpDown1_ValueChanged, which returns early because _load is
        ' still True; __czas is therefore set here instead.
        NumericUpDown1.Value = Rejestr_Odczytaj("Interwal")
        __czas = NumericUpDown1.Value

        Label_kolejne.Text = "Kojejny eksport za " & __czas & " min."

        ' Checking the box fires CheckBox_Automat_CheckedChanged, which enables GroupBox1 and
        ' Timer1 at once but skips saving while _load is True; ticks also do nothing until _load
        ' is cleared.
        CheckBox_Automat.Checked = Rejestr_Odczytaj("Automat") = "1"

        _login = Rejestr_Odczytaj("Login").ToString.Trim
        _apiKey = Rejestr_Odczytaj("ApiKey").ToString.Trim
        _adresApi = JK_LastChar(Rejestr_Odczytaj("Adres API").ToString.Trim, "/")
        ' CInt throws on text that is not a number, and then the settings after it are not read.
        _magazyn = CInt(Rejestr_Odczytaj("Wysyłaj stany z magazynu - ID magazynu").ToString)
        _cenadetal = CInt(Rejestr_Odczytaj("Wysyłaj jako cenę detaliczną cenę numer").ToString)
        _cena = CInt(Rejestr_Odczytaj("Wysyłaj jako aktualną cenę sprzedaży cenę numer").ToString)
        _folder = Rejestr_Odczytaj("Katalog wysłanych plików").ToString.Trim
        _numerSklepu = CInt(Rejestr_Odczytaj("Numer sklepu").ToString)
        _FiltrSQL = Rejestr_Odczytaj("Filtr SQL towarów").ToString
        Atr_Kolor = Rejestr_Odczytaj("Id atrybutu Kolor").ToString
        Atr_Rozmiar = Rejestr_Odczytaj("Id atrybutu Rozmiar").ToString
        Atr_Lokalizacja = Rejestr_Odczytaj("Id atrybutu Lokalizacja").ToString
        ' Only Tak, after trimming and in any letter case, sets Zerowe; ' tak ' gives True, while
        ' 'Nie' or an empty value gives False.
        Zerowe = Rejestr_Odczytaj("Wysyłaj towary z ilością zero <Tak/Nie>").ToString.Trim.ToUpper = "TAK"

        _load = False

    End Sub

    ''' <summary>
    ''' Manual CSV export: build, keep a copy, validate, then send. The form is disabled for the
    ''' whole run so a second click cannot start another export, and the catch below ensures it is
    ''' enabled again after any exception.
    ''' </summary>
    Private Sub Button_Eksportuj_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Eksportuj.Click

        Me.Enabled = False

        LOG_Zapisz_do_LOGu("Rozpoczynam przygotowanie danych...")
        Try

        Dim Content As String = Przygotuj_Dane()

        ' An empty result from Przygotuj_Dane means no rows matched; nothing is written or sent,
        ' and only the end of the export is logged.
        If Not Content.Trim = "" Then
            Content = JK_Konwertuj_Tekst_WIN_UTF8(Content)

            Dim myWriter As TextWriter
            ' Appends to a file named after the current second, so each run normally gets its own
            ' file in _folder; StreamWriter without an explicit encoding writes UTF-8 without a
            ' byte order mark.
            myWriter = New StreamWriter(JK_LastChar(_folder, "\") & Format(Now, "yyyy_MM_dd_HH_mm_ss ") & ".csv", True)
            myWriter.Write(Content)
            myWriter.Flush()
            myWriter.Close()


            LOG_Zapisz_do_LOGu("Dane przygotowane, rozpoczynam test danych...")
            ' On a failed request __header_post_Validate returns text starting with #CBłąd instead
            ' of the API reply, and that text never passes the check below.
            Dim tekst As String = __header_post_Validate(Content)
            LOG_Zapisz_do_LOGu("Wynik testu danych: " & tekst)

            Dim tekst2 = ""

            ' Quotes are removed and the text is upper-cased so the check ignores JSON quoting and
            ' letter case: a reply of {"result":"Success","warnings":[],"errors":[]} becomes
            ' {RESULT:SUCCESS,WARNINGS:[],ERRORS:[]} and passes, while a non-empty warnings or
            ' errors list fails. A reply written with a space after the colon, such as warnings:
            ' [], does not match.
            Dim texttest As String = tekst.Replace("""", "").ToUpper
            LOG_Zapisz_do_LOGu("Próba wysyłki danych...")
            If InStr(texttest, "result:Success".ToUpper) > 0 And
               InStr(texttest, "warnings:[]".ToUpper) > 0 And
               InStr(texttest, "errors:[]".ToUpper) > 0 _
            Then
                ' The upload is named by a new timestamp taken at this moment, so its name can
                ' differ from the saved copy's name.
                tekst2 = __header_post_Data(Content, Format(Now, "yyyy_MM_dd_HH_mm_ss") & ".csv")
                LOG_Zapisz_do_LOGu("Wynik wysyłki danych: " & tekst2)
                oo()
            Else
                ' When validation fails, the validation reply is logged under the send heading and
                ' nothing is uploaded.
                LOG_Zapisz_do_LOGu("Wynik wysyłki danych: " & tekst)
            End If
        End If
        Catch ex As Exception
            LOG_Zapisz_do_LOGu("Błąd! " & ex.Message)
        End Try

        LOG_Zapisz_do_LOGu("Koniec eksportu.")
        TSL_Status.Text = "Koniec eksportu."

        Me.Enabled = True

    End Sub


    ''' <summary>
    ''' Returns the CSV text for the API: a header line plus one line per product, or an empty
    ''' string when the query gives no rows or no table. The SQL is assembled from the form's fields
    ''' as plain text, so setting values go straight into the query.
    ''' </summary>
    Private Function Przygotuj_Dane() As String
        Dim Wynik As String = ""


        Dim SQL_POLA As String
        ' In demo mode TOP(10) is put first in the select list, so at most 10 products are
        ' exported.
        SQL_POLA = IIf(_Czy_Wersja_Demo, " TOP(10) ", "") &
        "CDN.Towary.Twr_TwrId, CDN.Towary.Twr_Kod, CDN.Towary.Twr_NumerKat, CDN.Towary.Twr_EAN, CDN.Towary.Twr_Nazwa, "

        ' CDN.TwrCeny is joined twice: the unaliased copy supplies price number _cena as Cena, and
        ' TwrCeny_1 supplies number _cenadetal as Detaliczna; both are cast to two decimals.
        SQL_POLA &= " Cast(CDN.TwrCeny.TwC_Wartosc AS DECIMAL(18,2)) AS Cena, " &
        " Cast(TwrCeny_1.TwC_Wartosc AS DECIMAL(18,2)) AS Detaliczna, "

        ' Availability comes from the Dostepne column of dbo.JK_Dostepne_MagTwr for warehouse
        ' _magazyn at the current server time; a missing value becomes 0.
        SQL_POLA &= " isnull((SELECT Dostepne FROM dbo.JK_Dostepne_MagTwr(GETDATE(), " & _magazyn & ", CDN.Towary.Twr_TwrId) AS JK_Dostepne_MagTwr_1),0) AS Ilosc "

        ' Each attribute column is always present in the result so the row loop can read it. With
        ' an ID set, the column holds the first TwA_WartoscTxt of that attribute for the product,
        ' or '' when there is none; with BRAK it is a constant ''. For Atr_Kolor = 12 the subquery
        ' filters on TwA_DeAId = 12.
        SQL_POLA &= IIf(Atr_Kolor.Trim.ToUpper <> "BRAK", ", ISNULL ((SELECT top(1) TwA_WartoscTxt FROM CDN.TwrAtrybuty WHERE (TwA_TwrId = CDN.Towary.Twr_TwrId) AND (TwA_DeAId = " & Atr_Kolor & ")), '') AS Atr_Kolor ", ", '' AS Atr_Kolor")
        SQL_POLA &= IIf(Atr_Rozmiar.Trim.ToUpper <> "BRAK", ", ISNULL ((SELECT top(1) TwA_WartoscTxt FROM CDN.TwrAtrybuty WHERE (TwA_TwrId = CDN.Towary.Twr_TwrId) AND (TwA_DeAId = " & Atr_Rozmiar & ")), '') AS Atr_Rozmiar ", ", '' AS Atr_Rozmiar")
        SQL_POLA &= IIf(Atr_Lokalizacja.Trim.ToUpper <> "BRAK", ", ISNULL ((SELECT top(1) TwA_WartoscTxt FROM CDN.TwrAtrybuty WHERE (TwA_TwrId = CDN.Towary.Twr_TwrId) AND (TwA_DeAId = " & Atr_Lokalizacja & ")), '') AS Atr_Lokalizacja ", ", '' AS Atr_Lokalizacja")


        Dim SQL_Z_CZESC As String
        ' Inner joins mean a product without a price row for either chosen number is left out
        ' entirely.
        SQL_Z_CZESC = "CDN.TwrCeny INNER JOIN CDN.Towary ON CDN.TwrCeny.TwC_TwrID = CDN.Towary.Twr_TwrId INNER JOIN CDN.TwrCeny AS TwrCeny_1 ON CDN.Towary.Twr_TwrId = TwrCeny_1.TwC_TwrID"


        Dim SQL_WHERE As String


        ' The two conditions pick one price number per copy of TwrCeny, which gives one row per
        ' product when each product has a single row per price number.
        SQL_WHERE = " (CDN.TwrCeny.TwC_TwCNumer = " & _cena & ") AND (TwrCeny_1.TwC_TwCNumer = " & _cenadetal & ") "

        ' Without Zerowe, the positive-availability test is applied here as well as in the outer
        ' query.
        SQL_WHERE &= IIf(Not Zerowe, " and ( (SELECT Dostepne FROM dbo.JK_Dostepne_MagTwr(GETDATE(), " & _magazyn & ", CDN.Towary.Twr_TwrId) AS JK_Dostepne_MagTwr_1)>0 )", "")

        ' The filter is wrapped in parentheses so an OR inside it stays grouped apart from the
        ' other conditions; the default Twr_NieAktywny = 0 becomes and ( Twr_NieAktywny = 0 ).
        SQL_WHERE &= IIf(_FiltrSQL.Trim <> "", " and ( " & _FiltrSQL & " ) ", "")

        ' Only rows with Ilosc < 10000 reach the feed, and only with 0 < Ilosc unless Zerowe. For
        ' example, 9999 is sent, while 10000 is not.
        Dim ds As DataTable = Tabela_WykonajPolecenie_ExecuteReader("select * from ( select " & SQL_POLA & " from " & SQL_Z_CZESC & " where " & SQL_WHERE & " ) as xx  " &
                                                                    " where ( ilosc < 10000 " & IIf(Zerowe, "", "and ilosc > 0 ") & ") ")

        ' If the helper returns Nothing the result stays empty, and the caller then skips writing
        ' and sending.
        If Not IsNothing(ds) Then

            ' Store and EAN go out unquoted. Cena and Detaliczna are turned to text in the current
            ' culture with any decimal comma replaced, so 12,50 becomes 12.50.
            For Each row As DataRow In ds.Rows


                ' Field order must match the header line added after the loop. Fields are
                ' separated by ';' and text fields are enclosed in double quotes, with their own double
                ' quotes doubled.
                Wynik &= _numerSklepu & ";" &
                    row("Twr_Ean") & ";" &
                    row("Cena").ToString.Replace(",", ".") & ";" &
                    row("Detaliczna").ToString.Replace(",", ".") & ";"


                ' Negative availability can reach this point only when Zerowe lets it through the
                ' outer filter, and it is sent as 0. CInt then rounds to whole units with banker's
                ' rounding: -3 gives 0, 4.5 gives 4 and 5.5 gives 6.
                Wynik &=
                    CInt(IIf(row("Ilosc") < 0, 0, row("Ilosc"))) & ";""" &
                    row("Twr_NumerKat").ToString.Replace("""", """""") & """;""" &
                    row("Twr_Nazwa").ToString.Replace("""", """""") & """;"

                ' The last field ends the line with CRLF, so the finished text ends in a line
                ' break.
                Wynik &=
                    """" & row("Twr_Kod").ToString.Replace("""", """""") & """;""" &
                    row("Atr_Kolor").ToString.Replace("""", """""") & """;""" &
                    row("Atr_Rozmiar").ToString.Replace("""", """""") & """;""" &
                    row("Atr_Lokalizacja").ToString.Replace("""", """""") & """" & vbCrLf

            Next

            ' Added only when at least one row was written, so a query with no rows still returns
            ' an empty string.
            If Not Wynik.Trim = "" Then
                Wynik = "store;ean;price;retail_price;quantity;product_number;product_name;article_number;article_color;article_size;store_article_location" & vbCrLf & Wynik
            End If
        End If

        Return Wynik

    End Function

#Region "Eksport"
    ''' <summary>
    ''' Timer-driven XML export and FTP upload. It writes a new log file per run and stops Timer1
    ''' while it works. It builds the XML with Przygotuj_Plik and saves it into the disk folder,
    ''' then uploads every .xml file found there and moves each uploaded file to the sent folder. At
    ''' the end, Timer1 and the countdown are restored from CheckBox_Automat.
    ''' </summary>
    Sub Eksport()
        Dim DirectoryPath_LOG As String = ""

        Dim _FTP_pasive As Boolean
        Dim _FTP_adres As String
        Dim _FTP_login As String
        Dim _FTP_haslo As String
        Dim DirectoryPath As String
        Dim DirectoryPath_Processed As String

        ' Each run opens its own log file, named by the second it started, inside the folder from
        ' the Katalog LOG na dysku setting; an error opening it happens before the Try and is not
        ' caught in this method.
        DirectoryPath_LOG = JK_LastChar(Rejestr_Odczytaj("Katalog LOG na dysku").ToString.Trim, "\") & "LOG_" & Format(Now, "yyyyMMdd_HHmmss") & ".txt"
        Dim myWriter_Log As TextWriter
        myWriter_Log = New StreamWriter(DirectoryPath_LOG, True)
        Try

        Me.Refresh()

        TS_ProgressBar.Visible = True
        TSL_Status.Text = "Eksportuję ..."
        TSL_Status.Visible = True
        ' Timer1 is stopped so no tick can start a second export while this one runs; it is turned
        ' back on at the end only if automatic mode is checked.
        Timer1.Enabled = False
        Label_kolejne.Visible = False


        ' Demo mode only adds a notice here; the 10-product limit itself comes from the TOP(10) in
        ' Przygotuj_Plik.
        If _Czy_Wersja_Demo Then
            JK_Czy_Demo()
            TS_ProgressBar.Visible = False
            TSL_Status.Visible = False
            myWriter_Log.WriteLine(Format(Now, "yyyy-MM-dd HH:mm:ss") & " ; Wersja DEMO eksportuje 10 towarów!")
            myWriter_Log.Flush()
        End If

        Application.DoEvents()

        DirectoryPath = JK_LastChar(Rejestr_Odczytaj("Katalog na dysku").ToString.Trim, "\")
        _FTP_adres = JK_LastChar(Rejestr_Odczytaj("Adres FTP").ToString.Trim, "/")
        _FTP_login = Rejestr_Odczytaj("Użytkownik FTP").ToString.Trim
        _FTP_haslo = Rejestr_Odczytaj("Hasło FTP").ToString.Trim
        ' Passive mode is the default: only an FTP active setting of Tak, in any case, switches it
        ' off.
        _FTP_pasive = Rejestr_Odczytaj("FTP active <Tak/Nie>").ToString.Trim.ToUpper <> "TAK"
        DirectoryPath_Processed = JK_LastChar(Rejestr_Odczytaj("Katalog wysłanych na dysku").ToString.Trim, "\")

        myWriter_Log.WriteLine(Format(Now, "yyyy-MM-dd HH:mm:ss") & " ; Generowanie pliku XML...")
        myWriter_Log.Flush()
        Dim Content As String

        ' The price numbers are read as text and passed to Integer parameters, so a value that is
        ' not a number throws here and is logged by the outer catch.
        Content = Przygotuj_Plik(Rejestr_Odczytaj("Kod rrupy do wysyłki").ToString.Trim,
                                 Rejestr_Odczytaj("Kod magazynu do wysyłki").ToString.Trim,
                                 Rejestr_Odczytaj("Numer ceny brutto").ToString.Trim,
                                 Rejestr_Odczytaj("Numer ceny netto").ToString.Trim
                                 )
        If Not Content.Trim = "" Then
            Dim UTF8 As UTF8Encoding = New UTF8Encoding(False)
            Dim myWriter As System.IO.StreamWriter

            ' With the file-name setting 1 the name is always Eksport_.xml and the file is
            ' overwritten, because append is False; any other value adds the current date and time
            ' in yyyy-MM-dd_HH.mm.ss form. The encoding is UTF-8 without a byte order mark.
            myWriter = New System.IO.StreamWriter(DirectoryPath & "Eksport_" & IIf(Rejestr_Odczytaj("Nazwa pliku wynikowego <1- stała / 2 - stała + datetime>").ToString.Trim = "1", "", Format(Now, "yyyy-MM-dd_HH.mm.ss")) & ".xml", False, UTF8)
            Content = JK_Konwertuj_Tekst_WIN_UTF8(Content)
            myWriter.Write(Content)
            myWriter.Flush()
            myWriter.Close()
        End If

        myWriter_Log.WriteLine(Format(Now, "yyyy-MM-dd HH:mm:ss") & " ; Wysyłka na FTP...")
        myWriter_Log.Flush()

        ' Uploads every .xml file in the folder, not only the one just written. A file whose
        ' upload failed stays here and is tried again on the next run, and when the folder holds
        ' no XML the no-data branch runs.
        Dim files() As String = IO.Directory.GetFiles(DirectoryPath, "*.xml")
        If files.Length > 0 Then
            For Each _file As String In files
                ' Only the file name is kept; it is appended to the FTP address and to both folder
                ' paths below.
                _file = Mid(_file, InStrRev(_file, "\") + 1)
                Dim tekst As String = "Eksport przebiegł pomyślnie."
                Try
                    'Start config FTP ......................
                    Dim request As FtpWebRequest = DirectCast(FtpWebRequest.Create(_FTP_adres & _file), FtpWebRequest)
                    request.Credentials = New NetworkCredential(_FTP_login, _FTP_haslo)
                    request.Method = WebRequestMethods.Ftp.UploadFile
                    ' The timeout in milliseconds comes from a setting; a non-numeric value throws
                    ' inside this Try, so that file is reported as failed and left in place.
                    request.Timeout = CInt(Rejestr_Odczytaj("FTP Timeout (ms)").ToString.Trim)
                    request.Proxy = Nothing
                    request.UsePassive = _FTP_pasive
                    '.........................................
                    ' Send file to server ..................
                    Dim contentFTP As Byte() = File.ReadAllBytes(DirectoryPath & _file)
                    Dim requestStream As System.IO.Stream = request.GetRequestStream()
                    requestStream.Write(contentFTP, 0, contentFTP.Length)
                    requestStream.Flush()
                    requestStream.Close()
                    requestStream.Dispose()

                    'move file to Moved folder
                    FileIO.FileSystem.MoveFile(DirectoryPath & _file, DirectoryPath_Processed & _file, True)


                    tekst &= " [" & _file & "]"
                    NotifyIcon1.ShowBalloonTip(1500, Me.Text, "Zakończono eksport danych." & vbCrLf & vbCrLf & tekst, ToolTipIcon.Info)
                    myWriter_Log.WriteLine(Format(Now, "yyyy-MM-dd HH:mm:ss") & " ; Zakończono eksport danych." & tekst)
                    myWriter_Log.Flush()

                Catch ex As Exception
                    tekst = "Eksport z błędami! [" & _file & "] " & vbCrLf & ex.Message
                    ' A failure keeps its balloon up for 150000 ms instead of 1500, and the loop
                    ' goes on with the next file.
                    NotifyIcon1.ShowBalloonTip(150000, Me.Text, "Zakończono eksport danych." & vbCrLf & vbCrLf & tekst, ToolTipIcon.Info)
                    myWriter_Log.WriteLine(Format(Now, "yyyy-MM-dd HH:mm:ss") & " ; Zakończono eksport danych." & tekst)
                    myWriter_Log.Flush()
                End Try
                Application.DoEvents()
            Next
        Else
            NotifyIcon1.ShowBalloonTip(1500, Me.Text, "Zakończono eksport danych." & vbCrLf & vbCrLf & "Brak danych do eksportu.", ToolTipIcon.Info)
            myWriter_Log.WriteLine(Format(Now, "yyyy-MM-dd HH:mm:ss") & " ; Zakończono eksport danych.Brak danych do eksportu.")
            myWriter_Log.Flush()
        End If
        Catch ex As Exception
            ' Errors outside the per-file Try, such as in building the XML or listing the folder,
            ' end the run here; the steps below still run.
            myWriter_Log.WriteLine(Format(Now, "yyyy-MM-dd HH:mm:ss") & " ; Eksport z błędami! " & ex.Message)
        End Try

        myWriter_Log.Flush()
        myWriter_Log.Close()

        ' With automatic mode on, the countdown restarts from the chosen interval; with it off,
        ' Timer1 stays stopped.
        Timer1.Enabled = CheckBox_Automat.Checked
        If CheckBox_Automat.Checked Then
            __czas = NumericUpDown1.Value
            Label_kolejne.Text = "Kojejny eksport za " & __czas & " min."
            Label_kolejne.Visible = True
        End If
        TS_ProgressBar.Visible = False
        TSL_Status.Visible = True
        TSL_Status.Text = "Oczekiwanie na eksport..."

    End Sub
#End Region

    ''' <summary>
    ''' Counts down one step per tick. Starting from __czas = 2, the first tick shows 2 and leaves
    ''' 1, and the second shows 1 and leaves 0. The third tick runs Eksport, which in automatic mode
    ''' sets __czas back to the interval, say 60, so the label shows 60 and 59 is left.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        ' Ticks that arrive before Form1_Load has finished are ignored, even though
        ' CheckBox_Automat can enable Timer1 during the load.
        If _load Then Exit Sub

        If __czas = 0 Then
            Eksport()
        End If
        Label_kolejne.Text = "Kojejny eksport za " & __czas & " min."

        __czas -= 1
        Label_kolejne.Refresh()
    End Sub

    ''' <summary>
    ''' GroupBox1 and Timer1 follow the box even during load, so a saved Automat value of 1 starts
    ''' the timer on startup; only the write to the setting is skipped while _load is True.
    ''' </summary>
    Private Sub CheckBox_Automat_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles CheckBox_Automat.CheckedChanged
        GroupBox1.Enabled = CheckBox_Automat.Checked
        Timer1.Enabled = CheckBox_Automat.Checked

        If _load Then Exit Sub
        Rejestr_Zapisz("Automat", IIf(CheckBox_Automat.Checked, "1", "0"))

    End Sub

    ''' <summary>
    ''' Hiding the taskbar button while minimized leaves NotifyIcon1 as the way back to the window.
    ''' </summary>
    Private Sub Form1_SizeChanged(sender As Object, e As EventArgs) Handles MyBase.SizeChanged

        If WindowState = FormWindowState.Minimized Then
            ShowInTaskbar = False
        Else
            ShowInTaskbar = True
        End If

    End Sub

    ''' <summary>
    ''' Double-clicking the tray icon restores the window, and the SizeChanged handler then keeps
    ''' the taskbar button shown.
    ''' </summary>
    Private Sub NotifyIcon1_MouseDoubleClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick
        WindowState = FormWindowState.Normal
        ' Under Mono the window made anew for ShowInTaskbar = False reads as Normal while minimized,
        ' so WindowState alone does not restore it; ShowInTaskbar = True makes it anew, restored.
        ShowInTaskbar = True
    End Sub


    Private Function Przygotuj_Plik(_Grupa As String, _Symbol_Magazynu As String, _CenaBruttoLP As Integer, _CenaNettoLP As Integer) As String
        LOG_Zapisz_do_LOGu("Start zapytania SQL...")
        writeFileLOG.Flush()

        Dim sql As String = ""
        sql &= " declare @Grupa as nvarchar(max), @Symbol_Magazynu nvarchar(max), @CenaBruttoLP as int , @CenaNettoLP as int " & vbCrLf
        ' Text values become T-SQL string literals with each single quote doubled, so O'Neil turns
        ' into 'O''Neil'; the price numbers are Integers and are inserted as digits.
        sql &= " set @Grupa = '" & Replace(_Grupa, "'", "''") & "' " & vbCrLf
        sql &= " set @Symbol_Magazynu = '" & Replace(_Symbol_Magazynu, "'", "''") & "' " & vbCrLf
        sql &= " set @CenaBruttoLP = " & _CenaBruttoLP & " " & vbCrLf
        sql &= " set @CenaNettoLP = " & _CenaNettoLP & " " & vbCrLf
        sql &= " Declare @Twes_ESklepFlaga_Nowosc as int, @Twes_ESklepFlaga_Promocja as int, @Twes_ESklepFlaga_ProduktzGazetki as int, @Twes_ESklepFlaga_ProduktPolecany as int, "
        sql &= " @Twes_ESklepFlaga_Wyprzedaz as int, @Twes_ESklepFlaga_SuperJakosc as int, @Twes_ESklepFlaga_SuperCena as int, @Twes_ESklepFlaga_NajlepiejOceniany as int,"
        sql &= " @Twes_ESklepFlaga_RekomendacjaSprzedawcy as int, @Twes_ESklepFlaga_Nagroda as int"
        sql &= " declare @Wiersze nvarchar(max) = '<?xml version=""1.0"" encoding=""utf-8""?>' + char(13) + char(10) + '<data>' " & vbCrLf
        sql &= " DECLARE @DstStatus as int, @Twr_Nazwa as NVARCHAR(255), @Cena_Netto as decimal(17,4), @Cena_Brutto as decimal(17,4), @Twr_EAN as VARCHAR(40), @Twr_NumerKat as VARCHAR(40), @Twr_Stawka as decimal(5,2), @Twr_TwrId as int, @Twr_Kod as nvarchar(20), @Ilosc as decimal(18,0), @Cena as decimal(18,2), @Mag_Symbol as nvarchar(200), @Mag_MagId as int , @Twr_Opis as nvarchar(max) " & vbCrLf
        sql &= " , @Twr_JMWysCm as int , @Twr_JMSzerCm as int , @Twr_JMDlugCm as int , @Twr_WagaKG as decimal(15,4) , @Twr_JM as nvarchar(20) , @Twr_Producent as nvarchar(250) " & vbCrLf
        sql &= " declare @GrupaID as int " & vbCrLf
        ' @GrupaID is the TwG_GIDNumer of the group whose code is @Grupa; if no such code exists
        ' it stays NULL, and the group test below then matches no product.
        sql &= " SELECT   @GrupaID =  TwG_GIDNumer FROM CDN.TwrGrupy WHERE (TwG_GIDTyp = - 16) AND (TwG_GrOTyp = - 16) AND (TwG_Kod = @Grupa) " & vbCrLf
        sql &= " DECLARE GenerujWiersz CURSOR FOR  " & vbCrLf
        ' DstStatus adds up Twes_ESklepStatus * 10 + Twes_ESklepDostepnosc over the product's
        ' TwrESklep rows; one row with status 1 and availability 2 gives 12.
        sql &= " SELECT  " & IIf(_Czy_Wersja_Demo, " top(10) ", "") & " Twr_NumerKat, ((select sum(Twes_ESklepStatus *10 + Twes_ESklepDostepnosc) from cdn.TwrESklep where Twes_TwrId = Twr_TwrId)) as DstStatus, Twr_Nazwa, Twr_EAN, Twr_Stawka, Twr_TwrId, Twr_Kod, ISNULL " & vbCrLf
        ' Here availability uses the Ilosc column of dbo.JK_Dostepne_MagTwr, for the warehouse of
        ' each grouped row.
        sql &= " ((SELECT     Ilosc FROM         dbo.JK_Dostepne_MagTwr(GETDATE(), CDN.Magazyny.Mag_MagId, CDN.Towary.Twr_TwrId) AS JK_Dostepne_MagTwr_1), 0) AS Ilosc,  " & vbCrLf
        sql &= " SUM(CDN.TraSElem.TrS_Wartosc) / SUM(CDN.TraSElem.TrS_Ilosc) AS Cena, CDN.Magazyny.Mag_Symbol, CDN.Magazyny.Mag_MagId, " & vbCrLf
        sql &= " (SELECT     TwC_Wartosc FROM          CDN.TwrCeny WHERE      (TwC_TwCNumer = @CenaBruttoLP) AND (TwC_TwrID = CDN.Towary.Twr_TwrId)) AS Cena_Brutto, " & vbCrLf
        sql &= " (SELECT     TwC_Wartosc FROM          CDN.TwrCeny AS TwrCeny_1 WHERE      (TwC_TwCNumer = @CenaNettoLP) AND (TwC_TwrID = CDN.Towary.Twr_TwrId)) AS Cena_Netto, Twr_Opis  " & vbCrLf
        sql &= " , Twr_JMWysCm , Twr_JMSzerCm , Twr_JMDlugCm , Twr_WagaKG , Twr_JM , isnull((select Prd_Nazwa from CDN.Producenci where Prd_PrdId = Twr_PrdID),'') " & vbCrLf
        ' Joining TraSElem gives one row per product and warehouse after the GROUP BY, and the
        ' HAVING clause then keeps only the warehouse whose trimmed symbol equals
        ' @Symbol_Magazynu.
        sql &= " FROM         CDN.Towary INNER JOIN CDN.TraSElem ON CDN.Towary.Twr_TwrId = CDN.TraSElem.TrS_TwrId INNER JOIN CDN.Magazyny ON CDN.TraSElem.TrS_MagId = CDN.Magazyny.Mag_MagId " & vbCrLf
        ' A product must also have TrS_TrSIdDost equal to TrS_TrSID, be active, have a net price
        ' above 0, a non-blank name and a non-zero weight, and have Twes_Udostepnij = 1 on its
        ' first TwrESklep row.
        sql &= " WHERE     (CDN.TraSElem.TrS_TrSIdDost = CDN.TraSElem.TrS_TrSID) and Twr_NieAktywny = 0 " & vbCrLf
        sql &= "  and  (SELECT     TwC_Wartosc FROM          CDN.TwrCeny AS TwrCeny_1 WHERE      (TwC_TwCNumer = @CenaNettoLP) AND (TwC_TwrID = CDN.Towary.Twr_TwrId)) > 0  " & vbCrLf
        sql &= " and  rtrim(ltrim(Twr_Nazwa)) <> ''  " & vbCrLf
        sql &= " and  Twr_WagaKG <> 0  " & vbCrLf
        sql &= " and  isnull((SELECT top(1) Twes_Udostepnij FROM CDN.TwrESklep WHERE (Twes_TwrId = Twr_TwrId)),0) = 1 " & vbCrLf
        ' A product qualifies when it sits directly in the chosen group or in any group whose
        ' Sciezka starts with the chosen group's Sciezka followed by ' \'; a path 'A \ B' admits
        ' 'A \ B \ C' but not 'A \ BC'.
        sql &= " and exists(SELECT     TwG_GIDNumer FROM         CDN.TwrGrupy WHERE     (TwG_GrONumer = @GrupaID OR TwG_GrONumer IN (SELECT GIDNumer FROM dbo.JK_TwrGrupyView WHERE Sciezka like (SELECT Sciezka FROM dbo.JK_TwrGrupyView WHERE GIDNumer = @GrupaID) + ' \%')) AND (TwG_GIDTyp = 16) AND (TwG_GrOTyp = - 16) AND (TwG_GIDNumer = Twr_TwrId)) " & vbCrLf
        sql &= " GROUP BY Twr_NumerKat, Twr_Nazwa, CDN.Towary.Twr_TwrId, CDN.Towary.Twr_Kod, CDN.Magazyny.Mag_Symbol, CDN.Magazyny.Mag_MagId, CDN.Towary.Twr_EAN, CDN.Towary.Twr_Stawka, Twr_Opis " & vbCrLf
        sql &= " , Twr_JMWysCm , Twr_JMSzerCm , Twr_JMDlugCm , Twr_WagaKG , Twr_JM , Twr_PrdID " & vbCrLf
        sql &= " HAVING      (rtrim(ltrim(CDN.Magazyny.Mag_Symbol)) = rtrim(ltrim(@Symbol_Magazynu))) " & vbCrLf
        ' Each FETCH must list the variables in the same order as the cursor's select list; the
        ' second FETCH at the loop end repeats that list.
        sql &= " OPEN GenerujWiersz " & vbCrLf
        sql &= " FETCH NEXT FROM GenerujWiersz " & vbCrLf
        sql &= " 	INTO  @Twr_NumerKat, @DstStatus, @Twr_Nazwa, @Twr_EAN, @Twr_Stawka, @Twr_TwrId, @Twr_Kod, @Ilosc, @Cena, @Mag_Symbol, @Mag_MagId, @Cena_Brutto, @Cena_Netto, @Twr_Opis , @Twr_JMWysCm , @Twr_JMSzerCm , @Twr_JMDlugCm , @Twr_WagaKG , @Twr_JM , @Twr_Producent " & vbCrLf
        sql &= " 		WHILE @@FETCH_STATUS = 0 " & vbCrLf
        sql &= " 			BEGIN " & vbCrLf
        sql &= " 	select @Wiersze = @Wiersze  " & vbCrLf
        ' Under SQL Server's default CONCAT_NULL_YIELDS_NULL setting, a NULL in any concatenated
        ' value, such as a missing EAN or price, makes @Wiersze NULL for the rest of the batch;
        ' the DBNull check after the query then returns an empty string.
        sql &= " +'  <post>'  + char(13) + char(10) " & vbCrLf
        sql &= " +'    <Title><![CDATA[' + isnull((SELECT top(1) TwrJ_NazwaHTML FROM CDN.TwrJezykObcy WHERE (TwrJ_TwrID = @Twr_TwrId) AND (TwrJ_JezykID = 1) AND (TwrJ_eSklepID <> 0)),'') + ']]></Title>'  + char(13) + char(10) " & vbCrLf
        sql &= " +'    <Content><![CDATA[' + isnull((SELECT top(1) TwrJ_OpisHTML FROM CDN.TwrJezykObcy WHERE (TwrJ_TwrID = @Twr_TwrId) AND (TwrJ_JezykID = 1) AND (TwrJ_eSklepID <> 0)),'') + ']]></Content>'  + char(13) + char(10) " & vbCrLf
        sql &= " +'    <Excerpt><![CDATA[' + @Twr_Kod + ']]></Excerpt>'  + char(13) + char(10) " & vbCrLf
        sql &= " +'    <EAN>' + @Twr_EAN + '</EAN>'  + char(13) + char(10) " & vbCrLf
        sql &= " +'    <Sku>' + @Twr_NumerKat + '</Sku>'  + char(13) + char(10) " & vbCrLf
        sql &= " +'    <Price>' + REPLACE(cast(@Cena_Netto as nvarchar(max)),',', '.') + '</Price>'  + char(13) + char(10) " & vbCrLf
        sql &= " +'    <RegularPrice>' + REPLACE(cast(@Cena_Brutto as nvarchar(max)),',', '.') + '</RegularPrice>'  + char(13) + char(10) " & vbCrLf
        sql &= " +'    <SalePrice>' + REPLACE(cast(@Cena_Netto as nvarchar(max)),',', '.') + '</SalePrice>'  + char(13) + char(10) " & vbCrLf
        ' StockStatus compares text, not numbers: 5 gives '5', which sorts after '0', so instock;
        ' 0 gives '0', which is not greater, so brak.
        sql &= " +'    <StockStatus>' + case when REPLACE(cast(@Ilosc as nvarchar(max)),',', '.') > '0' then 'instock' else 'brak' end + '</StockStatus>'  + char(13) + char(10) " & vbCrLf
        ' Stock is capped at 10000, so 12000 is written as 10000.
        sql &= " +'    <Stock>' + REPLACE(cast(case when @Ilosc >10000 then 10000 else @Ilosc end as nvarchar(max)),',', '.') + '</Stock>'  + char(13) + char(10) " & vbCrLf
        sql &= " --+'    <Featured>http://shop.example/wp-content/uploads/2020/07/vds-paneel-zv-040_lr_0.jpg</Featured>'  + char(13) + char(10) " & vbCrLf
        sql &= " +'    <Tagi>visible</Tagi>'  + char(13) + char(10) " & vbCrLf
        sql &= " declare @Grupy as nvarchar(4000)  " & vbCrLf
        sql &= " declare @Palka as int  " & vbCrLf
        ' @Palka is reset for every product and marks whether a category was already written, so '
        ' | ' goes only between names: two categories X and Y give X | Y.
        sql &= " set @Palka = 0  " & vbCrLf
        sql &= " DECLARE GenerujWiersz2 CURSOR FOR  " & vbCrLf
        ' Each category is text cut from the Sciezka of a group that holds the product below the
        ' chosen group, with the chosen group's name replaced out by REPLACE before SUBSTRING
        ' trims the front.
        sql &= " SELECT   LTRIM(SUBSTRING( replace(Sciezka , '  \ ' + (select top(1) TwG_Nazwa FROM CDN.TwrGrupy where TwG_GIDNumer = @GrupaID) ,''), CHARINDEX(' \ ', replace(Sciezka , ' \ ' + (select top(1) TwG_Nazwa FROM CDN.TwrGrupy where TwG_GIDNumer = @GrupaID) ,'')) + 1, 4000)) as Sciezka FROM CDN.TwrGrupy JOIN dbo.JK_TwrGrupyView on TwG_GRONumer = GIDNumer WHERE TwG_GIDNumer= @Twr_TwrId AND TwG_GIDTyp = 16 and Sciezka like (SELECT Sciezka FROM dbo.JK_TwrGrupyView WHERE GIDNumer = @GrupaID) + ' \%' " & vbCrLf
        sql &= " OPEN GenerujWiersz2  " & vbCrLf
        sql &= " Declare @Grupa2 nvarchar(4000) = ''  " & vbCrLf
        sql &= " 				select @Wiersze = @Wiersze +'<Kategorieproduktw><![CDATA[' " & vbCrLf
        sql &= " FETCH NEXT FROM GenerujWiersz2 INTO  @Grupy  " & vbCrLf
        sql &= " 		WHILE @@FETCH_STATUS = 0 " & vbCrLf
        sql &= " 			BEGIN " & vbCrLf
        sql &= " 				if @Palka > 0 select @Grupa2 = @Grupa2 + ' | ' " & vbCrLf
        sql &= " 				if @Palka = 0 set @Palka = 1 " & vbCrLf
        sql &= " 				select @Grupa2 = @Grupa2 + isnull( @Grupy , '') " & vbCrLf
        sql &= " 				FETCH NEXT FROM GenerujWiersz2 INTO @Grupy " & vbCrLf
        sql &= " 			END  " & vbCrLf
        sql &= " 				select @Wiersze = @Wiersze + @Grupa2 " & vbCrLf
        sql &= " 				select @Wiersze = @Wiersze +']]></Kategorieproduktw>'  + char(13) + char(10) " & vbCrLf
        sql &= " CLOSE GenerujWiersz2; DEALLOCATE GenerujWiersz2; " & vbCrLf
        ' Starts a new concatenation, since the category cursor statements split the first one.
        sql &= " select @Wiersze = @Wiersze +''   " & vbCrLf
        sql &= " --+'    <Tagiproduktw></Tagiproduktw>'  + char(13) + char(10) " & vbCrLf
        sql &= " +'    <Weight>' + REPLACE(cast(isnull(@Twr_WagaKG,0) as nvarchar(max)),',', '.') + '</Weight>'  + char(13) + char(10) " & vbCrLf
        sql &= " +'    <Length>' + REPLACE(cast(isnull(@Twr_JMDlugCm,0) as nvarchar(max)),',', '.') + '</Length>'  + char(13) + char(10) " & vbCrLf
        sql &= " +'    <Width>' + REPLACE(cast(isnull(@Twr_JMSzerCm,0) as nvarchar(max)),',', '.') + '</Width>'  + char(13) + char(10) " & vbCrLf
        sql &= " +'    <Height>' + REPLACE(cast(isnull(@Twr_JMWysCm,0) as nvarchar(max)),',', '.') + '</Height>'  + char(13) + char(10) " & vbCrLf
        sql &= " --+'    <ProductImageGallery>164,165</ProductImageGallery>'  + char(13) + char(10) " & vbCrLf
        sql &= " --+'    <DefaultAttributes></DefaultAttributes>'  + char(13) + char(10) " & vbCrLf
        ' @DstStatus is cast to nvarchar(2), so the Status element holds up to two characters.
        sql &= " +'    <Status>' + cast(@DstStatus as nvarchar(2)) + '</Status>'  + char(13) + char(10) " & vbCrLf
        sql &= " --+'    <!-- przykład atrybutu -->'  + char(13) + char(10) " & vbCrLf
        sql &= " +'    <AttributeNamepa_JM><![CDATA[' + @Twr_JM + ']]></AttributeNamepa_JM>'  + char(13) + char(10) " & vbCrLf
        sql &= " +'    <AttributeNamepa_Producent><![CDATA[' + @Twr_Producent + ']]></AttributeNamepa_Producent>'  + char(13) + char(10) " & vbCrLf
        sql &= " declare @DeA_DeaID as nvarchar(50), @DeA_Kod as nvarchar(50),  @TwA_WartoscTxt as nvarchar(250) " & vbCrLf
        sql &= " DECLARE GenerujWiersz1 CURSOR FOR  " & vbCrLf
        ' Only attributes marked for the e-shop (TwA_ESklep <> 0) are listed. Each becomes an
        ' element named AttributeNamepa_ plus the attribute definition ID, and a value of '0' is
        ' written as empty.
        sql &= " SELECT   CAST( DeA_DeaID as nvarchar(50)), DeA_Kod,  TwA_WartoscTxt FROM         CDN.TwrAtrybuty INNER JOIN CDN.DefAtrybuty ON CDN.TwrAtrybuty.TwA_DeAId = CDN.DefAtrybuty.DeA_DeAId WHERE     (TwA_TwrId = @Twr_TwrId) AND (TwA_ESklep <>0) " & vbCrLf
        sql &= " OPEN GenerujWiersz1  " & vbCrLf
        sql &= " FETCH NEXT FROM GenerujWiersz1 INTO  @DeA_DeaID , @DeA_Kod,  @TwA_WartoscTxt " & vbCrLf
        sql &= " 		WHILE @@FETCH_STATUS = 0 " & vbCrLf
        sql &= " 			BEGIN " & vbCrLf
        sql &= " 				select @Wiersze = @Wiersze +'    <AttributeNamepa_' + @DeA_DeaID + '><![CDATA[' + case when @TwA_WartoscTxt ='0' then '' else @TwA_WartoscTxt end + ']]></AttributeNamepa_' + @DeA_DeaID + '>'  + char(13) + char(10) " & vbCrLf
        sql &= " 				FETCH NEXT FROM GenerujWiersz1 INTO @DeA_DeaID , @DeA_Kod,  @TwA_WartoscTxt " & vbCrLf
        sql &= " 			END  " & vbCrLf
        sql &= " CLOSE GenerujWiersz1; DEALLOCATE GenerujWiersz1; " & vbCrLf
        ' The ten flags come from the product's TwrESklep row; in the elements below, a flag of 0
        ' is written as empty text and 1 as 1.
        sql &= " select @Twes_ESklepFlaga_Nowosc=Twes_ESklepFlaga_Nowosc, @Twes_ESklepFlaga_Promocja=Twes_ESklepFlaga_Promocja, @Twes_ESklepFlaga_ProduktzGazetki=Twes_ESklepFlaga_ProduktzGazetki, @Twes_ESklepFlaga_ProduktPolecany=Twes_ESklepFlaga_ProduktPolecany, "
        sql &= " @Twes_ESklepFlaga_Wyprzedaz=Twes_ESklepFlaga_Wyprzedaz, @Twes_ESklepFlaga_SuperJakosc=Twes_ESklepFlaga_SuperJakosc, @Twes_ESklepFlaga_SuperCena=Twes_ESklepFlaga_SuperCena, @Twes_ESklepFlaga_NajlepiejOceniany=Twes_ESklepFlaga_NajlepiejOceniany,"
        sql &= " @Twes_ESklepFlaga_RekomendacjaSprzedawcy=Twes_ESklepFlaga_RekomendacjaSprzedawcy, @Twes_ESklepFlaga_Nagroda=Twes_ESklepFlaga_Nagroda "
        sql &= " from cdn.twresklep where Twes_TwrID = @Twr_TwrID "
        sql &= " select @Wiersze = @Wiersze +'    <AttributeNamepa_Nowosc>' + replace(cast( @Twes_ESklepFlaga_Nowosc as nvarchar(1)),'0','') + '</AttributeNamepa_Nowosc>'  + char(13) + char(10) " & vbCrLf
        sql &= " select @Wiersze = @Wiersze +'    <AttributeNamepa_Promocja>' + replace(cast( @Twes_ESklepFlaga_Promocja as nvarchar(1)),'0','') + '</AttributeNamepa_Promocja>'  + char(13) + char(10) " & vbCrLf
        sql &= " select @Wiersze = @Wiersze +'    <AttributeNamepa_ProduktzGazetki>' + replace(cast( @Twes_ESklepFlaga_ProduktzGazetki as nvarchar(1)),'0','') + '</AttributeNamepa_ProduktzGazetki>'  + char(13) + char(10) " & vbCrLf
        sql &= " select @Wiersze = @Wiersze +'    <AttributeNamepa_ProduktPolecany>' + replace(cast( @Twes_ESklepFlaga_ProduktPolecany as nvarchar(1)),'0','') + '</AttributeNamepa_ProduktPolecany>'  + char(13) + char(10) " & vbCrLf
        sql &= " select @Wiersze = @Wiersze +'    <AttributeNamepa_Wyprzedaz>' + replace(cast( @Twes_ESklepFlaga_Wyprzedaz as nvarchar(1)),'0','') + '</AttributeNamepa_Wyprzedaz>'  + char(13) + char(10) " & vbCrLf
        sql &= " select @Wiersze = @Wiersze +'    <AttributeNamepa_SuperJakosc>' + replace(cast( @Twes_ESklepFlaga_SuperJakosc as nvarchar(1)),'0','') + '</AttributeNamepa_SuperJakosc>'  + char(13) + char(10) " & vbCrLf
        sql &= " select @Wiersze = @Wiersze +'    <AttributeNamepa_SuperCena>' + replace(cast( @Twes_ESklepFlaga_SuperCena as nvarchar(1)),'0','') + '</AttributeNamepa_SuperCena>'  + char(13) + char(10) " & vbCrLf
        sql &= " select @Wiersze = @Wiersze +'    <AttributeNamepa_NajlepiejOceniany>' + replace(cast( @Twes_ESklepFlaga_NajlepiejOceniany as nvarchar(1)),'0','') + '</AttributeNamepa_NajlepiejOceniany>'  + char(13) + char(10) " & vbCrLf
        sql &= " select @Wiersze = @Wiersze +'    <AttributeNamepa_RekomendacjaSprzedawcy>' + replace(cast( @Twes_ESklepFlaga_RekomendacjaSprzedawcy as nvarchar(1)),'0','') + '</AttributeNamepa_RekomendacjaSprzedawcy>'  + char(13) + char(10) " & vbCrLf
        sql &= " select @Wiersze = @Wiersze +'    <AttributeNamepa_Nagroda>' + replace(cast( @Twes_ESklepFlaga_Nagroda as nvarchar(1)),'0','') + '</AttributeNamepa_Nagroda>'  + char(13) + char(10) " & vbCrLf
        ' Closes the product's element before the next FETCH moves the outer cursor on.
        sql &= " select @Wiersze = @Wiersze +'  </post>'  + char(13) + char(10) " & vbCrLf
        sql &= " --+ '   <towar>' " & vbCrLf
        sql &= " --+ '      <ean></ean>' " & vbCrLf
        sql &= " --+ '      <kod_dostawcy>'+ @Twr_Kod + '</kod_dostawcy>' " & vbCrLf
        sql &= " --+ '      <nazwa></nazwa>' " & vbCrLf
        sql &= " --+ '      <cena_netto_hurt></cena_netto_hurt>' " & vbCrLf
        sql &= " --+ '      <vat>' + REPLACE(@Twr_Stawka,'.', ',') + '</vat>' " & vbCrLf
        sql &= " FETCH NEXT FROM GenerujWiersz " & vbCrLf
        sql &= " 	INTO @Twr_NumerKat, @DstStatus, @Twr_Nazwa, @Twr_EAN, @Twr_Stawka, @Twr_TwrId, @Twr_Kod, @Ilosc, @Cena, @Mag_Symbol, @Mag_MagId, @Cena_Brutto, @Cena_Netto, @Twr_Opis , @Twr_JMWysCm , @Twr_JMSzerCm , @Twr_JMDlugCm , @Twr_WagaKG , @Twr_JM , @Twr_Producent " & vbCrLf
        sql &= " 		END  " & vbCrLf
        sql &= " CLOSE GenerujWiersz; DEALLOCATE GenerujWiersz; " & vbCrLf
        ' The closing tag is added after the cursor is released, and the last SELECT returns the
        ' document as the batch's result row.
        sql &= " select @Wiersze = @Wiersze + '</data>' " & vbCrLf
        sql &= " select @Wiersze " & vbCrLf


        ' The whole batch runs as one command; the returned table holds the final SELECT's single
        ' value.
        Dim DT As DataTable = Tabela_WykonajPolecenie_ExecuteReader(sql)

        LOG_Zapisz_do_LOGu("Koniec zapytania SQL.")
        writeFileLOG.Flush()

        ' Returns an empty string both for no rows and for a NULL document; Eksport then writes no
        ' new file but still uploads what the folder holds.
        If DT.Rows.Count > 0 Then
            If IsDBNull(DT.Rows.Item(0).Item(0)) Then
                LOG_Zapisz_do_LOGu("Błąd! Wynik zapytania SQL zwrócił NULL!")
                writeFileLOG.Flush()
                Return ""
            End If
            LOG_Zapisz_do_LOGu("Wynik zapytania SQL dane pobrane.")
            writeFileLOG.Flush()
            Return DT.Rows.Item(0).Item(0)
        Else
            LOG_Zapisz_do_LOGu("Błąd! Wynik zapytania SQL brak danych do wysyłki (Rows.Count = 0) !")
            writeFileLOG.Flush()
            Return ""
        End If
    End Function


    ''' <summary>
    ''' Sends the CSV to the validate endpoint for _login. Returns the reply body, or "#CBłąd " plus
    ''' the message when the request fails.
    ''' </summary>
    Public Function __header_post_Validate(_dane As String)
        TSL_Status.Text = "Wysyłanie danych do weryfikacji..."
        My.Application.DoEvents()

        Dim _header_post_ As Object = Nothing

        ' The URL is _adresApi, then _login, then /validate, joined without any separator added
        ' before _login.
        Dim request As HttpWebRequest = WebRequest.Create(_adresApi & _login & "/validate")
        request.Headers.Add("x-api-key", _apiKey)
        request.Method = "PUT"
        request.ContentType = "text/csv"
        ' With write buffering off, HttpWebRequest needs ContentLength before GetRequestStream,
        ' which is why the byte length is set first.
        request.AllowWriteStreamBuffering = False

        ' The length is counted in UTF-8 bytes, not characters, so a letter such as ł counts as 2.
        Dim postData As Byte() = System.Text.Encoding.UTF8.GetBytes(_dane)
        request.ContentLength = postData.Length

        TSL_Status.Text = "Wysyłanie danych (logowanie do serwera)..."
        My.Application.DoEvents()

        ' Errors while connecting, writing the body or reading the response turn into "#CBłąd" text.
        Try
        Using stream As System.IO.Stream = request.GetRequestStream()
            stream.Write(postData, 0, postData.Length)
            stream.Close()
        End Using

            Dim myHttpWebResponse As HttpWebResponse
            TSL_Status.Text = "Wysyłanie danych (pobieranie odpowiedzi serwera)..."
            My.Application.DoEvents()

            ' GetResponse throws a WebException for 4xx and 5xx answers, so those end in the catch
            ' and only the exception message comes back, not the reply body.
            myHttpWebResponse = request.GetResponse()
            Dim responseStream As StreamReader = New StreamReader(myHttpWebResponse.GetResponseStream())
            _header_post_ = responseStream.ReadToEnd()
            myHttpWebResponse.Close()
            oo()
        Catch ex As Exception
            _header_post_ = "#CBłąd " & ex.Message
        End Try

        Return _header_post_

    End Function

    ''' <summary>
    ''' Accepts a server certificate only when there are no SSL policy errors.
    ''' </summary>
    Private Function AcceptValidCertificates(ByVal sender As System.Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
        Return sslPolicyErrors = SslPolicyErrors.None
    End Function
    ''' <summary>
    ''' Uploads the CSV under the given file name. Unlike validation, the result starts with the
    ''' status description and the numeric code, such as OK {200}, followed by the reply body.
    ''' </summary>
    Public Function __header_post_Data(_dane As String, _FileName As String)
        TSL_Status.Text = "Wysyłanie danych..."
        My.Application.DoEvents()
        Dim _header_post_ As Object = Nothing


        ' The file name becomes the last URL segment: _adresApi, then _login, then /, then
        ' _FileName.
        Dim request As HttpWebRequest = WebRequest.Create(_adresApi & _login & "/" & _FileName)
        request.Headers.Add("x-api-key", _apiKey)
        ' Adds cache-control: no-cache, which the validate request does not send.
        request.Headers.Add("cache-control", "no-cache")
        request.Method = "PUT"
        request.ContentType = "text/csv"
        request.AllowWriteStreamBuffering = False

        Dim postData As Byte() = System.Text.Encoding.UTF8.GetBytes(_dane)
        request.ContentLength = postData.Length

        TSL_Status.Text = "Wysyłanie danych (logowanie do serwera)..."
        My.Application.DoEvents()

        Try
        Using stream As System.IO.Stream = request.GetRequestStream()
            stream.Write(postData, 0, postData.Length)
            stream.Close()
        End Using

            Dim myHttpWebResponse As HttpWebResponse
            TSL_Status.Text = "Wysyłanie danych (pobieranie odpowiedzi serwera)..."
            My.Application.DoEvents()

            myHttpWebResponse = request.GetResponse()
            Dim responseStream As StreamReader = New StreamReader(myHttpWebResponse.GetResponseStream())
            _header_post_ = myHttpWebResponse.StatusDescription & " {" & myHttpWebResponse.StatusCode & "} " & responseStream.ReadToEnd()
            myHttpWebResponse.Close()
            oo()
        Catch ex As Exception
            _header_post_ = "#CBłąd " & ex.Message
        End Try

        Return _header_post_

    End Function

End Class
