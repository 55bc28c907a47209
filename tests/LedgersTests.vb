' Tests of the ledger uploads (issues 8 and 9): purchase invoices, credits and orders; sales invoices, credits,
' receipts and payments. Each runs Form1's own routine against the Sage 200 stand-in and reads back what it posted.
Imports Sage.ObjectStore
Imports Sage.Accounting.PurchaseLedger
Imports Sage.Accounting.SalesLedger
Imports Sage.Accounting.POP
Imports ZenneTec

Public Class LedgersTests

    ''' <summary>
    ''' Day.Day is 2, so in the per-document strings below this date reads 2 and the day after reads
    ''' 3.
    ''' </summary>
    Private Shared ReadOnly Day As New Date(2026, 3, 2)

    ''' <summary>
    ''' Returns what the company holds under this key: purchase orders are matched on DocumentNo,
    ''' every other type on InstrumentNo. An empty list means nothing was posted, and one reference
    ''' on two dates gives two records.
    ''' </summary>
    Private Shared Function Posted(Of T As {PersistentObject, New})(key As String) As List(Of T)
        Dim records As New PersistentObjectCollection(Of T)
        records.Query.Filters.Add(New Filter(If(GetType(T) Is GetType(POPOrder), "DocumentNo", "InstrumentNo"), key))
        Return records.Items()
    End Function

    ''' <summary>
    ''' Counts the log lines, split on LF, that contain text, so a test can require a message
    ''' exactly once rather than once per row.
    ''' </summary>
    Private Shared Function Lines(log As String, text As String) As Integer
        Return log.Split({vbLf}, StringSplitOptions.None).Count(Function(l) l.Contains(text))
    End Function

    ''' <summary>Connects to the first company, runs the options in turn as the unattended run does and returns the log.</summary>
    Private Shared Function Run(ParamArray options As String()) As String
        ' All options run on the one connected form, so a later option sees what an earlier one
        ' posted; receipts and payments allocate to documents posted just before. The form is
        ' disposed before the log is read.
        Dim form As Form1 = Connect()
        For Each name As String In options
            RunOption(form, name)
        Next
        form.Dispose()
        Return Log()
    End Function

    ''' <summary>A purchase/sales invoice or credit sheet: one row per nominal line of a document.</summary>
    Private Shared Function DocumentSheet(name As String) As Sheet
        ' The columns every invoice and credit routine reads. Each row is one nominal line, and
        ' rows sharing AccountRef, Date and InvRef make one document. NomCode, CC and Dept form
        ' the nominal code, and Details feeds the line's narrative.
        Return New Sheet(name, "AccountRef", "Date", "DueDate", "InvRef", "ExtRef", "Value", "VATAmount", "TaxCode", "NomCode", "CC", "Dept", "Details")
    End Function

    <Fact>
    Public Sub PurchaseInvoicesPostOneInvoicePerDocumentAndLogTheBadOne()
        NewLog()
        ' LPI-1 has two lines, net 60+40 = 100 and tax 12+8 = 20, with tax code 1. LPI-3 uses
        ' nominal 9999, which the run must reject. LPI-4 spans two dates.
        UseWorkbook(DocumentSheet("PurchaseInvoices") _
            .Row("S001", Day, Nothing, "LPI-1", "EXT1", 60, 12, 1, "5000", Nothing, Nothing, "Materials") _
            .Row("S001", Day, Nothing, "LPI-1", "EXT1", 40, 8, 1, "7500", "ADM", "LON", "Office") _
            .Row("S002", Day, Nothing, "LPI-2", "EXT2", 50, 10, 1, "5000", Nothing, Nothing, "Bolts") _
            .Row("S001", Day, Nothing, "LPI-3", "EXT3", 30, 6, 1, "9999", Nothing, Nothing, "Unknown") _
            .Row("S002", Day, Nothing, "LPI-4", "EXT4", 30, 6, 1, "5000", Nothing, Nothing, "Nuts") _
            .Row("S002", Day.AddDays(1), Nothing, "LPI-4", "EXT4", 20, 0, 0, "7500", Nothing, Nothing, "Fitting"))
        Dim text As String = Run("purchaseinvoices")

        Dim invoice As PurchaseInvoiceInstrument = Posted(Of PurchaseInvoiceInstrument)("LPI-1").Single()
        Assert.Equal("S001", invoice.Supplier.Reference)
        Assert.Equal({100D, 20D, 1D}, {invoice.NetValue, invoice.TaxValue, invoice.TaxAnalysisItems.First.TaxCode.Code})
        Assert.Equal({60D, 40D}, invoice.NominalAnalysisItems.Select(Function(n) n.Amount))
        ' NomCode, CC and Dept are joined with slashes. The narrative is the "PI / " prefix, the
        ' account and Details: "PI / " & "S001" & " Office".
        Assert.Equal("7500/ADM/LON", invoice.NominalAnalysisItems(1).NominalSpecification.ToString())
        Assert.Equal("PI / S001 Office", invoice.NominalAnalysisItems(1).Narrative)
        Assert.Equal(Day, invoice.InstrumentDate)
        Assert.Equal("S002", Posted(Of PurchaseInvoiceInstrument)("LPI-2").Single().Supplier.Reference)
        ' LPI-3 is stopped by its nominal code before any commit, so nothing is posted under it
        ' and no commit line names it.
        Assert.Empty(Posted(Of PurchaseInvoiceInstrument)("LPI-3"))
        ' One reference on two dates is two documents, each with its own lines only.
        Assert.Equal({"2:30:6:1", "3:20:0:1"}, Posted(Of PurchaseInvoiceInstrument)("LPI-4").Select(Function(i) i.InstrumentDate.Day & ":" & i.NetValue & ":" & i.TaxValue & ":" & i.NominalAnalysisItems.Count).OrderBy(Function(t) t))
        Assert.Contains("Purchase Invoice S001 LPI-1 committed", text)
        Assert.Contains("Purchase Invoice S002 LPI-2 committed", text)
        ' Both assertions are case-sensitive: the purchase invoice routine is expected to write
        ' "Is Not", and the purchase credit test expects the same message in lower case.
        Assert.Contains("Nominal information Is Not valid", text)
        ' The batch-added message for LPI-2's only line must appear exactly once in the whole log.
        Assert.Equal(1, Lines(text, "Batch added PI / S002 Bolts"))
        Assert.DoesNotContain("LPI-3 commit", text)
        ' The run must log no finished-with-errors line, since the only bad document, LPI-3, never
        ' reaches commit.
        Assert.DoesNotContain("Finished loading Purchase Invoices To Sage With", text)
    End Sub

    <Fact>
    Public Sub PurchaseCreditsPostOneCreditPerDocumentAndLogTheUnknownSupplier()
        NewLog()
        ' LPC-2 has two lines, 10+5 = 15, with no tax and code 0. S999 is not a supplier of the
        ' company, LPC-4 uses nominal 9999, and LPC-5 spans two dates.
        UseWorkbook(DocumentSheet("PurchaseCredits") _
            .Row("S001", Day, Nothing, "LPC-1", "RET1", 25, 5, 1, "5000", Nothing, Nothing, "Returned widgets") _
            .Row("S002", Day, Nothing, "LPC-2", "RET2", 10, 0, 0, "5000", Nothing, Nothing, "Short delivery") _
            .Row("S002", Day, Nothing, "LPC-2", "RET2", 5, 0, 0, "7500", Nothing, Nothing, "Carriage") _
            .Row("S999", Day, Nothing, "LPC-3", "RET3", 8, 1.6, 1, "5000", Nothing, Nothing, "Nobody") _
            .Row("S001", Day, Nothing, "LPC-4", "RET4", 7, 1.4, 1, "9999", Nothing, Nothing, "Unknown") _
            .Row("S001", Day, Nothing, "LPC-5", "RET5", 9, 1.8, 1, "5000", Nothing, Nothing, "Dented") _
            .Row("S001", Day.AddDays(1), Nothing, "LPC-5", "RET5", 6, 0, 0, "7500", Nothing, Nothing, "Carriage"))
        Dim text As String = Run("purchasecredits")

        Dim credit As PurchaseCreditNoteInstrument = Posted(Of PurchaseCreditNoteInstrument)("LPC-2").Single()
        ' SecondReferenceNo comes from ExtRef, and the purchase credit narrative prefix is "PC /
        ' ".
        Assert.Equal({"S002", "RET2", "PC / S002 Carriage"}, {credit.Supplier.Reference, credit.SecondReferenceNo, credit.NominalAnalysisItems(1).Narrative})
        Assert.Equal({15D, 0D, 0D}, {credit.NetValue, credit.TaxValue, credit.TaxAnalysisItems.First.TaxCode.Code})
        Assert.Equal(25D, Posted(Of PurchaseCreditNoteInstrument)("LPC-1").Single().NetValue)
        Assert.Empty(Posted(Of PurchaseCreditNoteInstrument)("LPC-3"))
        Assert.Empty(Posted(Of PurchaseCreditNoteInstrument)("LPC-4"))
        ' LPC-5 splits by date into 9 net with 1.8 tax and 6 net with none, one nominal line each.
        ' TaxValue is formatted in invariant culture so that 1.8 keeps its point.
        Assert.Equal({"2:9:1.8:1", "3:6:0:1"}, Posted(Of PurchaseCreditNoteInstrument)("LPC-5").Select(Function(c) c.InstrumentDate.Day & ":" & c.NetValue & ":" & c.TaxValue.ToString(Globalization.CultureInfo.InvariantCulture) & ":" & c.NominalAnalysisItems.Count).OrderBy(Function(t) t))
        Assert.Contains("Purchase Credit S001 LPC-1 committed", text)
        Assert.Contains("Purchase Credit S002 LPC-2 committed", text)
        ' The unknown supplier gets past the row checks and fails at commit. That failure is the
        ' one error in the finish line, while LPC-4's bad nominal code is logged but not counted.
        Assert.Contains("Purchase Credit S999 LPC-3 commit failed", text)
        Assert.Contains("Nominal information is not valid", text)
        Assert.Equal(1, Lines(text, "Batch added PC / S002 Carriage"))
        Assert.DoesNotContain("LPC-4 commit", text)
        Assert.Contains("Finished loading Purchase Credits To Sage with 1 errors.", text)
    End Sub

    <Fact>
    Public Sub PurchaseOrdersCarryHeaderAddressAndLinesAndABadLineCancelsItsOrder()
        ' Header and delivery columns come first, then the line columns from Product on, then
        ' twenty analysis columns.
        Dim header As String() = {"AccountRef", "Date", "SuppOrderNo", "InvRef", "DelName", "DelAdd1", "DelAdd2", "DelAdd3", "DelAdd4", "DelPostCode", "DelCountryCode", "DelTaxCode",
                                  "Product", "WH", "Qty", "UnitPrice", "DiscountAmount", "TaxCode", "NomCode", "CostCentre", "Dept"}
        Dim sheet As New Sheet("PurchaseOrders", header.Concat(Enumerable.Range(1, 20).Select(Function(i) "Analysis" & i)).ToArray())
        ' Appends one value, "A-" and the row's Product (index 12), so only Analysis1 is filled
        ' and the other analysis cells are absent from the row.
        Dim Line = Function(values As Object()) sheet.Row(values.Concat({"A-" & CStr(values(12))}).ToArray())
        NewLog()
        Line({"S001", Day, "SO-77", "LPO-1", "Site Office", "1 Quay St", "Dock", Nothing, Nothing, "D01 1AA", "IE", Nothing, "P001", "HOME", 5, 3, 0.5, 1, "5000", Nothing, Nothing})
        ' P002 has no UnitPrice and no discount. The posted line must end with a price of 7, which
        ' the workbook does not give, and a discount of 0.
        Line({"S001", Day, "SO-77", "LPO-1", "Site Office", "1 Quay St", "Dock", Nothing, Nothing, "D01 1AA", "IE", Nothing, "P002", "STORE2", 2, Nothing, Nothing, 0, Nothing, Nothing, Nothing})
        Line({"S002", Day, "SO-78", "LPO-2", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, "C100", "HOME", 100, 0.12, Nothing, 1, Nothing, Nothing, Nothing})
        Line({"S002", Day, "SO-79", "LPO-3", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, "C100", "HOME", 10, 0.12, Nothing, 1, Nothing, Nothing, Nothing})
        ' LPO-3's second line names product NOPE, so the whole order, its good first line
        ' included, must not be posted.
        Line({"S002", Day, "SO-79", "LPO-3", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, "NOPE", "HOME", 1, 1, Nothing, 1, Nothing, Nothing, Nothing})
        Line({"S999", Day, "SO-80", "LPO-4", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, "C100", "HOME", 1, 1, Nothing, 1, Nothing, Nothing, Nothing})
        UseWorkbook(sheet)
        Dim text As String = Run("purchaseorders")

        Dim order As POPOrder = Posted(Of POPOrder)("LPO-1").Single()
        ' The delivery country code IE must be posted as the country name Ireland.
        Assert.Equal({"S001", "SO-77", "Site Office", "Dock", "D01 1AA", "Ireland"},
                     {order.Supplier.Reference, order.SupplierDocumentNo, order.POPDocDelAddress.PostalName, order.POPDocDelAddress.AddressLine2, order.POPDocDelAddress.PostCode, order.POPDocDelAddress.Country})
        ' RequestedDeliveryDate is not in the sheet; the order must get Day plus 14 days.
        Assert.Equal({Day, Day.AddDays(14)}, {order.DocumentDate, order.RequestedDeliveryDate})
        ' DelTaxCode is empty, yet the delivery address must carry tax code 1.
        Assert.Equal(1S, order.POPDocDelAddress.TaxCode.Code)
        Dim lines As List(Of POPStandardItemLine) = order.Lines.Items()
        Assert.Equal({"P001", "P002"}, lines.Select(Function(l) l.Item.Code))
        Assert.Equal({"HOME", "STORE2"}, lines.Select(Function(l) l.WarehouseItem.Warehouse.Name))
        Assert.Equal({5D, 3D, 0.5D, 2D, 7D, 0D}, {lines(0).LineQuantity, lines(0).UnitBuyingPrice, lines(0).UnitDiscountValue, lines(1).LineQuantity, lines(1).UnitBuyingPrice, lines(1).UnitDiscountValue})
        Assert.Equal({1S, 0S}, lines.Select(Function(l) l.TaxCode.Code))
        ' The first line's nominal comes from NomCode, and its first analysis code from the value
        ' the Line helper appended.
        Assert.Equal({"5000", "A-P001"}, {lines(0).NominalSpecification.Reference, lines(0).AnalysisCode1})
        Assert.Equal(100D, Posted(Of POPOrder)("LPO-2").Single().Lines.First.LineQuantity)
        Assert.Empty(Posted(Of POPOrder)("LPO-3"))
        ' A successful order is logged with its InvRef twice, as order number and as Inv Ref.
        Assert.Contains("Purchase Order LPO-1/ Inv Ref LPO-1 posted To Sage successfully", text)
        Assert.Contains("Purchase Order LPO-2/ Inv Ref LPO-2 posted To Sage successfully", text)
        Assert.Contains("Purchase Order LPO-3 posting failed Missing stock item NOPE", text)
        Assert.Contains("Purchase Order LPO-4 posting failed - S999 Is Not a valid supplier", text)
        Assert.Contains("POP Upload To Sage completed", text)
    End Sub

    <Fact>
    Public Sub SalesInvoicesPostOneInvoicePerDocumentWithATaxLinePerCode()
        NewLog()
        ' LSI-1 mixes tax codes 1 and 0 on two lines and carries a due date. LSI-3's customer C999
        ' is unknown, and LSI-4 spans two dates.
        UseWorkbook(DocumentSheet("SalesInvoices") _
            .Row("C001", Day, Day.AddDays(30), "LSI-1", "PO-9", 100, 20, 1, "4000", Nothing, Nothing, "Widgets") _
            .Row("C001", Day, Day.AddDays(30), "LSI-1", "PO-9", 50, 0, 0, "4100", Nothing, Nothing, "Fitting") _
            .Row("C002", Day, Nothing, "LSI-2", "PO-10", 80, 16, 1, "4000", "NTH", "SAL", "Gadgets") _
            .Row("C999", Day, Nothing, "LSI-3", "PO-11", 10, 2, 1, "4000", Nothing, Nothing, "Nobody") _
            .Row("C002", Day, Nothing, "LSI-4", "PO-12", 30, 6, 1, "4000", Nothing, Nothing, "Spares") _
            .Row("C002", Day.AddDays(1), Nothing, "LSI-4", "PO-12", 20, 0, 0, "4100", Nothing, Nothing, "Labour"))
        Dim text As String = Run("salesinvoices")

        Dim invoice As SalesInvoiceInstrument = Posted(Of SalesInvoiceInstrument)("LSI-1").Single()
        Assert.Equal({"C001", "PO-9", "SI / C001 Fitting"}, {invoice.Customer.Reference, invoice.SecondReferenceNo, invoice.NominalAnalysisItems(1).Narrative})
        Assert.Equal({Day, Day.AddDays(30)}, {invoice.InstrumentDate, invoice.DueDate})
        Assert.Equal({150D, 20D}, {invoice.NetValue, invoice.TaxValue})
        ' Tax analysis has one line per tax code, with goods and tax summed per code: code 1 gets
        ' 100 and 20, code 0 gets 50 and 0. Sorting makes the order of the lines irrelevant.
        Assert.Equal({"0:50:0", "1:100:20"}, invoice.TaxAnalysisItems.Select(Function(t) t.TaxCode.Code & ":" & t.Goods & ":" & t.TaxAmount).OrderBy(Function(t) t))
        Assert.Equal("4000/NTH/SAL", Posted(Of SalesInvoiceInstrument)("LSI-2").Single().NominalAnalysisItems(0).NominalSpecification.ToString())
        Assert.Empty(Posted(Of SalesInvoiceInstrument)("LSI-3"))
        ' One reference on two dates is two documents, each with its own lines only.
        Assert.Equal({"2:30:6:1:1", "3:20:0:1:1"}, Posted(Of SalesInvoiceInstrument)("LSI-4").Select(Function(i) i.InstrumentDate.Day & ":" & i.NetValue & ":" & i.TaxValue & ":" & i.TaxAnalysisItems.Count & ":" & i.NominalAnalysisItems.Count).OrderBy(Function(t) t))
        Assert.Contains("Sales Invoice C001 LSI-1 committed", text)
        Assert.Contains("Sales Invoice C002 LSI-2 committed", text)
        Assert.Contains("Sales Invoice C999 LSI-3 commit failed", text)
        ' Only C999's failed commit is counted, so the total reads 1 errors.
        Assert.Contains("Finished loading Sales Invoices To Sage with 1 errors.", text)
    End Sub

    <Fact>
    Public Sub SalesCreditsPostOneCreditPerDocumentAndLogTheUnknownTaxCode()
        NewLog()
        ' LSC-3 uses tax code 7, which must fail at commit and be the one counted error. LSC-4
        ' spans two dates.
        UseWorkbook(DocumentSheet("SalesCredits") _
            .Row("C001", Day, Nothing, "LSC-1", "RMA1", 40, 8, 1, "4000", Nothing, Nothing, "Damaged") _
            .Row("C002", Day, Nothing, "LSC-2", "RMA2", 12, 0, 0, "4100", Nothing, Nothing, "Goodwill") _
            .Row("C001", Day, Nothing, "LSC-3", "RMA3", 9, 1.8, 7, "4000", Nothing, Nothing, "Bad tax") _
            .Row("C002", Day, Nothing, "LSC-4", "RMA4", 15, 3, 1, "4000", Nothing, Nothing, "Short") _
            .Row("C002", Day.AddDays(1), Nothing, "LSC-4", "RMA4", 5, 0, 0, "4100", Nothing, Nothing, "Late"))
        Dim text As String = Run("salescredits")

        Dim credit As SalesCreditNoteInstrument = Posted(Of SalesCreditNoteInstrument)("LSC-1").Single()
        Assert.Equal({"C001", "RMA1", "SC / C001 Damaged"}, {credit.Customer.Reference, credit.SecondReferenceNo, credit.NominalAnalysisItems(0).Narrative})
        ' With one line, the nominal amount equals the net value, 40, as Validate requires of the
        ' nominal analysis of every invoice or credit.
        Assert.Equal({40D, 8D, 1D, 40D}, {credit.NetValue, credit.TaxValue, credit.TaxAnalysisItems.First.TaxCode.Code, credit.NominalAnalysisItems(0).Amount})
        Assert.Equal("C002", Posted(Of SalesCreditNoteInstrument)("LSC-2").Single().Customer.Reference)
        Assert.Empty(Posted(Of SalesCreditNoteInstrument)("LSC-3"))
        ' One reference on two dates is two documents, each with its own lines only.
        Assert.Equal({"2:15:3:1:1", "3:5:0:1:1"}, Posted(Of SalesCreditNoteInstrument)("LSC-4").Select(Function(c) c.InstrumentDate.Day & ":" & c.NetValue & ":" & c.TaxValue & ":" & c.TaxAnalysisItems.Count & ":" & c.NominalAnalysisItems.Count).OrderBy(Function(t) t))
        Assert.Contains("Sales Credit C001 LSC-1 committed", text)
        Assert.Contains("Sales Credit C002 LSC-2 committed", text)
        Assert.Contains("Sales Credit C001 LSC-3 commit failed", text)
        Assert.Contains("Finished loading Sales Credits To Sage with 1 errors.", text)
    End Sub

    Private Shared Function BankSheet(name As String) As Sheet
        ' In bank rows, Reference becomes the instrument number and SecondRef the second
        ' reference. BankCode names the bank account, and InvoiceRef names the document to
        ' allocate to, if any.
        Return New Sheet(name, "AccountRef", "Date", "Reference", "SecondRef", "Value", "BankCode", "InvoiceRef")
    End Function

    <Fact>
    Public Sub SalesReceiptsArePostedToTheBankAndAllocatedToTheNamedInvoice()
        NewLog()
        ' The invoice sheet posts LSRINV0001 for 100 net and 20 tax, 120 outstanding, before the
        ' receipts run, since Run takes the options in order.
        UseWorkbook(DocumentSheet("SalesInvoices").Row("C001", Day, Nothing, "LSRINV0001", "", 100, 20, 1, "4000", Nothing, Nothing, "Widgets"),
                    BankSheet("SalesReceipts") _
                        .Row("C001", Day, "LSR-1", "CHQ 1001", 120, "Current Account", "LSRINV0001") _
                        .Row("C001", Day, "LSR-5", "CHQ 1004", Nothing, "Current Account", Nothing) _
                        .Row("C002", Nothing, "LSR-2", "BACS", 50, "Deposit Account", Nothing) _
                        .Row("C001", Day, "LSR-3", "CHQ 1002", 10, "Current Account", "LSRINV0001") _
                        .Row("C002", Day, "LSR-4", "CHQ 1003", 70, "No Such Bank", Nothing))
        ' LSR-1 pays the whole 120. LSR-5 has no value, and LSR-2 has no date and no invoice.
        ' LSR-3 tries 10 more on the invoice LSR-1 has already cleared, and LSR-4 names a bank
        ' that does not exist.
        Dim text As String = Run("salesinvoices", "salesreceipts")

        Dim receipt As SalesBankReceiptInstrument = Posted(Of SalesBankReceiptInstrument)("LSR-1").Single()
        Assert.Equal({"C001", "Current Account", "CHQ 1001"}, {receipt.Customer.Reference, receipt.Bank.Name, receipt.SecondReferenceNo})
        ' The receipt and the invoice each show 120 allocated, the full gross of 100 + 20.
        Assert.Equal({120D, 120D}, {receipt.NetValue, receipt.AllocatedValue})
        Assert.Equal(120D, Posted(Of SalesInvoiceInstrument)("LSRINV0001").Single().AllocatedValue)
        Dim unallocated As SalesBankReceiptInstrument = Posted(Of SalesBankReceiptInstrument)("LSR-2").Single()
        ' A missing Date posts with today's date. The two are compared as short-date text, so time
        ' of day plays no part.
        Assert.Equal({"Deposit Account", Date.Today.ToString("d")}, {unallocated.Bank.Name, unallocated.InstrumentDate.ToString("d")})
        ' LSR-3 is still posted, but after LSR-1 the invoice has 100 + 20 - 120 = 0 outstanding,
        ' so its allocation fails and it stays at 0 allocated.
        Assert.Equal(0D, Posted(Of SalesBankReceiptInstrument)("LSR-3").Single().AllocatedValue)
        Assert.Empty(Posted(Of SalesBankReceiptInstrument)("LSR-4"))
        Assert.Empty(Posted(Of SalesBankReceiptInstrument)("LSR-5"))
        Assert.Contains("Sales Receipt C001 LSR-1 Allocation committed for invoice LSRINV0001", text)
        Assert.Contains("Sales Receipt C002 LSR-2 no Invoice provided", text)
        Assert.Contains("Sales Receipt C001 LSR-3 Allocation failed for invoice LSRINV0001", text)
        Assert.Contains("Sales Receipt C002 LSR-4 save failed", text)
        Assert.Contains("Sales Receipt C001 LSR-5 save failed", text)
        ' The two errors are the save failures of LSR-4 and LSR-5. LSR-3's failed allocation and
        ' LSR-2's missing invoice are logged but not counted.
        Assert.Contains("Finished loading Sales Receipts To Sage with 2 errors.", text)
    End Sub

    <Fact>
    Public Sub SalesPaymentsArePostedToTheBankForTheCustomerAndAllocatedToTheNamedCredit()
        NewLog()
        ' The credit sheet posts LSPCRN0001 for 25 net and 5 tax, 30 in all, which LSP-1's payment
        ' of 30 clears exactly.
        UseWorkbook(DocumentSheet("SalesCredits").Row("C001", Day, Nothing, "LSPCRN0001", "", 25, 5, 1, "4000", Nothing, Nothing, "Refunded"),
                    BankSheet("SalesPayments") _
            .Row("C001", Day, "LSP-1", "Refund", 30, "Current Account", "LSPCRN0001") _
            .Row("C002", Day, "LSP-4", "Refund", Nothing, "Deposit Account", Nothing) _
            .Row("C002", Day, "LSP-2", "Refund", 45.5, "Deposit Account", Nothing) _
            .Row("C999", Day, "LSP-3", "Refund", 5, "Current Account", Nothing))
        Dim text As String = Run("salescredits", "salespayments")

        Dim payment As SalesBankPaymentInstrument = Posted(Of SalesBankPaymentInstrument)("LSP-2").Single()
        Assert.Equal({"C002", "Deposit Account", "Refund"}, {payment.Customer.Reference, payment.Bank.Name, payment.SecondReferenceNo})
        Assert.Equal({45.5D, Day}, {payment.NetValue, payment.InstrumentDate})
        Dim allocated As SalesBankPaymentInstrument = Posted(Of SalesBankPaymentInstrument)("LSP-1").Single()
        ' Both the payment and the credit must show the 30 allocated, compared as their ToString
        ' text.
        Assert.Equal({"C001", "30", "30"}, {allocated.Customer.Reference, allocated.AllocatedValue.ToString(), Posted(Of SalesCreditNoteInstrument)("LSPCRN0001").Single().AllocatedValue.ToString()})
        Assert.Contains("Sales Payment C001 LSP-1 Allocation committed for invoice LSPCRN0001", text)
        Assert.Empty(Posted(Of SalesBankPaymentInstrument)("LSP-3"))
        Assert.Contains("Sales Payment C001 LSP-1 saved", text)
        Assert.Contains("Sales Payment C002 LSP-2 saved", text)
        Assert.Contains("Sales Payment C999 LSP-3 save failed", text)
        Assert.Contains("Sales Payment C002 LSP-4 save failed", text)
        Assert.Empty(Posted(Of SalesBankPaymentInstrument)("LSP-4"))
        ' The two errors are LSP-3's unknown customer and LSP-4's missing value. LSP-2 posts
        ' without allocation, as it names no credit.
        Assert.Contains("Finished loading Sales Payments To Sage with 2 errors.", text)
    End Sub

    <Fact>
    Public Sub DocumentsAreGroupedByAccountDateAndReference()
        NewLog()
        ' The same InvRef on the same date is used for two suppliers. The account is part of the
        ' document key, so S001's two rows (10+15 net, 2+3 tax) make one invoice and S002's row
        ' makes another.
        UseWorkbook(DocumentSheet("PurchaseInvoices") _
            .Row("S001", Day, Nothing, "LGR-1", "A", 10, 2, 1, "5000", Nothing, Nothing, "One") _
            .Row("S001", Day, Nothing, "LGR-1", "A", 15, 3, 1, "5000", Nothing, Nothing, "Two") _
            .Row("S002", Day, Nothing, "LGR-1", "B", 7, 1.4, 1, "5000", Nothing, Nothing, "Other supplier"))
        Run("purchaseinvoices")

        Dim invoices As List(Of PurchaseInvoiceInstrument) = Posted(Of PurchaseInvoiceInstrument)("LGR-1")
        Assert.Equal({"S001:25:5:2", "S002:7:1.4:1"}, invoices.Select(Function(i) i.Supplier.Reference & ":" & i.NetValue & ":" & i.TaxValue & ":" & i.NominalAnalysisItems.Count).OrderBy(Function(t) t))
    End Sub

    <Fact>
    Public Sub ADocumentWithARowMissingItsTaxCodeIsLoggedAndNotPostedButNotCountedAsAFailedCommit()
        NewLog()
        UseWorkbook(DocumentSheet("SalesCredits") _
            .Row("C001", Day, Nothing, "LMT-1", "X", 5, 1, Nothing, "4000", Nothing, Nothing, "No tax code") _
            .Row("C002", Day, Nothing, "LMT-2", "Y", 6, 1.2, 1, "4000", Nothing, Nothing, "Fine"))
        Dim text As String = Run("salescredits")

        Assert.Empty(Posted(Of SalesCreditNoteInstrument)("LMT-1"))
        Assert.Single(Posted(Of SalesCreditNoteInstrument)("LMT-2"))
        ' A missing TaxCode is reported as a loading error: LMT-1 is skipped and LMT-2 still
        ' posts. No line in the log contains "errors", so the finish line is in its plain form.
        Assert.Contains("Error loading Sales Credits To Sage - missing TaxCode", text)
        Assert.Contains("Finished loading Sales Credits To Sage", text)
        Assert.DoesNotContain("errors", text)
    End Sub

    <Fact>
    Public Sub TheLoadLimitStopsTheUploadAndIsLoggedOnce()
        NewLog()
        UseWorkbook(DocumentSheet("SalesInvoices") _
            .Row("C001", Day, Nothing, "LLL-1", "", 10, 2, 1, "4000", Nothing, Nothing, "One") _
            .Row("C001", Day, Nothing, "LLL-2", "", 10, 2, 1, "4000", Nothing, Nothing, "Two") _
            .Row("C001", Day, Nothing, "LLL-3", "", 10, 2, 1, "4000", Nothing, Nothing, "Three") _
            .Row("C001", Day, Nothing, "LLL-4", "", 10, 2, 1, "4000", Nothing, Nothing, "Four"))
        ' Run is not used here, since LoadLimit must be set on the connected form before the
        ' option runs.
        Dim form As Form1 = Connect()
        ' With a limit of 2, the first two documents post and the upload stops before the third.
        SetField(form, "LoadLimit", 2)
        RunOption(form, "salesinvoices")
        form.Dispose()

        Assert.Equal({1, 1, 0, 0}, {"LLL-1", "LLL-2", "LLL-3", "LLL-4"}.Select(Function(r) Posted(Of SalesInvoiceInstrument)(r).Count))
        ' LLL-3 and LLL-4 both lie past the limit, but the message must be logged only once.
        Assert.Equal(1, Lines(Log(), "You have reached the record load limit"))
    End Sub

End Class
