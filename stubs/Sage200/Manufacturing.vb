' Stand-in for the Sage 200 API (Sage.Manufacturing.BusinessObjects): bills of materials with their component and
' operation lines, the operations register, and the manufacturing view of stock items.
Imports Sage.ObjectStore
Imports Sage.Accounting.Exceptions

Namespace Sage.Manufacturing.BusinessObjects

    Public Enum BomComponentLineType
        Component
    End Enum

    Public Enum BomOperationLineType
        Operation
    End Enum

    Public Enum BomHistoryType
        Amendment
    End Enum

End Namespace

Namespace Sage.Manufacturing.BusinessObjects.Stock

    ''' <summary>A stock item as manufacturing sees it; fetched by the stock item's code.</summary>
    Partial Public Class MseStockItem
        Inherits PersistentObject

        Public Property StockItem As Sage.Accounting.Stock.StockItem

        Public ReadOnly Property Code As String
            Get
                Return StockItem.Code
            End Get
        End Property

        Public ReadOnly Property Description As String
            Get
                Return StockItem.Description
            End Get
        End Property
    End Class

End Namespace

Namespace Sage.Manufacturing.BusinessObjects.Stock.Factories

    Partial Public Class MseStockItemFactory
        Inherits PersistentObjectFactory(Of MseStockItem)
        Public Shared ReadOnly Factory As New MseStockItemFactory

        Public Overrides Function Fetch(ByVal key As Object) As MseStockItem
            Dim item As Sage.Accounting.Stock.StockItem = Sage.Accounting.Stock.StockItemFactory.Factory.Fetch(key)
            Return If(item Is Nothing, Nothing, New MseStockItem With {.StockItem = item})
        End Function
    End Class

End Namespace

Namespace Sage.Manufacturing.BusinessObjects.Operations

    ''' <summary>An operation of the operations register (data file: &lt;Operation Code="ASSEMBLY" Description="…"/&gt;).</summary>
    Partial Public Class Operation
        Inherits PersistentObject

        Public Property Code As String
        Public Property Description As String

        Protected Friend Overrides Function KeyText() As String
            Return Code
        End Function
    End Class

End Namespace

Namespace Sage.Manufacturing.BusinessObjects.Operations.Factories

    Partial Public Class OperationFactory
        Inherits PersistentObjectFactory(Of Operation)
        Public Shared ReadOnly Factory As New OperationFactory
    End Class

End Namespace

