' Stand-in for the Sage 200 API (Sage.Accounting.Application, Company, Companies): the connection to the
' accounting host program. Connect reads the companies from Sage200Data.xml beside the program, once per run.
Imports Sage.ObjectStore

Namespace Sage.Accounting

    Public Class Application
        Implements IDisposable

        Private Shared mCompanies As Companies
        Private mConnected As Boolean

        Public Sub Connect()
            If mCompanies Is Nothing Then
                Dim file As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sage200Data.xml")
                If Not IO.File.Exists(file) Then file = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(Application).Assembly.Location), "Sage200Data.xml")
                mCompanies = New Companies(XDocument.Load(file).Root.Elements("Company").Select(Function(c) New Company(c)))
            End If
            mConnected = True
        End Sub

        Public ReadOnly Property Companies As Companies
            Get
                If Not mConnected Then Throw New Exceptions.SageAccountingException("Not connected to Sage 200")
                Return mCompanies
            End Get
        End Property

        Public Property ActiveCompany As Company
            Get
                Return mCompanies?.FirstOrDefault(Function(c) c.Store Is RecordStore.Current)
            End Get
            Set(ByVal value As Company)
                RecordStore.Current = value.Store
            End Set
        End Property

        Public Sub Disconnect()
            mConnected = False
            RecordStore.Current = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Disconnect()
        End Sub

        Public Shared ReadOnly Property ActiveUserName As String
            Get
                Return Environment.UserName
            End Get
        End Property

        Public Shared ReadOnly Property ActiveUserNumber As Integer
            Get
                Return 1
            End Get
        End Property

        ''' <summary>
        ''' Here the record is ignored and the ActiveLock returned does nothing, even when disposed.
        ''' Sage 200's Application.Lock locks the record until the ActiveLock is disposed. So in
        ''' this stub, two callers can change the same record at once without either being refused.
        ''' </summary>
        Public Shared Function Lock(ByVal record As PersistentObject) As ActiveLock
            Return New ActiveLock
        End Function

        ''' <summary>The warning types the program accepts on one object; other warnings are thrown.</summary>
        Public NotInheritable Class AllowableWarnings
            Private Shared ReadOnly mAllowed As New List(Of KeyValuePair(Of Object, Type))

            Public Shared Sub Add(ByVal target As Object, ByVal warning As Type)
                mAllowed.Add(New KeyValuePair(Of Object, Type)(target, warning))
            End Sub

            Public Shared Sub Delete(ByVal target As Object, ByVal warning As Type)
                mAllowed.RemoveAll(Function(p) p.Key Is target AndAlso p.Value Is warning)
            End Sub

            Public Shared Sub DeleteAll(ByVal target As Object)
                mAllowed.RemoveAll(Function(p) p.Key Is target)
            End Sub

            Public Shared Function IsAllowed(ByVal target As Object, ByVal warning As Type) As Boolean
                Return mAllowed.Any(Function(p) p.Key Is target AndAlso p.Value.IsAssignableFrom(warning))
            End Function
        End Class
    End Class

    Public Class ActiveLock
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Company
        Friend ReadOnly Store As RecordStore

        Friend Sub New(ByVal element As XElement)
            Name = element.@Name
            Store = RecordStore.Load(element)
        End Sub

        Public ReadOnly Property Name As String
    End Class

    Public Class Companies
        Inherits List(Of Company)

        Friend Sub New(ByVal companies As IEnumerable(Of Company))
            MyBase.New(companies)
        End Sub
    End Class

End Namespace
