Imports ComprasPOST

''' <summary>The rules of ReadIniFile that the jobs rest on.</summary>
Public Class SettingsTests

    ''' <summary>
    ''' The text is written as settings.ini in a fresh sandbox, and the function returns what
    ''' ReadIniFile reports about the read.
    ''' </summary>
    Private Shared Function ReadIni(ByVal ini As String) As Boolean
        Dim docs As String = NewDocs()
        Directory.CreateDirectory(docs & "Cfg")
        File.WriteAllText(mPathINIFile, ini)
        Return ReadIniFile(mPathINIFile)
    End Function

    <Fact>
    Public Sub UriAndTokenFillTheTicketSettingsOnlyWhenTheirOwnKeysAreEmpty()
        ' Both values are cleared first, so the assertions see only what this read sets.
        mStrUriTickets = Nothing
        mStrTokenTickets = Nothing
        ' With no UriTickets key, Uri fills the tickets URI. Token is not used because
        ' TokenTickets = t2 is present.
        Assert.True(ReadIni("[SierraPdvApi]" & vbLf & "Uri = http://a/" & vbLf & "Token = t1" & vbLf & "TokenTickets = t2" & vbLf))
        Assert.Equal("http://a/", mStrUriTickets)
        Assert.Equal("t2", mStrTokenTickets)
    End Sub

    <Fact>
    Public Sub SQLiteDBFileMovesTheDatabase()
        Dim other As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N") & ".db")
        Assert.True(ReadIni("[Compras]" & vbLf & "SQLiteDBFile = " & other & vbLf))
        Assert.Equal(other, mPathDBFile)
        Assert.True(File.Exists(other))
        ' Reading the ini created the database at the new path, with a lastRun row whose count is
        ' 0.
        Assert.Equal(0L, Scalar("SELECT lastCount FROM lastRun"))
        File.Delete(other)
        ' A path inside a folder that does not exist makes the read fail.
        Assert.False(ReadIni("[Compras]" & vbLf & "SQLiteDBFile = " & other & ".missing/ComprasPOST.db" & vbLf))
    End Sub

    <Fact>
    Public Sub ClasificacionThatIsNotABooleanFailsTheReadAndKeepsWhatWasRead()
        Assert.False(ReadIni("[Auditoria]" & vbLf & "Establecimiento = 003" & vbLf & "Clasificacion = si" & vbLf))
        ' Establecimiento comes before the bad Clasificacion, so its value stays set even though
        ' the read fails.
        Assert.Equal("003", mStrEstablecimiento)
    End Sub

End Class