Namespace Sage.Manufacturing.BusinessObjects.BillOfMaterials

    Partial Public Class BomComponentLine
        Inherits PersistentObject

        Public Property LineType As BomComponentLineType
        Public Property StockItem As Stock.MseStockItem
        Public Property Quantity As Decimal
        Public Property Description As String
        Public Property SequenceNumber As Integer
    End Class

    Partial Public Class BomComponentLines
        Inherits PersistentObjectCollection(Of BomComponentLine)

        Public Sub New()
            MyBase.New(True)
        End Sub

        ''' <summary>Numbers the component lines in the order they were added.</summary>
        Public Sub SequenceBomComponents()
            Dim number As Integer = 0
            For Each line As BomComponentLine In Items()
                number += 1
                line.SequenceNumber = number
            Next
        End Sub
    End Class

    ''' <summary>An operation of a BOM, copied from the operations register.</summary>
    Partial Public Class BomOperation
        Inherits PersistentObject

        Public Property Code As String
        Public Property Description As String

        Public Sub PopulateFromOperationsRegister(ByVal operation As Operations.Operation)
            If operation Is Nothing Then Throw New SageAccountingException("The operation does not exist in the operations register")
            Code = operation.Code
            Description = operation.Description
        End Sub
    End Class

    Partial Public Class BomOperationLine
        Inherits PersistentObject

        Public Property BomOperationObject As BomOperation
        Public Property LineType As BomOperationLineType
        Public Property OPOperationID As Long
    End Class

    Partial Public Class BomOperationLines
        Inherits PersistentObjectCollection(Of BomOperationLine)

        Public Sub New()
            MyBase.New(True)
        End Sub
    End Class

    Partial Public Class BuildPackage
        Public ReadOnly Property BomComponentLineCollection As New BomComponentLines
        Public ReadOnly Property BomOperationLineCollection As New BomOperationLines
    End Class

    Partial Public Class BuildPackageSelector
        Public ReadOnly Property DefaultBuildPackage As New BuildPackage
    End Class

    Partial Public Class BomVersionCoordinator
        Friend Owner As BomRecord

        ''' <summary>Makes the saved BOM its active version.</summary>
        Public Sub Activate()
            ' This stub only checks that Update has already kept this BOM in the active company;
            ' it changes no version state. An unsaved BOM is refused with SageAccountingException.
            If Not RecordStore.Active.All(Of BomRecord)().Contains(Owner) Then Throw New SageAccountingException("BOM " & Owner.Reference & " has not been saved")
        End Sub
    End Class

    Partial Public Class BomHistoryCoordinator
        ''' <summary>
        ''' The body is empty in this stub: the type, text and comment are all ignored and nothing
        ''' is recorded. Sage 200 adds the entry to the BOM's history.
        ''' </summary>
        Public Sub LogHistoryEntry(ByVal type As BomHistoryType, ByVal text As String, ByVal comment As String)
        End Sub
    End Class

    ''' <summary>A bill of materials: kept by Update with its component and operation lines.</summary>
    Partial Public Class BomRecord
        Inherits PersistentObject

        Public Property Reference As String
        Public Property Description As String
        Public ReadOnly Property BuildPackageSelector As New BuildPackageSelector
        Public ReadOnly Property HistoryCoordinator As New BomHistoryCoordinator
        Private ReadOnly mVersions As New BomVersionCoordinator With {.Owner = Me}

        Public ReadOnly Property VersionCoordinator As BomVersionCoordinator
            Get
                Return mVersions
            End Get
        End Property

        Protected Friend Overrides Function KeyText() As String
            Return Reference
        End Function

        Public Overrides Sub Validate()
            If String.IsNullOrWhiteSpace(Reference) Then Throw New SageAccountingException("A BOM reference is required")
            If RecordStore.Active.All(Of BomRecord)().Any(Function(b) b IsNot Me AndAlso Filter.SameValue(b.Reference, Reference)) Then
                Throw New SageAccountingException("BOM " & Reference & " already exists")
            End If
            If BuildPackageSelector.DefaultBuildPackage.BomComponentLineCollection.IsEmpty Then Throw New SageAccountingException("BOM " & Reference & " has no component lines")
        End Sub
    End Class

End Namespace

Namespace Sage.Manufacturing.BusinessObjects.BillOfMaterials.Factories

    Partial Public Class BomRecordFactory
        Inherits PersistentObjectFactory(Of BomRecord)
        Public Shared ReadOnly Factory As New BomRecordFactory

        ''' <summary>
        ''' Both flags are ignored in this stub. Every BomRecord gets its build package selector,
        ''' default build package and version coordinator when it is constructed, whatever is
        ''' passed. Sage 200 creates the build package and version only when they are asked for.
        ''' </summary>
        Public Overloads Function CreateNew(ByVal reference As String, ByVal createBuildPackage As Boolean, ByVal createVersion As Boolean) As BomRecord
            Return New BomRecord With {.Reference = reference}
        End Function
    End Class

    Partial Public Class BomComponentLineFactory
        Inherits PersistentObjectFactory(Of BomComponentLine)
        Public Shared ReadOnly Factory As New BomComponentLineFactory
    End Class

    Partial Public Class BomOperationFactory
        Inherits PersistentObjectFactory(Of BomOperation)
        Public Shared ReadOnly Factory As New BomOperationFactory
    End Class

    Partial Public Class BomOperationLineFactory
        Inherits PersistentObjectFactory(Of BomOperationLine)
        Public Shared ReadOnly Factory As New BomOperationLineFactory
    End Class

End Namespace
