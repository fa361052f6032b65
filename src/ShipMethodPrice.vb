Option Strict On
Option Explicit On
<System.Serializable(), _
 System.Runtime.InteropServices.ProgId("ShipMethodPrice_NET.ShipMethodPrice")> _
Public Class ShipMethodPrice
    Private Const MODNAME As String = "ShipMethodPrice"
    '
    '-- This class very closely parallels SyncTables.[ShipMethodPrice]
    '-- See SyncTables for more information
    '-- Members: Increment, Price

    '-- Local copy of Item data
    Private mID_Renamed As Integer
    Private mPrice As Decimal
    Private mIncrement As Integer
    ''' <summary>
    ''' Object, because RecalcTo stores either the tier's last quantity as a number or the text "And
    ''' Over".
    ''' </summary>
    Private mTo As Object

    '
    '   Database ID
    '
    Public ReadOnly Property ID() As Integer
        Get
            ID = mID_Renamed
        End Get
    End Property
    '
    '   Price at this price increment
    '
    Public Property Price() As Decimal
        Get
            Price = mPrice
        End Get
        Set(ByVal Price_Id As Decimal)
            ' Marks the tier as changed even when the value is the same.
            mPrice = Price_Id
            m_HasChanged = True
        End Set
    End Property
    '
    '   You buy at least this many (Increment) at this price (Price)
    '
    Public ReadOnly Property Increment() As Integer
        Get
            Increment = mIncrement
        End Get
    End Property
    '
    '   You buy at least increment but less than this many TO
    '
    Public Property IncrementTo() As Object
        Get
            IncrementTo = mTo
        End Get
        Set(ByVal Value As Object)
            mTo = Value
        End Set
    End Property

    Private m_HasChanged As Boolean
    Public Property HasChanged() As Boolean
        Get
            HasChanged = m_HasChanged
        End Get
        Set(ByVal Value As Boolean)
            m_HasChanged = Value
        End Set
    End Property

    ''' <summary>
    ''' Loading does not set HasChanged, so a tier starts out unchanged; the owning collection flags
    ''' additions itself. ID defaults to 0.
    ''' </summary>
    Friend Sub Load(ByRef I As Integer, ByRef P As Decimal,
                    Optional ByRef ID As Integer = 0)
        mID_Renamed = ID
        mPrice = P
        mIncrement = I
    End Sub

End Class
