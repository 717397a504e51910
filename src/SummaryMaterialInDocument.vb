Imports POSMySQL.POSControl.CDBUtil
Imports MySql.Data.MySqlClient
Imports System.Text
Public Class SummaryMaterialInDocument
    ''' <summary>
    ''' Chooses which ProductLevel column supplies each shop's column name in the result table. The
    ''' same choice sets the order of the shop columns: ProductLevelOrder first, then that column,
    ''' then ProductLevelID.
    ''' </summary>
    Public Enum UseColumnNameForSummaryShop
        ProductLevelID = 0
        ProductLevelCode = 1
        ProductLevelName = 2
    End Enum
    ''' <summary>
    ''' Chooses which document column fills the ProductLevelID column of the per-staff summary
    ''' table, and which filters apply. The pivot step treats whatever lands there as the shop key.
    ''' </summary>
    Private Enum UsingShopColumnType
        UsingProductLevelIDNormalDocument = 0
        UsingProductLevelIDFilterFromToInvID = 1
        UsingToInvIDFilterFromProductLevelID = 2
    End Enum

    ''' <summary>
    ''' Passes an empty material-group list, so every material joined to a dept and unit is
    ''' included.
    ''' </summary>
    Public Shared Function CreateTableForSummaryMaterialAmountByShop(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal docType As String, ByVal docStartDate As String, ByVal docToDate As String, ByVal docStatus As String, ByVal staffID As String, ByVal groupOfShopID As String, ByVal resultTableName As String, ByVal prefixColumnShopName As String, ByVal columnNameForEachShop As UseColumnNameForSummaryShop, ByRef errorText As String) As Boolean
        Return CreateTableForSummaryMaterialAmountByShop(dbUtil, objCnn, docType, docStartDate, docToDate, docStatus, staffID, groupOfShopID, "", resultTableName, prefixColumnShopName, columnNameForEachShop, errorText)
    End Function
    ''' <summary>
    ''' groupOfShopID becomes the ProductLevelID filter. The ToInvID filter is left empty, because
    ''' the normal-document mode never reads it.
    ''' </summary>
    Public Shared Function CreateTableForSummaryMaterialAmountByShop(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal docType As String, ByVal docStartDate As String, ByVal docToDate As String, ByVal docStatus As String, ByVal staffID As String, ByVal groupOfShopID As String, ByVal groupOfMaterialGroup As String, ByVal resultTableName As String, ByVal prefixColumnShopName As String, ByVal columnNameForEachShop As UseColumnNameForSummaryShop, ByRef errorText As String) As Boolean
        Return CreateTableForSummaryMaterialAmountByShopByDisplayType(dbUtil, objCnn, docType, docStartDate, docToDate, docStatus, staffID, groupOfShopID, "", groupOfMaterialGroup, resultTableName, prefixColumnShopName, columnNameForEachShop, errorText, UsingShopColumnType.UsingProductLevelIDNormalDocument)
    End Function

    ''' <summary>
    ''' An empty groupOfMaterialGroup means no material-group filter is applied.
    ''' </summary>
    Public Shared Function CreateTableForSummaryMaterialAmountByShopDisplayToInvIDFilterAtProductLevelID(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal docType As String, ByVal docStartDate As String, ByVal docToDate As String, ByVal docStatus As String, ByVal staffID As String, ByVal groupOfProductLevelID As String, ByVal groupOfToInvID As String, ByVal resultTableName As String, ByVal prefixColumnShopName As String, ByVal columnNameForEachShop As UseColumnNameForSummaryShop, ByRef errorText As String) As Boolean
        Return CreateTableForSummaryMaterialAmountByShopDisplayToInvIDFilterAtProductLevelID(dbUtil, objCnn, docType, docStartDate, docToDate, docStatus, staffID, groupOfProductLevelID, groupOfToInvID, "", resultTableName, prefixColumnShopName, columnNameForEachShop, errorText)
    End Function
    ''' <summary>
    ''' Summary amounts are keyed by d.ToInvID instead of d.ProductLevelID. groupOfToInvID then
    ''' becomes the shop list for the pivot, so those IDs must also exist as ProductLevelID values
    ''' in ProductLevel to get columns.
    ''' </summary>
    Public Shared Function CreateTableForSummaryMaterialAmountByShopDisplayToInvIDFilterAtProductLevelID(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal docType As String, ByVal docStartDate As String, ByVal docToDate As String, ByVal docStatus As String, ByVal staffID As String, ByVal groupOfProductLevelID As String, ByVal groupOfToInvID As String, ByVal groupOfMaterialGroup As String, ByVal resultTableName As String, ByVal prefixColumnShopName As String, ByVal columnNameForEachShop As UseColumnNameForSummaryShop, ByRef errorText As String) As Boolean
        Return CreateTableForSummaryMaterialAmountByShopByDisplayType(dbUtil, objCnn, docType, docStartDate, docToDate, docStatus, staffID, groupOfProductLevelID, groupOfToInvID, groupOfMaterialGroup, resultTableName, prefixColumnShopName, columnNameForEachShop, errorText, UsingShopColumnType.UsingToInvIDFilterFromProductLevelID)
    End Function
    ''' <summary>
    ''' Passes an empty material-group list through to the full overload below.
    ''' </summary>
    Public Shared Function CreateTableForSummaryMaterialAmountByShopDisplayProductLevelIDFilterAtToInvID(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal docType As String, ByVal docStartDate As String, ByVal docToDate As String, ByVal docStatus As String, ByVal staffID As String, ByVal groupOfProductLevelID As String, ByVal groupOfToInvID As String, ByVal resultTableName As String, ByVal prefixColumnShopName As String, ByVal columnNameForEachShop As UseColumnNameForSummaryShop, ByRef errorText As String) As Boolean
        Return CreateTableForSummaryMaterialAmountByShopDisplayProductLevelIDFilterAtToInvID(dbUtil, objCnn, docType, docStartDate, docToDate, docStatus, staffID, groupOfProductLevelID, groupOfToInvID, "", resultTableName, prefixColumnShopName, columnNameForEachShop, errorText)
    End Function
    ''' <summary>
    ''' Keys amounts by d.ProductLevelID and can also narrow documents by d.ToInvID.
    ''' groupOfProductLevelID is the shop list used for the pivot.
    ''' </summary>
    Public Shared Function CreateTableForSummaryMaterialAmountByShopDisplayProductLevelIDFilterAtToInvID(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal docType As String, ByVal docStartDate As String, ByVal docToDate As String, ByVal docStatus As String, ByVal staffID As String, ByVal groupOfProductLevelID As String, ByVal groupOfToInvID As String, ByVal groupOfMaterialGroup As String, ByVal resultTableName As String, ByVal prefixColumnShopName As String, ByVal columnNameForEachShop As UseColumnNameForSummaryShop, ByRef errorText As String) As Boolean
        Return CreateTableForSummaryMaterialAmountByShopByDisplayType(dbUtil, objCnn, docType, docStartDate, docToDate, docStatus, staffID, groupOfProductLevelID, groupOfToInvID, groupOfMaterialGroup, resultTableName, prefixColumnShopName, columnNameForEachShop, errorText, UsingShopColumnType.UsingProductLevelIDFilterFromToInvID)
    End Function

    ''' <summary>
    ''' Builds two tables suffixed with staffID: the material list and the per-material, per-shop
    ''' amount sums. It then hands both to CreateAndInsertDataIntoSummaryMaterialAmountByShop to
    ''' build the pivoted result. Every list argument is a comma-separated string pasted into an SQL
    ''' IN clause. docStartDate and docToDate are pasted unquoted, so they must already be valid SQL
    ''' literals or expressions. On any exception the method returns False with ex.ToString in
    ''' errorText, and the temp tables are left behind.
    ''' </summary>
    Private Shared Function CreateTableForSummaryMaterialAmountByShopByDisplayType(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal docType As String, ByVal docStartDate As String, ByVal docToDate As String, ByVal docStatus As String, ByVal staffID As String, ByVal groupOfProductLevelID As String, ByVal groupOfToInvID As String, ByVal groupOfMaterialGroup As String, ByVal resultTableName As String, ByVal prefixColumnShopName As String, ByVal columnNameForEachShop As UseColumnNameForSummaryShop, ByRef errorText As String, ByVal shopColumnType As UsingShopColumnType) As Boolean
        Dim groupOfShopIDToCreateSummaryMaterialAmount As String = ""
        ' A blank status list falls back to DocumentStatus 2 for every mode.
        If Trim(docStatus) = "" Then
            docStatus = "2"
        End If
        Try
            ' The staffID suffix gives each staff their own working tables. Dropping first clears
            ' any leftovers from an earlier run that failed before its cleanup.
            Dim sql As String = "Drop Table If Exists SummaryMaterialAmount" & staffID & ";"
            dbUtil.sqlExecute(sql, objCnn)
            ' One row per material and grouping key. The ProductLevelID column holds either
            ' ProductLevelID or ToInvID, depending on the mode.
            sql = "Create Table If Not Exists SummaryMaterialAmount" & staffID & " (MaterialID int NOT NULL, MaterialSmallAmount decimal(18,4), ProductLevelID int NOT NULL); "
            dbUtil.sqlExecute(sql, objCnn)
            ' The index on MaterialID serves the later join against the material list.
            sql = "ALTER TABLE SummaryMaterialAmount" & staffID & " ADD INDEX  SummaryMaterialAmount" & staffID & "Index (MaterialID);"
            dbUtil.sqlExecute(sql, objCnn)

            sql = "Drop Table If Exists SelectMaterialForSummary" & staffID & ";"
            dbUtil.sqlExecute(sql, objCnn)
            ' MaterialID is the primary key, so each material appears once. This is what lets the
            ' pivot emit one result row per material.
            sql = "Create Table If Not Exists SelectMaterialForSummary" & staffID & " (MaterialID int NOT NULL, MaterialCode varchar(20) NULL, MaterialName varchar(100) NULL,  MaterialDeptID int NOT NULL, Deleted tinyint NOT NULL, UnitSmallID int NOT NULL,  UnitSmallName varchar(50) NULL,  PRIMARY KEY  (MaterialID)); "
            dbUtil.sqlExecute(sql, objCnn)
            ' The implicit inner joins drop materials whose dept or small unit has no matching
            ' row.
            sql = "Insert INTO SelectMaterialForSummary" & staffID & "(MaterialID, MaterialCode,  MaterialName, MaterialDeptID, Deleted, UnitSmallID, UnitSmallName) Select m.MaterialID, m.MaterialCode, m.MaterialName, m.MaterialDeptID, m.Deleted,   m.UnitSmallID, us.UnitSmallName From MaterialDept md, Materials m, UnitSmall us Where m.MaterialDeptID = md.MaterialDeptID AND m.UnitSmallID = us.UnitSmallID "
            If groupOfMaterialGroup <> "" Then
                sql &= " AND md.MaterialGroupID IN (" & groupOfMaterialGroup & ") "
            End If
            dbUtil.sqlExecute(sql, objCnn)

            Select Case shopColumnType
                Case UsingShopColumnType.UsingProductLevelIDNormalDocument
                    ' Entries are separated by plain commas. CInt below throws on a blank or
                    ' non-numeric entry, and the Catch reports it through errorText.
                    Dim arrOfDocType() As String = Split(docType, ",")
                    Dim ordinaryDocTypeFilter As String = ""
                    Dim specialDocTypeFilter As String = ""
                    For i As Integer = 0 To arrOfDocType.Length - 1
                        Select Case CInt(arrOfDocType(i))
                            ' Types 25 and 1001 are counted only when d.FromInvID <= 1. All other
                            ' types are counted without that condition.
                            Case 25, 1001
                                specialDocTypeFilter &= arrOfDocType(i) & ", "
                            Case Else
                                ordinaryDocTypeFilter &= arrOfDocType(i) & ", "
                        End Select
                    Next

                    If ordinaryDocTypeFilter <> "" Then
                        ' Mid with Len - 2 strips the trailing ", ". For docType "1,25,3" the
                        ' ordinary list becomes " d.DocumentTypeID IN (1, 3) " and the special
                        ' list " d.DocumentTypeID IN (25) AND d.FromInvID <= 1 ".
                        ordinaryDocTypeFilter = " d.DocumentTypeID IN (" & Mid(ordinaryDocTypeFilter, 1, Len(ordinaryDocTypeFilter) - 2) & ") "
                    End If
                    If specialDocTypeFilter <> "" Then
                        specialDocTypeFilter = " d.DocumentTypeID IN (" & Mid(specialDocTypeFilter, 1, Len(specialDocTypeFilter) - 2) & ") AND d.FromInvID <= 1 "
                    End If
                    ' When both lists are present they are ORed inside one parenthesised AND, so
                    ' the FromInvID condition binds only to the special types. Continuing the
                    ' example gives " AND (( d.DocumentTypeID IN (1, 3) ) OR ( d.DocumentTypeID IN
                    ' (25) AND d.FromInvID <= 1 )) ".
                    If ordinaryDocTypeFilter <> "" And specialDocTypeFilter <> "" Then
                        ordinaryDocTypeFilter = " AND ((" & ordinaryDocTypeFilter & ") OR (" & specialDocTypeFilter & ")) "
                    ElseIf specialDocTypeFilter <> "" Then
                        ordinaryDocTypeFilter = " AND " & specialDocTypeFilter
                    Else
                        ordinaryDocTypeFilter = " AND " & ordinaryDocTypeFilter
                    End If

                    ' Each detail quantity is multiplied by its type's MovementInStock before
                    ' summing, so movements of opposite sign cancel within a material and shop.
                    ' Joining through SelectMaterialForSummary restricts the sum to the selected
                    ' materials.
                    sql = "Insert INTO SummaryMaterialAmount" & staffID & "(MaterialID, MaterialSmallAmount, ProductLevelID)  Select dd.ProductID, Sum(dd.UnitSmallAmount * dt.MovementInStock), d.ProductLevelID From Document d, DocDetail dd, DocumentType dt, SelectMaterialForSummary" & staffID & " m Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND  d.DocumentDate >= " & docStartDate & " AND d.DocumentDate <= " & docToDate & " AND  d.DocumentStatus IN (" & docStatus & ") AND  m.MaterialID = dd.ProductID AND dt.DocumentTypeID = d.DocumentTypeID AND dt.LangID = 2 AND  dt.ShopID = d.ShopID AND dt.ComputerID = 0 " & ordinaryDocTypeFilter
                    If groupOfProductLevelID <> "" Then
                        sql &= " AND d.ProductLevelID IN (" & groupOfProductLevelID & ") "
                    End If
                    sql &= " Group by dd.ProductID, d.ProductLevelID "
                    ' The same ProductLevelID list later selects which shop columns the result
                    ' table gets.
                    groupOfShopIDToCreateSummaryMaterialAmount = groupOfProductLevelID
                Case UsingShopColumnType.UsingToInvIDFilterFromProductLevelID
                    ' d.ToInvID is written into the ProductLevelID column and docType goes
                    ' straight into IN here, so types 25 and 1001 get no FromInvID condition in
                    ' this mode.
                    sql = "Insert INTO SummaryMaterialAmount" & staffID & "(MaterialID, MaterialSmallAmount, ProductLevelID)  Select dd.ProductID, Sum(dd.UnitSmallAmount * dt.MovementInStock), d.ToInvID From Document d, DocDetail dd, DocumentType dt, SelectMaterialForSummary" & staffID & " m Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND  d.DocumentDate >= " & docStartDate & " AND d.DocumentDate <= " & docToDate & " AND  d.DocumentTypeID In (" & docType & ") AND d.DocumentStatus In (" & docStatus & ") AND  m.MaterialID = dd.ProductID AND dt.DocumentTypeID = d.DocumentTypeID AND dt.LangID = 2 AND  dt.ShopID = d.ShopID AND dt.ComputerID = 0 "
                    If groupOfProductLevelID <> "" Then
                        sql &= " AND d.ProductLevelID IN (" & groupOfProductLevelID & ") "
                    End If
                    If groupOfToInvID <> "" Then
                        sql &= " AND d.ToInvID IN (" & groupOfToInvID & ") "
                    End If
                    ' Grouping by ToInvID yields one sum per material per destination inventory.
                    sql &= " Group by dd.ProductID, d.ToInvID "
                    groupOfShopIDToCreateSummaryMaterialAmount = groupOfToInvID
                Case UsingShopColumnType.UsingProductLevelIDFilterFromToInvID
                    Dim sumMaterialAmount As String
                    ' The comparison is against the whole docType string. Only a single "17" or
                    ' "1002" sums raw quantities; a list such as "17,1002" falls to the
                    ' MovementInStock multiplier.
                    Select Case docType
                        Case "17", "1002"
                            sumMaterialAmount = "Sum(dd.UnitSmallAmount * 1) "
                        Case Else
                            sumMaterialAmount = "Sum(dd.UnitSmallAmount * dt.MovementInStock) "
                    End Select
                    sql = "Insert INTO SummaryMaterialAmount" & staffID & "(MaterialID, MaterialSmallAmount, ProductLevelID)  Select dd.ProductID, " & sumMaterialAmount & ", d.ProductLevelID From Document d, DocDetail dd, DocumentType dt, SelectMaterialForSummary" & staffID & " m Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND  d.DocumentDate >= " & docStartDate & " AND d.DocumentDate <= " & docToDate & " AND  d.DocumentTypeID In (" & docType & ") AND d.DocumentStatus IN (" & docStatus & ") AND  m.MaterialID = dd.ProductID AND dt.DocumentTypeID = d.DocumentTypeID AND dt.LangID = 2 AND  dt.ShopID = d.ShopID AND dt.ComputerID = 0 "
                    If groupOfProductLevelID <> "" Then
                        sql &= " AND d.ProductLevelID IN (" & groupOfProductLevelID & ") "
                    End If
                    If groupOfToInvID <> "" Then
                        sql &= " AND d.ToInvID IN (" & groupOfToInvID & ") "
                    End If
                    ' Rows are grouped by ProductLevelID even though ToInvID may also filter, so
                    ' several destinations collapse into one amount per shop.
                    sql &= " Group by dd.ProductID, d.ProductLevelID "
                    groupOfShopIDToCreateSummaryMaterialAmount = groupOfProductLevelID
            End Select

            dbUtil.sqlExecute(sql, objCnn)
        Catch ex As Exception
            errorText = ex.ToString
            Return False
        End Try
        ' Runs only after the Try succeeded, so the pivot never reads a half-built summary table.
        Return CreateAndInsertDataIntoSummaryMaterialAmountByShop(dbUtil, objCnn, staffID, groupOfShopIDToCreateSummaryMaterialAmount, groupOfMaterialGroup, "SummaryMaterialAmount" & staffID, resultTableName, prefixColumnShopName, columnNameForEachShop, errorText)
    End Function

    ''' <summary>
    ''' For callers that have already filled their own summary table. That table is joined on
    ''' MaterialID, ProductLevelID and MaterialSmallAmount, so it needs those columns. Only the
    ''' material list is rebuilt here. The caller's table is dropped once the pivot succeeds.
    ''' </summary>
    Public Shared Function CreateTableForSummaryMaterialAmountByShopUsingOwnTempTable(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal staffID As String, ByVal groupOfShopID As String, ByVal groupOfMaterialGroup As String, ByVal summaryMaterialAmountTempTableName As String, ByVal resultTableName As String, ByVal prefixColumnShopName As String, ByVal columnNameForEachShop As UseColumnNameForSummaryShop, ByRef errorText As String) As Boolean
        Try
            Dim sql As String
            sql = "Drop Table If Exists SelectMaterialForSummary" & staffID & ";"
            dbUtil.sqlExecute(sql, objCnn)
            sql = "Create Table If Not Exists SelectMaterialForSummary" & staffID & " (MaterialID int NOT NULL, MaterialCode varchar(20) NULL, MaterialName varchar(100) NULL,  MaterialDeptID int NOT NULL, Deleted tinyint NOT NULL, UnitSmallID int NOT NULL,  UnitSmallName varchar(50) NULL,  PRIMARY KEY  (MaterialID)); "
            dbUtil.sqlExecute(sql, objCnn)
            sql = "Insert INTO SelectMaterialForSummary" & staffID & "(MaterialID, MaterialCode,  MaterialName, MaterialDeptID, Deleted, UnitSmallID, UnitSmallName) Select m.MaterialID, m.MaterialCode, m.MaterialName, m.MaterialDeptID,  m.Deleted, m.UnitSmallID, us.UnitSmallName From MaterialDept md, Materials m, UnitSmall us Where m.MaterialDeptID = md.MaterialDeptID AND m.UnitSmallID = us.UnitSmallID "
            ' An empty material-group string keeps every material that has a dept and unit.
            If groupOfMaterialGroup <> "" Then
                sql &= " AND md.MaterialGroupID IN (" & groupOfMaterialGroup & ") "
            End If
            dbUtil.sqlExecute(sql, objCnn)
        Catch ex As Exception
            errorText = ex.ToString
            Return False
        End Try
        ' groupOfShopID is used as given to select ProductLevel rows, both for the column list and
        ' for the join.
        Return CreateAndInsertDataIntoSummaryMaterialAmountByShop(dbUtil, objCnn, staffID, groupOfShopID, groupOfMaterialGroup, summaryMaterialAmountTempTableName, resultTableName, prefixColumnShopName, columnNameForEachShop, errorText)
    End Function

    ''' <summary>
    ''' Pivots the per-shop sums into one row per material, with one decimal column per shop plus
    ''' SummaryAmount. Shop columns are created in the order of the shop query. The amount query
    ''' sorts by MaterialID and then by the same shop order with the same shop filter. Because of
    ''' that, each material's consecutive rows line up one-to-one with the shop columns. Rows are
    ''' written as batched multi-row INSERTs kept under the server packet limit. On success both
    ''' working tables are dropped and errorText is cleared.
    ''' </summary>
    Private Shared Function CreateAndInsertDataIntoSummaryMaterialAmountByShop(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal staffID As String, ByVal groupOfShopID As String, ByVal groupOfMaterialGroup As String, ByVal summaryMaterialAmountTempTableName As String, ByVal resultTableName As String, ByVal prefixColumnShopName As String, ByVal columnNameForEachShop As UseColumnNameForSummaryShop, ByRef errorText As String) As Boolean
        Try
            Dim sql As String = "Select ProductLevelID, ProductLevelName, ProductLevelCode From ProductLevel "
            ' With no list, every ProductLevel row becomes a shop column.
            If groupOfShopID <> "" Then
                sql &= "Where ProductLevelID IN (" & groupOfShopID & ") "
            End If
            Dim orderOfShop As String = " ProductLevelOrder, ProductLevelID "
            Select Case columnNameForEachShop
                Case UseColumnNameForSummaryShop.ProductLevelCode
                    orderOfShop = " ProductLevelOrder, ProductLevelCode, ProductLevelID "
                Case UseColumnNameForSummaryShop.ProductLevelID
                    orderOfShop = " ProductLevelOrder, ProductLevelID "
                Case UseColumnNameForSummaryShop.ProductLevelName
                    orderOfShop = " ProductLevelOrder, ProductLevelName, ProductLevelID "
            End Select
            sql &= " Order by" & orderOfShop
            ' This row order is the column order of the result table and must match the ordering
            ' of the amount query below.
            Dim listShop As DataTable = dbUtil.List(sql, objCnn)

            sql = "Drop Table If Exists " & resultTableName & ";"
            dbUtil.sqlExecute(sql, objCnn)
            Dim sqlToCreateTable As String = "Create Table If Not Exists " & resultTableName & " (MaterialID int NOT NULL, MaterialCode varchar(50) NULL, MaterialName varchar(100) NULL,  MaterialDeptID int NOT NULL, Deleted tinyint NOT NULL, UnitSmallID int NOT NULL,  UnitSmallName varchar(50) NULL "
            Dim sqlToInsertDataSummaryMaterialAmountByShop As String = "Insert INTO " & resultTableName & "(MaterialID, MaterialCode,  MaterialName, MaterialDeptID, Deleted, UnitSmallID, UnitSmallName "
            For i As Integer = 0 To listShop.Rows.Count - 1
                ' Names are backtick-quoted, so codes or names with spaces work. Two shops
                ' producing the same name make the CREATE fail, which is caught and returned as
                ' False.
                sqlToCreateTable &= ", `" & prefixColumnShopName
                Select Case columnNameForEachShop
                    Case UseColumnNameForSummaryShop.ProductLevelCode
                        sqlToCreateTable &= listShop.Rows.Item(i).Item("ProductLevelCode")
                        sqlToInsertDataSummaryMaterialAmountByShop &= ", `" & prefixColumnShopName & listShop.Rows.Item(i).Item("ProductLevelCode") & "`"
                    Case UseColumnNameForSummaryShop.ProductLevelID
                        sqlToCreateTable &= listShop.Rows.Item(i).Item("ProductLevelID")
                        sqlToInsertDataSummaryMaterialAmountByShop &= ", `" & prefixColumnShopName & listShop.Rows.Item(i).Item("ProductLevelID") & "`"
                    Case UseColumnNameForSummaryShop.ProductLevelName
                        sqlToCreateTable &= listShop.Rows.Item(i).Item("ProductLevelName")
                        sqlToInsertDataSummaryMaterialAmountByShop &= ", `" & prefixColumnShopName & listShop.Rows.Item(i).Item("ProductLevelName") & "`"
                End Select
                ' NOT NULL is safe here because missing sums are written as 0, never NULL.
                sqlToCreateTable &= "` decimal(18,4) NOT NULL "
            Next
            sqlToCreateTable &= ", SummaryAmount decimal(18,4)); "
            ' The header ends in VALUES, and each batch starts from it again.
            sqlToInsertDataSummaryMaterialAmountByShop &= ", SummaryAmount) VALUES "
            dbUtil.sqlExecute(sqlToCreateTable, objCnn)
            sqlToCreateTable = "ALTER TABLE " & resultTableName & " ADD INDEX MaterialIDIndex (MaterialID);"
            dbUtil.sqlExecute(sqlToCreateTable, objCnn)

            sql = "Show Variables "
            ' Reads max_allowed_packet from the server so that each INSERT batch stays within what
            ' one statement may carry.
            Dim serverVariables As DataTable = dbUtil.List(sql, objCnn)
            ' This default applies only if the variable is not found in the list.
            Dim maxAllowedPacket As Integer = 1048000
            For i As Integer = 0 To serverVariables.Rows.Count - 1
                If serverVariables.Rows(i)("Variable_Name") = "max_allowed_packet" Then
                    maxAllowedPacket = CInt(serverVariables.Rows(i)("Value"))
                    Exit For
                End If
            Next
            ' A 10% margin is kept. For example, a 4194304-byte limit gives a threshold of
            ' CInt(3774873.6) = 3774874 characters.
            maxAllowedPacket = CInt(0.9 * maxAllowedPacket)

            ' The INNER JOIN has no ON, so it is a cross join: every selected shop is paired with
            ' every selected material. The LEFT JOIN leaves MaterialSmallAmount NULL where no sum
            ' exists, so each material gets exactly one row per shop.
            sql = "Select pl.ProductLevelID, m.MaterialID, m.Deleted, sm.MaterialSmallAmount, " & _
            " m.UnitSmallName, m.UnitSmallID, m.MaterialCode, m.MaterialName, m.MaterialDeptID From ProductLevel pl Inner Join SelectMaterialForSummary" & staffID & " m LEFT OUTER JOIN " & summaryMaterialAmountTempTableName & " sm ON " & _
            " pl.ProductLevelID = sm.ProductLevelID AND m.MaterialID = sm.MaterialID "
            If groupOfShopID <> "" Then
                sql &= " Where pl.ProductLevelID IN (" & groupOfShopID & ") "
            End If
            ' Sorting by MaterialID first keeps each material's rows together. The shop order
            ' inside matches the column order of the CREATE.
            sql &= "Order by m.MaterialID," & orderOfShop
            Dim materialAmountByShop As DataTable = dbUtil.List(sql, objCnn)

            ' Holds the tuple being built for the current material; it is closed with its total
            ' once the next material starts.
            Dim sqlInsertDataIntoSummaryMaterialAmountByShop As String = ""
            Dim insertDataIntoSummaryMaterialAmountByShopStringBuilder As New StringBuilder(sqlToInsertDataSummaryMaterialAmountByShop)
            ' Running character count of the current batch, compared against maxAllowedPacket.
            Dim numLetterOfInsertDataIntoSummaryMaterialAmountByShopStringBuilder As Integer = Len(sqlToInsertDataSummaryMaterialAmountByShop)
            Dim isFirstTime As Boolean = True
            Dim isNewMaterialID As Boolean = False
            Dim tempMaterialID As Integer
            Dim tempDeleted As Integer
            Dim tempSummaryAmount As Decimal
            Dim summaryAmountOfMaterial As Decimal

            ' The loop runs one step past the last row. That extra step is treated as a new
            ' material so the final pending tuple is closed and queued.
            For i As Integer = 0 To materialAmountByShop.Rows.Count
                If i = materialAmountByShop.Rows.Count Then
                    isNewMaterialID = True
                Else
                    ' A change of MaterialID from the previous row marks the start of a new
                    ' material.
                    If tempMaterialID <> materialAmountByShop.Rows(i)("MaterialID") Then
                        isNewMaterialID = True
                    Else
                        isNewMaterialID = False
                    End If
                End If


                If isNewMaterialID = True Then
                    ' tempDeleted and summaryAmountOfMaterial still describe the previous material
                    ' here. A deleted material whose amounts total 0 is dropped without being
                    ' written.
                    If tempDeleted = 1 And summaryAmountOfMaterial = 0 Then
                    Else
                        ' At i = 0 there is no previous material to close.
                        If i <> 0 Then
                            ' Appends the material's total as the last value, matching the
                            ' SummaryAmount column.
                            sqlInsertDataIntoSummaryMaterialAmountByShop &= ", " & summaryAmountOfMaterial & ")"
                            ' The + 2 covers the ", " separator that may precede the tuple in the
                            ' batch.
                            numLetterOfInsertDataIntoSummaryMaterialAmountByShopStringBuilder += Len(sqlInsertDataIntoSummaryMaterialAmountByShop) + 2
                            ' Once the count reaches the limit, the batch built so far is executed
                            ' before the pending tuple is added. A fresh batch is then started
                            ' from the header.
                            If numLetterOfInsertDataIntoSummaryMaterialAmountByShopStringBuilder >= maxAllowedPacket Then
                                insertDataIntoSummaryMaterialAmountByShopStringBuilder.Append(";")
                                dbUtil.sqlExecute(insertDataIntoSummaryMaterialAmountByShopStringBuilder.ToString(), objCnn)
                                insertDataIntoSummaryMaterialAmountByShopStringBuilder = New StringBuilder(sqlToInsertDataSummaryMaterialAmountByShop)
                                numLetterOfInsertDataIntoSummaryMaterialAmountByShopStringBuilder = Len(sqlToInsertDataSummaryMaterialAmountByShop)
                                isFirstTime = True
                            End If
                            ' The first tuple of a batch follows VALUES directly; later ones are
                            ' comma-separated.
                            If isFirstTime Then
                                insertDataIntoSummaryMaterialAmountByShopStringBuilder.Append(sqlInsertDataIntoSummaryMaterialAmountByShop)
                                isFirstTime = False
                            Else
                                insertDataIntoSummaryMaterialAmountByShopStringBuilder.Append(", " & sqlInsertDataIntoSummaryMaterialAmountByShop)
                            End If
                        End If
                    End If


                    ' Resets the running total before the new material's rows are added.
                    summaryAmountOfMaterial = 0
                    If i = materialAmountByShop.Rows.Count Then
                        Exit For
                    End If

                    ' Starts the new tuple with the material's descriptive columns, in the same
                    ' order as the INSERT column list. Text values go through
                    ' ReplaceSuitableStringForSQL before being single-quoted.
                    sqlInsertDataIntoSummaryMaterialAmountByShop = "(" & materialAmountByShop.Rows.Item(i).Item("MaterialID") & _
                    ", '" & jalneNoUtil.jalneNoUtil.ReplaceSuitableStringForSQL(materialAmountByShop.Rows.Item(i).Item("MaterialCode")) & _
                    "', '" & jalneNoUtil.jalneNoUtil.ReplaceSuitableStringForSQL(materialAmountByShop.Rows.Item(i).Item("MaterialName")) & "', " & materialAmountByShop.Rows.Item(i).Item("MaterialDeptID") & _
                    ", " & materialAmountByShop.Rows.Item(i).Item("Deleted") & ", " & materialAmountByShop.Rows.Item(i).Item("UnitSmallID") & _
                    ", '" & jalneNoUtil.jalneNoUtil.ReplaceSuitableStringForSQL(materialAmountByShop.Rows.Item(i).Item("UnitSmallName")) & "' "
                End If
                tempMaterialID = materialAmountByShop.Rows.Item(i).Item("MaterialID")
                tempDeleted = materialAmountByShop.Rows.Item(i).Item("Deleted")
                ' A NULL from the LEFT JOIN means no movement for that shop. It is written as 0
                ' and adds nothing to the total.
                If Not IsDBNull(materialAmountByShop.Rows.Item(i).Item("MaterialSmallAmount")) Then
                    tempSummaryAmount = CDec(materialAmountByShop.Rows.Item(i).Item("MaterialSmallAmount"))
                    summaryAmountOfMaterial += tempSummaryAmount
                Else
                    tempSummaryAmount = 0
                End If
                ' One value is appended per shop row, in the shop column order. For example,
                ' material 7 with sums 5 and NULL becomes "(7, ... , 5, 0" and is later closed
                ' with ", 5)".
                sqlInsertDataIntoSummaryMaterialAmountByShop &= ", " & tempSummaryAmount
            Next
            ' If isFirstTime is still True, no tuple was queued since the last flush, so nothing
            ' is executed.
            If Not isFirstTime Then
                insertDataIntoSummaryMaterialAmountByShopStringBuilder.Append(";")
                dbUtil.sqlExecute(insertDataIntoSummaryMaterialAmountByShopStringBuilder.ToString(), objCnn)
            End If
            ' Removes active materials whose net total is 0, even if individual shops had nonzero
            ' amounts. Together with the skip above, zero-total rows are dropped for Deleted
            ' values 0 and 1.
            sql = "Delete From " & resultTableName & " Where Deleted = 0 AND SummaryAmount = 0 "
            dbUtil.sqlExecute(sql, objCnn)

        Catch ex As Exception
            errorText = ex.ToString
            Return False
        End Try
        ' Cleanup runs only on success. It drops the summary table that was passed in, which in
        ' the own-temp-table path is the caller's table.
        Dim sql1 As String = "Drop Table If Exists " & summaryMaterialAmountTempTableName & ";"
        dbUtil.sqlExecute(sql1, objCnn)
        sql1 = "Drop Table If Exists SelectMaterialForSummary" & staffID & ";"
        dbUtil.sqlExecute(sql1, objCnn)
        errorText = ""
        Return True
    End Function

End Class
