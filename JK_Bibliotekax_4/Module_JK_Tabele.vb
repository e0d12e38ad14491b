''' <summary>
''' The connection to the company database, the command that carries every query, and what the
''' import looks up there.
''' </summary>
Public Module Module_JK_Tabele
    Public _Serwer As String
    Public _Serwer_User As String
    Public _Serwer_Haslo As String
    Public _Serwer_Integrated_Security As Boolean
    Public Connection_Baza As SqlClient.SqlConnection
    Public Tabela_WykonajPolecenie_Baza_Command As SqlClient.SqlCommand
    ''' <summary>The payment forms of the company: name → FPl_FPlId.</summary>
    Public Formy_Platnosci As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>Knt_KntId of the contractor !NIEOKREŚLONY!.</summary>
    Public _Nieokreslony_ID As Integer

    Friend Function Connection_Text(baza As String) As String
        Return "Data Source=" & _Serwer & ";Initial Catalog=" & baza & ";" & IIf(_Serwer_Integrated_Security, "Integrated Security=True", "user id=" & _Serwer_User & ";password=" & _Serwer_Haslo).ToString
    End Function

    ''' <summary>
    ''' Connects to the company database of the stored settings (shared by the library's programs),
    ''' asking for them when there are none or the connection fails; form.Tag tells whether it is
    ''' connected. The licence arguments change nothing: this build is always the demo.
    ''' </summary>
    Public Sub Ustal_Connection(forma As Form, _Licencja_Sprawdzaj As Boolean, _Licencja_Moduly As String, _Licencja_Komunikat As Boolean)
        Dim blad As String = ""
        Do
            _Serwer = Rejestr_Odczytaj("Serwer", True).ToString
            Dim baza As String = Rejestr_Odczytaj("Baza", True).ToString
            _Serwer_User = Rejestr_Odczytaj("Uzytkownik", True).ToString
            _Serwer_Haslo = Rejestr_Odczytaj("Haslo", True).ToString
            _Serwer_Integrated_Security = Rejestr_Odczytaj("Integrated_Security", True).ToString = "True"
            If _Serwer <> "" And baza <> "" Then
                Try
                    Connection_Baza = New SqlClient.SqlConnection(Connection_Text(baza))
                    Connection_Baza.Open()
                    Tabela_WykonajPolecenie_Baza_Command = New SqlClient.SqlCommand
                    Tabela_WykonajPolecenie_Baza_Command.Connection = Connection_Baza
                    Tabela_WykonajPolecenie_Baza_Command.CommandTimeout = 15
                    Tabela_WykonajPolecenie_Baza_Command.CommandType = CommandType.Text
                    Tabela_STAT()
                    forma.Tag = True
                    Exit Sub
                Catch ex As Exception
                    blad = vbCrLf & vbCrLf & "Brak połączenia z bazą danych: " & ex.Message
                End Try
            End If
            For Each pole In {"Serwer", "Baza", "Uzytkownik", "Haslo"}
                Dim wartosc As String = InputBox("Podaj: " & pole & blad, "Połączenie z bazą danych", Rejestr_Odczytaj(pole, True).ToString)
                If wartosc = "" Then
                    forma.Tag = False
                    Exit Sub
                End If
                Rejestr_Zapisz(pole, wartosc, True)
            Next
        Loop
    End Sub

    ''' <summary>Loads from the company database the payment forms and the id of !NIEOKREŚLONY!.</summary>
    Public Sub Tabela_STAT()
        Dim cmd As SqlClient.SqlCommand = Tabela_WykonajPolecenie_Baza_Command
        cmd.Parameters.Clear()
        cmd.CommandText = "SELECT FPl_FPlId, FPl_Nazwa FROM CDN.FormyPlatnosci"
        Formy_Platnosci.Clear()
        Using r = cmd.ExecuteReader()
            While r.Read()
                Formy_Platnosci(r("FPl_Nazwa").ToString.Trim) = CInt(r("FPl_FPlId"))
            End While
        End Using
        cmd.CommandText = "SELECT Knt_KntId FROM CDN.Kontrahenci WHERE Knt_Kod = @kod"
        cmd.Parameters.AddWithValue("@kod", "!NIEOKREŚLONY!")
        _Nieokreslony_ID = CInt(cmd.ExecuteScalar())
        cmd.Parameters.Clear()
    End Sub
End Module
