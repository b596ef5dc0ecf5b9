' Stand-in for the maker's POSMySQL library, which no registry serves: opens a connection to a
' MySQL database with its own account and runs SQL on it.
Imports MySql.Data.MySqlClient

Namespace POSMySQL.POSControl
    Public Class CDBUtil
        Public Const DB_USER As String = "pos"
        Public Const DB_PASSWORD As String = "pos"

        Public Function EstablishConnection(ByVal host As String, ByVal dbName As String) As MySqlConnection
            Dim builder As New MySqlConnectionStringBuilder
            builder.Server = host
            builder.Database = dbName
            builder.UserID = DB_USER
            builder.Password = DB_PASSWORD
            Dim conn As New MySqlConnection(builder.ConnectionString)
            conn.Open()
            Return conn
        End Function

        Public Function List(ByVal sql As String, ByVal conn As MySqlConnection) As DataTable
            Dim dt As New DataTable
            Dim adapter As New MySqlDataAdapter(sql, conn)
            adapter.Fill(dt)
            Return dt
        End Function

        Public Function sqlExecute(ByVal sql As String, ByVal conn As MySqlConnection) As Integer
            Dim cmd As New MySqlCommand(sql, conn)
            Return cmd.ExecuteNonQuery()
        End Function
    End Class
End Namespace
