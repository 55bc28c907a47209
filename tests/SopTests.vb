' Tests of the sales order processing uploads (issue 10): sales orders, sales order returns, product invoices and
' product credits. Each runs Form1's own routine against the Sage 200 stand-in and reads back the documents it made.
Imports Sage.ObjectStore
Imports Sage.Accounting.SOP
Imports ZenneTec

''' <summary>
''' Each test fills one or more sheets with Line, runs a single upload option through Form1 with
''' Run, then reads the saved documents back from the Sage object store with Documents and checks
''' the log text. The tests expect a failed document to leave nothing in the store. They also expect
''' the closing "with N errors" line to count failed documents.
''' </summary>
Public Class SopTests

    ''' <summary>
    ''' Fixed date that Line writes into the Date column of every row, so each document has a header
    ''' date unless a test passes "Date", Nothing.
    ''' </summary>
    Private Shared ReadOnly Day As New Date(2026, 3, 2)

    ''' <summary>
    ''' Column order matters because Line writes the account, date, customer order number and InvRef
    ''' at indexes 0, 1, 5 and 6. The 39 named columns are followed by Analysis1 to Analysis20 from
    ''' Enumerable.Range(1, 20), giving 59 in all.
    ''' </summary>
    Private Shared ReadOnly Columns As String() = {"AccountRef", "Date", "DateRequested", "DatePromised", "OrderDiscountPercentage", "CustOrderNo", "InvRef",
        "DefaultSupplyWH", "DelName", "DelAdd1", "DelAdd2", "DelAdd3", "DelAdd4", "DelPostCode", "DelCountryCode", "DelTaxCode", "DelPhoneNo",
        "RetName", "RetAdd1", "RetAdd2", "RetAdd3", "RetAdd4", "RetPostCode", "RetCountryCode", "RetTaxCode",
        "Product", "Description", "WH", "Qty", "UnitPrice", "DiscountAmount", "Value", "VATAmount", "TaxCode", "NomCode", "CostCentre", "Dept",
        "PickingListComment", "DespatchNoteComment"}.Concat(Enumerable.Range(1, 20).Select(Function(i) "Analysis" & i)).ToArray()

    ''' <summary>A sheet with every column the four jobs read.</summary>
    Private Shared Function DocumentSheet(name As String) As Sheet
        ' Every sheet built here shares the same Columns array, which is what lets Line find a
        ' cell's index by name on any of them.
        Return New Sheet(name, Columns)
    End Function

    ''' <summary>One detail row: the document's InvRef (also its CustOrderNo) and account, then column/value pairs (other cells empty).</summary>
    Private Shared Function Line(sheet As Sheet, invRef As String, account As String, ParamArray pairs As Object()) As Sheet
        ' Sized to the column count, so every cell that no pair names stays Nothing and reads as
        ' empty.
        Dim values(Columns.Length - 1) As Object
        ' These are defaults a later pair may overwrite: "CustOrderNo", "PO77" turns index 5 into
        ' PO77 while InvRef stays SO-1, and "Date", Nothing clears the date.
        values(0) = account : values(1) = Day : values(5) = invRef : values(6) = invRef
        ' Pairs alternate name and value, so the array must have an even length; the value at i +
        ' 1 goes into the column named at i.
        For i As Integer = 0 To pairs.Length - 1 Step 2
            ' A name must match a Columns entry exactly, because Array.IndexOf gives -1 for any
            ' other and that index throws.
            values(Array.IndexOf(Columns, pairs(i))) = pairs(i + 1)
        Next
        Return sheet.Row(values)
    End Function

    ''' <summary>The documents of type T with this number: the document number of orders and returns, the customer order
    ''' number of invoices and credits (which the program leaves to Sage to number).</summary>
    Private Shared Function Documents(Of T As {SOPOrderReturn, New})(number As String) As List(Of T)
        ' Queries the object store for the persisted records of type T, narrowed below to one
        ' number.
        Dim records As New PersistentObjectCollection(Of T)
        ' The check is on the exact type: SOPOrder and SOPReturn match on DocumentNo and every
        ' other T on CustomerDocumentNo. Line fills CustOrderNo from the same InvRef, so one
        ' number finds a document of any of the four kinds.
        Dim field As String = If(GetType(T) Is GetType(SOPOrder) OrElse GetType(T) Is GetType(SOPReturn), "DocumentNo", "CustomerDocumentNo")
        records.Query.Filters.Add(New Filter(field, number))
        ' An empty list means nothing was saved under that number; the tests check this with
        ' Assert.Empty or Any.
        Return records.Items()
    End Function

    ''' <summary>
    ''' Runs one upload option from a clean log and returns only the text that run wrote. The steps
    ''' go in this order: fresh log, workbook, connected form, optional limit, the option itself,
    ''' then the form is disposed before the log is read.
    ''' </summary>
    Private Shared Function Run(optionName As String, sheet As Sheet, Optional loadLimit As Integer = 0) As String
        NewLog()
        UseWorkbook(sheet)
        Dim form As Form1 = Connect()
        ' Only a positive loadLimit is written to the form's LoadLimit field; the default 0 leaves
        ' the form's own value in place.
        If loadLimit > 0 Then SetField(form, "LoadLimit", loadLimit)
        RunOption(form, optionName)
        form.Dispose()
        Return Log()
    End Function

    ''' <summary>
    ''' SO-1 spans three rows and must become one order with two stock lines and one carriage
    ''' charge. SO-3's first line names an unknown product, so the whole order is dropped even
    ''' though its second line is good.
    ''' </summary>
    <Fact>
    Public Sub SalesOrdersPostOneOrderPerInvRefWithCarriageAndCancelTheOneWithAnUnknownProduct()
        Dim sheet As Sheet = DocumentSheet("SalesOrders")
        ' Only this first SO-1 row carries header values (customer order number, delivery address,
        ' delivery tax code, supply warehouse), and the asserts below expect all of them on the
        ' order.
        Line(sheet, "SO-1", "C001", "CustOrderNo", "PO77", "DelName", "Depot", "DelAdd1", "1 Quay St", "DelPostCode", "BS1 1AA", "DelCountryCode", "FR", "DelTaxCode", 5, "DefaultSupplyWH", "HOME",
             "Product", "P001", "WH", "HOME", "Qty", 3, "UnitPrice", 12, "TaxCode", 1, "NomCode", "4000", "Analysis1", "Red")
        ' STORE2 here applies to this line only; the order's own warehouse stays HOME, as the
        ' warehouse asserts expect.
        Line(sheet, "SO-1", "C001", "CustOrderNo", "PO77", "Product", "P002", "WH", "STORE2", "Qty", 1, "TaxCode", 1)
        ' A Carriage row with no warehouse, quantity or tax code is expected to become an
        ' additional charge line of 7.5, not a stock line.
        Line(sheet, "SO-1", "C001", "CustOrderNo", "PO77", "Product", "Carriage", "UnitPrice", 7.5)
        ' SO-2 has no delivery columns, so it should keep the customer's invoice address.
        Line(sheet, "SO-2", "C002", "Product", "P001", "WH", "HOME", "Qty", 2, "TaxCode", 0)
        ' The unknown product comes first, and the good row after it must not rescue SO-3.
        Line(sheet, "SO-3", "C001", "Product", "NOPE", "WH", "HOME", "Qty", 1, "TaxCode", 1)
        Line(sheet, "SO-3", "C001", "Product", "P001", "WH", "HOME", "Qty", 1, "TaxCode", 1)
        Dim log As String = Run("salesorders", sheet)

        ' Single fails if the three SO-1 rows produced more than one order.
        Dim order As SOPOrder = Documents(Of SOPOrder)("SO-1").Single()
        Assert.Equal({"C001", "PO77", "HOME"}, {order.Customer.Reference, order.CustomerDocumentNo, order.Warehouse.Name})
        ' OfType separates the stock lines from the carriage charge, which is checked on its own
        ' below.
        Dim items = order.Lines.OfType(Of SOPStandardItemLine)().ToList()
        Assert.Equal({"P001", "P002"}, items.Select(Function(l) l.Item.Code))
        Assert.Equal({3D, 1D}, items.Select(Function(l) l.LineQuantity))
        Assert.Equal({12D, 30D}, items.Select(Function(l) l.UnitSellingPrice))   ' no price in the sheet: the item's best price
        Assert.Equal({"HOME", "STORE2"}, items.Select(Function(l) l.WarehouseItem.Warehouse.Name))
        Assert.Equal("4000", items(0).NominalSpecification.Reference)
        Assert.Equal("Red", items(0).AnalysisCode1)
        Dim carriage As SOPAdditionalChargeLine = order.Lines.OfType(Of SOPAdditionalChargeLine)().Single()
        ' InvariantCulture keeps the decimal point a dot, so the charge reads "7.5" whatever the
        ' machine's culture.
        Assert.Equal({"Carriage", "7.5"}, {carriage.StoredCharge.Code, carriage.ChargeValue.ToString(Globalization.CultureInfo.InvariantCulture)})
        Assert.False(order.UseInvoiceAddress)
        ' The country code FR is expected to be stored as the name France, and DelTaxCode 5 as tax
        ' code 5.
        Assert.Equal({"Depot", "1 Quay St", "BS1 1AA", "France", "5"}, {order.SOPDocDelAddress.PostalName, order.SOPDocDelAddress.AddressLine1,
                     order.SOPDocDelAddress.PostCode, order.SOPDocDelAddress.Country, order.SOPDocDelAddress.TaxCode.Code.ToString()})
        Assert.True(Documents(Of SOPOrder)("SO-2").Single().UseInvoiceAddress)
        Assert.Empty(Documents(Of SOPOrder)("SO-3"))
        Assert.Contains("Sales Order C001 / SO-1 posted to Sage", log)
        Assert.Contains("Sales Order C002 / SO-2 posted to Sage", log)
        ' A per-document failure logs the kind, the account, " / ", the InvRef, two spaces, "- ",
        ' the reason and the cell value.
        Assert.Contains("Sales Order C001 / SO-3  - Product not found NOPE", log)
        Assert.Contains("Order cancelled", log)
        Assert.DoesNotContain("SO-3 posted", log)
        ' Only SO-3 failed, so the count is 1.
        Assert.Contains("Finished loading Sales Orders To Sage with 1 errors.", log)
    End Sub

    ''' <summary>An order stops at its first bad line; a price or discount that is not a number, a line without
    ''' quantity and a header row without a date are logged and counted, their orders are not loaded and the run
    ''' goes on.</summary>
    <Fact>
    Public Sub SalesOrdersStopAtTheFirstBadLineAndLogLinesAndHeadersThatCannotBeRead()
        ' Every document here except SO-8 has a fault. The expected total of 8 is one error per
        ' failed document, so SO-4 counts once even though it holds two bad lines.
        Dim sheet As Sheet = DocumentSheet("SalesOrders")
        ' SO-4 has an unknown product first and another unknown one third. The log must name NOPE
        ' but never GONE, which shows reading stops at the first bad line.
        Line(sheet, "SO-4", "C001", "Product", "NOPE", "WH", "HOME", "Qty", 1, "TaxCode", 1)
        Line(sheet, "SO-4", "C001", "Product", "P001", "WH", "HOME", "Qty", 1, "TaxCode", 1)
        Line(sheet, "SO-4", "C001", "Product", "GONE", "WH", "HOME", "Qty", 1, "TaxCode", 1)
        ' A price given as text is reported as "not a number", with the cell's text shown.
        Line(sheet, "SO-5", "C001", "Product", "P001", "WH", "HOME", "Qty", 1, "UnitPrice", "twelve", "TaxCode", 1)
        Line(sheet, "SO-6", "C001", "Product", "P001", "WH", "HOME", "Qty", 1, "UnitPrice", 12, "DiscountAmount", "one", "TaxCode", 1)
        ' Without a date the header check fails before any line is read. The message then uses the
        ' "On InvRef ... cannot be processed." form, not the per-document form.
        Line(sheet, "SO-7", "C002", "Date", Nothing, "Product", "P001", "WH", "HOME", "Qty", 1, "TaxCode", 1)
        ' Without Qty the row is logged as "line cannot be loaded", followed by the product code.
        Line(sheet, "SO-11", "C002", "Product", "P002", "WH", "HOME", "UnitPrice", 30, "TaxCode", 1)
        ' The only good order: quantity 2, price 12 and discount 1 must reach the line unchanged.
        Line(sheet, "SO-8", "C002", "Product", "P001", "WH", "HOME", "Qty", 2, "UnitPrice", 12, "DiscountAmount", 1, "TaxCode", 1)
        ' A blank product leaves the message ending after "Product not found" with an empty value.
        Line(sheet, "SO-12", "C002", "WH", "HOME", "Qty", 1, "UnitPrice", 12, "TaxCode", 1)
        ' A blank warehouse shows the combination as "/P001", with nothing before the slash.
        Line(sheet, "SO-13", "C002", "Product", "P001", "Qty", 1, "UnitPrice", 12, "TaxCode", 1)
        ' This row has neither a product nor a tax code; whichever is reported, the order must not
        ' load and it adds one to the count.
        Line(sheet, "SO-14", "C002", "WH", "HOME", "Qty", 1, "UnitPrice", 12)
        Dim log As String = Run("salesorders", sheet)

        ' Keeps any of these numbers that did load, and the assert demands that none did.
        Assert.Empty({"SO-4", "SO-5", "SO-6", "SO-7", "SO-11", "SO-12", "SO-13", "SO-14"}.Where(Function(number) Documents(Of SOPOrder)(number).Any()))
        Dim item As SOPStandardItemLine = Documents(Of SOPOrder)("SO-8").Single().Lines.OfType(Of SOPStandardItemLine)().Single()
        Assert.Equal({2D, 12D, 1D}, {item.LineQuantity, item.UnitSellingPrice, item.UnitDiscountValue})
        Assert.Contains("Sales Order C001 / SO-4  - Product not found NOPE", log)
        Assert.DoesNotContain("Product not found GONE", log)
        Assert.Contains("Sales Order C001 / SO-5  - UnitPrice is not a number twelve", log)
        Assert.Contains("Sales Order C001 / SO-6  - DiscountAmount is not a number one", log)
        Assert.Contains("On InvRef SO-7 Customer C002 InvRef, AccountRef or Date missing, order cannot be processed.", log)
        Assert.Contains("Sales Order C002 / SO-11  - line cannot be loaded P002", log)
        Assert.Contains("Sales Order C002 / SO-8 posted to Sage", log)
        Assert.Contains("Sales Order C002 / SO-12  - Product not found", log)
        Assert.Contains("Sales Order C002 / SO-13  - Bad WH/Product combination /P001", log)
        Assert.Contains("Finished loading Sales Orders To Sage with 8 errors.", log)
    End Sub

    ''' <summary>A carriage row without TaxCode is taken at the system default, also where Carriage is a stock item.</summary>
    <Fact>
    Public Sub SalesOrdersTakeACarriageStockItemWithoutTaxCode()
        ' Run is not used, because the products option must first run on the same form to create a
        ' CARRIAGE stock item in HOME before the orders are read.
        NewLog()
        Dim orders As Sheet = DocumentSheet("SalesOrders")
        Line(orders, "SO-9", "C001", "Product", "P001", "WH", "HOME", "Qty", 1, "UnitPrice", 12, "TaxCode", 1)
        ' This carriage row has a warehouse and a quantity but no TaxCode. With CARRIAGE in stock
        ' it is expected to become a stock line priced 5, not a charge.
        Line(orders, "SO-9", "C001", "Product", "Carriage", "WH", "HOME", "Qty", 1, "UnitPrice", 5)
        Line(orders, "SO-10", "C002", "Product", "P002", "WH", "HOME", "Qty", 1, "UnitPrice", 30, "TaxCode", 1)
        ' The Products sheet comes before the orders, and its one row makes stock item CARRIAGE in
        ' group GEN at warehouse HOME.
        UseWorkbook(New Sheet("Products", "ProductCode", "Name", "Description", "Manufacturer", "PartNo", "ProductGroup", "WH", "Bin") _
            .Row("CARRIAGE", "Carriage", Nothing, Nothing, Nothing, "GEN", "HOME", Nothing), orders)
        Dim form As Form1 = Connect()
        RunOption(form, "products")
        ' Fetched before Try so that Finally can still delete it when an assert fails.
        Dim carriage As Sage.Accounting.Stock.StockItem = Sage.Accounting.Stock.StockItemFactory.Factory.Fetch("CARRIAGE")
        Try
            RunOption(form, "salesorders")
            form.Dispose()
            Dim text As String = Harness.Log()

            Dim items = Documents(Of SOPOrder)("SO-9").Single().Lines.OfType(Of SOPStandardItemLine)().ToList()
            ' The sheet's "Carriage" is expected to resolve to the stock item coded CARRIAGE.
            Assert.Equal({"P001", "CARRIAGE"}, items.Select(Function(l) l.Item.Code))
            Assert.Equal(5D, items(1).UnitSellingPrice)
            Assert.Contains("Sales Order C001 / SO-9 posted to Sage", text)
            Assert.Contains("Sales Order C002 / SO-10 posted to Sage", text)
            ' When no document fails, the summary with an error count is not expected at all.
            Assert.DoesNotContain("Sales Orders To Sage with", text)
        Finally
            ' The company is kept for the whole test run: the other tests' carriage stays an additional charge.
            For Each holding In New PersistentObjectCollection(Of Sage.Accounting.Stock.WarehouseItem)().Items().Where(Function(h) h.Item Is carriage).ToList()
                For Each bin In New PersistentObjectCollection(Of Sage.Accounting.Stock.BinItem)().Items().Where(Function(b) b.WarehouseItem Is holding).ToList()
                    bin.Delete()
                Next
                holding.Delete()
            Next
            carriage.Delete()
        End Try
    End Sub

    ''' <summary>
    ''' RET-1 shows the return address columns landing in the return's address. RET-3 puts C100 in
    ''' STORE2 and RET-4 names an unknown product, so both are left out and counted.
    ''' </summary>
    <Fact>
    Public Sub SalesOrderReturnsPostOneReturnPerInvRefAndCancelThoseWithABadWarehouseOrProduct()
        Dim sheet As Sheet = DocumentSheet("SalesOrderReturns")
        Line(sheet, "RET-1", "C001", "RetName", "Returns Dept", "RetAdd1", "2 Mill Lane", "Product", "P001", "WH", "HOME", "Qty", 2, "UnitPrice", 12.5,
             "DiscountAmount", 0, "Value", 25, "VATAmount", 5, "TaxCode", 1)
        Line(sheet, "RET-1", "C001", "Product", "P002", "WH", "HOME", "Qty", 1, "UnitPrice", 30, "DiscountAmount", 1, "Value", 30, "VATAmount", 6, "TaxCode", 1)
        ' Ten units at 0.2 give Value 2; only the quantity is checked below.
        Line(sheet, "RET-2", "C002", "Product", "C100", "WH", "HOME", "Qty", 10, "UnitPrice", 0.2, "DiscountAmount", 0, "Value", 2, "VATAmount", 0, "TaxCode", 0)
        ' C100 loads from HOME on RET-2, so this failure rests on STORE2 and is logged as
        ' "STORE2/C100".
        Line(sheet, "RET-3", "C001", "Product", "C100", "WH", "STORE2", "Qty", 1, "UnitPrice", 0.2, "DiscountAmount", 0, "Value", 0.2, "VATAmount", 0, "TaxCode", 1)
        Line(sheet, "RET-4", "C002", "Product", "GONE", "WH", "HOME", "Qty", 1, "UnitPrice", 1, "DiscountAmount", 0, "Value", 1, "VATAmount", 0, "TaxCode", 1)
        Dim log As String = Run("salesorderreturns", sheet)

        Dim ret As SOPReturn = Documents(Of SOPReturn)("RET-1").Single()
        Assert.Equal("C001", ret.Customer.Reference)
        Dim items = ret.Lines.OfType(Of SOPStandardItemLine)().ToList()
        Assert.Equal({"P001", "P002"}, items.Select(Function(l) l.Item.Code))
        Assert.Equal({12.5D, 30D}, items.Select(Function(l) l.UnitSellingPrice))
        Assert.Equal({0D, 1D}, items.Select(Function(l) l.UnitDiscountValue))
        ' RetName and RetAdd1 are expected in SOPDocDelAddress, the same place the delivery
        ' columns go on orders.
        Assert.Equal({"Returns Dept", "2 Mill Lane"}, {ret.SOPDocDelAddress.PostalName, ret.SOPDocDelAddress.AddressLine1})
        Assert.Equal(10D, Documents(Of SOPReturn)("RET-2").Single().Lines.OfType(Of SOPStandardItemLine)().Single().LineQuantity)
        Assert.Empty(Documents(Of SOPReturn)("RET-3"))
        Assert.Empty(Documents(Of SOPReturn)("RET-4"))
        Assert.Contains("Sales Order Returns C001 / RET-1 posted to Sage", log)
        Assert.Contains("Sales Order Returns C002 / RET-2 posted to Sage", log)
        Assert.Contains("Sales Order Returns C001 / RET-3  - Bad WH/Product combination STORE2/C100", log)
        Assert.Contains("Sales Order Returns C002 / RET-4  - Product not found GONE", log)
        Assert.Contains("Finished loading Sales Order Returns To Sage with 2 errors.", log)
    End Sub

    ''' <summary>A header row without an account and a line without quantity are logged and counted; a line
    ''' without discount has none, and the other returns still load.</summary>
    <Fact>
    Public Sub SalesOrderReturnsLogAHeaderWithoutAccountOrALineWithoutQuantityAndLoadTheRest()
        ' RET-5, RET-7, RET-8 and RET-9 fail and RET-6 loads, giving the count of 4.
        Dim sheet As Sheet = DocumentSheet("SalesOrderReturns")
        ' With no account, the header message leaves the customer blank, so two spaces follow
        ' "Customer".
        Line(sheet, "RET-5", Nothing, "Product", "P001", "WH", "HOME", "Qty", 1, "UnitPrice", 12, "DiscountAmount", 0, "Value", 12, "VATAmount", 2.4, "TaxCode", 1)
        Line(sheet, "RET-7", "C001", "Product", "P001", "WH", "HOME", "UnitPrice", 12, "DiscountAmount", 0, "Value", 12, "VATAmount", 2.4, "TaxCode", 1)
        ' DiscountAmount is left empty, and the line should get discount 0 instead of failing.
        Line(sheet, "RET-6", "C002", "Product", "P001", "WH", "HOME", "Qty", 1, "UnitPrice", 12, "Value", 12, "VATAmount", 2.4, "TaxCode", 1)
        ' Blank product, logged in the same form as for orders.
        Line(sheet, "RET-8", "C002", "WH", "HOME", "Qty", 1, "UnitPrice", 12, "DiscountAmount", 0, "Value", 12, "VATAmount", 2.4, "TaxCode", 1)
        ' Blank warehouse, shown as "/P001" just as on orders.
        Line(sheet, "RET-9", "C002", "Product", "P001", "Qty", 1, "UnitPrice", 12, "DiscountAmount", 0, "Value", 12, "VATAmount", 2.4, "TaxCode", 1)
        Dim log As String = Run("salesorderreturns", sheet)

        Assert.Empty(Documents(Of SOPReturn)("RET-5"))
        Assert.Empty(Documents(Of SOPReturn)("RET-7"))
        Dim item As SOPStandardItemLine = Documents(Of SOPReturn)("RET-6").Single().Lines.OfType(Of SOPStandardItemLine)().Single()
        Assert.Equal({1D, 12D, 0D}, {item.LineQuantity, item.UnitSellingPrice, item.UnitDiscountValue})
        Assert.Contains("On InvRef RET-5 Customer  InvRef, AccountRef or Date missing, return cannot be processed.", log)
        Assert.Contains("Sales Order Returns C001 / RET-7  - line cannot be loaded P001", log)
        Assert.Contains("Sales Order Returns C002 / RET-6 posted to Sage", log)
        Assert.Contains("Sales Order Returns C002 / RET-8  - Product not found", log)
        Assert.Contains("Sales Order Returns C002 / RET-9  - Bad WH/Product combination /P001", log)
        Assert.Contains("Finished loading Sales Order Returns To Sage with 4 errors.", log)
    End Sub

    ''' <summary>
    ''' PINV-1 combines a document discount percentage, a line description that replaces the item's
    ''' own, and a second item. PINV-3's account C999 is expected not to exist.
    ''' </summary>
    <Fact>
    Public Sub ProductInvoicesPostOneInvoicePerInvRefAndLogTheUnknownCustomer()
        Dim sheet As Sheet = DocumentSheet("ProductInvoices")
        Line(sheet, "PINV-1", "C001", "OrderDiscountPercentage", 5, "Product", "P001", "Description", "Blue widget", "WH", "HOME", "Qty", 4, "UnitPrice", 12, "TaxCode", 1)
        ' No Description here, so the item's own description, Nut M6, is expected on the line.
        Line(sheet, "PINV-1", "C001", "Product", "C200", "WH", "HOME", "Qty", 100, "UnitPrice", 0.1, "TaxCode", 0)
        Line(sheet, "PINV-2", "C002", "DelName", "Site B", "DelPostCode", "M1 1AA", "Product", "P002", "WH", "STORE2", "Qty", 2, "UnitPrice", 29, "TaxCode", 1)
        Line(sheet, "PINV-3", "C999", "Product", "P001", "WH", "HOME", "Qty", 1, "UnitPrice", 12, "TaxCode", 1)
        Dim log As String = Run("productinvoices", sheet)

        Dim invoice As SOPInvoiceOrder = Documents(Of SOPInvoiceOrder)("PINV-1").Single()
        ' OrderDiscountPercentage 5 becomes the document's discount percent.
        Assert.Equal({"C001", "5"}, {invoice.Customer.Reference, invoice.DocumentDiscountPercentValue.ToString()})
        Dim items = invoice.Lines.OfType(Of SOPStandardItemLine)().ToList()
        Assert.Equal({"Blue widget", "Nut M6"}, items.Select(Function(l) l.ItemDescription))
        Assert.Equal({4D, 100D}, items.Select(Function(l) l.LineQuantity))
        ' Each line keeps its own tax code, 1 and 0.
        Assert.Equal({1, 0}, items.Select(Function(l) CInt(l.TaxCode.Code)))
        Assert.Equal("Site B", Documents(Of SOPInvoiceOrder)("PINV-2").Single().SOPDocDelAddress.PostalName)
        Assert.Empty(Documents(Of SOPInvoiceOrder)("PINV-3"))
        ' Invoices log "uploaded to Sage", where the other three jobs log "posted to Sage".
        Assert.Contains("Product Invoice C001 / PINV-1 uploaded to Sage", log)
        Assert.Contains("Product Invoice C002 / PINV-2 uploaded to Sage", log)
        ' An unknown customer gets the header message form, with two spaces before "does not
        ' exist".
        Assert.Contains("On InvRef PINV-3 Customer C999  does not exist, invoice cannot be processed.", log)
        Assert.Contains("Finished loading Product Invoices To Sage with 1 errors.", log)
    End Sub

    ''' <summary>A blank product or warehouse, an unreadable price, discount or quantity each cancel only their own
    ''' invoice, and a row without a date is logged and counted; the run goes on to the good invoice.</summary>
    <Fact>
    Public Sub ProductInvoicesCancelOnlyTheInvoiceWithAnUnreadableCellAndCountTheRowWithoutDate()
        ' PINV-10 to PINV-15 each have one fault: no product, no warehouse, text price, text
        ' discount, no quantity and no date. All six count, and only PINV-16 loads.
        Dim sheet As Sheet = DocumentSheet("ProductInvoices")
        Line(sheet, "PINV-10", "C001", "WH", "HOME", "Qty", 1, "UnitPrice", 12, "TaxCode", 1)
        Line(sheet, "PINV-11", "C001", "Product", "P001", "Qty", 1, "UnitPrice", 12, "TaxCode", 1)
        Line(sheet, "PINV-12", "C001", "Product", "P001", "WH", "HOME", "Qty", 1, "UnitPrice", "twelve", "TaxCode", 1)
        Line(sheet, "PINV-13", "C001", "Product", "P001", "WH", "HOME", "Qty", 1, "UnitPrice", 12, "DiscountAmount", "none", "TaxCode", 1)
        Line(sheet, "PINV-14", "C001", "Product", "P001", "WH", "HOME", "UnitPrice", 12, "TaxCode", 1)
        Line(sheet, "PINV-15", "C001", "Date", Nothing, "Product", "P001", "WH", "HOME", "Qty", 1, "UnitPrice", 12, "TaxCode", 1)
        Line(sheet, "PINV-16", "C001", "Product", "P001", "WH", "HOME", "Qty", 1, "UnitPrice", 12, "TaxCode", 1)
        Dim log As String = Run("productinvoices", sheet)

        ' Enumerable.Range(10, 7) gives PINV-10 to PINV-16, and exactly PINV-16 must be found.
        Assert.Equal({"PINV-16"}, Enumerable.Range(10, 7).Select(Function(n) "PINV-" & n).Where(Function(number) Documents(Of SOPInvoiceOrder)(number).Any()))
        Assert.Contains("Product Invoice C001 / PINV-10  - Product not found", log)
        Assert.Contains("Product Invoice C001 / PINV-11  - Bad WH/Product combination /P001", log)
        ' For invoices the missing date is logged in the per-document form, unlike the header
        ' message used for sales orders.
        Assert.Contains("Product Invoice C001 / PINV-15  - missing InvRef, AccountRef or Date", log)
        Assert.Contains("Product Invoice C001 / PINV-16 uploaded to Sage", log)
        Assert.Contains("Finished loading Product Invoices To Sage with 6 errors.", log)
    End Sub

    <Fact>
    Public Sub ProductCreditsPostOneCreditPerInvRefAndCancelTheOneWithAnUnknownProduct()
        ' PCRN-3's first line is good and its second names unknown product ZZZ, so cancelling must
        ' also drop the line already read.
        Dim sheet As Sheet = DocumentSheet("ProductCredits")
        ' The PickingListComment cell is expected on the credit's stock line.
        Line(sheet, "PCRN-1", "C001", "Product", "P001", "WH", "HOME", "Qty", 1, "UnitPrice", 12, "TaxCode", 1, "PickingListComment", "Damaged")
        Line(sheet, "PCRN-2", "C002", "Product", "P002", "WH", "HOME", "Qty", 2, "UnitPrice", 30, "TaxCode", 1)
        Line(sheet, "PCRN-3", "C002", "Product", "P002", "WH", "HOME", "Qty", 2, "UnitPrice", 30, "TaxCode", 1)
        Line(sheet, "PCRN-3", "C002", "Product", "ZZZ", "WH", "HOME", "Qty", 1, "UnitPrice", 1, "TaxCode", 1)
        Dim log As String = Run("productcredits", sheet)

        Dim credit As SOPCreditNoteReturn = Documents(Of SOPCreditNoteReturn)("PCRN-1").Single()
        Assert.Equal("C001", credit.Customer.Reference)
        Assert.Equal("Damaged", credit.Lines.OfType(Of SOPStandardItemLine)().Single().PickingListComment)
        ' 2 units at 30 give 60.
        Assert.Equal(60D, Documents(Of SOPCreditNoteReturn)("PCRN-2").Single().Lines.OfType(Of SOPStandardItemLine)().Sum(Function(l) l.LineQuantity * l.UnitSellingPrice))
        Assert.Empty(Documents(Of SOPCreditNoteReturn)("PCRN-3"))
        Assert.Contains("Product Credit Note C001 / PCRN-1 posted to Sage", log)
        Assert.Contains("Product Credit Note C002 / PCRN-2 posted to Sage", log)
        Assert.Contains("Product Credit Note C002 / PCRN-3  - Product not found ZZZ", log)
        Assert.Contains("Finished loading Product Credit Notes To Sage with 1 errors.", log)
    End Sub

    ''' <summary>A blank product, an unreadable price, discount or tax code each cancel only their own credit, and a row
    ''' without a date is logged and counted; the run goes on to the good credit.</summary>
    <Fact>
    Public Sub ProductCreditsCancelOnlyTheCreditWithAnUnreadableCellAndCountTheRowWithoutDate()
        ' PCRN-10 to PCRN-14 fail (no product, text price, text discount, text tax code, no date)
        ' and only PCRN-15 loads, so 5 errors.
        Dim sheet As Sheet = DocumentSheet("ProductCredits")
        Line(sheet, "PCRN-10", "C002", "WH", "HOME", "Qty", 1, "UnitPrice", 30, "TaxCode", 1)
        Line(sheet, "PCRN-11", "C002", "Product", "P002", "WH", "HOME", "Qty", 1, "UnitPrice", "thirty", "TaxCode", 1)
        Line(sheet, "PCRN-12", "C002", "Product", "P002", "WH", "HOME", "Qty", 1, "UnitPrice", 30, "DiscountAmount", "none", "TaxCode", 1)
        ' "T1" is not a number, so this credit is cancelled like the other unreadable cells.
        Line(sheet, "PCRN-13", "C002", "Product", "P002", "WH", "HOME", "Qty", 1, "UnitPrice", 30, "TaxCode", "T1")
        Line(sheet, "PCRN-14", "C002", "Date", Nothing, "Product", "P002", "WH", "HOME", "Qty", 1, "UnitPrice", 30, "TaxCode", 1)
        Line(sheet, "PCRN-15", "C002", "Product", "P002", "WH", "HOME", "Qty", 1, "UnitPrice", 30, "TaxCode", 1)
        Dim log As String = Run("productcredits", sheet)

        ' Enumerable.Range(10, 6) gives PCRN-10 to PCRN-15.
        Assert.Equal({"PCRN-15"}, Enumerable.Range(10, 6).Select(Function(n) "PCRN-" & n).Where(Function(number) Documents(Of SOPCreditNoteReturn)(number).Any()))
        Assert.Contains("Product Credit Note C002 / PCRN-10  - Product not found", log)
        Assert.Contains("Product Credit Note C002 / PCRN-14  - missing InvRef, AccountRef or Date", log)
        Assert.Contains("Product Credit Note C002 / PCRN-15 posted to Sage", log)
        Assert.Contains("Finished loading Product Credit Notes To Sage with 5 errors.", log)
    End Sub

    ''' <summary>Three documents of one account: A has a line without TaxCode, B and C are good; the load limit is 2.</summary>
    <Theory>
    <InlineData("salesorders", "SalesOrders")>
    <InlineData("salesorderreturns", "SalesOrderReturns")>
    <InlineData("productinvoices", "ProductInvoices")>
    <InlineData("productcredits", "ProductCredits")>
    Public Sub ALineWithoutTaxCodeCancelsItsDocumentAndTheLoadLimitCountsDocuments(optionName As String, sheetName As String)
        ' The same three rows are used for each option, and the document numbers include the
        ' option name so each case finds only its own documents.
        Dim sheet As Sheet = DocumentSheet(sheetName)
        For Each letter As String In {"A", "B", "C"}
            ' CObj(1) gives the If an Object type. Without it the result would be Integer, and
            ' Nothing would become 0, a readable tax code, instead of an empty cell.
            Line(sheet, "TX-" & optionName & "-" & letter, "C001", "Product", "P001", "WH", "HOME", "Qty", 1, "UnitPrice", 12, "DiscountAmount", 0,
                 "Value", 12, "VATAmount", 2.4, "TaxCode", If(letter = "A", Nothing, CObj(1)))
        Next
        ' With a limit of 2, A counts toward it even though it is cancelled, B is the second
        ' document, and C is never loaded.
        Dim log As String = Run(optionName, sheet, loadLimit:=2)

        Assert.Equal({"B"}, {"A", "B", "C"}.Where(Function(letter) Loaded(optionName, "TX-" & optionName & "-" & letter)))
        Assert.Contains("missing TaxCode", log)
        ' Only A counts as an error; C, held back by the limit, does not.
        Assert.Contains("To Sage with 1 errors.", log)
    End Sub

    ''' <summary>
    ''' Maps an option name to its document type; any name other than the first three is checked as
    ''' a credit note.
    ''' </summary>
    Private Shared Function Loaded(optionName As String, number As String) As Boolean
        Select Case optionName
            Case "salesorders" : Return Documents(Of SOPOrder)(number).Any()
            Case "salesorderreturns" : Return Documents(Of SOPReturn)(number).Any()
            Case "productinvoices" : Return Documents(Of SOPInvoiceOrder)(number).Any()
            Case Else : Return Documents(Of SOPCreditNoteReturn)(number).Any()
        End Select
    End Function

End Class
