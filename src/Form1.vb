' Loads invoice rows from an XML export into memory and writes them into the VAT register tables
' of a SQL Server database. Wczytaj_PLIK reads the whole file as text and rewrites empty elements.
' It then cuts the text into R elements and turns each row into a positional list of field texts,
' kept in tbl_Faktury. Zapisz_PLIK reads those lists back by index, finds the buyer by NIP, and
' inserts header and line records through the shared Tabela_WykonajPolecenie_Baza_Command.
' Choosing another company in the combo replaces that connection and command, so later imports go
' to the chosen database.
Imports System.Math
Imports JK_Bibliotekax_4.Module_JK_Tabele
Imports JK_Bibliotekax_4.Module_JK_Progres
Imports JK_Bibliotekax_4.Module_JK_Funkcje
Imports JK_Bibliotekax_4.Module_Komunikat
Imports JK_Bibliotekax_4.JK_Rejestry
Imports JK_Bibliotekax_4.JK_OPT_Import_Module
Imports JK_Bibliotekax_4.JK_Funkcje_Graficzne
Imports JK_Bibliotekax_4.Module_MODULE_PROGRESS
Imports JK_Bibliotekax_4.Module_MODULE_WersjaOPT
Imports JK_Bibliotekax_4.JK_Module_Log
Imports JK_Bibliotekax_4.Module_JK_Produkty_Uslugi
Imports JK_Bibliotekax_4.Module_Kontrahenci
Imports JK_Bibliotekax_4.Module_JK_Licencja
Imports JK_Bibliotekax_4.Module_JK_Wizyta
Imports JK_Bibliotekax_4.JK_Wielofirmowosc_Module
Imports JK_Bibliotekax_4.JK_Module1

