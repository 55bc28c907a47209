' Stand-in for the Sage 200 API (Sage.ObjectStore, Sage.Common.Data, Sage.Common.DataAccess): the object store
' that records and collections rest on. Records live in memory in the active company for the run.
Imports System.Reflection

Namespace Sage.ObjectStore

    Public Enum UpdateFlags
        None = 0
        Ignore = 4
    End Enum

    Public Class DbKey
        Private ReadOnly mKey As Long

        Public Sub New(ByVal key As Long)
            mKey = key
        End Sub

        Public Function GetDbKey() As Long
            Return mKey
        End Function

        Public Overrides Function ToString() As String
            Return mKey.ToString()
        End Function
    End Class

    Public Class MetaDataObject
        Implements IDisposable

        Public Overridable Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>A record of the active company. It is kept by Update and removed by Delete.</summary>
    Public Class PersistentObject
        Inherits MetaDataObject

        Private mPrimaryKey As DbKey

        Public ReadOnly Property PrimaryKey As DbKey
            Get
                If mPrimaryKey Is Nothing Then mPrimaryKey = New DbKey(RecordStore.NewKey())
                Return mPrimaryKey
            End Get
        End Property

        ''' <summary>The natural key that Fetch(key) and a collection's Item(key) look for.</summary>
        Protected Friend Overridable Function KeyText() As String
            Return Nothing
        End Function

        ''' <summary>Called once when the record is read from the data file, after its attributes are set.</summary>
        Protected Friend Overridable Sub LoadFrom(ByVal element As XElement, ByVal store As RecordStore)
        End Sub

        ''' <summary>Throws where the host would refuse to keep the record.</summary>
        Public Overridable Sub Validate()
        End Sub

        ''' <summary>
        ''' Update keeps the record only in this run's memory and never writes it back to the data
        ''' file, unlike Sage 200, where Update writes the record to the company database.
        ''' </summary>
        Public Overridable Sub Update()
            Validate()
            RecordStore.Active.Save(Me)
        End Sub

        Public Sub Update(ByVal flags As UpdateFlags)
            Update()
        End Sub

        Public Overridable Sub Delete()
            RecordStore.Active.Remove(Me)
        End Sub

        ''' <summary>Raises a warning unless the program allowed its type on this object.</summary>
        Protected Sub Warn(ByVal warning As Exception)
            If Not Sage.Accounting.Application.AllowableWarnings.IsAllowed(Me, warning.GetType()) Then Throw warning
        End Sub
    End Class

    Public Class PersistentObjectTransaction
        Implements IDisposable

        ''' <summary>
        ''' Commit does nothing here, so every Update made inside the transaction stays in the store
        ''' whether or not Commit runs, unlike Sage 200, where a transaction disposed without Commit
        ''' rolls its database changes back.
        ''' </summary>
        Public Sub Commit()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Filter
        Private ReadOnly mPath As String()
        Private ReadOnly mValue As Object

        Public Sub New(ByVal field As String, ByVal value As Object)
            mPath = field.Replace("[", "").Replace("]", "").Split("."c)
            mValue = value
        End Sub

        ''' <summary>
        ''' The operator is ignored and every filter tests equality, unlike Sage 200, where the
        ''' FilterOperator chooses the comparison.
        ''' </summary>
        Public Sub New(ByVal field As String, ByVal op As Sage.Common.Data.FilterOperator, ByVal value As Object)
            Me.New(field, value)
        End Sub

        Friend Function Matches(ByVal record As Object) As Boolean
            Dim value As Object = record
            For Each name As String In mPath
                If value Is Nothing Then Return False
                Dim prop As PropertyInfo = value.GetType().GetProperty(name, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                If prop Is Nothing Then Throw New ArgumentException("Unknown field " & String.Join(".", mPath) & " on " & record.GetType().Name)
                value = prop.GetValue(value, Nothing)
            Next
            Return SameValue(value, mValue)
        End Function

        Friend Shared Function SameValue(ByVal a As Object, ByVal b As Object) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is Nothing AndAlso b Is Nothing
            If TypeOf a Is DbKey Then a = CType(a, DbKey).GetDbKey()
            If TypeOf b Is DbKey Then b = CType(b, DbKey).GetDbKey()
            If TypeOf a Is PersistentObject OrElse TypeOf b Is PersistentObject Then Return a Is b
            If TypeOf a Is [Enum] Then a = Convert.ToInt64(a)
            If TypeOf b Is [Enum] Then b = Convert.ToInt64(b)
            If TypeOf a IsNot String AndAlso TypeOf b IsNot String AndAlso IsNumeric(a) AndAlso IsNumeric(b) Then Return CDec(a) = CDec(b)
            Return String.Equals(a.ToString().Trim(), b.ToString().Trim(), StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    Public Class Query
        Public ReadOnly Property Filters As New List(Of Filter)

        ''' <summary>The filters are applied whenever the collection's items are read.</summary>
        Public Sub Find()
        End Sub

        Friend Function Matches(ByVal record As Object) As Boolean
            Return Filters.All(Function(f) f.Matches(record))
        End Function
    End Class

    Public MustInherit Class PersistentObjectCollection
        Implements IDisposable, IEnumerable

        Public Property Query As New Query

        ''' <summary>
        ''' Find loads nothing here, because Count, Item and enumeration rerun the query over the
        ''' store on every read, so records saved after Find still show; in Sage 200 the collection
        ''' holds what Find last read.
        ''' </summary>
        Public Sub Find()
        End Sub

        Public Sub Find(ByVal query As Query)
            Me.Query = query
        End Sub

        Protected MustOverride Function Records() As IList

        Public ReadOnly Property Count As Integer
            Get
                Return Records().Count
            End Get
        End Property

        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return Count = 0
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Records().GetEnumerator()
        End Function

        Public Overridable Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' A collection of records of type T. By default it reads the active company's records that the query matches;
    ''' a collection made with owned = True holds its own items (the lines of a document).
    ''' </summary>
    Public Class PersistentObjectCollection(Of T As {PersistentObject, New})
        Inherits PersistentObjectCollection
        Implements IEnumerable(Of T)

        Private ReadOnly mOwned As List(Of T)

        Public Sub New()
        End Sub

        Protected Sub New(ByVal owned As Boolean)
            If owned Then mOwned = New List(Of T)
        End Sub

        ''' <summary>Every record the collection draws from, before the query.</summary>
        Protected Overridable Function Source() As IEnumerable(Of T)
            If mOwned IsNot Nothing Then Return mOwned
            Return RecordStore.Active.All(Of T)()
        End Function

        Public Function Items() As List(Of T)
            Return Source().Where(Function(r) Query.Matches(r)).ToList()
        End Function

        Protected Overrides Function Records() As IList
            Return Items()
        End Function

        Public ReadOnly Property First As T
            Get
                Return Items().FirstOrDefault()
            End Get
        End Property

        Default Public Overloads ReadOnly Property Item(ByVal index As Integer) As T
            Get
                Return Items()(index)
            End Get
        End Property

        Default Public Overloads ReadOnly Property Item(ByVal key As String) As T
            Get
                Return Items().FirstOrDefault(Function(r) String.Equals(r.KeyText(), key, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        Public Overridable Function AddNew() As T
            Dim record As New T
            If mOwned IsNot Nothing Then mOwned.Add(record)
            Return record
        End Function

        Public Overridable Sub Add(ByVal record As T)
            If mOwned IsNot Nothing Then mOwned.Add(record) Else RecordStore.Active.Save(record)
        End Sub

        Public Overridable Sub Remove(ByVal record As T)
            If mOwned IsNot Nothing Then mOwned.Remove(record) Else RecordStore.Active.Remove(record)
        End Sub

        Private Function GetTypedEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return Items().GetEnumerator()
        End Function
    End Class

    ''' <summary>Fetch(key) finds a record of the active company by its natural key or its primary key.</summary>
    Public Class PersistentObjectFactory(Of T As {PersistentObject, New})
        Public Overridable Function Fetch(ByVal key As Object) As T
            For Each record As T In RecordStore.Active.All(Of T)()
                If TypeOf key Is DbKey OrElse TypeOf key Is Long Then
                    If Filter.SameValue(record.PrimaryKey, key) Then Return record
                ElseIf String.Equals(record.KeyText(), Convert.ToString(key).Trim(), StringComparison.OrdinalIgnoreCase) Then
                    Return record
                End If
            Next
            Return Nothing
        End Function

        Public Overridable Function CreateNew() As T
            Return New T
        End Function
    End Class

    ''' <summary>The records of one company, read from the data file at Connect and kept for the run.</summary>
    Public Class RecordStore
        Private Shared mNextKey As Long = 1000
        Friend Shared Property Current As RecordStore
        Private ReadOnly mRecords As New List(Of PersistentObject)

        Friend Shared ReadOnly Property Active As RecordStore
            Get
                If Current Is Nothing Then Throw New Sage.Accounting.Exceptions.SageAccountingException("Not connected to a Sage 200 company")
                Return Current
            End Get
        End Property

        Friend Shared Function NewKey() As Long
            mNextKey += 1
            Return mNextKey
        End Function

        Public Function All(Of TRecord)() As IEnumerable(Of TRecord)
            Return mRecords.OfType(Of TRecord)().ToList()
        End Function

        Friend Sub Save(ByVal record As PersistentObject)
            If Not mRecords.Contains(record) Then mRecords.Add(record)
        End Sub

        Friend Sub Remove(ByVal record As PersistentObject)
            mRecords.Remove(record)
        End Sub

        ''' <summary>Reads one company's records: each child element names a record class, its attributes the properties.</summary>
        Friend Shared Function Load(ByVal company As XElement) As RecordStore
            Dim store As New RecordStore
            Dim types = GetType(RecordStore).Assembly.GetTypes().Where(Function(t) GetType(PersistentObject).IsAssignableFrom(t) AndAlso Not t.IsAbstract)
            For Each element As XElement In company.Elements()
                Dim recordType As Type = types.First(Function(t) t.Name = element.Name.LocalName)
                Dim record As PersistentObject = CType(Activator.CreateInstance(recordType), PersistentObject)
                For Each attribute As XAttribute In element.Attributes()
                    Dim prop As PropertyInfo = recordType.GetProperty(attribute.Name.LocalName)
                    If prop Is Nothing OrElse Not prop.CanWrite Then Continue For
                    Dim target As Type = If(Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType)
                    Dim value As Object = If(target.IsEnum, [Enum].Parse(target, attribute.Value), Convert.ChangeType(attribute.Value, target, Globalization.CultureInfo.InvariantCulture))
                    prop.SetValue(record, value, Nothing)
                Next
                record.LoadFrom(element, store)
                store.mRecords.Add(record)
            Next
            Return store
        End Function
    End Class

End Namespace

Namespace Sage.Common.Data
    Public Enum FilterOperator
        EqualTo
    End Enum
End Namespace

Namespace Sage.Common.DataAccess
    Public Class ExceptionFailureIndicator
        Public Property FailureException As Exception
    End Class

    Public Class WarningArgs
        Inherits EventArgs
        Public Property ExceptionFailureIndicator As New ExceptionFailureIndicator
    End Class
End Namespace
