' Master data and stock jobs: customers, suppliers, products, journals, inter-company journals, stock transfers,
' stock adjustments and BOMs, each run through Form1's own routine against the Sage 200 stand-in.
Imports Sage.Accounting.NominalLedger
Imports Sage.Accounting.Stock
Imports Sage.ObjectStore

Public Class MasterDataTests

    Private Shared ReadOnly Today As Date = Date.Today

    ''' <summary>The quantity the stand-in holds for a stock item in a warehouse bin of the active company.</summary>
    Private Shared Function Level(code As String, warehouse As String, bin As String) As Decimal
        ' The three filters together narrow the bin-item view to the one row for this item,
        ' warehouse name and bin name. The item is matched by its database key, so the stock code
        ' must already exist. Without the bin filter the row for another bin of the same warehouse
        ' could be read.
        Dim views As New Views.BinItemWarehouseViews
        views.Query.Filters.Add(New Filter("ItemDbKey", StockItemFactory.Factory.Fetch(code).PrimaryKey.GetDbKey()))
        views.Query.Filters.Add(New Filter("Name", warehouse))
        views.Query.Filters.Add(New Filter("BinName", bin))
        Return views.First.BinItem.ConfirmedQtyInStock
    End Function

    ''' <summary>The journal the log names as posted for a reference ("Journal J1001 / REF Posted successfully").</summary>
    Private Shared Function PostedJournal(ref As String) As NominalManualJournalInstrument
        ' The log carries the generated journal number, and group 1 captures it (for example
        ' "J1001"). The reference is joined straight into the pattern, so the first posted journal
        ' for that reference is the one returned.
        Dim found = Text.RegularExpressions.Regex.Match(Log(), "Journal (J\d+) / " & ref & " Posted successfully")
        Assert.True(found.Success, "no posted journal " & ref)
        Return NominalManualJournalInstrumentFactory.Factory.Fetch(found.Groups(1).Value)
    End Function

    Private Shared Function Lines(journal As NominalManualJournalInstrument) As String()
        ' Each line is rendered as "nominal debit/credit narrative" with two-decimal amounts, for
        ' example "7500/ADM/LON 100.00/0.00 JNL1 / Stationery". The journal tests can then compare
        ' whole journals, in item order, against one string array.
        Return journal.Items.Select(Function(l) l.NominalSpecification.ToString() & " " & l.DebitAmount.ToString("0.00") & "/" & l.CreditAmount.ToString("0.00") & " " & l.Narrative).ToArray()
    End Function

    Private Shared Function TraderSheet(name As String) As Sheet
        ' These column headings are shared by the customer and supplier sheets, so every row built
        ' on this sheet must supply its thirteen values in this order.
        Return New Sheet(name, "AccountRef", "Name", "ShortName", "Add1", "Add2", "Add3", "Add4", "Telephone", "Fax", "DefNomCode", "CountryCode", "Terms", "CreditLimit")
    End Function

    <Fact>
    Public Sub CustomersAreCreatedWithTheirRowsValuesAndAnUnknownNominalFailsOnlyItsRow()
        ' Each row exercises one case: C101 fills every field, C102 leaves the optional ones
        ' blank, C103 names nominal 8888, which is unknown, and C002 is an account that already
        ' exists.
        NewLog()
        UseWorkbook(TraderSheet("Customers") _
            .Row("C101", "Gamma Traders Ltd", "GAMMATRADERS", "1 High Street", "Leeds", "West Yorkshire", Nothing, "0113 555 0101", "0113 555 0102", "4000", "IEL", 30, 2500) _
            .Row("C102", "Delta Shops Ltd", Nothing, "2 Low Road", Nothing, Nothing, Nothing, Nothing, Nothing, "4000", "GB", Nothing, Nothing) _
            .Row("C103", "Epsilon Ltd", "EPS", "3 Side Lane", Nothing, Nothing, Nothing, Nothing, Nothing, "8888", "GB", 30, 1000) _
            .Row("C002", "Beta Stores Group plc", "BETAGRP", "5 New Street", Nothing, Nothing, Nothing, "0161 555 0202", Nothing, "4000", "GB", 45, 15000))
        Dim form = Connect()
        RunOption(form, "customers")

        Dim c101 = Sage.Accounting.SalesLedger.CustomerFactory.Factory.Fetch("C101")
        ' The sheet values are not all stored as given: the short name "GAMMATRADERS" comes back
        ' cut to "GAMMATRA", and country "IEL" comes back as "IE". Currency GBP is never given in
        ' the sheet, yet the account still carries it.
        Assert.Equal({"Gamma Traders Ltd", "GAMMATRA", "1 High Street", "Leeds", "West Yorkshire", "", "0113 555 0101", "0113 555 0102", "4000", "IE", "GBP"},
                     {c101.Name, c101.ShortName, c101.MainAddress.AddressLine1, c101.MainAddress.AddressLine2, c101.MainAddress.AddressLine3, c101.MainAddress.AddressLine4,
                      c101.MainTelephoneSubscriberNumber, c101.MainFaxSubscriberNumber, c101.DefaultNominalAccountNumber, c101.CountryCode.Code, c101.CustomerAccount.Currency.Code})
        Assert.Equal(30, c101.PaymentTermsDays)
        Assert.Equal(2500D, c101.CustomerAccount.CreditLimit)
        Assert.Equal("Delta Shops Ltd", Sage.Accounting.SalesLedger.CustomerFactory.Factory.Fetch("C102").Name)
        ' The unknown nominal leaves no customer behind, while the rows before and after it are
        ' still created.
        Assert.Null(Sage.Accounting.SalesLedger.CustomerFactory.Factory.Fetch("C103"))
        Dim c002 = Sage.Accounting.SalesLedger.CustomerFactory.Factory.Fetch("C002")
        Assert.Equal({"Beta Stores Group plc", "BETAGRP", "5 New Street", "0161 555 0202", "45", "15000"},
                     {c002.Name, c002.ShortName, c002.MainAddress.AddressLine1, c002.MainTelephoneSubscriberNumber, c002.PaymentTermsDays.ToString(), c002.CustomerAccount.CreditLimit.ToString()})
        Assert.Contains("Customer C101 Posted successfully", Log())
        Assert.Contains("Customer C102 Posted successfully", Log())
        Assert.Contains("Customer C103 Post Failed Nominal code 8888 does not exist", Log())
        ' Because C002 already exists, the log reports an edit rather than a post, and the values
        ' checked above are the sheet's new ones.
        Assert.Contains("Customer C002 Edited successfully", Log())
        ' The error count of 1 is the C103 row alone.
        Assert.Contains("Finished loading Customers To Sage With 1 errors.", Log())
        form.Dispose()
    End Sub

    <Fact>
    Public Sub SuppliersAreCreatedAndAnExistingReferenceIsEdited()
        NewLog()
        UseWorkbook(TraderSheet("Suppliers") _
            .Row("S101", "Zeta Metals Ltd", "ZETA", "9 Forge Way", "Sheffield", Nothing, Nothing, "0114 555 0199", Nothing, "5000", "GB", 45, 12000) _
            .Row("S102", "Eta Plastics Ltd", "ETA", "4 Mill Lane", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing) _
            .Row("S001", "Acme Again Ltd", "ACME2", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, "5000", "GB", 30, 100))
        Dim form = Connect()
        ' The upload handler is called directly through its click method instead of going through
        ' the option runner.
        Invoke(form, "btnUploadSuppliers_Click", form, EventArgs.Empty)

        Dim s101 = Sage.Accounting.PurchaseLedger.SupplierFactory.Factory.Fetch("S101")
        Assert.Equal({"Zeta Metals Ltd", "ZETA", "9 Forge Way", "Sheffield", "0114 555 0199", "5000", "GB", "GBP"},
                     {s101.Name, s101.ShortName, s101.MainAddress.AddressLine1, s101.MainAddress.AddressLine2, s101.MainTelephoneSubscriberNumber,
                      s101.DefaultNominalAccountNumber, s101.CountryCode.Code, s101.SupplierAccount.Currency.Code})
        ' Suppliers get a fixed payment-terms basis even though the sheet has no column for it.
        Assert.Equal(Sage.Accounting.TraderPaymentDueFromEnum.Fixed, s101.PaymentTermsBasis)
        Assert.Equal(45, s101.PaymentTermsDays)
        Assert.Equal(12000D, s101.SupplierAccount.CreditLimit)
        ' S102 leaves its nominal, country, terms and limit blank and is still created.
        Assert.Equal("Eta Plastics Ltd", Sage.Accounting.PurchaseLedger.SupplierFactory.Factory.Fetch("S102").Name)
        Dim s001 = Sage.Accounting.PurchaseLedger.SupplierFactory.Factory.Fetch("S001")
        Assert.Equal({"Acme Again Ltd", "ACME2", "100"}, {s001.Name, s001.ShortName, s001.SupplierAccount.CreditLimit.ToString()})
        Assert.Contains("Supplier S101 Posted successfully", Log())
        Assert.Contains("Supplier S001 Edited successfully", Log())
        Assert.Contains("Finished loading Suppliers To Sage", Log())
        ' With no failed rows, no error count appears anywhere in the log, not even on the
        ' finishing line.
        Assert.DoesNotContain("errors", Log())
        form.Dispose()
    End Sub

    <Fact>
    Public Sub ProductsAreCreatedInTheirWarehouseAndBinAndAnUnknownProductGroupFailsItsRow()
        NewLog()
        ' P101 goes to bin B7 of HOME and P102 to the Unspecified bin of STORE2. P103 and P104
        ' both name a group that does not exist, and P104 has no warehouse either.
        UseWorkbook(New Sheet("Products", "ProductCode", "Name", "Description", "Manufacturer", "PartNo", "ProductGroup", "WH", "Bin") _
            .Row("P101", "Sprocket", "Steel sprocket", "Sprockets Inc", "SP-1", "GEN", "HOME", "B7") _
            .Row("P102", "Cog", Nothing, Nothing, Nothing, "COMP", "STORE2", "Unspecified") _
            .Row("P103", "Gear", "Brass gear", Nothing, Nothing, "NOGROUP", "HOME", Nothing) _
            .Row("P104", "Washer", Nothing, Nothing, Nothing, "NOGROUP", Nothing, Nothing))
        Dim form = Connect()
        RunOption(form, "products")

        Dim p101 = StockItemFactory.Factory.Fetch("P101")
        Assert.Equal({"Sprocket", "Steel sprocket", "Sprockets Inc", "SP-1", "GEN"}, {p101.Name, p101.Description, p101.Manufacturer, p101.PartNumber, p101.ProductGroup.Code})
        Assert.Equal(0D, Level("P101", "HOME", "B7"))
        ' The item also gets a zero level in the Unspecified bin of its warehouse, next to the
        ' named bin B7.
        Assert.Equal(0D, Level("P101", "HOME", "Unspecified"))
        Assert.Equal("COMP", StockItemFactory.Factory.Fetch("P102").ProductGroup.Code)
        Assert.Equal(0D, Level("P102", "STORE2", "Unspecified"))
        Assert.Null(StockItemFactory.Factory.Fetch("P103"))
        Assert.Null(StockItemFactory.Factory.Fetch("P104"))
        Assert.Contains("Product P101 Posted successfully", Log())
        ' Both rows fail on the product group, even P104, whose warehouse is also blank.
        Assert.Contains("Product P103 Post Failed Stock item P103 has no product group", Log())
        Assert.Contains("Product P104 Post Failed Stock item P104 has no product group", Log())
        Assert.DoesNotContain("Product P104 Posted successfully", Log())
        Assert.Contains("Finished loading Products To Sage with 2 errors.", Log())
        form.Dispose()
    End Sub

    <Fact>
    Public Sub AJournalIsTheLinesOfOneRefAndAJournalWithAnUnknownNominalIsRefusedWhole()
        NewLog()
        ' The rows of different references are interleaved, so each journal must be gathered by
        ' Ref and not by adjacency. JNL3 pairs an unknown nominal with a valid bank line.
        UseWorkbook(New Sheet("Journals", "Ref", "Date", "NomCode", "CostCentre", "Dept", "Details", "TaxCode", "Value") _
            .Row("JNL1", Today, "7500", "ADM", "LON", "Stationery", 9, 100) _
            .Row("JNL2", Today, "4000", "NTH", "SAL", "Sales correction", 9, -50) _
            .Row("JNL1", Today, "1200", Nothing, Nothing, "Paid from bank", 9, -100) _
            .Row("JNL2", Today, "9998", Nothing, Nothing, "Suspense", 9, 50) _
            .Row("JNL3", Today, "8888", Nothing, Nothing, "Unknown code", 9, 10) _
            .Row("JNL3", Today, "1200", Nothing, Nothing, "Bank", 9, -10) _
            .Row("JNL4", Today, "7500", Nothing, Nothing, Nothing, 9, 20) _
            .Row("JNL4", Today, "1200", Nothing, Nothing, "Bank", 9, -20))
        Dim form = Connect()
        RunOption(form, "journals")

        Dim jnl1 = PostedJournal("JNL1")
        ' The header narrative is built from the reference plus " loaded from E2S", and the
        ' instrument date is the sheet's date.
        Assert.Equal("JNL1 loaded from E2S", jnl1.InstrumentItemNarrative)
        Assert.Equal(Today, jnl1.InstrumentDate)
        ' A positive value becomes a debit and a negative one a credit: 100 gives 100.00/0.00 and
        ' -100 gives 0.00/100.00. Cost centre and department are joined to the nominal code, so
        ' blank ones leave "1200//". Each narrative reads "Ref / Details".
        Assert.Equal({"7500/ADM/LON 100.00/0.00 JNL1 / Stationery", "1200// 0.00/100.00 JNL1 / Paid from bank"}, Lines(jnl1))
        Assert.Equal({"4000/NTH/SAL 0.00/50.00 JNL2 / Sales correction", "9998// 50.00/0.00 JNL2 / Suspense"}, Lines(PostedJournal("JNL2")))
        ' Blank Details still leaves the "JNL4 / " prefix in the narrative.
        Assert.Equal({"7500// 20.00/0.00 JNL4 / ", "1200// 0.00/20.00 JNL4 / Bank"}, Lines(PostedJournal("JNL4")))
        ' The whole of JNL3 is refused, its valid 1200 line included, yet the failure is still
        ' logged under a journal number.
        Assert.Matches("Journal J\d+ / JNL3 Post Failed Nominal code 8888// does not exist", Log())
        Assert.Contains("Finished loading Journals To Sage with 1 errors.", Log())
        form.Dispose()
    End Sub

    <Fact>
    Public Sub AnInterCompanyJournalIsPostedInEachNamedCompanyWithItsBalancingLine()
        NewLog()
        ' The company list maps each company name to its index and gives 9998 as the balancing
        ' nominal, with blank cost centre and department. That is why the balancing lines below
        ' read "9998//".
        File.WriteAllText(Path.Combine(Folder, "Companies.xml"), "<NewDataSet>" &
            "<company><name>ZenneTec Demo Ltd</name><path>0</path><description>Demo</description><nominal>9998</nominal><cc> </cc><dept> </dept></company>" &
            "<company><name>ZenneTec Trading Ltd</name><path>1</path><description>Trading</description><nominal>9998</nominal><cc> </cc><dept> </dept></company></NewDataSet>")
        ' IC1 nets 100 - 30 = 70 and IC4 nets 25, so each needs a balancing line for its net. IC2
        ' and IC3 belong to the second company.
        UseWorkbook(New Sheet("InterJournals", "Company", "Ref", "Date", "NomCode", "CostCentre", "Dept", "Details", "TaxCode", "Value") _
            .Row("ZenneTec Demo Ltd", "IC1", Today, "7500", "ADM", "LON", "Recharge", 9, 100) _
            .Row("ZenneTec Demo Ltd", "IC1", Today, "4000", Nothing, Nothing, "Recharge income", 9, -30) _
            .Row("ZenneTec Trading Ltd", "IC2", Today, "7500", Nothing, Nothing, "Recharge", 9, 40) _
            .Row("ZenneTec Trading Ltd", "IC3", Today, "8888", Nothing, Nothing, "Unknown code", 9, 15) _
            .Row("ZenneTec Demo Ltd", "IC4", Today, "7500", Nothing, Nothing, Nothing, 9, 25))
        Dim form = Connect()
        RunOption(form, "interjournals")
        ' A separate connection is opened so the active company can be switched. Each journal
        ' lookup then reads the journals of the company named on its rows.
        Dim host As New Sage.Accounting.Application
        host.Connect()

        host.ActiveCompany = host.Companies(0)
        ' The balancing line credits 9998 with the journal's net debit: 100.00 - 30.00 leaves
        ' 70.00. Its narrative names the reference.
        Assert.Equal({"7500/ADM/LON 100.00/0.00 IC1 / Recharge", "4000// 0.00/30.00 IC1 / Recharge income", "9998// 0.00/70.00 Balancing Nominal Journal Line - IC1"}, Lines(PostedJournal("IC1")))
        Assert.Equal({"7500// 25.00/0.00 IC4 / ", "9998// 0.00/25.00 Balancing Nominal Journal Line - IC4"}, Lines(PostedJournal("IC4")))
        host.ActiveCompany = host.Companies(1)
        Assert.Equal({"7500// 40.00/0.00 IC2 / Recharge", "9998// 0.00/40.00 Balancing Nominal Journal Line - IC2"}, Lines(PostedJournal("IC2")))
        Assert.Matches("Journal J\d+ / IC3 Post Failed Nominal code 8888// does not exist", Log())
        Assert.Contains("Finished loading Inter Journals To Sage with 1 errors.", Log())
        ' The extra connection is closed before the form, so the form's own session is not left
        ' switched.
        host.Disconnect()
        form.Dispose()
    End Sub

    <Fact>
    Public Sub ATransferMovesStockBetweenBinsAndALaterAdjustmentReadsTheNewLevel()
        NewLog()
        ' The transfers run first and the adjustments afterwards, on the same form, so ADJ2 acts
        ' on the STORE2 level the transfer TR2 has just raised. NOSUCH and NOBIN each give one
        ' failing row.
        UseWorkbook(New Sheet("Stktrans", "Product", "Qty", "Ref", "BinFrom", "BinTo", "WHFrom", "WHTo") _
                .Row("P001", 5, "TR1", "A1", "Unspecified", "HOME", "STORE2") _
                .Row("P002", 4, "TR2", "Unspecified", "Unspecified", "HOME", "STORE2") _
                .Row("NOSUCH", 1, "TR3", "Unspecified", "Unspecified", "HOME", "STORE2"),
            New Sheet("StkAdjs", "Product", "Qty", "Ref", "Bin", "WH", "CostPrice") _
                .Row("P001", 10, "ADJ1", "Unspecified", "HOME", 2.5) _
                .Row("P002", -7, "ADJ2", "Unspecified", "STORE2", Nothing) _
                .Row("P001", 3, "ADJ3", "NOBIN", "HOME", Nothing))
        Dim form = Connect()
        ' Levels are read before any job runs, so every assertion is relative to the stock already
        ' held. before(4) is the P001 HOME Unspecified bin, which no transfer touches.
        Dim before = {Level("P001", "HOME", "A1"), Level("P001", "STORE2", "Unspecified"), Level("P002", "HOME", "Unspecified"), Level("P002", "STORE2", "Unspecified"), Level("P001", "HOME", "Unspecified")}

        RunOption(form, "stktrans")
        ' TR1 takes 5 of P001 from HOME A1 and puts them in STORE2 Unspecified. TR2 does the same
        ' with 4 of P002 between the Unspecified bins.
        Assert.Equal({before(0) - 5, before(1) + 5, before(2) - 4, before(3) + 4}, {Level("P001", "HOME", "A1"), Level("P001", "STORE2", "Unspecified"), Level("P002", "HOME", "Unspecified"), Level("P002", "STORE2", "Unspecified")})
        Assert.Contains("Stock Trans from HOME - A1 - P001 - 5... to STORE2 - Unspecified - P001 - 5 added", Log())
        Assert.Contains("Finished loading Stock Trans To Sage with 1 errors.", Log())

        RunOption(form, "stkadjs")
        Assert.Equal(before(4) + 10, Level("P001", "HOME", "Unspecified"))
        ' ADJ2 removes 7 from the level TR2 left behind. For example, a starting level of 3
        ' becomes 7 after the transfer and 0 after the adjustment.
        Assert.Equal(before(3) + 4 - 7, Level("P002", "STORE2", "Unspecified"))
        Assert.Contains("Stock Adjustment in to HOME - Unspecified - P001 - 10 added", Log())
        ' A negative quantity is logged as "out from" with its size as a positive 7. A positive
        ' one is logged as "in to".
        Assert.Contains("Stock Adjustment out from STORE2 - Unspecified - P002 - 7 added", Log())
        ' ADJ3 names a bin that does not exist, so its location cannot be set up. That row is the
        ' one error counted for adjustments.
        Assert.Contains("Stock Adjustment error - Failed to setup in transaction/location", Log())
        Assert.Contains("Finished loading Stock Adjustment To Sage with 1 errors.", Log())
        form.Dispose()
    End Sub

    <Fact>
    Public Sub ABomIsBuiltPerReferenceWithOneComponentLinePerRowAndAMissingOrUnknownComponentStopsItsBom()
        NewLog()
        ' BOM1's two rows are apart but still form a single BOM. BOM0 lacks a component, BOM4
        ' lacks a description, and BOM3 names a component that does not exist.
        UseWorkbook(New Sheet("BOMs", "Reference", "Description", "CompCode", "Qty", "Operation") _
            .Row("BOM0", "Empty kit", Nothing, 1, Nothing) _
            .Row("BOM1", "Widget kit", "C100", 4, "ASSEMBLY") _
            .Row("BOM2", "Gadget kit", "C100", 2, Nothing) _
            .Row("BOM1", "Widget kit", "C200", 4, "PAINT") _
            .Row("BOM3", "Broken kit", "NOSUCH", 1, Nothing) _
            .Row("BOM4", Nothing, "C100", 1, Nothing))
        Dim form = Connect()
        Invoke(form, "btnUploadBOMs_Click", form, EventArgs.Empty)

        Dim package = Sage.Manufacturing.BusinessObjects.BillOfMaterials.Factories.BomRecordFactory.Factory.Fetch("BOM1").BuildPackageSelector.DefaultBuildPackage
        ' The component lines are numbered 1 and 2 in row order. Their descriptions are not in the
        ' sheet, so they come from the component stock items.
        Assert.Equal({"1 C100 4 M6 bolt", "2 C200 4 M6 nut"}, package.BomComponentLineCollection.Select(Function(l) l.SequenceNumber & " " & l.StockItem.Code & " " & l.Quantity & " " & l.Description).ToArray())
        ' Each row's Operation becomes an operation line in the same build package, in row order.
        Assert.Equal({"ASSEMBLY", "PAINT"}, package.BomOperationLineCollection.Select(Function(l) l.BomOperationObject.Code).ToArray())
        Assert.Equal("Gadget kit", Sage.Manufacturing.BusinessObjects.BillOfMaterials.Factories.BomRecordFactory.Factory.Fetch("BOM2").Description)
        Assert.Null(Sage.Manufacturing.BusinessObjects.BillOfMaterials.Factories.BomRecordFactory.Factory.Fetch("BOM3"))
        Assert.Null(Sage.Manufacturing.BusinessObjects.BillOfMaterials.Factories.BomRecordFactory.Factory.Fetch("BOM0"))
        Assert.Null(Sage.Manufacturing.BusinessObjects.BillOfMaterials.Factories.BomRecordFactory.Factory.Fetch("BOM4"))
        Assert.Contains("Error loading BOMs To Sage - missing Description", Log())
        Assert.Contains("Error loading BOMs To Sage - missing CompCode", Log())
        Assert.Contains("Stock Item NOSUCH for BOM record BOM3 is not a valid Component Code", Log())
        ' Only the unknown component is counted in the error total. The two missing-field rows are
        ' reported by their own messages and are not added to the count.
        Assert.Contains("Finished loading BOMs To Sage with 1 errors.", Log())
        form.Dispose()
    End Sub

    <Fact>
    Public Sub TheLoadLimitStopsAfterItsCountOfAccountsAndIsLoggedOnce()
        NewLog()
        ' The row with no reference sits between C111 and C112. With a limit of 2, C112 is still
        ' created, so that row counts neither toward the limit nor as an error.
        UseWorkbook(TraderSheet("Customers") _
            .Row("C111", "Limit One Ltd", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing) _
            .Row(Nothing, "No Reference Ltd", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing) _
            .Row("C112", "Limit Two Ltd", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing) _
            .Row("C113", "Limit Three Ltd", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing) _
            .Row("C114", "Limit Four Ltd", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing))
        Dim form = Connect()
        ' The limit is written into the form's field before the run, so it applies to this upload.
        SetField(form, "LoadLimit", 2)
        RunOption(form, "customers")

        Assert.NotNull(Sage.Accounting.SalesLedger.CustomerFactory.Factory.Fetch("C112"))
        Assert.Null(Sage.Accounting.SalesLedger.CustomerFactory.Factory.Fetch("C113"))
        Assert.Null(Sage.Accounting.SalesLedger.CustomerFactory.Factory.Fetch("C114"))
        ' C113 and C114 are both past the limit, yet the limit message appears exactly once.
        Assert.Single(Text.RegularExpressions.Regex.Matches(Log(), "record load limit"))
        Assert.DoesNotContain("errors", Log())
        form.Dispose()
    End Sub

End Class
