''' <summary>The program's jobs, driven through Form1 and its real dialogs as a user would.</summary>
Public Class Form1Testy
    Implements IClassFixture(Of Stanowisko)

    ''' <summary>
    ''' xUnit gives the same fixture instance to every test of this class. Each test therefore keys
    ''' its rows by its own document prefix (W/, I/, E/…) so that its queries find only its own
    ''' invoices.
    ''' </summary>
    Private ReadOnly S As Stanowisko

    Public Sub New(stanowisko As Stanowisko)
        S = stanowisko
    End Sub

    Private Shared Function Kontrolki(c As Control) As IEnumerable(Of Control)
        ' Walks the tree depth-first, yielding each control before its children.
        Return c.Controls.Cast(Of Control).SelectMany(Function(k) {k}.Concat(Kontrolki(k)))
    End Function

    ''' <summary>Handles the first window that fits, once it opens (a modal dialog blocks the test's own call).</summary>
    Private Shared Function Gdy(pasuje As Func(Of Form, Boolean), akcja As Action(Of Form)) As Timer
        ' A Windows Forms timer ticks on the UI thread. It keeps ticking inside the message loop
        ' of a modal dialog, which is how the handler can act while the test's own call is still
        ' blocked in ShowDialog.
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               Dim okno = Application.OpenForms.Cast(Of Form).FirstOrDefault(pasuje)
                               ' The timer stops before the action, so the action runs only once
                               ' even if the action itself opens or closes windows.
                               If okno IsNot Nothing Then t.Stop() : akcja(okno)
                           End Sub
        t.Start()
        Return t
    End Function

    ''' <summary>Runs the step and returns the title and text of the message window it shows, closed with OK.</summary>
    Private Shared Function Komunikat(krok As Action) As String
        Dim tekst As String = ""
        ' Requiring exactly the type Form (not a subclass) and Modal matches the JK_Komunikat
        ' window and skips Form1 and the progress window.
        Dim t = Gdy(Function(o) o.GetType() Is GetType(Form) AndAlso o.Modal, Sub(okno)
                                                                                   ' The result is the title followed by each label's
                                                                                   ' text, joined with "|". For example, "Błąd
                                                                                   ' importu!|Zaimportowano faktur: 1…" is title, then
                                                                                   ' label. JK_Komunikat turns any "|" in its own text
                                                                                   ' into line breaks, so here "|" only separates title
                                                                                   ' and labels.
                                                                                   tekst = okno.Text & "|" & String.Join("|", Kontrolki(okno).OfType(Of Label).Select(Function(l) l.Text))
                                                                                   CType(okno.AcceptButton, Button).PerformClick()
                                                                               End Sub)
        krok()
        ' Stopping the timer covers the case where no window opened, so it cannot answer a later
        ' dialog of another step.
        t.Stop()
        Return tekst
    End Function

    Private Shared Function Start() As JK_ImportVAT_CircleK.Form1
        Dim f As New JK_ImportVAT_CircleK.Form1
        f.Show()
        ' DoEvents lets the messages queued by showing the form be handled before the test acts on
        ' it.
        Application.DoEvents()
        Return f
    End Function

    ''' <summary>"Otwórz plik…", then the file in the file dialog.</summary>
    Private Shared Sub Wczytaj(f As JK_ImportVAT_CircleK.Form1, ParamArray wiersze() As String)
        Dim plik = Path.GetTempFileName()
        ' The rows are joined with LF inside one <JPK> root, in a temporary file that is not
        ' deleted afterwards.
        File.WriteAllText(plik, "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbLf & "<JPK>" & String.Join(vbLf, wiersze) & "</JPK>")
        ' The second ComboBox of the dialog receives the path, and the dialog's AcceptButton
        ' confirms it.
        Gdy(Function(o) o.GetType().Name = "DialogForm", Sub(okno)
                                                             Kontrolki(okno).OfType(Of ComboBox).ElementAt(1).Text = plik
                                                             CType(okno.AcceptButton, Button).PerformClick()
                                                         End Sub)
        ' The click opens the file dialog modally. The timer set up just above fills it in and
        ' closes it.
        f.Button_Wczytaj.PerformClick()
    End Sub

    ''' <summary>
    ''' Builds one &lt;R&gt; invoice row: C1 is the buyer name ("Nabywca " plus the document
    ''' number), C2 the number, C3 the address, C4 and C5 dates, C8 the tax number, C11 the net
    ''' amount, C12 the rate and C13 the gross amount. The defaults 100.00 and 123.00 match the 23%
    ''' rate.
    ''' </summary>
    Private Shared Function Wiersz(dokument As String, nip As String, Optional adres As String = "UL. POLNA 1, 00-950 WARSZAWA", Optional netto As String = "100.00", Optional brutto As String = "123.00") As String
        Return "<R><C1>Nabywca " & dokument & "</C1><C2>" & dokument & "</C2><C3>" & adres & "</C3><C4>2024-03-01</C4><C5>2024-02-28</C5><C8>" & nip &
            "</C8><C9>Paliwo</C9><C10>1</C10><C11>" & netto & "</C11><C12>23</C12><C13>" & brutto & "</C13><K_21>1</K_21></R>"
    End Function

    <Fact>
    Public Sub Start_laczy_z_firma_i_wymienia_firmy_a_demo_nie_przelacza()
        S.NaUI(Sub()
                   Using f = Start()
                       Assert.StartsWith("Import VAT z Circle K [DEMO ver.", f.Text)
                       ' The items use the "Baz_Nazwa;Baz_NazwaBazy" form built by
                       ' JK_OPT_Wielofirmowosc, in the order the configuration database returns
                       ' them.
                       Assert.Equal({"Firma Demo;CDN_Firma_Demo", "Firma Druga;CDN_Firma_Druga"}, f.ComboBox_Bazy_Wielofirmowosc.Items.Cast(Of String))
                       f.ComboBox_Bazy_Wielofirmowosc.SelectedIndex = 1
                       ' In the demo, picking the second company leaves the connection on the
                       ' first database.
                       Assert.Equal("CDN_Firma_Demo", Connection_Baza.Database)
                   End Using
               End Sub)
    End Sub

    <Fact>
    Public Sub Wczytanie_pliku_wlacza_import()
        S.NaUI(Sub()
                   Using f = Start()
                       ' Three rows with a tax number, an empty <C8></C8> and a self-closing
                       ' <C8/>.
                       Wczytaj(f, Wiersz("W/1", "1111111111"), Wiersz("W/2", ""), Wiersz("W/3", "").Replace("<C8></C8>", "<C8/>"))
                       Assert.Equal("Rozpocznij import, liczba faktur: 3", f.Button_Zapisz.Text)
                       Assert.True(f.Button_Zapisz.Enabled)
                       ' An empty or self-closing tax number keeps its place, so later fields stay where they belong.
                       For Each w As ArrayList In f.tbl_Faktury.GetRange(1, 2)
                           Assert.Equal({"", "Paliwo"}, {w(7), w(8)})
                       Next
                   End Using
               End Sub)
    End Sub

    <Fact>
    Public Sub Import_zapisuje_faktury_w_rejestrze_sprzedazy()
        S.NaUI(Sub()
                   Using f = Start()
                       Wczytaj(f, Wiersz("I/1", "9999999991"), Wiersz("I/2", "9999999991", netto:="10.50", brutto:="12.92"))
                       Assert.Contains("Zaimportowano faktur: 2", Komunikat(AddressOf f.Button_Zapisz.PerformClick))
                   End Using
                   ' For I/2 the net amount 10.50 and gross 12.92 must give a stored VAT of 2.42.
                   ' C4 becomes the issue date and C5 the operation date. The unknown tax number
                   ' gives the id of !NIEOKREŚLONY!, and the payment form is przelew.
                   Assert.Equal(New Object() {2, #3/1/2024#, #2/28/2024#, _Nieokreslony_ID, Formy_Platnosci("przelew"), "Paliwo", 23D, 10.5D, 2.42D},
                                S.Sql("SELECT n.VaN_Typ, n.VaN_DataWys, n.VaN_DataOpe, n.VaN_PodmiotID, n.VaN_FPlId, n.VaN_Opis, t.VaT_Stawka, t.VaT_Netto, t.VaT_VAT " &
                                      "FROM CDN.VatNag n JOIN CDN.VatTab t ON t.VaT_VaNID = n.VaN_VaNID WHERE n.VaN_Dokument = @p0", "I/2"))
                   Assert.NotNull(S.Sql("SELECT VaN_VaNID FROM CDN.VatNag WHERE VaN_Dokument = @p0", "I/1"))
               End Sub)
    End Sub

    <Fact>
    Public Sub Blad_importu_zatrzymuje_import_i_pokazuje_komunikat()
        S.NaUI(Sub()
                   Using f = Start()
                       ' E/2 has "sto" as its net amount. The import stops at that row, so E/1 is
                       ' stored and E/3 is not, which is checked after the form closes.
                       Wczytaj(f, Wiersz("E/1", "9999999991"), Wiersz("E/2", "9999999991", netto:="sto"), Wiersz("E/3", "9999999991"))
                       Dim tekst = Komunikat(AddressOf f.Button_Zapisz.PerformClick)
                       Assert.StartsWith("Błąd importu!|Zaimportowano faktur: 1", tekst)
                   End Using
               End Sub)
        Assert.NotNull(S.Sql("SELECT VaN_VaNID FROM CDN.VatNag WHERE VaN_Dokument = @p0", "E/1"))
        Assert.Null(S.Sql("SELECT VaN_VaNID FROM CDN.VatNag WHERE VaN_Dokument = @p0", "E/3"))
    End Sub

    ''' <summary>
    ''' Types 0 split both "street, code city" and "code city street". Type -1 leaves the whole
    ''' address as the street. Type 1 splits only on "^" (see the options test), so "Brak" stays
    ''' whole.
    ''' </summary>
    <Theory>
    <InlineData("0", "UL. POLNA 1, 00-950 WARSZAWA", "00-950", "WARSZAWA", "UL. POLNA 1")>
    <InlineData("0", "00-950 WARSZAWA UL. POLNA 1", "00-950", "WARSZAWA", "UL. POLNA 1")>
    <InlineData("-1", "UL. POLNA 1, 00-950 WARSZAWA", "", "", "UL. POLNA 1, 00-950 WARSZAWA")>
    <InlineData("1", "Brak", "", "", "Brak")>
    Public Sub Adres_dzielony_wedlug_typu_kodowania(typ As String, adres As String, kod As String, miasto As String, ulica As String)
        ' The type is written to the registry before the form starts, so it governs how the
        ' address is split.
        Rejestr_Zapisz("Typ kodowania adresu", typ, False)
        S.NaUI(Sub()
                   Using f = Start()
                       Wczytaj(f, Wiersz("A/1", "1111111111", adres))
                       Dim w As ArrayList = f.tbl_Faktury(0)
                       ' Each decoded invoice has 15 fields, with the postcode, city and street at
                       ' positions 2 to 4.
                       Assert.Equal(15, w.Count)
                       Assert.Equal({kod, miasto, ulica}, {w(2), w(3), w(4)})
                   End Using
               End Sub)
    End Sub

    <Fact>
    Public Sub Zepsuty_wiersz_pokazuje_blad_a_import_zostaje_wylaczony()
        S.NaUI(Sub()
                   Using f = Start()
                       ' The second row is cut off at "<C2", so decoding fails while the file
                       ' loads. Komunikat's timer matches only the plain modal Form, so it leaves
                       ' the file dialog to the timer inside Wczytaj.
                       Dim tekst = Komunikat(Sub() Wczytaj(f, Wiersz("B/1", "1111111111"), "<R><C1>X</C1><C2</R>"))
                       Assert.StartsWith("Błąd dekodowania danych w pliku!", tekst)
                       Assert.False(f.Button_Zapisz.Enabled)
                   End Using
               End Sub)
    End Sub

    <Fact>
    Public Sub Nabywca_wedlug_NIP_i_wybranego_przycisku()
        Rejestr_Zapisz("Typ kodowania adresu", "0", False)
        ' The known contractor is stored with dashes in its tax number.
        S.Sql("INSERT INTO CDN.Kontrahenci (Knt_Kod, Knt_Nip, Knt_Nazwa1) VALUES (@p0, @p1, @p0)", "ZNANY", "521-000-11-22")
        Dim znany = S.Sql("SELECT Knt_KntId FROM CDN.Kontrahenci WHERE Knt_Kod = @p0", "ZNANY")(0)
        S.NaUI(Sub()
                   Using f = Start()
                       ' N/1 without dashes still finds the known contractor. N/2 creates a new
                       ' contractor. N/3 creates none, so the count is 1.
                       Wczytaj(f, Wiersz("N/1", "5210001122"), Wiersz("N/2", "777-000-11-22"), Wiersz("N/3", "999-999-99-91"))
                       Assert.Contains("Założono kontrahentów: 1", Komunikat(AddressOf f.Button_Zapisz.PerformClick))
                       ' With RadioButton_Nieokreslony checked, N/4 goes to !NIEOKREŚLONY! and no
                       ' contractor is created.
                       CType(f.Controls.Find("RadioButton_Nieokreslony", True)(0), RadioButton).Checked = True
                       Wczytaj(f, Wiersz("N/4", "8880001122"))
                       Assert.Contains("Założono kontrahentów: 0", Komunikat(AddressOf f.Button_Zapisz.PerformClick))
                   End Using
               End Sub)
        Dim nowy = S.Sql("SELECT Knt_KntId, Knt_Kod, Knt_Nazwa1, Knt_KodPocztowy, Knt_Miasto, Knt_Ulica FROM CDN.Kontrahenci WHERE Knt_Nip = @p0", "7770001122")
        ' The new contractor's code is its tax number without dashes, and its name is C1. Its
        ' address is split by type 0, which was set above.
        Assert.Equal(New Object() {"7770001122", "Nabywca N/2", "00-950", "WARSZAWA", "UL. POLNA 1"}, nowy.Skip(1))
        Dim nabywca = Function(dokument As String) S.Sql("SELECT VaN_PodmiotID FROM CDN.VatNag WHERE VaN_Dokument = @p0", dokument)(0)
        Assert.Equal({znany, nowy(0), _Nieokreslony_ID, _Nieokreslony_ID}, {nabywca("N/1"), nabywca("N/2"), nabywca("N/3"), nabywca("N/4")})
        Assert.Null(S.Sql("SELECT Knt_KntId FROM CDN.Kontrahenci WHERE Knt_Nip = @p0", "8880001122"))
    End Sub

    <Fact>
    Public Sub Demo_importuje_tylko_5_pierwszych_faktur()
        S.NaUI(Sub()
                   Using f = Start()
                       ' Six invoices, D/1 to D/6. The demo stores only the first five and says
                       ' DEMO in its message.
                       Wczytaj(f, Enumerable.Range(1, 6).Select(Function(i) Wiersz("D/" & i, "9999999991")).ToArray())
                       Assert.Contains("DEMO", Komunikat(AddressOf f.Button_Zapisz.PerformClick))
                   End Using
               End Sub)
        Assert.Equal(5, S.Sql("SELECT COUNT(*) FROM CDN.VatNag WHERE VaN_Dokument LIKE @p0", "D/%")(0))
        Assert.Null(S.Sql("SELECT VaN_VaNID FROM CDN.VatNag WHERE VaN_Dokument = @p0", "D/6"))
    End Sub

    <Fact>
    Public Sub Opcje_zapisuja_parametr_w_rejestrze()
        Rejestr_Zapisz("Typ kodowania adresu", "0", False)
        ' Finds the value cell of the "Typ kodowania adresu" row in the options panel of the given
        ' form.
        Dim wartosc = Function(f As JK_ImportVAT_CircleK.Form1) f.Tabela_Opcji.Rows.Cast(Of DataGridViewRow).Single(Function(w) w.Cells(0).Value = "Typ kodowania adresu").Cells(1)
        S.NaUI(Sub()
                   Using f = Start()
                       f.TSL_Opcje.PerformClick()
                       Assert.True(f._Form_Opcje.Visible)
                       wartosc(f).Value = "1"
                       f.Button_Opcje_Zapisz.PerformClick()
                       Assert.False(f._Form_Opcje.Visible)
                       ' After saving "1", the address is split on "^" in the order street,
                       ' postcode, city.
                       Wczytaj(f, Wiersz("O/1", "1111111111", "UL. POLNA 1^00-950^WARSZAWA"))
                       Dim w As ArrayList = f.tbl_Faktury(0)
                       Assert.Equal({"00-950", "WARSZAWA", "UL. POLNA 1"}, {w(2), w(3), w(4)})
                   End Using
                   ' A second form reads the saved "1" back from the registry. Its change to "-1"
                   ' is then cancelled.
                   Using f = Start()
                       f.TSL_Opcje.PerformClick()
                       Assert.Equal("1", wartosc(f).Value)
                       wartosc(f).Value = "-1"
                       f.Button_Opcje_Anuluj.PerformClick()
                   End Using
               End Sub)
        ' Anuluj only hides the panel, so the registry still holds "1".
        Assert.Equal("1", Rejestr_Odczytaj("Typ kodowania adresu", False))
    End Sub
End Class
