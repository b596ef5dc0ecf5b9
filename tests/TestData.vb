Imports MySql.Data.MySqlClient
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Databases made from src/Schema.sql with the stand-ins' account, and settings files for the jobs.
Friend Module TestData
    Private ReadOnly DB As New POSMySQL.POSControl.CDBUtil

    Public Function NewFolder() As String
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "backend-tests", Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(folder)
        Return folder
    End Function

    ' Writes pRoMiSeManageDataSetting.xml into folder; entries are "Name=Value" of the
    ' ManageDataSetting section, overriding the dump tool folder and the backup folder, and an
    ' empty value leaves the entry out. DBName Nothing leaves it out.
    Public Function WriteSettings(ByVal folder As String, ByVal dbName As String, ParamArray entries() As String) As String
        Dim manage As New Dictionary(Of String, String) From {{"MySQLDumpPath", "/usr/bin"}, {"BackupDatabaseFolder", folder}}
        For Each entry As String In entries
            Dim parts() As String = entry.Split("="c, 2)
            manage(parts(0)) = parts(1)
        Next
        Dim front As New XElement("section", New XAttribute("name", "FrontDataSetting"), NewEntry("IPAddress", "127.0.0.1"))
        If dbName IsNot Nothing Then
            front.Add(NewEntry("DBName", dbName))
        End If
        Dim section As New XElement("section", New XAttribute("name", "ManageDataSetting"))
        For Each pair As KeyValuePair(Of String, String) In manage
            If pair.Value <> "" Then
                section.Add(NewEntry(pair.Key, pair.Value))
            End If
        Next
        Dim path As String = IO.Path.Combine(folder, "pRoMiSeManageDataSetting.xml")
        Call New XElement("profile", front, section).Save(path)
        Return path
    End Function

    Private Function NewEntry(ByVal name As String, ByVal value As String) As XElement
        Return New XElement("entry", New XAttribute("name", name), value)
    End Function

    Public Function LogText(ByVal folder As String) As String
        Return IO.File.ReadAllText(IO.Path.Combine(folder, "BackupDataLog" & Format(Now, "ddMMyyyy") & ".txt"))
    End Function

    ' Drops and makes the database from the schema and returns an open connection to it.
    Public Function CreateDatabase(ByVal dbName As String) As MySqlConnection
        Dim conn As MySqlConnection = DB.EstablishConnection("127.0.0.1", "")
        Run(conn, "DROP DATABASE IF EXISTS `" & dbName & "`; CREATE DATABASE `" & dbName & "`;")
        conn.ChangeDatabase(dbName)
        Run(conn, IO.File.ReadAllText(IO.Path.Combine(AppContext.BaseDirectory, "Schema.sql")))
        Return conn
    End Function

    Public Sub Run(ByVal conn As MySqlConnection, ByVal sql As String)
        DB.sqlExecute(sql, conn)
    End Sub

    ' The query's rows, each row's fields joined by ":" and the rows by ",".
    Public Function Rows(ByVal conn As MySqlConnection, ByVal sql As String) As String
        Dim lines As New List(Of String)
        For Each row As Data.DataRow In DB.List(sql, conn).Rows
            lines.Add(String.Join(":", row.ItemArray.Select(Function(field) Convert.ToString(field, Globalization.CultureInfo.InvariantCulture))))
        Next
        Return String.Join(",", lines)
    End Function
End Module
