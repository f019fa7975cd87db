''' <summary>
''' Builds the document grid wrapper when the form loads, then each button hands the form itself to
''' the sale or purchase CSV loader.
''' </summary>
Public Class Form1

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        JKDGV = New JK_Bibliotekax_4.JKDGV_Class(DataGridView_Dokumenty)
    End Sub

    Private Sub Button_Sprzedaz_Click(sender As Object, e As EventArgs) Handles Button_Sprzedaz.Click
        Wczytaj_plik_CSV_z_US_Sprzedaz(Me)
    End Sub

    Private Sub Button_Zakup_Click(sender As Object, e As EventArgs) Handles Button_Zakup.Click
        Wczytaj_plik_CSV_z_US_Zakup(Me)
    End Sub

End Class
