Imports ComprasPOST

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Points the program's folders at a new empty folder, so that each test starts as on a new machine,
''' and opens FrmCompras there as the program does.
''' </summary>
Friend Module Sandbox
    Function NewDocs() As String
        Dim docs As String = Path.Combine(Path.GetTempPath(), "ComprasPOST_" & Guid.NewGuid.ToString("N")) & "/"
        mPathAppDocs = docs
        mPathINIFile = docs & "Cfg/settings.ini"
        mPathDBFile = docs & "Cfg/ComprasPOST.db"
        mStrSQLiteConnString = "Data Source=" & mPathDBFile & ";Version=3;New=False;Compress=True;"
        Return docs
    End Function

    Function StartForm() As FrmCompras
        Dim form As New FrmCompras
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    Function Scalar(ByVal sql As String, Optional ByVal file As String = Nothing) As Object
        Using conn As New System.Data.SQLite.SQLiteConnection("Data Source=" & If(file, mPathDBFile))
            conn.Open()
            Return New System.Data.SQLite.SQLiteCommand(sql, conn).ExecuteScalar()
        End Using
    End Function
End Module
