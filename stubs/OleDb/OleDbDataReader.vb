' Stand-in: a working replacement for System.Data.OleDb with the ACE Excel provider
' (Microsoft.ACE.OLEDB.12.0), for builds not on Windows. The reader walks the rows a query
' produced; a field is found by its name (without regard to case) or its position.

Imports System.Collections.Generic

Namespace Global.System.Data.OleDb

    Public Class OleDbDataReader

        Private ReadOnly myNames As String()
        Private ReadOnly myRows As List(Of Object())
        Private myPosition As Integer = -1
        Private myClosed As Boolean

        Friend Sub New(ByVal names As String(), ByVal rows As List(Of Object()))
            myNames = names
            myRows = rows
        End Sub

        Public ReadOnly Property HasRows As Boolean
            Get
                Return myRows.Count > 0
            End Get
        End Property

        Public Function Read() As Boolean
            If myClosed Then Throw New InvalidOperationException("Invalid attempt to call Read when reader is closed.")
            If myPosition < myRows.Count Then myPosition += 1
            Return myPosition < myRows.Count
        End Function

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return Item(GetOrdinal(name))
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As Object
            Get
                If myClosed Then Throw New InvalidOperationException("Invalid attempt to read when reader is closed.")
                If index < 0 OrElse index >= myNames.Length Then Throw New IndexOutOfRangeException(index.ToString())
                If myPosition < 0 OrElse myPosition >= myRows.Count Then
                    Throw New InvalidOperationException("No data exists for the row/column.")
                End If
                Return myRows(myPosition)(index)
            End Get
        End Property

        Public Sub Close()
            myClosed = True
        End Sub

        Public Sub Dispose()
            myClosed = True
        End Sub

        ' As the provider's reader: the exact name first, then the name without regard to case.
        Private Function GetOrdinal(ByVal name As String) As Integer
            Dim index As Integer = Array.IndexOf(myNames, name)
            If index >= 0 Then Return index
            For i As Integer = 0 To myNames.Length - 1
                If String.Equals(myNames(i), name, StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Throw New IndexOutOfRangeException(name)
        End Function

    End Class

End Namespace
