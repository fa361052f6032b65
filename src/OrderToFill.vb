Option Strict On

Imports System.ComponentModel

<System.Runtime.InteropServices.ProgId("OrderToFill_NET.OrderToFill")> _
Public Class OrderToFill
    Private Const MODNAME As String = "OrderToFill"
    Private mID As String
    Private mCustomerID As Integer
    Private mCustomer As String
    Private mShipToID As Integer
    Private mShipTo As String
    Private mShipFromID As Integer
    Private mShipFrom As String
    Private mOrderDate As Date
    Private mShipDate As Date
    Private mInclude As Boolean
    Private mItems As ItemsToFill
    Private m_AllowBO As Boolean

    ''' <summary>
    ''' Determines from the Order level if the order is elgible to be included by
    ''' checking whether or not there is anything left to be filled
    ''' </summary>
    ''' <returns></returns>
    Public Function HasOpenQty() As Boolean
        Dim bRet As Boolean = False
        For Each itm As ItemToFill In Me.mItems
            If itm.Qty > itm.Allocated Then
                bRet = True
                Exit For
            End If
        Next
        Return bRet
    End Function

    ''' <summary>
    ''' Used to determine if Sched Ship Lines are allowed to be generated
    ''' for the pick list when using the back order option
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property AllowBackOrder() As Boolean
        Get
            Return mAllowBackOrder
        End Get
        Set(ByVal value As Boolean)
            mAllowBackOrder = value
        End Set
    End Property

    ''' <summary>
    ''' A means to allow the processing procedure to determine if Order level has been
    ''' approved to be included in the processing.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property IsApproved() As Boolean
        Get
            Return mIsApproved
        End Get
        Set(ByVal value As Boolean)
            mIsApproved = value
        End Set
    End Property

    ''' <summary>
    ''' A reference to the parent object that owns this order-to-fill
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Property Parent() As OrdersToFillList
        Get
            Return mParent
        End Get
        Set(ByVal value As OrdersToFillList)
            mParent = value
        End Set
    End Property

    ''' <summary>
    ''' This is used to handle messaging for an order.  It is not persisted (yet).
    ''' Messaging can be handled in a SendMail Call which can be called from anywhere
    ''' in the processing.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property StatusMsg() As String
        Get
            Return mStatusMsg
        End Get
        Set(ByVal value As String)
            mStatusMsg = value
        End Set
    End Property

    ''' <summary>
    ''' Wrapper method to eliminate complexity of having to work with collection
    ''' levels.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ItemLocations() As Collection
        Get
            Dim c As New Collection
            For Each itm As ItemToFill In Me.OrderItemsToFill
                For Each il As ItemLocationToFill In itm.ItemLocations
                    ' Collection.Add throws on a duplicate key, so each location ID is added once,
                    ' keyed by its text. Locations keep the order in which they first appear
                    ' across the items.
                    If c.Contains(il.LocationID.ToString) = False Then
                        c.Add(il.LocationID, il.LocationID)
                    End If
                Next
            Next

            Dim cRet As Collection
            cRet = c
            c = Nothing
            Return cRet

        End Get

    End Property

    Public Property Include() As Boolean
        Get
            Return mInclude
        End Get
        Set(ByVal Value As Boolean)
            mInclude = Value
        End Set
    End Property
    Dim mParent As PriteNex.OrdersToFillList
    Dim mStatusMsg As String

    Dim mIsApproved As Boolean
    Dim mAllowBackOrder As Boolean

    Public Property ID() As String
        Get
            Return mID
        End Get
        Set(ByVal Value As String)
            mID = Value
        End Set
    End Property
    Public Property CustomerID() As Integer
        Get
            Return mCustomerID
        End Get
        Set(ByVal Value As Integer)
            mCustomerID = Value
        End Set
    End Property
    Public Property Customer() As String
        Get
            Return mCustomer
        End Get
        Set(ByVal Value As String)
            mCustomer = Value
        End Set
    End Property
    Public Property ShiptoID() As Integer
        Get
            Return mShipToID
        End Get
        Set(ByVal Value As Integer)
            mShipToID = Value
        End Set
    End Property
    Public Property ShipTo() As String
        Get
            Return mShipTo
        End Get
        Set(ByVal Value As String)
            mShipTo = Value
        End Set
    End Property
    ''' <summary>
    ''' Stored as an Integer, so a value set here must convert with CInt or the setter throws.
    ''' </summary>
    Public Property ShipFromID() As String
        Get
            Return CStr(mShipFromID)
        End Get
        Set(ByVal Value As String)
            mShipFromID = CInt(Value)
        End Set
    End Property
    Public Property ShipFrom() As String
        Get
            ' A ship-from ID of 0 means no fixed location, and that is shown as "Pick Available"
            ' whatever name was set.
            If mShipFromID = 0 Then
                Return "Pick Available"
            Else
                Return mShipFrom
            End If
        End Get
        Set(ByVal Value As String)
            mShipFrom = Value
        End Set
    End Property
    Public Property OrderDate() As Date
        Get
            Return mOrderDate
        End Get
        Set(ByVal Value As Date)
            mOrderDate = Value
        End Set
    End Property
    Public Property ShipDate() As Date
        Get
            Return mShipDate
        End Get
        Set(ByVal Value As Date)
            mShipDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns "All" when every item has some allocation and none is short, "None" when no item has
    ''' any allocation, and "Partial" otherwise. An order with no items reports "None".
    ''' </summary>
    Public ReadOnly Property Status() As String
        Get
            'The items are what determine the open status of the order
            Dim bFoundZero As Boolean
            Dim bFoundFull As Boolean
            Dim iQty As Double
            Dim iAllocated As Double
            For Each itm As ItemToFill In mItems
                iQty = itm.Qty
                iAllocated = itm.Allocated
                ' An allocation of zero or less counts as unfilled. For example, items allocated 5
                ' of 5 and 0 of 3 give "Partial" because full and unfilled items are mixed.
                If iAllocated <= 0 Then
                    If bFoundFull Then Return "Partial"
                    bFoundZero = True
                Else
                    ' Any item that is allocated but short makes the whole order partial, whatever
                    ' the other items hold.
                    If iAllocated < iQty Then Return "Partial"
                    If bFoundZero Then Return "Partial"
                    bFoundFull = True
                End If
            Next

            If bFoundFull Then
                Return "All"
            Else
                Return "None"
            End If
        End Get
    End Property
    Public ReadOnly Property OrderItemsToFill() As ItemsToFill
        Get
            Return mItems
        End Get
    End Property
    Private Sub Class_Initialize_Renamed()
        ' The item list is created here so that loops over the items never meet Nothing. It is
        ' given this order as its parent.
        mItems = New ItemsToFill
        mItems.Parent = Me
    End Sub
    Public Sub New()
        Class_Initialize_Renamed()
    End Sub
    Private Sub Class_Terminate_Renamed()
        mItems = Nothing
    End Sub
    Protected Overrides Sub Finalize()
        Class_Terminate_Renamed()
        MyBase.Finalize()
    End Sub

    ''' <summary>
    ''' The inner Exit For leaves only the location loop. The result is therefore the first location
    ''' of the last item that has any locations, or 0 when none do.
    ''' </summary>
    Public Function OpenLocation() As Integer
        Dim iRet As Integer
        For Each vitem As ItemToFill In Me.OrderItemsToFill
            For Each iloc As ItemLocationToFill In vitem.ItemLocations
                iRet = CInt(iloc.LocationID)
                Exit For
            Next
        Next
        Return iRet
    End Function

End Class
