Imports POSClearAndAutoBackupData
Imports Xunit

' The settings rules that all three jobs rest on; a database that does not exist is enough, since
' the history job logs it and goes on.
Public Class SettingsTests
    <Fact>
    Public Sub MissingFileOrRequiredValueFailsTheJobAndIsLogged()
        Dim folder As String = NewFolder()
        Assert.False(POSClearAndBackupData.AutoCreateMemberSaleHistory(IO.Path.Combine(folder, "missing.xml")))
        ' A first good read sets the backup folder, where the later failure is logged.
        Assert.True(POSClearAndBackupData.AutoCreateMemberSaleHistory(WriteSettings(folder, "backend_nosuchdb")))

        Assert.False(POSClearAndBackupData.AutoCreateMemberSaleHistory(WriteSettings(folder, Nothing)))
        Assert.Contains("DBName value is not set in XML File.", LogText(folder))
    End Sub

    <Fact>
    Public Sub MissingNumbersAreWrittenBackAsDefaults()
        Dim folder As String = NewFolder()
        Dim path As String = WriteSettings(folder, "backend_nosuchdb")

        Assert.True(POSClearAndBackupData.AutoCreateMemberSaleHistory(path))

        Dim manage As XElement = XElement.Load(path).Elements("section").Single(Function(s) s.@name = "ManageDataSetting")
        Dim values = manage.Elements("entry").ToDictionary(Function(e) e.@name, Function(e) e.Value)
        Assert.Equal("0", values("UseOPTOption"))
        Assert.Equal("90", values("NumberDayForKeepData"))
        Assert.Equal("10", values("NumberOfTopSaleRecordPerMember"))
        Assert.False(values.ContainsKey("MaxNumberBackupFile"))
    End Sub

    <Fact>
    Public Sub NoPathFormFallsBackToTheFrontFile()
        Dim folder As String = NewFolder()
        Dim before As String = Environment.CurrentDirectory
        Try
            Environment.CurrentDirectory = folder
            Assert.False(POSClearAndBackupData.AutoCreateMemberSaleHistory())
            IO.File.Move(WriteSettings(folder, "backend_nosuchdb"), IO.Path.Combine(folder, POSClearAndBackupData.XML_FRONT_FILENAME))
            Assert.True(POSClearAndBackupData.AutoCreateMemberSaleHistory())
        Finally
            Environment.CurrentDirectory = before
        End Try
    End Sub
End Class
