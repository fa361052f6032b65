''' <summary>
''' Holds one bill-of-materials component line for an order line item, with its component and item
''' IDs, price, quantity, and standard cost and price. Only the Price and Quantity setters pass the
''' new value through ChangeVal together with the mHasChanged flag. Every other setter stores its
''' value directly. Callers can read or reset that flag through HasChanged.
''' </summary>
<Serializable()> <System.Runtime.InteropServices.ProgId("OrderLineItemBomConfig_NET.OrderLineItemBomConfig")> Public Class OrderLineItemBomConfig
#Region " Private Members "
    Private Const MODNAME As String = "OrderLineItemBomConfig"

    ' local member declarations
    Private mBOMCompID As Integer
    Private mKitCompID As Integer
    Private mItemID As Integer
    Private mPrice As Double
    Private mQty As Double
    ''' <summary>
    ''' This is the change flag handed to ChangeVal. Setting IDs or standard cost and price never
    ''' touches it.
    ''' </summary>
    Private mHasChanged As Boolean
    Private mStdCost As Double
    Private mStdPrice As Double

#End Region

#Region " Public Properties "
    Public Property StandardCost() As Double
        Get
            Return mStdCost
        End Get
        Set(ByVal Value As Double)
            mStdCost = Value
        End Set
    End Property

    Public Property StandardPrice() As Double
        Get
            Return mStdPrice
        End Get
        Set(ByVal Value As Double)
            mStdPrice = Value
        End Set
    End Property

    Public Property BOMCompID() As Integer
        Get
            Return mBOMCompID
        End Get
        Set(ByVal Value As Integer)
            mBOMCompID = Value
        End Set
    End Property

    Public Property KitCompID() As Integer
        Get
            Return mKitCompID
        End Get
        Set(ByVal Value As Integer)
            mKitCompID = Value
        End Set
    End Property

    Public Property ItemID() As Integer
        Get
            Return mItemID
        End Get
        Set(ByVal Value As Integer)
            mItemID = Value
        End Set
    End Property

    Public Property Price() As Double
        Get
            Return mPrice
        End Get
        Set(ByVal Value As Double)
            ' The value goes through ChangeVal with the change flag instead of being stored
            ' directly.
            mPrice = ChangeVal(True, mPrice, Value, mHasChanged)
        End Set
    End Property

    Public Property Quantity() As Double
        Get
            Return mQty
        End Get
        Set(ByVal Value As Double)
            ' Follows the same ChangeVal path as Price.
            mQty = ChangeVal(True, mQty, Value, mHasChanged)
        End Set
    End Property

    Public Property HasChanged() As Boolean
        Get
            HasChanged = mHasChanged
        End Get
        Set(ByVal Value As Boolean)
            ' Writes the flag directly, without going through ChangeVal.
            mHasChanged = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Friend scope limits construction to this assembly. All fields start at zero or False.
    ''' </summary>
    Friend Sub New()
        MyBase.New()

    End Sub

End Class
