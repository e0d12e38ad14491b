''' <summary>
''' Keeps one shared progress window, JK_Progres, that callers show centred over a form and later
''' hide. Hide keeps the instance, so the same window can be shown again.
''' </summary>
Public Module Module_JK_Progres
    Public JK_Progres As New Form_Progres

    Public Sub JK_Progres_Pokaz_Center_Form(forma As Form, progres As Form_Progres)
        ' The window is centred in screen coordinates. For example, a form at Left 100 that is 800
        ' wide and a 300-wide window give 100 + (800 − 300) \ 2 = 350.
        progres.Location = New Point(forma.Left + (forma.Width - progres.Width) \ 2, forma.Top + (forma.Height - progres.Height) \ 2)
        progres.Show()
        ' Refresh paints the label at once instead of waiting for the message loop.
        progres.Refresh()
    End Sub

    Public Sub JK_Progres_Ukryj(progres As Form_Progres)
        progres.Hide()
    End Sub
End Module

''' <summary>A small progress window with one label.</summary>
Public Class Form_Progres
    Inherits Form

    Public Label As New System.Windows.Forms.Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter}

    Public Sub New()
        ' Manual start position lets the Location set in JK_Progres_Pokaz_Center_Form take effect.
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.Manual
        ShowInTaskbar = False
        Size = New Size(300, 60)
        Controls.Add(Label)
    End Sub
End Class
