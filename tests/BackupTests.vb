Imports ICSharpCode.SharpZipLib.Zip
Imports POSClearAndAutoBackupData
Imports Xunit

Public Class BackupTests
    ''' <summary>
    ''' The new zips are opened with this password, so it has to match the one the backup job
    ''' encrypts with.
    ''' </summary>
    Private Const ZIP_PASSWORD As String = "CHANGE_ME_ZIP_PASSWORD"
    ' backend_bk_2's zips start like backend_bk's, and must not count as backend_bk's.
    Private Shared ReadOnly OlderZips() As String = {"backend_bk_20200101000000.zip", "backend_bk_20200102000000.zip", "backend_bk_2_20200101000000.zip"}

    ''' <summary>
    ''' CreateDatabase drops and remakes each database, and each gets a product row naming it, so
    ''' the dump checks can tell the two zips apart; the older zips hold plain text, since only
    ''' their names take part in rotation.
    ''' </summary>
    Private Shared Sub MakeDatabasesAndOlderZips(ByVal ParamArray folders() As String)
        For Each dbName As String In {"backend_bk", "backend_bk_2"}
            Using conn = CreateDatabase(dbName)
                Run(conn, "INSERT INTO Products VALUES (1, 'CODE-" & dbName & "');")
            End Using
        Next
        For Each folder As String In folders
            For Each zip As String In OlderZips
                IO.File.WriteAllText(IO.Path.Combine(folder, zip), "old")
            Next
        Next
    End Sub

    ''' <summary>
    ''' With a limit of 2, backend_bk has two older zips plus its new one, so 2 + 1 - 2 = 1 must go,
    ''' the oldest by name; backend_bk_2 has one older zip plus its new one, so none goes. Its older
    ''' zip is not counted as backend_bk's, because the pattern needs 14 digits right after
    ''' "backend_bk_".
    ''' </summary>
    <Fact>
    Public Sub DumpsZipsCopiesAndRotatesEachDatabase()
        Dim folder As String = NewFolder()
        Dim other As String = NewFolder()
        MakeDatabasesAndOlderZips(folder, other)

        Assert.True(POSClearAndBackupData.AutoBackupDatabase(WriteSettings(folder, "backend_bk;backend_bk_2", "BackupDatabaseOtherFolder=" & other, "MaxNumberBackupFile=2")))

        For Each dir As String In {folder, other}
            ' No .sql dump may be left behind in either folder once it is zipped.
            Assert.Empty(IO.Directory.GetFiles(dir, "*.sql"))
            Assert.False(IO.File.Exists(IO.Path.Combine(dir, OlderZips(0))))
            Assert.True(IO.File.Exists(IO.Path.Combine(dir, OlderZips(1))))
            Assert.True(IO.File.Exists(IO.Path.Combine(dir, OlderZips(2))))
            Dim newZips() As String = IO.Directory.GetFiles(dir, "*.zip").Select(AddressOf IO.Path.GetFileName).Except(OlderZips).ToArray()
            Assert.Equal(2, newZips.Length)
            For Each dbName As String In {"backend_bk", "backend_bk_2"}
                Dim zipName As String = Assert.Single(newZips, Function(n) Text.RegularExpressions.Regex.IsMatch(n, "^" & dbName & "_\d{14}\.zip$"))
                Using zip As New ZipFile(IO.Path.Combine(dir, zipName))
                    Dim entry As ZipEntry = zip(0)
                    Assert.True(entry.IsCrypted)
                    zip.Password = ZIP_PASSWORD
                    Dim dump As String = New IO.StreamReader(zip.GetInputStream(entry)).ReadToEnd()
                    ' The dump must hold both the schema from Schema.sql and this database's own
                    ' product row, in mysqldump's INSERT form.
                    Assert.Contains("CREATE TABLE `OrderTransaction`", dump)
                    Assert.Contains("INSERT INTO `Products` VALUES (1,'CODE-" & dbName & "')", dump)
                End Using
            Next
        Next
        ' LogText reads today's log in the main backup folder, not in the other one.
        Dim log As String = LogText(folder)
        Assert.Contains("Create Backup Data for backend_bk Success", log)
        Assert.Contains("Create Backup Data for backend_bk_2 Success", log)
    End Sub

    ''' <summary>
    ''' MySQLDumpPath points at an empty new folder, so the dump fails; with a limit of 1, both
    ''' older backend_bk zips would be due to go (2 + 1 - 1 = 2), yet all three must remain.
    ''' </summary>
    <Fact>
    Public Sub AFailedDumpIsLoggedAndDeletesNothing()
        Dim folder As String = NewFolder()
        MakeDatabasesAndOlderZips(folder)

        Assert.False(POSClearAndBackupData.AutoBackupDatabase(WriteSettings(folder, "backend_bk", "MySQLDumpPath=" & NewFolder(), "MaxNumberBackupFile=1")))

        Assert.Contains("Backup Data Failed At Dump DB Data backend_bk.", LogText(folder))
        Assert.Empty(IO.Directory.GetFiles(folder, "*.sql"))
        Assert.Equal(OlderZips.Length, IO.Directory.GetFiles(folder, "*.zip").Length)
    End Sub
End Class
