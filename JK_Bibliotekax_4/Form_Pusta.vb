''' <summary>
''' The base form of the programs built on the library: a top strip (SS_Gorny) with "Opcje", a
''' bottom strip (SS_Dolny) holding TSL_Status, both hidden until the program shows them, and the
''' options panel _Form_Opcje, where the program's extra parameters are edited.
''' </summary>
Public Class Form_Pusta
    Inherits Form

    Public WithEvents SS_Gorny As New StatusStrip With {.Dock = DockStyle.Top, .Visible = False}
    Public WithEvents SS_Dolny As New StatusStrip With {.Visible = False}
    Public WithEvents TSL_Opcje As New ToolStripStatusLabel("Opcje") With {.IsLink = True}
    Public TSL_Status As New ToolStripStatusLabel
    Public WithEvents _Form_Opcje As New Panel With {.Visible = False, .Size = New Size(320, 220), .BorderStyle = BorderStyle.FixedSingle}
    Public Tabela_Opcji As New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
                                                  .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
    Public WithEvents Button_Opcje_Zapisz As New Button With {.Text = "Zapisz", .Dock = DockStyle.Right}
    Public WithEvents Button_Opcje_Anuluj As New Button With {.Text = "Anuluj", .Dock = DockStyle.Right}

    Public Sub New()
        SS_Gorny.Items.Add(TSL_Opcje)
        SS_Dolny.Items.Add(TSL_Status)
        Tabela_Opcji.Columns.Add("Parametr", "Parametr")
        Tabela_Opcji.Columns.Add("Wartosc", "Wartość")
        Tabela_Opcji.Columns(0).ReadOnly = True
        Dim przyciski As New Panel With {.Dock = DockStyle.Bottom, .Height = 30}
        przyciski.Controls.AddRange({Button_Opcje_Anuluj, Button_Opcje_Zapisz})
        _Form_Opcje.Controls.AddRange({Tabela_Opcji, przyciski})
        Controls.AddRange({_Form_Opcje, SS_Gorny, SS_Dolny})
    End Sub

    ''' <summary>"Opcje": each registered parameter with its current value from the registry.</summary>
    Private Sub TSL_Opcje_Click(sender As Object, e As EventArgs) Handles TSL_Opcje.Click
        Tabela_Opcji.Rows.Clear()
        For Each opis In MyApp_Par_Dodatkowe
            Tabela_Opcji.Rows.Add(opis, Rejestr_Odczytaj(opis, False))
        Next
        _Form_Opcje.Visible = True
        _Form_Opcje.BringToFront()
    End Sub

    Private Sub Button_Opcje_Zapisz_Click(sender As Object, e As EventArgs) Handles Button_Opcje_Zapisz.Click
        Tabela_Opcji.EndEdit()
        For Each wiersz As DataGridViewRow In Tabela_Opcji.Rows
            Rejestr_Zapisz(wiersz.Cells(0).Value, If(wiersz.Cells(1).Value, ""), False)
        Next
        _Form_Opcje.Visible = False
    End Sub

    Private Sub Button_Opcje_Anuluj_Click(sender As Object, e As EventArgs) Handles Button_Opcje_Anuluj.Click
        _Form_Opcje.Visible = False
    End Sub
End Class
