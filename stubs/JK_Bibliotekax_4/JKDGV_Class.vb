' Replaces the maker's library JK_Bibliotekax_4, which cannot be had: the grid of documents.

''' <summary>
''' Shows VAT documents in a DataGridView, one row a document.
''' </summary>
Public Class JKDGV_Class

    Private ReadOnly _DGV As DataGridView

    Public Sub New(ByVal DGV As DataGridView)
        _DGV = DGV
    End Sub

    Public Sub Odswiez_DGV(ByVal Flaga1 As Boolean, ByVal _Dokumenty() As JK_Struktury.Dokument_VAT_Class, ByVal Flaga2 As Boolean)
        Dim Dt As New DataTable
        For Each _Kolumna In {"Numer", "Rejestr", "Data wystawienia", "Data operacji", "NIP", "Nazwa", "Ulica", "Kod pocztowy", "Miasto"}
            Dt.Columns.Add(_Kolumna)
        Next
        Dt.Columns.Add("Netto", GetType(Double))
        Dt.Columns.Add("VAT", GetType(Double))
        Dt.Columns.Add("Rodzaj transakcji")
        For Each _Dok In If(_Dokumenty, {})
            Dim _Netto As Double = 0
            Dim _VAT As Double = 0
            For Each _Poz In If(_Dok.Pozycje, {})
                _Netto += _Poz.Netto
                _VAT += _Poz.VAT
            Next
            With _Dok.Podmiot
                Dt.Rows.Add(_Dok.NrDokumentu, _Dok.Rejestr, _Dok.DataWystawienia.ToShortDateString, _Dok.DataOperacji.ToShortDateString,
                            .Kraj & .NIP, Trim(.Nazwa1 & " " & .Nazwa2 & " " & .Nazwa3), .Adres.Ulica, .Adres.KodPocztowy, .Adres.Miasto,
                            _Netto, _VAT, _Dok.RodzajTransakcji.ToString)
            End With
        Next
        _DGV.DataSource = Dt
    End Sub

    ''' <summary>
    ''' Clears any row filter on what the grid shows.
    ''' </summary>
    Public Sub Usun_Filtry_DGV()
        Dim Dt As DataTable = TryCast(_DGV.DataSource, DataTable)
        If Dt IsNot Nothing Then Dt.DefaultView.RowFilter = ""
    End Sub

End Class
