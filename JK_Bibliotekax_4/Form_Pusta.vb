''' <summary>
''' The base form of the programs built on the library: a top strip (SS_Gorny) with "Opcje", a
''' bottom strip (SS_Dolny) holding TSL_Status, both hidden until the program shows them, and the
''' options panel _Form_Opcje.
''' </summary>
Public Class Form_Pusta
    Inherits Form

    Public WithEvents SS_Gorny As New StatusStrip With {.Dock = DockStyle.Top, .Visible = False}
    Public WithEvents SS_Dolny As New StatusStrip With {.Visible = False}
    Public WithEvents TSL_Opcje As New ToolStripStatusLabel("Opcje") With {.IsLink = True}
    Public TSL_Status As New ToolStripStatusLabel
    Public WithEvents _Form_Opcje As New Panel With {.Visible = False, .Size = New Size(320, 220), .BorderStyle = BorderStyle.FixedSingle}

    Public Sub New()
        SS_Gorny.Items.Add(TSL_Opcje)
        SS_Dolny.Items.Add(TSL_Status)
        Controls.AddRange({_Form_Opcje, SS_Gorny, SS_Dolny})
    End Sub
End Class
