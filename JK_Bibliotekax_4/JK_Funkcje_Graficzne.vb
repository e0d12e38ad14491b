Public Module JK_Funkcje_Graficzne
    ''' <summary>Each button of the control, at any depth, shows its FlatAppearance border while under the mouse.</summary>
    Public Sub JK_Dodaj_Handler_MouseEnter_Leave(kontrolka As Control)
        For Each k As Control In kontrolka.Controls
            If TypeOf k Is Button Then
                AddHandler k.MouseEnter, Sub(s, e) CType(s, Button).FlatStyle = FlatStyle.Flat
                AddHandler k.MouseLeave, Sub(s, e) CType(s, Button).FlatStyle = FlatStyle.Standard
            End If
            JK_Dodaj_Handler_MouseEnter_Leave(k)
        Next
    End Sub
End Module
