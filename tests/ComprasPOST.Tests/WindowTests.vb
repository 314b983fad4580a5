Imports ComprasPOST

''' <summary>The jobs of the window that need no server.</summary>
Public Class WindowTests

    <Fact>
    Public Sub FirstStartWritesDefaultsAndSecondStartReadsThem()
        ' There is no settings file or database yet, so the window starts as on a new machine.
        NewDocs()
        Using form = StartForm()
            ' The first start writes defaults and then reads them back: branch 001, licence
            ' 000999, the current year, a placeholder token and lastCon 0.
            Assert.Contains("Datos leidos correctamente.", form.TxbTask.Text)
            Assert.Equal("001", form.TxbSucursal.Text)
            Assert.Equal("000999", form.TxbSvrLic.Text)
            Assert.Equal(Date.Now.Year.ToString, form.TxbAño.Text)
            Assert.Contains("TokenCompras = YOUR_API_TOKEN", File.ReadAllText(mPathINIFile))
            Assert.Equal(0L, Scalar("SELECT lastCon FROM lastRun"))
        End Using

        ' Editing the file between the two starts shows that the second start reads it rather than
        ' writing the defaults again.
        File.WriteAllText(mPathINIFile, File.ReadAllText(mPathINIFile).Replace("Establecimiento = 001", "Establecimiento = 042"))
        Using form = StartForm()
            Assert.Equal("042", form.TxbSucursal.Text)
        End Using
    End Sub

    <Fact>
    Public Sub GrabarWritesTheFieldsAndKeepsTheOtherSections()
        NewDocs()
        Using form = StartForm()
            form.TxbSucursal.Text = "007"
            form.TxbUri.Text = "http://127.0.0.1:9/api"
            ' An empty token checks that a blank field is saved as an empty key, not skipped.
            form.TxbToken.Text = ""
            form.BtnSave.PerformClick()
            Assert.Contains("Datos grabados correctamente.", form.TxbTask.Text)
        End Using
        Dim ini As String = File.ReadAllText(mPathINIFile)
        Assert.Contains("Establecimiento = 007", ini)
        Assert.Contains("UriCompras = http://127.0.0.1:9/api", ini)
        ' The pattern allows trailing spaces and either line ending after the "=".
        Assert.Matches("TokenCompras =\s*\r?\n", ini)
        ' This key belongs to a section the form does not edit, so finding it shows saving kept
        ' that section.
        Assert.Contains("amex = 92104", ini)
        ' Saving also updates the in-memory setting, not only the file.
        Assert.Equal("", mStrTokenCompras)
    End Sub

    <Fact>
    Public Sub CrearTareaKeepsTheTaskForTheNextStart()
        NewDocs()
        Using form = StartForm()
            form.NUpDw.Value = 15
            form.BtnCrear.PerformClick()
            Assert.Contains("every 15 minutes", form.TxbTask.Text)
        End Using
        ' The task is read back from the Task Scheduler root folder; Single fails if it is missing
        ' or duplicated.
        Dim task = New Microsoft.Win32.TaskScheduler.TaskService().GetFolder("\").Tasks.Single(Function(t) t.Name = "ComprasPOST")
        Assert.Equal("/post", task.Definition.Actions(0).Arguments)
        ' A start between 14 and 15 minutes ahead allows for the time passed since the click.
        Assert.InRange(task.Definition.Triggers(0).StartBoundary, Date.Now.AddMinutes(14), Date.Now.AddMinutes(15))
        Using form = StartForm()
            ' A new window lists the task that already exists when it starts.
            Assert.Contains("Datos de tarea programada: ( Starts", form.TxbTask.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ShortcutIsWrittenOnlyWhereItsFolderExists()
        Dim folder As String = Path.GetPathRoot(Environment.SystemDirectory & Path.DirectorySeparatorChar) & "SierraWebApi"
        Dim existed As Boolean = Directory.Exists(folder)
        Directory.CreateDirectory(folder)
        Try
            File.Delete(folder & "/Compras_POST.lnk")
            NewDocs()
            Using form = StartForm()
                ' Starting the form writes the shortcut, and its target is the program's own
                ' assembly.
                Assert.Contains("Target=" & GetType(FrmCompras).Assembly.Location, File.ReadAllText(folder & "/Compras_POST.lnk"))
                ' The call returns false when the target folder does not exist, instead of
                ' creating that folder.
                Assert.False(form.CreateShortCut("x", folder & "/missing/", "x"))
            End Using
        Finally
            ' Only the shortcut is removed if the folder existed before; otherwise the whole
            ' folder created here is deleted.
            If existed Then File.Delete(folder & "/Compras_POST.lnk") Else Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub Button1TimesAMillionInsertsAndLeavesNoRow()
        NewDocs()
        Dim output As New StringWriter
        Dim console As TextWriter = System.Console.Out
        Using form = StartForm()
            ' Console output is captured only during the click, and Finally restores the writer so
            ' later tests write to the real console.
            System.Console.SetOut(output)
            Try
                form.Button1.PerformClick()
            Finally
                System.Console.SetOut(console)
            End Try
        End Using
        ' No row is left behind after the million inserts.
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM compras"))
        ' The captured output must begin with a number of seconds.
        Assert.Matches("^[\d.,]+ seconds with one transaction\.", output.ToString)
    End Sub

End Class
