Imports POSClearAndAutoBackupData
Imports Xunit

Public Class HistoryTests
    ' Member 7 buys in three transactions, member 8 in one, member 9 only in transactions that are
    ' not status 2; the limit of 2 cuts member 7's products and visits.
    <Fact>
    Public Sub RebuildsEachMembersTopProductsAndLatestVisits()
        Dim folder As String = NewFolder()
        Using conn = CreateDatabase("backend_history")
            ' ProductLevel supplies the name "Main Shop" that the history rows carry for shop 1;
            ' member 9's OLD row must vanish, so the table is rebuilt rather than added to.
            Run(conn, "INSERT INTO ProductLevel VALUES (1, 'Main Shop', 1, 0);
                INSERT INTO Products VALUES (1, 'P1'), (2, 'P2'), (3, 'P3');
                INSERT INTO OrderTransaction (TransactionID, ComputerID, ShopID, SaleDate, PaidTime, TransactionStatusID, MemberDiscountID) VALUES
                  (1, 1, 1, '2026-01-01', '2026-01-01 10:00:00', 2, 7), (2, 1, 1, '2026-01-02', '2026-01-02 10:00:00', 2, 7),
                  (3, 1, 1, '2026-01-03', '2026-01-03 10:00:00', 2, 7), (4, 1, 1, '2026-01-01', '2026-01-01 11:00:00', 2, 8),
                  (5, 1, 1, '2026-01-01', '2026-01-01 12:00:00', 1, 9);
                INSERT INTO OrderDetail (OrderDetailID, TransactionID, ComputerID, ProductID, Amount) VALUES
                  (1, 1, 1, 1, 100), (2, 1, 1, 2, 50), (3, 1, 1, 3, 20), (1, 2, 1, 1, 30), (1, 3, 1, 3, 5), (1, 4, 1, 2, 10), (1, 5, 1, 1, 40);
                INSERT INTO OrderDiscountDetail (OrderDetailID, TransactionID, ComputerID, SalePrice) VALUES
                  (1, 1, 1, 90), (2, 1, 1, 45), (3, 1, 1, 20), (1, 2, 1, 30), (1, 3, 1, 5), (1, 4, 1, 10), (1, 5, 1, 40);
                INSERT INTO MemberTopSaleProduct VALUES (9, 'OLD', 1);")

            Assert.True(POSClearAndBackupData.AutoCreateMemberSaleHistory(WriteSettings(folder, "backend_history", "NumberOfTopSaleRecordPerMember=2")))

            ' Top products sum Amount, not SalePrice, over member 7's status-2 transactions: P1
            ' 100 + 30 = 130, P2 50, P3 20 + 5 = 25, so P3 falls outside the top 2; member 9 gets
            ' no rows.
            Assert.Equal("7:P1:130,7:P2:50,8:P2:10", Rows(conn, "SELECT MemberID, ProductCode, CAST(SaleAmount AS SIGNED) FROM MemberTopSaleProduct ORDER BY MemberID, SaleAmount DESC"))
            ' Each visit is one transaction with its SalePrice total, newest first: member 7 keeps
            ' transactions 3 (5) and 2 (30), and transaction 1 (90 + 45 + 20 = 155) drops out as
            ' the oldest.
            Assert.Equal("7:2026-01-03:1:Main Shop:5,7:2026-01-02:1:Main Shop:30,8:2026-01-01:1:Main Shop:10",
                         Rows(conn, "SELECT MemberID, DATE_FORMAT(SaleDate, '%Y-%m-%d'), ShopID, ShopName, CAST(SalePrice AS SIGNED) FROM MemberSaleHistory ORDER BY MemberID, SaleDate DESC"))
        End Using
    End Sub
End Class
