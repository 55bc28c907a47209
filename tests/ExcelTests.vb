' Issue 5: the workbook as the program's own query functions read it (through the OLE DB replacement where not on Windows).
Imports ZenneTec

Public Class ExcelTests

    ''' <summary>
    ''' Runs the command late-bound and joins each row's named columns with "|" in invariant
    ''' culture; a DBNull converts to an empty string, and dates print as MM/dd/yyyy HH:mm:ss.
    ''' </summary>
    Private Shared Function Read(command As Object, ParamArray columns As String()) As List(Of String)
        Dim rows As New List(Of String)
        Dim reader As Object = command.ExecuteReader()
        While reader.Read()
            rows.Add(String.Join("|", columns.Select(Function(c As String) Convert.ToString(reader(c), Globalization.CultureInfo.InvariantCulture))))
        End While
        Return rows
    End Function

    <Fact>
    Public Sub SalesInvoiceHeadersAreOneRowPerAccountDateAndInvRefAndTheirTaxCodesOneRowPerCode()
        Dim day As New Date(2026, 3, 1)
        UseWorkbook(New Sheet("SalesInvoices", "AccountRef", "Date", "DueDate", "InvRef", "Value", "VATAmount", "TaxCode") _
            .Row("C001", day, day.AddDays(30), "INV1", 100, 20, "1") _
            .Row("C001", day, day.AddDays(30), "INV1", 50, 10, "1") _
            .Row("C002", day, day.AddDays(30), "INV1", 30, Nothing, "0") _
            .Row("C001", day, day.AddDays(45), "INV1", 20, 0, "0"))
        Dim form As Form1 = StartForm()

        ' The three C001 rows make one header: 3 lines, net 100+50+20 = 170, VAT 20+10+0 = 30, and
        ' the 45-day due date rather than the 30-day one. C002's only VAT cell is empty, so its
        ' VATTot is empty.
        Assert.Equal({"C001|INV1|3|170|30|04/15/2026 00:00:00", "C002|INV1|1|30||03/31/2026 00:00:00"},
                     Read(Invoke(form, "ExcelSIHeaderConnection"), "AccountRef", "InvRef", "Lines", "NetTot", "VATTot", "DueDate"))
        Assert.Equal({"1|150|30", "0|20|0"}, Read(Invoke(form, "ExcelSITaxCodeConnection", "INV1", "C001"), "TaxCode", "Value", "VATAmount"))
        form.Dispose()
    End Sub

    <Fact>
    Public Sub AWorkbookWithoutTheJobsSheetIsLoggedAsAnErrorNamingTheSheet()
        UseWorkbook(New Sheet("Suppliers", "AccountRef"))
        NewLog()
        Dim form As Form1 = Connect()

        RunOption(form, "customers")

        ' With only a Suppliers sheet, the customers job must end with errors and name the sheet
        ' it could not read, Customers$.
        Assert.Matches("(?i)Finished loading Customers To Sage with errors.*Customers\$", Log())
        form.Dispose()
    End Sub

End Class
