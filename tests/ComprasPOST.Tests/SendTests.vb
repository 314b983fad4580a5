Imports System.Data.SQLite
Imports System.Net.Sockets
Imports Newtonsoft.Json.Linq
Imports ComprasPOST

''' <summary>
''' Starts the SQL Server and compras API stand-ins of stubs/ on free ports, and makes operations
''' databases for them from stubs/SqlServer/schema.sql: three compras of today, one of yesterday.
''' </summary>
Public Class Servers
    Implements IDisposable
    ''' <summary>
    ''' The same key is passed to ComprasApi.exe on its command line and written into the form or
    ''' settings.ini, so sends match it; the wrong-token test relies on any other value being
    ''' refused.
    ''' </summary>
    Public Const Token As String = "token-de-prueba"
    ''' <summary>
    ''' This is unique for each fixture instance. It holds the SQLite operations databases, and
    ''' under /api the files that ComprasApi.exe writes for what it receives.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "ComprasPOST_servers_" & Guid.NewGuid.ToString("N"))
    ''' <summary>
    ''' Each port is chosen once when the fixture is built and is given both to the child process
    ''' and to the form.
    ''' </summary>
    Public ReadOnly SqlPort As Integer = FreePort()
    Public ReadOnly ApiPort As Integer = FreePort()
    Private ReadOnly processes As New List(Of Process)
    ''' <summary>
    ''' NewDatabase counts up from this value, so each call in one fixture gets a distinct licence:
    ''' the first call gives "000001", the second "000002".
    ''' </summary>
    Private licences As Integer = 0

    Public Sub New()
        Directory.CreateDirectory(Folder)
        ' Start returns only once the port accepts a connection, so the API starts after the SQL
        ' server listens and the constructor ends with both ready.
        processes.Add(Start("SqlServer.exe", SqlPort & " " & Folder, SqlPort))
        processes.Add(Start("ComprasApi.exe", ApiPort & " " & Token & " " & Folder & "/api", ApiPort))
    End Sub

    Private Shared Function FreePort() As Integer
        ' Port 0 makes the system pick any free loopback port; Stop releases it again so the child
        ' process can bind it.
        Dim listener As New TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
    End Function

    Private Shared Function Start(ByVal exe As String, ByVal args As String, ByVal port As Integer) As Process
        ' The program runs under mono from the test output folder, and the quotes keep spaces in
        ' that path inside one argument.
        Dim p As Process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, exe) & """ " & args) With {.UseShellExecute = False})
        ' The loop polls up to 100 times, 100 ms apart (about 10 seconds), until the child accepts
        ' a TCP connection; a refused connect throws SocketException and the loop retries.
        For i As Integer = 1 To 100
            Try
                Using New TcpClient("127.0.0.1", port)
                End Using
                Return p
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        ' This line is reached only when none of the 100 connects succeeded.
        Throw New TimeoutException(exe & " does not listen")
    End Function

    ''' <summary>Returns the licence of a new database BDOpe_licence_year.</summary>
    Public Function NewDatabase() As String
        licences += 1
        Dim licence As String = licences.ToString("000000")
        ' The name carries the licence and the current year, which is the name the
        ' licence-with-no-database test expects the server to look for.
        Using conn As New SQLiteConnection("Data Source=" & Folder & "/BDOpe_" & licence & "_" & Date.Now.Year & ".db")
            conn.Open()
            ' Documents 1, 3 and 7 are dated today and document 2 yesterday. Folio ' F-3 ' carries
            ' spaces that the send test expects trimmed. Document 3 has two lines, A1 and B7,
            ' whose amounts 100 + 100.5 give its subtotal 200.5.
            Dim cmd As New SQLiteCommand(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql")) &
                "INSERT INTO OpeDoc VALUES (1, 'F-1', @hoy, 100, 16, 116), (2, 'F-2', @ayer, 10, 1.6, 11.6), (3, ' F-3 ', @hoy, 200.5, 32.08, 232.58), (7, 'F-7', @hoy, 50, 8, 58);
                 INSERT INTO OpeMov VALUES (1, 'A1', 'Tornillo', 10, 10, 100), (2, 'A2', NULL, 1, 10, 10), (3, 'A1', NULL, 1, 100, 100), (3, 'B7', 'Tuerca', 2.5, 40.2, 100.5), (7, 'C3', 'Clavo', 5, 10, 50);", conn)
            ' Both times are 09:00, so only documents 1, 3 and 7 fall on today.
            cmd.Parameters.AddWithValue("@hoy", Date.Today.AddHours(9))
            cmd.Parameters.AddWithValue("@ayer", Date.Today.AddDays(-1).AddHours(9))
            cmd.ExecuteNonQuery()
        End Using
        Return licence
    End Function

    Public Function Posted() As String()
        ' This returns an empty array before the API has written anything, so Except(before) also
        ' works on the first call.
        Return If(Directory.Exists(Folder & "/api"), Directory.GetFiles(Folder & "/api"), New String() {})
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' xUnit calls this once, after every test of the class has run.
        For Each p As Process In processes
            p.Kill()
        Next
    End Sub
End Class

''' <summary>Generar y Enviar Archivo, and the scheduled run with /post.</summary>
Public Class SendTests
    Implements IClassFixture(Of Servers)
    ''' <summary>
    ''' xUnit gives one Servers instance to every test in this class, so posted files and licences
    ''' accumulate across tests.
    ''' </summary>
    Private ReadOnly servers As Servers

    Public Sub New(ByVal servers As Servers)
        Me.servers = servers
    End Sub

    Private Function StartAt(ByVal licence As String, Optional ByVal token As String = Servers.Token) As FrmCompras
        ' A fresh document folder gives each form a new settings file and SQLite database.
        NewDocs()
        Dim form As FrmCompras = StartForm()
        ' The SQL server address takes the form host,port.
        form.TxbSvrSql.Text = "127.0.0.1," & servers.SqlPort
        form.TxbSvrLic.Text = licence
        form.TxbUri.Text = "http://127.0.0.1:" & servers.ApiPort & "/api/compras/"
        form.TxbToken.Text = token
        Return form
    End Function

    ''' <summary>Clicks Generar y Enviar Archivo and waits for the worker's last word.</summary>
    Private Shared Function Send(ByVal form As FrmCompras) As String
        ' Clearing the box first makes the stop condition below see only text written during this
        ' send.
        form.TxbTask.Clear()
        form.BtnSend.PerformClick()
        ' DoEvents lets the BackgroundWorker's handlers write to TxbTask on the UI thread. The
        ' loop stops only when the worker is idle and a final word has appeared, or after 60
        ' seconds, so a stuck worker fails the test instead of hanging it.
        Dim until As Date = Date.Now.AddSeconds(60)
        Do
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop Until Date.Now > until OrElse (Not form.BGWCompras.IsBusy AndAlso New String() {"POSTED", "Error", "No hay nuevas compras!"}.Any(Function(s) form.TxbTask.Text.Contains(s)))
        Return form.TxbTask.Text
    End Function

    <Fact>
    Public Sub SendPostsTodaysComprasAndRecordsTheirFacturas()
        ' Earlier tests share the API folder; the snapshot lets Except keep only the file this
        ' send posted.
        Dim before As String() = servers.Posted()
        Using form = StartAt(servers.NewDatabase())
            Assert.Contains("POSTED", Send(form))
        End Using
        Assert.True(File.Exists(mPathAppDocs & "Data/comprasInternal.json"))
        ' Single throws if this send posted no file or more than one.
        Dim posted As JObject = JObject.Parse(File.ReadAllText(servers.Posted().Except(before).Single()))
        Assert.Equal("001", posted.Value(Of String)("sucursal"))
        ' Folios come in document order, 1, 3, 7. ' F-3 ' arrives trimmed, and yesterday's F-2 is
        ' left out.
        Assert.Equal({"F-1", "F-3", "F-7"}, posted("compras").Select(Function(c) c.Value(Of String)("folio")))
        ' Index 1 is F-3, whose two lines come from document 3.
        Assert.Equal({"A1", "B7"}, posted("compras")(1)("lineas").Select(Function(l) l.Value(Of String)("articulo")))
        ' The total is 200.5 + 32.08 = 232.58.
        Assert.Equal(232.58D, posted("compras")(1).Value(Of Decimal)("total"))
        Assert.Equal(3L, Scalar("SELECT COUNT(*) FROM compras WHERE factura IN ('F-1', 'F-3', 'F-7')"))
        ' lastCon holds the highest document number posted (7), and lastCount holds how many were
        ' posted (3).
        Assert.Equal(7L, Scalar("SELECT lastCon FROM lastRun"))
        Assert.Equal(3L, Scalar("SELECT lastCount FROM lastRun"))
    End Sub

    <Fact>
    Public Sub SecondSendFindsNothingNew()
        Using form = StartAt(servers.NewDatabase())
            ' The first send records all three of today's facturas, so the second one has nothing
            ' left to post.
            Send(form)
            Dim before As String() = servers.Posted()
            Assert.Contains("No hay nuevas compras!", Send(form))
            ' The file list is unchanged, showing the second send posted nothing.
            Assert.Equal(before, servers.Posted())
        End Using
        ' The count stays at 3 after two sends, so no factura was recorded twice.
        Assert.Equal(3L, Scalar("SELECT COUNT(*) FROM compras"))
    End Sub

    <Fact>
    Public Sub WrongTokenRecordsNothingAndMasksTheToken()
        Using form = StartAt(servers.NewDatabase(), "token-equivocado")
            Assert.Contains("Error POSTING file", Send(form))
        End Using
        ' A failed POST records no factura and leaves lastCon at 0, so a later run still finds
        ' these compras.
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM compras"))
        Assert.Equal(0L, Scalar("SELECT lastCon FROM lastRun"))
        Dim log As String = File.ReadAllText(mPathAppDocs & "Logs/WebApi_App_Pdv_Error.log")
        Assert.Contains("Unauthorized", log)
        ' The log keeps the header name but shows *** in place of its value, and the next
        ' assertion checks that the key itself never appears.
        Assert.Contains("/X-API-KEY/***", log)
        Assert.DoesNotContain("token-equivocado", log)
    End Sub

    <Fact>
    Public Sub LicenceWithNoDatabaseFailsToGenerate()
        ' NewDatabase counts up from 000001, so no database exists for licence 999999.
        Using form = StartAt("999999")
            Dim text As String = Send(form)
            Assert.Contains("Error Generating file", text)
            Assert.Contains("Cannot open database ""BDOpe_999999_" & Date.Now.Year & """", text)
        End Using
    End Sub

    <Fact>
    Public Sub PostArgumentSendsAndEndsByItself()
        ' This is the program's real settings folder, not the sandbox, so the existing file is
        ' saved here and restored in Finally.
        Dim cfg As String = mPathDocs & "WebApi_App_Pdv\Cfg\"
        Dim saved As String = If(File.Exists(cfg & "settings.ini"), File.ReadAllText(cfg & "settings.ini"), Nothing)
        ' A separate SQLite file for this run, named in the ini, lets the last assertion read this
        ' run's lastRun.
        Dim db As String = servers.Folder & "/post_" & Guid.NewGuid.ToString("N") & ".db"
        Dim before As String() = servers.Posted()
        ' This is the SierraWebApi folder at the root of the system drive, the same folder the
        ' shortcut test uses.
        Dim shortcuts As String = Path.GetPathRoot(Environment.SystemDirectory & Path.DirectorySeparatorChar) & "SierraWebApi"
        Dim existed As Boolean = Directory.Exists(shortcuts)
        Directory.CreateDirectory(shortcuts)
        ' Deleting the shortcut first means that if it exists afterwards, this run wrote it.
        File.Delete(shortcuts & "/Compras_POST.lnk")
        Directory.CreateDirectory(cfg)
        File.WriteAllText(cfg & "settings.ini", String.Join(vbLf, "[SierraPdvApi]",
            "UriCompras = http://127.0.0.1:" & servers.ApiPort & "/api/compras", "TokenCompras = " & Servers.Token, "[Auditoria]", "Establecimiento = 001",
            "[Compras]", "BDOpe_SQLServer = 127.0.0.1," & servers.SqlPort, "BDOpe_SQLServer_Lic = " & servers.NewDatabase(),
            "SQLiteDBFile = " & db))
        Try
            ' The built program runs as its own process with /post, the argument the scheduled
            ' task passes.
            Dim run As Process = Process.Start(New ProcessStartInfo("mono", """" & GetType(FrmCompras).Assembly.Location & """ /post") With {.UseShellExecute = False})
            Assert.True(run.WaitForExit(60000), "ComprasPOST /post did not end")
            ' Starting the window writes this shortcut when its folder exists, as the shortcut
            ' test shows. Its absence shows the /post run ended after sending instead of going on
            ' to open the window.
            Assert.False(File.Exists(shortcuts & "/Compras_POST.lnk"), "a scheduled run goes on after sending")
        Finally
            ' Settings are restored or removed, and the shortcut folder is deleted only if this
            ' test created it.
            If saved Is Nothing Then File.Delete(cfg & "settings.ini") Else File.WriteAllText(cfg & "settings.ini", saved)
            If Not existed Then Directory.Delete(shortcuts, True)
        End Try
        ' All three of today's compras went out in a single posted file.
        Assert.Equal(3, JObject.Parse(File.ReadAllText(servers.Posted().Except(before).Single()))("compras").Count)
        Assert.Equal(7L, Scalar("SELECT lastCon FROM lastRun", db))
    End Sub

End Class
