' Reads semicolon-delimited CSV files into VAT documents held in the shared _Dokumenty object,
' either one chosen file or every top-level .csv in a chosen folder, with one routine for files
' keyed by DOWODSPRZEDAZY and one for files keyed by DOWODZAKUPU. For each file the routine writes
' a temp copy with normalized line ends and a schema.ini beside it, reads the copy through the ACE
' OLE DB text driver into a DataTable, then deletes both helper files. It sorts the rows by
' document number and folds consecutive rows with the same number into one document, whose
' positions come from pairs of K_ columns. _Dokumenty and JKDGV must be assigned before either
' routine runs; the document list is emptied once per call, grows across files, and the grid is
' refreshed after each file. A file that throws is reported by path and skipped, and the next one
' is read.
Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.JK_Struktury
Imports JK_Bibliotekax_4.Module_JK_Funkcje
Imports JK_Bibliotekax_4.module_jk_progres
Imports System.Windows.Forms
Imports JK_Bibliotekax_4.Module_Komunikat
Imports JK_Bibliotekax_4.JK_Rejestry
Imports JK_Bibliotekax_4.JK_Module1
Imports JK_Bibliotekax_4.Module_JK_Licencja
Imports JK_Bibliotekax_4.JK_Funkcje_Graficzne
Imports System.IO
Imports System.Data.OleDb
Imports System.Text


