''' <summary>
''' CountItem holds one counted stock line: an item, a bin and a lot/serial number, the recorded
''' Quantity and an optional newly entered count, and it reports the difference between them. The
''' setters for lot/serial, UOM, bin and description pass through ChangeVal with the parent's
''' objShare.IsLoaded flag and this line's dirty flag. NewQty does its own comparison and sets the
''' flag only when loaded and the number differs. The owning CountItems is passed in through the
''' constructor, and those setters and GetIndex read it, so an item must be built with a real parent
''' before they are used.
''' </summary>
Public Class CountItem
    Const MODNAME As String = "CountItem"
    Private m_HasChanged As Boolean
    Private m_Amount As Decimal
    Private m_BinID As Integer
    Private m_Bin As String
    Private m_LotSer As String
    Private m_ItemID As Integer
    Private m_Index As Integer
    Private m_Quantity As Double
    ''' <summary>
    ''' Held as Object so that Nothing or DBNull can mean that no new count has been entered yet.
    ''' </summary>
    Private m_NewQty As Object
    Private m_CurrQty As Double
    Private m_QtyOrig As Object
    Private m_HasLotSer As Boolean
    Private mParent As CountItems
    Private m_ModDate As Date
    Private m_Item As NCDataTypes.ItemInfo

    ''' <summary>
    ''' Returns the line to the "not counted" state and always marks it changed, even if no new
    ''' count had been entered.
    ''' </summary>
    Public Sub ClearNewQty()
        m_NewQty = Nothing
        m_HasChanged = True
    End Sub
    Public Property IsSerialized() As Boolean
        Get
            Return m_HasLotSer
        End Get
        Set(ByVal value As Boolean)
            m_HasLotSer = value
        End Set
    End Property
    Friend Property OriginalQty() As Object
        Get
            Return Me.m_QtyOrig
        End Get
        Set(ByVal value As Object)
            Me.m_QtyOrig = value
        End Set
    End Property

    ''' <summary>
    ''' Matches the key AddLine uses in the parent collection, for example item 12, bin 3 and lot
    ''' "A7" give "12-3-A7", while an empty lot gives "12-3-".
    ''' </summary>
    Public ReadOnly Property KeyString() As String
        Get
            Return ItemID & "-" & BinID & "-" & LotSer
        End Get
    End Property
    Public Property Index() As Integer
        Get
            Return m_Index
        End Get
        Set(ByVal value As Integer)
            m_Index = value
        End Set
    End Property
    Friend Property ModifiedDate() As Date
        Get
            Return Me.m_ModDate
        End Get
        Set(ByVal value As Date)
            Me.m_ModDate = value
        End Set
    End Property
    Friend Property HasChanged() As Boolean
        Get
            Return Me.m_HasChanged
        End Get
        Set(ByVal blnHasChanged As Boolean)
            Me.m_HasChanged = blnHasChanged
        End Set
    End Property
    Public Property ItemID() As Integer
        Get
            Return Me.m_ItemID
        End Get
        Set(ByVal value As Integer)
            Me.m_ItemID = value
        End Set
    End Property
    Public Property LotSer() As String
        Get
            Return Me.m_LotSer
        End Get
        Set(ByVal value As String)
            Me.m_LotSer = ChangeVal(Me.mParent.objShare.IsLoaded, Me.m_LotSer, value, Me.m_HasChanged)
        End Set
    End Property

    Public Property UOM() As Integer
        Get
            Return Me.m_Item.UOMID
        End Get
        Set(ByVal pUOM As Integer)
            Me.m_Item.UOMID = ChangeVal(Me.mParent.objShare.IsLoaded, Me.m_Item.UOMID, pUOM, Me.m_HasChanged)
        End Set
    End Property

    Public ReadOnly Property DiffQty() As Object
        Get
            ' With no new count entered the difference is Nothing rather than zero, otherwise it
            ' is new minus current, for example a new count of 10 against a Quantity of 7 gives 3.
            If IsDBNull(Me.m_NewQty) Or IsNothing(Me.m_NewQty) Then
                Return Nothing
            Else
                Return Nlz(NewQty, 0) - CurrentQty
            End If
        End Get
    End Property
    ''' <summary>
    ''' Another name for Quantity, the recorded amount that DiffQty subtracts from.
    ''' </summary>
    Public ReadOnly Property CurrentQty() As Double
        Get
            Return Me.Quantity
        End Get
    End Property
    Public Property NewQty() As Object
        Get
            Return Me.m_NewQty
        End Get
        Set(ByVal value As Object)
            ' Non-numeric input is ignored and the previous value is kept.
            If IsNumeric(value) Then
                If Me.mParent.objShare.IsLoaded Then
                    ' When loaded, the value is stored as a Double and the line is flagged only if
                    ' it was empty or differs, so setting "5" over 5 leaves HasChanged as it was.
                    If IsNothing(Me.m_NewQty) Or IsDBNull(Me.m_NewQty) Or Me.m_NewQty <> CDbl(value) Then
                        Me.m_NewQty = CDbl(value)
                        Me.m_HasChanged = True
                    End If
                Else
                    ' While not loaded the raw value is stored without touching the dirty flag.
                    Me.m_NewQty = value
                End If

            End If
        End Set
    End Property
    Public Property BinID() As Integer
        Get
            Return Me.m_BinID
        End Get
        Set(ByVal value As Integer)
            Me.m_BinID = ChangeVal(Me.mParent.objShare.IsLoaded, Me.m_BinID, value, Me.m_HasChanged)
        End Set
    End Property
    Public Property Description() As String
        Get
            Return Me.m_Item.Desc
        End Get
        Set(ByVal value As String)
            Me.m_Item.Desc = ChangeVal(Me.mParent.objShare.IsLoaded, Me.m_Item.Desc, value, Me.m_HasChanged)
        End Set
    End Property
    ''' <summary>
    ''' NameNumber, Bin and ItemType assign directly without ChangeVal, so changing them never marks
    ''' the line as changed.
    ''' </summary>
    Public Property NameNumber() As String
        Get
            Return Me.m_Item.NameNumber
        End Get
        Set(ByVal value As String)
            Me.m_Item.NameNumber = value
        End Set
    End Property
    Public Property Bin() As String
        Get
            Return Me.m_Bin
        End Get
        Set(ByVal value As String)
            Me.m_Bin = value
        End Set
    End Property

    Public Property ItemType() As NCDataTypes.NC_ItemType
        Get
            Return Me.m_Item.ItemType_Renamed
        End Get
        Set(ByVal value As NCDataTypes.NC_ItemType)
            Me.m_Item.ItemType_Renamed = value
        End Set
    End Property

    Public Property Quantity() As Double
        Get
            Return m_Quantity
        End Get
        Set(ByVal Value As Double)
            Me.m_Quantity = Value
        End Set
    End Property
    ''' <summary>
    ''' Scans the parent collection by 1-based position and matches only on ItemID, so with several
    ''' bins of one item the first position wins, and 0 comes back when nothing matches.
    ''' </summary>
    Public Function GetIndex(ByRef ID As Integer) As Integer
        Dim intCnt As Short
        For intCnt = 1 To Me.mParent.colItems.Count
            If Me.mParent.colItems(intCnt).ItemID = ID Then
                GetIndex = intCnt
                Exit For
            End If
        Next
    End Function
    Public Sub New(ByRef parent As CountItems)
        mParent = parent
    End Sub
End Class
