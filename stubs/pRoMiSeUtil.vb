' Stand-in for the maker's pRoMiSeUtil library, which no registry serves: formats values for SQL.
Namespace pRoMiSeUtil
    Public Class pRoMiSeUtil
        ' A quoted MySQL date literal such as '2026-12-16'.
        Public Shared Function FormatDateForMySQL(ByVal value As Date) As String
            Return "'" & value.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture) & "'"
        End Function
    End Class
End Namespace
