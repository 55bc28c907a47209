' Stand-in for the Sage 200 API (Sage.Accounting.Stock, Sage.Accounting.Stock.Views): stock items, warehouses, product
' groups, the holdings of an item per warehouse and bin, and the goods-in/goods-out movements that change those holdings.
Imports Sage.ObjectStore
Imports Sage.Accounting.Exceptions

Namespace Sage.Accounting.Stock

    Public Enum WarehouseTypeEnum
        WarehouseTypeSales = 0
    End Enum

    Partial Public Class ProductGroup
        Inherits PersistentObject

        Public Property Code As String

        Protected Friend Overrides Function KeyText() As String
            Return Code
        End Function
    End Class

    Partial Public Class ProductGroups
        Inherits PersistentObjectCollection(Of ProductGroup)
    End Class

    Partial Public Class Warehouse
        Inherits PersistentObject

        Public Property Name As String
        Public Property WarehouseType As WarehouseTypeEnum = WarehouseTypeEnum.WarehouseTypeSales
        Public Property UseForSalesTrading As Boolean = True

        Protected Friend Overrides Function KeyText() As String
            Return Name
        End Function
    End Class

    Partial Public Class Warehouses
        Inherits PersistentObjectCollection(Of Warehouse)
    End Class

    Partial Public Class StockItemUnit
        Inherits PersistentObject

        Public Property MultipleOfBaseUnit As Decimal = 1
    End Class

    Partial Public Class StockItemUnitOfMeasure
        Public ReadOnly Property StockItemUnit As New StockItemUnit
    End Class

    ''' <summary>
    ''' A stock item. AddWarehouse and AddLocation set up its holdings (kept with the item by Update); the data file gives
    ''' them as child elements &lt;Holding Warehouse="HOME" Bin="Unspecified" Quantity="10"/&gt;.
    ''' </summary>
    Partial Public Class StockItem
        Inherits PersistentObject

        Public Const DefaultBin As String = "Unspecified"

        Public Property Code As String
        Public Property Name As String
        Public Property Description As String
        Public Property Manufacturer As String
        Public Property PartNumber As String
        Public Property ProductGroup As ProductGroup
        Public Property AverageBuyingPrice As Decimal
        Public ReadOnly Property StockUnitOfMeasure As New StockItemUnitOfMeasure
        Private ReadOnly mNewHoldings As New List(Of PersistentObject)

        ''' <summary>The item's key, as the warehouse views' Item field holds it.</summary>
        Public ReadOnly Property Item As DbKey
            Get
                Return PrimaryKey
            End Get
        End Property

        Protected Friend Overrides Function KeyText() As String
            Return Code
        End Function

        Private Function HoldingIn(ByVal store As IEnumerable(Of PersistentObject), ByVal warehouse As Warehouse) As WarehouseItem
            Return store.OfType(Of WarehouseItem)().FirstOrDefault(Function(h) h.Item Is Me AndAlso h.Warehouse Is warehouse)
        End Function

        Private Function Holdings() As IEnumerable(Of PersistentObject)
            If RecordStore.Current Is Nothing Then Return mNewHoldings
            Return mNewHoldings.Concat(RecordStore.Current.All(Of PersistentObject)())
        End Function

        ''' <summary>Holds the item in a warehouse, with the warehouse's unspecified bin.</summary>
        Public Sub AddWarehouse(ByVal warehouse As Warehouse)
            If warehouse Is Nothing Then Throw New SageAccountingException("No warehouse given for stock item " & Code)
            If HoldingIn(Holdings(), warehouse) IsNot Nothing Then Return
            Dim holding As New WarehouseItem With {.Item = Me, .Warehouse = warehouse}
            mNewHoldings.Add(holding)
            mNewHoldings.Add(New BinItem With {.WarehouseItem = holding, .BinName = DefaultBin})
        End Sub

        ''' <summary>Adds a bin location in a warehouse the item is already held in.</summary>
        Public Sub AddLocation(ByVal binName As String, ByVal warehouse As Warehouse)
            Dim holding As WarehouseItem = HoldingIn(Holdings(), warehouse)
            If holding Is Nothing Then Throw New SageAccountingException("Stock item " & Code & " is not held in that warehouse")
            If Holdings().OfType(Of BinItem)().Any(Function(b) b.WarehouseItem Is holding AndAlso Filter.SameValue(b.BinName, binName)) Then Return
            mNewHoldings.Add(New BinItem With {.WarehouseItem = holding, .BinName = binName})
        End Sub

        Public Overrides Sub Validate()
            If String.IsNullOrWhiteSpace(Code) Then Throw New SageAccountingException("A stock item code is required")
            If RecordStore.Active.All(Of StockItem)().Any(Function(s) s IsNot Me AndAlso Filter.SameValue(s.Code, Code)) Then
                Throw New SageAccountingException("Stock item " & Code & " already exists")
            End If
            If String.IsNullOrWhiteSpace(Name) Then Throw New SageAccountingException("Stock item " & Code & " has no name")
            If ProductGroup Is Nothing Then Throw New SageAccountingException("Stock item " & Code & " has no product group")
        End Sub

        Public Overrides Sub Update()
            MyBase.Update()
            For Each holding As PersistentObject In mNewHoldings
                RecordStore.Active.Save(holding)
            Next
            mNewHoldings.Clear()
        End Sub

        Protected Friend Overrides Sub LoadFrom(ByVal element As XElement, ByVal store As RecordStore)
            ProductGroup = store.All(Of ProductGroup)().FirstOrDefault(Function(g) g.Code = element.@ProductGroupCode)
            For Each h As XElement In element.Elements("Holding")
                Dim warehouse As Warehouse = store.All(Of Warehouse)().First(Function(w) w.Name = h.@Warehouse)
                AddWarehouse(warehouse)
                Dim bin As String = If(h.@Bin, DefaultBin)
                AddLocation(bin, warehouse)
                Dim binItem As BinItem = mNewHoldings.OfType(Of BinItem)().First(Function(b) b.WarehouseItem.Warehouse Is warehouse AndAlso b.BinName = bin)
                binItem.ConfirmedQtyInStock = Decimal.Parse(If(h.@Quantity, "0"), Globalization.CultureInfo.InvariantCulture)
            Next
            For Each holding As PersistentObject In mNewHoldings
                store.Save(holding)
            Next
            mNewHoldings.Clear()
        End Sub
    End Class

    Partial Public Class StockItems
        Inherits PersistentObjectCollection(Of StockItem)
    End Class

    Partial Public Class StockItemFactory
        Inherits PersistentObjectFactory(Of StockItem)
        Public Shared ReadOnly Factory As New StockItemFactory
    End Class

    ''' <summary>A stock item held in a warehouse.</summary>
    Partial Public Class WarehouseItem
        Inherits PersistentObject

        Public Property Item As StockItem
        Public Property Warehouse As Warehouse
    End Class

    ''' <summary>A bin location of a warehouse holding, with the quantity it holds.</summary>
    Partial Public Class BinItem
        Inherits PersistentObject

        Public Property WarehouseItem As WarehouseItem
        Public Property BinName As String
        Public Property ConfirmedQtyInStock As Decimal
    End Class

    Partial Public Class MovementBalances
    End Class

    ''' <summary>A movement of a quantity of a stock item into or out of one bin; Update applies it and keeps it.</summary>
    Partial Public MustInherit Class StockMovementActivity
        Inherits PersistentObject

        Public Property StockItem As StockItem
        Public Property Location As BinItem
        Public Property Quantity As Decimal
        Public Property CostPrice As Decimal
        Public Property IssuePrice As Decimal
        Public Property ActivityDate As Date
        Public Property Reference As String
        Public Property SecondReference As String

        Public Overrides Sub Validate()
            If StockItem Is Nothing Then Throw New SageAccountingException("No stock item given for the movement")
            If Location Is Nothing Then Throw New SageAccountingException("No bin location given for stock item " & StockItem.Code)
            If Location.WarehouseItem.Item IsNot StockItem Then Throw New SageAccountingException("The bin location does not hold stock item " & StockItem.Code)
            If Quantity <= 0 Then Throw New SageAccountingException("The movement quantity must be greater than zero")
        End Sub

        Protected MustOverride Sub Apply()

        Public Overrides Sub Update()
            Validate()
            Apply()
            MyBase.Update()
        End Sub
    End Class

    Partial Public Class StockGoodsInMovementActivity
        Inherits StockMovementActivity

        Protected Overrides Sub Apply()
            Location.ConfirmedQtyInStock += Quantity
        End Sub
    End Class

    Partial Public Class StockGoodsOutMovementActivity
        Inherits StockMovementActivity

        ''' <summary>Taking more than the bin holds is a warning; the program may allow it, and the level goes below zero.</summary>
        Protected Overrides Sub Apply()
            If Quantity > Location.ConfirmedQtyInStock Then
                Warn(New StockItemHoldingInsufficientException())
            End If
            Location.ConfirmedQtyInStock -= Quantity
        End Sub
    End Class

End Namespace

Namespace Sage.Accounting.Stock.Views

    ''' <summary>One bin of one warehouse holding: the item's key, the warehouse name and the bin name.</summary>
    Partial Public Class BinItemWarehouseView
        Inherits PersistentObject

        Public Property BinItem As BinItem

        Public ReadOnly Property ItemDbKey As Long
            Get
                Return BinItem.WarehouseItem.Item.PrimaryKey.GetDbKey()
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return BinItem.WarehouseItem.Warehouse.Name
            End Get
        End Property

        Public ReadOnly Property BinName As String
            Get
                Return BinItem.BinName
            End Get
        End Property
    End Class

    Partial Public Class BinItemWarehouseViews
        Inherits PersistentObjectCollection(Of BinItemWarehouseView)

        Protected Overrides Function Source() As IEnumerable(Of BinItemWarehouseView)
            Return RecordStore.Active.All(Of BinItem)().Select(Function(b) New BinItemWarehouseView With {.BinItem = b})
        End Function
    End Class

    ''' <summary>One warehouse holding of a stock item (the item's key, its warehouse and the holding).</summary>
    Partial Public Class WarehouseStockItemView
        Inherits PersistentObject

        Public Property WarehouseItem As WarehouseItem

        Public ReadOnly Property Item As DbKey
            Get
                Return WarehouseItem.Item.PrimaryKey
            End Get
        End Property

        Public ReadOnly Property Warehouse As Warehouse
            Get
                Return WarehouseItem.Warehouse
            End Get
        End Property

        Public ReadOnly Property WarehouseName As String
            Get
                Return WarehouseItem.Warehouse.Name
            End Get
        End Property
    End Class

    Partial Public Class WarehouseStockItemViews
        Inherits PersistentObjectCollection(Of WarehouseStockItemView)

        Protected Overrides Function Source() As IEnumerable(Of WarehouseStockItemView)
            Return RecordStore.Active.All(Of WarehouseItem)().Select(Function(h) New WarehouseStockItemView With {.WarehouseItem = h})
        End Function
    End Class

    ''' <summary>A warehouse holding seen from the warehouse: its type and whether it serves sales.</summary>
    Partial Public Class StockItemWarehouseView
        Inherits PersistentObject

        Public Property WarehouseItem As WarehouseItem

        Public ReadOnly Property Warehouse As Warehouse
            Get
                Return WarehouseItem.Warehouse
            End Get
        End Property

        Public ReadOnly Property WarehouseTypeDbKey As WarehouseTypeEnum
            Get
                Return WarehouseItem.Warehouse.WarehouseType
            End Get
        End Property

        Public ReadOnly Property UseForSalesTrading As Boolean
            Get
                Return WarehouseItem.Warehouse.UseForSalesTrading
            End Get
        End Property
    End Class

    Partial Public Class StockItemWarehouseViews
        Inherits PersistentObjectCollection(Of StockItemWarehouseView)

        Protected Overrides Function Source() As IEnumerable(Of StockItemWarehouseView)
            Return RecordStore.Active.All(Of WarehouseItem)().Select(Function(h) New StockItemWarehouseView With {.WarehouseItem = h})
        End Function
    End Class

End Namespace
