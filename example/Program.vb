' Runs one summary of amounts per shop and prints the result table.
' Arguments: document types, first date, last date and, optionally, shop IDs; the database is named in DORNEVEX_CONNECTION.
Module Program
    Function Main(ByVal args() As String) As Integer
        Using cnn As New MySqlConnection(Environment.GetEnvironmentVariable("DORNEVEX_CONNECTION"))
            cnn.Open()
            Dim dbUtil As New POSMySQL.POSControl.CDBUtil
            Dim errorText As String = ""
            Dim shopIDs As String = If(args.Length > 3, args(3), "")
            If Not SummaryMaterialInDocument.CreateTableForSummaryMaterialAmountByShop(dbUtil, cnn, args(0), "'" & args(1) & "'", "'" & args(2) & "'", "", "1", shopIDs, "SummaryExample", "Shop", SummaryMaterialInDocument.UseColumnNameForSummaryShop.ProductLevelCode, errorText) Then
                Console.WriteLine(errorText)
                Return 1
            End If
            Dim table As DataTable = dbUtil.List("Select * From SummaryExample Order by MaterialID", cnn)
            Console.WriteLine(String.Join(vbTab, table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
            For Each row As DataRow In table.Rows
                Console.WriteLine(String.Join(vbTab, row.ItemArray))
            Next
        End Using
        Return 0
    End Function
End Module
