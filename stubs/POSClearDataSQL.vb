' Stand-in for the maker's POSClearDataSQL library, which no registry serves: deletes a date's
' sales and documents inside the caller's transaction.
Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient

Namespace POSClearDataSQL
    Public Class ClearDataInDBMySQL
        Private Const DOCUMENTDETAIL_DELETE As String = "DELETE dd FROM DocumentDetail dd JOIN Document d ON dd.DocumentID = d.DocumentID AND dd.ShopID = d.ShopID"

        ' The sale document type IDs as a list for IN (...); -1 stands in when there are none.
        Public Shared Function GetAllSaleDocumentType(ByVal db As CDBUtil, ByVal conn As MySqlConnection) As String
            Dim ids As New List(Of String) From {"-1"}
            For Each row As DataRow In db.List("SELECT DocumentTypeID FROM DocumentType WHERE IsSaleDocument = 1", conn).Rows
                ids.Add(CStr(row("DocumentTypeID")))
            Next
            Return String.Join(",", ids)
        End Function

        Public Shared Function ListAllTableFromDatabase(ByVal db As CDBUtil, ByVal conn As MySqlConnection, ByVal dbName As String) As DataTable
            Dim cmd As New MySqlCommand("SELECT TABLE_NAME AS TableName FROM information_schema.TABLES WHERE TABLE_SCHEMA = @db AND TABLE_TYPE = 'BASE TABLE'", conn)
            cmd.Parameters.AddWithValue("@db", dbName)
            Dim dt As New DataTable
            Call New MySqlDataAdapter(cmd).Fill(dt)
            Return dt
        End Function

        ' Deletes the sales of saleDate and its documents of the sale types, from the listed tables
        ' only; shopID -1 means every shop.
        Public Shared Sub DeleteSaleInSelectDate(ByVal db As CDBUtil, ByVal conn As MySqlConnection, ByVal trans As MySqlTransaction, ByVal saleDate As Date, ByVal tables As DataTable, ByVal shopID As Integer, ByVal saleDocTypes As String)
            Dim sale As String = " WHERE ot.SaleDate = @date" & ShopFilter("ot", shopID)
            Dim document As String = " WHERE d.DocumentDate = @date AND d.DocumentTypeID IN (" & saleDocTypes & ")" & ShopFilter("d", shopID)
            Dim deletes(,) As String = {
                {"OrderDetail", "DELETE od FROM OrderDetail od JOIN OrderTransaction ot ON od.TransactionID = ot.TransactionID AND od.ComputerID = ot.ComputerID" & sale},
                {"OrderDiscountDetail", "DELETE odd FROM OrderDiscountDetail odd JOIN OrderTransaction ot ON odd.TransactionID = ot.TransactionID AND odd.ComputerID = ot.ComputerID" & sale},
                {"OrderTransaction", "DELETE ot FROM OrderTransaction ot" & sale},
                {"DocumentDetail", DOCUMENTDETAIL_DELETE & document},
                {"Document", "DELETE d FROM Document d" & document}}
            For i As Integer = 0 To deletes.GetLength(0) - 1
                If tables.Select("TableName = '" & deletes(i, 0) & "'").Length > 0 Then
                    Execute(conn, trans, deletes(i, 1), saleDate.Date, shopID)
                End If
            Next
        End Sub

        ' Deletes the documents of sqlDate (a quoted SQL date) with their details: those whose type
        ' is in docTypes when inDocTypes is True, else those whose type is not.
        Public Shared Sub DeleteDocumentDetail(ByVal db As CDBUtil, ByVal conn As MySqlConnection, ByVal trans As MySqlTransaction, ByVal sqlDate As String, ByVal docTypes As String, ByVal inDocTypes As Boolean)
            Dim document As String = " WHERE d.DocumentDate = " & sqlDate & " AND d.DocumentTypeID " & If(inDocTypes, "IN (", "NOT IN (") & docTypes & ")"
            Execute(conn, trans, DOCUMENTDETAIL_DELETE & document, Nothing, -1)
            Execute(conn, trans, "DELETE d FROM Document d" & document, Nothing, -1)
        End Sub

        ' Empties every table of the connected database whose name starts with Max.
        Public Shared Sub DeleteAllMaxTable(ByVal db As CDBUtil, ByVal conn As MySqlConnection, ByVal trans As MySqlTransaction)
            For Each row As DataRow In ListAllTableFromDatabase(db, conn, conn.Database).Rows
                If CStr(row("TableName")).StartsWith("Max") Then
                    Execute(conn, trans, "DELETE FROM `" & CStr(row("TableName")) & "`", Nothing, -1)
                End If
            Next
        End Sub

        Private Shared Function ShopFilter(ByVal tableAlias As String, ByVal shopID As Integer) As String
            If shopID = -1 Then
                Return ""
            End If
            Return " AND " & tableAlias & ".ShopID = @shop"
        End Function

        Private Shared Sub Execute(ByVal conn As MySqlConnection, ByVal trans As MySqlTransaction, ByVal sql As String, ByVal saleDate As Object, ByVal shopID As Integer)
            Dim cmd As New MySqlCommand(sql, conn, trans)
            cmd.Parameters.AddWithValue("@date", saleDate)
            cmd.Parameters.AddWithValue("@shop", shopID)
            cmd.ExecuteNonQuery()
        End Sub
    End Class
End Namespace
