Imports MySql.Data.MySqlClient
Imports POSClearAndAutoBackupData
Imports Xunit

Public Class ClearTests
    ''' <summary>
    ''' Fields follow Remaining's order; sale 2, dated exactly 30 days back, stays, so only data
    ''' dated before that day goes, and document 2 goes although type 2 is not a sale type.
    ''' </summary>
    Private Const CLEARED As String = "2 3:2 3:2 3:3 4:3 4:0"
    ''' <summary>
    ''' Every ID and the Max row are still there: when one delete fails, the whole database's clear
    ''' must be rolled back.
    ''' </summary>
    Private Const UNTOUCHED As String = "1 2 3:1 2 3:1 2 3:1 2 3 4:1 2 3 4:1"

    ' Sales 1-3 and documents 1-4 (types 1 sale, 2 other) dated 40, 30 and 5 days back; with 30
    ' days kept, sale 1 and documents 1 and 2 go, with their details and the Max table's row.
    Private Shared Function MakeSalesAndDocuments(ByVal dbName As String) As MySqlConnection
        Dim conn As MySqlConnection = CreateDatabase(dbName)
        ' None of these rows uses type 10; only the transfer test adds a document of that type.
        Run(conn, "INSERT INTO DocumentType VALUES (1, 1), (2, 0), (10, 0);
            INSERT INTO OrderTransaction (TransactionID, ComputerID, SaleDate) VALUES
              (1, 1, CURDATE() - INTERVAL 40 DAY), (2, 1, CURDATE() - INTERVAL 30 DAY), (3, 1, CURDATE() - INTERVAL 5 DAY);
            INSERT INTO OrderDetail (OrderDetailID, TransactionID, ComputerID, ProductID) VALUES (1, 1, 1, 1), (1, 2, 1, 1), (1, 3, 1, 1);
            INSERT INTO OrderDiscountDetail (OrderDetailID, TransactionID, ComputerID) VALUES (1, 1, 1), (1, 2, 1), (1, 3, 1);
            INSERT INTO Document VALUES (1, 1, 1, CURDATE() - INTERVAL 40 DAY), (2, 1, 2, CURDATE() - INTERVAL 40 DAY),
              (3, 1, 1, CURDATE() - INTERVAL 30 DAY), (4, 1, 2, CURDATE() - INTERVAL 5 DAY);
            INSERT INTO DocumentDetail VALUES (1, 1, 1), (1, 2, 1), (1, 3, 1), (1, 4, 1);
            CREATE TABLE MaxDocumentNo (DocumentNo INT); INSERT INTO MaxDocumentNo VALUES (9);")
        Return conn
    End Function

    ' The IDs left in OrderTransaction, OrderDetail, OrderDiscountDetail, Document and
    ' DocumentDetail, then the Max table's row count.
    Private Shared Function Remaining(ByVal conn As MySqlConnection) As String
        ' GROUP_CONCAT gives NULL for an empty table, which Rows turns into an empty field, so a
        ' fully cleared table shows as nothing between two colons.
        Return Rows(conn, "SELECT (SELECT GROUP_CONCAT(TransactionID ORDER BY TransactionID SEPARATOR ' ') FROM OrderTransaction),
            (SELECT GROUP_CONCAT(TransactionID ORDER BY TransactionID SEPARATOR ' ') FROM OrderDetail),
            (SELECT GROUP_CONCAT(TransactionID ORDER BY TransactionID SEPARATOR ' ') FROM OrderDiscountDetail),
            (SELECT GROUP_CONCAT(DocumentID ORDER BY DocumentID SEPARATOR ' ') FROM Document),
            (SELECT GROUP_CONCAT(DocumentID ORDER BY DocumentID SEPARATOR ' ') FROM DocumentDetail),
            (SELECT COUNT(*) FROM MaxDocumentNo)")
    End Function

    ''' <summary>
    ''' Both databases are named in one DBName value split on ";", and each must end up cleared in
    ''' the same way.
    ''' </summary>
    <Fact>
    Public Sub ClearsSalesAndDocumentsBeforeTheKeptDaysInEachDatabase()
        Dim folder As String = NewFolder()
        Using first = MakeSalesAndDocuments("backend_clear"), second = MakeSalesAndDocuments("backend_clear_2")
            Assert.True(POSClearAndBackupData.ClearDataBeforeDate(WriteSettings(folder, "backend_clear;backend_clear_2", "NumberDayForKeepData=30")))

            Assert.Equal(CLEARED, Remaining(first))
            Assert.Equal(CLEARED, Remaining(second))
        End Using
    End Sub

    <Fact>
    Public Sub AnEarlierTransferDocumentKeepsDataFromItsDate()
        Dim folder As String = NewFolder()
        Using conn = MakeSalesAndDocuments("backend_clear")
            ' Document 5 is of type 10 and dated 45 days back; document 6 and sale 4 are dated 50
            ' days back.
            Run(conn, "INSERT INTO Document VALUES (5, 1, 10, CURDATE() - INTERVAL 45 DAY), (6, 1, 2, CURDATE() - INTERVAL 50 DAY);
                INSERT INTO OrderTransaction (TransactionID, ComputerID, SaleDate) VALUES (4, 1, CURDATE() - INTERVAL 50 DAY);")

            Assert.True(POSClearAndBackupData.ClearDataBeforeDate(WriteSettings(folder, "backend_clear", "NumberDayForKeepData=30")))

            ' The cut moves from 30 to 45 days back: sale 4 and document 6 go, while sale 1 and
            ' documents 1, 2 and 5, dated 40 and 45 days back, stay; the Max table is still
            ' emptied.
            Assert.Equal("1 2 3:1 2 3:1 2 3:1 2 3 4 5:1 2 3 4:0", Remaining(conn))
        End Using
    End Sub

    ''' <summary>
    ''' The missing database fails at connect and backend_clear_fail fails at its DocumentDetail
    ''' delete; both are logged, the job still returns True, and backend_clear, listed last, is
    ''' cleared.
    ''' </summary>
    <Fact>
    Public Sub AnUnreachableOrFailingDatabaseIsLoggedAndTheNextIsCleared()
        Dim folder As String = NewFolder()
        Using failing = MakeSalesAndDocuments("backend_clear_fail"), good = MakeSalesAndDocuments("backend_clear")
            ' SIGNAL makes each row delete on DocumentDetail raise an error, so this database's
            ' clear cannot finish.
            Run(failing, "CREATE TRIGGER KeepDetail BEFORE DELETE ON DocumentDetail FOR EACH ROW SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'kept'")

            Assert.True(POSClearAndBackupData.ClearDataBeforeDate(WriteSettings(folder, "backend_nosuchdb;backend_clear_fail;backend_clear", "NumberDayForKeepData=30")))

            Assert.Equal(UNTOUCHED, Remaining(failing))
            Assert.Equal(CLEARED, Remaining(good))
            Dim log As String = LogText(folder)
            Assert.Contains("Can't establish database (backend_nosuchdb)", log)
            Assert.Contains("Clear Data Error At Delete Data From Database (backend_clear_fail)", log)
        End Using
    End Sub
End Class
