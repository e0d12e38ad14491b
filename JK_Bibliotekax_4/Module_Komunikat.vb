''' <summary>
''' Builds a modal message window in code. The two enums pick its look: JK_Komunikat_Czerwone gives
''' MistyRose and any other value gives Honeydew. Error_16x16 gives the system error icon and any
''' other value gives the information icon.
''' </summary>
Public Module Module_Komunikat
    Public Enum _Tlo
        JK_Komunikat_Czerwone
        JK_Komunikat_Zielone
    End Enum

    Public Enum _Ikona
        Error_16x16
        OK_16x16
    End Enum

    ''' <summary>A modal message window with that background and icon; "|" in the text breaks the line.</summary>
    Public Sub JK_Komunikat(tlo As _Tlo, ikona As _Ikona, tytul As String, tekst As String)
        ' Using disposes the window after ShowDialog returns, because a form shown modally is not
        ' disposed when it closes.
        Using okno As New Form With {.Text = tytul, .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterScreen,
                                     .ClientSize = New Size(420, 150), .MinimizeBox = False, .MaximizeBox = False,
                                     .BackColor = If(tlo = _Tlo.JK_Komunikat_Czerwone, Color.MistyRose, Color.Honeydew)}
            ' DialogResult.OK makes the button close the dialog without a Click handler.
            Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(330, 115)}
            okno.Controls.Add(New PictureBox With {.Image = If(ikona = _Ikona.Error_16x16, SystemIcons.Error, SystemIcons.Information).ToBitmap, .Location = New Point(12, 12), .Size = New Size(32, 32)})
            ' A fixed 350×95 label holds the text, so a long text is cut off rather than growing
            ' the window.
            okno.Controls.Add(New Label With {.Text = tekst.Replace("|", vbCrLf), .Location = New Point(56, 12), .Size = New Size(350, 95)})
            okno.Controls.Add(ok)
            ' AcceptButton lets Enter close the window. The tests also reach the OK button through
            ' this property.
            okno.AcceptButton = ok
            okno.ShowDialog()
        End Using
    End Sub
End Module
