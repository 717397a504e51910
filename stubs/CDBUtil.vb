' Stand-in for the outside class POSMySQL.POSControl.CDBUtil: only the members that dorneVex calls,
' run on the caller's open connection through MySql.Data.
Namespace POSMySQL.POSControl
    Public Class CDBUtil
        Public Sub sqlExecute(ByVal sql As String, ByVal objCnn As MySqlConnection)
            Using cmd As New MySqlCommand(sql, objCnn)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        Public Function List(ByVal sql As String, ByVal objCnn As MySqlConnection) As DataTable
            Dim result As New DataTable
            Using adapter As New MySqlDataAdapter(sql, objCnn)
                adapter.Fill(result)
            End Using
            Return result
        End Function
    End Class
End Namespace
