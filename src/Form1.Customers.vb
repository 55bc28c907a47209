' Loads customer rows from a spreadsheet reader into the Sage sales ledger one row at a time, as
' part of Form1. ExcelCustomerConnection supplies the command, and each row's AccountRef decides
' the path. An unknown reference gets a new account added through a shared Customers collection,
' while a known one is fetched and overwritten from the row. Each save runs inside its own
' PersistentObjectTransaction, and the outcome goes to WriteLog and the txtMessage box. LoadLimit
' caps how many rows are handled, and the Errors count picks the closing message.
Imports System.Data.OleDb
Imports System.IO
Imports InteractiveStudios.QlmLicenseLib
Imports System.Drawing.Drawing2D
Imports System.ComponentModel
Imports Sage.Accounting.Common
Imports Sage.Accounting.Exceptions.Common
Imports Sage.Accounting.Exceptions.Commercials
Imports Sage.Accounting.Exceptions.Financials
Imports Sage.Accounting.Financials
Imports Sage.Accounting.PersistentObjects
Imports Sage.ObjectStore

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Const Customers As Integer = 8



    ''' <summary>
    ''' Reads every customer row from the spreadsheet and creates it as a sales ledger account, or
    ''' updates the account that already has its reference,
    ''' counting failures so the final message can report them. Any exception outside the per-row
    ''' handlers ends the whole run and goes to the outer Catch.
    ''' </summary>
    Sub UploadCustomersToSage()

        Try

            WriteLog("Starting loading Customers To Sage", "No", "Customers", "INFO", "", "")
            ' Reference holds the trimmed AccountRef, which is used for the lookup and for every
            ' log line; a new account is given the untrimmed cell value instead.
            Dim Reference As String
            ' count cycles from 0 to 9 to pace the on-screen progress. RecCount counts every row
            ' that has a reference, including rows past the limit. Errors counts rows that failed
            ' to be built or saved.
            Dim count As Integer
            Dim RecCount As Integer
            Dim Errors As Integer

            ' One collection serves the whole run; each new Customer is produced by AddNew on it.
            Dim objCustomers As Sage.Accounting.SalesLedger.Customers = Sage.Accounting.SalesLedger.CustomersFactory.Factory.CreateNew
            count = 0
            RecCount = 0
            Errors = 0
            ' The reader opened from this command is closed before the command is disposed, after
            ' the loop.
            Dim MyCommand As OleDbCommand = ExcelCustomerConnection()
            ' When HasRows is false the loop is skipped, and the run goes straight to the cleanup
            ' and the no-errors message.
            Dim dr As OleDb.OleDbDataReader = MyCommand.ExecuteReader()
            If dr.HasRows Then
                While dr.Read()

                    ' DBNull.Value.ToString returns an empty string, so both tests treat a missing
                    ' reference alike. Continue While also skips the RecCount increment at the
                    ' bottom, so blank rows do not use up the load limit.
                    If dr("AccountRef") Is DBNull.Value Or (dr("AccountRef").ToString = "") Then Continue While

                    Reference = Trim(dr("AccountRef"))
                    ' With a LoadLimit of 100, rows 0 to 99 are loaded and the 101st writes the
                    ' limit message through the ElseIf. All later rows only increase RecCount.
                    If RecCount < LoadLimit Then

                        WriteLog("AccountRef not null", "No", "Customers", "INFO", Reference, "")

                        ' The fetch decides the branch: Nothing means a new account is created,
                        ' and anything else means the existing account is overwritten from the
                        ' row.
                        Dim myCust As Sage.Accounting.SalesLedger.Customer = Sage.Accounting.SalesLedger.CustomerFactory.Factory.Fetch(Reference)
                        If myCust Is Nothing Then



                            Try
                                ' New accounts are added through objCustomers, the collection created
                                ' before the loop.
                                Dim newCust As Sage.Accounting.SalesLedger.Customer = CType(objCustomers.AddNew(), Sage.Accounting.SalesLedger.Customer)

                                newCust.Reference = dr("AccountRef")
                                ' Assigning a DBNull Name to the String property throws, and the
                                ' Catch below counts that as a failed row before moving on to the
                                ' next one.
                                newCust.Name = dr("Name")
                                ' The currency comes from a newly created FinancialCurrencies
                                ' collection for each row, so every account loaded is set to the
                                ' base currency whatever the row holds.
                                newCust.CustomerAccount.Currency = Sage.Accounting.SystemManager.FinancialCurrenciesFactory.Factory.CreateNew.BaseCurrency


                                If dr("ShortName") Is DBNull.Value Then
                                    newCust.ShortName = ""
                                Else
                                    ' Left truncates to the field width, so a ShortName of
                                    ' ABCDEFGHIJ is stored as ABCDEFGH. A null cell clears the
                                    ' field instead of leaving it alone, and the address, phone,
                                    ' fax and nominal fields below follow the same pattern.
                                    newCust.ShortName = Microsoft.VisualBasic.Left(dr("ShortName"), 8)
                                End If

                                If dr("Add1") Is DBNull.Value Then
                                    newCust.MainAddress.AddressLine1 = ""
                                Else
                                    newCust.MainAddress.AddressLine1 = Microsoft.VisualBasic.Left(dr("Add1"), 60)
                                End If

                                If dr("Add2") Is DBNull.Value Then
                                    newCust.MainAddress.AddressLine2 = ""
                                Else
                                    newCust.MainAddress.AddressLine2 = Microsoft.VisualBasic.Left(dr("Add2"), 60)
                                End If

                                If dr("Add3") Is DBNull.Value Then
                                    newCust.MainAddress.AddressLine3 = ""
                                Else
                                    newCust.MainAddress.AddressLine3 = Microsoft.VisualBasic.Left(dr("Add3"), 60)
                                End If

                                If dr("Add4") Is DBNull.Value Then
                                    newCust.MainAddress.AddressLine4 = ""
                                Else
                                    newCust.MainAddress.AddressLine4 = Microsoft.VisualBasic.Left(dr("Add4"), 60)
                                End If

                                If dr("Telephone") Is DBNull.Value Then
                                    newCust.MainTelephoneSubscriberNumber = ""
                                Else
                                    newCust.MainTelephoneSubscriberNumber = Microsoft.VisualBasic.Left(dr("Telephone"), 30)
                                End If

                                If dr("Fax") Is DBNull.Value Then
                                    newCust.MainFaxSubscriberNumber = ""
                                Else
                                    newCust.MainFaxSubscriberNumber = Microsoft.VisualBasic.Left(dr("Fax"), 30)
                                End If

                                If dr("DefNomCode") Is DBNull.Value Then
                                    newCust.DefaultNominalAccountNumber = ""
                                Else
                                    newCust.DefaultNominalAccountNumber = Microsoft.VisualBasic.Left(dr("DefNomCode"), 8)
                                End If

                                ' A null CountryCode cell leaves the country untouched. Otherwise
                                ' only the first two characters are fetched, so GBR is looked up
                                ' as GB. An unknown code falls back to the first entry of a fresh
                                ' CountryCodes collection.
                                If Not dr("CountryCode") Is DBNull.Value Then
                                    Dim myCountryCode As Sage.Accounting.SystemManager.CountryCode
                                    Dim objCountryCodes As Sage.Accounting.SystemManager.CountryCodes = Sage.Accounting.SystemManager.CountryCodesFactory.Factory.CreateNew
                                    myCountryCode = Sage.Accounting.SystemManager.CountryCodeFactory.Factory.Fetch(Microsoft.VisualBasic.Left(dr("CountryCode"), 2))
                                    If Not myCountryCode Is Nothing Then
                                        newCust.CountryCode = myCountryCode
                                    Else
                                        newCust.CountryCode = objCountryCodes.First
                                    End If
                                End If

                                ' Terms are applied only when numeric, with days counted from the
                                ' transaction date. CInt rounds, so 30.6 becomes 31. Non-numeric
                                ' text is ignored and is not counted as an error.
                                If Not dr("Terms") Is DBNull.Value Then
                                    If IsNumeric(dr("Terms")) Then
                                        newCust.PaymentTermsBasis = Sage.Accounting.TraderPaymentDueFromEnum.pdfTransactionDate
                                        newCust.PaymentTermsDays = CInt(dr("Terms"))
                                    End If
                                End If

                                ' A non-numeric credit limit is skipped without counting an error,
                                ' so the account keeps whatever limit it already had.
                                If Not dr("CreditLimit") Is DBNull.Value Then
                                    If IsNumeric(dr("CreditLimit")) Then
                                        newCust.CustomerAccount.CreditLimit = CType(dr("CreditLimit"), Decimal)
                                    End If
                                End If

                                ' The transaction is opened only after all fields are set, and it
                                ' wraps only Update. Commit runs only if Update returns normally.
                                Dim Trans As PersistentObjectTransaction = New PersistentObjectTransaction

                                Try
                                    newCust.Update()

                                    Trans.Commit()
                                    WriteLog("Customer " & Reference & " Posted successfully", "No", "Customers", "SUCCESS", Reference, "")
                                    txtMessage.Text = "Customer " & Reference & " Posted successfully"
                                Catch ex As Sage.Accounting.Exceptions.SageAccountingException
                                    WriteLog("Customer " & Reference & " Post Failed " & ex.Message, "Yes", "Customers", "FAIL", Reference, "")
                                    txtMessage.Text = "Customer " & Reference & " Posted failed"
                                    Errors += 1
                                Catch ex As Exception

                                    WriteLog("Customer " & Reference & " Post Failed " & ex.Message, "Yes", "Customers", "FAIL", Reference, "")
                                    txtMessage.Text = "Customer " & Reference & " Posted failed"
                                    Errors += 1

                                End Try
                                ' Dispose is reached whether or not the commit ran, because both
                                ' Catch clauses absorb the exception. A failed save is therefore
                                ' disposed without Commit having been called.
                                Trans.Dispose()
                                newCust = Nothing


                            Catch ex As Exception
                                WriteLog("Customer " & Reference & " Post Failed " & ex.Message, "Yes", "Customers", "FAIL", Reference, "")
                                Errors += 1
                            End Try

                        Else

                            ' Existing accounts are overwritten field by field under the same
                            ' rules as new ones, and Reference is not reassigned. These
                            ' assignments have no per-row Catch, so a failure here, such as a null
                            ' Name, ends the whole run through the outer handler.
                            myCust.Name = dr("Name")
                            myCust.CustomerAccount.Currency = Sage.Accounting.SystemManager.FinancialCurrenciesFactory.Factory.CreateNew.BaseCurrency

                            If dr("ShortName") Is DBNull.Value Then
                                myCust.ShortName = ""
                            Else
                                myCust.ShortName = Microsoft.VisualBasic.Left(dr("ShortName"), 8)
                            End If

                            If dr("Add1") Is DBNull.Value Then
                                myCust.MainAddress.AddressLine1 = ""
                            Else
                                myCust.MainAddress.AddressLine1 = Microsoft.VisualBasic.Left(dr("Add1"), 60)
                            End If

                            If dr("Add2") Is DBNull.Value Then
                                myCust.MainAddress.AddressLine2 = ""
                            Else
                                myCust.MainAddress.AddressLine2 = Microsoft.VisualBasic.Left(dr("Add2"), 60)
                            End If

                            If dr("Add3") Is DBNull.Value Then
                                myCust.MainAddress.AddressLine3 = ""
                            Else
                                myCust.MainAddress.AddressLine3 = Microsoft.VisualBasic.Left(dr("Add3"), 60)
                            End If

                            If dr("Add4") Is DBNull.Value Then
                                myCust.MainAddress.AddressLine4 = ""
                            Else
                                myCust.MainAddress.AddressLine4 = Microsoft.VisualBasic.Left(dr("Add4"), 60)
                            End If

                            If dr("Telephone") Is DBNull.Value Then
                                myCust.MainTelephoneSubscriberNumber = ""
                            Else
                                myCust.MainTelephoneSubscriberNumber = Microsoft.VisualBasic.Left(dr("Telephone"), 30)
                            End If

                            If dr("Fax") Is DBNull.Value Then
                                myCust.MainFaxSubscriberNumber = ""
                            Else
                                myCust.MainFaxSubscriberNumber = Microsoft.VisualBasic.Left(dr("Fax"), 30)
                            End If

                            If dr("DefNomCode") Is DBNull.Value Then
                                myCust.DefaultNominalAccountNumber = ""
                            Else
                                myCust.DefaultNominalAccountNumber = Microsoft.VisualBasic.Left(dr("DefNomCode"), 8)
                            End If

                            If Not dr("CountryCode") Is DBNull.Value Then
                                Dim myCountryCode As Sage.Accounting.SystemManager.CountryCode
                                Dim objCountryCodes As Sage.Accounting.SystemManager.CountryCodes = Sage.Accounting.SystemManager.CountryCodesFactory.Factory.CreateNew
                                myCountryCode = Sage.Accounting.SystemManager.CountryCodeFactory.Factory.Fetch(Microsoft.VisualBasic.Left(dr("CountryCode"), 2))
                                If Not myCountryCode Is Nothing Then
                                    myCust.CountryCode = myCountryCode
                                Else
                                    myCust.CountryCode = objCountryCodes.First
                                End If
                            End If

                            If Not dr("Terms") Is DBNull.Value Then
                                If IsNumeric(dr("Terms")) Then
                                    myCust.PaymentTermsBasis = Sage.Accounting.TraderPaymentDueFromEnum.pdfTransactionDate
                                    myCust.PaymentTermsDays = CInt(dr("Terms"))
                                End If
                            End If

                            If Not dr("CreditLimit") Is DBNull.Value Then
                                If IsNumeric(dr("CreditLimit")) Then
                                    myCust.CustomerAccount.CreditLimit = CType(dr("CreditLimit"), Decimal)
                                End If
                            End If

                            ' This uses the same pattern as for new accounts: Update, then Commit.
                            ' Failures are logged as edits and counted in Errors.
                            Dim Trans As PersistentObjectTransaction = New PersistentObjectTransaction

                            Try
                                myCust.Update()

                                Trans.Commit()
                                WriteLog("Customer " & Reference & " Edited successfully", "No", "Customers", "SUCCESS", Reference, "")
                                txtMessage.Text = "Customer " & Reference & " Edited successfully"
                            Catch ex As Sage.Accounting.Exceptions.SageAccountingException
                                WriteLog("Customer " & Reference & " Edit Failed " & ex.Message, "Yes", "Customers", "FAIL", Reference, "")
                                txtMessage.Text = "Customer " & Reference & " Edit failed"
                                Errors += 1
                            Catch ex As Exception
                                WriteLog("Customer " & Reference & " Edit Failed " & ex.Message, "Yes", "Customers", "FAIL", Reference, "")
                                txtMessage.Text = "Customer " & Reference & " Edit failed"
                                Errors += 1
                            End Try
                            Trans.Dispose()
                            myCust = Nothing
                        End If

                        ' count advances for every row within the limit, whatever its outcome.
                        ' Every tenth row the textbox is refreshed, and DoEvents lets the form
                        ' repaint during the long loop. The figure shown is RecCount before this
                        ' row's increment, so after the tenth row it reads 9.
                        count += 1
                        If count = 10 Then
                            txtMessage.Text = "Uploaded " & RecCount.ToString & " Customers To Sage"
                            Application.DoEvents()
                            count = 0
                        End If
                    ElseIf RecCount = LoadLimit Then
                        WriteLog("You have reached the record load limit For this license code", "Yes", "Customers", "INFO", "", "")
                    End If
                    RecCount += 1
                End While
            End If
            ' These lines are reached only when the loop finishes. An exception that jumps to the
            ' outer Catch skips both of them.
            dr.Close()
            MyCommand.Dispose()

            ' Errors decides whether the closing message sends the user to the log file.
            If Errors > 0 Then
                WriteLog("Finished loading Customers To Sage With " & Errors.ToString & " errors.", "Yes", "Customers", "ERROR", "", "")
                txtMessage.Text = "Finished loading Customers To Sage With " & Errors.ToString & " errors. Check log file."
            Else
                WriteLog("Finished loading Customers To Sage", "No", "Customers", "INFO", "", "")
                txtMessage.Text = "Finished loading Customers To Sage"
            End If

        Catch ex As Exception
            WriteLog("Finished loading Customers To Sage With errors, .Net Error:  " & ex.Message, "Yes", "Customers", "ERROR", "", "")
            txtMessage.Text = "Finished loading Customers To Sage with errors "
        End Try
        ' These calls run after either path of the Try. The second Collect reclaims objects whose
        ' finalizers ran during the first wait.
        GC.Collect()

        GC.WaitForPendingFinalizers()
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub



End Class
