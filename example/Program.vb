' Runs one job with the settings file of the current directory: backup, clear or history.
Imports POSClearAndAutoBackupData

Module Program
    Function Main(ByVal args As String()) As Integer
        Select Case If(args.Length > 0, args(0), "")
            Case "backup"
                Console.WriteLine(POSClearAndBackupData.AutoBackupDatabase())
            Case "clear"
                Console.WriteLine(POSClearAndBackupData.ClearDataBeforeDate())
            Case "history"
                Console.WriteLine(POSClearAndBackupData.AutoCreateMemberSaleHistory())
            Case Else
                Console.WriteLine("usage: Example backup|clear|history")
                Return 1
        End Select
        Return 0
    End Function
End Module
