''' <summary>
''' Checks the ExportTRCloudSQL mapping calls against the cleared database from OpenDb. For
''' department mappings and shop settings, it also checks their effect on the sale payload that
''' SendSale posts to the local service. Each test writes formulas, pay-type mappings, department
''' mappings or shop settings, then reads them back through the list calls. Several tests then
''' delete a mapping and check what changes. Expected ids such as 1 and 2 hold only because OpenDb
''' truncates every table first.
''' </summary>
Public Class MappingTests
    ''' <summary>
    ''' Reads one column of every row as text in row order, so the asserts also check the order in
    ''' which each list call returns its rows.
    ''' </summary>
    Private Shared Function Column(dt As DataTable, name As String) As String()
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) r(name).ToString()).ToArray()
    End Function

    <Fact>
    Public Sub AccountFormulasAreKeptAndCannotBeDeletedWhileMapped()
        Using conn = OpenDb()
            Dim first = ExportTRCloudSQL.InsertAccountFormula(DB, conn, Nothing, "F1", "first")
            Dim second = ExportTRCloudSQL.InsertAccountFormula(DB, conn, Nothing, "F2", "second")
            Assert.Equal({1, 2}, {first, second})
            ExportTRCloudSQL.UpdateAccountFormula(DB, conn, Nothing, second, "F0", "changed")
            ' Renaming the second formula to F0 moves it ahead of F1, so the list is sorted by
            ' formula code rather than by id.
            Assert.Equal({"F0", "F1"}, Column(ExportTRCloudSQL.ListAccountFormula(DB, conn), "AccountFormula"))
            ' Mapping pay type 1 to the first formula is what makes CheckCanDeleteAccountFormula
            ' refuse it, while the unmapped second formula stays deletable until the mapping is
            ' removed.
            ExportTRCloudSQL.InsertMappingAccountFormula(DB, conn, Nothing, 1, first, 2, 0, 0)
            Assert.False(ExportTRCloudSQL.CheckCanDeleteAccountFormula(DB, conn, first))
            Assert.True(ExportTRCloudSQL.CheckCanDeleteAccountFormula(DB, conn, second))
            ExportTRCloudSQL.DeleteMappingPaymentAccountFormulaByAccountID(DB, conn, Nothing, first)
            Assert.True(ExportTRCloudSQL.CheckCanDeleteAccountFormula(DB, conn, first))
            ExportTRCloudSQL.DeleteAccountFormula(DB, conn, Nothing, first)
            Assert.Equal({"changed"}, Column(ExportTRCloudSQL.ListAccountFormula(DB, conn), "Description"))
        End Using
    End Sub

    <Fact>
    Public Sub PayTypesAreMappedToFormulasAndCValues()
        Using conn = OpenDb()
            Dim accountID = ExportTRCloudSQL.InsertAccountFormula(DB, conn, Nothing, "F1", "")
            ExportTRCloudSQL.InsertMappingAccountFormula(DB, conn, Nothing, 1, accountID, 2, 3, 0)
            ExportTRCloudSQL.InsertMappingAccountFormula(DB, conn, Nothing, 2, accountID, 4, 5, 1)
            Dim list = ExportTRCloudSQL.ListPayTypeForMappingPayment(DB, conn)
            ' All three pay types are listed, mapped or not; pay type 3 has no mapping, so its
            ' formula code and C value come back as empty strings.
            Assert.Equal({"1", "2", "3"}, Column(list, "PayTypeID"))
            Assert.Equal({"F1", "F1", ""}, Column(list, "AccountFormula"))
            Assert.Equal({"2", "4", ""}, Column(list, "MappingToCValue"))
            ' Unlike the list above, this call returns only mapped pay types, and the delete below
            ' takes their ids as one comma-separated string.
            Assert.Equal({"1", "2"}, Column(ExportTRCloudSQL.GetPaymentMappingAccountFormula(DB, conn), "PayTypeID"))
            ExportTRCloudSQL.DeleteMappingPaymentAccountFormula(DB, conn, Nothing, "1, 2")
            Assert.Equal(0, ExportTRCloudSQL.GetPaymentMappingAccountFormula(DB, conn).Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub ProductDepartmentsAreMappedToUAndCValuesPerShop()
        Using conn = OpenDb()
            Dim accountID = ExportTRCloudSQL.InsertAccountFormula(DB, conn, Nothing, "F1", "")
            ExportTRCloudSQL.InsertMappingAccountFormula(DB, conn, Nothing, 1, accountID, 2, 3, 0)
            ExportTRCloudSQL.InsertProductDeptMapping(DB, conn, Nothing, Shop, 10, 2, POSExportDataToTRCloud.POSExportDataToTRCloud.DEPTMAPPINGAMOUNTTYPE_UVALUE)
            ExportTRCloudSQL.InsertProductDeptMapping(DB, conn, Nothing, Shop, 10, 4, POSExportDataToTRCloud.POSExportDataToTRCloud.DEPTMAPPINGAMOUNTTYPE_UVALUE)
            ExportTRCloudSQL.InsertProductDeptMapping(DB, conn, Nothing, Shop, 11, 7, POSExportDataToTRCloud.POSExportDataToTRCloud.DEPTMAPPINGAMOUNTTYPE_CVALUEFORVAT)
            Dim list = ExportTRCloudSQL.ListProductDeptForMappingData(DB, conn, Shop)
            Assert.Equal({"D10", "D11"}, Column(list, "ProductDeptCode"))
            ' Several mappings of one department are joined with commas in no fixed order, so each
            ' value is sorted before comparing; the VAT mapping of department 11 shows in this
            ' same column.
            Assert.Equal({"2,4", "7"}, Column(list, "MappingAmountToUValue").Select(Function(v) String.Join(",", v.Split(","c).OrderBy(Function(u) u))))
            ' Shop 3 has no departments of its own: its MasterShopLink of 5 points at the MS
            ' level, whose group 2 holds department 20.
            Assert.Equal({"D20"}, Column(ExportTRCloudSQL.ListProductDeptForMappingData(DB, conn, 3), "ProductDeptCode"))

            AddSale(conn, 1, Day1, 267.5D)
            AddOrder(conn, 1, 1, 100, 2, 214)
            AddOrder(conn, 1, 2, 101, 1, 53.5D)
            AddPay(conn, 1, 1, 1, 267.5D)
            ' Two soups of department 10 for 214 and a tea of department 11 for 53.5: u2 and u4
            ' each get the 2 items, c7 gets the 3.5 VAT inside 53.5 (50 plus 7%), and c2 gets the
            ' whole 267.5 payment.
            Dim sale = SendSale(conn)
            ' A VAT mapping of a department turns the payment VAT mapping (c3) off.
            Assert.Equal({2D, 2D, 3.5D, 267.5D, 0D}, {"u2", "u4", "c7", "c2", "c3"}.Select(Function(c) CDec(sale(c))))

            ' Department ids are passed as a string; D11 stays listed with an empty mapping, and
            ' c3 then takes the 17.5 VAT inside 267.5 (250 plus 17.5).
            ExportTRCloudSQL.DeleteMappingProductDept(DB, conn, Nothing, Shop, "11")
            Assert.Equal("", Column(ExportTRCloudSQL.ListProductDeptForMappingData(DB, conn, Shop), "MappingAmountToUValue")(1))
            Assert.Equal({0D, 17.5D}, {"c7", "c3"}.Select(Function(c) CDec(SendSale(conn)(c))))
        End Using
    End Sub

    <Fact>
    Public Sub RangeExportGivesEachReceiptOnlyItsOwnDepartmentAmounts()
        Using conn = OpenDb()
            ExportTRCloudSQL.InsertProductDeptMapping(DB, conn, Nothing, Shop, 10, 2, POSExportDataToTRCloud.POSExportDataToTRCloud.DEPTMAPPINGAMOUNTTYPE_UVALUE)
            ' Receipt 1 has two soups and receipt 2 has one soup and a tea, so one range export
            ' sends two payloads whose u2 must be 2 and 1, not a total on each.
            AddSale(conn, 1, Day1, 214)
            AddOrder(conn, 1, 1, 100, 2, 214)
            AddPay(conn, 1, 1, 1, 214)
            AddSale(conn, 2, Day1, 160.5D)
            AddOrder(conn, 2, 1, 100, 1, 107)
            AddOrder(conn, 2, 2, 101, 1, 53.5D)
            AddPay(conn, 2, 1, 1, 160.5D)
            Dim resultText As String = ""
            Assert.True(NewExporter(conn).ExportTransactionSaleData_AllDay(Day1, Day1, Shop, resultText), resultText)
            Assert.Equal({2D, 1D}, Payloads("sale").Select(Function(s) CDec(s("u2"))))
        End Using
    End Sub

    <Fact>
    Public Sub ShopSettingsGiveTheDepartmentAndTheOtherProductAndCustomerSlots()
        Using conn = OpenDb()
            ExportTRCloudSQL.AddUpdateTRCloudShopConfig(DB, conn, Shop, 0, "DEP1", 8, 3)
            Assert.Equal("DEP1", ExportTRCloudSQL.GetTRCloudShopConfig(DB, conn, Shop).Rows(0)("ExportSale_DepartmentCode"))
            AddSale(conn, 1, Day1, 117.7D)
            AddOrder(conn, 1, 1, 100, 1, 107)
            AddOrder(conn, 1, 2, 0, 1, 10.7D)
            AddPay(conn, 1, 1, 1, 117.7D)
            Dim sale = SendSale(conn)
            Assert.Equal({"DEP1", "OTHER"}, {sale("department"), sale("product")(1)("id")})
            ' Slots 8 and 3 select c8 and u3. c8 gets 10, the product-0 line's 10.7 without its 7%
            ' VAT, sent under the id OTHER because no product row exists. u3 gets the 2 guests
            ' AddSale writes as NoCustomer.
            Assert.Equal({10D, 2D}, {CDec(sale("c8")), CDec(sale("u3"))})

            ' Saving shop 2 again with an empty code and zero slots falls back to RC and zeros,
            ' and the row count shows the shop's row was updated, not added.
            ExportTRCloudSQL.AddUpdateTRCloudShopConfig(DB, conn, Shop, 1, "", 0, 0)
            sale = SendSale(conn)
            Assert.Equal({"RC", "0", "0"}, {sale("department"), CStr(sale("c8")), CStr(sale("u3"))})
            Assert.Equal(1, Count(conn, "ExportDataToTRCloud_ConfigShopSetting"))
        End Using
    End Sub

    <Fact>
    Public Sub ShopsAreListed()
        Using conn = OpenDb()
            Assert.Equal({"MS", "S01"}, Column(ExportTRCloudSQL.ListMasterShop(DB, conn), "ProductLevelCode"))
            Assert.Equal({"S01", "S02"}, Column(ExportTRCloudSQL.ListAllShopData(DB, conn), "ProductLevelCode"))
        End Using
    End Sub
End Class
