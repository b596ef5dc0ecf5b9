' Shared database routines, each taking a CDBUtil and an open MySQL connection. One rebuilds
' per-member top-product and sale-history summary tables, another lists shop or inventory levels,
' and two work out which sale and document dates fall before a deletion cutoff. That cutoff is the
' earlier of a keep window counted back from today and the latest date of document type 10. The
' date list passes through a scratch table that is dropped before and after use, so overlapping
' calls on one database would share it.
Imports pRoMiSeMySQLBackupAndRestore
Imports pRoMiSeUtil
Imports AMS.Profile

Friend Class ClearAndAutoBackupSQL
    Public Shared Function GenerateMemberSaleHistory(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal displayNumber As Integer) As Integer
        Dim strSql As String
        ' Both summary tables are emptied first, so each call rebuilds them completely and a
        ' member with no matching transactions ends with no rows.
        dbUtil.sqlExecute("delete from MemberTopSaleProduct", objCnn)
        dbUtil.sqlExecute("delete from MemberSaleHistory", objCnn)

        ' Only members having a transaction of status 2 are processed, and Distinct keeps each
        ' member to one loop pass; the per-member queries below do not repeat this status filter.
        strSql = "Select Distinct(MemberDiscountID) AS MemberID From OrderTransaction Where MemberDiscountID > 0 AND TransactionStatusID = 2 "
        Dim dt As DataTable = dbUtil.List(strSql, objCnn)
        For i As Integer = 0 To dt.Rows.Count - 1
            ' generate Top sale product
            strSql = "INSERT INTO MemberTopSaleProduct(SaleAmount, ProductCode, MemberID) " & _
                     "SELECT SUM(od.Amount) AS totalAmount, p.ProductCode, ot.MemberDiscountID " & _
                     "FROM OrderTransaction ot, OrderDetail od , Products p " & _
                     "WHERE ot.TransactionID = od.TransactionID " & _
                     "AND ot.ComputerID = od.ComputerID AND  od.ProductID = p.ProductID " & _
                     "AND od.ProductSetType IN (0,1) AND od.OrderStatusID IN (1,5) AND  " & _
                     "ot.MemberDiscountID = " & dt.Rows(i)("MemberID") & " " & _
                     "GROUP BY p.ProductCode, ot.MemberDiscountID " & _
                     "ORDER BY TotalAmount DESC LIMIT 0," & displayNumber
            ' LIMIT 0,displayNumber keeps the highest summed amounts; with displayNumber 5 and a
            ' member who bought 8 product codes, the 3 lowest totals are not stored.
            dbUtil.sqlExecute(strSql, objCnn)

            ' generate sale history
            strSql = "INSERT INTO MemberSaleHistory " & _
                     "(SalePrice, SaleDate, MemberID, VisitTime, ShopID, ShopName) " & _
                     "SELECT SUM(odd.SalePrice) AS SalePrice, ot.SaleDate, ot.MemberDiscountID, ot.PaidTime, " & _
                     " ot.ShopID, pl.ProductLevelName  " & _
                     "FROM OrderTransaction ot, OrderDetail od , Products p, OrderDiscountDetail odd, ProductLevel pl " & _
                     "WHERE ot.TransactionID = od.TransactionID " & _
                     "AND ot.ComputerID = od.ComputerID AND  od.ComputerID = odd.ComputerID " & _
                     "AND od.TransactionID = odd.TransactionID AND  od.OrderDetailID = odd.OrderDetailID " & _
                     "AND od.ProductID = p.ProductID AND  od.ProductSetType IN (0,1) " & _
                     "AND od.OrderStatusID IN (1,5) AND ot.ShopID = pl.ProductLevelID AND  " & _
                     "ot.MemberDiscountID = " & dt.Rows(i)("MemberID") & " " & _
                     "GROUP BY ot.SaleDate, ot.MemberDiscountID, " & _
                     "ot.PaidTime, ot.ShopID, pl.ProductLevelName " & _
                     "ORDER BY ot.SaleDate DESC LIMIT 0," & displayNumber
            ' Grouping by sale date, paid time and shop gives one row per visit, with the shop
            ' name taken from the ProductLevel row whose ID equals ShopID, and only the
            ' displayNumber latest sale dates are kept.
            dbUtil.sqlExecute(strSql, objCnn)
        Next
    End Function
    Public Shared Function GetAllShopInDB(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim strSQL As String

        ' A shop here is any product level flagged IsShop or IsInv.
        strSQL = "Select ProductLevelID From ProductLevel Where IsShop = 1 Or IsInv = 1 "
        Return dbUtil.List(strSQL, objCnn)
    End Function

    Public Shared Function GetLastTransferStockDocumentDate(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As Date

        Dim strSQL As String

        strSQL = "Select Max(DocumentDate) as DocumentDate From Document " & _
                  "Where DocumentTypeID = 10 "

        Dim dt As DataTable = dbUtil.List(strSQL, objCnn)
        If dt.Rows.Count = 0 Then
            Return DateTime.MinValue
        End If

        ' Max over no matching rows still returns one row holding NULL, so this check covers the
        ' case of no transfer documents; MinValue is the caller's "none found" marker.
        If Not IsDBNull(dt.Rows(0)("DocumentDate")) Then
            Return CType(dt.Rows(0)("DocumentDate"), Date)
        Else
            Return DateTime.MinValue
        End If

    End Function

    Public Shared Function GetTransactionSaleDateAndDocumentDateForDeleteData(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal deleteBefore As Integer) As DataTable


        Dim KeepDataFromDate As Date = Now.AddDays(-deleteBefore).Date
        Dim LastTransferStockDocumentDate As Date = GetLastTransferStockDocumentDate(dbUtil, objCnn)

        Dim strCutOffDate As String
        ' The cutoff is the earlier of the two dates: if keep-from is day 100 and the last
        ' transfer is day 90, day 90 is used, so nothing after the last transfer is listed; with a
        ' transfer on day 110, day 100 is used.
        If LastTransferStockDocumentDate = DateTime.MinValue Then
            strCutOffDate = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(KeepDataFromDate)
        ElseIf KeepDataFromDate > LastTransferStockDocumentDate Then
            strCutOffDate = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(LastTransferStockDocumentDate)
        Else : strCutOffDate = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(KeepDataFromDate)
        End If

        Dim strSql As String

        strSql = "Drop Table If Exists DeleteDateTemp; "
        dbUtil.sqlExecute(strSql, objCnn)

        strSql = "Create Table If Not Exists DeleteDateTemp (DeleteDate date NULL); "
        dbUtil.sqlExecute(strSql, objCnn)

        ' Strict less-than keeps the cutoff day itself out of the list, and UNION merges dates
        ' present in both tables.
        strSql = "Insert INTO DeleteDateTemp(DeleteDate) " & _
                 "Select SaleDate From OrderTransaction Where SaleDate < " & strCutOffDate & " " & _
                 " UNION Select DocumentDate From Document Where DocumentDate < " & strCutOffDate
        dbUtil.sqlExecute(strSql, objCnn)

        ' NULL dates are dropped and the result is sorted oldest first.
        strSql = "Select Distinct DeleteDate From DeleteDateTemp Where NOT (DeleteDate IS NULL) Order by DeleteDate "
        Dim dt As DataTable = dbUtil.List(strSql, objCnn)

        strSql = "Drop Table If Exists DeleteDateTemp; "
        dbUtil.sqlExecute(strSql, objCnn)

        Return dt

    End Function

End Class
