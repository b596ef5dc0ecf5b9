' Runs three maintenance jobs over the MySQL databases listed in an XML settings file:
' dump-and-zip backups with rotation of old archives, deletion of sale and document data older
' than a kept number of days, and generation of member sale history. Each public job has two
' forms: one finds the settings file in the current directory, and one takes a path. Every job
' first calls RetrieveDumpDataFromXMLFile, which fills the shared fields and writes some defaults
' back into the file, then loops over each database name. Progress and errors go through
' WriteBackupToLogFile to a daily log in the backup output folder. The settings live in shared
' fields, so each call overwrites the values of the one before.
Imports MySql.Data.MySqlClient
Imports pRoMiSeMySQLBackupAndRestore
Imports POSMySQL.POSControl
Imports POSClearDataSQL.ClearDataInDBMySQL
Imports pRoMiSeUtil.pRoMiSeUtil
Imports AMS.Profile
Imports System.IO

Public Class POSClearAndBackupData
    ''' <summary>
    ''' Replaced by a new profile on every settings read; SetValue calls through it write defaults
    ''' back into the file that was read.
    ''' </summary>
    Private Shared xmlProfile As Xml
    Private Shared BackupIPAddress As String
    ''' <summary>
    ''' Filled by splitting the DBName setting on semicolons, so one settings file can drive several
    ''' databases; every job loops over this array in order.
    ''' </summary>
    Private Shared BackupDBName() As String
    Private Shared BackupUseOptOption As Boolean
    ''' <summary>
    ''' Holds the folder of the dump tool, always ending in a directory separator after a settings
    ''' read; AutoBackupDatabase then appends the executable name to it.
    ''' </summary>
    Private Shared BackupDumppath As String
    Private Shared BackupOutputFolder As String
    ''' <summary>
    ''' Empty when no secondary folder is configured, or when it could not be created; the backup
    ''' job then skips the second copy and its pruning.
    ''' </summary>
    Private Shared OtherBackupOutputFolder As String
    ''' <summary>
    ''' Passed to the archive-rotation helper as the number of backups to keep per folder; defaults
    ''' to 30.
    ''' </summary>
    Private Shared BackupMaxNumberFile As Integer
    ''' <summary>
    ''' Age threshold handed to the delete-date query in ClearDataBeforeDate; defaults to 90 and is
    ''' written back when missing.
    ''' </summary>
    Private Shared NumberDayForKeepData As Integer
    ''' <summary>
    ''' Passed to member sale history generation; defaults to 10 and is written back when missing.
    ''' </summary>
    Private Shared NumberOfTopSaleRecordPerMember As Integer

    Public Const XML_FRONT_FILENAME As String = "pRoMiSeFrontRes.xml"
    Public Const XML_MANAGEDATA_FILENAME As String = "pRoMiSeManageDataSetting.xml"

    Private Const XML_DATABASENODENAME As String = "FrontDataSetting"
    Private Const XML_MANAGEDATANODENAME As String = "ManageDataSetting"
    Private Const BACKUP_ZIPPASSWORD As String = "CHANGE_ME_ZIP_PASSWORD"
    Private Const BACKUP_LOGFILENAME As String = "BackupDataLog"
    ''' <summary>
    ''' Prefers the manage-data settings file, then the front settings file. If neither exists, it
    ''' falls back to the manage-data path, so the settings read returns False without writing to
    ''' the log.
    ''' </summary>
    Public Shared Function AutoBackupDatabase() As Boolean
        Dim pathFile As String
        pathFile = System.Environment.CurrentDirectory & System.IO.Path.DirectorySeparatorChar & XML_MANAGEDATA_FILENAME
        If System.IO.File.Exists(pathFile) = False Then
            pathFile = System.Environment.CurrentDirectory & System.IO.Path.DirectorySeparatorChar & XML_FRONT_FILENAME
            If System.IO.File.Exists(pathFile) = False Then
                pathFile = System.Environment.CurrentDirectory & System.IO.Path.DirectorySeparatorChar & XML_MANAGEDATA_FILENAME
            End If
        End If
        Return AutoBackupDatabase(pathFile)
    End Function
    ''' <summary>
    ''' Returns False at the first database whose dump, zip or copy throws; databases processed
    ''' before that keep their new archives, and the rest are skipped. Returns True only after every
    ''' listed database has been backed up.
    ''' </summary>
    Public Shared Function AutoBackupDatabase(ByVal xmlPathFile As String) As Boolean
        Dim RetrieveStatus As Boolean
        Dim IntLoop As Integer
        Dim strArrDeleteOutputFile() As String    'Declare for delete file on specific backup folder
        Dim strArrDeleteOtherOutputFile() As String    'Declare for delete file on specific other backup folder
        Dim sqlDumpFileFullPath, strProcessingName, strBackupZipFileName, strBackupZipFilePath, _
        strBackupZipOtherFilePath As String
        Dim IntLoop2 As Integer

        sqlDumpFileFullPath = ""
        strProcessingName = ""
        'Get path from xml and some manage value
        RetrieveStatus = RetrieveDumpDataFromXMLFile(xmlPathFile)
        If RetrieveStatus = False Then
            Return False
        End If

        ' BackupDumppath already ends with a separator, so a folder like C:\mysql\bin\ becomes
        ' C:\mysql\bin\mysqldump followed by a space. The field is reset on each settings read, so
        ' the suffix never accumulates across calls.
        BackupDumppath &= "mysqldump "
        'Loop backup data each database in setting
        For IntLoop2 = 0 To BackupDBName.Length - 1
            Try
                'Dump data from Database Name to temp file name
                strProcessingName = pRoMiSeBackupAndRestoreMySQLData.AutoCreateBackupFileName(BackupDBName(IntLoop2))
                sqlDumpFileFullPath = BackupOutputFolder & strProcessingName & ".sql"
                strBackupZipFilePath = BackupOutputFolder & strProcessingName & ".zip"
                If OtherBackupOutputFolder <> "" Then
                    strBackupZipOtherFilePath = OtherBackupOutputFolder & strProcessingName & ".zip"
                Else
                    strBackupZipOtherFilePath = ""
                End If
                strBackupZipFileName = strProcessingName & ".zip"

                ' The files returned here are deleted only after the new archive exists. A failure
                ' returns before the pruning loops, so old backups survive a failed run.
                strArrDeleteOutputFile = pRoMiSeBackupAndRestoreMySQLData.ManageBackupFolderAndGetDeleteFile(BackupDBName(IntLoop2), strBackupZipFilePath, BackupOutputFolder, BackupMaxNumberFile)
                If OtherBackupOutputFolder <> "" Then
                    strArrDeleteOtherOutputFile = pRoMiSeBackupAndRestoreMySQLData.ManageBackupFolderAndGetDeleteFile(BackupDBName(IntLoop2), strBackupZipOtherFilePath, OtherBackupOutputFolder, BackupMaxNumberFile)
                Else
                    ' An empty array makes the pruning loop for the secondary folder run zero
                    ' times.
                    ReDim strArrDeleteOtherOutputFile(-1)
                End If
                strProcessingName = "Dump DB Data " & BackupDBName(IntLoop2) & "."
                Call WriteBackupToLogFile("Start " & strProcessingName, "")
                Call pRoMiSeBackupAndRestoreMySQLData.MySQLDumpData(BackupDumppath, BackupIPAddress, BackupDBName(IntLoop2), sqlDumpFileFullPath, BackupOutputFolder, BackupUseOptOption)

                'Create zip file
                strProcessingName = "Add Database " & BackupDBName(IntLoop2) & " To Zip File."
                Call WriteBackupToLogFile(strProcessingName, "")
                Call pRoMiSeBackupAndRestoreMySQLData.AddDataIntoZipFile(BACKUP_ZIPPASSWORD, sqlDumpFileFullPath, strBackupZipFilePath)
                'Copy Zip file to other folder
                If OtherBackupOutputFolder <> "" Then
                    strProcessingName = "Copy Zip File To Other Backup Database."
                    Call WriteBackupToLogFile(strProcessingName, "")
                    ' File.Copy without overwrite throws if a zip of that name already exists in
                    ' the secondary folder. That ends the whole run with False, and the primary
                    ' zip is left in place.
                    Call System.IO.File.Copy(strBackupZipFilePath, strBackupZipOtherFilePath)
                End If

                ' The uncompressed dump is removed once the zip holds it; File.Delete does nothing
                ' when the file is absent.
                System.IO.File.Delete(sqlDumpFileFullPath)
            Catch ex As Exception
                System.IO.File.Delete(sqlDumpFileFullPath)
                Call WriteBackupToLogFile("Backup Data Failed At " & strProcessingName, ex.ToString)
                Return False
            End Try
            ' Waits one second after each database's archive is finished, before its old files are
            ' pruned.
            Call System.Threading.Thread.Sleep(1000)

            'Delete File from manage backup folder
            For IntLoop = 0 To strArrDeleteOutputFile.Length - 1
                Call System.IO.File.Delete(strArrDeleteOutputFile(IntLoop))
                Call WriteBackupToLogFile("Delete Backup File Name " & strArrDeleteOutputFile(IntLoop), "")
            Next
            'Delete File from manage other backup folder
            For IntLoop = 0 To strArrDeleteOtherOutputFile.Length - 1
                Call System.IO.File.Delete(strArrDeleteOtherOutputFile(IntLoop))
                ' The deletion message is passed as the detail text, so the log gets a timestamp
                ' line with an empty header, then the message and a separator line.
                Call WriteBackupToLogFile("", "Delete Backup File Name " & strArrDeleteOtherOutputFile(IntLoop))
            Next
            ' Logged only after both folders are pruned, so this line marks a database as fully
            ' done.
            Call WriteBackupToLogFile("Create Backup Data for " & BackupDBName(IntLoop2) & " Success", "Backup File Name = " & strBackupZipFileName)
        Next
        Return True
    End Function
    ''' <summary>
    ''' Returns False without logging when the file is missing, and with a log entry when IPAddress,
    ''' DBName, MySQLDumpPath or BackupDatabaseFolder is empty. Every other setting falls back to a
    ''' default instead of failing. Until BackupDatabaseFolder is read, log entries go to whatever
    ''' folder is left from an earlier call, or to the current directory on the first call.
    ''' </summary>
    Private Shared Function RetrieveDumpDataFromXMLFile(ByVal xmlFilePath As String) As Boolean
        xmlProfile = New Xml
        Dim XmlValue, Header As String
        Dim IntLen As Integer

        If System.IO.File.Exists(xmlFilePath) = False Then
            Return False
        Else
            xmlProfile.Name = xmlFilePath
        End If
        Header = "Retrieve Data From XML Failed."
        XmlValue = CStr(xmlProfile.GetValue(XML_DATABASENODENAME, "IPAddress"))
        If XmlValue = "" Then
            Call WriteBackupToLogFile(Header, "IPAddress value is not set in XML File.")
            Return False
        Else
            BackupIPAddress = XmlValue
        End If
        XmlValue = CStr(xmlProfile.GetValue(XML_DATABASENODENAME, "DBName"))
        If Trim(XmlValue) = "" Then
            Call WriteBackupToLogFile(Header, "DBName value is not set in XML File.")
            Return False
        Else
            ' A value such as shopA;shopB yields two names. A trailing semicolon adds an empty
            ' name, which the jobs loop over like any other entry.
            BackupDBName = Split(XmlValue, ";")
        End If
        XmlValue = CStr(xmlProfile.GetValue(XML_MANAGEDATANODENAME, "MySQLDumpPath"))
        If XmlValue = "" Then
            Call WriteBackupToLogFile(Header, "MySQLDump path is not set in XML File.")
            Return False
        Else
            BackupDumppath = XmlValue
        End If
        XmlValue = CStr(xmlProfile.GetValue(XML_MANAGEDATANODENAME, "BackupDatabaseFolder"))
        If XmlValue = "" Then
            Call WriteBackupToLogFile(Header, "Output folder path is not set in XML File.")
            Return False
        Else
            BackupOutputFolder = XmlValue
        End If
        XmlValue = CStr(xmlProfile.GetValue(XML_MANAGEDATANODENAME, "BackupDatabaseOtherFolder", ""))
        OtherBackupOutputFolder = XmlValue
        'Max number backup file in case not set file value in xml will set value to 30
        XmlValue = CStr(xmlProfile.GetValue(XML_MANAGEDATANODENAME, "MaxNumberBackupFile"))
        ' Any non-numeric value, including an empty one, gives 30. Unlike the settings below, this
        ' default is not written back to the file.
        If IsNumeric(XmlValue) = True Then
            BackupMaxNumberFile = CInt(XmlValue)
        Else
            BackupMaxNumberFile = 30
        End If
        'Backup use OPT option as default option of mysql dump in case not set file value in xml will set value to False
        XmlValue = CStr(xmlProfile.GetValue(XML_MANAGEDATANODENAME, "UseOPTOption", ""))
        ' A missing or non-numeric value is replaced by 0 in the file. Only a value equal to 1
        ' (for example "1" or "1.0") turns the option on; "2" leaves it off.
        If IsNumeric(XmlValue) = False Then
            Call xmlProfile.SetValue(XML_MANAGEDATANODENAME, "UseOPTOption", 0)
            BackupUseOptOption = False
        Else
            If CDbl(XmlValue) = 1 Then
                BackupUseOptOption = True
            Else
                BackupUseOptOption = False
            End If
        End If
        ' BackupOutputFolder was checked as non-empty above, so the index of its last character is
        ' at least 0.
        IntLen = Len(BackupOutputFolder) - 1
        If Not BackupOutputFolder.Chars(IntLen) = System.IO.Path.DirectorySeparatorChar Then
            BackupOutputFolder += System.IO.Path.DirectorySeparatorChar
        End If
        If OtherBackupOutputFolder <> "" Then
            If System.IO.Directory.Exists(OtherBackupOutputFolder) = False Then
                Try
                    ' A folder created here gets a separator appended unconditionally, while an
                    ' existing folder gets one only when it lacks it.
                    System.IO.Directory.CreateDirectory(OtherBackupOutputFolder)
                    OtherBackupOutputFolder &= System.IO.Path.DirectorySeparatorChar
                Catch ex As Exception
                    XmlValue = "Error During Create BackupDatabase Folder(Other Folder)." & vbLf & ex.ToString
                    Call WriteBackupToLogFile(Header, XmlValue)
                    ' Clearing the path after a failed create lets the backup go on with the
                    ' primary folder only, rather than failing the settings read.
                    OtherBackupOutputFolder = ""
                End Try
            Else
                IntLen = Len(OtherBackupOutputFolder) - 1
                If Not OtherBackupOutputFolder.Chars(IntLen) = System.IO.Path.DirectorySeparatorChar Then
                    OtherBackupOutputFolder += System.IO.Path.DirectorySeparatorChar
                End If
            End If
        End If

        ' BackupDumppath was checked as non-empty above, so the index of its last character is at
        ' least 0.
        IntLen = Len(BackupDumppath) - 1
        If Not BackupDumppath.Chars(IntLen) = System.IO.Path.DirectorySeparatorChar Then
            BackupDumppath += System.IO.Path.DirectorySeparatorChar
        End If
        XmlValue = CStr(xmlProfile.GetValue(XML_MANAGEDATANODENAME, "NumberDayForKeepData", ""))
        If IsNumeric(XmlValue) = True Then
            NumberDayForKeepData = CInt(XmlValue)
        Else
            NumberDayForKeepData = 90
            Call xmlProfile.SetValue(XML_MANAGEDATANODENAME, "NumberDayForKeepData", NumberDayForKeepData)
        End If
        XmlValue = CStr(xmlProfile.GetValue(XML_MANAGEDATANODENAME, "NumberOfTopSaleRecordPerMember", ""))
        If IsNumeric(XmlValue) = False Then
            xmlProfile.SetValue(XML_MANAGEDATANODENAME, "NumberOfTopSaleRecordPerMember", 10)
            NumberOfTopSaleRecordPerMember = 10
        Else
            NumberOfTopSaleRecordPerMember = CInt(XmlValue)
        End If
        Return True
    End Function
    ''' <summary>
    ''' Appends to a log file named by the current day, such as BackupDataLog05032024.txt, inside
    ''' the backup output folder. Each entry is a timestamped header; a non-empty detail adds its
    ''' own line and a dashed separator. Any I/O error only makes it return False, so logging never
    ''' interrupts a job.
    ''' </summary>
    Private Shared Function WriteBackupToLogFile(ByVal messageHeader As String, ByVal messageString As String) As Boolean
        Dim LogFS As FileStream
        Dim LogSW As StreamWriter
        Dim LogFilePath As String

        LogFilePath = BackupOutputFolder & BACKUP_LOGFILENAME & Format(Now, "ddMMyyyy") & ".txt"
        Try
            ' FileMode.Append creates the file when it does not exist yet and positions writes at
            ' its end.
            LogFS = New FileStream(LogFilePath, FileMode.Append, FileAccess.Write, FileShare.Write)
            LogSW = New StreamWriter(LogFS)
            LogSW.WriteLine(Format(Now, "dd-MM-yyyy HH:mm") & " : " & messageHeader)
            If messageString <> "" Then
                LogSW.WriteLine(messageString)
                Call LogSW.WriteLine("--------------------------------------------------------------------------------")
            End If
            Return True
        Catch Ex As Exception
            Return False
        Finally
            ' The writer or stream stays Nothing when opening fails, so each is closed only if it
            ' was created.
            If Not LogSW Is Nothing Then
                LogSW.Close()
            End If
            If Not LogFS Is Nothing Then
                LogFS.Close()
            End If
        End Try
    End Function
    Public Shared Function ClearDataBeforeDate() As Boolean
        Dim pathFile As String
        pathFile = System.Environment.CurrentDirectory & System.IO.Path.DirectorySeparatorChar & XML_MANAGEDATA_FILENAME
        If System.IO.File.Exists(pathFile) = False Then
            pathFile = System.Environment.CurrentDirectory & System.IO.Path.DirectorySeparatorChar & XML_FRONT_FILENAME
            If System.IO.File.Exists(pathFile) = False Then
                pathFile = System.Environment.CurrentDirectory & System.IO.Path.DirectorySeparatorChar & XML_MANAGEDATA_FILENAME
            End If
        End If
        Return ClearDataBeforeDate(pathFile)
    End Function
    ''' <summary>
    ''' Each database is cleared inside its own serializable transaction. A failure during the
    ''' deletes rolls back that database only, gets logged, and lets the loop continue. A failure
    ''' while gathering document types, the table list or the delete dates, or while starting the
    ''' transaction, returns False and skips the remaining databases.
    ''' </summary>
    Public Shared Function ClearDataBeforeDate(ByVal xmlPathFile As String) As Boolean
        Dim MySqlDB As New CDBUtil
        Dim RetrieveStatus, EstablishStatus As Boolean
        Dim MyConnection As MySqlConnection
        Dim trans As MySqlTransaction
        Dim DBTableList, DeleteDateTable As DataTable
        Dim IntLoop, I As Integer
        Dim StrDocumentType, strProcessName As String

        'Get path from xml and some manage value
        RetrieveStatus = RetrieveDumpDataFromXMLFile(xmlPathFile)
        If RetrieveStatus = False Then
            Return False
        End If

        ' Starting with a connection object lets the Finally block call Close even when the first
        ' connection attempt fails. Later failures close the connection left from the previous
        ' database.
        MyConnection = New MySqlConnection

        strProcessName = ""
        'Establish Connection
        For IntLoop = 0 To BackupDBName.Length - 1
            Try
                strProcessName = "Establish Connection"
                Try
                    MyConnection = MySqlDB.EstablishConnection(BackupIPAddress, BackupDBName(IntLoop))
                    EstablishStatus = True
                Catch ex As Exception
                    Call WriteBackupToLogFile("Can't establish database (" & BackupDBName(IntLoop) & ")", ex.ToString)
                    EstablishStatus = False
                End Try
                If EstablishStatus = True Then

                    strProcessName = "Get Shop From Database (" & BackupDBName(IntLoop) & ") "
                    ' Document types and the table list are gathered outside the transaction, once
                    ' per database, and are reused for every delete date.
                    StrDocumentType = GetAllSaleDocumentType(MySqlDB, MyConnection)
                    DBTableList = ListAllTableFromDatabase(MySqlDB, MyConnection, BackupDBName(IntLoop))

                    strProcessName = "Get Delete Date (" & BackupDBName(IntLoop) & ") "
                    ' Yields one row per date to clear, read from its DeleteDate column, based on
                    ' the number of days to keep.
                    DeleteDateTable = ClearAndAutoBackupSQL.GetTransactionSaleDateAndDocumentDateForDeleteData(MySqlDB, MyConnection, NumberDayForKeepData)

                    strProcessName = "Delete Data From Database (" & BackupDBName(IntLoop) & ") "

                    'Delete Data From Database
                    trans = MyConnection.BeginTransaction(IsolationLevel.Serializable)
                    Try
                        For I = 0 To DeleteDateTable.Rows.Count - 1
                            Call DeleteSaleInSelectDate(MySqlDB, MyConnection, trans, CDate(DeleteDateTable.Rows(I)("DeleteDate")), DBTableList, -1, StrDocumentType)
                            Call DeleteDocumentDetail(MySqlDB, MyConnection, trans, FormatDateForMySQL(CDate(DeleteDateTable.Rows(I)("DeleteDate"))), StrDocumentType, False)
                        Next
                        Call DeleteAllMaxTable(MySqlDB, MyConnection, trans)

                        trans.Commit()
                    Catch e As Exception
                        trans.Rollback()
                        ' The rollback is logged but does not change the return value, so the job
                        ' can still return True after some databases were rolled back.
                        Call WriteBackupToLogFile("Clear Data Error At " & strProcessName, e.ToString)
                    End Try
                End If
            Catch ex As Exception
                Call WriteBackupToLogFile("Clear Data Error At " & strProcessName, ex.ToString)
                ' The Finally block still closes the connection before this early return.
                Return False
            Finally
                MyConnection.Close()
            End Try
        Next

        Return True
    End Function
    Public Shared Function AutoCreateMemberSaleHistory() As Boolean
        Dim pathFile As String
        pathFile = System.Environment.CurrentDirectory & System.IO.Path.DirectorySeparatorChar & XML_MANAGEDATA_FILENAME
        If System.IO.File.Exists(pathFile) = False Then
            pathFile = System.Environment.CurrentDirectory & System.IO.Path.DirectorySeparatorChar & XML_FRONT_FILENAME
            If System.IO.File.Exists(pathFile) = False Then
                pathFile = System.Environment.CurrentDirectory & System.IO.Path.DirectorySeparatorChar & XML_MANAGEDATA_FILENAME
            End If
        End If
        Return AutoCreateMemberSaleHistory(pathFile)
    End Function
    ''' <summary>
    ''' Runs the member sale history generation for each database, keeping the configured number of
    ''' top sale records per member. A failed connection or generation is logged and the loop moves
    ''' on. The result is False only when the settings cannot be read.
    ''' </summary>
    Public Shared Function AutoCreateMemberSaleHistory(ByVal xmlPathFile As String) As Boolean
        Dim MySqlDB As New CDBUtil
        Dim RetrieveStatus As Boolean
        Dim EstablishStatus As Boolean
        Dim MyConnection As MySqlConnection
        Dim IntLoop As Integer

        'Get path from xml and some manage value
        RetrieveStatus = RetrieveDumpDataFromXMLFile(xmlPathFile)
        If RetrieveStatus = False Then
            Return False
        End If

        MyConnection = New MySqlConnection

        'Establish Connection
        For IntLoop = 0 To BackupDBName.Length - 1
            Try
                MyConnection = MySqlDB.EstablishConnection(BackupIPAddress, BackupDBName(IntLoop))
                EstablishStatus = True
            Catch ex As Exception
                Call WriteBackupToLogFile("Can't establish database (" & BackupDBName(IntLoop) & ")", ex.ToString)
                EstablishStatus = False
            End Try
            If EstablishStatus = True Then
                Try
                    Call ClearAndAutoBackupSQL.GenerateMemberSaleHistory(MySqlDB, MyConnection, NumberOfTopSaleRecordPerMember)
                Catch ex As Exception
                    Call WriteBackupToLogFile("Error when generate Member Sale History", ex.ToString)
                Finally
                    ' Closed only after a successful connect; a failed connect leaves nothing new
                    ' to close.
                    MyConnection.Close()
                End Try
            End If
        Next
        Return True
    End Function
End Class
