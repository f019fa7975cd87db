' Reads semicolon-separated VAT register exports and turns their rows into VAT documents shown in
' a grid, with one routine for sales and one for purchases. Each routine takes one file or every
' CSV file at the top of a folder. For each file it writes a line-end-normalised copy and a
' schema.ini beside it, reads the copy through the ACE OLE DB text driver into a DataTable, then
' deletes both helpers. Rows sorted by document number are grouped into documents, and each
' non-zero amount column becomes one line. _Dokumenty is cleared once per load and filled across
' its files, and JKDGV must be assigned elsewhere before either routine runs.
Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.JK_Module1
Imports JK_Bibliotekax_4.JK_Funkcje_Graficzne
Imports JK_Bibliotekax_4.Module_Komunikat
Imports JK_Bibliotekax_4.JK_Struktury
Imports JK_Bibliotekax_4.JK_Rejestry
Imports JK_Bibliotekax_4.Module_JK_Licencja
Imports JK_Bibliotekax_4.module_jk_progres
Imports JK_Bibliotekax_4.Module_JK_Funkcje
Imports System.Reflection
Imports System.IO
Imports System.Windows.Forms

Module Wczytaj_CSV_z_US

    ''' <summary>
    ''' Declared without New, so it stays Nothing until other code assigns it. Both loaders clear
    ''' its filters and refill it after every file that loads without error.
    ''' </summary>
    Public JKDGV As JKDGV_Class
    ''' <summary>
    ''' Result store shared by both loaders. Each load sets Dokumenty_VAT to Nothing once, before
    ''' its first file, and then passes documents to AddNew for every file without clearing again. A
    ''' folder load therefore gathers the documents of all its files, and the count on the button is
    ''' read from this array after each file.
    ''' </summary>
    Public _Dokumenty As New Dokumenty_VAT_Class
    ''' <summary>
    ''' A single progress window reused by both loaders. It is shown centred on the form as each
    ''' file starts and hidden when that file ends, whether the file loaded or failed.
    ''' </summary>
    Public JK_Progres As New JK_Progress
    Public Licznik_Application_DoEvents As Integer = 0

    ''' <summary>
    ''' Loads sales register files. _form is typed Object, so Button_Zapisz and its members are
    ''' resolved late at run time, and the passed form must expose such a button. The button stays
    ''' disabled until a file loads without error; if no file is chosen or every file fails, it
    ''' keeps its starting text and stays disabled.
    ''' </summary>
    Public Sub Wczytaj_plik_CSV_z_US_Sprzedaz(ByVal _form As Object)

        _form.Button_Zapisz.Enabled = False
        _form.Button_Zapisz.text = "Rozpocznij import"

        '###POBIERANIE_PLIKÓW###
        Dim List_Pliki As New Generic.List(Of String)

        ' The single-file or folder choice is read from the checkbox on Form1's default instance,
        ' not from _form, so it applies whichever form is passed in.
        If Form1.CheckBox_Wszystkie_Pliki.Checked = False Then

            Dim OpenFileDialog1 As New OpenFileDialog
            OpenFileDialog1.Filter = "Plik CSV z U.S.|*.csv"
            ' The preset name doubles as the cancel check. ShowDialog's result is not looked at,
            ' and a cancelled dialog leaves FileName as "*.csv", so nothing is queued and the file
            ' loop below does no work.
            OpenFileDialog1.FileName = "*.csv"
            OpenFileDialog1.ShowDialog()
            If OpenFileDialog1.FileName <> "*.csv" Then
                '##################################################################################### 
                Try
                    ' Removes helper files left beside the chosen file by an earlier run whose
                    ' read failed before its own clean-up. The folder is the full path with the
                    ' file name removed. File.Delete does nothing when a file is absent, and any
                    ' exception here is caught so the load still goes on.
                    File.Delete(OpenFileDialog1.FileName.Replace(OpenFileDialog1.SafeFileName, "") & "\tmp_plik.csv")
                    File.Delete(OpenFileDialog1.FileName.Replace(OpenFileDialog1.SafeFileName, "") & "\schema.ini")
                Catch ex As Exception
                    oo()
                End Try

                List_Pliki.Add(OpenFileDialog1.FileName)
            End If
        Else

            Dim FolderBrowserDialog1 As New FolderBrowserDialog
            FolderBrowserDialog1.ShowNewFolderButton = False
            ' The dialog opens at the folder stored under "Ostatnia sciezka"; a confirmed choice
            ' is written back to that key below, so the next folder load starts there.
            FolderBrowserDialog1.SelectedPath = Rejestr_Odczytaj_DopiszJakNieMa("Ostatnia sciezka", "").ToString.Trim
            If FolderBrowserDialog1.ShowDialog() = DialogResult.OK Then
                Try
                    ' Deleting the helpers before the folder is listed matters here: a leftover
                    ' tmp_plik.csv would match "*.csv" and be queued as a register file of its
                    ' own.
                    File.Delete(FolderBrowserDialog1.SelectedPath & "\tmp_plik.csv")
                    File.Delete(FolderBrowserDialog1.SelectedPath & "\schema.ini")
                Catch ex As Exception
                    oo()
                End Try

                Rejestr_Zapisz("Ostatnia sciezka", FolderBrowserDialog1.SelectedPath, False)

                ' Only the top level of the folder is searched, and every match is queued whatever
                ' its columns. A file without the expected columns fails inside the per-file Try
                ' and is reported by its path.
                For Each foundFile As String In My.Computer.FileSystem.GetFiles(
                                            FolderBrowserDialog1.SelectedPath, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, "*.csv")
                    List_Pliki.Add(foundFile)
                Next

            End If

        End If


        '##################################################################################### 

        _form.Refresh()
        ' These defaults apply when the stored setting is missing or not one of the three names:
        ' the system ANSI code page for reading, for the copy and for the driver.
        Dim CharacterSet As String = ";CharacterSet=ANSI"

        Dim myEncoding As Text.Encoding
        myEncoding = Text.Encoding.Default


        ' The stored name is compared in upper case, and the reading encoding and the driver's
        ' CharacterSet are chosen separately. windows-1250 keeps Encoding.Default for the text but
        ' names code page 1250 to the driver. UTF-8 uses 65001 for both. CP852 reads and rewrites
        ' the copy in code page 852.
        Select Case Rejestr_Odczytaj("Typ kodowania pliku", False).ToString.Trim.ToUpper
            Case "windows-1250".ToUpper
                myEncoding = Text.Encoding.Default
                CharacterSet = ";CharacterSet=1250"
            Case "UTF-8".ToUpper
                myEncoding = Text.Encoding.UTF8
                CharacterSet = ";CharacterSet=65001"
            Case "CP852".ToUpper
                myEncoding = Text.Encoding.GetEncoding(852)
                CharacterSet = ";CharacterSet=ANSI"
        End Select

        ' Only CP852 changes how names and addresses are handled: the driver reads the copy in the
        ' ANSI code page, so they pass through JK_Konwertuj_Tekst before use.
        Dim _RodzajKodowania As String = Rejestr_Odczytaj("Typ kodowania pliku", False).ToString.Trim.ToUpper
        '##################################################################################### 
        _Dokumenty.Dokumenty_VAT = Nothing
        ' _Nr_pliku numbers files for the progress label. _Licznik_wierszy counts rows since the
        ' UI last processed messages and is reset for each file.
        Dim _Nr_pliku As Integer = 0
        Dim _Licznik_wierszy As Integer = 0
        ' Each file is loaded inside its own Try: an error shows a message naming the file, and
        ' the loop moves on to the next one. Documents already passed to AddNew before the error
        ' stay in _Dokumenty, although the grid is only refreshed after a file succeeds.
        For Each _Plik In List_Pliki
            ' A fresh table for each file, so columns of one file never carry into the next.
            Dim Dt As New DataTable
            JK_Progres_Pokaz_Center_Form(_form, JK_Progres)
            _Nr_pliku += 1
            JK_Progres.Label.Text = "Wczytywanie danych (plik " & _Nr_pliku & " z " & List_Pliki.Count & " )..."
            ' Lets the window repaint the new progress text before the blocking read starts.
            Application.DoEvents()

            Try
                ' The whole source is read into memory in the chosen encoding; the source file
                ' itself is never written, only the copy and schema.ini beside it.
                Dim _SR As New StreamReader(_Plik, myEncoding)
                Dim _Tresc_caly_plik As String = _SR.ReadToEnd

                _SR.Close()
                ' Each bare LF gets a CR in front, so files with bare LF line ends still split into
                ' rows for the text driver; CR LF stays as it is. Only the temporary copy is changed.
                _Tresc_caly_plik = _Tresc_caly_plik.Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)

                '##################################################################################### 
                '*******tworzę temp plik
                Dim _SW As New StreamWriter(Mid(_Plik, 1, InStrRev(_Plik, "\")) & "tmp_plik.csv", False, myEncoding)
                ' The copy goes into the source's own folder: Mid up to the last backslash keeps
                ' the directory with its trailing backslash, so "C:\dane\rej.csv" gives
                ' "C:\dane\". The driver can then find the copy by its fixed name. It is written
                ' in the same encoding used for reading, and an existing copy is overwritten.
                _SW.Write(_Tresc_caly_plik)
                _SW.Flush()
                _SW.Close()
                '//////TWORZE PLIK SCHEMA.INI (oleld)
                Using sw As New FileStream(Mid(_Plik, 1, InStrRev(_Plik, "\")) & "schema.ini", FileMode.Create, FileAccess.Write)
                    Using Writer As New StreamWriter(sw)
                        ' The section name must match the table name in the query, because the
                        ' text driver looks for schema.ini in the Data Source folder and applies a
                        ' section to the file of that name. Quotes are not treated as text
                        ' delimiters and fields split on semicolons. The ini itself is written
                        ' with StreamWriter's default UTF-8 encoding whatever setting was chosen.
                        Writer.WriteLine("[tmp_plik.csv]")
                        Writer.WriteLine("ColNameHeader=True")
                        Writer.WriteLine("TextDelimiter=none")
                        Writer.WriteLine("Format=Delimited(;)")
                        Writer.WriteLine("DecimalSymbol=.")
                        Writer.WriteLine("DateTimeFormat=dd-MMM-yy")

                        ' Column definitions come from the first line of the original file, split
                        ' on semicolons. A header "LP;DOWODSPRZEDAZY;K_17" yields Col1=LP,
                        ' Col2=DOWODSPRZEDAZY and Col3=K_17, each Text Width 100. Declaring every
                        ' column as text is why amounts arrive as strings and are converted with
                        ' CDbl further down.
                        Dim _SR2 As New StreamReader(_Plik, myEncoding)
                        Dim _Naglowek As String = _SR2.ReadLine
                        _SR2.Close()
                        ' ReadLine returns Nothing on an empty file, so Split throws, with the file
                        ' already closed, and the file ends in the error message below.
                        Dim _Naglowki() As String = _Naglowek.Split(";")
                        For i As Integer = 1 To _Naglowki.Length
                            Writer.WriteLine("Col" & i & "=" & _Naglowki(i - 1) & " Text Width 100")
                        Next


                        Writer.Close()
                        Writer.Dispose()
                    End Using
                    sw.Close()
                    sw.Dispose()
                End Using
                '##################################################################################### 
                Dim _PrOLEDB As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & Mid(_Plik, 1, InStrRev(_Plik, "\")) & ";Extended Properties=""Text;HDR=Yes;IMEX=1;ImportMixedTypes=Text" & CharacterSet & """"
                ' When _Czy_Wersja_Demo is set, the query takes TOP 10 rows. That limit applies to
                ' the file's own order before the sort below, so the rows of one document may be
                ' cut partway.
                Dim _cmdText_OLEDB As String = "SELECT " & IIf(_Czy_Wersja_Demo, " TOP  10 ", "") & " * FROM [" & "tmp_plik.csv" & "]   "

                Dim _conn_OLEDB As New OleDb.OleDbConnection(_PrOLEDB)
                _conn_OLEDB.Open()
                Dim _cmd_OLEDB As New OleDb.OleDbCommand(_cmdText_OLEDB, _conn_OLEDB)
                Dim _da_OLEDB As New OleDb.OleDbDataAdapter(_cmd_OLEDB)

                ' Fill creates columns named after the header, and the loop reads them by name. A
                ' missing DOWODSPRZEDAZY, NRKONTRAHENTA or NAZWAKONTRAHENTA ends the file in the
                ' error message. A missing date column gives the date error, and a missing amount
                ' column only drops that line.
                _da_OLEDB.Fill(Dt)

                _da_OLEDB.Dispose()

                _cmd_OLEDB.Dispose()

                _conn_OLEDB.Close()
                _conn_OLEDB.Dispose()

                Try
                    ' Helpers are deleted as soon as the data is in memory. If anything above
                    ' throws, these deletes are skipped, which is why each load first removes
                    ' leftovers.
                    File.Delete(Mid(_Plik, 1, InStrRev(_Plik, "\")) & "tmp_plik.csv")
                    File.Delete(Mid(_Plik, 1, InStrRev(_Plik, "\")) & "schema.ini")
                Catch ex As Exception
                    oo()
                End Try

                '##################################################################################### 

                Dt = Dt.Select("1=1", "[DOWODSPRZEDAZY] ASC").CopyToDataTable

                ' The table was just re-sorted by DOWODSPRZEDAZY as text, so rows of one document
                ' sit together, which the grouping below depends on; text order puts "FV/10"
                ' before "FV/2". CopyToDataTable throws when there are no rows, so a file holding
                ' only a header ends in the error message.
                Dim _Dok_VAT As New Dokument_VAT_Class
                ' Upper-cased, trimmed number of the document being built. It starts empty so the
                ' first numbered row does not hand the initial, unfilled document to AddNew.
                Dim _Ostatni_nr_dokumentu As String = ""
                _Licznik_wierszy = 0
                ' Rows with an empty document number are skipped entirely and add no lines.
                For _Nr_wiersza As Integer = 0 To Dt.Rows.Count - 1

                    _Licznik_wierszy += 1
                    Dim r As DataRow = Dt.Rows(_Nr_wiersza)
                    If CStr(r("DOWODSPRZEDAZY") & "").Trim <> "" Then
                        ' A new document starts when the number changes, ignoring case and
                        ' surrounding spaces. So "fv/1 " and "FV/1" merge into one document whose
                        ' header fields come from the first of those rows.
                        If _Ostatni_nr_dokumentu.Trim.ToUpper <> r("DOWODSPRZEDAZY").ToString.Trim.ToUpper Then
                            'Zapisywanie dokumentu
                            If _Ostatni_nr_dokumentu.Trim <> "" Then _Dokumenty.AddNew(_Dok_VAT)
                            ' The finished document has been handed to AddNew before the variable
                            ' is cleared; every field set below comes from the current row.
                            _Dok_VAT = Nothing
                            '************************
                            With _Dok_VAT
                                ' The number is kept as read, untrimmed, except that U+FFFD
                                ' replacement characters, which appear when bytes do not fit the
                                ' chosen encoding, are removed.
                                .NrDokumentu = r("DOWODSPRZEDAZY").ToString.Replace("�", "")
                                .TypRejestru = Dokument_VAT_Class._TypRejestru.Sprzedaz
                                .Rejestr = "Sprzedaż"
                                ' Dates with dots are taken as day.month.year, with "20" prefixed
                                ' to a two-digit year: "05.03.24" becomes "2024-03-05". A
                                ' four-digit year gives "202024-03-05", which CDate rejects, so
                                ' the date error is shown. Values without a dot are assigned as
                                ' they are, and when DATAWYSTAWIENIA is null the issue date comes
                                ' from DATASPRZEDAZY.
                                Try
                                    If IsDBNull(r("DATAWYSTAWIENIA")) = False Then
                                        If InStr(r("DATAWYSTAWIENIA"), ".") > 0 Then
                                            Dim _Czesci_daty() As String = r("DATAWYSTAWIENIA").ToString.Split(".")
                                            .DataWystawienia = CDate("20" & Format(CInt(_Czesci_daty(2)), "00") & "-" & Format(CInt(_Czesci_daty(1)), "00") & "-" & Format(CInt(_Czesci_daty(0)), "00"))
                                        Else
                                            .DataWystawienia = r("DATAWYSTAWIENIA")
                                            oo()
                                        End If
                                    Else
                                        If IsDBNull(r("DATASPRZEDAZY")) = False Then
                                            If InStr(r("DATASPRZEDAZY"), ".") > 0 Then
                                                Dim _Czesci_daty() As String = r("DATASPRZEDAZY").ToString.Split(".")
                                                .DataWystawienia = CDate("20" & Format(CInt(_Czesci_daty(2)), "00") & "-" & Format(CInt(_Czesci_daty(1)), "00") & "-" & Format(CInt(_Czesci_daty(0)), "00"))
                                            Else
                                                .DataWystawienia = r("DATASPRZEDAZY")
                                                oo()
                                            End If
                                        End If
                                    End If

                                    ' The operation date uses the opposite order, DATASPRZEDAZY
                                    ' first and then DATAWYSTAWIENIA. When both are null, neither
                                    ' date is set.
                                    If IsDBNull(r("DATASPRZEDAZY")) = False Then
                                        If InStr(r("DATASPRZEDAZY"), ".") > 0 Then
                                            Dim _Czesci_daty() As String = r("DATASPRZEDAZY").ToString.Split(".")
                                            .DataOperacji = CDate("20" & Format(CInt(_Czesci_daty(2)), "00") & "-" & Format(CInt(_Czesci_daty(1)), "00") & "-" & Format(CInt(_Czesci_daty(0)), "00"))
                                        Else
                                            .DataOperacji = r("DATASPRZEDAZY")
                                            oo()
                                        End If
                                    Else
                                        If IsDBNull(r("DATAWYSTAWIENIA")) = False Then
                                            If InStr(r("DATAWYSTAWIENIA"), ".") > 0 Then
                                                Dim _Czesci_daty() As String = r("DATAWYSTAWIENIA").ToString.Split(".")
                                                .DataOperacji = CDate("20" & Format(CInt(_Czesci_daty(2)), "00") & "-" & Format(CInt(_Czesci_daty(1)), "00") & "-" & Format(CInt(_Czesci_daty(0)), "00"))
                                            Else
                                                .DataOperacji = r("DATAWYSTAWIENIA")
                                                oo()
                                            End If


                                        End If
                                    End If

                                Catch ex As Exception
                                    ' Both dates share one Try, so a failure on the issue date
                                    ' also skips the operation date. This block runs only when a
                                    ' document starts, so the message appears at most once per
                                    ' document, and the row's amounts are still read afterwards.
                                    oo()

                                    _Bledy_Obsluga_Komunikatow_Catch("#CBłąd rozpoznania dat!", ex, _Tlo.Czerwone, _Ikona.Blad)
                                End Try

                                ' The counterparty number is upper-cased, and the texts "BRAK" and
                                ' "0,00" are removed wherever they occur, so "brak" becomes empty.
                                ' The cleaned value is used both as the counterparty code and as
                                ' the input to NIP_rozbij_na_NIP_i_kraj.
                                Dim _NIP As String = CStr(r("NRKONTRAHENTA") & "").Trim.ToUpper.Replace("BRAK", "").Replace("0,00", "").Trim
                                .Podmiot.Kod = _NIP
                                .Podmiot.NIP_rozbij_na_NIP_i_kraj(_NIP)
                                Select Case _RodzajKodowania.ToUpper
                                    Case "CP852".ToUpper

                                        .Podmiot.Nazwa_rozbij_na_123(JK_Konwertuj_Tekst(Standard_Znakow.CP852,
                                                                                            Standard_Znakow.UTF16, CStr(r("NAZWAKONTRAHENTA") & "").Trim))

                                        ' The address column is optional, and its text is split on
                                        ' commas. Part 0 is the street; in part 1, trimmed, the
                                        ' postcode is everything up to the first space and the
                                        ' city everything after it. "Polna 1, 00-950 Warszawa"
                                        ' gives street "Polna 1", postcode "00-950" and city
                                        ' "Warszawa". Parts after a second comma are ignored.
                                        If Dt.Columns.Contains("ADRESKONTRAHENTA") = True Then
                                            Dim buf_da As String = JK_Konwertuj_Tekst(Standard_Znakow.CP852,
                                                                  Standard_Znakow.UTF16, CStr(r("ADRESKONTRAHENTA") & "").Trim)
                                            Try
                                                ' Without a comma, index 1 does not exist. With no
                                                ' space in part 1, the postcode becomes empty and
                                                ' Mid with start 0 throws. Either way the catch
                                                ' stores the whole address as the street; in the
                                                ' second case the postcode has already been set to
                                                ' empty.
                                                .Podmiot.Adres.KodPocztowy = Mid(buf_da.Split(",")(1).Trim, 1, InStr(buf_da.Split(",")(1).Trim, " ")).Trim
                                                .Podmiot.Adres.Ulica = buf_da.Split(",")(0)
                                                .Podmiot.Adres.Miasto = Mid(buf_da.Split(",")(1).Trim, InStr(buf_da.Split(",")(1).Trim, " ")).Trim
                                            Catch ex As Exception
                                                .Podmiot.Adres.Ulica = buf_da
                                            End Try


                                        End If

                                    Case Else
                                        .Podmiot.Nazwa_rozbij_na_123(CStr(r("NAZWAKONTRAHENTA") & "").Trim)

                                        ' Same address split as the CP852 branch, applied to the
                                        ' text as read.
                                        If Dt.Columns.Contains("ADRESKONTRAHENTA") = True Then
                                            Dim buf_da As String = CStr(r("ADRESKONTRAHENTA") & "").Trim

                                            Try
                                                .Podmiot.Adres.KodPocztowy = Mid(buf_da.Split(",")(1).Trim, 1, InStr(buf_da.Split(",")(1).Trim, " ")).Trim
                                                .Podmiot.Adres.Ulica = buf_da.Split(",")(0)
                                                .Podmiot.Adres.Miasto = Mid(buf_da.Split(",")(1).Trim, InStr(buf_da.Split(",")(1).Trim, " ")).Trim
                                            Catch ex As Exception
                                                .Podmiot.Adres.Ulica = buf_da
                                            End Try

                                        End If


                                End Select

                                ' The Nalezny type, the PLN currency and the "przelew" payment
                                ' form are fixed for every sales document whatever the file holds.
                                .Typ_NB = Dokument_Typ_NB_Enum.Nalezny

                                .Waluta = "PLN"
                                .FormaPlatnosci = "przelew"

                            End With
                            ' Recorded only after the header fields are filled. Later rows with
                            ' the same number skip the block above and only add lines.
                            _Ostatni_nr_dokumentu = r("DOWODSPRZEDAZY").ToString.Trim.ToUpper
                        End If

                        ' Netto K-17
                        Try
                            ' Each amount column has its own Try, so a value CDbl rejects drops
                            ' only that line. "." becomes "," before CDbl, which follows the
                            ' current culture, so parsing relies on a comma decimal separator:
                            ' "100.50" becomes 100.5 under such a culture. A zero or null net adds
                            ' nothing. Otherwise one line is added at a fixed 8 %, with VAT from
                            ' K_18, or 0 when K_18 is null.
                            If IsDBNull(r("K_17")) = False Then
                                If CDbl(r("K_17").ToString.Replace(".", ",")) <> 0 Then
                                    Dim _Poz As New Dokument_VAT_Class.Pozycja
                                    With _Poz
                                        .Netto = CDbl(r("K_17").ToString.Replace(".", ","))
                                        .StawkaVAT = 8
                                        .StawkaVAT_Flaga = StawkaVAT_Flaga_Enum.w_kwocie
                                        If IsDBNull(r("K_18")) = False Then
                                            .VAT = CDbl(r("K_18").ToString.Replace(".", ","))
                                        Else
                                            .VAT = 0
                                        End If
                                    End With
                                    _Dok_VAT.Pozycje_AddNew(_Poz)
                                    ' RodzajTransakcji belongs to the document, not the line, so
                                    ' each added line overwrites it. The last non-zero column
                                    ' processed decides it, in this fixed order and across all
                                    ' rows of the document. A document with amounts in K_19 and
                                    ' K_21 ends as tI_.
                                    _Dok_VAT.RodzajTransakcji = RodzajTransakcji_Enum.tA_
                                End If
                            End If
                        Catch ex As Exception
                            oo()
                        End Try

                        'Netto K-19
                        Try
                            ' Same handling as K_17, at a fixed 23 % with VAT from K_20.
                            If IsDBNull(r("K_19")) = False Then
                                If CDbl(r("K_19").ToString.Replace(".", ",")) <> 0 Then
                                    Dim _Poz As New Dokument_VAT_Class.Pozycja
                                    With _Poz
                                        .Netto = CDbl(r("K_19").ToString.Replace(".", ","))
                                        .StawkaVAT = 23
                                        .StawkaVAT_Flaga = StawkaVAT_Flaga_Enum.w_kwocie
                                        If IsDBNull(r("K_20")) = False Then
                                            .VAT = CDbl(r("K_20").ToString.Replace(".", ","))
                                        Else
                                            .VAT = 0
                                        End If
                                    End With
                                    _Dok_VAT.Pozycje_AddNew(_Poz)
                                    _Dok_VAT.RodzajTransakcji = RodzajTransakcji_Enum.tA_
                                End If
                            End If
                        Catch ex As Exception
                            oo()
                        End Try

                        'Netto K-21
                        Try
                            ' K_21 and K_22 add lines with zero rate and zero VAT under the WSP
                            ' flag. They differ only in the transaction kind they set, tI_ or tL_.
                            If IsDBNull(r("K_21")) = False Then
                                If CDbl(r("K_21").ToString.Replace(".", ",")) <> 0 Then
                                    Dim _Poz As New Dokument_VAT_Class.Pozycja
                                    With _Poz
                                        .Netto = CDbl(r("K_21").ToString.Replace(".", ","))
                                        .StawkaVAT = 0
                                        .StawkaVAT_Flaga = StawkaVAT_Flaga_Enum.WSP
                                        .VAT = 0
                                    End With
                                    _Dok_VAT.Pozycje_AddNew(_Poz)
                                    _Dok_VAT.RodzajTransakcji = RodzajTransakcji_Enum.tI_
                                End If
                            End If
                        Catch ex As Exception
                            oo()
                        End Try
                        'Netto K-22
                        Try
                            If IsDBNull(r("K_22")) = False Then
                                If CDbl(r("K_22").ToString.Replace(".", ",")) <> 0 Then
                                    Dim _Poz As New Dokument_VAT_Class.Pozycja
                                    With _Poz
                                        .Netto = CDbl(r("K_22").ToString.Replace(".", ","))
                                        .StawkaVAT = 0
                                        .StawkaVAT_Flaga = StawkaVAT_Flaga_Enum.WSP
                                        .VAT = 0
                                    End With
                                    _Dok_VAT.Pozycje_AddNew(_Poz)
                                    _Dok_VAT.RodzajTransakcji = RodzajTransakcji_Enum.tL_
                                End If
                            End If
                        Catch ex As Exception
                            oo()
                        End Try


                        'Netto K-23
                        Try
                            ' For K_23, K_25, K_27, K_29 and K_32 the rate is derived from the
                            ' amounts and rounded half away from zero. Net 200 with VAT 10 gives
                            ' 5, and net 100 with VAT 7.5 gives 8. The non-zero check on the net
                            ' rules out division by zero, and a null VAT column gives rate 0.
                            If IsDBNull(r("K_23")) = False Then
                                If CDbl(r("K_23").ToString.Replace(".", ",")) <> 0 Then
                                    Dim _Poz As New Dokument_VAT_Class.Pozycja
                                    With _Poz
                                        .Netto = CDbl(r("K_23").ToString.Replace(".", ","))
                                        .StawkaVAT_Flaga = StawkaVAT_Flaga_Enum.w_kwocie
                                        If IsDBNull(r("K_24")) = False Then
                                            .VAT = CDbl(r("K_24").ToString.Replace(".", ","))
                                        Else
                                            .VAT = 0
                                        End If
                                        .StawkaVAT = Math.Round(.VAT * 100 / .Netto, 0, MidpointRounding.AwayFromZero)
                                    End With
                                    _Dok_VAT.Pozycje_AddNew(_Poz)
                                    _Dok_VAT.RodzajTransakcji = RodzajTransakcji_Enum.tI_
                                End If
                            End If
                        Catch ex As Exception
                            oo()
                        End Try

                        'Netto K-25
                        Try
                            If IsDBNull(r("K_25")) = False Then
                                If CDbl(r("K_25").ToString.Replace(".", ",")) <> 0 Then
                                    Dim _Poz As New Dokument_VAT_Class.Pozycja
                                    With _Poz
                                        .Netto = CDbl(r("K_25").ToString.Replace(".", ","))
                                        .StawkaVAT_Flaga = StawkaVAT_Flaga_Enum.w_kwocie
                                        If IsDBNull(r("K_26")) = False Then
                                            .VAT = CDbl(r("K_26").ToString.Replace(".", ","))
                                        Else
                                            .VAT = 0
                                        End If
                                        .StawkaVAT = Math.Round(.VAT * 100 / .Netto, 0, MidpointRounding.AwayFromZero)
                                    End With
                                    _Dok_VAT.Pozycje_AddNew(_Poz)
                                    _Dok_VAT.RodzajTransakcji = RodzajTransakcji_Enum.tL_
                                End If
                            End If
                        Catch ex As Exception
                            oo()
                        End Try

                        'Netto K-27
                        Try
                            If IsDBNull(r("K_27")) = False Then
                                If CDbl(r("K_27").ToString.Replace(".", ",")) <> 0 Then
                                    Dim _Poz As New Dokument_VAT_Class.Pozycja
                                    With _Poz
                                        .Netto = CDbl(r("K_27").ToString.Replace(".", ","))
                                        .StawkaVAT_Flaga = StawkaVAT_Flaga_Enum.w_kwocie
                                        If IsDBNull(r("K_28")) = False Then
                                            .VAT = CDbl(r("K_28").ToString.Replace(".", ","))
                                        Else
                                            .VAT = 0
                                        End If
                                        .StawkaVAT = Math.Round(.VAT * 100 / .Netto, 0, MidpointRounding.AwayFromZero)

                                    End With
                                    _Dok_VAT.Pozycje_AddNew(_Poz)
                                    _Dok_VAT.RodzajTransakcji = RodzajTransakcji_Enum.tL_
                                End If
                            End If
                        Catch ex As Exception
                            oo()
                        End Try

                        'Netto K-29
                        Try
                            If IsDBNull(r("K_29")) = False Then
                                If CDbl(r("K_29").ToString.Replace(".", ",")) <> 0 Then
                                    Dim _Poz As New Dokument_VAT_Class.Pozycja
                                    With _Poz
                                        .Netto = CDbl(r("K_29").ToString.Replace(".", ","))
                                        .StawkaVAT_Flaga = StawkaVAT_Flaga_Enum.w_kwocie
                                        If IsDBNull(r("K_30")) = False Then
                                            .VAT = CDbl(r("K_30").ToString.Replace(".", ","))
                                        Else
                                            .VAT = 0
                                        End If
                                        .StawkaVAT = Math.Round(.VAT * 100 / .Netto, 0, MidpointRounding.AwayFromZero)

                                    End With
                                    _Dok_VAT.Pozycje_AddNew(_Poz)
                                    _Dok_VAT.RodzajTransakcji = RodzajTransakcji_Enum.tL_
                                End If
                            End If
                        Catch ex As Exception
                            oo()
                        End Try

                        'Netto K-31
                        Try
                            ' K_31 adds a net-only line at rate 0, reading no VAT column, and
                            ' marks the document tO_. K_32 below also marks tO_, with its VAT from
                            ' K_33.
                            If IsDBNull(r("K_31")) = False Then
                                If CDbl(r("K_31").ToString.Replace(".", ",")) <> 0 Then
                                    Dim _Poz As New Dokument_VAT_Class.Pozycja
                                    With _Poz
                                        .Netto = CDbl(r("K_31").ToString.Replace(".", ","))
                                        .StawkaVAT_Flaga = StawkaVAT_Flaga_Enum.w_kwocie
                                        .VAT = 0
                                        .StawkaVAT = 0
                                    End With
                                    _Dok_VAT.Pozycje_AddNew(_Poz)
                                    _Dok_VAT.RodzajTransakcji = RodzajTransakcji_Enum.tO_
                                End If
                            End If
                        Catch ex As Exception
                            oo()
                        End Try

                        'Netto K-32
                        Try
                            If IsDBNull(r("K_32")) = False Then
                                If CDbl(r("K_32").ToString.Replace(".", ",")) <> 0 Then
                                    Dim _Poz As New Dokument_VAT_Class.Pozycja
                                    With _Poz
                                        .Netto = CDbl(r("K_32").ToString.Replace(".", ","))
                                        .StawkaVAT_Flaga = StawkaVAT_Flaga_Enum.w_kwocie
                                        If IsDBNull(r("K_33")) = False Then
                                            .VAT = CDbl(r("K_33").ToString.Replace(".", ","))
                                        Else
                                            .VAT = 0
                                        End If
                                        .StawkaVAT = Math.Round(.VAT * 100 / .Netto, 0, MidpointRounding.AwayFromZero)
                                    End With
                                    _Dok_VAT.Pozycje_AddNew(_Poz)
                                    _Dok_VAT.RodzajTransakcji = RodzajTransakcji_Enum.tO_
                                End If
                            End If
                        Catch ex As Exception
                            oo()
                        End Try


                        ' The counter grows on every row but is checked only on numbered ones. So
                        ' the UI processes messages at the first numbered row once 20 rows have
                        ' passed, and the count then restarts.
                        If _Licznik_wierszy >= 20 Then
                            Application.DoEvents()
                            _Licznik_wierszy = 0
                        End If
                    End If

                Next

                '##################################################################################### 
                'Wczytywanmie ostatniego dok z pliku
                If _Ostatni_nr_dokumentu.Trim <> "" Then _Dokumenty.AddNew(_Dok_VAT)

                ' The file's last document is added just above, since no following number triggers
                ' it. Filters are cleared before the grid is refilled from the whole of
                ' _Dokumenty, including documents from earlier files of the same load.
                JKDGV.Usun_Filtry_DGV()
                JKDGV.Odswiez_DGV(True, _Dokumenty.Dokumenty_VAT, False)
                _form.Button_Zapisz.Enabled = True
                _form.Button_Zapisz.text = "Rozpocznij import, liczba dokumentów: " & _Dokumenty.Dokumenty_VAT.Length
            Catch ex As Exception
                ' The progress window is hidden before the message for this file, and the loop
                ' then continues with the next file.
                JK_Progres_Ukryj(JK_Progres)
                JK_Komunikat(_Tlo.Czerwone, _Ikona.Blad, "Błąd (plik:" & _Plik & ")", ex.Message, "", _Button_Ikona.OK, "", _Button_Ikona.Brak, True, -1, DialogResult.OK, -1, "", _Button_Ikona.Brak, Nothing)
            End Try
            JK_Progres_Ukryj(JK_Progres)
        Next

    End Sub

    ''' <summary>
    ''' Loads purchase register files in the same steps as the sales routine: file choice, encoding,
    ''' temporary copy and schema.ini, driver read, sort and grouping. It reads other columns:
    ''' DOWODZAKUPU, DATAWPLYWU, DATAZAKUPU, NRDOSTAWCY, NAZWADOSTAWCY, ADRESDOSTAWCY and K_43 to
    ''' K_47. Dates without a dot are left unset, amount columns have no null checks, and every
    ''' document gets the Naliczony type.
    ''' </summary>
    Public Sub Wczytaj_plik_CSV_z_US_Zakup(ByVal _form As Object)

        _form.Button_Zapisz.Enabled = False
        _form.Button_Zapisz.text = "Rozpocznij import"

        '###POBIERANIE_PLIKÓW###
        Dim List_Pliki As New Generic.List(Of String)

        If Form1.CheckBox_Wszystkie_Pliki.Checked = False Then

            Dim OpenFileDialog1 As New OpenFileDialog
            OpenFileDialog1.Filter = "Plik CSV z U.S.|*.csv"
            OpenFileDialog1.FileName = "*.csv"
            OpenFileDialog1.ShowDialog()
            ' Same cancel check as the sales routine: an unchanged "*.csv" name means no file was
            ' chosen, and the import button stays disabled.
            If OpenFileDialog1.FileName <> "*.csv" Then
                '##################################################################################### 
                Try
                    File.Delete(OpenFileDialog1.FileName.Replace(OpenFileDialog1.SafeFileName, "") & "\tmp_plik.csv")
                    File.Delete(OpenFileDialog1.FileName.Replace(OpenFileDialog1.SafeFileName, "") & "\schema.ini")
                Catch ex As Exception
                    oo()
                End Try

                List_Pliki.Add(OpenFileDialog1.FileName)
            End If
        Else

            Dim FolderBrowserDialog1 As New FolderBrowserDialog
            FolderBrowserDialog1.ShowNewFolderButton = False
            FolderBrowserDialog1.SelectedPath = Rejestr_Odczytaj_DopiszJakNieMa("Ostatnia sciezka", "").ToString.Trim
            If FolderBrowserDialog1.ShowDialog() = DialogResult.OK Then

                ' Here the folder is saved before the leftovers are deleted. The deletion still
                ' comes before the folder is listed, so a stale tmp_plik.csv is not queued.
                Rejestr_Zapisz("Ostatnia sciezka", FolderBrowserDialog1.SelectedPath, False)
                Try
                    File.Delete(FolderBrowserDialog1.SelectedPath & "\tmp_plik.csv")
                    File.Delete(FolderBrowserDialog1.SelectedPath & "\schema.ini")
                Catch ex As Exception
                    oo()
                End Try


                For Each foundFile As String In My.Computer.FileSystem.GetFiles(
                                            FolderBrowserDialog1.SelectedPath, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, "*.csv")
                    List_Pliki.Add(foundFile)
                Next
            End If

        End If


        '##################################################################################### 

        _form.Refresh()
        Dim CharacterSet As String = ";CharacterSet=ANSI"

        Dim myEncoding As Text.Encoding
        myEncoding = Text.Encoding.Default


        ' Same mapping of the stored setting to reading encoding and driver CharacterSet as in the
        ' sales load.
        Select Case Rejestr_Odczytaj("Typ kodowania pliku", False).ToString.Trim.ToUpper
            Case "windows-1250".ToUpper
                myEncoding = Text.Encoding.Default
                CharacterSet = ";CharacterSet=1250"
            Case "UTF-8".ToUpper
                myEncoding = Text.Encoding.UTF8
                CharacterSet = ";CharacterSet=65001"
            Case "CP852".ToUpper
                myEncoding = Text.Encoding.GetEncoding(852)
                CharacterSet = ";CharacterSet=ANSI"
        End Select

        Dim _RodzajKodowania As String = Rejestr_Odczytaj("Typ kodowania pliku", False).ToString.Trim.ToUpper
        '##################################################################################### 
        _Dokumenty.Dokumenty_VAT = Nothing
        Dim _Nr_pliku As Integer = 0
        Dim _Licznik_wierszy As Integer = 0
        For Each _Plik In List_Pliki
            Dim Dt As New DataTable
            JK_Progres_Pokaz_Center_Form(_form, JK_Progres)
            _Nr_pliku += 1
            JK_Progres.Label.Text = "Wczytywanie danych (plik " & _Nr_pliku & " z " & List_Pliki.Count & " )..."
            Application.DoEvents()

            '##################################################################################### 
            Try
                Dim _SR As New StreamReader(_Plik, myEncoding)
                Dim _Tresc_caly_plik As String = _SR.ReadToEnd
                _SR.Close()
                _Tresc_caly_plik = _Tresc_caly_plik.Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)
                '*******tworzę temp plik
                Dim _SW As New StreamWriter(Mid(_Plik, 1, InStrRev(_Plik, "\")) & "tmp_plik.csv", False, myEncoding)
                _SW.Write(_Tresc_caly_plik)
                _SW.Flush()
                _SW.Close()
                '//////TWORZE PLIK SCHEMA.INI (oleld)
                Using sw As New FileStream(Mid(_Plik, 1, InStrRev(_Plik, "\")) & "schema.ini", FileMode.Create, FileAccess.Write)
                    Using Writer As New StreamWriter(sw)
                        Writer.WriteLine("[tmp_plik.csv]")
                        Writer.WriteLine("ColNameHeader=True")
                        Writer.WriteLine("TextDelimiter=none")
                        Writer.WriteLine("Format=Delimited(;)")
                        Writer.WriteLine("DecimalSymbol=.")
                        Writer.WriteLine("DateTimeFormat=dd-MMM-yy")

                        Dim _SR2 As New StreamReader(_Plik, myEncoding)
                        Dim _Naglowek As String = _SR2.ReadLine
                        _SR2.Close()
                        Dim _Naglowki() As String = _Naglowek.Split(";")
                        For i As Integer = 1 To _Naglowki.Length
                            Writer.WriteLine("Col" & i & "=" & _Naglowki(i - 1) & " Text Width 100")
                        Next


                        Writer.Close()
                        Writer.Dispose()
                    End Using
                    sw.Close()
                    sw.Dispose()
                End Using
                '##################################################################################### 
                Dim _PrOLEDB As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & Mid(_Plik, 1,
                                         InStrRev(_Plik, "\")) & ";Extended Properties=""Text;HDR=Yes;IMEX=1;ImportMixedTypes=Text" & CharacterSet & """"
                ' The connection string just above is built as in the sales load. When
                ' _Czy_Wersja_Demo is set, only the first 10 rows of the file are read, before
                ' sorting.
                Dim _cmdText_OLEDB As String = "SELECT " & IIf(_Czy_Wersja_Demo, " TOP  10 ", "") & " * FROM [" & "tmp_plik.csv" & "]   "

                Dim _conn_OLEDB As New OleDb.OleDbConnection(_PrOLEDB)
                _conn_OLEDB.Open()
                Dim _cmd_OLEDB As New OleDb.OleDbCommand(_cmdText_OLEDB, _conn_OLEDB)
                Dim _da_OLEDB As New OleDb.OleDbDataAdapter(_cmd_OLEDB)

                _da_OLEDB.Fill(Dt)

                _da_OLEDB.Dispose()

                _cmd_OLEDB.Dispose()

                _conn_OLEDB.Close()
                _conn_OLEDB.Dispose()

                Try
                    ' Helpers are removed only after a successful read; a failure above leaves
                    ' them for the next load's opening clean-up.
                    File.Delete(Mid(_Plik, 1, InStrRev(_Plik, "\")) & "tmp_plik.csv")
                    File.Delete(Mid(_Plik, 1, InStrRev(_Plik, "\")) & "schema.ini")
                Catch ex As Exception
                    oo()
                End Try
                '##################################################################################### 

                Dt = Dt.Select("1=1", "[DOWODZAKUPU] ASC").CopyToDataTable

                ' The table was re-sorted by DOWODZAKUPU so each purchase document's rows are
                ' adjacent. A header-only file makes CopyToDataTable throw and is reported like
                ' any other file error.
                Dim _Dok_VAT As New Dokument_VAT_Class
                Dim _Ostatni_nr_dokumentu As String = ""
                _Licznik_wierszy = 0
                For _Nr_wiersza As Integer = 0 To Dt.Rows.Count - 1

                    _Licznik_wierszy += 1
                    Dim r As DataRow = Dt.Rows(_Nr_wiersza)
                    If CStr(r("DOWODZAKUPU") & "").Trim <> "" Then
                        ' Grouping matches the sales load: a change of number, ignoring case and
                        ' outer spaces, closes the previous document and starts a new one from the
                        ' current row.
                        If _Ostatni_nr_dokumentu.Trim.ToUpper <> r("DOWODZAKUPU").ToString.Trim.ToUpper Then
                            'Zapisywanie dokumentu
                            If _Ostatni_nr_dokumentu.Trim <> "" Then _Dokumenty.AddNew(_Dok_VAT)
                            _Dok_VAT = Nothing
                            '************************
                            With _Dok_VAT
                                ' Joining the value with "" before CStr turns DBNull into an empty
                                ' string, and U+FFFD characters are removed as in the sales load.
                                .NrDokumentu = CStr(r("DOWODZAKUPU") & "").Replace("�", "")
                                .TypRejestru = Dokument_VAT_Class._TypRejestru.Zakup
                                .Rejestr = "Zakup"
                                Try
                                    ' The issue date prefers DATAWPLYWU and uses DATAZAKUPU only
                                    ' when DATAWPLYWU is null. Only dotted values such as
                                    ' "05.03.24" are parsed, giving 2024-03-05. A non-null
                                    ' DATAWPLYWU without a dot leaves the issue date unset rather
                                    ' than falling back.
                                    If IsDBNull(r("DATAWPLYWU")) = False Then
                                        If InStr(r("DATAWPLYWU"), ".") > 0 Then
                                            Dim _Czesci_daty() As String = r("DATAWPLYWU").ToString.Split(".")
                                            .DataWystawienia = CDate("20" & Format(CInt(_Czesci_daty(2)), "00") & "-" & Format(CInt(_Czesci_daty(1)), "00") & "-" & Format(CInt(_Czesci_daty(0)), "00"))

                                        Else
                                            oo()
                                        End If
                                    Else
                                        If IsDBNull(r("DATAZAKUPU")) = False Then
                                            If InStr(r("DATAZAKUPU"), ".") > 0 Then
                                                Dim _Czesci_daty() As String = r("DATAZAKUPU").ToString.Split(".")
                                                .DataWystawienia = CDate("20" & Format(CInt(_Czesci_daty(2)), "00") & "-" & Format(CInt(_Czesci_daty(1)), "00") & "-" & Format(CInt(_Czesci_daty(0)), "00"))

                                            Else
                                                oo()
                                            End If
                                        End If
                                    End If

                                    ' The operation date prefers DATAZAKUPU and falls back to
                                    ' DATAWPLYWU. With both present, the issue date comes from
                                    ' DATAWPLYWU and the operation date from DATAZAKUPU.
                                    If IsDBNull(r("DATAZAKUPU")) = False Then
                                        If InStr(r("DATAZAKUPU"), ".") > 0 Then
                                            Dim _Czesci_daty() As String = r("DATAZAKUPU").ToString.Split(".")
                                            .DataOperacji = CDate("20" & Format(CInt(_Czesci_daty(2)), "00") & "-" & Format(CInt(_Czesci_daty(1)), "00") & "-" & Format(CInt(_Czesci_daty(0)), "00"))

                                        Else
                                            oo()
                                        End If
                                    Else
                                        If IsDBNull(r("DATAWPLYWU")) = False Then
                                            If InStr(r("DATAWPLYWU"), ".") > 0 Then
                                                Dim _Czesci_daty() As String = r("DATAWPLYWU").ToString.Split(".")
                                                .DataOperacji = CDate("20" & Format(CInt(_Czesci_daty(2)), "00") & "-" & Format(CInt(_Czesci_daty(1)), "00") & "-" & Format(CInt(_Czesci_daty(0)), "00"))

                                            Else
                                                oo()
                                            End If
                                        End If
                                    End If

                                Catch ex As Exception
                                    ' As in the sales load, a date error is reported, and the
                                    ' document keeps whatever dates were set before the failure.
                                    oo()
                                    _Bledy_Obsluga_Komunikatow_Catch("#CBłąd rozpoznania dat!", ex, _Tlo.Czerwone, _Ikona.Blad)
                                End Try

                                ' The supplier number is cleaned as in the sales load:
                                ' upper-cased, with "BRAK" and "0,00" removed. It is then used as
                                ' the code and passed to NIP_rozbij_na_NIP_i_kraj.
                                Dim _NIP As String = CStr(r("NRDOSTAWCY") & "").Trim.ToUpper.Replace("BRAK", "").Replace("0,00", "").Trim
                                .Podmiot.Kod = _NIP
                                .Podmiot.NIP_rozbij_na_NIP_i_kraj(_NIP)
                                Select Case _RodzajKodowania.ToUpper
                                    Case "CP852".ToUpper

                                        .Podmiot.Nazwa_rozbij_na_123(JK_Konwertuj_Tekst(Standard_Znakow.CP852,
                                                                                            Standard_Znakow.UTF16, CStr(r("NAZWADOSTAWCY") & "").Trim))


                                        ' Optional supplier address, split into street, postcode
                                        ' and city on commas and on the first space in the second
                                        ' part. Text that does not fit, such as one without a
                                        ' comma, is stored whole as the street.
                                        If Dt.Columns.Contains("ADRESDOSTAWCY") = True Then
                                            Dim buf_da As String = JK_Konwertuj_Tekst(Standard_Znakow.CP852,
                                Standard_Znakow.UTF16, CStr(r("ADRESDOSTAWCY") & "").Trim)
                                            Try
                                                .Podmiot.Adres.KodPocztowy = Mid(buf_da.Split(",")(1).Trim, 1, InStr(buf_da.Split(",")(1).Trim, " ")).Trim
                                                .Podmiot.Adres.Ulica = buf_da.Split(",")(0)
                                                .Podmiot.Adres.Miasto = Mid(buf_da.Split(",")(1).Trim, InStr(buf_da.Split(",")(1).Trim, " ")).Trim
                                            Catch ex As Exception
                                                .Podmiot.Adres.Ulica = buf_da
                                            End Try

                                        End If

                                    Case Else
                                        .Podmiot.Nazwa_rozbij_na_123(CStr(r("NAZWADOSTAWCY") & "").Trim)


                                        If Dt.Columns.Contains("ADRESDOSTAWCY") = True Then
                                            Dim buf_da As String = CStr(r("ADRESDOSTAWCY") & "").Trim
                                            Try
                                                .Podmiot.Adres.KodPocztowy = Mid(buf_da.Split(",")(1).Trim, 1, InStr(buf_da.Split(",")(1).Trim, " ")).Trim
                                                .Podmiot.Adres.Ulica = buf_da.Split(",")(0)
                                                .Podmiot.Adres.Miasto = Mid(buf_da.Split(",")(1).Trim, InStr(buf_da.Split(",")(1).Trim, " ")).Trim
                                            Catch ex As Exception
                                                .Podmiot.Adres.Ulica = buf_da
                                            End Try

                                        End If


                                End Select
                                ' Every purchase document gets the Naliczony type, PLN and the
                                ' "przelew" payment form, regardless of the file.
                                .Typ_NB = Dokument_Typ_NB_Enum.Naliczony

                                .Waluta = "PLN"
                                .FormaPlatnosci = "przelew"

                            End With
                            _Ostatni_nr_dokumentu = r("DOWODZAKUPU").ToString.Trim.ToUpper
                        End If

                        'Netto K-43
                        Try
                            ' Unlike the sales columns, there is no null check: a null K_43
                            ' becomes an empty string, CDbl throws, and the catch skips the line.
                            ' K_44 is required too, so a non-zero net with an empty K_44 adds no
                            ' line. The rate is derived: net 1000 with VAT 230 gives 23.
                            If CDbl(r("K_43").ToString.Replace(".", ",")) <> 0 Then
                                Dim _Poz As New Dokument_VAT_Class.Pozycja
                                With _Poz
                                    .Netto = CDbl(r("K_43").ToString.Replace(".", ","))
                                    .StawkaVAT_Flaga = StawkaVAT_Flaga_Enum.w_kwocie
                                    .VAT = CDbl(r("K_44").ToString.Replace(".", ","))
                                    .StawkaVAT = Math.Round(.VAT * 100 / .Netto, 0, MidpointRounding.AwayFromZero)

                                End With
                                _Dok_VAT.Pozycje_AddNew(_Poz)
                                _Dok_VAT.RodzajTransakcji = RodzajTransakcji_Enum.tA_

                            End If
                        Catch ex As Exception
                            oo()
                        End Try

                        'Netto K-45
                        Try
                            ' Same as K_43, using K_45 for the net and K_46 for the VAT.
                            If CDbl(r("K_45").ToString.Replace(".", ",")) <> 0 Then
                                Dim _Poz As New Dokument_VAT_Class.Pozycja
                                With _Poz
                                    .Netto = CDbl(r("K_45").ToString.Replace(".", ","))
                                    .StawkaVAT_Flaga = StawkaVAT_Flaga_Enum.w_kwocie
                                    .VAT = CDbl(r("K_46").ToString.Replace(".", ","))
                                    .StawkaVAT = Math.Round(.VAT * 100 / .Netto, 0, MidpointRounding.AwayFromZero)

                                End With
                                _Dok_VAT.Pozycje_AddNew(_Poz)
                                _Dok_VAT.RodzajTransakcji = RodzajTransakcji_Enum.tA_
                            End If
                        Catch ex As Exception
                            oo()
                        End Try

                        'Netto K-47
                        Try
                            ' K_47 is a VAT-only line: the value goes to VAT, with net and rate 0.
                            ' Every purchase line sets tA_, so the transaction kind does not
                            ' depend on which columns are filled.
                            If CDbl(r("K_47").ToString.Replace(".", ",")) <> 0 Then
                                Dim _Poz As New Dokument_VAT_Class.Pozycja
                                With _Poz
                                    .Netto = 0
                                    .StawkaVAT_Flaga = StawkaVAT_Flaga_Enum.w_kwocie
                                    .VAT = CDbl(r("K_47").ToString.Replace(".", ","))
                                    .StawkaVAT = 0

                                End With
                                _Dok_VAT.Pozycje_AddNew(_Poz)
                                _Dok_VAT.RodzajTransakcji = RodzajTransakcji_Enum.tA_
                            End If
                        Catch ex As Exception
                            oo()
                        End Try

                        ' Same 20-row pause for UI messages as in the sales load.
                        If _Licznik_wierszy >= 20 Then
                            Application.DoEvents()
                            _Licznik_wierszy = 0
                        End If
                    End If

                Next
                '##################################################################################### 
                'Wczytywanmie ostatniego dok z pliku
                If _Ostatni_nr_dokumentu.Trim <> "" Then _Dokumenty.AddNew(_Dok_VAT)

                ' After the last document is added, the grid is refilled with every document
                ' gathered so far in this load, and the button shows their count.
                JKDGV.Usun_Filtry_DGV()
                JKDGV.Odswiez_DGV(True, _Dokumenty.Dokumenty_VAT, False)
                _form.Button_Zapisz.Enabled = True
                _form.Button_Zapisz.text = "Rozpocznij import, liczba dokumentów: " & _Dokumenty.Dokumenty_VAT.Length
            Catch ex As Exception
                ' A failure in this file is reported with its path, and the loop goes on with the
                ' next file. Documents the file had already added stay in _Dokumenty.
                JK_Progres_Ukryj(JK_Progres)
                JK_Komunikat(_Tlo.Czerwone, _Ikona.Blad, "Błąd (plik:" & _Plik & ")", ex.Message, "", _Button_Ikona.OK, "", _Button_Ikona.Brak, True, -1, DialogResult.OK, -1, "", _Button_Ikona.Brak, Nothing)
            End Try
            JK_Progres_Ukryj(JK_Progres)
        Next

    End Sub

End Module
