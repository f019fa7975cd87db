' Replaces the maker's library JK_Bibliotekax_4, which cannot be had: the progress window.

''' <summary>
''' A small window whose Label shows the progress text.
''' </summary>
Public Class JK_Progress
    Inherits Form

    Public Label As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter}

    Public Sub New()
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        ShowInTaskbar = False
        StartPosition = FormStartPosition.Manual
        Size = New Size(360, 90)
        Controls.Add(Label)
    End Sub

End Class

Public Module module_jk_progres

    ''' <summary>
    ''' Shows the progress window centred over the form.
    ''' </summary>
    Public Sub JK_Progres_Pokaz_Center_Form(ByVal _Form As Form, ByVal _Progres As JK_Progress)
        _Progres.Location = New Point(_Form.Left + (_Form.Width - _Progres.Width) \ 2, _Form.Top + (_Form.Height - _Progres.Height) \ 2)
        _Progres.Show()
        _Progres.Refresh()
    End Sub

    Public Sub JK_Progres_Ukryj(ByVal _Progres As JK_Progress)
        _Progres.Hide()
    End Sub

End Module
