Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports pRoMiSeUtil.pRoMiSeUtil
Imports POSDBSQLFront.POSUtilSQL
Imports CostingClass.pRoMiSeCosting

''' <summary>
''' Every member is Shared and keeps no state of its own. Each call receives the CDBUtil helper and
''' an open MySqlConnection. The SQL text is built by concatenation: string values pass through
''' ReplaceSuitableStringForSQL, while numbers, ID lists and date arguments go in exactly as given.
''' </summary>
Public Class ExportTRCloudSQL

    ''' <summary>
    ''' Reads the whole export configuration table. The callers below treat it as a single row keyed
    ''' by ID = 1.
    ''' </summary>
    Public Shared Function GetExportTRCloudSetting(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        Try
            Dim sSQL As String

            sSQL = "Select * From ExportDataToTRCloud_ConfigSetting "

            ' The Select * result also carries the table's column list, whatever the row count.
            GetExportTRCloudSetting = dbUtil.List(sSQL, objCnn)

        Catch ex As Exception
            ' Any failure returns an empty DataTable with no rows or columns, so callers cannot
            ' tell a failed read from a missing configuration. A missing table is one such
            ' failure.
            GetExportTRCloudSetting = New DataTable
        End Try
    End Function

    ''' <summary>
    ''' Writes every export setting into the row with ID = 1, creating that row first if the table
    ''' is empty. The return value is whatever sqlExecute reports for the final UPDATE. All
    ''' statements run on the caller's transaction, so the caller decides whether the insert and the
    ''' update commit together.
    ''' </summary>
    Public Shared Function UpdateExportConfigSetting(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                     ByVal origin As String, ByVal companyID As String, ByVal passKey As String, ByVal encryptHeader As String, _
                                                     ByVal url_PO As String, ByVal url_Sale As String, ByVal url_DRO As String, ByVal url_Transfer As String, _
                                                     ByVal url_ROtransfer As String, ByVal url_TransferStock As String, ByVal url_PrepaidRefund As String, _
                                                     ByVal docTypeForExportPO As String, ByVal docTypeForExportDRO As String, _
                                                     ByVal docTypeForExportTransfer As String, ByVal docTypeForExportROTransfer As String, _
                                                     ByVal amountFormat As String, ByVal priceFormat As String, _
                                                     ByVal exportStatusPO As String, ByVal exportStatusSale As String, ByVal exportStatusDRO As String, _
                                                     ByVal exportStatusTransfer As String, ByVal exportStatusROTransfer As String, ByVal exportStatusTransferStock As String, _
                                                     ByVal exportPOType As Integer, ByVal accountFormulaPO As String, ByVal accountFormulaDRO As String, _
                                                     ByVal accountFormulaTransfer As String, ByVal accountFormulaROTransfer As String, _
                                                     ByVal approveStatusDRO As String, ByVal approveStatusTransfer As String, ByVal approveStatusROTransfer As String, _
                                                     ByVal glEntryDRO As String, ByVal glEntryTransfer As String, ByVal glEntryROTransfer As String, _
                                                     ByVal noDayForAutoExport As Integer, ByVal groupProductBy As Integer, ByVal serviceChargeAsProduct As Integer, _
                                                     ByVal scProductCode As String, ByVal scProductName As String, ByVal notSendDataForFreeBill As Integer, _
                                                     ByVal exportSaleAs1TransactionPerDay As Integer, ByVal exportDiscountToEachProduct As Integer, _
                                                     ByVal exportSaleIncludeProductCost As Integer, ByVal exportSaleProductCostText As String) As Integer
        Dim sSQL As String
        Dim dt As DataTable

        sSQL = "Select * From ExportDataToTRCloud_ConfigSetting "
        ' This read serves two purposes: it tells whether the ID = 1 row exists, and through
        ' dt.Columns it tells which optional columns this database has.
        dt = dbUtil.List(sSQL, objCnn, objTrans)

        ' An empty table gets a bare row with ID = 1 so that the UPDATE below has a target.
        ' Without it the UPDATE would match nothing and no settings would be saved.
        If dt.Rows.Count = 0 Then
            ' Only ID is given, so every other column of the new row takes its database default
            ' until the UPDATE fills it.
            sSQL = "Insert INTO ExportDataToTRCloud_ConfigSetting(ID) VALUES(1); "
            dbUtil.sqlExecute(sSQL, objCnn, objTrans)
        End If

        ' Collects the SET clauses for columns that may be absent from the table. Each fragment
        ' starts with ", " so it can be appended directly after another assignment.
        Dim extraSQL As String = ""

        ' If the column is absent, the matching argument is silently dropped. For example, a table
        ' without ExportSale_GroupProductBy keeps no record of groupProductBy, and the save still
        ' succeeds.
        If dt.Columns.Contains("ExportSale_GroupProductBy") Then extraSQL &= ", ExportSale_GroupProductBy = " & groupProductBy

        ' The single WebService_URL_DRO column is checked, but eight columns are written. The code
        ' assumes all eight exist together with it.
        If dt.Columns.Contains("WebService_URL_DRO") Then

            extraSQL &= ", WebService_URL_DRO = '" & ReplaceSuitableStringForSQL(url_DRO) & "', " & _
                        "WebService_URL_Transfer = '" & ReplaceSuitableStringForSQL(url_Transfer) & "', " & _
                        "WebService_URL_TransferStock = '" & ReplaceSuitableStringForSQL(url_TransferStock) & "', " & _
                        "DocumentTypeForExportToDRO = '" & ReplaceSuitableStringForSQL(docTypeForExportDRO) & "', " & _
                        "DocumentTypeForExportToTransfer = '" & ReplaceSuitableStringForSQL(docTypeForExportTransfer) & "', " & _
                        "ExportTextStatus_DRO = '" & ReplaceSuitableStringForSQL(exportStatusDRO) & "', " & _
                        "ExportTextStatus_Transfer = '" & ReplaceSuitableStringForSQL(exportStatusTransfer) & "', " & _
                        "ExportTextStatus_TransferStock = '" & ReplaceSuitableStringForSQL(exportStatusTransferStock) & "' "

        End If

        ' As above, one column stands for the four account-formula columns written together.
        If dt.Columns.Contains("AccountFormula_PO") Then

            extraSQL &= ", AccountFormula_PO = '" & ReplaceSuitableStringForSQL(accountFormulaPO) & "', " & _
                        "AccountFormula_DRO = '" & ReplaceSuitableStringForSQL(accountFormulaDRO) & "', " & _
                        "AccountFormula_Transfer = '" & ReplaceSuitableStringForSQL(accountFormulaTransfer) & "', " & _
                        "AccountFormula_ROTransfer = '" & ReplaceSuitableStringForSQL(accountFormulaROTransfer) & "' "

        End If

        ' The presence of ApproveStatus_DRO implies the Transfer and ROTransfer approve-status
        ' columns too.
        If dt.Columns.Contains("ApproveStatus_DRO") Then

            extraSQL &= ", ApproveStatus_DRO = '" & ReplaceSuitableStringForSQL(approveStatusDRO) & "', " & _
                        "ApproveStatus_Transfer = '" & ReplaceSuitableStringForSQL(approveStatusTransfer) & "', " & _
                        "ApproveStatus_ROTransfer = '" & ReplaceSuitableStringForSQL(approveStatusROTransfer) & "' "

        End If

        ' The presence of GLEntry_DRO implies the Transfer and ROTransfer GL entry columns too.
        If dt.Columns.Contains("GLEntry_DRO") Then

            extraSQL &= ", GLEntry_DRO = '" & ReplaceSuitableStringForSQL(glEntryDRO) & "', " & _
                        "GLEntry_Transfer = '" & ReplaceSuitableStringForSQL(glEntryTransfer) & "', " & _
                        "GLEntry_ROTransfer = '" & ReplaceSuitableStringForSQL(glEntryROTransfer) & "' "

        End If

        ' Numeric flag written without quotes, unlike the text settings above.
        If dt.Columns.Contains("ExportSaleOneTransactionPerDay") Then

            extraSQL &= ", ExportSaleOneTransactionPerDay = " & exportSaleAs1TransactionPerDay

        End If


        ' The prepaid-refund URL is checked on its own column and added only when that column is
        ' present.
        If dt.Columns.Contains("WebService_URL_PrepaidRefund") Then extraSQL &= ", WebService_URL_PrepaidRefund = '" & ReplaceSuitableStringForSQL(url_PrepaidRefund) & "' "

        ' This block also carries ExportDataPOType. The PO type is therefore stored only when
        ' WebService_URL_ROTransfer exists, even though it concerns PO export.
        If dt.Columns.Contains("WebService_URL_ROTransfer") Then

            extraSQL &= ", WebService_URL_ROTransfer = '" & ReplaceSuitableStringForSQL(url_ROtransfer) & "', " & _
                        "DocumentTypeForExportToROTransfer = '" & ReplaceSuitableStringForSQL(docTypeForExportROTransfer) & "', " & _
                        "ExportTextStatus_ROTransfer = '" & ReplaceSuitableStringForSQL(exportStatusROTransfer) & "', " & _
                        "ExportDataPOType = " & exportPOType & " "

        End If

        ' Each of these three flags is checked and appended separately, so any mix of them may be
        ' present.
        If dt.Columns.Contains("ExportSaleIncludeProductCost") Then extraSQL &= ", ExportSaleIncludeProductCost = " & exportSaleIncludeProductCost & " "

        If dt.Columns.Contains("ExportSaleProductCostText") Then extraSQL &= ", ExportSaleProductCostText = '" & ReplaceSuitableStringForSQL(exportSaleProductCostText) & "' "

        If dt.Columns.Contains("ExportDiscountToEachItem") Then extraSQL &= ", ExportDiscountToEachItem = " & exportDiscountToEachProduct & " "

        ' Builds the SET list. The base columns are always written, and extraSQL is spliced in
        ' right after the NoDayForAutoExport value. If no optional column exists, extraSQL is
        ' empty and that assignment is followed straight by ", ConvertServiceChargeToProduct".
        sSQL = "Update ExportDataToTRCloud_ConfigSetting Set " & _
               "WebService_WebOrigin = '" & ReplaceSuitableStringForSQL(origin) & "', " & _
               "WebService_CompanyID = '" & ReplaceSuitableStringForSQL(companyID) & "', " & _
               "WebService_PassKey = '" & ReplaceSuitableStringForSQL(passKey) & "', " & _
               "WebService_EncryptHead = '" & ReplaceSuitableStringForSQL(encryptHeader) & "', " & _
               "WebService_URL_PO = '" & ReplaceSuitableStringForSQL(url_PO) & "', " & _
               "WebService_URL_Sale = '" & ReplaceSuitableStringForSQL(url_Sale) & "', " & _
               "DocumentTypeForExportToPO = '" & ReplaceSuitableStringForSQL(docTypeForExportPO) & "', " & _
               "AmountFormat = '" & ReplaceSuitableStringForSQL(amountFormat) & "', " & _
               "PriceFormat = '" & ReplaceSuitableStringForSQL(priceFormat) & "', " & _
               "ExportTextStatus_PO = '" & ReplaceSuitableStringForSQL(exportStatusPO) & "', " & _
               "ExportTextStatus_Sale = '" & ReplaceSuitableStringForSQL(exportStatusSale) & "', " & _
               "NoDayForAutoExport = " & noDayForAutoExport & extraSQL & ", " & _
               "ConvertServiceChargeToProduct = " & serviceChargeAsProduct & ", " & _
               "ServiceChargeProductCode = '" & ReplaceSuitableStringForSQL(scProductCode) & "', " & _
               "ServiceChargeProductName = '" & ReplaceSuitableStringForSQL(scProductName) & "', " & _
               "NotSendDataForFreeBill = " & notSendDataForFreeBill & " " & _
               " Where ID = 1"

        ' Depends on the ID = 1 row existing, which the insert above guarantees within the same
        ' transaction.
        UpdateExportConfigSetting = dbUtil.sqlExecute(sSQL, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Lists undeleted product levels with ID above 1 for choosing a shop. A level qualifies when
    ''' MasterShop is non-zero, or when both MasterShop and MasterShopLink are zero. Levels with
    ''' MasterShop = 0 but a non-zero MasterShopLink are left out. Rows are ordered by code, then
    ''' name.
    ''' </summary>
    Public Shared Function ListMasterShop(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        Dim sSQL As String

        sSQL = "Select ProductLevelID, ProductLevelCode, ProductLevelName " & _
               "From ProductLevel Where Deleted = 0 AND ProductLevelID > 1 AND (" & _
               "(MasterShop <> 0) OR (MasterShop = 0 AND MasterShopLink = 0)) " & _
               "Order By ProductLevelCode, ProductLevelName "

        ListMasterShop = dbUtil.List(sSQL, objCnn)
    End Function

    ''' <summary>
    ''' Lists undeleted levels flagged IsShop = 1 whose MasterShop is 0, excluding IDs 0 and 1,
    ''' ordered by code and name.
    ''' </summary>
    Public Shared Function ListAllShopData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        Dim sSQL As String

        sSQL = "Select pl.ProductLevelID, pl.ProductLevelCode, pl.ProductLevelName " & _
                " From ProductLevel pl Where Deleted = 0 AND IsShop = 1 AND ProductLevelID > 1 AND MasterShop = 0 " & _
                "Order By ProductLevelCode, ProductLevelName "

        ListAllShopData = dbUtil.List(sSQL, objCnn)
    End Function

    ''' <summary>
    ''' Returns every account formula row ordered by its formula text. These are the AccountID
    ''' values that payment mappings refer to.
    ''' </summary>
    Public Shared Function ListAccountFormula(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        Dim sSQL As String

        sSQL = "Select * From ExportDataToTRCloud_AccountFormula " & _
                "Order By AccountFormula "

        ListAccountFormula = dbUtil.List(sSQL, objCnn)
    End Function

    ''' <summary>
    ''' Adds an account formula under a new AccountID and returns that ID. The ID is computed in
    ''' code as the current maximum plus one.
    ''' </summary>
    Public Shared Function InsertAccountFormula(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                ByVal accountFormula As String, ByVal description As String) As Integer
        Dim sSQL As String
        Dim dt As DataTable
        Dim accountID As Integer

        ' MAX over an empty table still returns one row, holding NULL. Both checks below therefore
        ' lead to ID 1 for a new table.
        sSQL = "Select Max(AccountID) as MaxAccountID From ExportDataToTRCloud_AccountFormula "

        dt = dbUtil.List(sSQL, objCnn, objTrans)

        If dt.Rows.Count = 0 Then
            accountID = 1
        Else
            If IsDBNull(dt.Rows(0)("MaxAccountID")) Then
                accountID = 1
            Else
                ' Worked example: if the largest AccountID is 7, the new formula gets 8. Gaps left
                ' by deleted rows are never reused below the maximum.
                accountID = dt.Rows(0)("MaxAccountID") + 1
            End If
        End If

        sSQL = "Insert INTO ExportDataToTRCloud_AccountFormula(AccountID, AccountFormula, Description) " & _
               "VALUES(" & accountID & ", '" & ReplaceSuitableStringForSQL(accountFormula) & "', '" & _
               ReplaceSuitableStringForSQL(description) & "') "

        ' The read and the insert share objTrans. The new ID is returned even if sqlExecute
        ' reports no row written.
        dbUtil.sqlExecute(sSQL, objCnn, objTrans)

        InsertAccountFormula = accountID
    End Function

    ''' <summary>
    ''' Rewrites the text and description of one formula by AccountID. Mappings keep pointing to the
    ''' same ID, so they follow the new text.
    ''' </summary>
    Public Shared Function UpdateAccountFormula(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                              ByVal accountID As Integer, ByVal accountFormula As String, ByVal description As String) As Integer
        Dim sSQL As String

        sSQL = "Update ExportDataToTRCloud_AccountFormula Set AccountFormula = '" & ReplaceSuitableStringForSQL(accountFormula) & "', " & _
                "Description = '" & ReplaceSuitableStringForSQL(description) & "' " & _
                "Where AccountID = " & accountID

        UpdateAccountFormula = dbUtil.sqlExecute(sSQL, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Deletes only the formula row, not its payment mappings. Use CheckCanDeleteAccountFormula
    ''' first, or DeleteMappingPaymentAccountFormulaByAccountID, to deal with rows that still
    ''' reference this AccountID.
    ''' </summary>
    Public Shared Function DeleteAccountFormula(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                ByVal accountID As Integer) As Integer
        Dim sSQL As String

        sSQL = "Delete From ExportDataToTRCloud_AccountFormula Where AccountID = " & accountID
        DeleteAccountFormula = dbUtil.sqlExecute(sSQL, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Returns True only when no payment-type mapping row uses the AccountID. Any single mapping
    ''' row blocks deletion.
    ''' </summary>
    Public Shared Function CheckCanDeleteAccountFormula(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal accountID As Integer) As Boolean
        Dim sSQL As String
        Dim dt As DataTable

        sSQL = "Select * From ExportDataToTRCloud_MappingPaymentForAccountFormula ma  " & _
                "Where ma.AccountID = " & accountID

        ' Runs outside any transaction. A mapping added by another transaction after this check is
        ' not seen by a later delete.
        dt = dbUtil.List(sSQL, objCnn)

        If dt.Rows.Count = 0 Then
            CheckCanDeleteAccountFormula = True
        Else
            CheckCanDeleteAccountFormula = False
        End If
    End Function

    ''' <summary>
    ''' Adds one payment-type-to-formula mapping. The two C values and the no-VAT flag are stored as
    ''' given, with no check that payTypeID or accountID exist.
    ''' </summary>
    Public Shared Function InsertMappingAccountFormula(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                       ByVal payTypeID As Integer, ByVal accountID As Integer, ByVal cValue As Integer, _
                                                       ByVal paymentVATCValue As Integer, ByVal calVATWnenPaymentNoVAT As Integer) As Integer
        Dim sSQL As String

        sSQL = "Insert INTO ExportDataToTRCloud_MappingPaymentForAccountFormula(PayTypeID, AccountID, MappingToCValue, " & _
                    "MappingPaymentVATToCValue, CalculateVATWhenPaymentNoVAT) " & _
                "VALUES(" & payTypeID & ", " & accountID & ", " & cValue & ", " & _
                            paymentVATCValue & ", " & calVATWnenPaymentNoVAT & ") "

        InsertMappingAccountFormula = dbUtil.sqlExecute(sSQL, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Deletes the mappings of several payment types at once. groupOfPayTypeID must be a
    ''' comma-separated list of numbers such as "1, 3, 5", and must name at least one ID for the IN
    ''' clause to be valid.
    ''' </summary>
    Public Shared Function DeleteMappingPaymentAccountFormula(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                               ByVal groupOfPayTypeID As String) As Integer
        Dim sSQL As String

        sSQL = "Delete From ExportDataToTRCloud_MappingPaymentForAccountFormula " & _
                "Where PayTypeID IN (" & groupOfPayTypeID & ") "
        DeleteMappingPaymentAccountFormula = dbUtil.sqlExecute(sSQL, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Removes every payment mapping that points at one account formula, usually before that
    ''' formula is deleted.
    ''' </summary>
    Public Shared Function DeleteMappingPaymentAccountFormulaByAccountID(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                                         ByVal accountID As Integer) As Integer
        Dim sSQL As String

        sSQL = "Delete From ExportDataToTRCloud_MappingPaymentForAccountFormula " & _
                "Where AccountID = " & accountID
        DeleteMappingPaymentAccountFormulaByAccountID = dbUtil.sqlExecute(sSQL, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Lists every undeleted payment type together with its mapping, if any. The outer joins keep
    ''' unmapped types, so their AccountID, AccountFormula and mapping columns come back as DBNull.
    ''' Rows are ordered by pay type ID.
    ''' </summary>
    Public Shared Function ListPayTypeForMappingPayment(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        Dim sSQL As String

        sSQL = "Select a.AccountID, a.AccountFormula, ma.MappingToCValue, ma.MappingPaymentVATToCValue, ma.CalculateVATWhenPaymentNoVAT, " & _
                        " pt.TypeID as PayTypeID, pt.PayTypeCode, pt.DisplayName " & _
                "From PayType pt LEFT OUTER JOIN ExportDataToTRCloud_MappingPaymentForAccountFormula ma ON ma.PayTypeID = pt.TypeID " & _
                        " LEFT OUTER JOIN ExportDataToTRCloud_AccountFormula a ON  ma.AccountID = a.AccountID " & _
                " Where pt.Deleted = 0 Order By pt.TypeID "

        ListPayTypeForMappingPayment = dbUtil.List(sSQL, objCnn)
    End Function

    ''' <summary>
    ''' Adds one department-to-U-value mapping for a shop, stored under ProductLevelID = shopID. One
    ''' department may hold several rows with different U values, and ListProductDeptForMappingData
    ''' folds them back together.
    ''' </summary>
    Public Shared Function InsertProductDeptMapping(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                       ByVal shopID As Integer, ByVal productDeptID As Integer, ByVal uValue As Integer, _
                                                       ByVal mappingAmountType As Integer) As Integer
        Dim sSQL As String

        sSQL = "Insert INTO ExportDataToTRCloud_MappingProductDeptForAccountFormula(ProductLevelID, ProductDeptID, " & _
                        "MappingAmountToUValue, MappingAmountType) " & _
               "VALUES(" & shopID & ", " & productDeptID & ", " & _
                uValue & ", " & mappingAmountType & ") "

        InsertProductDeptMapping = dbUtil.sqlExecute(sSQL, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Deletes the mappings of the given departments for one shop only. groupOfProductDeptID must
    ''' be a non-empty comma-separated list of numbers.
    ''' </summary>
    Public Shared Function DeleteMappingProductDept(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                       ByVal shopID As Integer, ByVal groupOfProductDeptID As String) As Integer
        Dim sSQL As String

        sSQL = "Delete From ExportDataToTRCloud_MappingProductDeptForAccountFormula " & _
                "Where ProductLevelID = " & shopID & " AND ProductDeptID IN (" & groupOfProductDeptID & ") "
        DeleteMappingProductDept = dbUtil.sqlExecute(sSQL, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Lists the departments a shop can map, together with its existing mappings. The departments
    ''' are taken from the product groups of the level that owns the shop's catalogue, and every row
    ''' is labelled with the requested shopID.
    ''' </summary>
    Public Shared Function ListProductDeptForMappingData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer) As DataTable
        Dim sSQL As String
        Dim dt As DataTable

        Dim productLevelID As Integer

        sSQL = "Select ProductLevelID, MasterShop, MasterShopLink From ProductLevel Where ProductLevelID = " & shopID
        dt = dbUtil.List(sSQL, objCnn)

        ' An unknown shop leaves productLevelID at 0, so the final query lists departments whose
        ' groups belong to level 0.
        If dt.Rows.Count = 0 Then
            productLevelID = 0
        Else
            ' A linked shop borrows the catalogue of a level whose MasterShop equals its
            ' MasterShopLink and which has undeleted product groups. Example: shop 5 has
            ' MasterShopLink 3, and level 2 has MasterShop 3 and groups, so the departments of
            ' level 2 are listed but tagged with ProductLevelID 5.
            If dt.Rows(0)("MasterShopLink") <> 0 Then
                productLevelID = dt.Rows(0)("ProductLevelID")
                sSQL = "Select pl.ProductLevelID, pg.ProductGroupID " & _
                        "From ProductLevel pl, ProductGroup pg " & _
                        "Where pl.MasterShop = " & dt.Rows(0)("MasterShopLink") & " AND pg.ProductLevelID = pl.ProductLevelID AND pg.Deleted = 0 "
                dt = dbUtil.List(sSQL, objCnn)

                ' When no such level has groups, the shop's own ID set just before is kept. When
                ' several levels qualify, the first row returned wins.
                If dt.Rows.Count <> 0 Then productLevelID = dt.Rows(0)("ProductLevelID")
            Else
                productLevelID = dt.Rows(0)("ProductLevelID")
            End If
        End If

        ' Group_Concat merges a department's U values that share the same MappingAmountType into
        ' one text cell such as "2,4". A department with two mapping types yields two rows, and an
        ' unmapped department yields one row with DBNull type and values. AlreadyProcess is a
        ' constant 0 column added to the result.
        sSQL = "Select " & shopID & " as ProductLevelID, pd.ProductDeptID, pd.ProductDeptCode, pd.ProductDeptName, " & _
                        " ma.MappingAmountType, CAST(Group_Concat(ma.MappingAmountToUValue) AS CHAR(200)) as MappingAmountToUValue, 0 as AlreadyProcess " & _
                "From ProductGroup pg INNER JOIN ProductDept pd ON pg.ProductGroupID = pd.ProductGroupID " & _
                        " LEFT OUTER JOIN ExportDataToTRCloud_MappingProductDeptForAccountFormula ma ON ma.ProductLevelID = " & shopID & " AND ma.ProductDeptID = pd.ProductDeptID " & _
                " Where pd.Deleted = 0 AND pg.ProductLevelID = " & productLevelID & _
                " Group By pd.ProductDeptID, pd.ProductDeptCode, pd.ProductDeptName, ma.MappingAmountType Order By pd.ProductDeptCode, pd.ProductDeptName, pd.ProductDeptID, ma.MappingAmountToUValue "

        ListProductDeptForMappingData = dbUtil.List(sSQL, objCnn)
    End Function

    ''' <summary>
    ''' Builds one parenthesised VALUES tuple for the transaction log without executing it. Several
    ''' tuples joined with commas can be written in one INSERT by InsertGroupOfExportTransactionLog.
    ''' exportDateTime and exportStatus are inserted unquoted, so the caller must pass them already
    ''' as SQL expressions or literals.
    ''' </summary>
    Public Shared Function StringForExportTransactionLog(ByVal transID As Integer, ByVal transComID As Integer, _
                                                         ByVal exportDateTime As String, ByVal exportStatus As String, ByVal exportNote As String) As String
        Dim sSQL As String
        Dim logID As String

        ' Each log row gets a fresh GUID as LogID, so repeated exports of the same transaction add
        ' rows rather than collide.
        logID = CreateNewGUID()

        ' The note is cut to its first 200 characters. For example, a 250-character error text
        ' keeps characters 1 to 200.
        If Len(exportNote) > 200 Then exportNote = Mid(exportNote, 1, 200)

        sSQL = "('" & ReplaceSuitableStringForSQL(logID) & "'," & transID & ", " & transComID & ", " & exportDateTime & ", " & exportStatus & ", '" & _
                        ReplaceSuitableStringForSQL(exportNote) & "') "

        StringForExportTransactionLog = sSQL
    End Function

    Public Shared Function InsertExportTransactionLog(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer, _
                                                      ByVal exportDateTime As String, ByVal exportStatus As String, ByVal exportNote As String) As Integer
        ' Writes a single log row through the same batch path used for several tuples.
        Return InsertGroupOfExportTransactionLog(dbUtil, objCnn, StringForExportTransactionLog(transID, transComID, exportDateTime, exportStatus, exportNote))
    End Function

    ''' <summary>
    ''' groupOfExportTransLog must hold one or more tuples in the column order LogID, TransactionID,
    ''' ComputerID, ExportDateTime, ExportStatus, ExportNote, separated by commas. It runs without a
    ''' transaction, so each call commits on its own.
    ''' </summary>
    Public Shared Function InsertGroupOfExportTransactionLog(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal groupOfExportTransLog As String) As Integer
        Dim sSQL As String

        sSQL = "Insert INTO ExportDataToTRCloud_ExportTransactionLog(LogID, TransactionID, ComputerID, ExportDateTime, ExportStatus, ExportNote) " & _
               "VALUES " & groupOfExportTransLog
        InsertGroupOfExportTransactionLog = dbUtil.sqlExecute(sSQL, objCnn)
    End Function

    ''' <summary>
    ''' Document-log counterpart of StringForExportTransactionLog. It builds one tuple for the
    ''' document log, with exportDateTime again passed unquoted.
    ''' </summary>
    Public Shared Function StringForExportDocumentLog(ByVal docID As Integer, ByVal docShopID As Integer, _
                                                      ByVal exportDateTime As String, ByVal exportStatus As String, ByVal exportNote As String) As String
        Dim sSQL As String
        Dim logID As String

        ' A status that is not numeric, such as an empty string or a text reply, is stored as -1
        ' so that the unquoted value stays a number in the SQL. Unlike the transaction log, the
        ' note is not shortened here.
        If Not IsNumeric(exportStatus) Then exportStatus = "-1"

        logID = CreateNewGUID()

        sSQL = "('" & ReplaceSuitableStringForSQL(logID) & "', " & docID & ", " & docShopID & ", " & exportDateTime & ", " & exportStatus & ", '" & _
                ReplaceSuitableStringForSQL(exportNote) & "') "

        StringForExportDocumentLog = sSQL
    End Function

    Public Shared Function InsertExportDocumentLog(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal docID As Integer, ByVal docShopID As Integer, _
                                                    ByVal exportDateTime As String, ByVal exportStatus As String, ByVal exportNote As String) As Integer
        ' Single-row wrapper over InsertGroupOfExportDocumentLog.
        Return InsertGroupOfExportDocumentLog(dbUtil, objCnn, StringForExportDocumentLog(docID, docShopID, exportDateTime, exportStatus, exportNote))
    End Function

    ''' <summary>
    ''' Tuples must follow LogID, DocumentID, ShopID, ExportDateTime, ExportStatus, ExportNote,
    ''' separated by commas. The insert runs outside any transaction.
    ''' </summary>
    Public Shared Function InsertGroupOfExportDocumentLog(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal groupOfExportDocumentLog As String) As Integer
        Dim sSQL As String

        sSQL = "Insert INTO ExportDataToTRCloud_ExportDocumentLog(LogID, DocumentID, ShopID, ExportDateTime, ExportStatus, ExportNote) " & _
               "VALUES " & groupOfExportDocumentLog
        InsertGroupOfExportDocumentLog = dbUtil.sqlExecute(sSQL, objCnn)
    End Function

    ''' <summary>
    ''' Marks one transaction, document or refund as exported. The IsTransaction values used by the
    ''' queries in this class are 1 for sale transactions, 0 for inventory documents and 2 for
    ''' prepaid refunds. The not-sent queries leave out any ID pair that has a row here.
    ''' </summary>
    Public Shared Function InsertSuccessTransactionDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                           ByVal transID As Integer, ByVal transComID As Integer, ByVal isTransaction As Integer) As Integer
        Dim sSQL As String

        ' Deleting first keeps at most one row for each TransactionID, ComputerID and
        ' IsTransaction triple, so re-exporting never leaves duplicates. The two statements are
        ' not wrapped in a transaction.
        sSQL = "Delete From ExportDataToTRCloud_SuccessTransactionDocument Where TransactionID = " & transID & " AND ComputerID = " & transComID & _
                        " AND IsTransaction = " & isTransaction
        dbUtil.sqlExecute(sSQL, objCnn)

        sSQL = "Insert INTO ExportDataToTRCloud_SuccessTransactionDocument(TransactionID, ComputerID, IsTransaction) " & _
                "VALUES (" & transID & "," & transComID & ", " & isTransaction & ")"
        InsertSuccessTransactionDocument = dbUtil.sqlExecute(sSQL, objCnn)
    End Function

    ''' <summary>
    ''' Loads one inventory document header by DocumentID and ShopID, restricted to the given
    ''' document types. The document lines are returned through dtDocDetail. exportDocType is a
    ''' comma-separated list of type IDs placed inside IN.
    ''' </summary>
    Public Shared Function GetExportDocumentAndDetail_OneDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal docID As Integer, ByVal shopID As Integer, _
                                                            ByVal exportDocType As String, ByRef dtDocDetail As DataTable) As DataTable
        Dim sSQL As String
        Dim dt As DataTable

        ' The header row joins the language 1 DocumentType of the document's own shop. The Vendors
        ' and ProductLevel outer joins leave those columns DBNull when there is no match.
        sSQL = "Select dt.DocumentTypeHeader, d.*, v.*, pl.ProductLevelCode, pl.ProductLevelName " & _
                "From Document d INNER JOIN DocumentType dt ON d.DocumentTypeID = dt.DocumentTypeID AND " & _
                        "d.ShopID = dt.ShopID AND dt.LangID = 1 " & _
                        " LEFT OUTER JOIN Vendors v ON d.VendorID = v.VendorID " & _
                        " LEFT OUTER JOIN ProductLevel pl ON d.ProductLevelID = pl.ProductLevelID " & _
                "Where d.DocumentID = " & docID & " AND d.ShopID = " & shopID & "" & _
                        " AND d.DocumentTypeID IN (" & exportDocType & ")"
        sSQL &= " Order By dt.DocumentTypeID, d.DocumentDate, d.DocumentYear, d.DocumentMonth, d.DocumentNumber "
        dt = dbUtil.List(sSQL, objCnn)

        ' A non-zero row count converts to True. Lines are fetched only when the header passed the
        ' type filter, so a document of another type returns two empty tables.
        If dt.Rows.Count Then
            ' The line query does not repeat the type filter, since the header check already made
            ' sure of it. Its inner join to Materials drops any line whose ProductID has no
            ' material row. Lines come back in DocDetailID order.
            sSQL = "Select dd.*, m.MaterialCode, m.MaterialName From Document d, DocDetail dd, Materials m " & _
                    "Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND dd.ProductID = m.MaterialID AND " & _
                    " d.DocumentID = " & docID & " AND d.ShopID = " & shopID & _
                    " Order By d.DocumentTypeID, d.DocumentDate, " & _
                            " d.DocumentYear, d.DocumentMonth, d.DocumentNumber, dd.DocDetailID "
            dtDocDetail = dbUtil.List(sSQL, objCnn)
        Else
            ' Callers always get a DataTable back in dtDocDetail, never Nothing.
            dtDocDetail = New DataTable
        End If

        GetExportDocumentAndDetail_OneDocument = dt
    End Function

    ''' <summary>
    ''' Loads every document of the given types for one shop, matched on ProductLevelID, whose
    ''' DocumentDate lies in the range inclusive. Only documents with DocumentStatus 2 are included.
    ''' Headers are returned, and all their lines go into dtDocDetail in one table. startDate and
    ''' endDate are inserted unquoted, so they must already be SQL date literals.
    ''' </summary>
    Public Shared Function GetExportDocumentAndDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer, _
                                                       ByVal startDate As String, ByVal endDate As String, _
                                                       ByVal exportDocType As String, ByRef dtDocDetail As DataTable) As DataTable
        Dim sSQL As String
        Dim docStatus As String
        Dim dt As DataTable

        docStatus = "2"

        sSQL = "Select dt.DocumentTypeHeader, d.*, v.*, pl.ProductLevelCode, pl.ProductLevelName " & _
                "From Document d INNER JOIN DocumentType dt ON d.DocumentTypeID = dt.DocumentTypeID AND " & _
                        "d.ShopID = dt.ShopID AND dt.LangID = 1 " & _
                        " LEFT OUTER JOIN Vendors v ON d.VendorID = v.VendorID " & _
                        " LEFT OUTER JOIN ProductLevel pl ON d.ProductLevelID = pl.ProductLevelID " & _
                "Where d.ProductLevelID = " & shopID & "" & _
                        " AND d.DocumentTypeID IN (" & exportDocType & ") AND " & _
                         " d.DocumentDate >= " & startDate & " AND d.DocumentDate <= " & endDate & " AND " & _
                        "d.DocumentStatus IN (" & docStatus & ")"
        ' The ordering by type, date and number is the same in both queries, so headers and lines
        ' come back in matching sequence.
        sSQL &= " Order By dt.DocumentTypeID, d.DocumentDate, d.DocumentYear, d.DocumentMonth, d.DocumentNumber "
        dt = dbUtil.List(sSQL, objCnn)

        If dt.Rows.Count Then
            ' Repeats the header filter instead of taking IDs from dt, so the lines match the same
            ' documents. Callers must pair lines to headers by DocumentID and ShopID.
            sSQL = "Select dd.*, m.MaterialCode, m.MaterialName From Document d, DocDetail dd, Materials m " & _
                    "Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND dd.ProductID = m.MaterialID AND " & _
                    " d.ProductLevelID = " & shopID & _
                            " AND d.DocumentTypeID IN (" & exportDocType & ") AND " & _
                            " d.DocumentDate >= " & startDate & " AND d.DocumentDate <= " & endDate & " AND " & _
                            "d.DocumentStatus IN (" & docStatus & ")" & _
                    " Order By d.DocumentTypeID, d.DocumentDate, " & _
                            " d.DocumentYear, d.DocumentMonth, d.DocumentNumber, dd.DocDetailID "
            dtDocDetail = dbUtil.List(sSQL, objCnn)
        Else
            dtDocDetail = New DataTable
        End If

        GetExportDocumentAndDetail = dt
    End Function

    ''' <summary>
    ''' Lists documents in the given inventories (invID, a comma-separated list) that have no
    ''' success mark with IsTransaction = 0. The date range is inclusive and only DocumentStatus 2
    ''' is counted.
    ''' </summary>
    Public Shared Function GetDocumentNotSendToTRCloud(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal invID As String, _
                                                       ByVal startDate As String, ByVal endDate As String, _
                                                       ByVal exportDocType As String, ByVal listOnlyDocumentID As Boolean) As DataTable
        Dim sSQL As String
        Dim docStatus As String = "2"

        ' The light form returns only keys and date, ordered by date, shop and ID, for callers
        ' that then load each document one at a time.
        If listOnlyDocumentID Then
            sSQL = "Select d.DocumentID, d.ShopID, d.DocumentDate " & _
                    "From Document d LEFT OUTER JOIN ExportDataToTRCloud_SuccessTransactionDocument es ON d.DocumentID = es.TransactionID AND " & _
                    " d.ShopID = es.ComputerID AND es.IsTransaction = 0" & _
                    " Where d.ProductLevelID IN (" & invID & ") AND d.DocumentDate >= " & startDate & _
                            " AND d.DocumentDate <= " & endDate & " AND " & _
                            " d.DocumentTypeID IN (" & exportDocType & ") AND " & _
                            "d.DocumentStatus IN (" & docStatus & ") AND es.TransactionID IS NULL " & _
                    "Order By d.DocumentDate, d.ShopID, d.DocumentID "

        Else
            ' The full form adds the header and shop columns. Its inner joins drop documents
            ' without a matching DocumentType or ProductLevel row.
            sSQL = "Select dt.DocumentTypeHeader, d.*, pl.ProductLevelCode, pl.ProductLevelName " & _
                    "From Document d INNER JOIN DocumentType dt ON d.DocumentTypeID = dt.DocumentTypeID AND " & _
                    "d.ShopID = dt.ShopID AND dt.LangID = 1 " & _
                    " INNER JOIN ProductLevel pl ON d.ProductLevelID = pl.ProductLevelID " & _
                    " LEFT OUTER JOIN ExportDataToTRCloud_SuccessTransactionDocument es ON d.DocumentID = es.TransactionID AND " & _
                    " d.ShopID = es.ComputerID AND es.IsTransaction = 0" & _
                    " Where d.ProductLevelID IN (" & invID & ") AND d.DocumentDate >= " & startDate & _
                            " AND d.DocumentDate <= " & endDate & " AND " & _
                            " d.DocumentTypeID IN (" & exportDocType & ") AND " & _
                            "d.DocumentStatus IN (" & docStatus & ") AND es.TransactionID IS NULL " & _
                    "Order By d.DocumentDate, pl.ProductLevelCode, " & _
                    "d.DocumentTypeID, d.DocumentYear, d.DocumentMonth, d.DocumentNumber "
        End If

        GetDocumentNotSendToTRCloud = dbUtil.List(sSQL, objCnn)
    End Function

    ''' <summary>
    ''' Unlike ListPayTypeForMappingPayment, the inner join returns only payment types that have a
    ''' mapping whose formula still exists, ordered by PayTypeID.
    ''' </summary>
    Public Shared Function GetPaymentMappingAccountFormula(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        Dim sSQL As String

        sSQL = "Select a.AccountFormula, ma.* From ExportDataToTRCloud_MappingPaymentForAccountFormula ma, " & _
                        "ExportDataToTRCloud_AccountFormula a Where ma.AccountID = a.AccountID Order By PayTypeID "
        GetPaymentMappingAccountFormula = dbUtil.List(sSQL, objCnn)
    End Function

    ''' <summary>
    ''' Loads one sale by TransactionID and ComputerID with its payments and three aggregations of
    ''' its order lines, all passed back through the ByRef tables. groupProductBy chooses whether
    ''' lines are summed by product group, by product or, for any other value, by department. The
    ''' status of the transaction is not checked here, so the caller has to choose which transaction
    ''' to send.
    ''' </summary>
    Public Shared Function GetExportTransctionAndOrderDetailAndPaymentData_OneTransaction(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                                       ByVal transID As Integer, ByVal transComID As Integer, _
                                                                       ByVal groupProductBy As Integer, _
                                                                       ByRef dtOrderData As DataTable, _
                                                                       ByRef dtPaymentData As DataTable, _
                                                                       ByRef dtOtherProductData As DataTable, _
                                                                       ByRef dtOrderByDeptMapping As DataTable) As DataTable
        Dim sSQL As String
        Dim dtTransaction As DataTable

        Dim selectFieldInGroup As String
        Dim field As String
        Dim groupField As String

        ' Only order lines with OrderStatusID 2, 1 or 5 count toward every sum below.
        Dim groupOfOrderStatusID As String = "2, 1, 5"

        ' The document type comes from the row for the closing computer with ShopID 0 and LangID
        ' 1. A transaction with no such DocumentType row, or no ProductLevel row for its shop,
        ' returns no header and therefore no details.
        sSQL = "Select dt.DocumentTypeHeader, ot.*, m.MemberCode, m.MemberFirstName, m.MemberLastName, pl.ProductLevelCode, pl.ProductLevelName " & _
                "From OrderTransaction ot INNER JOIN  DocumentType dt ON ot.CloseComputerID = dt.ComputerID AND " & _
                     "ot.DocType = dt.DocumentTypeID AND  dt.LangID = 1 AND dt.ShopID = 0 " & _
                     " INNER JOIN ProductLevel pl ON ot.ShopID = pl.ProductLevelID " & _
                     " LEFT OUTER JOIN Members m ON ot.MemberDiscountID = m.MemberID " & _
                "Where ot.TransactionID = " & transID & " AND ot.ComputerID = " & transComID & _
                " Order By ot.SaleDate, dt.DocumentTypeHeader, " & _
                        "ot.ReceiptYear, ot.ReceiptMonth, ot.ReceiptID "

        dtTransaction = dbUtil.List(sSQL, objCnn)

        ' Everything below runs only when the header was found.
        If dtTransaction.Rows.Count Then

            'by payment
            sSQL = "Select pd.*, pt.PayType, pt.DisplayName, cc.CreditCardType as CCTypeName, es.PayPriceBeforeVAT, es.PayPriceVAT " & _
                    "From OrderTransaction ot INNER JOIN PayDetail pd ON ot.TransactionID = pd.TransactionID AND " & _
                     "ot.ComputerID = pd.ComputerID " & _
                     " INNER JOIN Export_Sale_PaymentDetail es ON es.TransactionID = pd.TransactionID AND es.ComputerID = pd.ComputerID AND es.PayDetailID = pd.PayDetailID " & _
                     " INNER JOIN PayType pt ON pd.PayTypeID = pt.TypeID " & _
                     " LEFT OUTER JOIN CreditCardType cc ON pd.CreditCardType = cc.CCTypeID " & _
                "Where ot.TransactionID = " & transID & " AND ot.ComputerID = " & transComID & _
                " Order By ot.SaleDate, ot.ReceiptYear, ot.ReceiptMonth, ot.ReceiptID "

            ' The inner join to Export_Sale_PaymentDetail keeps only payments that have a row
            ' there, which supplies PayPriceBeforeVAT and PayPriceVAT.
            dtPaymentData = dbUtil.List(sSQL, objCnn)

            'group product
            Select Case groupProductBy
                Case TRCloudConfig_Data.EXPORTSALE_GROUPPRODUCT_BYPRODUCTGROUP
                    selectFieldInGroup = " pg.ProductGroupID as ProductID, pg.ProductGroupCode as ProductCode, pg.ProductGroupName as ProductName "
                    field = ", pg.ProductGroupID, pg.ProductGroupCode, pg.ProductGroupName "
                    groupField = ", pg.ProductGroupCode "

                Case TRCloudConfig_Data.EXPORTSALE_GROUPPRODUCT_BYPRODUCTS
                    selectFieldInGroup = " p.ProductID as ProductID, p.ProductCode as ProductCode, p.ProductName as ProductName"
                    field = ", p.ProductID, p.ProductCode, p.ProductName "
                    groupField = ", p.ProductCode "

                Case Else
                    selectFieldInGroup = " pd.ProductDeptID as ProductID, pd.ProductDeptCode as ProductCode, pd.ProductDeptName as ProductName"
                    field = ", pd.ProductDeptID, pd.ProductDeptCode, pd.ProductDeptName "
                    groupField = ", pd.ProductDeptCode "

            End Select

            sSQL = "Select od.SaleDate, od.ShopID, od.TransactionID, od.ComputerID, " & _
                     selectFieldInGroup & ", " & _
                   " SUM(Amount) as Amount, SUM(od.TotalRetailPrice) as TotalRetailPrice, Sum(od.TotalRetailPriceBeforeVAT) as TotalRetailPriceBeforeVAT, " & _
                   " SUM(TotalRetailPriceVAT) as TotalRetailPriceVAT, SUM(DiscountPrice) as DiscountPrice, SUM(DiscountPriceBeforeVAT) as DiscountPriceBeforeVAT, " & _
                            " SUM(DiscountPriceVAT) as DiscountPriceVAT, SUM(SalePrice) as SalePrice, SUM(SalePriceBeforeVAT) as SalePriceBeforeVAT, " & _
                            " SUM(SalePriceVAT) as SalePriceVAT, SUM(ServiceCharge) as ServiceCharge, SUM(ServiceChargeBeforeVAT) as ServiceChargeBeforeVAT, " & _
                            " SUM(ServiceChargeVAT) as ServiceChargeVAT " & _
                   "From Export_Sale_OrderDetail od, Products p, ProductDept pd, ProductGroup pg " & _
                   "Where od.TransactionID = " & transID & " AND od.ComputerID = " & transComID & " AND " & _
                            " od.ProductID = p.ProductID AND p.ProductDeptID = pd.ProductDeptID AND pd.ProductGroupID = pg.ProductGroupID AND " & _
                            " od.OrderStatusID IN (" & groupOfOrderStatusID & ") " & _
                   "Group By od.SaleDate, od.ShopID, od.TransactionID, od.ComputerID " & field & _
                   "Order By od.SaleDate, od.ShopID, od.TransactionID, od.ComputerID " & groupField

            ' Each row sums the money columns of one grouped item, ordered by its code. Lines with
            ' ProductID 0 have no Products row and are left out here; they are collected in the
            ' next query.
            dtOrderData = dbUtil.List(sSQL, objCnn)

            'not map product
            sSQL = "Select od.SaleDate, od.ShopID, od.TransactionID, od.ComputerID, " & _
                     "0 as ProductID, 'OTHER' as ProductCode, 'OTHER' as ProductName, " & _
                   " SUM(Amount) as Amount, SUM(od.TotalRetailPrice) as TotalRetailPrice, Sum(od.TotalRetailPriceBeforeVAT) as TotalRetailPriceBeforeVAT, " & _
                   " SUM(TotalRetailPriceVAT) as TotalRetailPriceVAT, SUM(DiscountPrice) as DiscountPrice, SUM(DiscountPriceBeforeVAT) as DiscountPriceBeforeVAT, " & _
                            " SUM(DiscountPriceVAT) as DiscountPriceVAT, SUM(SalePrice) as SalePrice, SUM(SalePriceBeforeVAT) as SalePriceBeforeVAT, " & _
                            " SUM(SalePriceVAT) as SalePriceVAT, SUM(ServiceCharge) as ServiceCharge, SUM(ServiceChargeBeforeVAT) as ServiceChargeBeforeVAT, " & _
                            " SUM(ServiceChargeVAT) as ServiceChargeVAT " & _
                   "From Export_Sale_OrderDetail od " & _
                   "Where od.TransactionID = " & transID & " AND od.ComputerID = " & transComID & " AND " & _
                            " od.ProductID = 0 AND od.OrderStatusID IN (" & groupOfOrderStatusID & ") " & _
                   "Group By od.SaleDate, od.ShopID, od.TransactionID, od.ComputerID " & _
                   "Order By od.SaleDate, od.ShopID, od.TransactionID, od.ComputerID "

            dtOtherProductData = dbUtil.List(sSQL, objCnn)

            'get all products and prduct for mapping dept only
            sSQL = "Select od.SaleDate, od.ShopID, od.TransactionID, od.ComputerID, " & _
                     "mp.ProductDeptID, mp.MappingAmountType, mp.MappingAmountToUValue, " & _
                   " SUM(Amount) as Amount, SUM(od.TotalRetailPrice) as TotalRetailPrice, Sum(od.TotalRetailPriceBeforeVAT) as TotalRetailPriceBeforeVAT, " & _
                   " SUM(TotalRetailPriceVAT) as TotalRetailPriceVAT, SUM(DiscountPrice) as DiscountPrice, SUM(DiscountPriceBeforeVAT) as DiscountPriceBeforeVAT, " & _
                            " SUM(DiscountPriceVAT) as DiscountPriceVAT, SUM(SalePrice) as SalePrice, SUM(SalePriceBeforeVAT) as SalePriceBeforeVAT, " & _
                            " SUM(SalePriceVAT) as SalePriceVAT, SUM(ServiceCharge) as ServiceCharge, SUM(ServiceChargeBeforeVAT) as ServiceChargeBeforeVAT, " & _
                            " SUM(ServiceChargeVAT) as ServiceChargeVAT " & _
                   "From Export_Sale_OrderDetail od, Products p, ExportDataToTRCloud_MappingProductDeptForAccountFormula mp " & _
                   "Where od.TransactionID = " & transID & " AND od.ComputerID = " & transComID & " AND " & _
                            " od.ProductID = p.ProductID AND p.ProductDeptID = mp.ProductDeptID AND od.ShopID = mp.ProductLevelID AND " & _
                            " od.OrderStatusID IN (" & groupOfOrderStatusID & ") " & _
                   "Group By od.SaleDate, od.ShopID, od.TransactionID, od.ComputerID, mp.ProductDeptID, mp.MappingAmountType, mp.MappingAmountToUValue " & _
                   "Order By od.SaleDate, od.ShopID, od.TransactionID, od.ComputerID,mp.ProductDeptID, mp.MappingAmountToUValue "

            dtOrderByDeptMapping = dbUtil.List(sSQL, objCnn)

        Else
            ' dtOtherProductData is not assigned when the header is missing, so it keeps whatever
            ' table the caller passed in.
            dtPaymentData = New DataTable
            dtOrderData = New DataTable
            dtOrderByDeptMapping = New DataTable
        End If

        GetExportTransctionAndOrderDetailAndPaymentData_OneTransaction = dtTransaction
    End Function

    ''' <summary>
    ''' Multi-transaction form of the load above, for one shop and an inclusive SaleDate range. Only
    ''' transactions with a receipt number (ReceiptID &lt;&gt; 0) and TransactionStatusID 2 are
    ''' read. With is1BillPerDay = 1, each query is summed per sale day so that each day becomes one
    ''' bill; otherwise rows stay per transaction.
    ''' </summary>
    Public Shared Function GetExportTransctionAndOrderDetailAndPaymentData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                                       ByVal shopID As Integer, ByVal startDate As String, ByVal endDate As String, _
                                                                       ByVal groupProductBy As Integer, ByVal is1BillPerDay As Integer, _
                                                                       ByRef dtOrderData As DataTable, _
                                                                       ByRef dtPaymentData As DataTable, _
                                                                       ByRef dtOtherProductData As DataTable, _
                                                                       ByRef dtOrderByDeptMapping As DataTable) As DataTable
        Dim sSQL As String
        Dim dt As DataTable

        Dim selectFieldInGroup As String
        Dim selectField As String
        Dim field As String
        Dim groupField As String
        Dim orderGroupField As String
        Dim secondGroupField As String

        Dim transStatus As String = "2"
        Dim groupOfOrderStatusID As String = "2, 1, 5"

        ' The daily form totals ReceiptPayPrice and NoCustomer per day. It also groups by
        ' VATPercent and ServiceChargeVAT, so a day mixing two VAT rates returns two rows.
        If is1BillPerDay = 1 Then
            sSQL = "Select ot.SaleDate, ot.ShopID, pl.ProductLevelCode, pl.ProductLevelName, " & _
                        " Year(ot.SaleDate) as SaleYear, Month(ot.SaleDate) as SaleMonth, Day(ot.SaleDate) as SaleDay, " & _
                        " Sum(ReceiptPayPrice) as ReceiptPayPrice, Sum(NoCustomer) as NoCustomer, ot.VATPercent, ot.ServiceChargeVAT " & _
                        "From OrderTransaction ot INNER JOIN ProductLevel pl ON ot.ShopID = pl.ProductLevelID " & _
                        "Where ot.ShopID = " & shopID & " AND ot.SaleDate >= " & startDate & _
                                " AND ot.SaleDate <= " & endDate & " AND ot.ReceiptID <> 0 AND " & _
                                " ot.TransactionStatusID IN (" & transStatus & ") " & _
                        "Group By ot.SaleDate, ot.ShopID, pl.ProductLevelCode, pl.ProductLevelName, " & _
                                " Year(ot.SaleDate), Month(ot.SaleDate), Day(ot.SaleDate), ot.VATPercent, ot.ServiceChargeVAT " & _
                        "Order By SaleDate, ShopID "

        Else
            ' The per-transaction header query is the same as in the one-transaction form, limited
            ' to the shop and dates.
            sSQL = "Select dt.DocumentTypeHeader, ot.*, m.MemberCode, m.MemberFirstName, m.MemberLastName, pl.ProductLevelCode, pl.ProductLevelName " & _
                    "From OrderTransaction ot INNER JOIN DocumentType dt ON ot.CloseComputerID = dt.ComputerID AND " & _
                         "ot.DocType = dt.DocumentTypeID AND  dt.LangID = 1 AND dt.ShopID = 0 " & _
                         " INNER JOIN ProductLevel pl ON ot.ShopID = pl.ProductLevelID " & _
                         " LEFT OUTER JOIN Members m ON ot.MemberDiscountID = m.MemberID " & _
                    "Where ot.ShopID = " & shopID & " AND ot.SaleDate >= " & startDate & _
                            " AND ot.SaleDate <= " & endDate & " AND ot.ReceiptID <> 0 AND " & _
                            " ot.TransactionStatusID IN (" & transStatus & ") " & _
                    "Order By ot.SaleDate, dt.DocumentTypeHeader, " & _
                            "ot.ReceiptYear, ot.ReceiptMonth, ot.ReceiptID "
        End If

        dt = dbUtil.List(sSQL, objCnn)

        ' Payments and order lines are fetched only when at least one header row exists.
        If dt.Rows.Count Then

            If is1BillPerDay = 1 Then
                'by payment
                sSQL = "Select ot.SaleDate, ot.ShopID, Year(ot.SaleDate) as SaleYear, Month(ot.SaleDate) as SaleMonth, Day(ot.SaleDate) as SaleDay, " & _
                        " pd.PayTypeID, pd.IsCalculateVAT, pt.PayType, pt.DisplayName, cc.CreditCardType as CCTypeName, Max(pd.PaidByName) as PaidByName, " & _
                        " Sum(pd.Amount) as Amount, Sum(es.PayPriceBeforeVAT) as PayPriceBeforeVAT, Sum(es.PayPriceVAT) as PayPriceVAT " & _
                        "From OrderTransaction ot INNER JOIN PayDetail pd ON ot.TransactionID = pd.TransactionID AND " & _
                         "ot.ComputerID = pd.ComputerID " & _
                         " INNER JOIN Export_Sale_PaymentDetail es ON es.TransactionID = pd.TransactionID AND es.ComputerID = pd.ComputerID AND es.PayDetailID = pd.PayDetailID " & _
                         " INNER JOIN PayType pt ON pd.PayTypeID = pt.TypeID " & _
                         " LEFT OUTER JOIN CreditCardType cc ON pd.CreditCardType = cc.CCTypeID " & _
                        "Where ot.ShopID = " & shopID & " AND ot.SaleDate >= " & startDate & _
                            " AND ot.SaleDate <= " & endDate & " AND ot.ReceiptID <> 0 AND " & _
                            " ot.TransactionStatusID IN (" & transStatus & ") " & _
                        "Group By ot.SaleDate, ot.ShopID, Year(ot.SaleDate), Month(ot.SaleDate), Day(ot.SaleDate), " & _
                                "pd.PayTypeID, pt.PayType, pt.DisplayName, " & _
                                " cc.CreditCardType, pd.IsCalculateVAT " & _
                        "Order By ot.SaleDate, ShopID, SaleYear, SaleMonth, SaleDay "
            Else
                ' Per-transaction form: every payment line that has an Export_Sale_PaymentDetail
                ' row, ordered by receipt.
                sSQL = "Select pd.*, pt.PayType, pt.DisplayName, cc.CreditCardType as CCTypeName, es.PayPriceBeforeVAT, es.PayPriceVAT " & _
                        "From OrderTransaction ot INNER JOIN PayDetail pd ON ot.TransactionID = pd.TransactionID AND " & _
                         "ot.ComputerID = pd.ComputerID " & _
                         " INNER JOIN Export_Sale_PaymentDetail es ON es.TransactionID = pd.TransactionID AND es.ComputerID = pd.ComputerID AND es.PayDetailID = pd.PayDetailID " & _
                         " INNER JOIN PayType pt ON pd.PayTypeID = pt.TypeID " & _
                         " LEFT OUTER JOIN CreditCardType cc ON pd.CreditCardType = cc.CCTypeID " & _
                        "Where ot.ShopID = " & shopID & " AND ot.SaleDate >= " & startDate & _
                                " AND ot.SaleDate <= " & endDate & " AND ot.ReceiptID <> 0 AND " & _
                                " ot.TransactionStatusID IN (" & transStatus & ") " & _
                        "Order By ot.SaleDate, ot.ReceiptYear, ot.ReceiptMonth, ot.ReceiptID "
            End If

            dtPaymentData = dbUtil.List(sSQL, objCnn)

            ' These three strings drive the grouping of the three line queries below. selectField
            ' supplies the key columns, groupField the GROUP BY, and orderGroupField the ORDER BY,
            ' which uses the output aliases.
            If is1BillPerDay = 1 Then
                selectField = "ot.SaleDate, ot.ShopID, Year(ot.SaleDate) as SaleYear, Month(ot.SaleDate) as SaleMonth, Day(ot.SaleDate) as SaleDay "
                groupField = "ot.SaleDate, ot.ShopID, Year(ot.SaleDate), Month(ot.SaleDate), Year(ot.SaleDate) "
                orderGroupField = " SaleDate, ShopID, SaleYear, SaleMonth, SaleDay "
            Else
                selectField = "ot.SaleDate, ot.ShopID, od.TransactionID, od.ComputerID"
                groupField = "ot.SaleDate, ot.ShopID, od.TransactionID, od.ComputerID "
                orderGroupField = "ot.SaleDate, ot.ShopID, od.TransactionID, od.ComputerID "
            End If

            'group product
            Select Case groupProductBy
                Case TRCloudConfig_Data.EXPORTSALE_GROUPPRODUCT_BYPRODUCTGROUP
                    selectFieldInGroup = " pg.ProductGroupID as ProductID, pg.ProductGroupCode as ProductCode, pg.ProductGroupName as ProductName "
                    field = ", pg.ProductGroupID, pg.ProductGroupCode, pg.ProductGroupName "
                    secondGroupField = ", pg.ProductGroupCode "

                Case TRCloudConfig_Data.EXPORTSALE_GROUPPRODUCT_BYPRODUCTS
                    selectFieldInGroup = " p.ProductID as ProductID, p.ProductCode as ProductCode, p.ProductName as ProductName"
                    field = ", p.ProductID, p.ProductCode, p.ProductName "
                    secondGroupField = ", p.ProductCode "

                Case Else
                    selectFieldInGroup = " pd.ProductDeptID as ProductID, pd.ProductDeptCode as ProductCode, pd.ProductDeptName as ProductName"
                    field = ", pd.ProductDeptID, pd.ProductDeptCode, pd.ProductDeptName "
                    secondGroupField = ", pd.ProductDeptCode "
            End Select

            ' Same product grouping as the one-transaction form, but joined through
            ' OrderTransaction so that the shop, date and status filters apply. In daily mode the
            ' sums cover all receipts of a day.
            sSQL = "Select " & selectField & ", " & selectFieldInGroup & " , " & _
                   " SUM(Amount) as Amount, SUM(od.TotalRetailPrice) as TotalRetailPrice, Sum(od.TotalRetailPriceBeforeVAT) as TotalRetailPriceBeforeVAT, " & _
                   " SUM(TotalRetailPriceVAT) as TotalRetailPriceVAT, SUM(DiscountPrice) as DiscountPrice, SUM(DiscountPriceBeforeVAT) as DiscountPriceBeforeVAT, " & _
                            " SUM(DiscountPriceVAT) as DiscountPriceVAT, SUM(SalePrice) as SalePrice, SUM(SalePriceBeforeVAT) as SalePriceBeforeVAT, " & _
                            " SUM(od.SalePriceVAT) as SalePriceVAT, SUM(od.ServiceCharge) as ServiceCharge, SUM(od.ServiceChargeBeforeVAT) as ServiceChargeBeforeVAT, " & _
                            " SUM(od.ServiceChargeVAT) as ServiceChargeVAT " & _
                   "From OrderTransaction ot, Export_Sale_OrderDetail od, Products p, ProductDept pd, ProductGroup pg " & _
                   "Where ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID AND " & _
                        " od.ProductID = p.ProductID AND p.ProductDeptID = pd.ProductDeptID AND pd.ProductGroupID = pg.ProductGroupID AND " & _
                        " ot.ShopID = " & shopID & " AND ot.SaleDate >= " & startDate & " AND ot.SaleDate <= " & endDate & " AND " & _
                            "ot.ReceiptID <> 0 AND " & _
                            " ot.TransactionStatusID IN (" & transStatus & ") AND " & _
                            "od.OrderStatusID IN (" & groupOfOrderStatusID & ") " & _
                   "Group By " & groupField & field & _
                   "Order By " & orderGroupField & secondGroupField

            dtOrderData = dbUtil.List(sSQL, objCnn)

            'not map product
            sSQL = "Select " & selectField & ", " & _
                     "0 as ProductID, 'OTHER' as ProductCode, 'OTHER' as ProductName, " & _
                   " SUM(Amount) as Amount, SUM(od.TotalRetailPrice) as TotalRetailPrice, Sum(od.TotalRetailPriceBeforeVAT) as TotalRetailPriceBeforeVAT, " & _
                   " SUM(TotalRetailPriceVAT) as TotalRetailPriceVAT, SUM(DiscountPrice) as DiscountPrice, SUM(DiscountPriceBeforeVAT) as DiscountPriceBeforeVAT, " & _
                            " SUM(DiscountPriceVAT) as DiscountPriceVAT, SUM(SalePrice) as SalePrice, SUM(SalePriceBeforeVAT) as SalePriceBeforeVAT, " & _
                            " SUM(od.SalePriceVAT) as SalePriceVAT, SUM(od.ServiceCharge) as ServiceCharge, SUM(od.ServiceChargeBeforeVAT) as ServiceChargeBeforeVAT, " & _
                            " SUM(od.ServiceChargeVAT) as ServiceChargeVAT " & _
                   "From OrderTransaction ot, Export_Sale_OrderDetail od " & _
                   "Where ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID AND " & _
                        " od.ProductID = 0 AND " & _
                        " ot.ShopID = " & shopID & " AND ot.SaleDate >= " & startDate & " AND ot.SaleDate <= " & endDate & " AND " & _
                            "ot.ReceiptID <> 0 AND " & _
                            " ot.TransactionStatusID IN (" & transStatus & ") AND " & _
                            "od.OrderStatusID IN (" & groupOfOrderStatusID & ") " & _
                   "Group By " & groupField & "Order By " & orderGroupField

            dtOtherProductData = dbUtil.List(sSQL, objCnn)

            'get all products and prduct for mapping dept only
            sSQL = "Select " & selectField & ", " & _
                     "mp.ProductDeptID, mp.MappingAmountType, mp.MappingAmountToUValue, " & _
                   " SUM(Amount) as Amount, SUM(od.TotalRetailPrice) as TotalRetailPrice, Sum(od.TotalRetailPriceBeforeVAT) as TotalRetailPriceBeforeVAT, " & _
                   " SUM(TotalRetailPriceVAT) as TotalRetailPriceVAT, SUM(DiscountPrice) as DiscountPrice, SUM(DiscountPriceBeforeVAT) as DiscountPriceBeforeVAT, " & _
                            " SUM(DiscountPriceVAT) as DiscountPriceVAT, SUM(SalePrice) as SalePrice, SUM(SalePriceBeforeVAT) as SalePriceBeforeVAT, " & _
                            " SUM(od.SalePriceVAT) as SalePriceVAT, SUM(od.ServiceCharge) as ServiceCharge, SUM(od.ServiceChargeBeforeVAT) as ServiceChargeBeforeVAT, " & _
                            " SUM(od.ServiceChargeVAT) as ServiceChargeVAT " & _
                   "From OrderTransaction ot, Export_Sale_OrderDetail od, Products p, ExportDataToTRCloud_MappingProductDeptForAccountFormula mp " & _
                   "Where od.TransactionID = ot.TransactionID AND od.ComputerID = ot.ComputerID AND " & _
                            " od.ProductID = p.ProductID AND p.ProductDeptID = mp.ProductDeptID AND od.ShopID = mp.ProductLevelID AND " & _
                            " ot.ShopID = " & shopID & " AND ot.SaleDate >= " & startDate & " AND ot.SaleDate <= " & endDate & " AND " & _
                            "ot.ReceiptID <> 0 AND " & _
                            " ot.TransactionStatusID IN (" & transStatus & ") AND " & _
                            "od.OrderStatusID IN (" & groupOfOrderStatusID & ") " & _
                   "Group By " & groupField & ", mp.ProductDeptID, mp.MappingAmountType, mp.MappingAmountToUValue " & _
                   "Order By " & _
                            orderGroupField & ",mp.ProductDeptID, mp.MappingAmountToUValue "

            dtOrderByDeptMapping = dbUtil.List(sSQL, objCnn)

        Else
            ' As in the one-transaction form, dtOtherProductData is not reset when no headers are
            ' found.
            dtPaymentData = New DataTable
            dtOrderData = New DataTable
            dtOrderByDeptMapping = New DataTable
        End If

        GetExportTransctionAndOrderDetailAndPaymentData = dt
    End Function

    ''' <summary>
    ''' Returns standard product costs for one shop and period. CostClass.ProductStdCost is given
    ''' the table name ProductCostForTRCloud, the table is then read whole and dropped. Because the
    ''' name is fixed, two calls on the same database must not overlap.
    ''' </summary>
    Public Shared Function GetProductCost(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                          ByVal shopID As Integer, ByVal selMonth As Integer, ByVal selYear As Integer, _
                                          ByVal startDate As String, ByVal endDate As String) As DataTable
        Dim mCosting As New CostClass

        Dim sSQL As String
        Dim tempProductCost As String = "ProductCostForTRCloud"

        mCosting.ProductStdCost(tempProductCost, shopID, selMonth, selYear, startDate, endDate, objCnn)

        sSQL = "Select * From " & tempProductCost
        GetProductCost = dbUtil.List(sSQL, objCnn)

        ' Dropping the table after the read means the next call starts without it. IF EXISTS keeps
        ' the drop from failing when the table is absent.
        sSQL = "DROP TABLE IF EXISTS " & tempProductCost
        dbUtil.sqlExecute(sSQL, objCnn)
    End Function

    ''' <summary>
    ''' Loads one prepaid card refund together with the sale it refunds. The refund's own document
    ''' type is matched through its ShopID. The original receipt's type is matched through the
    ''' closing computer with ShopID 0, the same way as for sales. A refund whose source transaction
    ''' or either DocumentType row is missing returns no row.
    ''' </summary>
    Public Shared Function GetExportPrepaidRefundAndReferenceDetail_OneTransaction(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                                                   ByVal refundID As Integer, ByVal refundComID As Integer) As DataTable
        Dim sSQL As String

        sSQL = "Select dt.DocumentTypeHeader, rf.*, m.MemberCode, m.MemberFirstName, m.MemberLastName, ot.SaleDate, dt2.DocumentTypeHeader as RefDocumentTypeHeader, " & _
                         " ot.ReceiptYear as RefReceiptYear, ot.ReceiptMonth as RefReceiptMonth, ot.ReceiptID as RefReceiptID, ot.VATPercent " & _
                "From PrepaidCardRefundDetail rf INNER JOIN OrderTransaction ot ON rf.RefundFromTransactionID = ot.TransactionID AND " & _
                        "rf.RefundFromComputerID = ot.ComputerID " & _
                        " INNER JOIN DocumentType dt ON rf.ShopID = dt.ShopID AND rf.DocType = dt.DocumentTypeID AND dt.LangID = 1 " & _
                        " INNER JOIN DocumentType dt2 ON ot.CloseComputerID = dt2.ComputerID AND ot.DocType = dt2.DocumentTypeID AND dt2.LangID = 1 AND dt2.ShopID = 0 " & _
                        " LEFT OUTER JOIN Members m ON rf.MemberID = m.MemberID " & _
                "Where rf.RefundID = " & refundID & " AND rf.RefundComputerID = " & refundComID & _
                " Order By rf.RefundDate, dt.DocumentTypeHeader, " & _
                        "rf.ReceiptYear, rf.ReceiptMonth, rf.ReceiptID "
        GetExportPrepaidRefundAndReferenceDetail_OneTransaction = dbUtil.List(sSQL, objCnn)
    End Function

    ''' <summary>
    ''' Range form of the refund load for one shop. Only refunds with a receipt number and
    ''' RefundStatus 2 are included, and the RefundDate range is inclusive.
    ''' </summary>
    Public Shared Function GetExportPrepaidRefundAndReferenceDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                       ByVal shopID As Integer, ByVal startDate As String, ByVal endDate As String) As DataTable
        Dim sSQL As String

        Dim docStatus As String = "2"

        sSQL = "Select dt.DocumentTypeHeader, rf.*, m.MemberCode, m.MemberFirstName, m.MemberLastName, ot.SaleDate, dt2.DocumentTypeHeader as RefDocumentTypeHeader, " & _
                        " ot.ReceiptYear as RefReceiptYear, ot.ReceiptMonth as RefReceiptMonth, ot.ReceiptID as RefReceiptID, ot.VATPercent " & _
               "From PrepaidCardRefundDetail rf INNER JOIN OrderTransaction ot ON rf.RefundFromTransactionID = ot.TransactionID AND " & _
                        "rf.RefundFromComputerID = ot.ComputerID " & _
                        " INNER JOIN DocumentType dt ON rf.ShopID = dt.ShopID AND rf.DocType = dt.DocumentTypeID AND dt.LangID = 1 " & _
                        " INNER JOIN DocumentType dt2 ON ot.CloseComputerID = dt2.ComputerID AND ot.DocType = dt2.DocumentTypeID AND dt2.LangID = 1 AND dt2.ShopID = 0 " & _
                        " LEFT OUTER JOIN Members m ON rf.MemberID = m.MemberID " & _
               "Where rf.ShopID = " & shopID & " AND rf.RefundDate >= " & startDate & _
                              " AND rf.RefundDate <= " & endDate & " AND rf.ReceiptID <> 0 AND " & _
                              " rf.RefundStatus IN (" & docStatus & ") " & _
               "Order By rf.RefundDate, dt.DocumentTypeHeader, " & _
                        "rf.ReceiptYear, rf.ReceiptMonth, rf.ReceiptID "
        GetExportPrepaidRefundAndReferenceDetail = dbUtil.List(sSQL, objCnn)
    End Function


    '----------------------get config setting and filter---------------------------

    Public Shared Function GetProperty(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        Dim sSQL As String

        sSQL = "Select * From Property"
        GetProperty = dbUtil.List(sSQL, objCnn)
    End Function

    ''' <summary>
    ''' Lists sales in the given shops (shopID, a comma-separated list) and inclusive date range
    ''' that have a receipt, status 2 and no success mark with IsTransaction = 1. The full form adds
    ''' document type and shop names.
    ''' </summary>
    Public Shared Function GetTransactionNotSendToTRCloud(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                          ByVal shopID As String, ByVal startDate As String, ByVal endDate As String, _
                                                          ByVal includeFreeBill As Boolean, ByVal listOnlyTransactionID As Boolean) As DataTable
        Dim sSQL, filter As String
        Dim dt As DataTable

        Dim transStatus As String = "2"

        filter = ""
        ' When includeFreeBill is True, transactions whose ReceiptPayPrice is 0 are left out of
        ' the list; when it is False, they stay in.
        If includeFreeBill Then filter &= " AND ot.ReceiptPayPrice <> 0 "

        If listOnlyTransactionID Then
            ' The light form returns only keys, date and shop, ordered by shop, date, computer and
            ' transaction.
            sSQL = "Select ot.TransactionID, ot.ComputerID, ot.SaleDate, ot.ShopID " & _
                   "From OrderTransaction ot LEFT OUTER JOIN ExportDataToTRCloud_SuccessTransactionDocument es ON ot.TransactionID = es.TransactionID AND " & _
                    " ot.ComputerID = es.ComputerID AND es.IsTransaction = 1" & _
                   " Where ot.ShopID IN (" & shopID & ") AND ot.SaleDate >= " & startDate & _
                            " AND ot.SaleDate <= " & endDate & " AND ot.ReceiptID <> 0 AND " & _
                            " ot.TransactionStatusID IN (" & transStatus & ") AND es.TransactionID IS NULL " & filter & _
                  "Order By ot.ShopID, ot.SaleDate, ot.ComputerID, ot.TransactionID "
        Else
            ' DocType 8 is looked up by closing computer with ShopID 0. Every other DocType is
            ' looked up by the sale's own shop. A transaction without its matching DocumentType
            ' row is dropped.
            sSQL = "Select dt.DocumentTypeHeader, ot.*, pl.ProductLevelCode, pl.ProductLevelName " & _
                    "From OrderTransaction ot INNER JOIN DocumentType dt ON ot.DocType = dt.DocumentTypeID AND dt.LangID = 1 AND " & _
                    " ((ot.CloseComputerID = dt.ComputerID AND dt.ShopID = 0 AND ot.DocType = 8) OR " & _
                                "(ot.ShopID = dt.ShopID AND ot.DocType <> 8)) " & _
                   " INNER JOIN ProductLevel pl ON ot.ShopID = pl.ProductLevelID " & _
                   " LEFT OUTER JOIN ExportDataToTRCloud_SuccessTransactionDocument es ON ot.TransactionID = es.TransactionID AND " & _
                    " ot.ComputerID = es.ComputerID AND es.IsTransaction = 1" & _
                   " Where ot.ShopID IN (" & shopID & ") AND ot.SaleDate >= " & startDate & _
                            " AND ot.SaleDate <= " & endDate & " AND " & _
                            " ot.TransactionStatusID IN (" & transStatus & ") AND " & _
                            "ot.ReceiptID <> 0 AND es.TransactionID IS NULL " & filter & _
                  "Order By pl.ProductLevelCode, ot.SaleDate, ot.DocType, ot.ReceiptYear, ot.ReceiptMonth, ot.ReceiptID "
        End If

        dt = dbUtil.List(sSQL, objCnn)

        GetTransactionNotSendToTRCloud = dt
    End Function

    ''' <summary>
    ''' Returns each distinct shop and sale date that still has at least one unsent, receipted,
    ''' status 2 transaction. This is the day list used for one-bill-per-day export. The
    ''' includeFreeBill filter works as in GetTransactionNotSendToTRCloud.
    ''' </summary>
    Public Shared Function GetSaleDateForTransactionNotSendToTRCloud(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                          ByVal shopID As String, ByVal startDate As String, ByVal endDate As String, _
                                                          ByVal includeFreeBill As Boolean) As DataTable
        Dim sSQL, filter As String

        Dim transStatus As String = "2"

        filter = ""
        If includeFreeBill Then filter &= " AND ot.ReceiptPayPrice <> 0 "

        sSQL = "Select Distinct ot.ShopID, ot.SaleDate " & _
               "From OrderTransaction ot LEFT OUTER JOIN ExportDataToTRCloud_SuccessTransactionDocument es ON ot.TransactionID = es.TransactionID AND " & _
                " ot.ComputerID = es.ComputerID AND es.IsTransaction = 1" & _
               " Where ot.ShopID IN (" & shopID & ") AND ot.SaleDate >= " & startDate & _
                        " AND ot.SaleDate <= " & endDate & " AND " & _
                        "ot.ReceiptID <> 0 AND " & _
                        " ot.TransactionStatusID IN (" & transStatus & ") AND es.TransactionID IS NULL " & filter & _
              "Order By ot.ShopID, ot.SaleDate "

        GetSaleDateForTransactionNotSendToTRCloud = dbUtil.List(sSQL, objCnn)
    End Function

    ''' <summary>
    ''' Lists prepaid refunds in the given shops and inclusive RefundDate range that have a receipt,
    ''' RefundStatus 2 and no success mark with IsTransaction = 2.
    ''' </summary>
    Public Shared Function GetPrepaidRefundNotSendToTRCloud(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                       ByVal shopID As String, ByVal startDate As String, ByVal endDate As String, _
                                                       ByVal listOnlyTransactionID As Boolean) As DataTable
        Dim sSQL As String
        Dim transStatus As String = "2"

        If listOnlyTransactionID Then
            sSQL = "Select rf.RefundID, rf.RefundComputerID, rf.RefundDate " & _
                   "From PrepaidCardRefundDetail rf LEFT OUTER JOIN ExportDataToTRCloud_SuccessTransactionDocument es ON rf.RefundID = es.TransactionID AND " & _
                    " rf.RefundComputerID = es.ComputerID AND es.IsTransaction = 2" & _
                   " Where rf.ShopID IN (" & shopID & ") AND rf.RefundDate >= " & startDate & _
                            " AND rf.RefundDate <= " & endDate & " AND rf.ReceiptID <> 0 AND " & _
                            " rf.RefundStatus IN (" & transStatus & ") AND es.TransactionID IS NULL " & _
                  "Order By rf.RefundDate, rf.RefundComputerID, rf.RefundID "
        Else
            ' The full form requires a PrepaidCardInfo row matching both CardID and
            ' CardProductLevelID, so refunds without a card record are not listed. The member is
            ' taken from the card, not from the refund row.
            sSQL = "Select dt.DocumentTypeHeader, rf.*, pc.CardNo, pc.CurrentAmountMoney, pl.ProductLevelCode, pl.ProductLevelName, " & _
                    " m.MemberCode, m.MemberFirstName, m.MemberLastName " & _
                    "From PrepaidCardRefundDetail rf INNER JOIN PrepaidCardInfo pc ON rf.CardID = pc.CardID AND rf.CardProductLevelID = pc.ProductLevelID " & _
                    " INNER JOIN DocumentType dt ON rf.DocType = dt.DocumentTypeID AND dt.LangID = 1 AND rf.ShopID = dt.ShopID " & _
                    " INNER JOIN ProductLevel pl ON rf.ShopID = pl.ProductLevelID " & _
                    " LEFT OUTER JOIN Members m ON m.MemberID = pc.MemberID " & _
                    " LEFT OUTER JOIN ExportDataToTRCloud_SuccessTransactionDocument es ON rf.RefundID = es.TransactionID AND " & _
                    " rf.RefundComputerID = es.ComputerID AND es.IsTransaction = 2" & _
                   " Where rf.ShopID IN (" & shopID & ") AND rf.RefundDate >= " & startDate & _
                            " AND rf.RefundDate <= " & endDate & " AND " & _
                            " rf.RefundStatus IN (" & transStatus & ") AND rf.ReceiptID <> 0 AND es.TransactionID IS NULL " & _
                  "Order By rf.RefundDate, pl.ProductLevelCode, rf.DocType, rf.ReceiptYear, rf.ReceiptMonth, rf.ReceiptID "
        End If

        GetPrepaidRefundNotSendToTRCloud = dbUtil.List(sSQL, objCnn)
    End Function

    '----------------------get config for each Shop---------------------------

    Public Shared Function GetTRCloudShopConfig(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer) As DataTable
        Dim sSQL As String

        sSQL = "Select * From ExportDataToTRCloud_ConfigShopSetting Where ProductLevelID = " & shopID
        GetTRCloudShopConfig = dbUtil.List(sSQL, objCnn)
    End Function

    ''' <summary>
    ''' Replaces the shop's settings row by deleting every row for the shop and inserting one new
    ''' row, so a shop never ends up with more than one. The two statements run without a
    ''' transaction, so a failed insert leaves the shop with no settings. The return value is
    ''' sqlExecute's result for the insert.
    ''' </summary>
    Public Shared Function AddUpdateTRCloudShopConfig(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                      ByVal shopID As Integer, ByVal departmentCodeFrom As Integer, ByVal departmentCode As String, _
                                                      ByVal otherProductCValue As Integer, ByVal nocustomerToUValue As Integer) As Integer
        Dim sSQL As String

        sSQL = "Delete From ExportDataToTRCloud_ConfigShopSetting Where ProductLevelID = " & shopID
        dbUtil.sqlExecute(sSQL, objCnn)

        ' The department code is quoted text, while the code source and the two C and U values are
        ' written as integers.
        sSQL = "INSERT INTO ExportDataToTRCloud_ConfigShopSetting(ProductLevelID, ExportSale_DepartmentCodeFrom, ExportSale_DepartmentCode, " & _
                            "OtherProductToCValue, NoCustomerToUValue) " & _
               "VALUES(" & shopID & ", " & departmentCodeFrom & ", '" & ReplaceSuitableStringForSQL(departmentCode) & "', " & _
                            otherProductCValue & ", " & nocustomerToUValue & ") "

        AddUpdateTRCloudShopConfig = dbUtil.sqlExecute(sSQL, objCnn)
    End Function

End Class
