' Replaces the maker's library JK_Bibliotekax_4, which cannot be had: only the members that
' Wczytaj_CSV_z_US calls, each doing its work.

Public Module JK_Module1

    ''' <summary>
    ''' Empty placeholder, called where nothing is to be done.
    ''' </summary>
    Public Sub oo()
    End Sub

End Module

Public Module JK_Funkcje_Graficzne

    Public Enum _Tlo
        Czerwone
    End Enum

    Public Enum _Ikona
        Blad
    End Enum

    Public Enum _Button_Ikona
        Brak
        OK
    End Enum

End Module

Public Module Module_Komunikat

    ''' <summary>
    ''' Shows the title and the message in a message box with an OK button. Of the buttons and the
    ''' other options only the icon is used here.
    ''' </summary>
    Public Function JK_Komunikat(ByVal Tlo As _Tlo, ByVal Ikona As _Ikona, ByVal Tytul As String, ByVal Tresc As String,
                                 ByVal Button1_Tekst As String, ByVal Button1_Ikona As _Button_Ikona,
                                 ByVal Button2_Tekst As String, ByVal Button2_Ikona As _Button_Ikona,
                                 ByVal Opcja1 As Boolean, ByVal Opcja2 As Integer, ByVal Wynik_Domyslny As DialogResult,
                                 ByVal Opcja3 As Integer, ByVal Button3_Tekst As String, ByVal Button3_Ikona As _Button_Ikona,
                                 ByVal Wlasciciel As IWin32Window) As DialogResult
        Return MessageBox.Show(Wlasciciel, Tresc, Tytul, MessageBoxButtons.OK,
                               If(Ikona = _Ikona.Blad, MessageBoxIcon.Error, MessageBoxIcon.None))
    End Function

    ''' <summary>
    ''' Shows the text with the message of the exception.
    ''' </summary>
    Public Sub _Bledy_Obsluga_Komunikatow_Catch(ByVal Tekst As String, ByVal ex As Exception, ByVal Tlo As _Tlo, ByVal Ikona As _Ikona)
        JK_Komunikat(Tlo, Ikona, Tekst, ex.Message, "", _Button_Ikona.OK, "", _Button_Ikona.Brak, True, -1, DialogResult.OK, -1, "", _Button_Ikona.Brak, Nothing)
    End Sub

End Module

''' <summary>
''' Settings of the program, kept under HKEY_CURRENT_USER\Software\(product name).
''' </summary>
Public Module JK_Rejestry

    Private Function Klucz() As RegistryKey
        Return Registry.CurrentUser.CreateSubKey("Software\" & Application.ProductName)
    End Function

    Public Function Rejestr_Odczytaj(ByVal Nazwa As String, ByVal Flaga As Boolean) As String
        Using _Klucz = Klucz()
            Return _Klucz.GetValue(Nazwa, "").ToString
        End Using
    End Function

    Public Function Rejestr_Odczytaj_DopiszJakNieMa(ByVal Nazwa As String, ByVal Domyslna As String) As String
        Using _Klucz = Klucz()
            If _Klucz.GetValue(Nazwa) Is Nothing Then _Klucz.SetValue(Nazwa, Domyslna)
            Return _Klucz.GetValue(Nazwa).ToString
        End Using
    End Function

    Public Sub Rejestr_Zapisz(ByVal Nazwa As String, ByVal Wartosc As String, ByVal Flaga As Boolean)
        Using _Klucz = Klucz()
            _Klucz.SetValue(Nazwa, Wartosc)
        End Using
    End Sub

End Module

''' <summary>
''' Stand-in for the licence check: no licence can be verified here, so this is always the demo
''' version.
''' </summary>
Public Module Module_JK_Licencja

    Public ReadOnly Property _Czy_Wersja_Demo As Boolean
        Get
            Return True
        End Get
    End Property

End Module

Public Module Module_JK_Funkcje

    ''' <summary>
    ''' Character sets by their code pages.
    ''' </summary>
    Public Enum Standard_Znakow
        CP852 = 852
        UTF16 = 1200
    End Enum

    ''' <summary>
    ''' The text was read with the system ANSI code page, so its bytes in that page are the
    ''' original bytes in the code page Z: they are converted from Z to Na and returned as text.
    ''' </summary>
    Public Function JK_Konwertuj_Tekst(ByVal Z As Standard_Znakow, ByVal Na As Standard_Znakow, ByVal Tekst As String) As String
        Dim _Bajty() As Byte = Encoding.Convert(Encoding.GetEncoding(Z), Encoding.GetEncoding(Na), Encoding.Default.GetBytes(Tekst))
        Return Encoding.GetEncoding(Na).GetString(_Bajty)
    End Function

End Module
