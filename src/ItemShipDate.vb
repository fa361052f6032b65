' Holds one ship date of a line item: a date plus a collection of ship-to entries and a Deps
' collection, both parented to this object when it is built. Quantities are not stored here;
' getters sum or read the ship-to entries and setters push a value down to them. Kit and
' purchase-order rules are read by walking up Parent, two levels for the line's kit settings and
' four for the transaction type. A shared late-bound object set through CurrentObj supplies load
' state, transaction type and the default ship-to, and it must be set before
' Class_Initialize_Renamed so the ship-to collection receives it. HasChanged combines the flags of
' this object and both child collections.
Imports System.Runtime.InteropServices
Imports NCDataTypes
<ProgId("ItemShipDate_NET.ItemShipDate")> <Serializable()> Public Class ItemShipDate
Private Const MODNAME As String = "ItemShipDate"
Private m_ShipDate As Date
Private m_Qty As Double
Private m_Tos As ItemShipTos
Private m_HasChanged As Boolean
Private m_Index As Integer
Private mParent As ItemShipDates
Private mDEP As Deps
    Private m_IsTempShipDate As Boolean

Public TicketField As String
Private m_objPrefs As CompanyPreference
Private m_objFlds As CustomFields
Private objUser As User
''' <summary>
''' Late-bound shared object; ShipDate reads its IsLoaded, TranType and ShipTo members.
''' </summary>
Private objShare As Object

    Friend WriteOnly Property CurrentObj() As Object
        Set(ByVal Value As Object)
            objShare = Value
        End Set
    End Property

Friend Property IsTempShipDate() As Boolean
Get
IsTempShipDate = m_IsTempShipDate
End Get
Set(ByVal Value As Boolean)
m_IsTempShipDate = Value
End Set
End Property

Public Property Dependency() As Deps
Get
Dependency = mDEP
End Get
Set(ByVal Value As Deps)
mDEP = Value
End Set
End Property

Public Property Parent() As ItemShipDates
Get
Parent = mParent
End Get
Set(ByVal Value As ItemShipDates)
mParent = Value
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

Public Property ShipToAddr() As ItemShipTos
Get
ShipToAddr = m_Tos
End Get
Set(ByVal Value As ItemShipTos)
' An empty collection is rejected with error 534; an accepted one is re-parented and its change
' flag cleared, so assigning it alone does not make the date dirty.
If Value.Count = 0 Then
	RaiseError(534, "ItemShipDate:ShipToAddr_Set")
Else
	m_Tos = Value
	m_Tos.Parent = Me
	m_Tos.HasChanged = False
	ShipToAddr.HasChanged = False
End If
End Set
End Property

Public Property ShipDate() As Date
Get
ShipDate = m_ShipDate
End Get
Set(ByVal Value As Date)

' Before loading finishes, only the date is stored; afterwards a real change marks the date dirty
' and makes sure the shared ShipTo is present.
If CBool(objShare.IsLoaded) Then
	If Value <> m_ShipDate Then
		m_HasChanged = True
		' Non-PO transactions add the shared ShipTo whenever it is not already listed; POs add it
		' only when the collection is empty.
		If objShare.TranType <> NC_TranType.NC_TranType_PO Then
			If m_Tos.Exists(objShare.ShipTo) = False Then
				m_Tos.Add(objShare.ShipTo) 
			End If
		Else
			If m_Tos.Count = 0 Then
				m_Tos.Add(objShare.ShipTo) 
			End If
		End If
	End If
End If
m_ShipDate = Value
End Set
End Property

Public Property QtyOrdered() As Double
Get
Dim lngCounter As Integer
Dim dblQty As Double
Dim objShipTo As ItemShipTo

For lngCounter = 1 To m_Tos.Count
	objShipTo = m_Tos.Item2(lngCounter)
	dblQty = dblQty + objShipTo.QtyOrdered
Next lngCounter
' Rounding to 8 decimals removes floating-point residue from summing many entries.
QtyOrdered = System.Math.Round(dblQty, 8)
End Get
Set(ByVal Value As Double)

Dim lngCounter As Integer
Dim objShipTo As ItemShipTo

If Value = QtyOrdered Then Exit Property
' Kit components are locked unless the line is a configurable BOM; KitQty enforces the reverse
' rule.
If Parent.Parent.KitID <> 0 And Not Parent.Parent.IsConfigurableBOM Then RaiseError(544, "ItemShipDate:QtyOrdered", "Qty Ordered cannot be edited on a line item that is part of a kit.")
' A quantity spread over several ship-to entries cannot be split from a single value, so only zero
' or one entry is editable.
If m_Tos.Count > 1 Then
	RaiseError(544, "ItemShipDate:QtyOrdered")
ElseIf Value < 0 Then 
	RaiseError(531, "ItemShipDate:QtyOrdered")
Else
	
	If Parent.Parent.Parent.Parent.TranType = NC_TranType.NC_TranType_PO Then
		Dim QtyOrd As Double
		QtyOrd = Parent.Parent.QtyOrdered
		'ChangeQuantity will parse the value - converting value to the next integer value
		'this will later be converted back to double by parent
		Dim ChangeQuanity As Double = Parent.Parent.GetVendorQuantity(QtyOrd + (Value - QtyOrdered))
		' Example: line total 10, this date 4, new value 5.5 asks for 11.5; if GetVendorQuantity
		' returns 12, Value becomes 5.5 + (12 − 11.5) = 6.
		If ChangeQuanity <> QtyOrd + (Value - QtyOrdered) Then 'value passed has been changed
			Value += ChangeQuanity - (QtyOrd + (Value - QtyOrdered))
		End If
	End If
	
	' With at most one entry left, this sets that entry to the full value; with none, nothing is
	' stored.
	For lngCounter = 1 To m_Tos.Count
		objShipTo = m_Tos.Item2(lngCounter)
		objShipTo.QtyOrdered = Value
	Next lngCounter
End If
End Set
End Property

Public Property QtyShipped() As Double
Get
Dim lngCounter As Integer
Dim dblQty As Double
Dim objShipTo As ItemShipTo

For lngCounter = 1 To m_Tos.Count
	objShipTo = m_Tos.Item2(lngCounter)
	dblQty = dblQty + objShipTo.QtyShipped
Next lngCounter
' Unlike QtyOrdered, this sum is not rounded.
QtyShipped = dblQty
End Get
Set(ByVal Value As Double)

End Set
End Property

Friend Property HasChanged() As Boolean
Get
HasChanged = False
' Any one of the three flags is enough; the setter writes the same value to all three.
If m_HasChanged Or m_Tos.HasChanged Or mDEP.HasChanged Then
	HasChanged = True
Else
		'this obj doesnt have changed...the item may though.....
End If
End Get
Set(ByVal Value As Boolean)
m_HasChanged = Value
mDEP.HasChanged = Value
m_Tos.HasChanged = Value
End Set
End Property

Public Property KitQty() As Double
Get
Dim objShipTo As ItemShipTo
Dim dblKitQty As Double
' Each pass overwrites the total, so the result is the last entry's KitQty, or 0 when there are no
' entries.
For Each objShipTo In ShipToAddr
	dblKitQty = objShipTo.KitQty
Next objShipTo
KitQty = dblKitQty

End Get
Set(ByVal Value As Double)
Dim objShipTo As ItemShipTo
If Value = KitQty Then Exit Property
If Parent.Parent.KitID = 0 Or Parent.Parent.IsConfigurableBOM Then
	RaiseError(544, "ItemShipDate:QtyOrdered", "Kit Qty cannot be edited on a line item that is not part of a kit.")
ElseIf m_Tos.Count > 1 Then
	RaiseError(544, "ItemShipDate:QtyOrdered")
ElseIf Value < 0 Then 
	RaiseError(531, "ItemShipDate:QtyOrdered")
Else
	
	
	For Each objShipTo In m_Tos
		objShipTo.KitQty = Value
	Next objShipTo
End If
End Set
End Property

''' <summary>
''' Passes objShare on to the ship-to collection, so callers must set CurrentObj first.
''' </summary>
Private Sub Class_Initialize_Renamed()
m_Tos = New ItemShipTos
m_Tos.Parent = Me
        m_Tos.CurrentObj = objShare
mDEP = New Deps
mDEP.Parent = Me
End Sub

Friend Sub New()
MyBase.New()
Class_Initialize_Renamed()
End Sub
Public Sub New(ByVal Ticket As String, ByVal CoPrefs As CompanyPreference, ByVal CustFlds As CustomFields)
MyBase.New()
' An unknown ticket throws before any state is set; a known one provides the shared object and
' user from the session.
If Not App.Sessions.Contains(Ticket) Then Throw New Exception("Session expired.")
TicketField = Ticket
Dim objSession As SessionObjects = CType(App.Sessions.Item(TicketField), SessionObjects)
CurrentObj = objSession.objShare
objUser = objSession.objUser
m_objPrefs = CoPrefs
m_objFlds = CustFlds
Class_Initialize_Renamed()
End Sub
Private Sub Class_Terminate_Renamed()
m_Tos = Nothing
mDEP = Nothing
End Sub
End Class
