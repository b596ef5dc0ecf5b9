' Stand-in for the maker's pRoMiSeMySQLBackupAndRestore library, which no registry serves: names,
' dumps, zips and rotates database backups, with mysqldump and SharpZipLib doing the work.
Imports POSMySQL.POSControl
Imports ICSharpCode.SharpZipLib.Zip

Namespace pRoMiSeMySQLBackupAndRestore
    Public Class pRoMiSeBackupAndRestoreMySQLData
        Private Const BACKUP_DATEFORMAT As String = "yyyyMMddHHmmss"

        ' The database name and the second it was made, such as pos_20261216093000.
        Public Shared Function AutoCreateBackupFileName(ByVal dbName As String) As String
            Return dbName & "_" & Now.ToString(BACKUP_DATEFORMAT, Globalization.CultureInfo.InvariantCulture)
        End Function

        ' Makes the folder when missing and returns this database's older zips, oldest first,
        ' that must go so that, with the new zip, at most maxNumber stay.
        Public Shared Function ManageBackupFolderAndGetDeleteFile(ByVal dbName As String, ByVal newZipPath As String, ByVal folder As String, ByVal maxNumber As Integer) As String()
            System.IO.Directory.CreateDirectory(folder)
            Dim pattern As New Text.RegularExpressions.Regex("^" & Text.RegularExpressions.Regex.Escape(dbName) & "_\d{" & BACKUP_DATEFORMAT.Length & "}\.zip$")
            Dim files As New List(Of String)
            For Each file As String In System.IO.Directory.GetFiles(folder)
                If pattern.IsMatch(System.IO.Path.GetFileName(file)) AndAlso System.IO.Path.GetFileName(file) <> System.IO.Path.GetFileName(newZipPath) Then
                    files.Add(file)
                End If
            Next
            files.Sort(StringComparer.Ordinal)
            Dim deleteCount As Integer = Math.Min(files.Count, Math.Max(0, files.Count + 1 - maxNumber))
            Return files.GetRange(0, deleteCount).ToArray()
        End Function

        ' Runs the dump tool for dbName into sqlFile and throws with its error text when it fails.
        Public Shared Sub MySQLDumpData(ByVal toolPath As String, ByVal host As String, ByVal dbName As String, ByVal sqlFile As String, ByVal outputFolder As String, ByVal useOpt As Boolean)
            Dim info As New Diagnostics.ProcessStartInfo(toolPath.Trim())
            info.ArgumentList.Add("--host=" & host)
            info.ArgumentList.Add("--user=" & CDBUtil.DB_USER)
            info.ArgumentList.Add("--password=" & CDBUtil.DB_PASSWORD)
            info.ArgumentList.Add(If(useOpt, "--opt", "--skip-opt"))
            info.ArgumentList.Add("--result-file=" & sqlFile)
            info.ArgumentList.Add(dbName)
            info.UseShellExecute = False
            info.RedirectStandardError = True
            Using dump As Diagnostics.Process = Diagnostics.Process.Start(info)
                Dim errorText As String = dump.StandardError.ReadToEnd()
                dump.WaitForExit()
                If dump.ExitCode <> 0 Then
                    Throw New Exception("mysqldump failed: " & errorText)
                End If
            End Using
        End Sub

        ' Writes a zip holding sqlFile, encrypted with the password.
        Public Shared Sub AddDataIntoZipFile(ByVal password As String, ByVal sqlFile As String, ByVal zipPath As String)
            Using zip As New ZipOutputStream(System.IO.File.Create(zipPath))
                zip.Password = password
                zip.PutNextEntry(New ZipEntry(System.IO.Path.GetFileName(sqlFile)))
                Using sql As System.IO.FileStream = System.IO.File.OpenRead(sqlFile)
                    sql.CopyTo(zip)
                End Using
                zip.CloseEntry()
            End Using
        End Sub
    End Class
End Namespace
