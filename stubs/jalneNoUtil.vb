' Stand-in for the outside class jalneNoUtil.jalneNoUtil: only the member that dorneVex calls.
Namespace jalneNoUtil
    Public Class jalneNoUtil
        ' Makes text safe inside a single-quoted MySQL string literal.
        Public Shared Function ReplaceSuitableStringForSQL(ByVal text As String) As String
            Return text.Replace("\", "\\").Replace("'", "''")
        End Function
    End Class
End Namespace
