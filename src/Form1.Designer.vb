<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Form1
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.CheckBox_Wszystkie_Pliki = New System.Windows.Forms.CheckBox()
        Me.Button_Sprzedaz = New System.Windows.Forms.Button()
        Me.Button_Zakup = New System.Windows.Forms.Button()
        Me.Button_Zapisz = New System.Windows.Forms.Button()
        Me.DataGridView_Dokumenty = New System.Windows.Forms.DataGridView()
        CType(Me.DataGridView_Dokumenty, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'CheckBox_Wszystkie_Pliki
        '
        Me.CheckBox_Wszystkie_Pliki.Location = New System.Drawing.Point(12, 12)
        Me.CheckBox_Wszystkie_Pliki.Name = "CheckBox_Wszystkie_Pliki"
        Me.CheckBox_Wszystkie_Pliki.Size = New System.Drawing.Size(260, 24)
        Me.CheckBox_Wszystkie_Pliki.Text = "Wszystkie pliki CSV z folderu"
        '
        'Button_Sprzedaz
        '
        Me.Button_Sprzedaz.Location = New System.Drawing.Point(12, 42)
        Me.Button_Sprzedaz.Name = "Button_Sprzedaz"
        Me.Button_Sprzedaz.Size = New System.Drawing.Size(180, 28)
        Me.Button_Sprzedaz.Text = "Wczytaj sprzedaż"
        '
        'Button_Zakup
        '
        Me.Button_Zakup.Location = New System.Drawing.Point(198, 42)
        Me.Button_Zakup.Name = "Button_Zakup"
        Me.Button_Zakup.Size = New System.Drawing.Size(180, 28)
        Me.Button_Zakup.Text = "Wczytaj zakup"
        '
        'Button_Zapisz
        '
        Me.Button_Zapisz.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button_Zapisz.Enabled = False
        Me.Button_Zapisz.Location = New System.Drawing.Point(472, 42)
        Me.Button_Zapisz.Name = "Button_Zapisz"
        Me.Button_Zapisz.Size = New System.Drawing.Size(300, 28)
        Me.Button_Zapisz.Text = "Rozpocznij import"
        '
        'DataGridView_Dokumenty
        '
        Me.DataGridView_Dokumenty.AllowUserToAddRows = False
        Me.DataGridView_Dokumenty.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DataGridView_Dokumenty.Location = New System.Drawing.Point(12, 78)
        Me.DataGridView_Dokumenty.Name = "DataGridView_Dokumenty"
        Me.DataGridView_Dokumenty.ReadOnly = True
        Me.DataGridView_Dokumenty.Size = New System.Drawing.Size(760, 370)
        '
        'Form1
        '
        Me.ClientSize = New System.Drawing.Size(784, 461)
        Me.Controls.Add(Me.CheckBox_Wszystkie_Pliki)
        Me.Controls.Add(Me.Button_Sprzedaz)
        Me.Controls.Add(Me.Button_Zakup)
        Me.Controls.Add(Me.Button_Zapisz)
        Me.Controls.Add(Me.DataGridView_Dokumenty)
        Me.Name = "Form1"
        Me.Text = "Import VAT z U.S."
        CType(Me.DataGridView_Dokumenty, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
    End Sub

    Friend WithEvents CheckBox_Wszystkie_Pliki As System.Windows.Forms.CheckBox
    Friend WithEvents Button_Sprzedaz As System.Windows.Forms.Button
    Friend WithEvents Button_Zakup As System.Windows.Forms.Button
    Public WithEvents Button_Zapisz As System.Windows.Forms.Button
    Friend WithEvents DataGridView_Dokumenty As System.Windows.Forms.DataGridView
End Class
