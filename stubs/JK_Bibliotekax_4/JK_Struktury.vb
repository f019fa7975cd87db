' Replaces the maker's library JK_Bibliotekax_4, which cannot be had: the VAT documents.

Public Module JK_Struktury

    Public Enum Dokument_Typ_NB_Enum
        Nalezny
        Naliczony
    End Enum

    Public Enum StawkaVAT_Flaga_Enum
        w_kwocie
        WSP
    End Enum

    Public Enum RodzajTransakcji_Enum
        tA_
        tI_
        tL_
        tO_
    End Enum

    Public Structure Adres_Class
        Public Ulica As String
        Public KodPocztowy As String
        Public Miasto As String
    End Structure

    Public Structure Podmiot_Class
        Public Kod As String
        Public NIP As String
        Public Kraj As String
        Public Nazwa1 As String
        Public Nazwa2 As String
        Public Nazwa3 As String
        Public Adres As Adres_Class

        ''' <summary>
        ''' A leading two-letter country code goes into Kraj and the rest into NIP:
        ''' "DE811569869" gives DE and 811569869.
        ''' </summary>
        Public Sub NIP_rozbij_na_NIP_i_kraj(ByVal Tekst As String)
            Tekst = Tekst.Trim
            If Tekst.Length >= 2 AndAlso Char.IsLetter(Tekst(0)) AndAlso Char.IsLetter(Tekst(1)) Then
                Kraj = Tekst.Substring(0, 2)
                NIP = Tekst.Substring(2).Trim
            Else
                Kraj = ""
                NIP = Tekst
            End If
        End Sub

        ''' <summary>
        ''' Splits the name at spaces into three lines of at most 50 characters; what is left goes
        ''' into Nazwa3.
        ''' </summary>
        Public Sub Nazwa_rozbij_na_123(ByVal Nazwa As String)
            Dim _Linie(2) As String
            Dim _Nr_linii As Integer = 0
            For Each _Slowo In Nazwa.Split(" "c)
                If _Slowo = "" Then Continue For
                If _Nr_linii < 2 AndAlso _Linie(_Nr_linii) <> "" AndAlso (_Linie(_Nr_linii) & " " & _Slowo).Length > 50 Then _Nr_linii += 1
                _Linie(_Nr_linii) = (_Linie(_Nr_linii) & " " & _Slowo).Trim
            Next
            Nazwa1 = Left(_Linie(0), 50)
            Nazwa2 = Left(_Linie(1), 50)
            Nazwa3 = Left(_Linie(2), 50)
        End Sub
    End Structure

    ''' <summary>
    ''' One VAT document. A Structure: the loads reset it with Nothing and fill it again.
    ''' </summary>
    Public Structure Dokument_VAT_Class

        Public Enum _TypRejestru
            Sprzedaz
            Zakup
        End Enum

        Public Structure Pozycja
            Public Netto As Double
            Public VAT As Double
            Public StawkaVAT As Double
            Public StawkaVAT_Flaga As StawkaVAT_Flaga_Enum
        End Structure

        Public NrDokumentu As String
        Public TypRejestru As _TypRejestru
        Public Rejestr As String
        Public DataWystawienia As Date
        Public DataOperacji As Date
        Public Podmiot As Podmiot_Class
        Public Typ_NB As Dokument_Typ_NB_Enum
        Public Waluta As String
        Public FormaPlatnosci As String
        Public RodzajTransakcji As RodzajTransakcji_Enum
        Public Pozycje() As Pozycja

        Public Sub Pozycje_AddNew(ByVal _Pozycja As Pozycja)
            ReDim Preserve Pozycje(If(Pozycje Is Nothing, 0, Pozycje.Length))
            Pozycje(Pozycje.Length - 1) = _Pozycja
        End Sub

    End Structure

    Public Class Dokumenty_VAT_Class

        ''' <summary>
        ''' The documents, or Nothing when there are none.
        ''' </summary>
        Public Dokumenty_VAT() As Dokument_VAT_Class

        Public Sub AddNew(ByVal _Dokument As Dokument_VAT_Class)
            ReDim Preserve Dokumenty_VAT(If(Dokumenty_VAT Is Nothing, 0, Dokumenty_VAT.Length))
            Dokumenty_VAT(Dokumenty_VAT.Length - 1) = _Dokument
        End Sub

    End Class

End Module
