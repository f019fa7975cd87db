Imports JK_ImportVAT_z_US

''' <summary>
''' The program's jobs, each from Form1 through its buttons and the real dialogs.
''' </summary>
Public Class Form1Tests

    ''' <summary>
    ''' Semicolon-separated header of the sale file: six named columns and K_17 to K_33, 23 in all;
    ''' Wiersz places each field under its name here.
    ''' </summary>
    Private Const SPRZEDAZ As String = "DOWODSPRZEDAZY;DATAWYSTAWIENIA;DATASPRZEDAZY;NRKONTRAHENTA;NAZWAKONTRAHENTA;ADRESKONTRAHENTA;" &
        "K_17;K_18;K_19;K_20;K_21;K_22;K_23;K_24;K_25;K_26;K_27;K_28;K_29;K_30;K_31;K_32;K_33"
    Private Const ZAKUP As String = "DOWODZAKUPU;DATAZAKUPU;DATAWPLYWU;NRDOSTAWCY;NAZWADOSTAWCY;ADRESDOSTAWCY;K_43;K_44;K_45;K_46;K_47"

    <Fact>
    Public Sub Form1_otwiera_sie_z_wylaczonym_importem_i_siatka()
        ' Every test runs on the single STA thread of Na_Watku_UI, where Form1's default instance
        ' lives, so its dialogs and timers work.
        Na_Watku_UI(Sub()
                        ' Cleared first so the NotNull check below can only pass if opening the
                        ' form assigned the grid again.
                        Wczytaj_CSV_z_US.JKDGV = Nothing
                        Dim _Form = Otworz_Form1()
                        ' Before any load the import button is expected off and its text without a
                        ' document count.
                        Assert.False(_Form.Button_Zapisz.Enabled)
                        Assert.Equal("Rozpocznij import", _Form.Button_Zapisz.Text)
                        Assert.NotNull(Wczytaj_CSV_z_US.JKDGV)
                    End Sub)
    End Sub

    <Fact>
    Public Sub Sprzedaz_z_jednego_pliku_UTF8()
        Na_Watku_UI(Sub()
                        Dim _Form = Otworz_Form1()
                        ' The setting lives under the current user's registry key and outlasts the
                        ' test, so each test writes the encoding it needs before loading.
                        Rejestr_Zapisz("Typ kodowania pliku", "UTF-8", False)
                        ' Rows in file order: FV/2/24, FV/3/24, one with no number, FV/1/24,
                        ' fv/2/24 with a trailing space, and FV/4/24 with a four-digit year.
                        Dim _Plik = Zapisz_CSV(Nowy_Folder(), "sprzedaz.csv", Encoding.UTF8, SPRZEDAZ,
                            Wiersz(SPRZEDAZ, "DOWODSPRZEDAZY=FV/2/24", "DATAWYSTAWIENIA=05.03.24", "DATASPRZEDAZY=06.03.24", "NRKONTRAHENTA=DE811569869",
                                   "NAZWAKONTRAHENTA=Przedsiębiorstwo Handlowe Łódź Zażółć Gęślą Jaźń Spółka z ograniczoną odpowiedzialnością",
                                   "ADRESKONTRAHENTA=ul. Lipowa 3, 00-950 Warszawa", "K_19=1000.00", "K_20=230.00"),
                            Wiersz(SPRZEDAZ, "DOWODSPRZEDAZY=FV/3/24", "DATASPRZEDAZY=10.04.24", "NRKONTRAHENTA=BRAK", "NAZWAKONTRAHENTA=Anna Nowak",
                                   "K_21=20.00", "K_31=50.00"),
                            Wiersz(SPRZEDAZ, "NRKONTRAHENTA=5261040828", "K_19=999.00", "K_20=229.77"),
                            Wiersz(SPRZEDAZ, "DOWODSPRZEDAZY=FV/1/24", "DATAWYSTAWIENIA=01.02.24", "NRKONTRAHENTA=5261040828",
                                   "NAZWAKONTRAHENTA=Jan Kowalski", "ADRESKONTRAHENTA=Bez przecinka 4", "K_23=100.00", "K_24=7.50"),
                            Wiersz(SPRZEDAZ, "DOWODSPRZEDAZY=fv/2/24 ", "K_17=100.00", "K_18=8.00"),
                            Wiersz(SPRZEDAZ, "DOWODSPRZEDAZY=FV/4/24", "DATAWYSTAWIENIA=05.03.2024", "K_19=10.00", "K_20=2.30"))

                        ' A four-digit year is reported, and the document stays without dates.
                        Assert.Equal({"#CBłąd rozpoznania dat!"}, Kliknij(_Form.Button_Sprzedaz, False, _Plik))

                        Dim _Dok = Dokumenty()
                        ' Four documents from six rows: the numberless row is expected dropped,
                        ' fv/2/24 merged into FV/2/24, and the list in number order, not file
                        ' order.
                        Assert.Equal({"FV/1/24", "FV/2/24", "FV/3/24", "FV/4/24"}, _Dok.Select(Function(d) d.NrDokumentu))
                        ' FV/4/24 is last; its 05.03.2024 date was the one reported, so the field
                        ' keeps the default Date.MinValue.
                        Assert.Equal(Date.MinValue, _Dok(3).DataWystawienia)
                        Assert.All(_Dok, Sub(d)
                                             Assert.Equal(Dokument_VAT_Class._TypRejestru.Sprzedaz, d.TypRejestru)
                                             Assert.Equal("Sprzedaż", d.Rejestr)
                                             Assert.Equal("PLN", d.Waluta)
                                         End Sub)

                        ' Rows of one number in any case make one document; the sale date and the
                        ' issue date stand in for each other.
                        With _Dok(1)
                            ' Two-digit years are read as day.month.year: 05.03.24 gives 5 March
                            ' 2024.
                            Assert.Equal(New Date(2024, 3, 5), .DataWystawienia)
                            Assert.Equal(New Date(2024, 3, 6), .DataOperacji)
                            ' Kod keeps the number as written; Kraj and NIP match the split of
                            ' NIP_rozbij_na_NIP_i_kraj, letters DE first.
                            Assert.Equal("DE811569869", .Podmiot.Kod)
                            Assert.Equal("DE", .Podmiot.Kraj)
                            Assert.Equal("811569869", .Podmiot.NIP)
                            ' Matches the 50-character rule of Nazwa_rozbij_na_123: the first six
                            ' words make 48 characters, and adding the next word Spółka would
                            ' reach 55, so the rest starts Nazwa2.
                            Assert.Equal("Przedsiębiorstwo Handlowe Łódź Zażółć Gęślą Jaźń", .Podmiot.Nazwa1)
                            Assert.Equal("Spółka z ograniczoną odpowiedzialnością", .Podmiot.Nazwa2)
                            ' The address splits at its comma: the street before it, then the
                            ' postal code and city after.
                            Assert.Equal("ul. Lipowa 3", .Podmiot.Adres.Ulica)
                            Assert.Equal("00-950", .Podmiot.Adres.KodPocztowy)
                            Assert.Equal("Warszawa", .Podmiot.Adres.Miasto)
                            ' Positions read netto/VAT/rate/flag: the K_19/K_20 pair gives 1000 at
                            ' 23, and the merged lower-case row adds its K_17/K_18 pair, 100 at 8.
                            Assert.Equal("1000/230/23/w_kwocie | 100/8/8/w_kwocie", Pozycje(_Dok(1)))
                            Assert.Equal(RodzajTransakcji_Enum.tA_, .RodzajTransakcji)
                        End With
                        With _Dok(0)
                            ' FV/1/24 gave only the issue date, so 01.02.24 fills the operation
                            ' date too.
                            Assert.Equal(New Date(2024, 2, 1), .DataOperacji)
                            ' No leading letters, so Kraj stays empty and the whole number goes to
                            ' NIP.
                            Assert.Equal("", .Podmiot.Kraj)
                            Assert.Equal("5261040828", .Podmiot.NIP)
                            Assert.Equal("Bez przecinka 4", .Podmiot.Adres.Ulica)
                            ' The rate is 8 though 7.50 of 100 is 7.5 percent, so the rate is
                            ' expected to follow the column pair, not the amounts.
                            Assert.Equal("100/7.5/8/w_kwocie", Pozycje(_Dok(0)))
                            Assert.Equal(RodzajTransakcji_Enum.tI_, .RodzajTransakcji)
                        End With
                        With _Dok(2)
                            ' Only the sale date 10.04.24 was given, and it fills the issue date
                            ' as well.
                            Assert.Equal(New Date(2024, 4, 10), .DataWystawienia)
                            Assert.Equal("", .Podmiot.Kod)
                            ' K_21 alone gives a WSP-flagged position and K_31 alone a zero-rate
                            ' one, both with no VAT.
                            Assert.Equal("20/0/0/WSP | 50/0/0/w_kwocie", Pozycje(_Dok(2)))
                            Assert.Equal(RodzajTransakcji_Enum.tO_, .RodzajTransakcji)
                        End With

                        ' One grid row per document, four, as Odswiez_DGV builds them.
                        Assert.Equal(4, _Form.DataGridView_Dokumenty.Rows.Count)
                        ' Odswiez_DGV sums the positions of each row: FV/2/24 has 1000 + 100 =
                        ' 1100 netto.
                        Assert.Equal(1100.0, _Form.DataGridView_Dokumenty.Rows(1).Cells("Netto").Value)
                        Assert.True(_Form.Button_Zapisz.Enabled)
                        ' After a load the button is on and its text ends with the number of
                        ' documents.
                        Assert.Equal("Rozpocznij import, liczba dokumentów: 4", _Form.Button_Zapisz.Text)
                    End Sub)
    End Sub

    <Fact>
    Public Sub Zakup_z_jednego_pliku_UTF8()
        Na_Watku_UI(Sub()
                        Dim _Form = Otworz_Form1()
                        Rejestr_Zapisz("Typ kodowania pliku", "UTF-8", False)
                        Dim _Plik = Zapisz_CSV(Nowy_Folder(), "zakup.csv", Encoding.UTF8, ZAKUP,
                            Wiersz(ZAKUP, "DOWODZAKUPU=FZ/1", "DATAZAKUPU=02.01.24", "DATAWPLYWU=05.01.24", "NRDOSTAWCY=PL5261040828",
                                   "NAZWADOSTAWCY=Hurtownia Świętokrzyska", "ADRESDOSTAWCY=ul. Żelazna 5, 25-001 Kielce", "K_43=200.00", "K_44=16.00"),
                            Wiersz(ZAKUP, "DOWODZAKUPU=FZ/2", "DATAZAKUPU=10.02.24", "NRDOSTAWCY=5261040828", "NAZWADOSTAWCY=Jan Kowalski",
                                   "K_43=50.00", "K_45=100.00", "K_46=23.00"),
                            Wiersz(ZAKUP, "DOWODZAKUPU=FZ/1", "K_47=5.00"))

                        ' A clean purchase file raises no message boxes, so Kliknij returns an
                        ' empty list of titles.
                        Assert.Empty(Kliknij(_Form.Button_Zakup, False, _Plik))

                        Dim _Dok = Dokumenty()
                        ' The two FZ/1 rows make one document, its positions collected from both.
                        Assert.Equal({"FZ/1", "FZ/2"}, _Dok.Select(Function(d) d.NrDokumentu))
                        ' The issue date is the date of receipt, else the purchase date.
                        With _Dok(0)
                            Assert.Equal(Dokument_VAT_Class._TypRejestru.Zakup, .TypRejestru)
                            Assert.Equal("Zakup", .Rejestr)
                            ' Purchases are expected as Naliczony, with register name Zakup.
                            Assert.Equal(Dokument_Typ_NB_Enum.Naliczony, .Typ_NB)
                            ' DATAWPLYWU 05.01.24 becomes the issue date and DATAZAKUPU 02.01.24
                            ' the operation date.
                            Assert.Equal(New Date(2024, 1, 5), .DataWystawienia)
                            Assert.Equal(New Date(2024, 1, 2), .DataOperacji)
                            ' PL5261040828 splits into PL and the ten digits.
                            Assert.Equal("PL", .Podmiot.Kraj)
                            Assert.Equal("5261040828", .Podmiot.NIP)
                            Assert.Equal("Hurtownia Świętokrzyska", .Podmiot.Nazwa1)
                            Assert.Equal("ul. Żelazna 5", .Podmiot.Adres.Ulica)
                            Assert.Equal("25-001", .Podmiot.Adres.KodPocztowy)
                            Assert.Equal("Kielce", .Podmiot.Adres.Miasto)
                            ' K_43/K_44 gives 200 at 8, and the second FZ/1 row, K_47 alone, adds
                            ' a position of VAT 5 with no netto or rate.
                            Assert.Equal("200/16/8/w_kwocie | 0/5/0/w_kwocie", Pozycje(_Dok(0)))
                            Assert.Equal(RodzajTransakcji_Enum.tA_, .RodzajTransakcji)
                        End With
                        ' K_43 without K_44 gives no position.
                        With _Dok(1)
                            ' Without DATAWPLYWU both dates take the purchase date 10.02.24.
                            Assert.Equal(New Date(2024, 2, 10), .DataWystawienia)
                            Assert.Equal(New Date(2024, 2, 10), .DataOperacji)
                            ' Only the K_45/K_46 pair remains: 100 netto with 23 VAT at 23.
                            Assert.Equal("100/23/23/w_kwocie", Pozycje(_Dok(1)))
                        End With

                        Assert.Equal(2, _Form.DataGridView_Dokumenty.Rows.Count)
                        Assert.Equal("Rozpocznij import, liczba dokumentów: 2", _Form.Button_Zapisz.Text)
                    End Sub)
    End Sub

    ''' <summary>
    ''' Each case writes the file in the given code page under the given setting and expects the
    ''' Polish letters back intact.
    ''' </summary>
    <Theory>
    <InlineData("windows-1250", 1250)>
    <InlineData("CP852", 852)>
    <InlineData("", 1250)>
    Public Sub Sprzedaz_w_kodowaniu_z_ustawienia(ByVal Ustawienie As String, ByVal Strona_Kodowa As Integer)
        Na_Watku_UI(Sub()
                        Dim _Form = Otworz_Form1()
                        Rejestr_Zapisz("Typ kodowania pliku", Ustawienie, False)
                        Dim _Plik = Zapisz_CSV(Nowy_Folder(), "sprzedaz.csv", Encoding.GetEncoding(Strona_Kodowa), SPRZEDAZ,
                            Wiersz(SPRZEDAZ, "DOWODSPRZEDAZY=FV/1", "DATAWYSTAWIENIA=01.02.24", "NAZWAKONTRAHENTA=Spółdzielnia Ślężańska Żółw",
                                   "ADRESKONTRAHENTA=ul. Źródlana 7, 58-100 Świdnica", "K_19=100.00", "K_20=23.00"))

                        ' The file holds one document, so no message is expected and Single below
                        ' must find exactly one.
                        Assert.Empty(Kliknij(_Form.Button_Sprzedaz, False, _Plik))

                        With Dokumenty().Single
                            Assert.Equal("Spółdzielnia Ślężańska Żółw", .Podmiot.Nazwa1)
                            Assert.Equal("ul. Źródlana 7", .Podmiot.Adres.Ulica)
                            Assert.Equal("Świdnica", .Podmiot.Adres.Miasto)
                        End With
                    End Sub)
    End Sub

    <Fact>
    Public Sub Wersja_demo_czyta_10_pierwszych_wierszy_pliku()
        Na_Watku_UI(Sub()
                        Dim _Form = Otworz_Form1()
                        Rejestr_Zapisz("Typ kodowania pliku", "UTF-8", False)
                        ' Range(3, 10) gives 3 to 12, then 1 and 2 follow: twelve data rows, D/01
                        ' and D/02 last.
                        Dim _Wiersze = Enumerable.Range(3, 10).Concat({1, 2}).Select(Function(n) Wiersz(SPRZEDAZ, "DOWODSPRZEDAZY=D/" & n.ToString("00"), "K_19=100.00", "K_20=23.00"))
                        Dim _Plik = Zapisz_CSV(Nowy_Folder(), "sprzedaz.csv", Encoding.UTF8, {SPRZEDAZ}.Concat(_Wiersze).ToArray)

                        Kliknij(_Form.Button_Sprzedaz, False, _Plik)

                        ' Only D/03 to D/12 are expected, with _Czy_Wersja_Demo returning True:
                        ' the first ten rows of the file, not the ten lowest numbers.
                        Assert.Equal(Enumerable.Range(3, 10).Select(Function(n) "D/" & n.ToString("00")), Dokumenty().Select(Function(d) d.NrDokumentu))
                    End Sub)
    End Sub

    <Fact>
    Public Sub Plik_z_bledem_jest_zgloszony_z_nazwy_a_reszta_wczytana()
        Na_Watku_UI(Sub()
                        Dim _Form = Otworz_Form1()
                        Rejestr_Zapisz("Typ kodowania pliku", "UTF-8", False)
                        Dim _Folder = Nowy_Folder()
                        ' A zero-byte file beside a good one, to show that one failing file does
                        ' not stop the others.
                        Dim _Pusty = Path.Combine(_Folder, "a_pusty.csv")
                        File.WriteAllBytes(_Pusty, {})
                        Zapisz_CSV(_Folder, "b_dobry.csv", Encoding.UTF8, SPRZEDAZ,
                                   Wiersz(SPRZEDAZ, "DOWODSPRZEDAZY=FV/1", "K_19=100.00", "K_20=23.00"),
                                   Wiersz(SPRZEDAZ, "DOWODSPRZEDAZY=FV/2", "K_19=200.00", "K_20=46.00"))
                        ' With the folder check box on no path is typed; Kliknij only presses OK
                        ' in the folder dialog, so this saved path is expected to be the folder
                        ' read.
                        Rejestr_Zapisz("Ostatnia sciezka", _Folder, False)

                        ' The one message box is titled with the failing file's full path.
                        Assert.Equal({"Błąd (plik:" & _Pusty & ")"}, Kliknij(_Form.Button_Sprzedaz, True))

                        Assert.Equal({"FV/1", "FV/2"}, Dokumenty().Select(Function(d) d.NrDokumentu))
                        Assert.Equal("Rozpocznij import, liczba dokumentów: 2", _Form.Button_Zapisz.Text)
                    End Sub)
    End Sub

    <Fact>
    Public Sub Sprzedaz_z_folderu_liczy_kazdy_dokument_raz()
        Na_Watku_UI(Sub()
                        Dim _Form = Otworz_Form1()
                        Rejestr_Zapisz("Typ kodowania pliku", "UTF-8", False)
                        Dim _Folder = Nowy_Folder()
                        ' Two files of three documents each, numbers prefixed by the file name so
                        ' the sources stay apart.
                        For Each _Nazwa In {"a", "b"}
                            Zapisz_CSV(_Folder, _Nazwa & ".csv", Encoding.UTF8, SPRZEDAZ,
                                       Wiersz(SPRZEDAZ, "DOWODSPRZEDAZY=" & _Nazwa & "/1", "K_19=100.00", "K_20=23.00"),
                                       Wiersz(SPRZEDAZ, "DOWODSPRZEDAZY=" & _Nazwa & "/2", "K_19=100.00", "K_20=23.00"),
                                       Wiersz(SPRZEDAZ, "DOWODSPRZEDAZY=" & _Nazwa & "/3", "K_19=100.00", "K_20=23.00"))
                        Next
                        Rejestr_Zapisz("Ostatnia sciezka", _Folder, False)

                        Assert.Empty(Kliknij(_Form.Button_Sprzedaz, True))

                        ' Sorted before comparing, since the order across files is not what the
                        ' test checks; six means no document counted twice.
                        Assert.Equal({"a/1", "a/2", "a/3", "b/1", "b/2", "b/3"}, Dokumenty().Select(Function(d) d.NrDokumentu).OrderBy(Function(n) n))
                        Assert.Equal("Rozpocznij import, liczba dokumentów: 6", _Form.Button_Zapisz.Text)
                        ' The chosen folder is expected to be saved back as the last path.
                        Assert.Equal(_Folder, Rejestr_Odczytaj("Ostatnia sciezka", False))
                    End Sub)
    End Sub

    <Fact>
    Public Sub Zakup_z_folderu_CP852_liczy_kazdy_dokument_raz()
        Na_Watku_UI(Sub()
                        Dim _Form = Otworz_Form1()
                        ' The folder's files are written in CP852 and the setting names the same
                        ' code page.
                        Rejestr_Zapisz("Typ kodowania pliku", "CP852", False)
                        Dim _Folder = Nowy_Folder()
                        For Each _Nazwa In {"a", "b"}
                            Zapisz_CSV(_Folder, _Nazwa & ".csv", Encoding.GetEncoding(852), ZAKUP,
                                       Wiersz(ZAKUP, "DOWODZAKUPU=" & _Nazwa & "/1", "NAZWADOSTAWCY=Łódzka Spółka", "K_43=100.00", "K_44=23.00"),
                                       Wiersz(ZAKUP, "DOWODZAKUPU=" & _Nazwa & "/2", "NAZWADOSTAWCY=Łódzka Spółka", "K_43=100.00", "K_44=23.00"))
                        Next
                        Rejestr_Zapisz("Ostatnia sciezka", _Folder, False)

                        Assert.Empty(Kliknij(_Form.Button_Zakup, True))

                        Assert.Equal({"a/1", "a/2", "b/1", "b/2"}, Dokumenty().Select(Function(d) d.NrDokumentu).OrderBy(Function(n) n))
                        ' Checks that Ł and ó survive CP852 in every document of both files.
                        Assert.All(Dokumenty(), Sub(d) Assert.Equal("Łódzka Spółka", d.Podmiot.Nazwa1))
                        Assert.Equal("Rozpocznij import, liczba dokumentów: 4", _Form.Button_Zapisz.Text)
                        Assert.Equal(_Folder, Rejestr_Odczytaj("Ostatnia sciezka", False))
                    End Sub)
    End Sub

End Class
