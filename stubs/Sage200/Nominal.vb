' Stand-in for the Sage 200 API (Sage.Accounting.NominalLedger, Sage.Accounting.Common nominal specifications):
' nominal codes and manual journals. A journal is kept by Update when its lines name existing nominal codes and balance.
Imports Sage.ObjectStore
Imports Sage.Accounting.Exceptions

Namespace Sage.Accounting.Common

    ''' <summary>A nominal account reference with its cost centre and department (empty when none).</summary>
    Partial Public Class NominalSpecification
        Inherits PersistentObject

        Public Property Reference As String = ""
        Public Property CostCentre As String = ""
        Public Property Department As String = ""

        Public Overrides Function ToString() As String
            Return Reference & "/" & CostCentre & "/" & Department
        End Function
    End Class

    Partial Public Class NominalSpecificationFactory
        Public Shared ReadOnly Factory As New NominalSpecificationFactory

        Public Function CreateNew(ByVal reference As String, ByVal costCentre As String, ByVal department As String) As NominalSpecification
            Return New NominalSpecification With {.Reference = If(reference, "").Trim(), .CostCentre = If(costCentre, "").Trim(), .Department = If(department, "").Trim()}
        End Function
    End Class

End Namespace

Namespace Sage.Accounting.NominalLedger

    Partial Public Class NominalCode
        Inherits PersistentObject

        Public Property Reference As String = ""
        Public Property CostCentreCode As String = ""
        Public Property DepartmentCode As String = ""

        Public ReadOnly Property NominalSpecification As Common.NominalSpecification
            Get
                Return Common.NominalSpecificationFactory.Factory.CreateNew(Reference, CostCentreCode, DepartmentCode)
            End Get
        End Property

        Protected Friend Overrides Function KeyText() As String
            Return Reference
        End Function

        ''' <summary>The nominal code that has exactly this reference, cost centre and department, or Nothing.</summary>
        Friend Shared Function Find(ByVal spec As Common.NominalSpecification) As NominalCode
            If spec Is Nothing Then Return Nothing
            Return RecordStore.Active.All(Of NominalCode)().FirstOrDefault(Function(n) Filter.SameValue(n.Reference, spec.Reference) AndAlso
                Filter.SameValue(n.CostCentreCode, spec.CostCentre) AndAlso Filter.SameValue(n.DepartmentCode, spec.Department))
        End Function
    End Class

    Partial Public Class NominalCodes
        Inherits PersistentObjectCollection(Of NominalCode)
    End Class

    Partial Public Class NominalCodeFactory
        Inherits PersistentObjectFactory(Of NominalCode)
        Public Shared ReadOnly Factory As New NominalCodeFactory

        Public Overrides Function Fetch(ByVal key As Object) As NominalCode
            If TypeOf key Is Common.NominalSpecification Then Return NominalCode.Find(CType(key, Common.NominalSpecification))
            Return MyBase.Fetch(key)
        End Function
    End Class

    Partial Public Class NominalCodesFactory
        Public Shared ReadOnly Factory As New NominalCodesFactory

        Public Function CreateNew() As NominalCodes
            Return New NominalCodes
        End Function
    End Class

    Partial Public Class NominalJournalInstrumentItem
        Inherits PersistentObject

        Public Property NominalSpecification As Common.NominalSpecification
        Public Property Narrative As String
        Public Property TaxCode As TaxModule.TaxCode
        Public Property DebitAmount As Decimal
        Public Property CreditAmount As Decimal
    End Class

    Partial Public Class NominalJournalInstrumentItems
        Inherits PersistentObjectCollection(Of NominalJournalInstrumentItem)

        Public Sub New()
            MyBase.New(True)
        End Sub
    End Class

    ''' <summary>A manual nominal journal: a header and its lines, kept by Update once it balances.</summary>
    Partial Public Class NominalManualJournalInstrument
        Inherits PersistentObject

        Public Property InstrumentNo As String
        Public Property InstrumentDate As Date
        Public Property InstrumentItemNarrative As String
        Public ReadOnly Property Items As New NominalJournalInstrumentItems

        Protected Friend Overrides Function KeyText() As String
            Return InstrumentNo
        End Function

        Public Function CreateNewInstrumentItem() As NominalJournalInstrumentItem
            Return Items.AddNew()
        End Function

        Public Overrides Sub Validate()
            If Items.IsEmpty Then Throw New SageAccountingException("Journal " & InstrumentNo & " has no lines")
            For Each line As NominalJournalInstrumentItem In Items
                If NominalCode.Find(line.NominalSpecification) Is Nothing Then
                    Throw New SageAccountingException("Nominal code " & If(line.NominalSpecification?.ToString(), "(none)") & " does not exist")
                End If
            Next
            Dim debits As Decimal = Items.Items().Sum(Function(l) l.DebitAmount)
            Dim credits As Decimal = Items.Items().Sum(Function(l) l.CreditAmount)
            If debits <> credits Then Throw New SageAccountingException("Journal " & InstrumentNo & " does not balance: debits " & debits & ", credits " & credits)
        End Sub
    End Class

    Partial Public Class NominalManualJournalInstrumentFactory
        Inherits PersistentObjectFactory(Of NominalManualJournalInstrument)
        Public Shared ReadOnly Factory As New NominalManualJournalInstrumentFactory
    End Class

    ''' <summary>The company's journal number counter; each call hands out the next number.</summary>
    Partial Public Class NominalNextJournalReferenceNumber
        Inherits PersistentObject

        Public Property NextNumber As Integer = 1

        Public Function GetNextJournalReferenceNo() As String
            NextNumber += 1
            Return (NextNumber - 1).ToString()
        End Function
    End Class

    Partial Public Class NominalNextJournalReferenceNumberFactory
        Inherits PersistentObjectFactory(Of NominalNextJournalReferenceNumber)
        Public Shared ReadOnly Factory As New NominalNextJournalReferenceNumberFactory

        Public Overloads Function Fetch() As NominalNextJournalReferenceNumber
            Dim counter As NominalNextJournalReferenceNumber = RecordStore.Active.All(Of NominalNextJournalReferenceNumber)().FirstOrDefault()
            If counter Is Nothing Then
                counter = New NominalNextJournalReferenceNumber
                RecordStore.Active.Save(counter)
            End If
            Return counter
        End Function
    End Class

End Namespace