Public Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta

    ''' <summary>
    ''' Copied from _Czy_Wersja_Demo on load. When True, Zapisz_PLIK stops after five invoices and
    ''' the final message says so.
    ''' </summary>
    Public demo As Boolean
    Public _load As Boolean
    ''' <summary>
    ''' NIP that forces the !NIEOKREŚLONY! buyer. It is read only in Form1_Load, and Zapisz_PLIK
    ''' compares it after removing dashes and spaces.
    ''' </summary>
    Public _Nip_Nieokreslony As String
    ''' <summary>
    ''' Number of rows the last Wczytaj_PLIK added to tbl_Faktury. It is shown on the import button
    ''' and used as the total in Zapisz_PLIK's progress and demo message.
    ''' </summary>
    Public liczba_faktur As Integer
    ''' <summary>
    ''' One ArrayList per R element, with entries in tag order. Zapisz_PLIK reads them by fixed
    ''' index. Its indices hold only when C1, C2, C3, C4, C5, C8, C9, C10, C11, C12 and C13 each
    ''' appear once in that order and C3 yields three entries.
    ''' </summary>
    Public tbl_Faktury As ArrayList
    Public _DataTable As DataTable

    Public Sub New()
        InitializeComponent()
        ' The parameter texts also serve as registry keys. Form1_Load, Wczytaj_PLIK and
        ' Zapisz_PLIK read them back with the same strings, so any change here must be matched
        ' there. Address mode defaults to "0", the comma format.
        MyApp_Par_Dodatkowe.AddNew("Podaj NIP dla którego należy użyć kontrahenta !NIEOKREŚLONY!", "9999999991")
        MyApp_Par_Dodatkowe.AddNew("Typ kodowania adresu", "0")
        MyApp_Par_Dodatkowe.AddNew("Ustawiaj formę płatności na <gotówka/przelew/kredyt>", "przelew")
        JK_Dodaj_Handler_MouseEnter_Leave(Me)
        _Wspolpraca_Z_Optima = True
        _Sprawdzac_Wersje = True
        Ustal_Connection(Me, True, "KB;KP", True)
        ' Tag is tested straight after Ustal_Connection. When it is False, End stops the whole
        ' application before Load runs.
        If Me.Tag = False Then End
    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles Me.Load
        SS_Dolny.Visible = True
        SS_Gorny.Visible = True

        demo = _Czy_Wersja_Demo

        ' Every start overwrites Parametry2 with a value built from the current time and passed
        ' twice through JK_Kr.
        Dim t As String = JK_Kr(JK_Kr(Now.ToString & CInt(12345), True), True)
        Rejestr_Zapisz("Parametry2", t, False)

        Me.Text = "Import VAT z Circle K [" & _Licencja_Wersja & " ver." & My.Application.Info.Version.ToString & "]"


        JK_OPT_Wielofirmowosc(Me)
        My.Application.DoEvents()
        ' Read with the key registered in the constructor and trimmed. The dashes and spaces are
        ' stripped later, in Zapisz_PLIK.
        _Nip_Nieokreslony = Rejestr_Odczytaj("Podaj NIP dla którego należy użyć kontrahenta !NIEOKREŚLONY!", False).ToString.Trim

        _load = False
        TSL_Status.Visible = True
        TSL_Status.Text = ""

    End Sub

    ''' <summary>
    ''' Asks for an XML file and rebuilds tbl_Faktury and liczba_faktur from it. The import button
    ''' is disabled first and is re-enabled only when the whole file parsed. Any error shows a red
    ''' message and leaves the button disabled. Cancelling the dialog still replaces tbl_Faktury
    ''' with an empty list and zeroes the count, so invoices loaded earlier are dropped.
    ''' </summary>
    Sub Wczytaj_PLIK()
        liczba_faktur = 0

        Button_Zapisz.Text = "Rozpocznij import"

        _DataTable = New DataTable

        Button_Zapisz.Enabled = False

        OpenFileDialog1.Filter = "Plik: SmartTax JPK VAT Export|*.xml"
        OpenFileDialog1.FileName = "*.xml"
        OpenFileDialog1.ShowDialog()
        Me.Refresh()
        tbl_Faktury = New ArrayList
        Dim Tag_wyjscie As Boolean = False
        ' The dialog result is not checked. The preset "*.xml" still present in FileName is taken
        ' to mean that no file was chosen.
        If OpenFileDialog1.FileName <> "*.xml" Then
            JK_Progres_Pokaz_Center_Form(Me, JK_Progres)
            Try
                ' A failure to open the file lands in the outermost Catch ("Błąd odczytu pliku!").
                ' Parsing failures are handled by the inner ones.
                Dim sr As New System.IO.StreamReader(OpenFileDialog1.FileName)
                Dim _text As String
                Try
                    ' The whole file is held in one string, which is cut from the front as rows
                    ' are consumed. The C1 and C3 placeholders below match only "<C1/>" and
                    ' "<C3/>" with no space. "<C3 />" is turned into an empty pair by the regex
                    ' and gets no placeholder.
                    _text = sr.ReadToEnd()


                    ' Empty or self-closing C3 elements are given " , ", which trims to ",", and
                    ' in comma mode gives an empty postal code, city and street.
                    _text = _text.Replace("<C3/>", "<C3> , </C3>").Replace("<C3></C3>", "<C3> , </C3>")

                    ' An empty C1 is stored as "BRAKDANYCH".
                    _text = _text.Replace("<C1/>", "<C1>BRAKDANYCH</C1>").Replace("<C1></C1>", "<C1>BRAKDANYCH</C1>")
                    ' Other self-closing elements are read as empty ones.
                    _text = System.Text.RegularExpressions.Regex.Replace(_text, "<(\w+)\s*/>", "<$1></$1>")
                    ' Read once per file and compared as a string in the C3 branch, so only the
                    ' exact values "0", "1" and "-1" produce address entries.
                    Dim _TypKodowaniaAdresu As String = Rejestr_Odczytaj("Typ kodowania adresu", False).ToString.Trim

                    Dim licznik As Integer = 0
                    ' Each pass takes one R element off the front of _text. The loop ends when no
                    ' "<R>" is left, when a row lacks "</R>", or after a parse error. licznik is
                    ' raised before the check, so the last label shows one more than the number of
                    ' rows loaded.
                    While True
                        Dim pola_wiersza As New ArrayList
                        licznik += 1
                        JK_Progres.Label.Text = "Wczytywanie faktur: " + CStr(licznik)
                        If InStr(_text, "<R>") > 0 Then
                            ' Mid starts one character before "<R>", which drops everything
                            ' earlier in the text. After Trim, _text begins at the row or just
                            ' before it.
                            _text = Mid(_text, InStr(_text, "<R>") - 1).Trim
                            If _text <> "" Then
                                Try
                                    My.Application.DoEvents()

                                    Dim koniec_wiersza As Integer

                                    Dim Wiersz As String
                                    ' Example: with "</R>" at position 40, Wiersz takes characters
                                    ' 1–39 and _text restarts at 43, the ">" of "</R>". The next
                                    ' search for "<R>" moves past that character. With no "</R>"
                                    ' the value is -1, the outer loop ends, and the partial row is
                                    ' not stored.
                                    koniec_wiersza = InStr(_text, "</R>") - 1
                                    If koniec_wiersza > 0 Then
                                        Wiersz = Mid(_text, 1, koniec_wiersza).Trim
                                        _text = Mid(_text, koniec_wiersza + Len("</R>")).Trim

                                        ' Each pass consumes one "<...>" tag. Opening tags with a
                                        ' listed name add their text. The row's own R tag, closing
                                        ' tags and other tags add nothing, so entries appear in the
                                        ' order the tags occur in the row.
                                        While True
                                            Dim Tag As String
                                            Dim tekst As String

                                            Dim gdzie As Integer
                                            ' A "<" with no ">" after it gives Mid a length of -1.
                                            ' That throws and is reported as a decoding error that
                                            ' stops reading.
                                            gdzie = InStr(Wiersz, "<")
                                            If gdzie > 0 Then
                                                Wiersz = Mid(Wiersz, gdzie + Len("<"))
                                                gdzie = InStr(Wiersz, ">")
                                                ' Tag is everything between "<" and ">". An opening
                                                ' tag that carries attributes or a namespace prefix
                                                ' therefore matches no Case, and its value is
                                                ' skipped.
                                                Tag = Mid(Wiersz, 1, gdzie - 1).Trim
                                                tekst = Mid(Wiersz, gdzie + 1).Trim
                                                Dim koniec_tekstu As Integer
                                                koniec_tekstu = InStr(tekst, "</")
                                                ' A listed element with no text before its "</"
                                                ' adds an empty entry, so later entries keep their
                                                ' positions in the row.
                                                If koniec_tekstu > 0 Then
                                                    tekst = Mid(tekst, 1, koniec_tekstu - 1).Trim
                                                    ' Only the CDATA markers are removed; the text
                                                    ' between them is kept as the field value.
                                                    If InStr(tekst, "<![CDATA[") > 0 Then
                                                        tekst = tekst.Replace("<![CDATA[", "").Replace("]]>", "")
                                                        tekst = tekst.Trim

                                                    End If
                                                    Select Case Tag
                                                        Case "C1"
                                                            pola_wiersza.Add(tekst)
                                                        Case "C2"
                                                            pola_wiersza.Add(tekst)
                                                        Case "C3"
                                                            '3 dla europy, 4 dla polski, 5 dla usakanady - kod "XXXXXXXX XXXXX ULICA xx/xx CITY, Alabama, United State of America " 
                                                            ' In modes "0", "1" and "-1", and for BRAK, every
                                                            ' path adds exactly three entries: postal code, city
                                                            ' and street. Parsing that fails part way is padded
                                                            ' with "". Any other mode value adds no address
                                                            ' entries at all.
                                                            Try
                                                                ' The BRAK test ignores case. For BRAK, the literal
                                                                ' goes into the street slot, and the code and city
                                                                ' are left empty.
                                                                If tekst.ToUpper <> "BRAK" Then
                                                                    Dim liczba_dodanych As Integer = 0

                                                                    ' In mode "0", text without a comma is read as "code
                                                                    ' city street". Text with a comma is read as
                                                                    ' "street, code city".
                                                                    If _TypKodowaniaAdresu = "0" Then 'z przecinkami
                                                                        If InStr(tekst, ",") = 0 Then 'tryb RC or Hintel
                                                                            Dim _kod As String = ""
                                                                            Try
                                                                                ' The postal code is the first six characters.
                                                                                ' Example "12-345 Xxx Yyy 7": code "12-345"; the
                                                                                ' rest from position 7 is "Xxx Yyy 7"; the city runs
                                                                                ' up to its first space, giving "Xxx".
                                                                                _kod = Mid(tekst, 1, 6).Trim
                                                                                pola_wiersza.Add(_kod) 'KOD POCZTOWY
                                                                                liczba_dodanych += 1
                                                                                _kod = Mid(tekst.Trim, 7).Trim
                                                                                ' If the remainder has no space, InStr returns 0,
                                                                                ' Mid takes zero characters, and the city is empty.
                                                                                _kod = Mid(_kod, 1, InStr(_kod.Trim, " "c)).Trim
                                                                                pola_wiersza.Add(_kod) 'MIASTO
                                                                                liczba_dodanych += 1
                                                                                ' The street is everything after the first
                                                                                ' occurrence of the city in the full text. In the
                                                                                ' example, "Xxx" starts at 8, so Mid starts at 11
                                                                                ' and yields "Yyy 7".
                                                                                _kod = Mid(tekst, InStr(tekst, _kod) + _kod.Length).Trim
                                                                                pola_wiersza.Add(_kod) 'ULICA
                                                                            Catch ex As Exception
                                                                                ' The padding keeps exactly three address entries.
                                                                                ' The street slot gets whatever _kod last held when
                                                                                ' the exception was raised.
                                                                                If liczba_dodanych = 0 Then
                                                                                    pola_wiersza.Add("") 'KOD POCZTOWY
                                                                                    pola_wiersza.Add("") 'MIASTO
                                                                                    pola_wiersza.Add(_kod)
                                                                                ElseIf liczba_dodanych = 1 Then
                                                                                    pola_wiersza.Add("") 'MIASTO
                                                                                    pola_wiersza.Add(_kod)
                                                                                Else
                                                                                    pola_wiersza.Add(_kod)
                                                                                End If
                                                                            End Try
                                                                        Else
                                                                            Dim _kod As String = ""
                                                                            Try
                                                                                ' Example "Yyy 7, 12-345 Xxx": the code is the part
                                                                                ' after the comma up to its first space, "12-345".
                                                                                ' The city is the rest after that space, "Xxx". The
                                                                                ' street is the text before the comma, "Yyy 7". With
                                                                                ' no space after the comma, the code is empty and
                                                                                ' the city takes the whole part.
                                                                                _kod = Mid(tekst, InStr(tekst, ",") + 1).Trim
                                                                                _kod = Mid(_kod, 1, InStr(_kod, " ")).Trim
                                                                                pola_wiersza.Add(_kod) 'KOD POCZTOWY
                                                                                liczba_dodanych += 1

                                                                                _kod = Mid(tekst, InStr(tekst, ",") + 1).Trim
                                                                                _kod = Mid(_kod, InStr(_kod, " ") + 1).Trim
                                                                                pola_wiersza.Add(_kod) 'MIASTO
                                                                                liczba_dodanych += 1

                                                                                _kod = Mid(tekst, 1, InStr(tekst, ",") - 1).Trim
                                                                                pola_wiersza.Add(_kod) 'ULICA
                                                                            Catch ex As Exception

                                                                                If liczba_dodanych = 0 Then
                                                                                    pola_wiersza.Add("") 'KOD POCZTOWY
                                                                                    pola_wiersza.Add("") 'MIASTO
                                                                                    pola_wiersza.Add(_kod)
                                                                                ElseIf liczba_dodanych = 1 Then
                                                                                    pola_wiersza.Add("") 'MIASTO
                                                                                    pola_wiersza.Add(_kod)
                                                                                Else
                                                                                    pola_wiersza.Add(_kod)
                                                                                End If

                                                                            End Try
                                                                        End If
                                                                    ElseIf _TypKodowaniaAdresu = "1" Then 'bez przecinkow
                                                                        Dim _kod As String = ""

                                                                        Try
                                                                            ' Mode "1" expects "street^code^city". The code lies
                                                                            ' between the first two carets, the city after the
                                                                            ' last caret, and the street before the first. Text
                                                                            ' without a caret makes the next Mid length -1 and
                                                                            ' throws, so the catch stores "", "" and the whole
                                                                            ' text as the street.
                                                                            _kod = Mid(tekst, InStr(tekst.Trim, "^") + 1).Trim
                                                                            _kod = Mid(_kod, 1, InStr(_kod.Trim, "^") - 1).Trim
                                                                            pola_wiersza.Add(_kod) 'KOD POCZTOWY
                                                                            liczba_dodanych += 1
                                                                            _kod = Mid(tekst, InStrRev(tekst, "^") + 1).Trim
                                                                            pola_wiersza.Add(_kod) 'MIASTO
                                                                            liczba_dodanych += 1
                                                                            _kod = Mid(tekst, 1, InStr(tekst, "^") - 1).Trim
                                                                            pola_wiersza.Add(_kod) 'ULICA
                                                                        Catch ex As Exception

                                                                            If liczba_dodanych = 0 Then
                                                                                pola_wiersza.Add("") 'KOD POCZTOWY
                                                                                pola_wiersza.Add("") 'MIASTO
                                                                                pola_wiersza.Add(_kod)
                                                                            ElseIf liczba_dodanych = 1 Then
                                                                                pola_wiersza.Add("") 'MIASTO
                                                                                pola_wiersza.Add(_kod)
                                                                            Else
                                                                                pola_wiersza.Add(_kod)
                                                                            End If
                                                                        End Try
                                                                    ElseIf _TypKodowaniaAdresu = "-1" Then
                                                                        ' Mode "-1" stores the whole text as the street
                                                                        ' without parsing it.
                                                                        pola_wiersza.Add("") 'KOD POCZTOWY
                                                                        pola_wiersza.Add("") 'MIASTO
                                                                        pola_wiersza.Add(tekst) 'ULICA
                                                                    End If


                                                                Else
                                                                    pola_wiersza.Add("") 'KOD POCZTOWY
                                                                    pola_wiersza.Add("") 'MIASTO
                                                                    pola_wiersza.Add(tekst)
                                                                End If
                                                            Catch ex As Exception
                                                                pola_wiersza.Add("") 'KOD POCZTOWY
                                                                pola_wiersza.Add("") 'MIASTO
                                                                pola_wiersza.Add(tekst)
                                                            End Try


                                                        Case "C4"
                                                            '4 dla polski
                                                            pola_wiersza.Add(tekst)
                                                        Case "C5"
                                                            '5 dla usa kanady
                                                            pola_wiersza.Add(tekst)
                                                        Case "C8"
                                                            ' 8 - nip
                                                            pola_wiersza.Add(tekst)
                                                        Case "C9"
                                                            '9 - tresc produktu
                                                            pola_wiersza.Add(tekst)
                                                        Case "C10"
                                                            '10 - liczba sztuk
                                                            pola_wiersza.Add(tekst)
                                                        Case "C11"
                                                            pola_wiersza.Add(tekst)
                                                        Case "C12"
                                                            '12 - VAT% dla produktu - xxx
                                                            pola_wiersza.Add(tekst)
                                                        Case "C13"
                                                            '13 - kwota dla produktu - xxx
                                                            pola_wiersza.Add(tekst)
                                                        ' K_21 adds two entries: its text and an Integer 0.
                                                        ' A K_21 placed before C13 would shift the indices
                                                        ' that Zapisz_PLIK reads.
                                                        Case "K_21"
                                                            pola_wiersza.Add(tekst)
                                                            pola_wiersza.Add(0)
                                                    End Select
                                                End If

                                            Else
                                                Exit While
                                            End If



                                        End While

                                    Else
                                        Exit While
                                    End If
                                Catch ex As Exception
                                    ' A row error stops reading. Rows parsed before it stay in
                                    ' tbl_Faktury, but Tag_wyjscie makes the method return with
                                    ' the import button still disabled.
                                    JK_Progres_Ukryj(JK_Progres)
                                    JK_Komunikat(_Tlo.JK_Komunikat_Czerwone, _Ikona.Error_16x16, "Błąd dekodowania danych w pliku!", "|" & ex.Message)
                                    Button_Zapisz.Text = "Rozpocznij import"
                                    Tag_wyjscie = True
                                End Try
                                If Tag_wyjscie = True Then Exit While

                                ' Only a row that got through the tag loop without error is stored
                                ' and counted.
                                tbl_Faktury.Add(pola_wiersza)
                                liczba_faktur += 1
                            Else
                                Exit While
                            End If
                        Else
                            Exit While
                        End If
                    End While

                    ' The progress window is hidden and the reader closed here because Exit Sub
                    ' skips the Close further down.
                    If Tag_wyjscie = True Then
                        JK_Progres_Ukryj(JK_Progres)
                        sr.Close()
                        Exit Sub
                    End If

                    Button_Zapisz.Text = "Rozpocznij import, liczba faktur: " & CStr(liczba_faktur)
                    Button_Zapisz.Refresh()
                    ' Only a run that reached the last row without error enables the import.
                    Button_Zapisz.Enabled = True

                    My.Application.DoEvents()
                Catch ex As Exception
                    JK_Progres_Ukryj(JK_Progres)
                    JK_Komunikat(_Tlo.JK_Komunikat_Czerwone, _Ikona.Error_16x16, "Błąd dekodowania danych w pliku!", ex.Message)
                    Button_Zapisz.Text = "Rozpocznij import"
                End Try
                sr.Close()
            Catch ex As Exception
                JK_Progres_Ukryj(JK_Progres)
                JK_Komunikat(_Tlo.JK_Komunikat_Czerwone, _Ikona.Error_16x16, "Błąd odczytu pliku!", ex.Message)
                Button_Zapisz.Text = "Rozpocznij import"
            End Try
            ' Reached on every path except the early Exit Sub, including after the catches, which
            ' have already hidden the progress once.
            JK_Progres_Ukryj(JK_Progres)
        End If

    End Sub

    ''' <summary>
    ''' Writes each loaded invoice into the company's sales VAT register: one CDN.VatNag entry with one
    ''' CDN.VatTab line, the buyer found by NIP, created or replaced by !NIEOKREŚLONY! as the radio
    ''' buttons say. The demo imports only the first 5 invoices.
    ''' </summary>
    Sub Zapisz_PLIK()
        ' All parsing uses the invariant culture. Amounts need a dot as the decimal separator and
        ' dates must be exactly yyyy-MM-dd; otherwise the exception stops the import.
        Dim inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        Dim zaimportowane As Integer = 0
        Dim zalozeni As Integer = 0
        ' Stays DBNull unless the configured payment form name, after Trim, is a key of
        ' Formy_Platnosci.
        Dim forma As Object = DBNull.Value
        Dim nazwa_formy As String = Rejestr_Odczytaj("Ustawiaj formę płatności na <gotówka/przelew/kredyt>", False).ToString.Trim
        If Formy_Platnosci.ContainsKey(nazwa_formy) Then forma = Formy_Platnosci(nazwa_formy)
        ' Both this value and each row's NIP are stripped of dashes and spaces, so "999-999-99-91"
        ' matches "9999999991".
        Dim nip_nieokreslony As String = _Nip_Nieokreslony.Replace("-", "").Replace(" ", "")
        ' The shared command is taken once per import. A company change in the combo replaces
        ' Tabela_WykonajPolecenie_Baza_Command, so the next import uses the new database.
        Dim cmd As SqlClient.SqlCommand = Tabela_WykonajPolecenie_Baza_Command
        JK_Progres_Pokaz_Center_Form(Me, JK_Progres)
        Try
            For Each wiersz As ArrayList In tbl_Faktury
                ' In demo mode the loop leaves before the sixth invoice. zaimportowane counts only
                ' invoices whose inserts completed.
                If demo And zaimportowane = 5 Then Exit For
                JK_Progres.Label.Text = "Import faktur: " & CStr(zaimportowane + 1) & " z " & CStr(liczba_faktur)
                My.Application.DoEvents()

                ' Index 7 holds the C8 text, provided C3 produced its three entries.
                Dim nip As String = wiersz(7).ToString.Replace("-", "").Replace(" ", "")
                Dim podmiot As Object = _Nieokreslony_ID
                ' An empty NIP, or the configured one, keeps _Nieokreslony_ID. The lookup and
                ' contractor creation apply only to other NIPs.
                If nip <> "" And nip <> nip_nieokreslony Then
                    ' The stored NIP is stripped the same way in SQL, so formatting differences on
                    ' either side still match. If several contractors share the NIP, ExecuteScalar
                    ' returns the first row's ID.
                    cmd.CommandText = "SELECT Knt_KntId FROM CDN.Kontrahenci WHERE REPLACE(REPLACE(Knt_Nip, '-', ''), ' ', '') = @nip"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@nip", nip)
                    Dim znaleziony As Object = cmd.ExecuteScalar()
                    If znaleziony IsNot Nothing Then
                        podmiot = znaleziony
                    ElseIf RadioButton1.Checked Then
                        ' Parameters are not cleared before this insert, so the @nip added for the
                        ' lookup fills both Knt_Kod and Knt_Nip. The trailing SELECT
                        ' SCOPE_IDENTITY() hands the new contractor's ID to ExecuteScalar.
                        cmd.CommandText = "INSERT INTO CDN.Kontrahenci (Knt_Kod, Knt_Nip, Knt_Nazwa1, Knt_KodPocztowy, Knt_Miasto, Knt_Ulica) VALUES (@nip, @nip, @nazwa, @kod, @miasto, @ulica); SELECT SCOPE_IDENTITY()"
                        cmd.Parameters.AddWithValue("@nazwa", wiersz(0))
                        cmd.Parameters.AddWithValue("@kod", wiersz(2))
                        cmd.Parameters.AddWithValue("@miasto", wiersz(3))
                        cmd.Parameters.AddWithValue("@ulica", wiersz(4))
                        podmiot = cmd.ExecuteScalar()
                        zalozeni += 1
                    End If
                End If

                ' The net amount comes from index 10 (C11). VAT is index 12 (C13) minus net, so
                ' C13 is treated as the gross amount. Example: net 100.00 and gross 123.00 give
                ' VAT 23.00.
                Dim netto As Decimal = Decimal.Parse(wiersz(10), inv)
                ' Both inserts run in one batch. SCOPE_IDENTITY() in the second one returns the
                ' VatNag row just inserted, which links the line to its header.
                cmd.CommandText = "INSERT INTO CDN.VatNag (VaN_Typ, VaN_Dokument, VaN_DataWys, VaN_DataOpe, VaN_PodmiotID, VaN_FPlId, VaN_Opis) VALUES (2, @dokument, @wys, @ope, @podmiot, @forma, @opis); " &
                    "INSERT INTO CDN.VatTab (VaT_VaNID, VaT_Stawka, VaT_Netto, VaT_VAT) VALUES (SCOPE_IDENTITY(), @stawka, @netto, @vat)"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@dokument", wiersz(1))
                ' Indices 5 and 6 are C4 and C5; they fill VaN_DataWys and VaN_DataOpe.
                cmd.Parameters.AddWithValue("@wys", Date.ParseExact(wiersz(5), "yyyy-MM-dd", inv))
                cmd.Parameters.AddWithValue("@ope", Date.ParseExact(wiersz(6), "yyyy-MM-dd", inv))
                cmd.Parameters.AddWithValue("@podmiot", podmiot)
                cmd.Parameters.AddWithValue("@forma", forma)
                cmd.Parameters.AddWithValue("@opis", wiersz(8))
                ' The rate is index 11 (C12), parsed as a decimal number.
                cmd.Parameters.AddWithValue("@stawka", Decimal.Parse(wiersz(11), inv))
                cmd.Parameters.AddWithValue("@netto", netto)
                cmd.Parameters.AddWithValue("@vat", Decimal.Parse(wiersz(12), inv) - netto)
                cmd.ExecuteNonQuery()
                zaimportowane += 1
            Next
        Catch ex As Exception
            ' Any failure ends the loop at that invoice. The message shows how many were inserted
            ' before it, and the success message is skipped.
            JK_Progres_Ukryj(JK_Progres)
            JK_Komunikat(_Tlo.JK_Komunikat_Czerwone, _Ikona.Error_16x16, "Błąd importu!", "Zaimportowano faktur: " & CStr(zaimportowane) & "|" & ex.Message)
            Exit Sub
        End Try
        JK_Progres_Ukryj(JK_Progres)
        JK_Komunikat(_Tlo.JK_Komunikat_Zielone, _Ikona.OK_16x16, "Import zakończony",
                     "Zaimportowano faktur: " & CStr(zaimportowane) & "|Założono kontrahentów: " & CStr(zalozeni) &
                     IIf(demo And zaimportowane < liczba_faktur, "|Wersja DEMO: importowanych jest tylko 5 pierwszych faktur.", "").ToString)
    End Sub

    ''' <summary>
    ''' Loading and importing are separate clicks. The import works on whatever tbl_Faktury holds
    ''' from the last successful load.
    ''' </summary>
    Private Sub Button_Wczytaj_Click(sender As Object, e As EventArgs) Handles Button_Wczytaj.Click
        Wczytaj_PLIK()
    End Sub


    Private Sub Button_Zapisz_Click(sender As Object, e As EventArgs) Handles Button_Zapisz.Click
        Zapisz_PLIK()
    End Sub

    Private Sub ComboBox_Bazy_Wielofirmowosc_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox_Bazy_Wielofirmowosc.SelectedIndexChanged
        ' The database is switched only when _Licencja_WersjaNr is above 1; otherwise the
        ' selection leaves the connection unchanged.
        If _Licencja_WersjaNr > 1 Then
            ' The item text must hold the database name after the first ";". That second field
            ' becomes the Initial Catalog, and any later fields are ignored.
            Dim skrot As String() = ComboBox_Bazy_Wielofirmowosc.Text.Split(";"c)
            Dim Connection_Baza_Text As String = "Data Source=" & _Serwer & ";Initial Catalog=" & skrot(1) & ";" & IIf(_Serwer_Integrated_Security, "Integrated Security=True", "user id=" & _Serwer_User & ";password=" & _Serwer_Haslo).ToString
            Try
                ' Errors from closing the old connection are ignored, so a broken connection does
                ' not block the switch.
                Connection_Baza.Close()
            Catch ex As Exception
            End Try
            Connection_Baza = New SqlClient.SqlConnection(Connection_Baza_Text)
            Connection_Baza.Open()

            ' A new command bound to the new connection, with a 15-second timeout, replaces the
            ' shared one that Zapisz_PLIK uses.
            Tabela_WykonajPolecenie_Baza_Command = New SqlClient.SqlCommand
            Tabela_WykonajPolecenie_Baza_Command.Connection = Connection_Baza
            Tabela_WykonajPolecenie_Baza_Command.CommandTimeout = 15
            Tabela_WykonajPolecenie_Baza_Command.CommandType = CommandType.Text

            Tabela_STAT()
        End If
    End Sub
End Class
