' Stand-in: a working replacement for System.Data.OleDb with the ACE Excel provider
' (Microsoft.ACE.OLEDB.12.0), for builds not on Windows. Mono's System.Data.OleDb throws
' NotImplementedException and the ACE provider is a Windows DLL, so this connection reads the
' workbook named by "Data Source=" (.xls or .xlsx) with ExcelDataReader instead.

Imports System.Collections.Generic
Imports System.Data.Common
Imports System.Globalization

Namespace Global.System.Data.OleDb

    ''' <summary>
    ''' A connection to one Excel workbook. Open reads every sheet into memory and releases the file;
    ''' commands run against that copy.
    ''' </summary>
    Public Class OleDbConnection

        Private ReadOnly myConnectionString As String
        Private mySheets As List(Of ExcelSheet)

        Public Sub New(ByVal connectionString As String)
            myConnectionString = connectionString
        End Sub

        Public Sub Open()
            Dim builder As New DbConnectionStringBuilder()
            builder.ConnectionString = myConnectionString
            Dim source As Object = Nothing
            If Not builder.TryGetValue("Data Source", source) OrElse Convert.ToString(source).Trim() = "" Then
                Throw New InvalidOperationException("The ConnectionString property has not been initialized.")
            End If

            Dim path As String = Convert.ToString(source).Trim()
            ' The program's settings may hold Windows paths; off Windows, try them with forward slashes.
            If Not Global.System.IO.File.Exists(path) AndAlso Global.System.IO.Path.DirectorySeparatorChar = "/"c Then
                If Global.System.IO.File.Exists(path.Replace("\"c, "/"c)) Then path = path.Replace("\"c, "/"c)
            End If
            If Not Global.System.IO.File.Exists(path) Then
                Throw New Exception("Could not find file '" & path & "'.")
            End If

            mySheets = ReadWorkbook(path)
        End Sub

        ''' <summary>Releases the workbook read at Open; a later query on this connection fails as on a closed one.</summary>
        Public Sub Close()
            mySheets = Nothing
        End Sub

        ''' <summary>
        ''' The sheet a query names, e.g. "Customers$" or "Customers". The name is matched without
        ''' regard to case; an unknown sheet throws the provider's message.
        ''' </summary>
        Friend Function FindSheet(ByVal tableName As String) As ExcelSheet
            If mySheets Is Nothing Then
                Throw New InvalidOperationException("ExecuteReader requires an open and available Connection. The connection's current state is closed.")
            End If
            Dim name As String = tableName
            If name.EndsWith("$") Then name = name.Substring(0, name.Length - 1)
            For Each sheet As ExcelSheet In mySheets
                If String.Equals(sheet.Name, name, StringComparison.OrdinalIgnoreCase) Then Return sheet
            Next
            Throw New Exception("The Microsoft Access database engine could not find the object '" & tableName &
                "'. Make sure the object exists and that you spell its name and the path name correctly. If '" &
                tableName & "' is not a local object, check your network connection or contact the server administrator.")
        End Function

        ' The program opens a new connection for every query; the last workbook read is kept and
        ' used again while the file's bytes are unchanged.
        Private Shared ReadOnly CacheLock As New Object()
        Private Shared cachedBytes As Byte()
        Private Shared cachedSheets As List(Of ExcelSheet)

        Private Shared Function ReadWorkbook(ByVal path As String) As List(Of ExcelSheet)
            Dim bytes As Byte()
            Try
                Using stream = Global.System.IO.File.Open(path, Global.System.IO.FileMode.Open, Global.System.IO.FileAccess.Read, Global.System.IO.FileShare.ReadWrite)
                    Using copy As New Global.System.IO.MemoryStream()
                        stream.CopyTo(copy)
                        bytes = copy.ToArray()
                    End Using
                End Using
            Catch ex As Exception
                Throw New Exception("The Microsoft Access database engine cannot open or write to the file '" & path & "'. " & ex.Message, ex)
            End Try

            SyncLock CacheLock
                If cachedBytes IsNot Nothing AndAlso cachedBytes.Length = bytes.Length AndAlso
                   Global.System.Linq.Enumerable.SequenceEqual(cachedBytes, bytes) Then
                    Return cachedSheets
                End If
            End SyncLock

            Dim sheets As New List(Of ExcelSheet)
            Try
                Using reader = Global.ExcelDataReader.ExcelReaderFactory.CreateReader(New Global.System.IO.MemoryStream(bytes))
                    Do
                        sheets.Add(ReadSheet(reader))
                    Loop While reader.NextResult()
                End Using
            Catch ex As Exception
                Throw New Exception("External table is not in the expected format. (" & path & ": " & ex.Message & ")", ex)
            End Try

            SyncLock CacheLock
                cachedBytes = bytes
                cachedSheets = sheets
            End SyncLock
            Return sheets
        End Function

        ' As the provider reads the sheet's used range: the first filled row gives the column names
        ' (a blank heading becomes F1, F2, ... by position); each later row is one record. Empty rows
        ' before the headings and after the last filled row are dropped.
        Private Shared Function ReadSheet(ByVal reader As Global.ExcelDataReader.IExcelDataReader) As ExcelSheet
            Dim sheet As New ExcelSheet With {.Name = reader.Name}
            Dim lastFilled As Integer = -1

            Dim found As Boolean = False
            While Not found AndAlso reader.Read()
                For i As Integer = 0 To reader.FieldCount - 1
                    If CellValue(reader.GetValue(i)) IsNot DBNull.Value Then found = True
                Next
            End While

            If found Then
                Dim count As Integer = reader.FieldCount
                sheet.Columns = New String(count - 1) {}
                For i As Integer = 0 To count - 1
                    Dim heading As String = Convert.ToString(reader.GetValue(i), CultureInfo.InvariantCulture)
                    If heading Is Nothing OrElse heading.Trim() = "" Then heading = "F" & (i + 1).ToString()
                    sheet.Columns(i) = heading
                Next

                While reader.Read()
                    Dim row(count - 1) As Object
                    Dim filled As Boolean = False
                    For i As Integer = 0 To count - 1
                        row(i) = CellValue(If(i < reader.FieldCount, reader.GetValue(i), Nothing))
                        If row(i) IsNot DBNull.Value Then filled = True
                    Next
                    sheet.Rows.Add(row)
                    If filled Then lastFilled = sheet.Rows.Count - 1
                End While
            Else
                sheet.Columns = New String() {"F1"}
            End If

            sheet.Rows.RemoveRange(lastFilled + 1, sheet.Rows.Count - lastFilled - 1)
            Return sheet
        End Function

        ' An empty cell is DBNull, a number Double, a date Date, text String.
        Private Shared Function CellValue(ByVal value As Object) As Object
            If value Is Nothing OrElse value Is DBNull.Value Then Return DBNull.Value
            If TypeOf value Is String OrElse TypeOf value Is DateTime OrElse TypeOf value Is Boolean Then Return value
            If TypeOf value Is Double Then Return value
            If TypeOf value Is Integer OrElse TypeOf value Is Long OrElse TypeOf value Is Short OrElse
               TypeOf value Is Single OrElse TypeOf value Is Decimal Then
                Return Convert.ToDouble(value, CultureInfo.InvariantCulture)
            End If
            If TypeOf value Is TimeSpan Then Return DateTime.FromOADate(0).Add(DirectCast(value, TimeSpan))
            Return Convert.ToString(value, CultureInfo.InvariantCulture)
        End Function

    End Class

    ''' <summary>One worksheet as read: its column names and its rows of cell values.</summary>
    Friend Class ExcelSheet
        Public Name As String
        Public Columns As String()
        Public Rows As New List(Of Object())
    End Class

End Namespace
