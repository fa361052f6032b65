Imports System.Runtime.InteropServices
<Serializable(), ProgId("AvailableLot_NET.AvailableLot")> _
Public Class AvailableLot
    Const MODNAME As String = "AvailableLot"

    Private mLotNum As String

    Private mQty As Double

    ''' <summary>
    ''' This is stored apart from mQty, and nothing in the class adds one to the other or compares
    ''' them.
    ''' </summary>
    Private mDepQty As Double
    ''' <summary>
    ''' Expiry reads Date.MinValue until it is set.
    ''' </summary>
    Private m_Expiry As Date, m_Descrip As String
    ''' <summary>
    ''' This is the first of the seven links that CustomField climbs. The owning lots collection
    ''' sets it.
    ''' </summary>
    Friend Parent As AvailableLots

    ''' <summary>
    ''' This is the lot's own store of custom field values. GetValue and SetValue receive it along
    ''' with the field name and table, and the constructor creates it so it is never Nothing.
    ''' </summary>
    Private colCF As Collection
    Public Property LotNum() As String
        Get
            LotNum = mLotNum
        End Get
        Set(ByVal Value As String)
            mLotNum = Value
        End Set
    End Property

    Public Property Qty() As Double
        Get
            Qty = mQty
        End Get
        Set(ByVal Value As Double)
            mQty = Value
        End Set
    End Property
    Public Property Descrip() As String
        Get
            Return m_Descrip
        End Get
        Set(ByVal value As String)
            m_Descrip = value
        End Set
    End Property

    Public Property Expiry() As Date
        Get
            Return m_Expiry
        End Get
        Set(ByVal value As Date)
            m_Expiry = value
        End Set
    End Property
    ''' <summary>
    ''' Because this is the default property, lot("Field") reads or writes a custom field on this
    ''' lot.
    ''' </summary>
    Default Public Property CustomField(ByVal FieldName As String) As Object
        Get
            ' Seven Parent hops go through Lots, Bin, Bins, Location, Locations, Item and Items to
            ' reach objFlds. Every link must be set, or this throws.
            CustomField = Parent.Parent.Parent.Parent.Parent.Parent.Parent.objFlds.GetValue(colCF, FieldName, CustomFieldTable)
        End Get
        Set(ByVal Value As Object)
            ' Writes take the same seven-hop path as reads and fail in the same way when a link is
            ' missing.
            Parent.Parent.Parent.Parent.Parent.Parent.Parent.objFlds.SetValue(colCF, FieldName, CustomFieldTable, Value)
        End Set
    End Property

    ''' <summary>
    ''' This fixed table name goes to every GetValue and SetValue call, so all lots share one table.
    ''' </summary>
    Public ReadOnly Property CustomFieldTable() As String
        Get
            Return "tblItem_LotSer"
        End Get
    End Property

    Public Property DepQty() As Double
        Get
            DepQty = mDepQty
        End Get
        Set(ByVal Value As Double)
            mDepQty = Value
        End Set
    End Property

    Private Sub Class_Initialize_Renamed()
        colCF = New Collection
    End Sub
    Friend Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

End Class
