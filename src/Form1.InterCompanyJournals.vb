' Posts inter-company nominal journals into Sage from rows read through OleDb. A header reader
' gives one row per journal (Ref, Company, Value, Date), and for each header a detail reader gives
' its lines (NomCode, CostCentre, Dept, Value, Details, TaxCode). For each header that has a
' reference and is within LoadLimit, the code looks up the company's Sage path and balancing
' nominal codes and opens a new Sage connection. It then builds a manual journal from the detail
' lines plus one balancing line that carries the negated header value. Each journal is validated,
' updated and committed in its own transaction, so a failed journal is logged and counted as a
' reject while the loop moves on to the next header.
Imports Sage.Accounting.PurchaseOrderProcessing
Imports Sage.Accounting.SalesOrderProcessing
Imports Sage
Imports Sage.Accounting.Merge
Imports Sage.Accounting.CIS
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Data.OleDb
Imports System.ComponentModel
Imports Sage.Accounting.Financials
Imports Sage.Accounting.Exceptions
Imports Sage.Accounting.Exceptions.Common
Imports Sage.ObjectStore
Imports Sage.Accounting.Common
Imports Sage.Accounting.NominalLedger
Imports Sage.Manufacturing.BusinessObjects

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Const Journals As Integer = 32

    Public Sub UploadInterJournalsToSage()

        Dim sNomCode As String
        Dim sCostCentre As String
        Dim sDept As String
        Dim dLineAmount As Double
        Dim iJournalCount As Integer
        Dim sCompany As String
        ' 99 marks the company details as not yet looked up. The lookup assigns .sPath to this
        ' Integer, so the path must convert to a number or the whole run stops in the outer Catch.
        Dim iSageCompany As Integer = 99
        Dim sRef As String

        Dim sBalNominalCode As String = ""
        Dim sBalCostCentre As String = ""
        Dim sBalDepartment As String = ""

        Dim dBalAmount As Double
        Dim sNextJournalNo As String


        Try

            WriteLog("Starting Loading Inter Journals To Sage", "No", "InterJournals", "INFO", "", "")

            iJournalCount = 0
            ' Counts journals that failed inside the inner Try; it decides which summary message
            ' is shown at the end.
            Dim iRejects As Integer = 0


            Dim oComheader As OleDb.OleDbCommand = ExcelInterJournalsHeaderConnection()


            Dim dataReaderH As System.Data.OleDb.OleDbDataReader
            dataReaderH = oComheader.ExecuteReader()


            ' With no header rows, the loop is skipped and the run goes straight to the disconnect
            ' and the plain finished message.
            If dataReaderH.HasRows Then
                While dataReaderH.Read()

                    ' Rows without a reference are skipped silently and do not count towards
                    ' LoadLimit.
                    If dataReaderH("Ref") Is DBNull.Value = True Or dataReaderH("Ref").ToString = "" Then
                        'missing reference, don't load
                    Else

                        If iJournalCount < LoadLimit Then

                            ' Drops any existing connection before ConnectToSage is called for
                            ' this row's company, since consecutive headers may belong to
                            ' different companies.
                            If Not (oApplication Is Nothing) Then
                                oApplication.Disconnect()
                            End If

                            sCompany = Trim(Strings.Left(dataReaderH("Company"), 30))

                            If iSageCompany = 99 Then
                                With GetCompanyDetailsByName(sCompany)

                                    iSageCompany = .sPath
                                    sBalNominalCode = .sNominal
                                    sBalCostCentre = .sCC
                                    sBalDepartment = .sDept

                                End With
                            End If

                            ' The header value is negated so that the balancing line lands on the
                            ' opposite side from the detail lines. This conversion and the date
                            ' conversion below sit outside the inner Try, so a blank or bad Value
                            ' or Date ends the whole run rather than rejecting one journal.
                            dBalAmount = Convert.ToDouble(dataReaderH("Value"))
                            dBalAmount = dBalAmount * -1

                            sRef = Trim(Strings.Left(dataReaderH("Ref"), 30))

                            WriteLog("Working on InvRef : " & sRef, "No", "InterJournals", "INFO", sRef, "")

                            Call ConnectToSage(iSageCompany)

                            'Create a journal instrument object
                            Dim oJ As Sage.Accounting.NominalLedger.NominalManualJournalInstrument = Nothing
                            oJ = Sage.Accounting.NominalLedger.NominalManualJournalInstrumentFactory.Factory.CreateNew()

                            'Get the next journal reference number for this Type
                            Dim oNJR As NominalNextJournalReferenceNumber
                            oNJR = NominalNextJournalReferenceNumberFactory.Factory.Fetch()

                            'Header details
                            oJ.InstrumentItemNarrative = sRef & " loaded from E2S"
                            oJ.InstrumentDate = Convert.ToDateTime(dataReaderH("Date"))

                            sNextJournalNo = oNJR.GetNextJournalReferenceNo()
                            'prefixing due to JournalNo being too high as an int and going beyond the range
                            sNextJournalNo = "J" & sNextJournalNo
                            oJ.InstrumentNo = sNextJournalNo


                            WriteLog("Journal No : " & sNextJournalNo & " allocated", "No", "InterJournals", "INFO", sRef, sNextJournalNo)

                            'now we know the reference and Journal no, lets get the details.

                            Dim oComDetail As OleDb.OleDbCommand = ExcelInterJournalsDetailConnection(sCompany, sRef)

                            Dim dataReaderD As System.Data.OleDb.OleDbDataReader
                            dataReaderD = oComDetail.ExecuteReader()

                            ' Commit is reached only when every step before it succeeds. Any
                            ' failure jumps to a Catch with Commit skipped, and the Finally
                            ' disposes the transaction either way.
                            Dim T As PersistentObjectTransaction = New PersistentObjectTransaction()

                            Try

                                dLineAmount = 0

                                While dataReaderD.Read()

                                    Dim oJournalLine As NominalJournalInstrumentItem = Nothing
                                    oJournalLine = oJ.CreateNewInstrumentItem()

                                    ' Implicit conversion to Double; a blank Value throws here and
                                    ' the journal is counted as a reject.
                                    dLineAmount = dataReaderD("Value")

                                    ' Blank codes become empty strings. Values are cut to 8
                                    ' characters before trimming, so leading spaces use up that
                                    ' width: "  12345678" becomes "123456".
                                    If dataReaderD("NomCode") Is DBNull.Value = True Then
                                        sNomCode = ""
                                    Else
                                        sNomCode = Trim(Strings.Left(dataReaderD("NomCode"), 8))
                                    End If
                                    If dataReaderD("CostCentre") Is DBNull.Value = True Then
                                        sCostCentre = ""
                                    Else
                                        sCostCentre = Trim(Strings.Left(dataReaderD("CostCentre"), 8))
                                    End If
                                    If dataReaderD("Dept") Is DBNull.Value = True Then
                                        sDept = ""
                                    Else
                                        sDept = Trim(Strings.Left(dataReaderD("Dept"), 8))
                                    End If

                                    WriteLog("Line details : Nom :" & sNomCode & ", CC : " & sCostCentre & ", Dept : " & sDept & ", Value : " & dLineAmount & "", "No", "InterJournals", "INFO", sRef, sNextJournalNo)

                                    Dim dnspec As Sage.Accounting.Common.NominalSpecification = _
                                    Sage.Accounting.Common.NominalSpecificationFactory.Factory.CreateNew(sNomCode, sCostCentre, sDept)
                                    oJournalLine.NominalSpecification = dnspec

                                    WriteLog("Nominal specification applied to journal instrument", "No", "InterJournals", "INFO", sRef, sNextJournalNo)

                                    ' Only the first 20 characters of Details are kept after the
                                    ' reference and " / ".
                                    oJournalLine.Narrative = sRef & " / " & Trim(Strings.Left(Convert.ToString(dataReaderD("Details")), 20))

                                    WriteLog("Journal item narrative : " & sRef & " / " & Trim(Strings.Left(Convert.ToString(dataReaderD("Details")), 20)), "No", "InterJournals", "INFO", sRef, sNextJournalNo)

                                    Dim oTaxCode As Sage.Accounting.TaxModule.TaxCode
                                    ' The TaxCode cell must be numeric; CInt rounds "1.5" to 2,
                                    ' and text throws, rejecting the journal. When no tax code
                                    ' matches, the line keeps its default tax code.
                                    oTaxCode = Sage.Accounting.TaxModule.TaxCodeFactory.Factory.FetchTaxCodeWithCode(CInt(Trim(dataReaderD("TaxCode"))))
                                    If Not (oTaxCode Is Nothing) Then oJournalLine.TaxCode = oTaxCode

                                    ' The sign picks the side: -250 becomes a credit of 250, while
                                    ' 250 or 0 becomes a debit.
                                    If dLineAmount < 0 Then
                                        dLineAmount = dLineAmount * -1
                                        oJournalLine.CreditAmount = dLineAmount
                                    Else
                                        oJournalLine.DebitAmount = dLineAmount
                                    End If

                                End While

                                'finally create and add our balance line
                                Dim oJournalLineBal As NominalJournalInstrumentItem = Nothing
                                ' Only when the detail values sum to the header Value do both
                                ' sides match. For example, a header of 500 gives a balancing
                                ' credit of 500 against detail debits of 300 and 200.
                                oJournalLineBal = oJ.CreateNewInstrumentItem()

                                dLineAmount = dBalAmount

                                WriteLog("Balancing Line details : Nom :" & sBalNominalCode & ", CC : " & sBalCostCentre & ", Dept : " & sBalDepartment & ", Value : " & dLineAmount & "", "No", "InterJournals", "INFO", sRef, sNextJournalNo)

                                Dim dnspecBal As Sage.Accounting.Common.NominalSpecification = _
                                Sage.Accounting.Common.NominalSpecificationFactory.Factory.CreateNew(sBalNominalCode, sBalCostCentre, sBalDepartment)
                                oJournalLineBal.NominalSpecification = dnspecBal

                                WriteLog("Nominal specification applied to journal balancing instrument", "No", "InterJournals", "INFO", sRef, sNextJournalNo)

                                oJournalLineBal.Narrative = "Balancing Nominal Journal Line - " & sRef

                                WriteLog("Journal item narrative : Balancing Nominal Journal Line - " & sRef, "No", "InterJournals", "INFO", sRef, sNextJournalNo)

                                If dLineAmount < 0 Then
                                    dLineAmount = dLineAmount * -1
                                    oJournalLineBal.CreditAmount = dLineAmount
                                Else
                                    oJournalLineBal.DebitAmount = dLineAmount
                                End If

                                WriteLog("Validating Journal before posting", "No", "InterJournals", "INFO", sRef, sNextJournalNo)
                                ' Validate, Update and Commit run in that order, and all of them
                                ' must succeed before the journal counts as posted.
                                oJ.Validate()

                                WriteLog("Updating Journal before posting", "No", "InterJournals", "INFO", sRef, sNextJournalNo)
                                oJ.Update()

                                WriteLog("Writing Journal to Sage", "No", "InterJournals", "INFO", sRef, sNextJournalNo)

                                'Call T.Commit to post to sage
                                T.Commit()

                                WriteLog("Journal " & sNextJournalNo & " / " & sRef & " Posted successfully", "No", "InterJournals", "SUCCESS", sRef, sNextJournalNo)

                                ' The text box only ever shows the latest journal's outcome,
                                ' overwritten row by row.
                                txtMessage.Text = "Journal " & sNextJournalNo & " / " & sRef & " Posted successfully"

                            Catch ex As Sage.Accounting.Exceptions.SageAccountingException
                                WriteLog("Journal " & sNextJournalNo & " / " & sRef & " Post Failed " & ex.Message, "Yes", "InterJournals", "FAIL", sRef, sNextJournalNo)
                                txtMessage.Text = "Journal " & sNextJournalNo & " / " & sRef & " Posted failed"
                                ' The loop carries on with the next header after a rejected
                                ' journal; the failure is flagged in the log and reflected in the
                                ' final summary.
                                iRejects = iRejects + 1

                            Catch ex As Exception
                                WriteLog("Journal " & sNextJournalNo & " / " & sRef & " Post Failed " & ex.Message, "Yes", "InterJournals", "FAIL", sRef, sNextJournalNo)
                                txtMessage.Text = "Journal " & sNextJournalNo & " / " & sRef & " Posted failed"
                                iRejects = iRejects + 1
                            Finally

                                'Call the Dispose method to allow recourses to be realesed.
                                T.Dispose()

                            End Try

                            ' These run after the inner Try, whether the journal posted or not, so
                            ' each header's detail reader is closed before the next header is
                            ' read.
                            dataReaderD.Close()
                            oComDetail.Dispose()


                        End If
                        ' iJournalCount counts every referenced header row, including failed posts.
                        ' With LoadLimit 5, rows 0 to 4 are loaded, the sixth row logs this
                        ' message once, and later rows are skipped without a log entry.
                        If iJournalCount = LoadLimit Then
                            WriteLog("You have reached the record load limit for this license code", "Yes", "InterJournals", "INFO", "", "")
                        End If

                        iJournalCount = iJournalCount + 1

                    End If
                    ' Resetting here, even for skipped rows, forces a fresh company lookup for
                    ' every header, even when consecutive rows share a company.
                    iSageCompany = 99

                End While


            End If
            dataReaderH.Close()
            oComheader.Dispose()

            ' Runs only when no exception escaped to the outer Catch.
            Call DisconnectAndResetButtons()

            If iRejects > 0 Then
                WriteLog("Finished loading Inter Journals To Sage with " & iRejects.ToString & " errors.", "Yes", "InterJournals", "ERROR", "", "")
                txtMessage.Text = "Finished loading Inter Journals To Sage with " & iRejects.ToString & " errors. Check log file."
            Else
                WriteLog("Finished loading Inter Journals To Sage", "No", "", "", "", "")
                txtMessage.Text = "Finished loading Inter Journals To Sage"
            End If

        Catch ex As Exception
            WriteLog("Finished loading Inter Journals To Sage with errors, .Net Error: " & ex.Message, "Yes", "InterJournals", "ERROR", "", "")
            txtMessage.Text = "Finished loading Inter Journals To Sage with errors "
        End Try

        ' The second collect picks up objects that only became unreachable once the pending
        ' finalizers had run.
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
        GC.WaitForPendingFinalizers()

    End Sub

End Class
