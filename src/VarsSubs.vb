' Holds the process-wide settings and helpers that the rest of the program reads through module
' globals. ReadIniFile loads the INI file, writing a default one first if none exists. It fills
' the globals, rebuilds the SQL Server and SQLite connection strings, then calls Create_DB so the
' local SQLite store exists. Later code extracts archives with _7zUn7z, attaches or drops SQL
' Server databases, and keeps the single lastRun row with ReadLastRun and SaveLastRun. Each of
' these uses the paths and connection strings that ReadIniFile set, so it must run first, and most
' failures end up in WriteActivityLog.
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Data.SQLite

Module VarsSubs
    Public mDllStatus As String = String.Empty
    Public mDllMsg As String = String.Empty

    ''' <summary>
    ''' Root of the drive that holds the system directory plus a fixed folder; for example a system
    ''' directory of C:\Windows\System32 gives C:\ as the root. The separator is appended so the
    ''' argument always ends as a directory path.
    ''' </summary>
    Public mPathDocs As String = IO.Path.GetPathRoot(Environment.SystemDirectory & IO.Path.DirectorySeparatorChar) + "SierraDocs\"
    Public mPathAppDocs As String = mPathDocs + "WebApi_App_Pdv\"
    Public mPathINIFile As String = mPathAppDocs + "Cfg\settings.ini"
    ''' <summary>
    ''' Default location of the SQLite store; ReadIniFile may replace it with the
    ''' Compras/SQLiteDBFile value.
    ''' </summary>
    Public mPathDBFile As String = mPathAppDocs + "Cfg\ComprasPOST.db"
    ''' <summary>
    ''' Inserted into every log file name built by WriteActivityLog.
    ''' </summary>
    Public mStrLogSuffix As String = "_App_Pdv"

    ''' <summary>
    ''' SQL login used in every SQL Server connection string built in this module.
    ''' </summary>
    Public mStrSQLUser As String = "sa"
    Public mStrSQLPassword As String = "YOUR_SQL_PASSWORD"
    Public mStrPdvSvrSQL As String
    Public mStrOpeSvrSQL As String
    Public mStrOpeLic As String
    ''' <summary>
    ''' Shared query text; ReadLastRun overwrites it on each call.
    ''' </summary>
    Public strSQLQuery As String

    Public mBolApi As Boolean = False
    Public mStrBDPdvConn As String
    Public mStrBDOpeConn As String
    ''' <summary>
    ''' Built once from the initial mPathDBFile, which works only because field initializers run in
    ''' declaration order. New=False stops the provider from creating a file, which is why Create_DB
    ''' creates it explicitly. ReadIniFile rebuilds this after it reads a new path.
    ''' </summary>
    Public mStrSQLiteConnString As String = "Data Source=" + mPathDBFile + ";Version=3;New=False;Compress=True;"
    Public mStrReservacionPlu As String
    ''' <summary>
    ''' Filled outside the code shown here; ReadIniFile skips the INI section of the same name.
    ''' </summary>
    Public dictClasificacion As New Dictionary(Of String, String)
    Public mBolClas As Boolean
    ''' <summary>
    ''' Replaced as a whole by ReadIniFile whenever the INI has a Tarjetas section; keys are kept
    ''' exactly as written in the file.
    ''' </summary>
    Public dictTarjetas As New Dictionary(Of String, String)
    Public dictTerminales As New Dictionary(Of String, String)
    Public dictPagos As New Dictionary(Of String, String)
    Public mStrEstablecimiento As String
    Public mStrVecSup As String
    Public dictTContenido As New SortedDictionary(Of String, Decimal)
    Public mStrTokenTickets As String
    Public mStrUriTickets As String
    Public mStrTokenCompras As String
    Public mStrUriCompras As String
    Public mPathMVCFiles As String


    ''' <summary>
    ''' Standard output and standard error text of the last extraction run, plus its exit code, all
    ''' set by _7zUn7z.
    ''' </summary>
    Public mStr7zMsg As String
    Public mStr7zMsgError As String
    Public mExitCode As Integer
    Public mDate As String
    Public mCancelDate As Boolean
    Public mTicketDate As Boolean
    Public mBolTokenMandala As Boolean = True


    ''' <summary>
    ''' Shared tables for callers to fill; nothing in this module reads them.
    ''' </summary>
    Public dtOpeDoc As New DataTable
    Public dtOpeMov As New DataTable

    Public Declare Auto Function GetPrivateProfileStringW Lib "kernel32" (ByVal lpAppName As String,
        ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As StringBuilder,
        ByVal nSize As Int32, ByVal lpFileName As String) As Int32

    ''' <summary>
    ''' Win32 call that copies a key's value into the buffer, or the given default when the key is
    ''' missing, cut off at nSize characters. Only the _Old routines use it and the next
    ''' declaration.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="GetPrivateProfileString", SetLastError:=True)>
    Public Function GetPrivateProfileString(ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, _
     ByVal lpReturnedString As System.Text.StringBuilder, _
     ByVal nSize As Integer, _
     ByVal lpFileName As String) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="WritePrivateProfileString", SetLastError:=True)>
    Public Function WritePrivateProfileString _
       (ByVal lpAppName As String, _
        ByVal lpKeyName As String, _
        ByVal lpString As String, ByVal lpFileName As String) As Boolean
    End Function

    ''' <summary>
    ''' Older reader that pulls three keys through the Win32 profile API and builds only the
    ''' point-of-sale connection string. When the file is missing, it writes the Win32-style
    ''' defaults and then hands off to ReadIniFile. On any exception it sets mDllMsg, logs to the
    ''' error log and returns False.
    ''' </summary>
    Public Function ReadIniFile_Old() As Boolean
        Try
            IO.Directory.CreateDirectory(mPathAppDocs + "Cfg")
            If IO.File.Exists(mPathINIFile) Then
                Dim buffer As New StringBuilder(500)
                ' The same buffer serves every read; each call overwrites its contents, so each
                ' value is copied out straight away.
                GetPrivateProfileString("SierraPdvApi", "BDPdv_SQLServer", "", buffer, buffer.Capacity, mPathINIFile)
                mStrPdvSvrSQL = buffer.ToString
                GetPrivateProfileString("SierraPdvApi", "Reservacion_Plu", "", buffer, buffer.Capacity, mPathINIFile)
                mStrReservacionPlu = buffer.ToString

                GetPrivateProfileString("Auditoria", "Establecimiento", "", buffer, buffer.Capacity, mPathINIFile)
                mStrEstablecimiento = buffer.ToString

                ' SQL authentication against database BDPdv with a 10-second connect timeout.
                mStrBDPdvConn = "Server=" + mStrPdvSvrSQL + ";uid=" + mStrSQLUser + ";pwd=" + mStrSQLPassword + ";database=BDPdv;Connection Timeout=10"
                Return True
            Else
                If CreateIniFile_old(mPathINIFile) Then
                    Return ReadIniFile(mPathINIFile)
                Else
                    Return False
                End If
            End If
        Catch ex As Exception
            mDllMsg = "Error on Ini File."
            WriteActivityLog("Error on Ini File -- " & ex.Message, 2)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the three defaults one key at a time; the API creates the file if needed. The call
    ''' results are not checked, so this returns True.
    ''' </summary>
    Public Function CreateIniFile_old(ByVal stFileName As String) As Boolean
        ' Default server is the local SQLEXPRESS instance on port 1433; a host named POS01 gives
        ' POS01\SQLEXPRESS,1433.
        WritePrivateProfileString("SierraPdvApi", "BDPdv_SQLServer", System.Net.Dns.GetHostName() & "\SQLEXPRESS,1433", stFileName)
        WritePrivateProfileString("SierraPdvApi", "Reservacion_Plu", "11101", stFileName)
        WritePrivateProfileString("Auditoria", "Establecimiento", "01", stFileName)
        Return True
    End Function

    ''' <summary>
    ''' Makes sure the SQLite store exists. It returns True when the file is already there or was
    ''' created with its schema, and False if creation failed (logged). An existing file is not
    ''' inspected, so its schema is assumed to be right.
    ''' </summary>
    Public Function Create_DB() As Boolean
        Dim local_cnxsqlite As New SQLiteConnection
        Dim local_cmdsqlite As New SQLiteCommand

        Create_DB = True
        IO.Directory.CreateDirectory(mPathAppDocs + "Data")

        If Not IO.File.Exists(mPathDBFile) Then

            Try
                ' The file has to exist before opening, because the connection string says
                ' New=False.
                SQLiteConnection.CreateFile(mPathDBFile)
                local_cnxsqlite = New SQLiteConnection With {.ConnectionString = mStrSQLiteConnString}
                local_cnxsqlite.Open()
                local_cmdsqlite.Connection = local_cnxsqlite

                ' lastRun is seeded with exactly one row of zeros and a NULL lastDate; SaveLastRun
                ' updates with no WHERE clause, so it relies on that single row. compras.dateSent
                ' defaults to SQLite's current time, which DATETIME('now') gives in UTC.
                Dim st = "
                    CREATE TABLE IF NOT EXISTS [lastRun] (
                    [id] INTEGER PRIMARY KEY ASC AUTOINCREMENT NOT NULL DEFAULT 1,
                    [lastCon] integer,
                    [lastDate] datetime,
                    [lastCount] integer
                    );

                    INSERT INTO lastRun (lastCon, lastCount) VALUES (0,0);

                    CREATE TABLE IF NOT EXISTS [compras] (
                    [id] INTEGER NOT NULL DEFAULT 1 PRIMARY KEY AUTOINCREMENT,
                    [sucursal] VARCHAR(5) NOT NULL,
                    [factura] VARCHAR(128) NOT NULL,
                    [fecha] DATETIME,
                    [subTotal] DECIMAL,
                    [iva] DECIMAL,
                    [total] DECIMAL,
                    [dateSent] DATETIME NOT NULL DEFAULT (DATETIME('now'))
                    );"

                local_cmdsqlite.CommandText = st
                ' The whole multi-statement script goes through as one command text.
                local_cmdsqlite.ExecuteNonQuery()
                local_cnxsqlite.Close()

            Catch ex As Exception
                WriteActivityLog(ex.Message, 2)
                Return False
            Finally
                ' Runs on both paths; closing an already closed connection does nothing, so the
                ' earlier Close does no harm.
                local_cnxsqlite.Close()
            End Try
        End If


        Return True
    End Function

    ''' <summary>
    ''' Main configuration loader. It has no declared return type, so the Boolean results come back
    ''' as Object. It matches section and key names in lower case, so the case used in the file
    ''' doesn't matter. Any exception returns False without logging. After parsing, it rebuilds all
    ''' three connection strings and then needs Create_DB to succeed.
    ''' </summary>
    Public Function ReadIniFile(ByVal stFileName As String)

        Dim o As MadMilkman.Ini.IniOptions
        Dim c As MadMilkman.Ini.IniFile

        Try

            IO.Directory.CreateDirectory(mPathAppDocs + "Cfg")
            IO.Directory.CreateDirectory(mPathAppDocs + "Data")
            If IO.File.Exists(stFileName) Then

                o = New MadMilkman.Ini.IniOptions
                c = New MadMilkman.Ini.IniFile(o)
                ' The stream is closed as soon as parsing ends, so the file stays free for
                ' SaveIniFile and CreateIniFile.
                Using stream As IO.Stream = IO.File.OpenRead(stFileName)
                    c.Load(stream)
                End Using

                For Each section As MadMilkman.Ini.IniSection In c.Sections
                    ' The Clasificacion section is deliberately passed over here; only the
                    ' Auditoria/Clasificacion flag is read.
                    If section.Name.ToLower <> "clasificacion" Then
                        If section.Name.ToLower = "sierrapdvapi" Then
                            For Each key As MadMilkman.Ini.IniKey In section.Keys
                                ' If a key appears twice in a section, the later occurrence wins,
                                ' since each match simply overwrites the global.
                                If key.Name.ToLower = "bdpdv_sqlserver" Then
                                    mStrPdvSvrSQL = key.Value
                                End If
                                If key.Name.ToLower = "uritickets" Then
                                    mStrUriTickets = key.Value
                                End If
                                If key.Name.ToLower = "tokentickets" Then
                                    mStrTokenTickets = key.Value
                                End If
                                If key.Name.ToLower = "uricompras" Then
                                    mStrUriCompras = key.Value
                                End If
                                If key.Name.ToLower = "tokencompras" Then
                                    mStrTokenCompras = key.Value
                                End If
                            Next


                            ' Second pass for the generic Uri/Token names. It fills the ticket
                            ' settings only when the specific UriTickets/TokenTickets keys left
                            ' them empty, so those keys win wherever they appear in the file.
                            For Each key As MadMilkman.Ini.IniKey In section.Keys
                                If String.IsNullOrEmpty(mStrUriTickets) AndAlso key.Name.ToLower = "uri" Then
                                    mStrUriTickets = key.Value
                                End If
                                If String.IsNullOrEmpty(mStrTokenTickets) AndAlso key.Name.ToLower = "token" Then
                                    mStrTokenTickets = key.Value
                                End If
                            Next
                        End If

                        If section.Name.ToLower = "auditoria" Then
                            For Each key As MadMilkman.Ini.IniKey In section.Keys
                                If key.Name.ToLower = "establecimiento" Then
                                    mStrEstablecimiento = key.Value
                                End If
                                If key.Name.ToLower = "clasificacion" Then
                                    ' CBool accepts True/False text or a number (0 gives False).
                                    ' Any other text throws, which makes the whole read return
                                    ' False.
                                    mBolClas = CBool(key.Value)
                                End If
                            Next
                        End If

                        If section.Name.ToLower = "tarjetas" Then
                            ' A fresh dictionary, so entries from an earlier load don't linger.
                            ' With duplicate key names, the last value wins through the indexer.
                            dictTarjetas = New Dictionary(Of String, String)
                            For Each key As MadMilkman.Ini.IniKey In section.Keys
                                dictTarjetas(key.Name) = key.Value
                            Next
                        End If

                        If section.Name.ToLower = "pagos" Then
                            dictPagos = New Dictionary(Of String, String)
                            For Each key As MadMilkman.Ini.IniKey In section.Keys
                                dictPagos(key.Name) = key.Value
                            Next
                        End If

                        If section.Name.ToLower = "compras" Then
                            For Each key As MadMilkman.Ini.IniKey In section.Keys
                                If key.Name.ToLower = "bdope_sqlserver" Then
                                    mStrOpeSvrSQL = key.Value
                                End If
                                If key.Name.ToLower = "bdope_sqlserver_lic" Then
                                    mStrOpeLic = key.Value
                                End If
                                If key.Name.ToLower = "sqlitedbfile" Then
                                    ' Changing this path also moves the SQLite store, because the
                                    ' connection string is rebuilt below before Create_DB runs.
                                    mPathDBFile = key.Value
                                End If
                            Next
                        End If
                    End If
                Next

                mStrBDPdvConn = "Server=" + mStrPdvSvrSQL + ";uid=" + mStrSQLUser + ";pwd=" + mStrSQLPassword + ";database=BDPdv;Connection Timeout=10"
                ' The operations database name joins the license and the current year: license
                ' 000999 in year Y gives BDOpe_000999_Y. The year is taken only when the file is
                ' read.
                mStrBDOpeConn = "Server=" + mStrOpeSvrSQL + ";uid=" + mStrSQLUser + ";pwd=" + mStrSQLPassword + ";database=BDOpe_" + mStrOpeLic + "_" + DateTime.Now.Year.ToString + ";Connection Timeout=10"
                mStrSQLiteConnString = "Data Source=" + mPathDBFile + ";Version=3;New=False;Compress=True;"
            Else
                ' After writing the defaults, it reads them back through a nested call, which also
                ' runs Create_DB. This outer call's result then comes from its own Create_DB run,
                ' which finds the file already present.
                If CreateIniFile(stFileName) Then
                    ReadIniFile(stFileName)
                Else
                    Return False
                End If
            End If
            If Not Create_DB() Then Return False
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a complete default INI in memory and saves it, replacing any file at that path.
    ''' Returns False on any exception, without logging. The Compras section records the current
    ''' mPathDBFile, so the next read keeps the same SQLite location.
    ''' </summary>
    Public Function CreateIniFile(ByVal stFileName As String) As Boolean
        Dim c As MadMilkman.Ini.IniFile
        Dim s As MadMilkman.Ini.IniSection
        Dim k As MadMilkman.Ini.IniKey

        CreateIniFile = False
        Try
            c = New MadMilkman.Ini.IniFile

            s = c.Sections.Add("SierraPdvApi")
            k = s.Keys.Add("BDPdv_SQLServer", System.Net.Dns.GetHostName() & "\SQLEXPRESS,1433")
            k = s.Keys.Add("UriTickets", "https://compras.example/proyecto-x/api/captura_tickets/")
            k = s.Keys.Add("TokenTickets", "YOUR_API_TOKEN")
            k = s.Keys.Add("UriCompras", "https://compras.example/proyecto-x/api/captura_compras/")
            k = s.Keys.Add("TokenCompras", "YOUR_API_TOKEN")

            s = c.Sections.Add("Auditoria")
            k = s.Keys.Add("Establecimiento", "001")
            ' The Boolean is stored as text (False), which CBool in ReadIniFile turns back into
            ' False.
            k = s.Keys.Add("Clasificacion", False)

            s = c.Sections.Add("Clasificacion")
            ' Sample classification lists; ReadIniFile never reads this section.
            k = s.Keys.Add("bebidas", "1,2,3")
            k = s.Keys.Add("alimentos", "4,5")
            k = s.Keys.Add("otros", "6,7,8")

            s = c.Sections.Add("Tarjetas")
            k = s.Keys.Add("credito", "92102")
            k = s.Keys.Add("debito", "92101")
            k = s.Keys.Add("amex", "92104")

            s = c.Sections.Add("Compras")
            k = s.Keys.Add("BDOpe_SQLServer", System.Net.Dns.GetHostName() & "\SQLEXPRESS,1433")
            k = s.Keys.Add("BDOpe_SQLServer_Lic", "000999")
            k = s.Keys.Add("SQLiteDBFile", mPathDBFile)
            c.Save(stFileName)
            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the current globals back into an existing INI file. Keys that already exist are
    ''' updated and missing keys or sections are added. Tarjetas, Pagos, Clasificacion and the
    ''' Auditoria Clasificacion flag are not touched, so they stay as loaded. A missing file makes
    ''' Load throw, which is logged and returns False.
    ''' </summary>
    Public Function SaveIniFile(ByVal stFileName As String) As Boolean
        Dim c As MadMilkman.Ini.IniFile
        Dim s As MadMilkman.Ini.IniSection

        Try

            ' Empty strings are stored instead of Nothing, and the globals themselves are left as
            ' empty strings after a save.
            If IsNothing(mStrPdvSvrSQL) Then mStrPdvSvrSQL = ""
            If IsNothing(mStrUriTickets) Then mStrUriTickets = ""
            If IsNothing(mStrTokenTickets) Then mStrTokenTickets = ""
            If IsNothing(mStrUriCompras) Then mStrUriCompras = ""
            If IsNothing(mStrTokenCompras) Then mStrTokenCompras = ""
            If IsNothing(mStrEstablecimiento) Then mStrEstablecimiento = ""
            If IsNothing(mStrOpeSvrSQL) Then mStrOpeSvrSQL = ""
            If IsNothing(mStrOpeLic) Then mStrOpeLic = ""
            If IsNothing(mPathDBFile) Then mPathDBFile = ""

            c = New MadMilkman.Ini.IniFile
            c.Load(stFileName)

            ' The section is created first, so the Item lookup below always finds it.
            If Not c.Sections.Contains("SierraPdvApi") Then c.Sections.Add("SierraPdvApi")
            s = c.Sections.Item("SierraPdvApi")
            If s.Keys.Contains("BDPdv_SQLServer") Then
                c.Sections.Item("SierraPdvApi").Keys.Item("BDPdv_SQLServer").Value = mStrPdvSvrSQL
            Else
                s.Keys.Add("BDPdv_SQLServer", mStrPdvSvrSQL)
            End If
            If s.Keys.Contains("UriTickets") Then
                c.Sections.Item("SierraPdvApi").Keys.Item("UriTickets").Value = mStrUriTickets
            Else
                s.Keys.Add("UriTickets", mStrUriTickets)
            End If
            If s.Keys.Contains("TokenTickets") Then
                c.Sections.Item("SierraPdvApi").Keys.Item("TokenTickets").Value = mStrTokenTickets
            Else
                s.Keys.Add("TokenTickets", mStrTokenTickets)
            End If
            If s.Keys.Contains("UriCompras") Then
                c.Sections.Item("SierraPdvApi").Keys.Item("UriCompras").Value = mStrUriCompras
            Else
                s.Keys.Add("UriCompras", mStrUriCompras)
            End If
            If s.Keys.Contains("TokenCompras") Then
                c.Sections.Item("SierraPdvApi").Keys.Item("TokenCompras").Value = mStrTokenCompras
            Else
                s.Keys.Add("TokenCompras", mStrTokenCompras)
            End If

            If Not c.Sections.Contains("Auditoria") Then c.Sections.Add("Auditoria")
            s = c.Sections.Item("Auditoria")
            If s.Keys.Contains("Establecimiento") Then
                c.Sections.Item("Auditoria").Keys.Item("Establecimiento").Value = mStrEstablecimiento
            Else
                s.Keys.Add("Establecimiento", mStrEstablecimiento)
            End If

            If Not c.Sections.Contains("Compras") Then c.Sections.Add("Compras")
            s = c.Sections.Item("Compras")
            If s.Keys.Contains("BDOpe_SQLServer") Then
                c.Sections.Item("Compras").Keys.Item("BDOpe_SQLServer").Value = mStrOpeSvrSQL
            Else
                s.Keys.Add("BDOpe_SQLServer", mStrOpeSvrSQL)
            End If
            If s.Keys.Contains("BDOpe_SQLServer_Lic") Then
                c.Sections.Item("Compras").Keys.Item("BDOpe_SQLServer_Lic").Value = mStrOpeLic
            Else
                s.Keys.Add("BDOpe_SQLServer_Lic", mStrOpeLic)
            End If
            If s.Keys.Contains("SQLiteDBFile") Then
                c.Sections.Item("Compras").Keys.Item("SQLiteDBFile").Value = mPathDBFile
            Else
                s.Keys.Add("SQLiteDBFile", mPathDBFile)
            End If

            c.Save(stFileName)
            Return True
        Catch ex As Exception
            WriteActivityLog(ex.Message, 2)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Appends one timestamped line to a log file picked by level: 0 activity, 1 general, 2 error,
    ''' 3 debug, and any other value activity. The format is yyyy/MM/dd HH:mm:ss:ffff with four
    ''' fractional-second digits. Every exception is swallowed, so a logging failure never reaches
    ''' the caller.
    ''' </summary>
    Public Sub WriteActivityLog(ByVal st As String, Optional ByVal intL As Integer = 0)
        Try
            IO.Directory.CreateDirectory(mPathAppDocs + "Logs")
            Dim t As String
            t = DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss:ffff")
            Dim objWriter As IO.StreamWriter
            Select Case intL
                Case 0
                    objWriter = New IO.StreamWriter(mPathAppDocs + "Logs\" + "WebApi" + mStrLogSuffix + "_Activity.log", True)
                Case 1
                    objWriter = New IO.StreamWriter(mPathAppDocs + "Logs\" + "WebApi" + mStrLogSuffix + ".log", True)
                Case 2
                    objWriter = New IO.StreamWriter(mPathAppDocs + "Logs\" + "WebApi" + mStrLogSuffix + "_Error.log", True)
                Case 3
                    objWriter = New IO.StreamWriter(mPathAppDocs + "Logs\" + "WebApi" + mStrLogSuffix + "_Debug.log", True)
                Case Else
                    objWriter = New IO.StreamWriter(mPathAppDocs + "Logs\" + "WebApi" + mStrLogSuffix + "_Activity.log", True)
            End Select
            ' Close also flushes the appended line to disk.
            objWriter.WriteLine("<<- " & t & " ->>  " & st)
            objWriter.Close()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Changes the table in place and returns the same instance. In every String column, DBNull
    ''' becomes an empty string and other values are trimmed, so afterwards those columns hold no
    ''' nulls and no outer whitespace. Other column types are left alone.
    ''' </summary>
    Friend Function Trim_Datatable(dt As DataTable) As DataTable
        For Each row As DataRow In dt.Rows
            For Each column As DataColumn In dt.Columns
                If column.DataType = Type.GetType("System.String") Then
                    If IsDBNull(row.Item(column.ColumnName)) Then
                        row.Item(column.ColumnName) = ""
                    Else
                        ' Trim is called late-bound on the Object cell value.
                        row.Item(column.ColumnName) = row.Item(column.ColumnName).trim
                    End If
                End If
            Next
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Maps each row's value in the given column to that row, pre-sized to the row count. The key
    ''' is converted to a String. When two rows share a key, the later row replaces the earlier one
    ''' instead of throwing.
    ''' </summary>
    Public Function BuildIndex(
    ByVal table As DataTable, ByVal keyColumnIndex As Integer) _
    As Dictionary(Of String, DataRow)

        Dim index As New Dictionary(Of String, DataRow)(table.Rows.Count)
        For Each row As DataRow In table.Rows
            index(row(keyColumnIndex)) = row
        Next
        Return index
    End Function

    ''' <summary>
    ''' Drops a database on the point-of-sale server if it exists, so mStrPdvSvrSQL must already be
    ''' loaded. It returns True only when the database was found and dropped; a missing database
    ''' gives False, and errors are logged and give False. A Nothing name is sent as an empty
    ''' string, which matches no database.
    ''' </summary>
    Public Function SQLCmdDrop(ByVal dbName As String) As Boolean
        Dim connStr As String = "Server=" + mStrPdvSvrSQL + ";uid=sa;pwd=YOUR_SQL_PASSWORD;Connection Timeout=10"
        Dim dbPresent As Integer
        Dim stScript As String

        ' The name arrives as a parameter and is wrapped in QUOTENAME inside the dynamic SQL.
        ' SINGLE_USER WITH ROLLBACK IMMEDIATE first disconnects other sessions, rolling back their
        ' open transactions, so DROP isn't blocked by open connections.
        stScript = "
    USE master

    IF EXISTS(SELECT * FROM SYS.DATABASES WHERE NAME = @dbName)
    BEGIN
       DECLARE @sql NVARCHAR(MAX) = N'ALTER DATABASE ' + QUOTENAME(@dbName) + N'
       SET SINGLE_USER WITH ROLLBACK IMMEDIATE
       DROP DATABASE ' + QUOTENAME(@dbName)
       EXEC (@sql)
       SELECT 1
    END
    ELSE
    SELECT 0"

        Try

            Using conn As New SqlClient.SqlConnection(connStr)
                conn.Open()
                Using cmd As New SqlClient.SqlCommand(stScript, conn)
                    cmd.Parameters.AddWithValue("@dbName", If(dbName, ""))
                    ' ExecuteScalar returns the 1 or 0 selected by the script, converted to
                    ' Integer.
                    dbPresent = cmd.ExecuteScalar
                End Using
                conn.Close()
            End Using

            If dbPresent = 1 Then
                SQLCmdDrop = True
            Else
                SQLCmdDrop = False
            End If

            Return SQLCmdDrop
        Catch ex As Exception
            WriteActivityLog(ex.Message, 2)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Attaches extracted data and log files as a database on the point-of-sale server, then makes
    ''' SA its owner. It returns False, with a logged message, when either file is missing or the
    ''' script fails.
    ''' </summary>
    Public Function SQLCmdAttach(ByVal dbName As String) As Boolean
        Dim stScript As String
        Dim connStr As String
        Dim mdfFile As String, ldfFile As String

        Try


            ' Files are looked up under tmpBD\<dbName>\bdpdv, named after dbName with every _Aud
            ' removed. For example, BDPdv_Aud gives ...\tmpBD\BDPdv_Aud\bdpdv\BDPdv_Data.MDF and
            ' BDPdv_Log.LDF.
            mdfFile = mPathAppDocs + "tmpBD\" + dbName + "\bdpdv\" + dbName.Replace("_Aud", "") + "_Data.MDF"
            ldfFile = mPathAppDocs + "tmpBD\" + dbName + "\bdpdv\" + dbName.Replace("_Aud", "") + "_Log.LDF"

            If IO.File.Exists(mdfFile) Then
                If IO.File.Exists(ldfFile) Then
                    connStr = "Server=" + mStrPdvSvrSQL + ";uid=sa;pwd=YOUR_SQL_PASSWORD;Connection Timeout=10"
                    ' File paths are put into the dynamic SQL with each single quote doubled, so a
                    ' quote in a path can't end the literal early.
                    stScript = "
                        USE master

                        DECLARE @sql NVARCHAR(MAX) = N'CREATE DATABASE ' + QUOTENAME(@dbName) + N' ON
                        (FILENAME = N''' + REPLACE(@mdfFile, N'''', N'''''') + N'''),
                        (FILENAME = N''' + REPLACE(@ldfFile, N'''', N'''''') + N''')
                        FOR ATTACH'
                        EXEC (@sql)

                        -- Switch owner to system admin
                        SET @sql = N'ALTER AUTHORIZATION ON DATABASE::' + QUOTENAME(@dbName) + N' TO SA'
                        EXEC (@sql)"

                    Try

                        Using conn As New SqlClient.SqlConnection(connStr)
                            conn.Open()
                            Using cmd As New SqlClient.SqlCommand(stScript, conn)
                                cmd.Parameters.AddWithValue("@dbName", dbName)
                                cmd.Parameters.AddWithValue("@mdfFile", mdfFile)
                                cmd.Parameters.AddWithValue("@ldfFile", ldfFile)
                                cmd.ExecuteNonQuery()
                            End Using
                            conn.Close()
                        End Using
                        Return True

                    Catch ex As Exception
                        WriteActivityLog(ex.Message, 2)
                        Return False
                    End Try

                Else
                    WriteActivityLog("Archivo " + ldfFile + " No Encontrado!!", 2)
                    Return False
                End If

            Else

                WriteActivityLog("Archivo " + mdfFile + " No Encontrado!!", 2)
                Return False

            End If


        Catch ex As Exception
            WriteActivityLog(ex.Message, 2)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Thin wrapper that adds an Extract7z prefix to any logged exception.
    ''' </summary>
    Public Function Extract7z(ByVal strZipname As String, ByVal strTargetDir As String, Optional ByVal strFiles As String = "") As Boolean
        Try
            Return _7zUn7z(strZipname, strTargetDir, strFiles)
        Catch ex As Exception
            WriteActivityLog("Extract7z - " & ex.Message, 2)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the extractor executable from mPathMVCFiles; that folder is not set in this module, so
    ''' the caller must set it. It returns False when the executable isn't found. Otherwise it
    ''' returns True once the process ends, whatever the exit code, so callers must check mExitCode
    ''' and mStr7zMsgError.
    ''' </summary>
    Public Function _7zUn7z(ByVal strFile As String, ByVal strDest As String, Optional ByVal strFiles As String = "") As Boolean
        Dim proc As New Process()
        Dim args As String
        Dim dirInfo As System.IO.DirectoryInfo
        Try
            If IO.File.Exists(mPathMVCFiles + "z7za.exe") Then
                mStr7zMsg = String.Empty
                mStr7zMsgError = String.Empty
                IO.Directory.CreateDirectory(mPathAppDocs + "tmpBD")
                ' For archive a.7z and destination C:\x, this builds -y -bb3 x -r "a.7z" -o"C:\x".
                ' strFiles is appended with no separator, so it has to start with a space.
                args = "-y" + " " + "-bb3" + " " + "x" + " " + "-r" + " " + """" & strFile & """" + " " + "-o" + """" & strDest & """" + strFiles
                proc.StartInfo.Arguments = args
                proc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                proc.StartInfo.RedirectStandardOutput = True
                proc.StartInfo.RedirectStandardError = True
                proc.StartInfo.RedirectStandardInput = True
                proc.StartInfo.UseShellExecute = False
                proc.StartInfo.FileName = mPathMVCFiles + "z7za.exe"
                proc.StartInfo.WorkingDirectory = mPathAppDocs + "tmpBD"
                proc.StartInfo.Verb = "runas"
                proc.StartInfo.CreateNoWindow = True
                proc.Start()

                ' Standard input is kept open until both output streams end, then closed.
                Dim instreamWriter As IO.StreamWriter = proc.StandardInput
                Dim outstreamReader As IO.StreamReader = proc.StandardOutput
                Dim errstreamReader As IO.StreamReader = proc.StandardError
                ' en mStr7zMsg se deja la salida del proceso; se lee en otra tarea mientras se lee
                ' la salida de errores, para que el proceso no se bloquee con una de las dos llena
                Dim outTask As Task = Task.Run(Sub()
                                                   While Not outstreamReader.EndOfStream
                                                       Dim Linea As String = outstreamReader.ReadLine()
                                                       mStr7zMsg += Linea + vbCrLf
                                                   End While
                                               End Sub)
                ' si hubiera un error, se agrega a mStr7zMsgError
                While Not errstreamReader.EndOfStream
                    Dim Linea As String = errstreamReader.ReadLine()
                    mStr7zMsgError += Linea + vbCrLf
                End While
                ' Waiting here ensures mStr7zMsg is complete before the exit code is read and the
                ' function returns.
                outTask.Wait()
                instreamWriter.Close()
                proc.WaitForExit()
                mExitCode = proc.ExitCode
                proc.Close()
                dirInfo = New System.IO.DirectoryInfo(strDest)
                Dim DataName As String = dirInfo.Name
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            WriteActivityLog(ex.Message, 2)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the lastRun row into a new structure, taking columns by position: 1 lastCon, 2
    ''' lastDate, 3 lastCount, after id at 0. If several rows existed, the last one read would win.
    ''' Any error is swallowed and the structure comes back filled only as far as it got.
    ''' </summary>
    Public Function ReadLastRun() As PdvOrders_Structures.lastRun_Data
        Dim dataRun As New PdvOrders_Structures.lastRun_Data
        Try

            strSQLQuery = "SELECT * FROM lastRun;"
            Using conSQLite As New SQLiteConnection(mStrSQLiteConnString)
                Using comSQLite As New SQLiteCommand(strSQLQuery, conSQLite)
                    comSQLite.CommandType = CommandType.Text
                    conSQLite.Open()
                    Using rdrSQLite As SQLiteDataReader = comSQLite.ExecuteReader()
                        If rdrSQLite.HasRows = True Then
                            While rdrSQLite.Read()
                                dataRun.lastCon = rdrSQLite.Item(1)
                                dataRun.lastDate = rdrSQLite.Item(2)
                                dataRun.lastCount = rdrSQLite.Item(3)
                            End While
                        End If
                    End Using
                End Using
            End Using
        Catch
        End Try
        Return dataRun
    End Function

    ''' <summary>
    ''' Overwrites every lastRun row with the given connection and count values. lastDate is always
    ''' set to the current local time, and dataRun.lastDate is ignored. It returns True even if no
    ''' row was updated, and errors are logged and give False.
    ''' </summary>
    Public Function SaveLastRun(dataRun As PdvOrders_Structures.lastRun_Data) As Boolean
        Try

            ' There is no WHERE clause, so this depends on Create_DB having seeded exactly one
            ' row.
            Dim st As String = "Update lastRun SET lastCon = @lastCon, lastDate = @lastDate, lastCount = @LastCount;"

            Using conSQLite As New SQLiteConnection(mStrSQLiteConnString)
                Using comSQLite As New SQLiteCommand(st, conSQLite)
                    comSQLite.CommandType = CommandType.Text
                    comSQLite.Parameters.Add("@lastCon", DbType.Int32)
                    comSQLite.Parameters("@lastCon").Value = dataRun.lastCon
                    comSQLite.Parameters.Add("@lastDate", DbType.DateTime)
                    comSQLite.Parameters("@lastDate").Value = Date.Now
                    comSQLite.Parameters.Add("@LastCount", DbType.Int32)
                    comSQLite.Parameters("@LastCount").Value = dataRun.lastCount

                    conSQLite.Open()
                    comSQLite.ExecuteNonQuery()
                    conSQLite.Close()
                End Using
            End Using

            Return True

        Catch ex As Exception
            WriteActivityLog(ex.Message, 2)
            Return False
        End Try
    End Function

End Module
