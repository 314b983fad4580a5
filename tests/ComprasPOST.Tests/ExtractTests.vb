Imports ComprasPOST

''' <summary>Extract7z, with a z7za.exe that is a shell script.</summary>
Public Class ExtractTests

    <Fact>
    Public Sub MuchErrorOutputDoesNotHangTheExtraction()
        Dim docs As String = NewDocs()
        Directory.CreateDirectory(docs)
        mPathMVCFiles = docs
        ' The script writes 200000 'e' characters to standard error and one line to standard
        ' output. The error output far exceeds what a pipe buffers, so the 20-second wait below
        ' fails unless both streams are drained while the child runs.
        File.WriteAllText(docs & "z7za.exe", "#!/bin/sh" & vbLf & "head -c 200000 /dev/zero | tr '\0' e >&2" & vbLf & "echo listo" & vbLf)
        Process.Start("chmod", "+x " & docs & "z7za.exe").WaitForExit()
        Dim extraction As Task(Of Boolean) = Task.Run(Function() Extract7z("a.7z", docs & "dest"))
        Assert.True(extraction.Wait(20000), "the extraction hangs")
        Assert.True(extraction.Result)
        Assert.Equal("listo" & vbCrLf, mStr7zMsg)
        ' Subtracting 2 allows for one line break appended after the 200000 characters, like the
        ' vbCrLf after "listo" in the standard-output message.
        Assert.Equal(200000, mStr7zMsgError.Length - 2)
    End Sub

End Class
