Imports PriteNex.modErrorHandler
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
''' <summary>
''' One shipment quantity for a document line, item and ship date, stored in Deps under Key.
''' </summary>
<Serializable(), ProgId("Dep_NET.Dep")> _
Public Class Dep
    Const MODNAME As String = "Dep"

    ''' <summary>
    ''' Index is Friend and nothing in this class assigns it, so it stays 0 until code in this
    ''' assembly sets it.
    ''' </summary>
    Private m_Index As Integer
    Private m_ShipDate As DateTime
    Private m_LineNo As Short
    Private m_ItemID As Integer
    Private m_DocNo As Integer
    Private m_TranType As NCDataTypes.NC_TranType
    ''' <summary>
    ''' Nothing in this class sets this flag, and changing Quantity or any other property leaves it
    ''' as it was, so code that changes a value must set HasChanged itself.
    ''' </summary>
    Private m_HasChanged As Boolean
    Private m_Qty As Double
    ''' <summary>
    ''' Kept apart from m_Qty, because the Quantity setter does not copy the old value here, so
    ''' PrevQuantity keeps whatever was last assigned to it.
    ''' </summary>
    Private m_PrevQty As Double
    Private m_Required As Double

    ''' <summary>
    ''' Typed Object, so it can hold a date, another value or Nothing, with no conversion on get or
    ''' set.
    ''' </summary>
    Private m_SourceDate As Object


    Private m_IsLocked As Boolean

    ''' <summary>
    ''' A new entry starts with Include False until a caller sets it.
    ''' </summary>
    Private m_Include As Boolean

    ''' <summary>
    ''' Back-reference to the owning collection, and setting Parent only stores the reference
    ''' without adding the entry to that Deps.
    ''' </summary>
    Private mParent As Deps

#Region "Public Properties"
    Friend Property SourceDate() As Object
        Get
            SourceDate = m_SourceDate
        End Get
        Set(ByVal Value As Object)
            m_SourceDate = Value
        End Set
    End Property

    Public Property Include() As Boolean
        Get
            Include = m_Include
        End Get
        Set(ByVal Value As Boolean)
            m_Include = Value
        End Set
    End Property
    Public Property Parent() As Deps
        Get
            Parent = mParent
        End Get
        Set(ByVal Value As Deps)
            mParent = Value
        End Set
    End Property

    Public Property IsLocked() As Boolean
        Get
            IsLocked = m_IsLocked
        End Get
        Set(ByVal Value As Boolean)
            m_IsLocked = Value
        End Set
    End Property
    Public Property Quantity() As Double
        Get
            Quantity = m_Qty
        End Get
        Set(ByVal Value As Double)
            m_Qty = Value
        End Set
    End Property
    Friend Property Index() As Integer
        Get
            Index = m_Index
        End Get
        Set(ByVal Value As Integer)
            m_Index = Value
        End Set
    End Property
    Public Property TranType() As NCDataTypes.NC_TranType
        Get
            TranType = m_TranType
        End Get
        Set(ByVal Value As NCDataTypes.NC_TranType)
            m_TranType = Value
        End Set
    End Property
    ''' <summary>
    ''' Key is rebuilt from DocNo, TranType, LineNo, ShipDate and ItemID on every read, so changing
    ''' any of these after the Key was used makes the new Key differ from the earlier one.
    ''' </summary>
    Public Property ShipDate() As DateTime
        Get
            ShipDate = m_ShipDate
        End Get
        Set(ByVal Value As DateTime)
            m_ShipDate = Value
        End Set
    End Property

    ''' <summary>
    ''' The backing field is a Short, so a value outside -32768..32767 throws OverflowException
    ''' here.
    ''' </summary>
    Public Property LineNo() As Integer
        Get
            LineNo = m_LineNo
        End Get
        Set(ByVal Value As Integer)
            m_LineNo = Value
        End Set
    End Property
    Public Property ItemID() As Integer
        Get
            ItemID = m_ItemID
        End Get
        Set(ByVal Value As Integer)
            m_ItemID = Value
        End Set
    End Property

    Public Property DocNo() As Integer
        Get
            DocNo = m_DocNo
        End Get
        Set(ByVal Value As Integer)
            m_DocNo = Value
        End Set
    End Property

    ''' <summary>
    ''' Joins the parts with "|" between each, with TranType as its number. For example, DocNo 15,
    ''' TranType 3, LineNo 2 and ItemID 40 give "15|3|2|", then the date text, then "|40". Deps uses
    ''' this as the unique key.
    ''' </summary>
    Public ReadOnly Property Key() As String
        Get
            ' The date part uses Visual Basic's Date-to-String conversion, which follows the
            ' current culture and drops the time when it is midnight, so the same entry can give a
            ' different Key under another culture.
            Key = m_DocNo & "|" & m_TranType & "|" & m_LineNo & "|" & m_ShipDate & "|" & m_ItemID
        End Get
    End Property
    Friend Property HasChanged() As Boolean
        Get
            HasChanged = m_HasChanged
        End Get
        Set(ByVal Value As Boolean)
            m_HasChanged = Value
        End Set
    End Property

    Friend Property PrevQuantity() As Double
        Get
            PrevQuantity = m_PrevQty
        End Get
        Set(ByVal Value As Double)
            m_PrevQty = Value
        End Set
    End Property

    ''' <summary>
    ''' Required is held separately from Quantity, and no code in this class links the two values.
    ''' </summary>
    Friend Property Required() As Double
        Get
            Required = m_Required
        End Get
        Set(ByVal Value As Double)
            m_Required = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Friend, so entries are created only inside this assembly.
    ''' </summary>
    Friend Sub New()
    End Sub

End Class
