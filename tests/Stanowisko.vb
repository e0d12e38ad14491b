''' <summary>
''' What the tests share: the SQL Server stand-in on a free port with a fresh data folder, the
''' connection settings pointing at it, and one UI thread on which every window is made and driven.
''' </summary>
Public Class Stanowisko
    Implements IDisposable

    ''' <summary>
    ''' The server process started by the constructor; Dispose kills it.
    ''' </summary>
    Private ReadOnly Serwer As Process
    Public ReadOnly Port As Integer
    ''' <summary>
    ''' Shared, so the UI thread and its form are made once per test process and reused by every
    ''' later instance.
    ''' </summary>
    Private Shared UI As Form

    Public Sub New()
        ' Port 0 lets the OS pick a free loopback port; the listener stops at once so the server
        ' can bind that port.
        Dim wolny As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        wolny.Start() : Port = CType(wolny.LocalEndpoint, Net.IPEndPoint).Port : wolny.Stop()
        Dim katalog As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not Directory.Exists(Path.Combine(katalog.FullName, "stubs"))
            katalog = katalog.Parent
        End While
        ' When several builds exist, the most recently written SqlServer.dll is used.
        Dim dll = Directory.GetFiles(Path.Combine(katalog.FullName, "stubs", "SqlServer", "bin"), "SqlServer.dll", SearchOption.AllDirectories).OrderBy(Function(p) File.GetLastWriteTime(p)).Last()
        ' The data folder is named after the port, for example jk-test-50123, so runs on different
        ' ports keep separate data.
        Serwer = Process.Start(New ProcessStartInfo("dotnet", """" & dll & """ " & Port & " """ & Path.Combine(Path.GetTempPath(), "jk-test-" & Port) & """") With {.UseShellExecute = False})
        ' Polls with TCP connects, up to 100 tries 200 ms apart (about 20 seconds); construction
        ' continues after the loop either way.
        For proba = 1 To 100
            Try
                Using c As New Net.Sockets.TcpClient("127.0.0.1", Port)
                End Using
                Exit For
            Catch ex As Net.Sockets.SocketException
                Threading.Thread.Sleep(200)
            End Try
        Next
        Rejestr_Zapisz("Serwer", "127.0.0.1," & Port, True)
        Rejestr_Zapisz("Baza", "CDN_Firma_Demo", True)
        Rejestr_Zapisz("Uzytkownik", "sa", True)
        Rejestr_Zapisz("Haslo", "test", True)
        Rejestr_Zapisz("Integrated_Security", False, True)
        If UI Is Nothing Then
            Dim gotowy As New Threading.ManualResetEvent(False)
            Dim watek As New Threading.Thread(Sub()
                                        UI = New Form
                                        ' Reading Handle creates the window handle on this thread,
                                        ' which Invoke in NaUI needs, before the waiting
                                        ' constructor is released.
                                        Dim uchwyt = UI.Handle
                                        gotowy.Set()
                                        ' A message loop with no main form; the thread is a
                                        ' background thread, so it does not keep the process
                                        ' alive.
                                        Application.Run()
                                    End Sub) With {.IsBackground = True}
            watek.SetApartmentState(Threading.ApartmentState.STA)
            watek.Start()
            gotowy.WaitOne()
        End If
    End Sub

    ''' <summary>Runs the test's steps on the UI thread.</summary>
    Public Sub NaUI(kroki As Action)
        ' Invoke blocks until kroki finishes, and exceptions thrown inside it reach the calling
        ' test thread.
        UI.Invoke(kroki)
    End Sub

    ''' <summary>The first row of a query on the company database, its values given as @p0, @p1...</summary>
    Public Function Sql(zapytanie As String, ParamArray wartosci() As Object) As Object()
        Using c As New SqlClient.SqlConnection("Data Source=127.0.0.1," & Port & ";Initial Catalog=CDN_Firma_Demo;user id=sa;password=test")
            c.Open()
            Dim cmd As New SqlClient.SqlCommand(zapytanie, c)
            For i = 0 To wartosci.Length - 1
                ' Names follow argument position: Sql("... @p0 ... @p1", 5, "x") binds 5 to @p0
                ' and "x" to @p1.
                cmd.Parameters.AddWithValue("@p" & i, wartosci(i))
            Next
            Using r = cmd.ExecuteReader()
                ' With no rows this returns Nothing rather than an empty array.
                If Not r.Read() Then Return Nothing
                Dim wiersz(r.FieldCount - 1) As Object
                r.GetValues(wiersz)
                Return wiersz
            End Using
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only the server is stopped; the shared UI thread keeps running for other instances.
        Serwer.Kill()
    End Sub
End Class
