''' <summary>
''' Runs only when the program works with Optima. It reads every company from CDN.Bazy of the
''' configuration database over its own short connection, built from the current server settings.
''' The company connection Connection_Baza, opened earlier by Ustal_Connection, decides which item
''' gets selected.
''' </summary>
Public Module JK_Wielofirmowosc_Module
    ''' <summary>
    ''' Fills the form's ComboBox_Bazy_Wielofirmowosc with the companies of the configuration
    ''' database as "Baz_Nazwa;Baz_NazwaBazy" and selects the connected one.
    ''' </summary>
    Public Sub JK_OPT_Wielofirmowosc(forma As Form)
        If Not _Wspolpraca_Z_Optima Then Exit Sub
        ' The form must hold a control of this name at some depth, because indexing the empty
        ' result of Find throws.
        Dim combo As ComboBox = forma.Controls.Find("ComboBox_Bazy_Wielofirmowosc", True)(0)
        Dim wybrana As String = Nothing
        combo.Items.Clear()
        Using polaczenie As New SqlClient.SqlConnection(Connection_Text("CDN_KNF_Konfiguracja"))
            polaczenie.Open()
            Using r = New SqlClient.SqlCommand("SELECT Baz_Nazwa, Baz_NazwaBazy FROM CDN.Bazy", polaczenie).ExecuteReader()
                While r.Read()
                    Dim pozycja As String = r("Baz_Nazwa").ToString & ";" & r("Baz_NazwaBazy").ToString
                    combo.Items.Add(pozycja)
                    ' The comparison is case-sensitive, so a database name that differs only in
                    ' letter case from Connection_Baza.Database is not selected.
                    If r("Baz_NazwaBazy").ToString = Connection_Baza.Database Then wybrana = pozycja
                End While
            End Using
        End Using
        ' When no row names the connected database, wybrana is still Nothing and the combo is left
        ' with no selection.
        combo.SelectedItem = wybrana
    End Sub
End Module