Module Wczytaj_CSV_z_US
    ''' <summary>
    ''' Starts as Nothing and is not assigned in this module, so it must be set before either import
    ''' routine runs. Each routine dereferences it outside any Try when clearing the list, so a
    ''' missing object stops the routine before any file is read. Each finished document is added
    ''' with AddNew, so after a folder import it holds the documents of every file read.
    ''' </summary>
    Public _Dokumenty As JK_Bibliotekax_4.JK_Struktury.Dokumenty_VAT_Class = Nothing 'Dokumenty VAT
    ''' <summary>
    ''' One progress window shared by both routines. It is shown centred on the form at the start of
    ''' each file, its label carries the file number, and it is hidden after the file whether
    ''' reading succeeded or failed.
    ''' </summary>
    Public JK_Progres As New JK_Bibliotekax_4.JK_Progress
    ''' <summary>
    ''' Must be assigned before an import. After each file that was read without an exception, its
    ''' filters are removed and it is refreshed with the whole, cumulative Dokumenty_VAT list.
    ''' </summary>
    Public JKDGV As JK_Bibliotekax_4.JKDGV_Class
    Public Licznik_Application_DoEvents As Integer = 0 'co ile ma się wykonać event o odświeżaniu formy aby był napis progres .

    ''' <summary>
    ''' _form is late-bound and must expose Button_Zapisz and Refresh. The button is disabled at the
    ''' start and enabled again only after a file has been read without an exception, with the
    ''' running document count in its caption. The choice between one file and a whole folder is
    ''' read from Form1.CheckBox_Wszystkie_Pliki, not from _form.
    ''' </summary>
    Sub Wczytaj_plik_CSV_z_US_Sprzedaz(ByVal _form As Object)
        _form.Button_Zapisz.Enabled = False
        _form.Button_Zapisz.text = "Rozpocznij import"

        Dim LISTA_PLIKOW As New List(Of String)
        Dim OBS_dopisek As String
        Dim OBS_encoding As Encoding
        Dim _typ_kodowania As String
        Dim liczba_plikow As Integer
        Dim Wczytano As Integer

        If Form1.CheckBox_Wszystkie_Pliki.Checked = False Then

            Dim OpenFileDialog1 = New OpenFileDialog
            OpenFileDialog1.Filter = "Plik CSV z U.S.|*.csv"
            ' FileName is preset to the pattern "*.csv" and compared with it afterwards instead of
            ' checking the dialog result. If the user cancels, the name stays "*.csv", the list
            ' stays empty, and the routine runs through with no file.
            OpenFileDialog1.FileName = "*.csv"

            OpenFileDialog1.ShowDialog()
            If OpenFileDialog1.FileName <> "*.csv" Then
                Try
                    ' Removing SafeFileName from FileName leaves the folder with its trailing
                    ' backslash. The temp copy and schema.ini that the import writes next to the
                    ' source are removed here before anything is read. File.Delete does not throw
                    ' for a missing file, and any other failure, such as a locked file, is
                    ' swallowed.
                    File.Delete(OpenFileDialog1.FileName.Replace(OpenFileDialog1.SafeFileName, "") & "\tmp_plik.csv")
                    File.Delete(OpenFileDialog1.FileName.Replace(OpenFileDialog1.SafeFileName, "") & "\schema.ini")
                Catch ex As Exception
                    oo()
                End Try
                LISTA_PLIKOW.Add(OpenFileDialog1.FileName)
            End If
        Else

            Dim FolderBrowserDialog1 As New FolderBrowserDialog()
            FolderBrowserDialog1.ShowNewFolderButton = False
            ' The folder dialog opens at the path read from the registry value "Ostatnia sciezka",
            ' with an empty default, and the chosen folder is written back there once the user
            ' confirms.
            FolderBrowserDialog1.SelectedPath = Rejestr_Odczytaj_DopiszJakNieMa("Ostatnia sciezka", "").ToString.Trim
            If FolderBrowserDialog1.ShowDialog() = DialogResult.OK Then
                Try
                    ' The helper files are deleted before the folder is listed. When the deletion
                    ' succeeds, a leftover tmp_plik.csv, which matches the *.csv pattern, is not
                    ' queued as an input file.
                    File.Delete(FolderBrowserDialog1.SelectedPath & "\tmp_plik.csv")
                    File.Delete(FolderBrowserDialog1.SelectedPath & "\schema.ini")
                Catch ex As Exception
                    oo()
                End Try
                JK_Rejestry.Rejestr_Zapisz("Ostatnia sciezka", FolderBrowserDialog1.SelectedPath, False)
                ' Only the top level of the folder is searched. Every matching file is queued in
                ' the order GetFiles returns them and is processed one by one below.
                For Each foundFile As String In My.Computer.FileSystem.GetFiles(FolderBrowserDialog1.SelectedPath, FileIO.SearchOption.SearchTopLevelOnly, "*.csv")
                    LISTA_PLIKOW.Add(foundFile)
                Next
            End If

        End If

        _form.Refresh()
        ' OBS_encoding is used both to read the source and to write the temp copy. OBS_dopisek is
        ' appended inside the Extended Properties of the connection string, so the text driver is
        ' given a character set for the temp copy. Example: the UTF-8 setting gives Encoding.UTF8
        ' and ";CharacterSet=65001".
        OBS_dopisek = ";CharacterSet=ANSI"
        OBS_encoding = System.Text.Encoding.Default

        ' An unknown or empty setting keeps the defaults set above: the ANSI code page for
        ' reading, for the temp copy and for the driver.
        Select Case Rejestr_Odczytaj("Typ kodowania pliku", False).ToString.Trim.ToUpper
            Case "windows-1250".ToUpper
                OBS_encoding = System.Text.Encoding.Default
                OBS_dopisek = ";CharacterSet=1250"
            Case "UTF-8".ToUpper
                OBS_encoding = System.Text.Encoding.UTF8
                OBS_dopisek = ";CharacterSet=65001"
            Case "CP852".ToUpper
                ' For CP852 the source is decoded and the temp copy re-encoded with code page 852,
                ' while the driver gets CharacterSet=ANSI. The CP852 branch further down also
                ' passes the contractor name and address through JK_Konwertuj_Tekst.
                OBS_encoding = System.Text.Encoding.GetEncoding(852)
                OBS_dopisek = ";CharacterSet=ANSI"
        End Select


        ' The same setting is read again, trimmed and upper-cased, and kept for the per-document
        ' choice between converting contractor text and using it as read.
        _typ_kodowania = Rejestr_Odczytaj("Typ kodowania pliku", False).ToString.Trim.ToUpper

        ' The document list is emptied once per call, not once per file. Documents from all files
        ' in a folder therefore accumulate, and the count shown on the button is the running
        ' total.
        _Dokumenty.Dokumenty_VAT = Nothing
        liczba_plikow = 0
        Wczytano = 0

        ' Each file is handled in its own Try. On an exception the progress window is hidden, the
        ' file path is shown with the message, and the loop moves on to the next file. Documents
        ' added to _Dokumenty before the failure stay there.
        For Each Plik In LISTA_PLIKOW
            Dim DT As New DataTable
            module_jk_progres.JK_Progres_Pokaz_Center_Form(_form, JK_Progres)
            liczba_plikow += 1
            JK_Progres.Label.Text = "Wczytywanie danych (plik " & liczba_plikow & " z " & LISTA_PLIKOW.Count & " )..."
            System.Windows.Forms.Application.DoEvents()
            Try

                Dim readStream1 As New StreamReader(Plik, OBS_encoding)
                Dim tresc As String = readStream1.ReadToEnd()
                readStream1.Close()

                ' Bare LF line ends are widened so that every row ends in CRLF before the text
                ' driver reads the temp copy; CRLF stays as it is.
                tresc = tresc.Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)
                ' Mid up to the last backslash keeps the folder with its trailing separator. For
                ' D:\in\a.csv, InStrRev returns 6, the prefix is D:\in\, and the copy becomes
                ' D:\in\tmp_plik.csv. Both helper files have one fixed name per folder, which the
                ' schema section and the SELECT refer to.
                Dim OBS_writeStream1 As New StreamWriter(Mid(Plik, 1, InStrRev(Plik, "\")) & "tmp_plik.csv", False, OBS_encoding)
                OBS_writeStream1.Write(tresc)
                OBS_writeStream1.Flush()
                OBS_writeStream1.Close()

                ' The text driver looks for schema.ini in the folder it reads and applies the
                ' section named after the file. FileMode.Create replaces any existing schema.ini.
                ' The settings take the first row as header, use no quote character, split on
                ' semicolons and use a dot as the decimal symbol.
                Using fs As FileStream = New FileStream(Mid(Plik, 1, InStrRev(Plik, "\")) & "schema.ini", FileMode.Create, FileAccess.Write)
                    Using writer As StreamWriter = New StreamWriter(fs)
                        writer.WriteLine("[tmp_plik.csv]")
                        writer.WriteLine("ColNameHeader=True")
                        writer.WriteLine("TextDelimiter=none")
                        writer.WriteLine("Format=Delimited(;)")
                        writer.WriteLine("DecimalSymbol=.")
                        writer.WriteLine("DateTimeFormat=dd-MMM-yy")

                        Dim reader1 As New StreamReader(Plik, OBS_encoding)
                        ' The header is read from the source file, not the temp copy. An empty
                        ' file makes ReadLine return Nothing, Split throws after the file is
                        ' closed, and the outer catch reports the file.
                        Dim naglowek As String = reader1.ReadLine()
                        reader1.Close()
                        Dim fields As String() = naglowek.Split(CChar(";"))
                        ' Each header field becomes a ColN entry of type Text, so every cell
                        ' reaches the DataTable as a string and the date and amount handling below
                        ' parses the text itself. Example: header LP;DOWODSPRZEDAZY;K_19 gives
                        ' Col1=LP, Col2=DOWODSPRZEDAZY and Col3=K_19, each with Text Width 100.
                        ' The header texts are also the DataTable column names the row lookups
                        ' use.
                        For i As Integer = 1 To fields.Length
                            writer.WriteLine("Col" & i & "=" & fields(i - 1) & " Text Width 100")
                        Next

                        writer.Close()
                    End Using
                    fs.Close()
                End Using


                Dim conn As String
                ' Data Source is the folder and the table is a file name inside it, which is why
                ' the copy is written beside the source. HDR=Yes takes column names from the first
                ' row. IMEX=1 with ImportMixedTypes=Text asks for mixed columns as text, and
                ' OBS_dopisek adds the character set. Needs the ACE OLE DB 12.0 provider
                ' installed.
                conn = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & Mid(Plik, 1, InStrRev(Plik, "\")) & ";Extended Properties=""Text;HDR=Yes;IMEX=1;ImportMixedTypes=Text" & OBS_dopisek & """"

                Dim polecenie As String

                ' When _Czy_Wersja_Demo is set the query gets TOP 10, so each file contributes at
                ' most its first ten data rows in file order, before sorting. Otherwise all rows
                ' are read.
                polecenie = "SELECT " & IIf(_Czy_Wersja_Demo, " TOP  10 ", "") & " * FROM [" & "tmp_plik.csv" & "]   "

                Dim DbConnection As New OleDbConnection(conn)
                DbConnection.Open()

                Dim Dbcommand As New OleDbCommand(polecenie, DbConnection)
                Dim DbAdapter As New OleDbDataAdapter(Dbcommand)

                DbAdapter.Fill(DT)

                DbAdapter.Dispose()
                Dbcommand.Dispose()
                DbConnection.Close()
                DbConnection.Dispose()

                ' Both helper files are removed as soon as the data is in memory, and a failed
                ' deletion is ignored. Files left behind by an earlier failure in the same folder
                ' are removed by the deletions at the start of the next call.
                Try
                    File.Delete(Mid(Plik, 1, InStrRev(Plik, "\")) & "tmp_plik.csv")
                    File.Delete(Mid(Plik, 1, InStrRev(Plik, "\")) & "schema.ini")
                Catch ex As Exception
                    oo()
                End Try

                ' Sorting puts all rows of one document next to each other, which the grouping
                ' loop needs because it starts a new document whenever the number changes. The
                ' sort compares text, so FV/10 comes before FV/2, and by default DataTable ignores
                ' case, matching the upper-cased keys below. CopyToDataTable throws when there are
                ' no rows, so a file without data rows ends in the outer catch.
                DT = DT.Select("1=1", "[DOWODSPRZEDAZY] ASC").CopyToDataTable

                ' Placeholder until the first non-empty document number replaces it. It reaches
                ' _Dokumenty only after OBS_Ostatni_Dokument holds a key.
                Dim OBS_DOK_Wczytywany_Wiersz As New Dokument_VAT_Class

                Dim Row As DataRow
                ' Holds the trimmed, upper-cased number of the document being filled. While it is
                ' empty, no document has been started in this file.
                Dim OBS_Ostatni_Dokument As String = ""
                Wczytano = 0
                ' Grouping example with sorted numbers A, A, B: row 1 starts A and adds nothing to
                ' the list, row 2 adds its positions to A, row 3 adds A to _Dokumenty and starts
                ' B, and B is added after the loop. Every row, including the one that starts a
                ' document, adds positions from its K_ columns.
                For Wiersz = 0 To DT.Rows.Count - 1
                    Wczytano += 1
                    Row = DT.Rows(Wiersz)

                    ' Rows with an empty document number are skipped completely: they start no
                    ' document and add no position. Appending "" turns a DBNull cell into an empty
                    ' string before Trim.
                    If (Row("DOWODSPRZEDAZY") & "").ToString.Trim <> "" Then
                        If OBS_Ostatni_Dokument.Trim.ToUpper <> Row("DOWODSPRZEDAZY").ToString.Trim.ToUpper Then 'rozpoczeto wczytywanie nowego dokumentu VAT

                            ' The previous document is complete once the number changes, because
                            ' sorted rows with the same number are adjacent.
                            If OBS_Ostatni_Dokument.Trim <> "" Then
                                _Dokumenty.AddNew(OBS_DOK_Wczytywany_Wiersz)
                            End If

                            OBS_DOK_Wczytywany_Wiersz = New Dokument_VAT_Class
                            ' The stored number keeps its original case and spacing apart from the
                            ' removed character. Only the grouping key is trimmed and upper-cased.
                            OBS_DOK_Wczytywany_Wiersz.NrDokumentu = Row("DOWODSPRZEDAZY").ToString.Replace("�", "")
                            OBS_DOK_Wczytywany_Wiersz.TypRejestru = Dokument_VAT_Class._TypRejestru.Sprzedaz
                            OBS_DOK_Wczytywany_Wiersz.Rejestr = "Sprzedaż"

                            Try
                                ' The issue date comes from DATAWYSTAWIENIA, or from DATASPRZEDAZY
                                ' when that cell is null; the operation date below uses the
                                ' opposite order. A dotted value is split into day, month and
                                ' two-digit year and rebuilt as "20", year, month and day joined
                                ' by dashes, each part padded to two digits. A value without a dot
                                ' is stored as read.
                                If Not IsDBNull(Row("DATAWYSTAWIENIA")) Then
                                    If InStr(Row("DATAWYSTAWIENIA"), ".") > 0 Then
                                        Dim DataTAB = Row("DATAWYSTAWIENIA").ToString.Split(".")
                                        OBS_DOK_Wczytywany_Wiersz.DataWystawienia = "20" & Format(CInt(DataTAB(2)), "00") & "-" & Format(CInt(DataTAB(1)), "00") & "-" & Format(CInt(DataTAB(0)), "00")
                                    Else
                                        OBS_DOK_Wczytywany_Wiersz.DataWystawienia = Row("DATAWYSTAWIENIA")
                                        oo()
                                    End If
                                ElseIf Not IsDBNull(Row("DATASPRZEDAZY")) Then
                                    If InStr(Row("DATASPRZEDAZY"), ".") > 0 Then
                                        Dim DataTAB = Row("DATASPRZEDAZY").ToString.Split(".")
                                        OBS_DOK_Wczytywany_Wiersz.DataWystawienia = "20" & Format(CInt(DataTAB(2)), "00") & "-" & Format(CInt(DataTAB(1)), "00") & "-" & Format(CInt(DataTAB(0)), "00")
                                    Else
                                        OBS_DOK_Wczytywany_Wiersz.DataWystawienia = Row("DATASPRZEDAZY")
                                        oo()
                                    End If

                                End If
                                If Not IsDBNull(Row("DATASPRZEDAZY")) Then
                                    If InStr(Row("DATASPRZEDAZY"), ".") > 0 Then
                                        Dim DataTAB = Row("DATASPRZEDAZY").ToString.Split(".")
                                        OBS_DOK_Wczytywany_Wiersz.DataOperacji = "20" & Format(CInt(DataTAB(2)), "00") & "-" & Format(CInt(DataTAB(1)), "00") & "-" & Format(CInt(DataTAB(0)), "00")
                                    Else
                                        OBS_DOK_Wczytywany_Wiersz.DataOperacji = Row("DATASPRZEDAZY")
                                        oo()
                                    End If
                                Else
                                    If Not IsDBNull(Row("DATAWYSTAWIENIA")) Then
                                        If InStr(Row("DATAWYSTAWIENIA"), ".") > 0 Then
                                            Dim DataTAB = Row("DATAWYSTAWIENIA").ToString.Split(".")
                                            OBS_DOK_Wczytywany_Wiersz.DataOperacji = "20" & Format(CInt(DataTAB(2)), "00") & "-" & Format(CInt(DataTAB(1)), "00") & "-" & Format(CInt(DataTAB(0)), "00")
                                        Else
                                            OBS_DOK_Wczytywany_Wiersz.DataOperacji = Row("DATAWYSTAWIENIA")
                                            oo()
                                        End If
                                    End If
                                End If

                            Catch ex As Exception
                                ' Any exception in the date block, such as a non-numeric part or
                                ' fewer than three parts, shows a date recognition message, and
                                ' the document is still built. Date fields not reached before the
                                ' exception stay unset.
                                oo()
                                _Bledy_Obsluga_Komunikatow_Catch("#CBłąd rozpoznania dat!", ex, _Tlo.Pomaranczowy, _Ikona.Wykrzyknik)
                            End Try


                            ' Upper-casing happens before the removals, so BRAK in any case is
                            ' removed wherever it occurs, and so is 0,00. A cell holding only brak
                            ' or 0,00 gives an empty code. The result is both the contractor code
                            ' and the input to NIP_rozbij_na_NIP_i_kraj.
                            Dim OBS_kod_kontrahenta As String = (Row("NRKONTRAHENTA") & "").ToString.Trim.ToUpper.Replace("BRAK", "").Replace("0,00", "").Trim
                            OBS_DOK_Wczytywany_Wiersz.Podmiot.Kod = OBS_kod_kontrahenta
                            OBS_DOK_Wczytywany_Wiersz.Podmiot.NIP_rozbij_na_NIP_i_kraj(OBS_kod_kontrahenta)
                            ' Under the CP852 setting, the contractor name and address go through
                            ' JK_Konwertuj_Tekst from OEM_437 to ANSI_1250 before use. Any other
                            ' setting uses the text as the driver returned it.
                            Select Case _typ_kodowania.ToUpper
                                Case "CP852".ToUpper
                                    OBS_DOK_Wczytywany_Wiersz.Podmiot.Nazwa_rozbij_na_123(JK_Konwertuj_Tekst(Standard_Znakow.OEM_437, Standard_Znakow.ANSI_1250, (Row("NAZWAKONTRAHENTA") & "").ToString.Trim))
                                    ' ADRESKONTRAHENTA is optional. Without the column, the
                                    ' address fields are left untouched.
                                    If DT.Columns.Contains("ADRESKONTRAHENTA") = True Then

                                        Dim adres As String = JK_Konwertuj_Tekst(Standard_Znakow.OEM_437, Standard_Znakow.ANSI_1250, (Row("ADRESKONTRAHENTA") & "").ToString.Trim)


                                        Try
                                            ' The address is read as street, then postcode and
                                            ' city after the first comma. Example: X 5, 12-345 Y
                                            ' splits into X 5 and 12-345 Y, whose first space is
                                            ' at position 7. Mid up to 7 trimmed gives postcode
                                            ' 12-345, and Mid from 7 trimmed gives city Y. Text
                                            ' after a second comma is ignored.
                                            OBS_DOK_Wczytywany_Wiersz.Podmiot.Adres.KodPocztowy = Mid(adres.Split(",")(1).Trim, 1, InStr(adres.Split(",")(1).Trim, " ")).Trim
                                            OBS_DOK_Wczytywany_Wiersz.Podmiot.Adres.Ulica = adres.Split(",")(0)
                                            OBS_DOK_Wczytywany_Wiersz.Podmiot.Adres.Miasto = Mid(adres.Split(",")(1).Trim, InStr(adres.Split(",")(1).Trim, " ")).Trim
                                        Catch ex As Exception
                                            OBS_DOK_Wczytywany_Wiersz.Podmiot.Adres.Ulica = adres
                                        End Try
                                    End If
                                Case Else

                                    OBS_DOK_Wczytywany_Wiersz.Podmiot.Nazwa_rozbij_na_123((Row("NAZWAKONTRAHENTA") & "").ToString.Trim)

                                    If DT.Columns.Contains("ADRESKONTRAHENTA") = True Then

                                        Dim adres As String = (Row("ADRESKONTRAHENTA") & "").ToString.Trim

                                        ' Same street, postcode and city split as in the CP852
                                        ' branch, applied to the unconverted text.
                                        Try
                                            OBS_DOK_Wczytywany_Wiersz.Podmiot.Adres.KodPocztowy = Mid(adres.Split(",")(1).Trim, 1, InStr(adres.Split(",")(1).Trim, " ")).Trim
                                            OBS_DOK_Wczytywany_Wiersz.Podmiot.Adres.Ulica = adres.Split(",")(0)
                                            OBS_DOK_Wczytywany_Wiersz.Podmiot.Adres.Miasto = Mid(adres.Split(",")(1).Trim, InStr(adres.Split(",")(1).Trim, " ")).Trim
                                        Catch ex As Exception
                                            OBS_DOK_Wczytywany_Wiersz.Podmiot.Adres.Ulica = adres
                                        End Try
                                    End If
                            End Select
                            ' Every imported document gets the same fixed NB type, currency PLN
                            ' and payment form, whatever the file contains.
                            OBS_DOK_Wczytywany_Wiersz.Typ_NB = Dokument_Typ_NB_Enum.Normalny
                            OBS_DOK_Wczytywany_Wiersz.Waluta = "PLN"
                            OBS_DOK_Wczytywany_Wiersz.FormaPlatnosci = "przelew"

                            OBS_Ostatni_Dokument = Row("DOWODSPRZEDAZY").ToString.Trim.ToUpper
                        End If


                        ' Each K_ column pair is read in its own Try, so a cell that does not
                        ' convert to a number skips only that position. The dot in the text is
                        ' replaced by a comma, and VB converts the string to a number for the
                        ' comparison and the assignments using the current culture. A null or zero
                        ' net amount adds no position.
                        Try
                            If Not IsDBNull(Row("K_17")) Then
                                If Row("K_17").ToString.Replace(".", ",") <> 0 Then
                                    Dim OBS_Pozycja_tmp As New Dokument_VAT_Class.Pozycja
                                    OBS_Pozycja_tmp.Netto = Row("K_17").ToString.Replace(".", ",")
                                    ' K_17 net with K_18 VAT is stored at a fixed rate of 8, and
                                    ' K_19 with K_20 at 23. A null VAT cell gives VAT 0.
                                    OBS_Pozycja_tmp.StawkaVAT = 8
                                    OBS_Pozycja_tmp.StawkaVAT_Flaga = StawkaVAT_Flaga_Enum.Normalna


                                    If Not IsDBNull(Row("K_18")) Then
                                        OBS_Pozycja_tmp.VAT = Row("K_18").ToString.Replace(".", ",")
                                    Else
                                        OBS_Pozycja_tmp.VAT = 0
                                    End If

                                    OBS_DOK_Wczytywany_Wiersz.Pozycje_AddNew(OBS_Pozycja_tmp)
                                    ' RodzajTransakcji belongs to the document, not the position,
                                    ' so every pair that adds a position overwrites it. The last
                                    ' such pair in code order, on the last row that has one,
                                    ' decides the value. Example: a document with K_19 on one row
                                    ' and K_31 on a later row ends with the domestic
                                    ' reverse-charge kind.
                                    OBS_DOK_Wczytywany_Wiersz.RodzajTransakcji = JK_Struktury.RodzajTransakcji_Enum.Brak_lub_rodzaj_Domyślny_24_lub_ostatnio_stosowany
                                End If
                            End If
                        Catch ex As Exception
                            oo()
                        End Try

                        Try
                            If Not IsDBNull(Row("K_19")) Then
                                If Row("K_19").ToString.Replace(".", ",") <> 0 Then
                                    Dim OBS_Pozycja_tmp As New Dokument_VAT_Class.Pozycja
                                    OBS_Pozycja_tmp.Netto = Row("K_19").ToString.Replace(".", ",")
                                    OBS_Pozycja_tmp.StawkaVAT = 23
                                    OBS_Pozycja_tmp.StawkaVAT_Flaga = StawkaVAT_Flaga_Enum.Normalna

                                    If Not IsDBNull(Row("K_20")) Then
                                        OBS_Pozycja_tmp.VAT = Row("K_20").ToString.Replace(".", ",")
                                    Else
                                        OBS_Pozycja_tmp.VAT = 0
                                    End If


                                    OBS_DOK_Wczytywany_Wiersz.Pozycje_AddNew(OBS_Pozycja_tmp)
                                    OBS_DOK_Wczytywany_Wiersz.RodzajTransakcji = JK_Struktury.RodzajTransakcji_Enum.Brak_lub_rodzaj_Domyślny_24_lub_ostatnio_stosowany
                                End If
                            End If
                        Catch ex As Exception
                            oo()
                        End Try

                        Try
                            If Not IsDBNull(Row("K_21")) Then

                                If Row("K_21").ToString.Replace(".", ",") <> 0 Then
                                    Dim OBS_Pozycja_tmp As New Dokument_VAT_Class.Pozycja
                                    OBS_Pozycja_tmp.Netto = Row("K_21").ToString.Replace(".", ",")
                                    OBS_Pozycja_tmp.StawkaVAT = 0
                                    ' K_21 and K_22 become net-only positions with rate 0, flag np
                                    ' and VAT 0. They differ only in the transaction kind they
                                    ' set.
                                    OBS_Pozycja_tmp.StawkaVAT_Flaga = StawkaVAT_Flaga_Enum.np

                                    OBS_Pozycja_tmp.VAT = 0
                                    OBS_DOK_Wczytywany_Wiersz.Pozycje_AddNew(OBS_Pozycja_tmp)
                                    OBS_DOK_Wczytywany_Wiersz.RodzajTransakcji = JK_Struktury.RodzajTransakcji_Enum.Transakcje_opodatkowane_poza_terytorium_Polski
                                End If
                            End If
                        Catch ex As Exception
                            oo()
                        End Try

                        Try
                            If Not IsDBNull(Row("K_22")) Then
                                If Row("K_22").ToString.Replace(".", ",") <> 0 Then
                                    Dim OBS_Pozycja_tmp As New Dokument_VAT_Class.Pozycja
                                    OBS_Pozycja_tmp.Netto = Row("K_22").ToString.Replace(".", ",")
                                    OBS_Pozycja_tmp.StawkaVAT = 0
                                    OBS_Pozycja_tmp.StawkaVAT_Flaga = StawkaVAT_Flaga_Enum.np
                                    OBS_Pozycja_tmp.VAT = 0
                                    OBS_DOK_Wczytywany_Wiersz.Pozycje_AddNew(OBS_Pozycja_tmp)
                                    OBS_DOK_Wczytywany_Wiersz.RodzajTransakcji = JK_Struktury.RodzajTransakcji_Enum.Dostawa_Towarów_oraz_Świadczenie_Usług_na_warunkach_art_28b_do_innego_kraju_UE
                                End If
                            End If
                        Catch ex As Exception
                            oo()
                        End Try

                        Try
                            If Not IsDBNull(Row("K_23")) Then
                                If Row("K_23").ToString.Replace(".", ",") <> 0 Then
                                    Dim OBS_Pozycja_tmp As New Dokument_VAT_Class.Pozycja
                                    OBS_Pozycja_tmp.Netto = Row("K_23").ToString.Replace(".", ",")
                                    OBS_Pozycja_tmp.StawkaVAT_Flaga = StawkaVAT_Flaga_Enum.Normalna
                                    If Not IsDBNull(Row("K_24")) Then
                                        OBS_Pozycja_tmp.VAT = Row("K_24").ToString.Replace(".", ",")
                                    Else
                                        OBS_Pozycja_tmp.VAT = 0
                                    End If
                                    ' Here the rate is derived from the amounts: VAT times 100
                                    ' over net, rounded to a whole number with halves going away
                                    ' from zero. Example: net 1000 with VAT 230 gives 23, and net
                                    ' 100 with VAT 7.5 gives 7.5, rounded to 8. The net amount is
                                    ' non-zero because of the check above, and a null VAT cell
                                    ' gives rate 0.
                                    OBS_Pozycja_tmp.StawkaVAT = System.Math.Round(OBS_Pozycja_tmp.VAT * 100 / OBS_Pozycja_tmp.Netto, 0, MidpointRounding.AwayFromZero)
                                    OBS_DOK_Wczytywany_Wiersz.Pozycje_AddNew(OBS_Pozycja_tmp)
                                    OBS_DOK_Wczytywany_Wiersz.RodzajTransakcji = JK_Struktury.RodzajTransakcji_Enum.Transakcje_opodatkowane_poza_terytorium_Polski
                                End If
                            End If
                        Catch ex As Exception
                            oo()
                        End Try

                        Try
                            If Not IsDBNull(Row("K_25")) Then
                                If Row("K_25").ToString.Replace(".", ",") <> 0 Then
                                    Dim OBS_Pozycja_tmp As New Dokument_VAT_Class.Pozycja
                                    OBS_Pozycja_tmp.Netto = Row("K_25").ToString.Replace(".", ",")
                                    ' K_25/K_26, K_27/K_28 and K_29/K_30 use the same derived-rate
                                    ' rule, and all three set the art. 28b transaction kind.
                                    OBS_Pozycja_tmp.StawkaVAT_Flaga = StawkaVAT_Flaga_Enum.Normalna
                                    If Not IsDBNull(Row("K_26")) Then
                                        OBS_Pozycja_tmp.VAT = Row("K_26").ToString.Replace(".", ",")

                                    Else
                                        OBS_Pozycja_tmp.VAT = 0

                                    End If
                                    OBS_Pozycja_tmp.StawkaVAT = System.Math.Round(OBS_Pozycja_tmp.VAT * 100 / OBS_Pozycja_tmp.Netto, 0, MidpointRounding.AwayFromZero)
                                    OBS_DOK_Wczytywany_Wiersz.Pozycje_AddNew(OBS_Pozycja_tmp)
                                    OBS_DOK_Wczytywany_Wiersz.RodzajTransakcji = JK_Struktury.RodzajTransakcji_Enum.Dostawa_Towarów_oraz_Świadczenie_Usług_na_warunkach_art_28b_do_innego_kraju_UE
                                End If
                            End If
                        Catch ex As Exception
                            oo()
                        End Try

                        Try
                            If Not IsDBNull(Row("K_27")) Then
                                If Row("K_27").ToString.Replace(".", ",") <> 0 Then
                                    Dim OBS_Pozycja_tmp As New Dokument_VAT_Class.Pozycja
                                    OBS_Pozycja_tmp.Netto = Row("K_27").ToString.Replace(".", ",")
                                    OBS_Pozycja_tmp.StawkaVAT_Flaga = StawkaVAT_Flaga_Enum.Normalna
                                    If Not IsDBNull(Row("K_28")) Then
                                        OBS_Pozycja_tmp.VAT = Row("K_28").ToString.Replace(".", ",")

                                    Else
                                        OBS_Pozycja_tmp.VAT = 0

                                    End If
                                    OBS_Pozycja_tmp.StawkaVAT = System.Math.Round(OBS_Pozycja_tmp.VAT * 100 / OBS_Pozycja_tmp.Netto, 0, MidpointRounding.AwayFromZero)

                                    OBS_DOK_Wczytywany_Wiersz.Pozycje_AddNew(OBS_Pozycja_tmp)
                                    OBS_DOK_Wczytywany_Wiersz.RodzajTransakcji = JK_Struktury.RodzajTransakcji_Enum.Dostawa_Towarów_oraz_Świadczenie_Usług_na_warunkach_art_28b_do_innego_kraju_UE
                                End If
                            End If
                        Catch ex As Exception
                            oo()
                        End Try

                        Try
                            If Not IsDBNull(Row("K_29")) Then
                                If Row("K_29").ToString.Replace(".", ",") <> 0 Then
                                    Dim OBS_Pozycja_tmp As New Dokument_VAT_Class.Pozycja
                                    OBS_Pozycja_tmp.Netto = Row("K_29").ToString.Replace(".", ",")
                                    OBS_Pozycja_tmp.StawkaVAT_Flaga = StawkaVAT_Flaga_Enum.Normalna
                                    If Not IsDBNull(Row("K_30")) Then
                                        OBS_Pozycja_tmp.VAT = Row("K_30").ToString.Replace(".", ",")

                                    Else
                                        OBS_Pozycja_tmp.VAT = 0


                                    End If
                                    OBS_Pozycja_tmp.StawkaVAT = System.Math.Round(OBS_Pozycja_tmp.VAT * 100 / OBS_Pozycja_tmp.Netto, 0, MidpointRounding.AwayFromZero)
                                    OBS_DOK_Wczytywany_Wiersz.Pozycje_AddNew(OBS_Pozycja_tmp)
                                    OBS_DOK_Wczytywany_Wiersz.RodzajTransakcji = JK_Struktury.RodzajTransakcji_Enum.Dostawa_Towarów_oraz_Świadczenie_Usług_na_warunkach_art_28b_do_innego_kraju_UE
                                End If
                            End If
                        Catch ex As Exception
                            oo()
                        End Try

                        Try
                            If Not IsDBNull(Row("K_31")) Then
                                If Row("K_31").ToString.Replace(".", ",") <> 0 Then
                                    Dim OBS_Pozycja_tmp As New Dokument_VAT_Class.Pozycja
                                    OBS_Pozycja_tmp.Netto = Row("K_31").ToString.Replace(".", ",")
                                    ' K_31 is a net-only position with flag Normalna, rate 0 and
                                    ' VAT 0, setting the domestic reverse-charge kind. K_32/K_33
                                    ' set that kind too, but with a derived rate.
                                    OBS_Pozycja_tmp.StawkaVAT_Flaga = StawkaVAT_Flaga_Enum.Normalna
                                    OBS_Pozycja_tmp.VAT = 0
                                    OBS_Pozycja_tmp.StawkaVAT = 0
                                    OBS_DOK_Wczytywany_Wiersz.Pozycje_AddNew(OBS_Pozycja_tmp)
                                    OBS_DOK_Wczytywany_Wiersz.RodzajTransakcji = JK_Struktury.RodzajTransakcji_Enum.Transakcje_krajowe_objęte_mechanizmem_odwróconego_obciążenia
                                End If
                            End If
                        Catch ex As Exception
                            oo()
                        End Try


                        Try
                            If Not IsDBNull(Row("K_32")) Then
                                If Row("K_32").ToString.Replace(".", ",") <> 0 Then
                                    Dim OBS_Pozycja_tmp As New Dokument_VAT_Class.Pozycja
                                    OBS_Pozycja_tmp.Netto = Row("K_32").ToString.Replace(".", ",")
                                    OBS_Pozycja_tmp.StawkaVAT_Flaga = StawkaVAT_Flaga_Enum.Normalna
                                    If Not IsDBNull(Row("K_33")) Then
                                        OBS_Pozycja_tmp.VAT = Row("K_33").ToString.Replace(".", ",")

                                    Else
                                        OBS_Pozycja_tmp.VAT = 0

                                    End If
                                    OBS_Pozycja_tmp.StawkaVAT = System.Math.Round(OBS_Pozycja_tmp.VAT * 100 / OBS_Pozycja_tmp.Netto, 0, MidpointRounding.AwayFromZero)
                                    OBS_DOK_Wczytywany_Wiersz.Pozycje_AddNew(OBS_Pozycja_tmp)
                                    OBS_DOK_Wczytywany_Wiersz.RodzajTransakcji = JK_Struktury.RodzajTransakcji_Enum.Transakcje_krajowe_objęte_mechanizmem_odwróconego_obciążenia
                                End If
                            End If
                        Catch ex As Exception
                            oo()
                        End Try


                        ' Messages are pumped every 20 counted rows so the progress window
                        ' repaints during long files. Rows with an empty number raise the counter
                        ' but are not where it is checked.
                        If Wczytano >= 20 Then
                            System.Windows.Forms.Application.DoEvents()
                            Wczytano = 0
                        End If

                    End If
                Next

                ' The last document of a file is never followed by a number change, so it is added
                ' here. A file whose rows all have empty numbers adds nothing.
                If OBS_Ostatni_Dokument.Trim <> "" Then
                    _Dokumenty.AddNew(OBS_DOK_Wczytywany_Wiersz)
                End If

                ' The grid is rebuilt after each file from the whole list, so during a folder
                ' import it shows the documents of all files read so far.
                JKDGV.Usun_Filtry_DGV()
                JKDGV.Odswiez_DGV(True, _Dokumenty.Dokumenty_VAT, False)

                _form.Button_Zapisz.Enabled = True
                _form.Button_Zapisz.text = "Rozpocznij import, liczba dokumentów: " & _Dokumenty.Dokumenty_VAT.Length

            Catch ex As Exception
                ' Any exception in the file's Try lands here, including an empty header, a missing
                ' named column, a provider error or an empty result. The message names the file,
                ' and the loop continues with the next one.
                module_jk_progres.JK_Progres_Ukryj(JK_Progres)
                JK_Komunikat(_Tlo.Pomaranczowy, _Ikona.Wykrzyknik, "Błąd (plik:" & Plik & ")", ex.Message, "", _Button_Ikona.OK, "", _Button_Ikona.Brak, True, -1, DialogResult.OK, -1, "", _Button_Ikona.Brak, Nothing)
            End Try
            ' Hidden again after every file. The next iteration shows it anew centred on the form.
            module_jk_progres.JK_Progres_Ukryj(JK_Progres)
        Next
    End Sub

    ''' <summary>
    ''' Same flow as Wczytaj_plik_CSV_z_US_Sprzedaz, but keyed by DOWODZAKUPU, with supplier
    ''' columns, different date columns and positions from K_43 to K_47. It has the same
    ''' preconditions: _Dokumenty and JKDGV assigned, and a _form exposing Button_Zapisz and
    ''' Refresh.
    ''' </summary>
    Sub Wczytaj_plik_CSV_z_US_Zakup(ByVal _form As Object)
        _form.Button_Zapisz.Enabled = False
        _form.Button_Zapisz.text = "Rozpocznij import"

        Dim LISTA_PLIKOW As New List(Of String)
        Dim OBS_dopisek As String
        Dim OBS_encoding As Encoding
        Dim _typ_kodowania As String
        Dim liczba_plikow As Integer
        Dim Wczytano As Integer

        If Form1.CheckBox_Wszystkie_Pliki.Checked = False Then

            Dim OpenFileDialog1 = New OpenFileDialog
            OpenFileDialog1.Filter = "Plik CSV z U.S.|*.csv"
            OpenFileDialog1.FileName = "*.csv"

            OpenFileDialog1.ShowDialog()
            If OpenFileDialog1.FileName <> "*.csv" Then
                Try
                    File.Delete(OpenFileDialog1.FileName.Replace(OpenFileDialog1.SafeFileName, "") & "\tmp_plik.csv")
                    File.Delete(OpenFileDialog1.FileName.Replace(OpenFileDialog1.SafeFileName, "") & "\schema.ini")
                Catch ex As Exception
                    oo()
                End Try
                LISTA_PLIKOW.Add(OpenFileDialog1.FileName)
            End If
        Else

            Dim FolderBrowserDialog1 As New FolderBrowserDialog()
            FolderBrowserDialog1.ShowNewFolderButton = False
            FolderBrowserDialog1.SelectedPath = Rejestr_Odczytaj_DopiszJakNieMa("Ostatnia sciezka", "").ToString.Trim
            If FolderBrowserDialog1.ShowDialog() = DialogResult.OK Then
                ' Here the chosen folder is saved before the leftover helper files are deleted.
                ' The deletion still comes before the listing, so a removable leftover
                ' tmp_plik.csv is not queued.
                JK_Rejestry.Rejestr_Zapisz("Ostatnia sciezka", FolderBrowserDialog1.SelectedPath, False)

                Try
                    File.Delete(FolderBrowserDialog1.SelectedPath & "\tmp_plik.csv")
                    File.Delete(FolderBrowserDialog1.SelectedPath & "\schema.ini")
                Catch ex As Exception
                    oo()
                End Try
                For Each foundFile As String In My.Computer.FileSystem.GetFiles(FolderBrowserDialog1.SelectedPath, FileIO.SearchOption.SearchTopLevelOnly, "*.csv")
                    LISTA_PLIKOW.Add(foundFile)
                Next
            End If

        End If
        _form.Refresh()
        OBS_dopisek = ";CharacterSet=ANSI"
        OBS_encoding = System.Text.Encoding.Default


        Select Case Rejestr_Odczytaj("Typ kodowania pliku", False).ToString.Trim.ToUpper
            Case "windows-1250".ToUpper
                OBS_encoding = System.Text.Encoding.Default
                OBS_dopisek = ";CharacterSet=1250"
            Case "UTF-8".ToUpper
                OBS_encoding = System.Text.Encoding.UTF8
                OBS_dopisek = ";CharacterSet=65001"
            Case "CP852".ToUpper
                OBS_encoding = System.Text.Encoding.GetEncoding(852)
                OBS_dopisek = ";CharacterSet=ANSI"
        End Select

        _typ_kodowania = Rejestr_Odczytaj("Typ kodowania pliku", False).ToString.Trim.ToUpper

        _Dokumenty.Dokumenty_VAT = Nothing
        liczba_plikow = 0
        Wczytano = 0

        For Each Plik In LISTA_PLIKOW
            Dim DT As New DataTable
            module_jk_progres.JK_Progres_Pokaz_Center_Form(_form, JK_Progres)
            liczba_plikow += 1
            JK_Progres.Label.Text = "Wczytywanie danych (plik " & liczba_plikow & " z " & LISTA_PLIKOW.Count & " )..."
            System.Windows.Forms.Application.DoEvents()
            Try

                Dim readStream1 As New StreamReader(Plik, OBS_encoding)
                Dim tresc As String = readStream1.ReadToEnd()
                readStream1.Close()

                tresc = tresc.Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)
                ' The temp copy is written in the encoding the source was read with, and the
                ' connection string below tells the driver so, as in the sales reader.
                Dim OBS_writeStream1 As New StreamWriter(Mid(Plik, 1, InStrRev(Plik, "\")) & "tmp_plik.csv", False, OBS_encoding)
                OBS_writeStream1.Write(tresc)
                OBS_writeStream1.Flush()
                OBS_writeStream1.Close()


                Using fs As FileStream = New FileStream(Mid(Plik, 1, InStrRev(Plik, "\")) & "schema.ini", FileMode.Create, FileAccess.Write)
                    Using writer As StreamWriter = New StreamWriter(fs)
                        writer.WriteLine("[tmp_plik.csv]")
                        writer.WriteLine("ColNameHeader=True")
                        writer.WriteLine("TextDelimiter=none")
                        writer.WriteLine("Format=Delimited(;)")
                        writer.WriteLine("DecimalSymbol=.")
                        writer.WriteLine("DateTimeFormat=dd-MMM-yy")

                        Dim reader1 As New StreamReader(Plik, OBS_encoding)
                        Dim naglowek As String = reader1.ReadLine()
                        reader1.Close()
                        Dim fields As String() = naglowek.Split(CChar(";"))
                        For i As Integer = 1 To fields.Length
                            writer.WriteLine("Col" & i & "=" & fields(i - 1) & " Text Width 100")
                        Next

                        writer.Close()
                    End Using
                    fs.Close()
                End Using


                Dim conn As String
                ' Unlike the sales connection, these extended properties carry no ImportMixedTypes
                ' entry. schema.ini still declares every column as Text.
                conn = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & Mid(Plik, 1, InStrRev(Plik, "\")) & ";Extended Properties=""Text;HDR=Yes;IMEX=1" & OBS_dopisek & """"

                Dim polecenie As String

                polecenie = "SELECT " & IIf(_Czy_Wersja_Demo, " TOP  10 ", "") & " * FROM [" & "tmp_plik.csv" & "]   "

                Dim DbConnection As New OleDbConnection(conn)
                DbConnection.Open()

                Dim Dbcommand As New OleDbCommand(polecenie, DbConnection)
                Dim DbAdapter As New OleDbDataAdapter(Dbcommand)

                DbAdapter.Fill(DT)

                DbAdapter.Dispose()
                Dbcommand.Dispose()
                DbConnection.Close()
                DbConnection.Dispose()

                Try
                    File.Delete(Mid(Plik, 1, InStrRev(Plik, "\")) & "tmp_plik.csv")
                    File.Delete(Mid(Plik, 1, InStrRev(Plik, "\")) & "schema.ini")
                Catch ex As Exception
                    oo()
                End Try


                ' Same sort-then-group scheme as the other routine, keyed by DOWODZAKUPU, and with
                ' the same throw on a file without data rows.
                DT = DT.Select("1=1", "[DOWODZAKUPU] ASC").CopyToDataTable

                Dim OBS_DOK_Wczytywany_Wiersz As New Dokument_VAT_Class

                Dim Row As DataRow
                Dim OBS_Ostatni_Dokument As String = ""
                Wczytano = 0
                For Wiersz = 0 To DT.Rows.Count - 1
                    Wczytano += 1
                    Row = DT.Rows(Wiersz)

                    If (Row("DOWODZAKUPU") & "").ToString.Trim <> "" Then
                        If OBS_Ostatni_Dokument.Trim.ToUpper <> Row("DOWODZAKUPU").ToString.Trim.ToUpper Then 'rozpoczeto wczytywanie nowego dokumentu VAT

                            If OBS_Ostatni_Dokument.Trim <> "" Then
                                _Dokumenty.AddNew(OBS_DOK_Wczytywany_Wiersz)
                            End If

                            OBS_DOK_Wczytywany_Wiersz = New Dokument_VAT_Class
                            OBS_DOK_Wczytywany_Wiersz.NrDokumentu = (Row("DOWODZAKUPU") & "").ToString.Replace("�", "")
                            OBS_DOK_Wczytywany_Wiersz.TypRejestru = Dokument_VAT_Class._TypRejestru.Zakup
                            OBS_DOK_Wczytywany_Wiersz.Rejestr = "Zakup"
                            Try
                                ' The issue date comes from DATAWPLYWU, or from DATAZAKUPU when
                                ' that is null; the operation date comes from DATAZAKUPU, or from
                                ' DATAWPLYWU when that is null. Dotted values are reordered as in
                                ' the other routine. Unlike there, a value without a dot leaves
                                ' the field unassigned.
                                If Not IsDBNull(Row("DATAWPLYWU")) Then
                                    If InStr(Row("DATAWPLYWU"), ".") > 0 Then
                                        Dim DataTAB = Row("DATAWPLYWU").ToString.Split(".")
                                        OBS_DOK_Wczytywany_Wiersz.DataWystawienia = "20" & Format(CInt(DataTAB(2)), "00") & "-" & Format(CInt(DataTAB(1)), "00") & "-" & Format(CInt(DataTAB(0)), "00")
                                    Else
                                        oo()
                                    End If
                                ElseIf Not IsDBNull(Row("DATAZAKUPU")) Then
                                    If InStr(Row("DATAZAKUPU"), ".") > 0 Then
                                        Dim DataTAB = Row("DATAZAKUPU").ToString.Split(".")
                                        OBS_DOK_Wczytywany_Wiersz.DataWystawienia = "20" & Format(CInt(DataTAB(2)), "00") & "-" & Format(CInt(DataTAB(1)), "00") & "-" & Format(CInt(DataTAB(0)), "00")
                                    Else
                                        oo()
                                    End If

                                End If

                                If Not IsDBNull(Row("DATAZAKUPU")) Then
                                    If InStr(Row("DATAZAKUPU"), ".") > 0 Then
                                        Dim DataTAB = Row("DATAZAKUPU").ToString.Split(".")
                                        OBS_DOK_Wczytywany_Wiersz.DataOperacji = "20" & Format(CInt(DataTAB(2)), "00") & "-" & Format(CInt(DataTAB(1)), "00") & "-" & Format(CInt(DataTAB(0)), "00")
                                    Else
                                        oo()
                                    End If
                                Else

                                    If Not IsDBNull(Row("DATAWPLYWU")) Then
                                        If InStr(Row("DATAWPLYWU"), ".") > 0 Then
                                            Dim DataTAB = Row("DATAWPLYWU").ToString.Split(".")
                                            OBS_DOK_Wczytywany_Wiersz.DataOperacji = "20" & Format(CInt(DataTAB(2)), "00") & "-" & Format(CInt(DataTAB(1)), "00") & "-" & Format(CInt(DataTAB(0)), "00")
                                        Else
                                            oo()
                                        End If
                                    End If
                                End If

                            Catch ex As Exception
                                oo()
                                _Bledy_Obsluga_Komunikatow_Catch("#CBłąd rozpoznania dat!", ex, _Tlo.Pomaranczowy, _Ikona.Wykrzyknik)
                            End Try

                            ' The supplier code comes from NRDOSTAWCY and is cleaned the same way
                            ' as the contractor code in the other routine, then split by
                            ' NIP_rozbij_na_NIP_i_kraj.
                            Dim OBS_kod_kontrahenta As String = (Row("NRDOSTAWCY") & "").ToString.Trim.ToUpper.Replace("BRAK", "").Replace("0,00", "").Trim
                            OBS_DOK_Wczytywany_Wiersz.Podmiot.Kod = OBS_kod_kontrahenta
                            OBS_DOK_Wczytywany_Wiersz.Podmiot.NIP_rozbij_na_NIP_i_kraj(OBS_kod_kontrahenta)
                            Select Case _typ_kodowania.ToUpper
                                Case "CP852".ToUpper
                                    OBS_DOK_Wczytywany_Wiersz.Podmiot.Nazwa_rozbij_na_123(JK_Konwertuj_Tekst(Standard_Znakow.OEM_437, Standard_Znakow.ANSI_1250, (Row("NAZWADOSTAWCY") & "").ToString.Trim))
                                    ' ADRESDOSTAWCY is optional and is split into street, postcode
                                    ' and city by the same comma and space rule, with the whole
                                    ' text going to the street when the split throws.
                                    If DT.Columns.Contains("ADRESDOSTAWCY") = True Then

                                        Dim adres As String = JK_Konwertuj_Tekst(Standard_Znakow.OEM_437, Standard_Znakow.ANSI_1250, (Row("ADRESDOSTAWCY") & "").ToString.Trim)

                                        Try
                                            OBS_DOK_Wczytywany_Wiersz.Podmiot.Adres.KodPocztowy = Mid(adres.Split(",")(1).Trim, 1, InStr(adres.Split(",")(1).Trim, " ")).Trim
                                            OBS_DOK_Wczytywany_Wiersz.Podmiot.Adres.Ulica = adres.Split(",")(0)
                                            OBS_DOK_Wczytywany_Wiersz.Podmiot.Adres.Miasto = Mid(adres.Split(",")(1).Trim, InStr(adres.Split(",")(1).Trim, " ")).Trim
                                        Catch ex As Exception
                                            OBS_DOK_Wczytywany_Wiersz.Podmiot.Adres.Ulica = adres
                                        End Try
                                    End If
                                Case Else
                                    OBS_DOK_Wczytywany_Wiersz.Podmiot.Nazwa_rozbij_na_123((Row("NAZWADOSTAWCY") & "").ToString.Trim)

                                    If DT.Columns.Contains("ADRESDOSTAWCY") = True Then

                                        Dim adres As String = (Row("ADRESDOSTAWCY") & "").ToString.Trim

                                        Try
                                            OBS_DOK_Wczytywany_Wiersz.Podmiot.Adres.KodPocztowy = Mid(adres.Split(",")(1).Trim, 1, InStr(adres.Split(",")(1).Trim, " ")).Trim
                                            OBS_DOK_Wczytywany_Wiersz.Podmiot.Adres.Ulica = adres.Split(",")(0)
                                            OBS_DOK_Wczytywany_Wiersz.Podmiot.Adres.Miasto = Mid(adres.Split(",")(1).Trim, InStr(adres.Split(",")(1).Trim, " ")).Trim
                                        Catch ex As Exception
                                            OBS_DOK_Wczytywany_Wiersz.Podmiot.Adres.Ulica = adres
                                        End Try
                                    End If
                            End Select
                            OBS_DOK_Wczytywany_Wiersz.Typ_NB = Dokument_Typ_NB_Enum.Normalny
                            OBS_DOK_Wczytywany_Wiersz.Waluta = "PLN"
                            OBS_DOK_Wczytywany_Wiersz.FormaPlatnosci = "przelew"

                            OBS_Ostatni_Dokument = Row("DOWODZAKUPU").ToString.Trim.ToUpper
                        End If

                        Try
                            ' An empty cell arrives as DBNull, whose text is empty, and comparing
                            ' that with 0 throws, so the catch skips the pair. A non-zero K_43
                            ' with an empty K_44 throws at the VAT assignment, so no position is
                            ' added.
                            If Row("K_43").ToString.Replace(".", ",") <> 0 Then
                                Dim OBS_Pozycja_tmp As New Dokument_VAT_Class.Pozycja
                                OBS_Pozycja_tmp.Netto = Row("K_43").ToString.Replace(".", ",")
                                OBS_Pozycja_tmp.StawkaVAT_Flaga = StawkaVAT_Flaga_Enum.Normalna

                                OBS_Pozycja_tmp.VAT = Row("K_44").ToString.Replace(".", ",")

                                OBS_Pozycja_tmp.StawkaVAT = System.Math.Round(OBS_Pozycja_tmp.VAT * 100 / OBS_Pozycja_tmp.Netto, 0, MidpointRounding.AwayFromZero)
                                OBS_DOK_Wczytywany_Wiersz.Pozycje_AddNew(OBS_Pozycja_tmp)
                                ' K_43/K_44 and K_45/K_46 both use the derived rate, VAT times 100
                                ' over net rounded away from zero, and the default transaction
                                ' kind.
                                OBS_DOK_Wczytywany_Wiersz.RodzajTransakcji = JK_Struktury.RodzajTransakcji_Enum.Brak_lub_rodzaj_Domyślny_24_lub_ostatnio_stosowany
                            End If
                        Catch ex As Exception
                            oo()
                        End Try

                        Try
                            If Row("K_45").ToString.Replace(".", ",") <> 0 Then
                                Dim OBS_Pozycja_tmp As New Dokument_VAT_Class.Pozycja
                                OBS_Pozycja_tmp.Netto = Row("K_45").ToString.Replace(".", ",")
                                OBS_Pozycja_tmp.StawkaVAT_Flaga = StawkaVAT_Flaga_Enum.Normalna

                                OBS_Pozycja_tmp.VAT = Row("K_46").ToString.Replace(".", ",")
                                OBS_Pozycja_tmp.StawkaVAT = System.Math.Round(OBS_Pozycja_tmp.VAT * 100 / OBS_Pozycja_tmp.Netto, 0, MidpointRounding.AwayFromZero)
                                OBS_DOK_Wczytywany_Wiersz.Pozycje_AddNew(OBS_Pozycja_tmp)
                                OBS_DOK_Wczytywany_Wiersz.RodzajTransakcji = JK_Struktury.RodzajTransakcji_Enum.Brak_lub_rodzaj_Domyślny_24_lub_ostatnio_stosowany
                            End If
                        Catch ex As Exception
                            oo()
                        End Try
                        Try
                            ' K_47 becomes a VAT-only position: net 0, rate 0 and VAT taken from
                            ' the cell, with the default transaction kind.
                            If Row("K_47").ToString.Replace(".", ",") <> 0 Then
                                Dim OBS_Pozycja_tmp As New Dokument_VAT_Class.Pozycja
                                OBS_Pozycja_tmp.Netto = 0
                                OBS_Pozycja_tmp.StawkaVAT_Flaga = StawkaVAT_Flaga_Enum.Normalna

                                OBS_Pozycja_tmp.VAT = Row("K_47").ToString.Replace(".", ",")

                                OBS_Pozycja_tmp.StawkaVAT = 0
                                OBS_DOK_Wczytywany_Wiersz.Pozycje_AddNew(OBS_Pozycja_tmp)
                                OBS_DOK_Wczytywany_Wiersz.RodzajTransakcji = JK_Struktury.RodzajTransakcji_Enum.Brak_lub_rodzaj_Domyślny_24_lub_ostatnio_stosowany
                            End If
                        Catch ex As Exception
                            oo()
                        End Try

                        ' Same 20-row message pumping as in the other routine.
                        If Wczytano >= 20 Then
                            System.Windows.Forms.Application.DoEvents()
                            Wczytano = 0
                        End If
                    End If
                Next

                ' Adds the last document of the file, which no number change has flushed.
                If OBS_Ostatni_Dokument.Trim <> "" Then
                    _Dokumenty.AddNew(OBS_DOK_Wczytywany_Wiersz)
                End If

                ' The grid is rebuilt from the cumulative list, and the caption shows the running
                ' total.
                JKDGV.Usun_Filtry_DGV()
                JKDGV.Odswiez_DGV(True, _Dokumenty.Dokumenty_VAT, False)

                _form.Button_Zapisz.Enabled = True
                _form.Button_Zapisz.text = "Rozpocznij import, liczba dokumentów: " & _Dokumenty.Dokumenty_VAT.Length


            Catch ex As Exception
                module_jk_progres.JK_Progres_Ukryj(JK_Progres)
                JK_Komunikat(_Tlo.Pomaranczowy, _Ikona.Wykrzyknik, "Błąd (plik:" & Plik & ")", ex.Message, "", _Button_Ikona.OK, "", _Button_Ikona.Brak, True, -1, DialogResult.OK, -1, "", _Button_Ikona.Brak, Nothing)
            End Try
            module_jk_progres.JK_Progres_Ukryj(JK_Progres)
        Next

    End Sub


End Module
