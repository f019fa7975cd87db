Imports System.Collections.Concurrent
Imports System.Threading
Imports JK_ImportVAT_z_US

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the tests as a user works: on one UI thread, from the program's Form1, answering its
''' dialogs as they open.
''' </summary>
Friend Module Pomoc

    Private ReadOnly _Kolejka As New BlockingCollection(Of Action)
    Private _Watek As Thread

    ''' <summary>
    ''' Runs the action on the one UI thread that holds Form1's default instance, and passes on
    ''' what it throws.
    ''' </summary>
    Public Sub Na_Watku_UI(ByVal Akcja As Action)
        SyncLock _Kolejka
            If _Watek Is Nothing Then
                _Watek = New Thread(Sub()
                                        For Each _Zadanie In _Kolejka.GetConsumingEnumerable
                                            _Zadanie()
                                        Next
                                    End Sub) With {.IsBackground = True}
                _Watek.SetApartmentState(ApartmentState.STA)
                _Watek.Start()
            End If
        End SyncLock
        Dim _Blad As Exception = Nothing
        Using _Koniec As New ManualResetEventSlim
            _Kolejka.Add(Sub()
                             Try
                                 Akcja()
                             Catch ex As Exception
                                 _Blad = ex
                             End Try
                             _Koniec.Set()
                         End Sub)
            If Not _Koniec.Wait(TimeSpan.FromMinutes(2)) Then
                Throw New TimeoutException("Okna: " & String.Join(", ", Application.OpenForms.Cast(Of Form).Select(Function(f) f.GetType.Name & " '" & f.Text & "' " & f.Visible)))
            End If
        End Using
        If _Blad IsNot Nothing Then Throw New Exception(_Blad.Message, _Blad)
    End Sub

    ''' <summary>
    ''' Shows a new Form1 as the program does at its start.
    ''' </summary>
    Public Function Otworz_Form1() As Form1
        Dim _Form As Form1 = Global.JK_ImportVAT_z_US.My.MyProject.Forms.Form1
        If _Form.Visible Then _Form.Close()
        _Form = Global.JK_ImportVAT_z_US.My.MyProject.Forms.Form1
        _Form.Show()
        Application.DoEvents()
        Return _Form
    End Function

    ''' <summary>
    ''' Clicks the button with the folder check box set as given, answers the file dialog with
    ''' the path, the folder dialog with OK and each message box with OK, and returns the titles
    ''' of the message boxes. A dialog still open at the next tick is answered again.
    ''' </summary>
    Public Function Kliknij(ByVal Przycisk As Button, ByVal Folder As Boolean, Optional ByVal Sciezka As String = "") As List(Of String)
        Global.JK_ImportVAT_z_US.My.MyProject.Forms.Form1.CheckBox_Wszystkie_Pliki.Checked = Folder
        Dim _Komunikaty As New List(Of String)
        Dim _Widziane As New HashSet(Of Form)
        Dim _Zegar As New Windows.Forms.Timer With {.Interval = 200}
        AddHandler _Zegar.Tick,
            Sub()
                Dim _Przycisk As Button = Nothing
                For Each _Okno As Form In Application.OpenForms
                    If TypeOf _Okno Is Form1 OrElse TypeOf _Okno Is JK_Bibliotekax_4.JK_Progress OrElse Not _Okno.Visible Then Continue For
                    Dim _Kontrolki = Wszystkie(_Okno)
                    Dim _Nazwa = _Kontrolki.OfType(Of ComboBox).FirstOrDefault(Function(c) c.Text = "*.csv")
                    If _Nazwa IsNot Nothing Then
                        _Nazwa.Text = Sciezka
                    ElseIf _Okno.GetType.Name = "MessageBoxForm" AndAlso _Widziane.Add(_Okno) Then
                        _Komunikaty.Add(_Okno.Text)
                    End If
                    _Przycisk = _Kontrolki.OfType(Of Button).FirstOrDefault(Function(b) b.Text = "Open" OrElse b.Text = "OK")
                    Exit For
                Next
                If _Przycisk IsNot Nothing Then
                    _Zegar.Stop()
                    _Przycisk.PerformClick()
                    _Zegar.Start()
                End If
            End Sub
        _Zegar.Start()
        Przycisk.PerformClick()
        _Zegar.Stop()
        _Zegar.Dispose()
        Return _Komunikaty
    End Function

    Private Function Wszystkie(ByVal Rodzic As Control) As List(Of Control)
        Dim _Lista As New List(Of Control)
        For Each _Kontrolka As Control In Rodzic.Controls
            _Lista.Add(_Kontrolka)
            _Lista.AddRange(Wszystkie(_Kontrolka))
        Next
        Return _Lista
    End Function

    ''' <summary>
    ''' A new empty folder for the test's files.
    ''' </summary>
    Public Function Nowy_Folder() As String
        Dim _Folder As String = Path.Combine(Path.GetTempPath, "jkvat_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(_Folder)
        Return _Folder
    End Function

    Public Function Zapisz_CSV(ByVal Folder As String, ByVal Nazwa As String, ByVal Kodowanie As Encoding, ByVal ParamArray Wiersze() As String) As String
        Dim _Plik As String = Path.Combine(Folder, Nazwa)
        File.WriteAllText(_Plik, String.Join(vbCrLf, Wiersze) & vbCrLf, Kodowanie)
        Return _Plik
    End Function

    ''' <summary>
    ''' A row of the CSV: the fields given as "NAME=value" under the header's columns, the rest empty.
    ''' </summary>
    Public Function Wiersz(ByVal Naglowek As String, ByVal ParamArray Pola() As String) As String
        Dim _Kolumny() As String = Naglowek.Split(";"c)
        Dim _Wartosci(_Kolumny.Length - 1) As String
        For Each _Pole In Pola
            _Wartosci(Array.IndexOf(_Kolumny, _Pole.Substring(0, _Pole.IndexOf("=")))) = _Pole.Substring(_Pole.IndexOf("=") + 1)
        Next
        Return String.Join(";", _Wartosci)
    End Function

    ''' <summary>
    ''' The positions of a document as "netto/VAT/rate/flag", separated by " | ".
    ''' </summary>
    Public Function Pozycje(ByVal Dokument As Dokument_VAT_Class) As String
        Return String.Join(" | ", Dokument.Pozycje.Select(Function(p) String.Format(Globalization.CultureInfo.InvariantCulture, "{0}/{1}/{2}/{3}", p.Netto, p.VAT, p.StawkaVAT, p.StawkaVAT_Flaga)))
    End Function

    Public Function Dokumenty() As Dokument_VAT_Class()
        Return Wczytaj_CSV_z_US._Dokumenty.Dokumenty_VAT
    End Function

End Module
