Imports System.IO
Imports System.Configuration
Imports System.Net.Mail
Imports Sage.Accounting.CashManagement
Imports Sage.Accounting.Purchasing
Imports Sage.Accounting.Sales
Imports Sage.ObjectStore
Imports System.Data.OleDb
Imports System.Windows.Forms
Imports Sage.Accounting.Nominal
Imports Microsoft.Win32
Imports Sage.Accounting.PersistentObjects.Graphics

Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Archives the previous log, then writes four startup entries through WriteLog and reloads the
    ''' display so they are visible.
    ''' </summary>
    Private Sub StartNewLogFile()
        Dim LogFile As String, OldLogFile As String
        Dim OldLogPath As String

        'first move all the logs files into the old logs file
        Dim ConnectorInstallationFolderPath As String = ConfigurationManager.AppSettings("Connector_Installation_Folder_Path")
        OldLogPath = Path.Combine(ConnectorInstallationFolderPath, "Old Logs")
        ' Loose LogFile_*.txt archives in the install folder are moved into Old Logs only on the
        ' run that first creates that folder; later runs skip this loop.
        If Not Directory.Exists(OldLogPath) Then
            Directory.CreateDirectory(OldLogPath)

            'if there are any log files, then move them into the old logs directory.
            Dim di As New IO.DirectoryInfo(ConnectorInstallationFolderPath)
            ' TopDirectoryOnly keeps files already inside Old Logs out of the match.
            Dim aryFi As IO.FileInfo() = di.GetFiles("LogFile_*.txt", SearchOption.TopDirectoryOnly)
            Dim fi As IO.FileInfo
            For Each fi In aryFi
                LogFile = Path.Combine(ConnectorInstallationFolderPath, fi.Name)
                OldLogFile = Path.Combine(ConnectorInstallationFolderPath, "Old Logs", fi.Name)
                My.Computer.FileSystem.MoveFile(LogFile, OldLogFile)
            Next

        End If


        'now start new log file, move any current one first.
        LogFile = Path.Combine(ConfigurationManager.AppSettings("Connector_Installation_Folder_Path"), "LogFile.txt")
        ' The archive name carries a 14-digit stamp to the second, so two restarts within the same
        ' second produce the same target name; the second move then takes a stamp to the millisecond.
        OldLogFile = Path.Combine(ConfigurationManager.AppSettings("Connector_Installation_Folder_Path"), "Old Logs", "LogFile_" & Format(Date.Now, "yyyyMMddHHmmss") & ".txt")

        ' With no current log, nothing is archived and startup goes straight to writing the new
        ' entries.
        If File.Exists(LogFile) Then
            Try
                My.Computer.FileSystem.MoveFile(LogFile, OldLogFile)
            Catch ex As Exception
                ' Any failure of the first move falls back to the millisecond name in the same
                ' folder; a failure of this second move is not caught and propagates to the
                ' caller.
                My.Computer.FileSystem.MoveFile(LogFile, Path.Combine(OldLogPath, "LogFile_" & Format(Date.Now, "yyyyMMddHHmmssfff") & ".txt"))
            End Try
        End If

        WriteLog("New log file created", "No", "System", "INFO", "", "")
        WriteLog("E2S Starting up. Version no :  " & VersionNumber, "No", "System", "INFO", "", "")
        WriteLog("License - " & DaysLeft.ToString() & " days left till expiry", "No", "System", "INFO", "", "")
        WriteLog("Machine Name : " & System.Environment.MachineName, "No", "System", "INFO", "", "")
        RefreshLogFile()
        txtMessage.Text = "New log file created"
    End Sub
    Private Sub ChkShowErrorLinesOnly_CheckedChanged(sender As Object, e As EventArgs) Handles ChkShowErrorLinesOnly.CheckedChanged
        RefreshLogFile()
    End Sub
    Private Sub RefreshLogFile()
        ' The checkbox picks the view, and its CheckedChanged handler calls back here, so toggling
        ' it redraws at once.
        If ChkShowErrorLinesOnly.Checked = True Then
            ReadLogFileErrorsOnly()
        Else
            ReadWholeLogFile()
        End If

    End Sub
    Private Sub ReadWholeLogFile()
        Dim LogFile As String
        Dim LogReader As StreamReader
        LogFile = Path.Combine(ConfigurationManager.AppSettings("Connector_Installation_Folder_Path"), "LogFile.txt")
        If File.Exists(LogFile) Then
            ' The whole file is read in one call and the reader is closed before scrolling, so the
            ' newest entries show at the bottom.
            LogReader = New StreamReader(LogFile)
            txtDisplayLog.Text = LogReader.ReadToEnd
            LogReader.Close()
            LogReader.Dispose()
            With txtDisplayLog
                .SelectionStart = .TextLength ' Set the current caret position to the end
                .ScrollToCaret() 'Now scroll it automatically
            End With
        End If
    End Sub
    Private Sub ReadLogFileErrorsOnly()

        Dim LogFile As String
        Dim strText As String
        Dim LogReader As StreamReader

        LogFile = Path.Combine(ConfigurationManager.AppSettings("Connector_Installation_Folder_Path"), "LogFile.txt")
        If File.Exists(LogFile) Then
            ' This header stays at the top; each matching line is appended after a blank line.
            txtDisplayLog.Text = "Showing Log File with Error Lines only"
            LogReader = New StreamReader(LogFile)
            strText = LogReader.ReadLine()
            While strText IsNot Nothing

                ' Matching ignores case, and "fail" also covers "failed", so a line like "Upload
                ' FAILED" is shown.
                If strText.ToLower.Contains("error") = True Or strText.ToLower.Contains("failed") = True Or strText.ToLower.Contains("fail") = True Or strText.ToLower.Contains("load limit") = True Then
                    txtDisplayLog.Text = txtDisplayLog.Text & vbNewLine & vbNewLine & strText
                End If
                strText = LogReader.ReadLine()
            End While
            LogReader.Close()
            LogReader.Dispose()
            With txtDisplayLog
                .SelectionStart = .TextLength ' Set the current caret position to the end
                .ScrollToCaret() 'Now scroll it automatically
            End With
        End If
    End Sub
    Private Sub ResetSearchItems()
        FirstSearch = False
        TargetPosition = 0
        OldSearchText = ""
    End Sub
    Private Sub btnLogSearch_Click(sender As Object, e As EventArgs) Handles btnLogSearch.Click
        SearchLog()
    End Sub
    Private Sub SearchLog()
        ' A different term, compared without case, resets the state so the search restarts from
        ' the first character.
        If OldSearchText.ToLower <> txtSearchText.Text.ToLower Then ResetSearchItems()

        If FirstSearch Then
            FindText(1)
        Else
            ' Resumes one character past the last hit; a hit at position 5 continues from 6, so
            ' the same match is not returned again.
            FindText(TargetPosition + 1)
        End If

        OldSearchText = txtSearchText.Text

    End Sub
    Private Sub FindText(start_at As Integer)
        Dim textToFind As String
        Dim target_position As Integer

        textToFind = txtSearchText.Text.ToLower

        ' Make sure we found something.
        target_position = InStr(start_at, txtDisplayLog.Text.ToLower, textToFind)
        If target_position > 0 Then
            ' I found something. Select it.
            ' The selection will scroll into view.
            TargetPosition = target_position
            txtDisplayLog.Focus()
            ' SelectionStart is 0-based, so a hit at InStr position 5 selects from index 4.
            txtDisplayLog.SelectionStart = TargetPosition - 1
            txtDisplayLog.SelectionLength = Len(textToFind)
            txtDisplayLog.ScrollToCaret()
        Else
            MsgBox("Text Not found", MsgBoxStyle.Information, "Search")
            ' Clearing the box raises TextChanged, which resets the search state so the next click
            ' starts from the top.
            txtSearchText.Text = ""
            txtDisplayLog.Focus()
        End If

        FirstSearch = False

    End Sub


    Private Sub txtSearchText_TextChanged(sender As Object, e As EventArgs) Handles txtSearchText.TextChanged
        ResetSearchItems()
    End Sub
End Class
