' Stand-in: a working replacement for System.Data.OleDb with the ACE Excel provider
' (Microsoft.ACE.OLEDB.12.0), for builds not on Windows. The command runs its SELECT against the
' workbook its connection has read (see ExcelQuery.vb for the query forms it answers).

Imports System.Collections.Generic

Namespace Global.System.Data.OleDb

    Public Class OleDbCommand

        Private ReadOnly myCommandText As String
        Private ReadOnly myConnection As OleDbConnection
        Private ReadOnly myParameters As New OleDbParameterCollection()

        Public Sub New()
        End Sub

        Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
            myCommandText = cmdText
            myConnection = connection
        End Sub

        ''' <summary>The connection the command runs on.</summary>
        Public ReadOnly Property Connection As OleDbConnection
            Get
                Return myConnection
            End Get
        End Property

        ''' <summary>The values for the ? markers, bound by position; their names are ignored.</summary>
        Public ReadOnly Property Parameters As OleDbParameterCollection
            Get
                Return myParameters
            End Get
        End Property

        Public Function ExecuteReader() As OleDbDataReader
            If myConnection Is Nothing Then
                Throw New InvalidOperationException("ExecuteReader: Connection property has not been initialized.")
            End If
            If myCommandText Is Nothing OrElse myCommandText.Trim() = "" Then
                Throw New InvalidOperationException("ExecuteReader: CommandText property has not been initialized")
            End If
            Dim query As ExcelQuery = ExcelQuery.Parse(myCommandText)
            Return query.Run(myConnection, myParameters.Values)
        End Function

        Public Sub Dispose()
        End Sub

    End Class

    Public Class OleDbParameterCollection

        Friend ReadOnly Values As New List(Of Object)

        Public Sub AddWithValue(ByVal parameterName As String, ByVal value As Object)
            Values.Add(value)
        End Sub

    End Class

End Namespace
