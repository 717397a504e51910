' Runs the jobs against the database that tests/run.sh starts and names in DORNEVEX_CONNECTION.
' All tests stand in one class, so that xunit runs them one after another on the shared database.
Public Class SummaryMaterialInDocumentTests
    Implements IDisposable

    ''' <summary>
    ''' DORNEVEX_CONNECTION is read once per test instance; the small-packet test appends
    ''' ";Pooling=false" to this same string to open a second, separate session.
    ''' </summary>
    Private ReadOnly connectionString As String = Environment.GetEnvironmentVariable("DORNEVEX_CONNECTION")
    ''' <summary>
    ''' Each test instance owns one connection: it is opened in the constructor and closed in
    ''' Dispose, and every helper below runs its SQL on it.
    ''' </summary>
    Private ReadOnly cnn As New MySqlConnection(connectionString)
    Private ReadOnly db As New POSMySQL.POSControl.CDBUtil
    ''' <summary>
    ''' This receives the error text from the summary calls and is used as the assertion message, so
    ''' a failed call shows its own error.
    ''' </summary>
    Private errorText As String
    Private lastDocumentID As Integer

    Public Sub New()
        cnn.Open()
        ' xunit builds a new instance for every test, so clearing these tables here gives each
        ' test the same starting rows.
        For Each table In {"MaterialDept", "Materials", "UnitSmall", "ProductLevel", "DocumentType", "Document", "DocDetail"}
            Exec("Delete From " & table)
        Next
        ' The result table is dropped, so each test can only pass if its own call creates
        ' SummaryResult again.
        Exec("Drop Table If Exists SummaryResult")
        Exec("Insert Into UnitSmall Values (1, 'pcs')")
        Exec("Insert Into MaterialDept Values (1, 1), (2, 2), (3, 3)")
        ' The name with the apostrophe goes in as a parameter, so it reaches the database
        ' unchanged. SumsAmountsPerShop then checks that it comes back intact in the result.
        Exec("Insert Into Materials Values (1, 'M1', 'Flour', 1, 0, 1), (2, 'M2', @p0, 2, 0, 1), (3, 'M3', 'Old salt', 3, 1, 1)", "O'Brien")
        Exec("Insert Into ProductLevel Values (1, 'Z1', 'North Gate', 0), (2, 'A2', 'East', 0), (10, 'W10', 'Warehouse', 1), (11, 'W11', 'Backroom', 1)")
        For Each shop In {1, 2}
            ' Both shops get the same four document types. In the tests, types 2 and 17 (last
            ' column -1) reduce the shop sums, while types 1 and 25 add to them.
            Exec("Insert Into DocumentType Values (1, 2, @p0, 0, 1), (2, 2, @p0, 0, -1), (25, 2, @p0, 0, 1), (17, 2, @p0, 0, -1)", shop)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        cnn.Close()
    End Sub

    Private Sub Exec(ByVal sql As String, ByVal ParamArray values() As Object)
        Using cmd As New MySqlCommand(sql, cnn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' One document of the shop (its ShopID and ProductLevelID), dated 2026-01-15, holding pairs of material ID and amount.
    Private Sub Doc(ByVal shop As Integer, ByVal type As Integer, ByVal status As Integer, ByVal fromInvID As Integer, ByVal toInvID As Integer, ByVal ParamArray materialAmounts() As Decimal)
        ' IDs start at 1 in every test, because each instance starts this field at 0 and the
        ' Document table was emptied in the constructor.
        lastDocumentID += 1
        ' @p1 is bound twice, so the shop number fills both the shop column and the product level
        ' column.
        Exec("Insert Into Document Values (@p0, @p1, @p2, '2026-01-15', @p3, @p1, @p4, @p5)", lastDocumentID, shop, type, status, fromInvID, toInvID)
        ' The amounts are read in pairs (material, amount). For example, 1, 10, 2, 4 gives two
        ' detail rows. An odd count would index past the end of the array.
        For i As Integer = 0 To materialAmounts.Length - 1 Step 2
            Exec("Insert Into DocDetail Values (@p0, @p1, @p2, @p3)", lastDocumentID, shop, materialAmounts(i), materialAmounts(i + 1))
        Next
    End Sub

    ''' <summary>
    ''' ByShop fixes January 2026, suffix "7", shops "1,2", the SummaryResult table and the prefix
    ''' "S". Only the type, the status, the material group and the column naming vary.
    ''' </summary>
    Private Function ByShop(ByVal docType As String, Optional ByVal docStatus As String = "2", Optional ByVal groupOfMaterialGroup As String = "", Optional ByVal naming As SummaryMaterialInDocument.UseColumnNameForSummaryShop = SummaryMaterialInDocument.UseColumnNameForSummaryShop.ProductLevelID) As Boolean
        Return SummaryMaterialInDocument.CreateTableForSummaryMaterialAmountByShop(db, cnn, docType, "'2026-01-01'", "'2026-01-31'", docStatus, "7", "1,2", groupOfMaterialGroup, "SummaryResult", "S", naming, errorText)
    End Function

    Private Function ProductLevelFilteredAtToInvID(ByVal docType As String) As Boolean
        Return SummaryMaterialInDocument.CreateTableForSummaryMaterialAmountByShopDisplayProductLevelIDFilterAtToInvID(db, cnn, docType, "'2026-01-01'", "'2026-01-31'", "2", "7", "1,2", "10", "SummaryResult", "S", SummaryMaterialInDocument.UseColumnNameForSummaryShop.ProductLevelID, errorText)
    End Function

    Private Function Result() As DataTable
        Return db.List("Select * From SummaryResult Order by MaterialID", cnn)
    End Function

    ''' <summary>
    ''' The named shop columns are returned followed by SummaryAmount; for example, Amounts(row,
    ''' "S1", "S2") gives {S1, S2, SummaryAmount}.
    ''' </summary>
    Private Shared Function Amounts(ByVal row As DataRow, ByVal ParamArray columns() As String) As Decimal()
        Return columns.Concat({"SummaryAmount"}).Select(Function(c) CDec(row(c))).ToArray()
    End Function

    <Fact>
    Public Sub SumsAmountsPerShop()
        Doc(1, 1, 2, 0, 0, 1, 10, 2, 4)
        Doc(1, 2, 2, 0, 0, 1, 3)
        Doc(2, 1, 2, 0, 0, 1, 5)
        ' This call uses the overload without the material-group argument. For material 1, shop 1
        ' has 10 in type 1 and 3 in type 2, giving 10 - 3 = 7; shop 2 has 5, so the total is 12.
        Assert.True(SummaryMaterialInDocument.CreateTableForSummaryMaterialAmountByShop(db, cnn, "1,2", "'2026-01-01'", "'2026-01-31'", "2", "7", "1,2", "SummaryResult", "S", SummaryMaterialInDocument.UseColumnNameForSummaryShop.ProductLevelID, errorText), errorText)
        Dim table = Result()
        Assert.Equal(2, table.Rows.Count)
        Assert.Equal({7D, 5D, 12D}, Amounts(table.Rows(0), "S1", "S2"))
        Assert.Equal({4D, 0D, 4D}, Amounts(table.Rows(1), "S1", "S2"))
        Assert.Equal("O'Brien", CStr(table.Rows(1)("MaterialName")))
        ' No table whose name ends in the passed suffix "7" may remain after the call.
        Assert.Equal(0, db.List("Show Tables Like '%7'", cnn).Rows.Count)
    End Sub

    <Fact>
    Public Sub SumsAmountsPerReceivingInventory()
        Doc(1, 1, 2, 0, 10, 1, 6)
        Doc(2, 1, 2, 0, 11, 1, 2, 2, 3)
        ' Here the columns are per receiving inventory: material 1 has 6 in S10 and 2 in S11
        ' (total 8), and material 2 has only 3 in S11.
        Assert.True(SummaryMaterialInDocument.CreateTableForSummaryMaterialAmountByShopDisplayToInvIDFilterAtProductLevelID(db, cnn, "1", "'2026-01-01'", "'2026-01-31'", "2", "7", "1,2", "10,11", "SummaryResult", "S", SummaryMaterialInDocument.UseColumnNameForSummaryShop.ProductLevelID, errorText), errorText)
        Dim table = Result()
        Assert.Equal({6D, 2D, 8D}, Amounts(table.Rows(0), "S10", "S11"))
        Assert.Equal({0D, 3D, 3D}, Amounts(table.Rows(1), "S10", "S11"))
    End Sub

    <Fact>
    Public Sub SumsAmountsPerShopForChosenInventories()
        Doc(1, 1, 2, 0, 10, 1, 6)
        Doc(2, 1, 2, 0, 10, 1, 2)
        Doc(1, 1, 2, 0, 11, 1, 9)
        ' Only documents received by inventory 10 count: 6 from shop 1 plus 2 from shop 2 gives 8.
        ' The 9 sent to inventory 11 is left out, so one row results.
        Assert.True(ProductLevelFilteredAtToInvID("1"), errorText)
        Dim table = Result()
        Assert.Equal(1, table.Rows.Count)
        Assert.Equal({6D, 2D, 8D}, Amounts(table.Rows(0), "S1", "S2"))
    End Sub

    <Fact>
    Public Sub LaysOutTheCallersOwnAmounts()
        ' The caller builds this amounts table. The assertion at the end of this test expects the
        ' call to drop it.
        Exec("Create Table Own7 (MaterialID int, MaterialSmallAmount decimal(18,4), ProductLevelID int)")
        Exec("Insert Into Own7 Values (1, 4, 1), (1, 1.5, 2), (2, 2, 2)")
        Assert.True(SummaryMaterialInDocument.CreateTableForSummaryMaterialAmountByShopUsingOwnTempTable(db, cnn, "7", "1,2", "", "Own7", "SummaryResult", "S", SummaryMaterialInDocument.UseColumnNameForSummaryShop.ProductLevelID, errorText), errorText)
        Dim table = Result()
        Assert.Equal({4D, 1.5D, 5.5D}, Amounts(table.Rows(0), "S1", "S2"))
        Assert.Equal({0D, 2D, 2D}, Amounts(table.Rows(1), "S1", "S2"))
        Assert.Equal(0, db.List("Show Tables Like 'Own7'", cnn).Rows.Count)
    End Sub

    <Fact>
    Public Sub SpecialTypesCountOnlyFromInventoryUpToOne()
        Doc(1, 25, 2, 1, 0, 1, 5)
        Doc(1, 25, 2, 2, 0, 1, 7)
        Doc(1, 1, 2, 2, 0, 1, 3)
        ' Type 25 counts only the document whose from-inventory is 1 (5), not the one with 2 (7).
        ' Type 1 counts regardless (3), so 5 + 3 = 8.
        Assert.True(ByShop("1,25"), errorText)
        Assert.Equal({8D, 0D, 8D}, Amounts(Result().Rows(0), "S1", "S2"))
        Assert.True(ByShop("25"), errorText)
        Assert.Equal({5D, 0D, 5D}, Amounts(Result().Rows(0), "S1", "S2"))
    End Sub

    <Fact>
    Public Sub TransferTypesCountAsPositiveAmountsPerShopForChosenInventories()
        Doc(1, 17, 2, 0, 10, 1, 4)
        ' The same type 17 document gives +4 when filtered at the receiving inventory, but -4 in
        ' the plain per-shop summary.
        Assert.True(ProductLevelFilteredAtToInvID("17"), errorText)
        Assert.Equal(4D, CDec(Result().Rows(0)("S1")))
        Assert.True(ByShop("17"), errorText)
        Assert.Equal(-4D, CDec(Result().Rows(0)("S1")))
    End Sub

    <Fact>
    Public Sub EmptyStatusMeansTwo()
        Doc(1, 1, 2, 0, 0, 1, 1)
        Doc(1, 1, 1, 0, 0, 1, 10)
        ' An empty status gives the same result as "2": only the amount 1 counts. With "1,2", the
        ' status-1 document adds 10, giving 11.
        Assert.True(ByShop("1", ""), errorText)
        Assert.Equal(1D, CDec(Result().Rows(0)("S1")))
        Assert.True(ByShop("1", "1,2"), errorText)
        Assert.Equal(11D, CDec(Result().Rows(0)("S1")))
    End Sub

    <Fact>
    Public Sub MaterialGroupFilterKeepsOnlyItsMaterials()
        Doc(1, 1, 2, 0, 0, 1, 1, 2, 2)
        ' Material 2 is the only material linked to department 2 in MaterialDept, so group "2"
        ' leaves one row.
        Assert.True(ByShop("1", groupOfMaterialGroup:="2"), errorText)
        Dim table = Result()
        Assert.Equal(1, table.Rows.Count)
        Assert.Equal(2, CInt(table.Rows(0)("MaterialID")))
    End Sub

    <Fact>
    Public Sub ShopColumnsAreNamedByIDCodeOrName()
        Doc(1, 1, 2, 0, 0, 1, 10)
        Doc(2, 1, 2, 0, 0, 1, 5)
        Assert.True(ByShop("1", naming:=SummaryMaterialInDocument.UseColumnNameForSummaryShop.ProductLevelID), errorText)
        Assert.Equal({10D, 5D, 15D}, Amounts(Result().Rows(0), "S1", "S2"))
        ' Each column name is the prefix followed by the shop's code or name. Names keep their
        ' spaces, as in "SNorth Gate".
        Assert.True(ByShop("1", naming:=SummaryMaterialInDocument.UseColumnNameForSummaryShop.ProductLevelCode), errorText)
        Assert.Equal({10D, 5D, 15D}, Amounts(Result().Rows(0), "SZ1", "SA2"))
        Assert.True(ByShop("1", naming:=SummaryMaterialInDocument.UseColumnNameForSummaryShop.ProductLevelName), errorText)
        Assert.Equal({10D, 5D, 15D}, Amounts(Result().Rows(0), "SNorth Gate", "SEast"))
    End Sub

    <Fact>
    Public Sub ZeroSumIsLeftOutButDeletedMaterialThatMovedStays()
        ' Material 1 sums to 5 in shop 1 and -5 in shop 2, a total of 0, so its row is dropped.
        ' Material 3 is marked deleted but moved 2, so it stays.
        Doc(1, 1, 2, 0, 0, 1, 5, 3, 2)
        Doc(2, 2, 2, 0, 0, 1, 5)
        Assert.True(ByShop("1,2"), errorText)
        Dim table = Result()
        Assert.Equal(1, table.Rows.Count)
        Assert.Equal(3, CInt(table.Rows(0)("MaterialID")))
        Assert.Equal({2D, 0D, 2D}, Amounts(table.Rows(0), "S1", "S2"))
    End Sub

    <Fact>
    Public Sub DocTypeThatIsNoListOfNumbersReturnsFalse()
        ' A document type that is not a list of numbers makes the call return False, and errorText
        ' names the exception.
        Assert.False(ByShop("abc"))
        Assert.Contains("InvalidCastException", errorText)
    End Sub

    <Fact>
    Public Sub ResultRowsThatNeedSeveralBatchesAllArrive()
        Dim pairs As New List(Of Decimal)
        ' There are 60 materials, each with an amount equal to its own ID, so the expected row i
        ' holds 100 + i.
        For material As Integer = 100 To 159
            Exec("Insert Into Materials Values (@p0, @p1, @p1, 1, 0, 1)", material, "M" & material)
            pairs.AddRange({material, material})
        Next
        Doc(1, 1, 2, 0, 0, pairs.ToArray())
        ' The server-wide value is saved first, so that the Finally block can restore it even if
        ' the call fails.
        Dim maxAllowedPacket = db.List("Select @@global.max_allowed_packet", cnn).Rows(0)(0)
        Exec("Set Global max_allowed_packet = 2048")
        Try
            ' A global max_allowed_packet takes effect only in sessions opened after it is set.
            ' Turning pooling off makes sure this is a new session and not a reused one.
            Using smallPacketCnn As New MySqlConnection(connectionString & ";Pooling=false")
                smallPacketCnn.Open()
                Assert.True(SummaryMaterialInDocument.CreateTableForSummaryMaterialAmountByShop(db, smallPacketCnn, "1", "'2026-01-01'", "'2026-01-31'", "2", "7", "1,2", "SummaryResult", "S", SummaryMaterialInDocument.UseColumnNameForSummaryShop.ProductLevelID, errorText), errorText)
            End Using
        Finally
            Exec("Set Global max_allowed_packet = @p0", maxAllowedPacket)
        End Try
        Dim table = Result()
        Assert.Equal(60, table.Rows.Count)
        For i As Integer = 0 To 59
            Assert.Equal({100D + i, 0D, 100D + i}, Amounts(table.Rows(i), "S1", "S2"))
        Next
    End Sub

    <Fact>
    Public Sub OnlyDeletedUnmovedMaterialsGiveAnEmptyResult()
        ' Group 3 holds only material 3, which is marked deleted and has no documents, so the call
        ' succeeds with an empty table.
        Assert.True(ByShop("1", groupOfMaterialGroup:="3"), errorText)
        Assert.Equal(0, Result().Rows.Count)
    End Sub
End Class
