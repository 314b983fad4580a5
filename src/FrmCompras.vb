' Drives a form that sends the day's purchase data to a web API, either on demand or from a
' Windows scheduled task. On load it reads the INI settings into the text boxes. When the program
' is launched with an argument starting with "/p", which is what the registered task passes, it
' sends once and exits. SendFile asks OpeCompras for today's purchases, writes the raw and the
' outgoing JSON under mPathAppDocs Data, POSTs the outgoing part and, on success, stores each
' invoice in SQLite through SaveLastComp. Manual sends go through the BackgroundWorker, and all
' status text reaches TxbTask through thread-marshaling helpers.
Imports SierraApiPdv
Imports MadMilkman.Ini
Imports Newtonsoft.Json
Imports System
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Reflection
Imports System.Text
Imports System.Threading.Tasks
Imports System.Data.Sql
Imports System.Data.SQLite
Imports System.IO
Public Class FrmCompras
    ''' <summary>
    ''' Task Scheduler connection shared by listing, registering and opening the scheduler console.
    ''' </summary>
    Dim ts As New Microsoft.Win32.TaskScheduler.TaskService
    ''' <summary>
    ''' Create_task registers under this name and List_task searches for it, so both always refer to
    ''' the same task.
    ''' </summary>
    Dim strNombreTarea As String = "ComprasPOST"
    Dim taskStartTime As Date


    Private Sub FrmCompras_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim myStr As String = String.Empty
        Dim str As String = String.Empty
        ' Default repeat interval in minutes, read by Create_task.
        NUpDw.Value = 10

        TxbTaskClear()
        ' The text boxes are filled and the task is looked up only when the INI read succeeds; the
        ' shortcut step below runs either way.
        If ReadIniFile(mPathINIFile) Then
            myStr = DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") & " - " & "Datos leidos correctamente."

            ' ** Leemos los argumentos que ejecutaron la app
            ' ** para ver si debe tomar el paso del tiempo de la tarea automatica
            For i As Integer = 0 To Environment.GetCommandLineArgs.Count - 1
                ' Create_task registers the argument "/post", which matches this prefix, so a
                ' scheduled run sends once and quits before any settings are shown.
                If Environment.GetCommandLineArgs(i).StartsWith("/p") Then
                    SendFile()
                    Application.Exit()
                    Exit Sub
                End If
            Next i

            ' ** asignamos los valores a los txbs y luego hacemos los cambios si fuese necesario
            TxbAño.Text = DateTime.Now.Year.ToString()
            TxbSucursal.Text = mStrEstablecimiento
            TxbSvrSql.Text = mStrOpeSvrSQL
            TxbUri.Text = mStrUriCompras
            TxbToken.Text = mStrTokenCompras
            TxbSvrLic.Text = mStrOpeLic
            ' ** Verificamos si la tarea existe ** '
            str = List_task()
        End If


        ' ** Creamos el Shortcut desde ** '
        Dim name As String = Assembly.GetExecutingAssembly.Location
        ' GetPathRoot reduces the system directory to its drive root, so a system under C:\Windows
        ' puts the shortcut in C:\SierraWebApi\, pointing at this executable with no arguments.
        If (Not File.Exists(Path.GetPathRoot(Environment.SystemDirectory & Path.DirectorySeparatorChar) & "SierraWebApi\Compras_POST.lnk")) Then
            CreateShortCut(name, Path.GetPathRoot(Environment.SystemDirectory & Path.DirectorySeparatorChar) & "SierraWebApi\", "Compras_POST")
        End If

        ' If the INI read failed, both parts are empty and only the line break and timestamp are
        ' shown.
        AddToTxbTask(myStr & vbNewLine & str)
    End Sub
    ''' <summary>
    ''' Scans only the root task folder. A match stops the loop and reports the first trigger's
    ''' text, while each non-matching task sets the not-found message. An empty folder returns an
    ''' empty string, and a scheduler error is returned as its message instead of being thrown.
    ''' </summary>
    Public Function List_task() As String
        Dim str As String = String.Empty
        Try
            For Each t As Microsoft.Win32.TaskScheduler.Task In ts.GetFolder("\").Tasks
                If t.Name = strNombreTarea Then
                    str = "Datos de tarea programada: (" & " " & t.Definition.Triggers.Item(0).ToString & " )"
                    Exit For
                Else
                    str = "Datos de tarea programada: ( No se encuentra tarea programada )"
                End If
            Next

        Catch ex As Exception
            str = ex.Message
        End Try
        ' ** Retornamos el nombre de la tarea ** '
        Return str
    End Function
    ''' <summary>
    ''' Builds one time trigger from NUpDw. With 10, the first run is ten minutes from now and it
    ''' then repeats every ten minutes. Errors are shown in a message box instead of propagating, so
    ''' the caller's List_task still runs.
    ''' </summary>
    Public Sub Create_task()
        Try
            Dim minutes_between As Integer = CInt(NUpDw.Value)
            taskStartTime = DateTime.Now.AddMinutes(minutes_between)
            Dim td As Microsoft.Win32.TaskScheduler.TaskDefinition = ts.NewTask
            Dim name As String = Assembly.GetExecutingAssembly.Location

            td.RegistrationInfo.Description = "Generacion y envio de tickets."
            Dim Timetrigger As New Microsoft.Win32.TaskScheduler.TimeTrigger With {
                .Enabled = True,
                .StartBoundary = DateTime.Now.AddMinutes(minutes_between)
            }
            With Timetrigger
                .Repetition.Interval = TimeSpan.FromMinutes(minutes_between)
            End With

            td.Triggers.Add(Timetrigger)

            ' ** en lugar de enviar el archivo por "/c" pasamos el argumento "/p" que es el
            ' ** comando para enviar el archivo despues de generarlo
            td.Actions.Add(New Microsoft.Win32.TaskScheduler.ExecAction(name, "/post", CurDir()))

            td.Settings.Enabled = True
            td.Settings.WakeToRun = True
            ' A zero TimeSpan is how the Task Scheduler expresses no run-time limit, so a slow
            ' send is not cut off.
            td.Settings.ExecutionTimeLimit = New System.TimeSpan()
            td.Settings.StartWhenAvailable = True
            td.Settings.AllowDemandStart = True
            ' Highest run level lets the task run elevated when the registering account has those
            ' rights.
            td.Principal.RunLevel = Microsoft.Win32.TaskScheduler.TaskRunLevel.Highest

            ts.RootFolder.RegisterTaskDefinition(strNombreTarea, td)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub BtnCrear_Click(sender As Object, e As EventArgs) Handles BtnCrear.Click
        TxbTaskClear()
        Create_task()
        ' Reading the task back shows the trigger exactly as the scheduler stored it.
        AddToTxbTask(List_task)
    End Sub

    Private Sub Label29_DoubleClick(sender As Object, e As EventArgs) Handles Label29.DoubleClick
        ' Double-clicking the label opens the Windows Task Scheduler console, where the task can
        ' be inspected.
        ts.StartSystemTaskSchedulerManager()
    End Sub

    Private Sub BtnSend_Click(sender As Object, e As EventArgs) Handles BtnSend.Click
        ' ** Ejecutamos al Worker
        If Not BGWCompras.IsBusy Then
            ' A click made while a send is still running is dropped rather than queued.
            BGWCompras.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' Runs on the UI thread when started with /p and on the worker thread for manual sends, which
    ''' is why its output goes through TxbTaskClear and AddToTxbTask. Handled failures are logged at
    ''' level 2 between Error Start and Error End markers instead of being thrown.
    ''' </summary>
    Public Sub SendFile()
        Dim strStatus As String

        Dim filePath As String = mPathAppDocs & "Data\compras.json"

        TxbTaskClear()

        ' The generator returns a JSON string, and its status field, not an exception, reports
        ' whether generation worked.
        Dim strComprasInternal As String = New SierraApiPdv.OpeCompras().GenerateCompras("today")

        Dim ComprasInternal As PdvOrders_Structures.ComprasInternal
        ' ** Grabamos el archivo comprasInternal.json ** '
        Try
            Dim objEncoding = New UTF8Encoding(False)
            ' The raw generator output is saved as is; a failed write is only logged and the send
            ' continues.
            Using file As StreamWriter = New StreamWriter(mPathAppDocs & "Data\comprasInternal.json", False, encoding:=objEncoding)
                ' ** Grabamos el archivo data ** '
                file.Write(strComprasInternal)
            End Using
        Catch ex As Exception
            WriteActivityLog("No se puede grabar archivo comprasInternal.json" & " - " & ex.Message, 2)
        End Try

        ComprasInternal = JsonConvert.DeserializeObject(Of PdvOrders_Structures.ComprasInternal)(strComprasInternal)
        ' ** Si el status del resultado es true procedemos a subir el archivo **'
        If ComprasInternal.status = "200" Then
            ' ** Creamos la carpeta docs ** '
            Dim NewFolder As String = mPathAppDocs & "Data"
            ' CreateDirectory does nothing when the folder already exists.
            Directory.CreateDirectory(NewFolder)

            Try
                ' Only the comprasResponse part is serialized and sent; status and lastRun stay
                ' local.
                Dim strComprasSend As String = JsonConvert.SerializeObject(ComprasInternal.comprasResponse, Formatting.Indented)
                Try
                    Dim objEncoding = New UTF8Encoding(False)
                    Using file As StreamWriter = New StreamWriter(filePath, False, encoding:=objEncoding)
                        ' ** Grabamos el archivo data ** '
                        file.Write(strComprasSend)
                    End Using
                Catch ex As Exception
                    WriteActivityLog("No se puede grabar archivo compras.json" & " - " & ex.Message, 2)
                End Try

                ' A lastCount of zero means there is nothing new, so compras.json is still written
                ' but no request is made.
                If ComprasInternal.lastRun.lastCount > 0 Then
                    Dim length As Integer = strComprasSend.Length
                    Using jsonContent As New StringContent(strComprasSend, Encoding.UTF8, "application/json")
                        Using client = New HttpClient()
                            client.DefaultRequestHeaders.Accept.Clear()
                            client.DefaultRequestHeaders.Accept.Add(
                                New MediaTypeWithQualityHeaderValue("application/json"))
                            ' 160 seconds, above HttpClient's default of 100.
                            client.Timeout = New TimeSpan(0, 0, 160)

                            'http://127.0.0.1/sierrawebapi/api/v1/cfdis3/X-API-KEY/token_sample
                            If mBolTokenMandala Then mStrUriCompras = mStrUriCompras.TrimEnd("/"c) & "/X-API-KEY/" & mStrTokenCompras

                            ' When the token flag is set, the key has just been added as a path
                            ' segment, so a base ending in "/compras/" becomes
                            ' ".../compras/X-API-KEY/" followed by the token. An invalid URI
                            ' throws here and is caught by the outer handler.
                            Dim uri As New Uri(mStrUriCompras)
                            Dim response As HttpResponseMessage = Nothing
                            Dim result As String

                            ' ** Enviamos el archivo ** '
                            response = client.PostAsync(uri, jsonContent).Result

                            ' The Result call above blocks this thread until the POST finishes or
                            ' the timeout expires; a timeout surfaces as an exception caught
                            ' below.
                            If (response.IsSuccessStatusCode) Then
                                ' ** si todo va bien ** '
                                result = response.Content.ReadAsStringAsync().Result
                                strStatus = "POSTED " & filePath & ", " & length.ToString & " bytes. " & vbNewLine & result
                                ' Invoices are written to SQLite only after a successful response,
                                ' so a rejected POST leaves the local table unchanged.
                                WriteActivityLog(strStatus, 0)
                                ' ** Grabamos las facturas en SQLITE para uso interno y validaciones ulteriores ** '
                                SaveLastComp(ComprasInternal)
                            Else
                                Dim requestInfo As String = response.RequestMessage.ToString
                                ' The request text includes the URI, so the token is masked before
                                ' logging. An empty token is skipped because String.Replace
                                ' rejects an empty search string.
                                If Not String.IsNullOrEmpty(mStrTokenCompras) Then requestInfo = requestInfo.Replace(mStrTokenCompras, "***")
                                strStatus = "Error POSTING file: " & filePath & " - " & response.StatusCode.ToString & " - " & requestInfo
                                WriteActivityLog("Error Start!!", 2)
                                WriteActivityLog(strStatus, 2)
                                WriteActivityLog("Error End!!", 2)
                            End If
                            response.Dispose()
                        End Using
                    End Using
                Else
                    strStatus = "No hay nuevas compras!"
                    WriteActivityLog(strStatus, 0)
                End If

            Catch ex As Exception
                strStatus = "Error: " & ex.Message
                WriteActivityLog("Error Start!!", 2)
                WriteActivityLog(strStatus, 2)
                WriteActivityLog("Error End!!", 2)
            End Try
        Else
            strStatus = "Error Generating file: " & filePath & " - " & ComprasInternal.status & " - " & ComprasInternal.msg
            WriteActivityLog("Error Start!!", 2)
            WriteActivityLog(strStatus, 2)
            WriteActivityLog("Error End!!", 2)
        End If
        ' Only this final status stays visible, because AddToTxbTask replaces the box's text.
        AddToTxbTask(strStatus)
        ' ** salimos del proceso segun el modo de ejecucion añ programador de tareas
        mTicketDate = False
    End Sub

    ''' <summary>
    ''' Copies the trimmed text boxes into the shared settings, writes the INI and reads it back, so
    ''' the globals end up holding what the file now contains. It reads the text boxes directly, so
    ''' it must run on the UI thread, which the worker's Invoke ensures.
    ''' </summary>
    Public Sub SaveIni()
        TxbTaskClear()

        mStrEstablecimiento = TxbSucursal.Text.Trim
        mStrOpeSvrSQL = TxbSvrSql.Text.Trim
        mStrUriCompras = TxbUri.Text.Trim
        mStrTokenCompras = TxbToken.Text.Trim
        mStrOpeLic = TxbSvrLic.Text.Trim

        Dim myStr As String = String.Empty
        Dim str As String = String.Empty

        If (SaveIniFile(mPathINIFile)) Then
            myStr = DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") & " - " & "Datos grabados correctamente."
        End If
        If ReadIniFile(mPathINIFile) Then
            str = DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") & " - " & "Datos leidos correctamente."
        End If
        ' An empty half means that step returned False.
        AddToTxbTask(myStr & vbNewLine & str)
    End Sub

    Private Sub BtnSave_Click(sender As Object, e As EventArgs) Handles BtnSave.Click
        SaveIni()
    End Sub

#Region "SQLITE"
    ''' <summary>
    ''' Inserts one compras row per invoice, all tagged with the response's sucursal, and reuses a
    ''' single command whose parameters are rebuilt for each row. No transaction is opened, so each
    ''' insert commits on its own and rows written before an error stay. SaveLastRun runs only when
    ''' every insert succeeded, while the count and time log runs even after an error and shows how
    ''' many rows got in.
    ''' </summary>
    Public Sub SaveLastComp(compInt As PdvOrders_Structures.ComprasInternal)
        Dim myProcChron As Stopwatch = New Stopwatch()
        Dim nCount As Integer

        With compInt
            Try
                Dim lastRunData As PdvOrders_Structures.lastRun_Data = .lastRun
                Dim sucursal As String = .comprasResponse.sucursal
                Dim facturas As List(Of PdvOrders_Structures.facturaData) = .facturas
                Dim sqlquery As String = "INSERT INTO compras" & vbCrLf &
                                         "(sucursal, factura, fecha, subTotal, iva, total) VALUES (@sucursal, @factura, @fecha, @subTotal, @iva, @total);"
                nCount = 0
                myProcChron.Start()

                Using cnInsert As SQLiteConnection = New SQLiteConnection(mStrSQLiteConnString)
                    Using command As SQLiteCommand = New SQLiteCommand(sqlquery, cnInsert)
                        command.CommandType = CommandType.Text
                        cnInsert.Open()
                        prepareConnectionForBulkInsert(cnInsert)
                        For Each item As PdvOrders_Structures.facturaData In facturas
                            command.Parameters.Clear()
                            command.Parameters.Add("@sucursal", DbType.String)
                            command.Parameters.Item("@sucursal").Value = sucursal
                            command.Parameters.Add("@factura", DbType.String)
                            command.Parameters.Item("@factura").Value = item.folio
                            command.Parameters.Add("@fecha", DbType.String)
                            command.Parameters.Item("@fecha").Value = item.fecha
                            command.Parameters.Add("@subTotal", DbType.Decimal)
                            command.Parameters.Item("@subTotal").Value = item.subtotal
                            command.Parameters.Add("@iva", DbType.Decimal)
                            command.Parameters.Item("@iva").Value = item.iva
                            command.Parameters.Add("@total", DbType.Decimal)
                            command.Parameters.Item("@total").Value = item.total
                            command.ExecuteNonQuery()
                            nCount = nCount + 1
                        Next
                        cnInsert.Close()
                    End Using
                End Using
                myProcChron.Stop()
                ' ** Grabamos los datos del ultimo reporte ** '
                SaveLastRun(lastRunData)
            Catch ex As Exception
                WriteActivityLog("Error Start!!", 2)
                WriteActivityLog("Guardando facturas" & " - " & ex.Message, 2)
                WriteActivityLog("Error End!!", 2)
            End Try
            ' ElapsedMilliseconds / 1000 is floating division in VB, so 1500 ms logs as 1.5.
            WriteActivityLog("Compras, Registros: " & nCount & ", Tiempo: " & myProcChron.ElapsedMilliseconds / 1000, 0)

        End With
    End Sub
    Private Sub prepareConnectionForBulkInsert(cn As SQLiteConnection)
        Using cmd As New SQLiteCommand("PRAGMA synchronous=OFF", cn) : cmd.ExecuteNonQuery() : End Using
        Using cmd As New SQLiteCommand("PRAGMA count_changes=OFF", cn) : cmd.ExecuteNonQuery() : End Using
        Using cmd As New SQLiteCommand("PRAGMA journal_mode=MEMORY", cn) : cmd.ExecuteNonQuery() : End Using
        Using cmd As New SQLiteCommand("PRAGMA temp_store=MEMORY", cn) : cmd.ExecuteNonQuery() : End Using
    End Sub

#End Region

    Private Sub BGWCompras_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BGWCompras.DoWork
        ' Saving first makes a manual send use the values currently typed in the form. It runs on
        ' the UI thread, which owns the text boxes.
        Invoke(New MethodInvoker(AddressOf SaveIni))
        ' SendFile then runs on this worker thread, so its UI updates depend on the marshaling
        ' helpers below.
        SendFile()
    End Sub

#Region "Metodo para escribir texto de forma segura asincrona"
    'Safely and thread-friendly way to access a UI object Text property
    Public Delegate Sub AddToTxbTaskInvoke(ByVal str As String)
    ''' <summary>
    ''' From another thread it reposts itself to the UI thread with BeginInvoke and returns without
    ''' waiting. On the UI thread it prefixes the time and replaces the text rather than appending.
    ''' Load passes text that is already stamped, so that line shows two times.
    ''' </summary>
    Sub AddToTxbTask(ByVal str As String)
        If (TxbTask.InvokeRequired) Then
            TxbTask.BeginInvoke(New AddToTxbTaskInvoke(AddressOf AddToTxbTask), New Object() {str})
        Else
            str = DateTime.Now.ToString("HH:mm:ss") & " - " & str
            TxbTask.Text = str
        End If
    End Sub
    'Safely and thread-friendly way to clear a UI object Text property
    Public Delegate Sub TxbTaskClearInvoke()
    ''' <summary>
    ''' Uses the same pattern. Both helpers post through the same control, so a clear queued before
    ''' a message is carried out before it.
    ''' </summary>
    Sub TxbTaskClear()
        If (TxbTask.InvokeRequired) Then
            TxbTask.BeginInvoke(New TxbTaskClearInvoke(AddressOf TxbTaskClear))
        Else
            TxbTask.Clear()
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Creates the .lnk through the late-bound WScript.Shell COM object, so the member calls below
    ''' are resolved only at run time. Any failure returns False, and Load ignores that result.
    ''' </summary>
    Function CreateShortCut(ByVal TargetName As String, ByVal ShortCutPath As String, ByVal ShortCutName As String) As Boolean
        Try
            Dim oShellLink As Object
            oShellLink = CreateObject("WScript.Shell").CreateShortcut(ShortCutPath & ShortCutName & ".lnk")

            oShellLink.WorkingDirectory = Path.GetDirectoryName(TargetName)
            oShellLink.TargetPath = TargetName
            ' ", 0" selects the first icon in the executable.
            oShellLink.IconLocation = TargetName & ", 0"
            ' 1 opens the program in a normal window.
            oShellLink.WindowStyle = 1
            oShellLink.Save()
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' Times 1,000,000 inserts (n = 0 to 999999) into the compras table that SaveLastComp fills,
        ' all in one transaction, which is rolled back so that no test row stays.
        Using conn As SQLiteConnection = New SQLiteConnection(mStrSQLiteConnString)
            Using cmd As SQLiteCommand = New SQLiteCommand(conn)
                conn.Open()
                Dim sw As Stopwatch = New Stopwatch()
                sw.Start()
                ' With one transaction there is a single commit point for the whole loop instead
                ' of one per insert.
                Using trans As SQLiteTransaction = conn.BeginTransaction()
                    Dim n As Integer
                    For n = 0 To 999999
                        cmd.CommandText = "INSERT INTO compras (sucursal, factura, fecha, subTotal, iva, total) VALUES (@sucursal, @factura, @fecha, @subTotal, @iva, @total);"
                        cmd.Parameters.Clear()
                        cmd.Parameters.Add("@sucursal", DbType.String)
                        ' Every column gets the loop counter, so row n holds n throughout.
                        cmd.Parameters.Item("@sucursal").Value = n
                        cmd.Parameters.Add("@factura", DbType.String)
                        cmd.Parameters.Item("@factura").Value = n
                        cmd.Parameters.Add("@fecha", DbType.String)
                        cmd.Parameters.Item("@fecha").Value = n
                        cmd.Parameters.Add("@subTotal", DbType.Decimal)
                        cmd.Parameters.Item("@subTotal").Value = n
                        cmd.Parameters.Add("@iva", DbType.Decimal)
                        cmd.Parameters.Item("@iva").Value = n
                        cmd.Parameters.Add("@total", DbType.Decimal)
                        cmd.Parameters.Item("@total").Value = n
                        cmd.ExecuteNonQuery()
                    Next
                    trans.Rollback()
                End Using
                ' Elapsed is read after the rollback, so the time includes undoing the inserts.
                Console.WriteLine("{0} seconds with one transaction.", sw.Elapsed.TotalSeconds)
                conn.Close()
            End Using
        End Using
    End Sub
End Class
