' Loads suppliers and nominal journals from spreadsheet data, read through the OleDb commands
' returned by ExcelSupplierConnection, ExcelJournalsHeaderConnection and
' ExcelJournalsDetailConnection, into Sage Accounting. Both loaders read one row at a time and
' skip rows whose key cell is blank. They ignore rows once the counter reaches LoadLimit, and save
' each supplier or journal in its own PersistentObjectTransaction. Each outcome is reported
' through WriteLog and txtMessage. A failure inside one record's handler is counted and loading
' moves on, while an exception outside it ends the whole load through the outer Catch. A journal
' is built from one header row plus the detail rows fetched for that header's reference.
Imports System.IO
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports Sage.Accounting
Imports Sage.Accounting.Common
Imports Sage.Accounting.TradeLedger
Imports Sage.Accounting.PurchaseLedger
Imports Sage.Accounting.Exceptions
Imports Sage.ObjectStore
Imports InteractiveStudios.QlmLicenseLib
Imports Sage.Accounting.SystemManager
Imports Sage.Accounting.StockAndWIP
Imports Sage.Accounting.NominalLedger

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Reads every row of the supplier sheet and creates each supplier, or updates it when its
    ''' reference already exists, in its own transaction.
    ''' Failures are logged and counted per row, and loading continues.
    ''' </summary>
    Sub UploadSuppliersToSage()
        ' This outer Try only catches what the per-row handlers do not. That includes opening the
        ' reader and any exception while copying cells onto an existing supplier, which happens
        ' before that branch's own Try; such an exception ends the whole load.
        Try
            WriteLog("Starting loading Suppliers To Sage", "No", "Suppliers", "INFO", "", "")

            Dim Acref As String
            ' Gives the fallback country used when a CountryCode cell holds a code that Sage does
            ' not know.
            Dim CountryCodes As CountryCodes = CountryCodesFactory.Factory.CreateNew
            Dim oCountryCode As CountryCode
            ' rec counts rows with a non-blank AccountRef and is compared with LoadLimit. rec1
            ' counts rows since the last progress refresh. ErrCount counts failed suppliers for
            ' the final summary.
            Dim rec As Integer
            Dim rec1 As Integer
            Dim ErrCount As Integer

            Dim oTxn As PersistentObjectTransaction
            Dim oSupplier As Supplier
            Dim osuppliers As Sage.Accounting.PurchaseLedger.Suppliers


            osuppliers = SuppliersFactory.Factory.CreateNew
            rec = 0
            rec1 = 0
            ErrCount = 0

            Dim oOleDbCommand As OleDbCommand = ExcelSupplierConnection()

            Dim oDr As OleDbDataReader = oOleDbCommand.ExecuteReader
            If oDr.HasRows Then
                Do While oDr.Read

                    ' A DBNull cell turns into an empty string through ToString, so both tests
                    ' agree on blank cells. Skipped rows do not advance rec and so do not count
                    ' toward the load limit.
                    If oDr.Item("AccountRef") Is System.DBNull.Value Or oDr.Item("AccountRef").ToString = "" Then
                        Continue Do
                    End If

                    ' The trimmed reference is used for the lookup and the log text. A new
                    ' supplier's Reference is set from the raw cell instead.
                    Acref = Trim(oDr.Item("AccountRef"))


                    ' Example: with LoadLimit 100, rows with rec 0 to 99 are loaded. The row with
                    ' rec 100 only writes the limit message once, and later rows are still read
                    ' but do nothing.
                    If rec < LoadLimit Then
                        WriteLog("AccountRef not null", "No", "Suppliers", "INFO", Acref, "")

                        ' Fetch returning Nothing selects the create branch; otherwise the fetched
                        ' supplier is overwritten from the sheet.
                        Dim ExistingSupplier As Supplier = SupplierFactory.Factory.Fetch(Acref)

                        If ExistingSupplier Is Nothing Then   '// It means the record does not exist

                            Try
                                ' The new supplier is added to the Suppliers collection and filled
                                ' before it is saved. Name is not checked for DBNull, so an empty
                                ' Name cell fails the row through the Catch below.
                                oSupplier = osuppliers.AddNew


                                oSupplier.Reference = oDr.Item("AccountRef")
                                oSupplier.Name = oDr.Item("Name")
                                ' The currency is always the company's base currency; the sheet
                                ' has no currency column.
                                oSupplier.SupplierAccount.Currency = FinancialCurrenciesFactory.Factory.CreateNew.BaseCurrency

                                ' For each optional text column, DBNull gives an empty string.
                                ' Otherwise the value is cut with Strings.Left to the field
                                ' length: 8 for short name and nominal code, 60 for address lines,
                                ' 30 for telephone and fax.
                                If oDr.Item("ShortName") Is System.DBNull.Value Then
                                    oSupplier.ShortName = ""
                                Else
                                    oSupplier.ShortName = Strings.Left(oDr.Item("ShortName"), 8)
                                End If

                                If oDr.Item("Add1") Is System.DBNull.Value Then
                                    oSupplier.MainAddress.AddressLine1 = ""
                                Else
                                    oSupplier.MainAddress.AddressLine1 = Strings.Left(oDr.Item("Add1"), 60)
                                End If

                                If oDr.Item("Add2") Is System.DBNull.Value Then
                                    oSupplier.MainAddress.AddressLine2 = ""
                                Else
                                    oSupplier.MainAddress.AddressLine2 = Strings.Left(oDr.Item("Add2"), 60)
                                End If

                                If oDr.Item("Add3") Is System.DBNull.Value Then
                                    oSupplier.MainAddress.AddressLine3 = ""
                                Else
                                    oSupplier.MainAddress.AddressLine3 = Strings.Left(oDr.Item("Add3"), 60)
                                End If

                                If oDr.Item("Add4") Is System.DBNull.Value Then
                                    oSupplier.MainAddress.AddressLine4 = ""
                                Else
                                    oSupplier.MainAddress.AddressLine4 = Strings.Left(oDr.Item("Add4"), 60)
                                End If

                                If oDr.Item("Telephone") Is System.DBNull.Value Then
                                    oSupplier.MainTelephoneSubscriberNumber = ""
                                Else
                                    oSupplier.MainTelephoneSubscriberNumber = Strings.Left(oDr.Item("Telephone"), 30)
                                End If

                                If oDr.Item("Fax") Is System.DBNull.Value Then
                                    oSupplier.MainFaxSubscriberNumber = ""
                                Else
                                    oSupplier.MainFaxSubscriberNumber = Strings.Left(oDr.Item("Fax"), 30)
                                End If

                                If oDr.Item("DefNomCode") Is System.DBNull.Value Then
                                    oSupplier.DefaultNominalAccountNumber = ""
                                Else
                                    oSupplier.DefaultNominalAccountNumber = Strings.Left(oDr.Item("DefNomCode"), 8)
                                End If

                                ' Only the first two characters are looked up. An unknown code
                                ' falls back to CountryCodes.First, and an empty cell leaves the
                                ' supplier's default country.
                                If oDr.Item("CountryCode") IsNot System.DBNull.Value Then
                                    oCountryCode = CountryCodeFactory.Factory.Fetch(Strings.Left(oDr.Item("CountryCode"), 2))
                                    If oCountryCode IsNot Nothing Then
                                        oSupplier.CountryCode = oCountryCode
                                    Else
                                        oSupplier.CountryCode = CountryCodes.First
                                    End If
                                End If

                                ' Terms are set only when numeric, and they switch the basis to a
                                ' fixed number of days. CInt rounds half to even, so "30.5" gives
                                ' 30 days.
                                If oDr.Item("Terms") IsNot System.DBNull.Value AndAlso IsNumeric(oDr.Item("Terms")) Then
                                    oSupplier.PaymentTermsBasis = TraderPaymentDueFromEnum.Fixed
                                    oSupplier.PaymentTermsDays = CInt(oDr.Item("Terms"))
                                End If

                                If oDr.Item("CreditLimit") IsNot System.DBNull.Value AndAlso IsNumeric(oDr.Item("CreditLimit")) Then
                                    oSupplier.SupplierAccount.CreditLimit = CDec(oDr.Item("CreditLimit"))
                                End If

                                ' The transaction is created after all fields are set, just before
                                ' Update. Commit makes the change permanent, and any exception
                                ' from Update or Commit is logged and counted without stopping the
                                ' loop.
                                oTxn = New PersistentObjectTransaction

                                Try 'create transaction 
                                    oSupplier.Update()
                                    oTxn.Commit()
                                    WriteLog("Supplier " & Acref & " Posted successfully", "No", "Suppliers", "SUCCESS", Acref, "")
                                    txtMessage.Text = "Supplier " & Acref & " Posted successfully"
                                Catch ex As SageAccountingException
                                    WriteLog("Supplier " & Acref & " Post Failed " & ex.Message, "Yes", "Suppliers", "FAIL", Acref, "")
                                    txtMessage.Text = "Supplier " & Acref & " Posted failed"
                                    ErrCount = ErrCount + 1
                                Catch ex As Exception
                                    WriteLog("Supplier " & Acref & " Post Failed " & ex.Message, "Yes", "Suppliers", "FAIL", Acref, "")
                                    txtMessage.Text = "Supplier " & Acref & " Posted failed"
                                    ErrCount = ErrCount + 1
                                End Try

                                ' Reached whether Commit succeeded or not, because both inner
                                ' Catch blocks swallow the exception.
                                oTxn.Dispose()
                                oSupplier = Nothing

                            Catch ex As Exception
                                ' Covers errors while filling the new supplier's fields. GoTo
                                ' NextRec keeps the progress counter moving for this row.
                                WriteLog("Supplier " & Acref & " Post Failed " & ex.Message, "Yes", "Suppliers", "FAIL", Acref, "")
                                ErrCount = ErrCount + 1
                                GoTo NextRec
                            End Try
                        Else
                            ' On update, an empty text cell blanks the existing value. An empty or
                            ' non-numeric CountryCode, Terms or CreditLimit cell leaves the stored
                            ' value as it was.
                            ExistingSupplier.Name = oDr.Item("Name")
                            ExistingSupplier.SupplierAccount.Currency = FinancialCurrenciesFactory.Factory.CreateNew.BaseCurrency
                            If oDr.Item("ShortName") Is System.DBNull.Value Then
                                ExistingSupplier.ShortName = ""
                            Else
                                ExistingSupplier.ShortName = Strings.Left(oDr.Item("ShortName"), 8)
                            End If

                            If oDr.Item("Add1") Is System.DBNull.Value Then
                                ExistingSupplier.MainAddress.AddressLine1 = ""
                            Else
                                ExistingSupplier.MainAddress.AddressLine1 = Strings.Left(oDr.Item("Add1"), 60)
                            End If
                            If oDr.Item("Add2") Is System.DBNull.Value Then
                                ExistingSupplier.MainAddress.AddressLine2 = ""
                            Else
                                ExistingSupplier.MainAddress.AddressLine2 = Strings.Left(oDr.Item("Add2"), 60)
                            End If
                            If oDr.Item("Add3") Is System.DBNull.Value Then
                                ExistingSupplier.MainAddress.AddressLine3 = ""
                            Else
                                ExistingSupplier.MainAddress.AddressLine3 = Strings.Left(oDr.Item("Add3"), 60)
                            End If
                            If oDr.Item("Add4") Is System.DBNull.Value Then
                                ExistingSupplier.MainAddress.AddressLine4 = ""
                            Else
                                ExistingSupplier.MainAddress.AddressLine4 = Strings.Left(oDr.Item("Add4"), 60)
                            End If
                            If oDr.Item("Telephone") Is System.DBNull.Value Then
                                ExistingSupplier.MainTelephoneSubscriberNumber = ""
                            Else
                                ExistingSupplier.MainTelephoneSubscriberNumber = Strings.Left(oDr.Item("Telephone"), 30)
                            End If
                            If oDr.Item("Fax") Is System.DBNull.Value Then
                                ExistingSupplier.MainFaxSubscriberNumber = ""
                            Else
                                ExistingSupplier.MainFaxSubscriberNumber = Strings.Left(oDr.Item("Fax"), 30)
                            End If

                            If oDr.Item("DefNomCode") Is System.DBNull.Value Then
                                ExistingSupplier.DefaultNominalAccountNumber = ""
                            Else
                                ExistingSupplier.DefaultNominalAccountNumber = Strings.Left(oDr.Item("DefNomCode"), 8)
                            End If

                            If oDr.Item("CountryCode") IsNot System.DBNull.Value Then
                                Dim newCountrycode As CountryCode = CountryCodeFactory.Factory.Fetch(Strings.Left(oDr.Item("CountryCode"), 2))
                                If newCountrycode IsNot Nothing Then
                                    ExistingSupplier.CountryCode = newCountrycode
                                Else
                                    ExistingSupplier.CountryCode = CountryCodes.First
                                End If
                            End If

                            If oDr.Item("Terms") IsNot System.DBNull.Value AndAlso IsNumeric(oDr.Item("Terms")) Then
                                ExistingSupplier.PaymentTermsBasis = TraderPaymentDueFromEnum.Fixed
                                ExistingSupplier.PaymentTermsDays = CInt(oDr.Item("Terms"))
                            End If

                            If oDr.Item("CreditLimit") IsNot System.DBNull.Value AndAlso IsNumeric(oDr.Item("CreditLimit")) Then
                                ExistingSupplier.SupplierAccount.CreditLimit = CDec(oDr.Item("CreditLimit"))
                            End If

                            ' Same save pattern as the create branch: Update, then Commit, then
                            ' Dispose on both outcomes.
                            Dim oTxnupdate As New PersistentObjectTransaction

                            Try 'create transaction 

                                ExistingSupplier.Update()
                                oTxnupdate.Commit()
                                WriteLog("Supplier " & Acref & " Edited successfully", "No", "Suppliers", "SUCCESS", Acref, "")
                                txtMessage.Text = "Supplier " & Acref & " Edited successfully"
                            Catch ex As SageAccountingException
                                WriteLog("Supplier " & Acref & " Edit Failed " & ex.Message, "Yes", "Suppliers", "FAIL", Acref, "")
                                txtMessage.Text = "Supplier " & Acref & " Edit failed"
                                ErrCount = ErrCount + 1
                            Catch ex As Exception
                                WriteLog("Supplier " & Acref & " Edit Failed " & ex.Message, "Yes", "Suppliers", "FAIL", Acref, "")
                                txtMessage.Text = "Supplier " & Acref & " Edit failed"
                                ErrCount = ErrCount + 1
                            End Try

                            oTxnupdate.Dispose()
                            ExistingSupplier = Nothing

                        End If
' Both the create and update branches, including a failed create, arrive here.
NextRec:
                        rec1 = rec1 + 1
                        ' The message is refreshed every 10 rows, and DoEvents lets the form
                        ' repaint during the loop. rec has not yet been incremented for the
                        ' current row, so after the tenth row the message reads "Uploaded 9".
                        If rec1 = 10 Then
                            txtMessage.Text = "Uploaded " & rec.ToString() & " Suppliers To Sage"
                            System.Windows.Forms.Application.DoEvents()
                            rec1 = 0
                        End If
                    ElseIf rec = LoadLimit Then
                        WriteLog("You have reached the record load limit for this license code", "Yes", "Suppliers", "INFO", "", "")
                    End If

                    rec = rec + 1

                Loop
            End If
            ' The reader is closed before its command is disposed. These calls are not in a
            ' Finally, so an exception caught by the outer handler skips them.
            oDr.Close()
            oOleDbCommand.Dispose()

            ' The summary reports the total count of failed rows and points to the log when any
            ' failed.
            If ErrCount > 0 Then
                WriteLog("Finished loading Suppliers To Sage with " & ErrCount.ToString & " errors.", "Yes", "Suppliers", "ERROR", "", "")
                txtMessage.Text = "Finished loading Suppliers To Sage with " & ErrCount.ToString & " errors. Check log file."
            Else
                WriteLog("Finished loading Suppliers To Sage", "No", "", "", "", "")
                txtMessage.Text = "Finished loading Suppliers To Sage"
            End If
        Catch ex As Exception
            WriteLog("Finished loading Suppliers To Sage with errors, .Net Error: " & ex.Message, "Yes", "Suppliers", "ERROR", "", "")
            txtMessage.Text = "Finished loading Suppliers To Sage with errors "
        End Try
        ' Collecting twice with a wait for finalizers in between also reclaims objects released
        ' only by finalizers that ran after the first pass.
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

    ''' <summary>
    ''' For each header row with a non-blank Ref, builds one manual nominal journal from that
    ''' reference's detail rows. Each journal is numbered "J" plus the next journal reference number
    ''' and validated. It is then updated and committed in its own transaction.
    ''' </summary>
    Sub UploadJournalsToSage()
        Try
            WriteLog("Starting Loading Journals To Sage", "No", "Journals", "INFO", "", "")
            Dim Ref As String
            Dim NomCode As String
            Dim CostCentre As String
            Dim Dept As String
            Dim TaxCode As TaxModule.TaxCode
            Dim NominalSpecification As NominalSpecification
            Dim NominalJournalInstrumentItem As NominalJournalInstrumentItem
            Dim value As Double
            ' rec counts header rows with a non-blank Ref and limits loading to LoadLimit;
            ' ErrCount counts failed journals.
            Dim rec As Integer = 0
            Dim ErrCount As Integer = 0
            Dim InstrumentNo As String
            Dim oDr As OleDbDataReader
            Dim oOleDbCommand As OleDbCommand = ExcelJournalsHeaderConnection()

            oDr = oOleDbCommand.ExecuteReader

            If oDr.HasRows Then
                Do While oDr.Read
                    If oDr.Item("Ref") Is System.DBNull.Value Or oDr.Item("Ref").ToString = "" Then
                        Continue Do
                    End If

                    ' Unlike the supplier loader, the limit check at the end of the loop runs
                    ' after this block. Example: with LoadLimit 5, headers with rec 0 to 4 are
                    ' posted, and the header with rec 5 is skipped and logs the limit message
                    ' once.
                    If rec < LoadLimit Then


                        Dim NominalManualJournalInstrument As NominalManualJournalInstrument = NominalManualJournalInstrumentFactory.Factory.CreateNew
                        ' The next-number object is fetched again for every header, so each
                        ' journal asks Sage for a fresh reference.
                        Dim nominalnextjournalreferencenumberObject As NominalNextJournalReferenceNumber = NominalNextJournalReferenceNumberFactory.Factory.Fetch()
                        Dim nextnominaljournalreferencenumber As String

                        ' Ref is cut to 30 characters and then trimmed. It selects the detail rows
                        ' and starts every narrative and log line.
                        Ref = Trim(Strings.Left(oDr.Item("Ref"), 30))
                        NominalManualJournalInstrument.InstrumentItemNarrative = Ref & " loaded from E2S"
                        ' A missing or unparsable Date throws here, outside the per-journal
                        ' handler, so the outer Catch ends the whole load.
                        NominalManualJournalInstrument.InstrumentDate = Convert.ToDateTime(oDr.Item("Date"))

                        ' The number is taken before any detail is read, so a journal that later
                        ' fails has still asked for a reference.
                        nextnominaljournalreferencenumber = nominalnextjournalreferencenumberObject.GetNextJournalReferenceNo()
                        InstrumentNo = "J" & nextnominaljournalreferencenumber
                        NominalManualJournalInstrument.InstrumentNo = InstrumentNo

                        ' read journal detail 
                        Dim oOleDbCommand1 As OleDbCommand = ExcelJournalsDetailConnection(Ref)
                        ' One detail reader is opened per header while the header reader stays
                        ' open.
                        Dim oDrDetail As OleDbDataReader = oOleDbCommand1.ExecuteReader

                        ' Everything from the first item to Commit runs under this transaction, so
                        ' the journal is saved only if all of its items succeed.
                        Dim oTxn As New PersistentObjectTransaction

                        Try
                            Do While oDrDetail.Read

                                NominalJournalInstrumentItem = NominalManualJournalInstrument.CreateNewInstrumentItem
                                ' An empty or non-numeric Value cell throws here and fails the
                                ' whole journal through the Catch below.
                                value = CDbl(oDrDetail.Item("Value"))

                                If oDrDetail.Item("NomCode") Is System.DBNull.Value Then
                                    NomCode = ""
                                Else
                                    NomCode = Trim(Strings.Left(oDrDetail.Item("NomCode"), 8))
                                End If

                                If oDrDetail.Item("CostCentre") Is System.DBNull.Value Then
                                    CostCentre = ""
                                Else
                                    CostCentre = Trim(Strings.Left(oDrDetail.Item("CostCentre"), 8))
                                End If

                                If oDrDetail.Item("Dept") Is System.DBNull.Value Then
                                    Dept = ""
                                Else
                                    Dept = Trim(Strings.Left(oDrDetail.Item("Dept"), 8))
                                End If

                                ' Blank nominal code, cost centre or department cells are passed
                                ' as empty strings.
                                NominalSpecification = NominalSpecificationFactory.Factory.CreateNew(NomCode, CostCentre, Dept)
                                NominalJournalInstrumentItem.NominalSpecification = NominalSpecification

                                ' Convert.ToString turns a DBNull Details cell into an empty
                                ' string, giving a narrative such as "REF1 / ".
                                NominalJournalInstrumentItem.Narrative = Ref & " / " & Trim(Strings.Left(Convert.ToString(oDrDetail.Item("Details")), 20))
                                WriteLog("Journal item narrative : " & Ref & " / " & Trim(Strings.Left(Convert.ToString(oDrDetail.Item("Details")), 20)), "No", "Journals", "INFO", "", "")

                                ' now attempt to read the tax code 
                                TaxCode = TaxModule.TaxCodeFactory.Factory.FetchTaxCodeWithCode(CInt(Trim(oDrDetail.Item("TaxCode"))))
                                ' The lookup above converts the TaxCode cell with CInt, so an
                                ' empty or non-numeric cell throws and fails the journal. A number
                                ' with no matching tax code leaves the item's default tax code.
                                If Not TaxCode Is Nothing Then
                                    NominalJournalInstrumentItem.TaxCode = TaxCode
                                End If

                                ' The sign chooses the side: -250 becomes a credit of 250, and 250
                                ' or 0 becomes a debit of that amount.
                                If value < 0 Then
                                    value = -value  ' Negative number not allowed 
                                    NominalJournalInstrumentItem.CreditAmount = CDec(value)
                                Else
                                    NominalJournalInstrumentItem.DebitAmount = CDec(value)
                                End If

                            Loop

                            ' Now complete the instrument 
                            NominalManualJournalInstrument.Validate()
                            ' Validate runs on the whole instrument after every item is added. An
                            ' exception from Validate, Update or Commit counts as one failed
                            ' journal.
                            NominalManualJournalInstrument.Update()

                            oTxn.Commit()
                            WriteLog("Journal " & InstrumentNo & " / " & Ref & " Posted successfully", "No", "Journals", "SUCCESS", Ref, InstrumentNo)
                            txtMessage.Text = "Journal " & InstrumentNo & " / " & Ref & " Posted successfully"
                        Catch ex As SageAccountingException
                            WriteLog("Journal " & InstrumentNo & " / " & Ref & " Post Failed " & ex.Message, "Yes", "Journals", "FAIL", Ref, InstrumentNo)
                            txtMessage.Text = "Journal " & InstrumentNo & " / " & Ref & " Posted failed"
                            ErrCount = ErrCount + 1
                        Catch ex As Exception
                            WriteLog("Journal " & InstrumentNo & " / " & Ref & " Post Failed " & ex.Message, "Yes", "Journals", "FAIL", Ref, InstrumentNo)
                            txtMessage.Text = "Journal " & InstrumentNo & " / " & Ref & " Posted failed"
                            ErrCount = ErrCount + 1
                        Finally
                            ' Disposal happens after success or failure of the journal.
                            oTxn.Dispose()
                        End Try

                        ' The detail reader and its command are released before the next header
                        ' row is read.
                        oDrDetail.Close()

                        oOleDbCommand1.Dispose()

                    End If

                    ' Checked for every non-blank header row; it is true for only one of them.
                    If rec = LoadLimit Then
                        WriteLog("You have reached the record load limit for this license code", "Yes", "Journals", "INFO", "", "")
                    End If
                    rec += 1
                Loop
            End If
            oDr.Close()
            oOleDbCommand.Dispose()
            ' The summary reports how many journals failed and points to the log when any did.
            If ErrCount > 0 Then
                WriteLog("Finished loading Journals To Sage with " & ErrCount.ToString & " errors.", "Yes", "Journals", "ERROR", "", "")
                txtMessage.Text = "Finished loading Journals To Sage with " & ErrCount.ToString & " errors. Check log file."
            Else
                WriteLog("Finished loading Journals To Sage", "No", "Journals", "INFO", "", "")
                txtMessage.Text = "Finished loading Journals To Sage"
            End If
        Catch ex As Exception
            WriteLog("Finished loading Journals To Sage with errors, .Net Error: " & ex.Message, "Yes", "Journals", "INFO", "", "")
            txtMessage.Text = "Finished loading Journals To Sage with errors "
        End Try
        ' Same double collection as the supplier loader, run after either a normal finish or the
        ' outer Catch.
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub


End Class
