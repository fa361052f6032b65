' Holds one line of an MRO order: item data kept in an ItemInfo structure, ordered and shipped
' quantities, backorder, margin, commission and custom field values. Quantities are stored
' multiplied by the item's ConvRate, and prices and costs are stored divided by it. The public
' properties convert back on every read and write, while the Friend "Save" properties read and
' write the stored values directly. Most setters pass the owning MRO's loaded and read-only flags,
' reached through Parent.Parent, into ChangeVal, so Parent must be set before any of them is
' called. Reading BackOrder recalculates the backorder and can change the cleared flag.
Option Strict Off
Option Explicit On

Imports PriteNex.modErrorHandler

<System.Runtime.InteropServices.ProgId("MROLineItem_NET.MROLineItem")> Public Class MROLineItem
    '---------------------------------------------------------------------------------------
    ' Module    : clsMROLineItem
    '---------------------------------------------------------------------------------------
    Private Const MODNAME As String = "MROLineItem"
    ''' <summary>
    ''' Item identity, price, cost, conversion rate, UOM and type; many public properties read and
    ''' write its fields directly.
    ''' </summary>
    Private m_Item As NCDataTypes.ItemInfo
    Private m_Comment As String
    Private m_Dep As NCDataTypes.DependencyInfo
    Private m_IsCleared As Boolean
    ''' <summary>
    ''' Ordered quantity multiplied by ConvRate; QtyOrdered divides it back out on read.
    ''' </summary>
    Private m_QtyOriginal As Double
    ''' <summary>
    ''' Shipped quantity on the same stored scale as m_QtyOriginal.
    ''' </summary>
    Private m_QtyShip As Double
    ''' <summary>
    ''' Holds the value from the most recent BackOrder read, so BackOrderSave is only current after
    ''' that getter has run.
    ''' </summary>
    Private m_BO As Double
    Private m_OnSO As Double
    Private m_HasChanged As Boolean
    ''' <summary>
    ''' DeleteLine treats zero as a line never saved and does not record it as deleted.
    ''' </summary>
    Private m_Index As Integer
    Private m_PrevLineNo As Integer
    ''' <summary>
    ''' Mirrors the flag as last assigned through IsCleared; when True it stops BackOrder from
    ''' resetting m_IsCleared after a change.
    ''' </summary>
    Private m_ClrdSetByUser As Boolean
    ''' <summary>
    ''' Custom field values, passed with CustomFieldTable to the CustomFields helper on every get
    ''' and set.
    ''' </summary>
    Private colCF As Collection
    Private mobjFlds As CustomFields
    Private m_Margin As Double
    Private m_CommissionPercent As Double
    Private mParent As MROLineItems
    '---------------------------------------------------------------------------------------
    ' Procedure : Parent
    ' Purpose   : Parent class - pointer to Main MROLineItems Object
    '---------------------------------------------------------------------------------------
    '
    Public Property Parent() As MROLineItems
        Get
            Parent = mParent
        End Get
        Set(ByVal Value As MROLineItems)
            mParent = Value
        End Set
    End Property


    Public Property Margin() As Double
        Get
            Margin = m_Margin
        End Get
        Set(ByVal Value As Double)
            ' ChangeVal receives the MRO's loaded and read-only state plus m_HasChanged, and its
            ' return value becomes the stored margin.
            m_Margin = ChangeVal(Parent.Parent.IsLoaded, m_Margin, Value, _
                                            m_HasChanged, Me.Parent.Parent.ReadOnly_Renamed, "Margin_Let")
        End Set
    End Property


    Public Property CommissionPercent() As Double
        Get
            CommissionPercent = m_CommissionPercent
        End Get
        Set(ByVal Value As Double)
            m_CommissionPercent = ChangeVal(Parent.Parent.IsLoaded, m_CommissionPercent, Value, _
                                            m_HasChanged, Me.Parent.Parent.ReadOnly_Renamed, "CommissionPercent_Let")
        End Set
    End Property

    Public ReadOnly Property TotalWithMargin() As Double
        Get
            ' Margin multiplies the extended price: Price 10, QtyOrdered 3 and Margin 0.2 give 6.
            TotalWithMargin = Price * QtyOrdered * Margin
        End Get
    End Property

    Public ReadOnly Property Commission() As Double
        Get
            ' CommissionPercent is applied as a fraction, so TotalWithMargin 6 with 0.05 gives
            ' 0.3.
            Commission = TotalWithMargin * CommissionPercent
        End Get
    End Property



    Friend ReadOnly Property SDItemInfo() As NCDataTypes.ItemInfo
        Get
            SDItemInfo = m_Item
        End Get
    End Property

    Friend Property PrevLineNo() As Integer
        Get
            PrevLineNo = m_PrevLineNo
        End Get
        Set(ByVal Value As Integer)
            m_PrevLineNo = Value
        End Set
    End Property

    Public Property NameNumber() As String
        Get
            NameNumber = m_Item.NameNumber
        End Get
        Set(ByVal Value As String)
            m_Item.NameNumber = Value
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

    Public Property ItemID() As Integer
        Get
            ItemID = m_Item.ItemID
        End Get
        Set(ByVal Value As Integer)
            Dim objItem As New NCItem(Parent.Parent.Ticket, Parent.Parent.CompanyPrefs, Parent.Parent.CustomFields)
            If Parent.Parent.IsLoaded Then
                'Need to check new ItemID Prices, Tax etc.
                'Was tempted to validate customer, but would be wastefull.
                'User clicked into the grid so they want to set it.
                If m_Item.ItemID <> Value Then
                    ' A new ID on a loaded record replaces the whole m_Item with looked-up data,
                    ' discarding any price, cost, description or ConvRate already set on this
                    ' line.
                    m_Item = objItem.GetItemInfo1(Value, Parent.Parent.TranType, Parent.Parent.Customer, 0, False, 0, False, 1, False, Nothing, False, 0)
                    m_HasChanged = True
                End If
            Else
                ' While the record is still loading, only the ID is stored and no lookup happens,
                ' so Load can supply the remaining fields itself.
                m_Item.ItemID = Value
            End If
        End Set
    End Property

    Public Property Description() As String
        Get
            Description = m_Item.Desc
        End Get
        Set(ByVal Value As String)
            ' The value is stored only when CheckFieldLen returns True for the 255-character
            ' limit.
            If CheckFieldLen("Description", Value, 255, "Description_Let") Then
                m_Item.Desc = ChangeVal(Parent.Parent.IsLoaded, m_Item.Desc, Value, _
                                            m_HasChanged, Me.Parent.Parent.ReadOnly_Renamed, "Description_Let")
            End If
        End Set
    End Property

    Public Property Comment() As String
        Get
            Comment = m_Comment
        End Get
        Set(ByVal Value As String)
            m_Comment = ChangeVal(Parent.Parent.IsLoaded, m_Comment, Value, _
                                            m_HasChanged, Me.Parent.Parent.ReadOnly_Renamed, "Comment_Let")
        End Set
    End Property

    Public Property Price() As Double
        Get
            ' Stored price is per stored unit; for example, 2.5 stored with ConvRate 12 reads as
            ' 30, rounded to 8 decimals.
            Price = Round(m_Item.Price * m_Item.ConvRate, 8, False)
        End Get
        Set(ByVal Value As Double)
            ' Division here is the reverse of the getter: setting 30 with ConvRate 12 stores 2.5.
            m_Item.Price = ChangeVal(Parent.Parent.IsLoaded, m_Item.Price, Round(Value / m_Item.ConvRate, 8, False), _
                                            m_HasChanged, Me.Parent.Parent.ReadOnly_Renamed, "Price_Let")
        End Set
    End Property

    Public Property ConversionRate() As Double
        Get
            ConversionRate = m_Item.ConvRate
        End Get
        Set(ByVal Value As Double)
            ' Set directly, with no rescaling of stored values, so changing it alters what Price,
            ' Cost and QtyOrdered return afterwards.
            m_Item.ConvRate = Value
        End Set
    End Property

    Public Property UOM() As Integer
        Get
            UOM = m_Item.UOMID
        End Get
        Set(ByVal Value As Integer)
            m_Item.UOMID = ChangeVal(Parent.Parent.IsLoaded, m_Item.UOMID, Value, _
                                      m_HasChanged, Me.Parent.Parent.ReadOnly_Renamed, "UOM_Let")
        End Set
    End Property

    Public Property ItemType() As NCDataTypes.NC_ItemType
        Get
            ItemType = m_Item.ItemType_Renamed
        End Get
        Set(ByVal Value As NCDataTypes.NC_ItemType)
            m_Item.ItemType_Renamed = Value
        End Set
    End Property

    Friend Property HasChanged() As Boolean
        'general flag on whether or not the MROLineItem object has changed
        'value is set just after the property is saved (set to true) or loaded (set to false)
        Get
            HasChanged = m_HasChanged
        End Get
        Set(ByVal Value As Boolean)
            m_HasChanged = Value
        End Set
    End Property


    Friend Property CostSave() As Double
        Get
            CostSave = m_Item.Cost
        End Get
        Set(ByVal Value As Double)
            m_Item.Cost = Value
        End Set
    End Property

    Public Property Cost() As Double
        Get
            ' Same conversion as Price: stored cost times ConvRate, rounded to 8 decimals.
            Cost = Round(m_Item.Cost * m_Item.ConvRate, 8, False)
        End Get
        Set(ByVal Value As Double)
            m_Item.Cost = ChangeVal(Parent.Parent.IsLoaded, m_Item.Cost, Round(Value / m_Item.ConvRate, 8, False), _
                                          m_HasChanged, Me.Parent.Parent.ReadOnly_Renamed, "Cost_Let")
        End Set
    End Property

    Public Property QtyOrdered() As Double
        Get
            ' A zero ConvRate is read as 1 here, so the stored quantity is returned unchanged.
            If m_Item.ConvRate = 0 Then
                QtyOrdered = Round(m_QtyOriginal / 1, 8, False)
            Else
                QtyOrdered = Round(m_QtyOriginal / m_Item.ConvRate, 8, False)
            End If
        End Get
        Set(ByVal Value As Double)
            ' Error 531 is raised for negative quantities except on discount items.
            If Value < 0 And m_Item.ItemType_Renamed <> NCDataTypes.NC_ItemType.NC_ItemType_Discount Then
                '531 - Negative Orders not allowed
                RaiseError(531, "MROLineItem:QtyOrdered", "")
            Else
                ' Value 2 with ConvRate 12 stores 24; the change flag is set only when the scaled
                ' result differs, and ChangeVal is not used here.
                If m_QtyOriginal <> Round(Value * m_Item.ConvRate, 8, False) Then
                    m_QtyOriginal = Round(Value * m_Item.ConvRate, 8, False)
                    HasChanged = True
                End If
            End If
        End Set
    End Property

    Public ReadOnly Property QtyShipped() As Double
        Get
            ' Stored shipped quantity divided by ConvRate, rounded to 8 decimals.
            QtyShipped = Round(m_QtyShip / m_Item.ConvRate, 8, False)
        End Get
    End Property

    Friend Property QtyShippedSave() As Double
        Get
            QtyShippedSave = m_QtyShip
        End Get
        Set(ByVal Value As Double)
            ' Raw stored value; DeleteLine checks it to refuse removing shipped lines.
            m_QtyShip = Value
        End Set
    End Property

    Friend Property PriceSave() As Double
        Get
            PriceSave = m_Item.Price
        End Get
        Set(ByVal Value As Double)
            m_Item.Price = Value
        End Set
    End Property

    Public Property IsCleared() As Boolean
        'True (-1) if this line item will automatically clear the backorder
        '                     This is default behaviour
        'False (0) if the user has specified to turn off automatic clear (this is sticky but hidden)
        'This can only be set when in Invoice Mode     True   True  False  False
        Get
            IsCleared = m_IsCleared
        End Get
        Set(ByVal Value As Boolean)
            'Can only be called in Invoice Mode
            m_IsCleared = ChangeVal(Parent.Parent.IsLoaded, m_IsCleared, Value, _
                                          m_HasChanged, Me.Parent.Parent.ReadOnly_Renamed, "IsCleared_Let")
            ' m_ClrdSetByUser ends up True only when the resulting flag is True.
            m_ClrdSetByUser = m_IsCleared
        End Set
    End Property

    Public Property Depedency() As NCDataTypes.DependencyInfo
        Get
            Depedency = m_Dep
        End Get
        Set(ByVal Value As NCDataTypes.DependencyInfo)
            m_Dep = Value
        End Set
    End Property

    Public ReadOnly Property BackOrder() As Double
        Get

            ' If the line has changed and the cleared flag was not set True through IsCleared, it
            ' is reset so the backorder is recalculated.
            If HasChanged And (Not m_ClrdSetByUser) Then
                'user changed it, so put IsClear default on
                m_IsCleared = False
            End If

            If m_IsCleared Then
                m_BO = 0
            Else
                ' Stored ordered 24 and shipped 10 leave 14, which reads as 1.16666667 when
                ' ConvRate is 12.
                m_BO = (m_QtyOriginal - m_QtyShip)
                ' When nothing is left or more has shipped than ordered, the backorder is 0 and
                ' the line becomes cleared, so this read changes state.
                If m_BO <= 0 Then
                    m_BO = 0
                    m_IsCleared = True
                End If
            End If
            BackOrder = Round(m_BO / m_Item.ConvRate, 8, False)
        End Get
    End Property

    Friend ReadOnly Property BackOrderSave() As Double
        Get
            BackOrderSave = m_BO
        End Get
    End Property

    Friend Property QtyOrderedSave() As Double
        Get
            QtyOrderedSave = m_QtyOriginal
        End Get
        Set(ByVal Value As Double)
            m_QtyOriginal = Value
        End Set
    End Property

    Friend ReadOnly Property LineItemInfo() As NCDataTypes.ItemInfo
        Get
            LineItemInfo = m_Item
        End Get
    End Property


    Public ReadOnly Property CustomFieldTable() As String
        Get
            ' Table name used to scope this line's custom fields.
            CustomFieldTable = "tblMROItem"
        End Get
    End Property


    Default Public Property CustomField(ByVal FieldName As String) As Object
        Get
            CustomField = mobjFlds.GetValue(colCF, FieldName, CustomFieldTable)
        End Get
        Set(ByVal Value As Object)
            ' Only a True result from SetValue marks the line changed.
            If mobjFlds.SetValue(colCF, FieldName, CustomFieldTable, Value) Then
                m_HasChanged = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Copies the standards into m_Item with no ConvRate scaling and without marking the line
    ''' changed.
    ''' </summary>
    Friend Sub SetStandards(ByRef StdPrice As Double, ByRef StdCost As Double, ByRef StdPriceLevel As Integer)
        m_Item.StandardCost = StdCost
        m_Item.StandardPrice = StdPrice
        m_Item.PriceLevelID = StdPriceLevel
    End Sub

    Private Sub Class_Initialize_Renamed()
        ' colCF is created here, before the constructor stores the fields helper.
        colCF = New Collection
    End Sub
    Public Sub New(ByRef objFlds As CustomFields)
        MyBase.New()
        Class_Initialize_Renamed()
        mobjFlds = objFlds
    End Sub


    Private Sub Class_Terminate_Renamed()
        colCF = Nothing
    End Sub


End Class
