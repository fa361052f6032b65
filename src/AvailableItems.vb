Imports System.Runtime.InteropServices
Imports NCDataTypes
<Serializable(), ProgId("AvailableItems_NET.AvailableItems")> _
Public Class AvailableItems
    Implements System.Collections.IEnumerable
    Const MODNAME As String = "AvailableItems"

    Public AvailableOnly As Boolean

    Private mItems As Collection

    Public objPrefs As CompanyPreference
    Public objFlds As CustomFields
    Public TicketField As String

    Public ReadOnly Property HasQuantity() As Boolean
        Get
            Dim Qty As Double = 0
            Dim Item As AvailableItem
            For Each Item In mItems
                Qty = Qty + Item.Qty
            Next

            ' A nonzero total counts, so a negative total also reports True.
            Return (Qty <> 0)
        End Get
    End Property
    Public Sub Clear()
        mItems = Nothing
        mItems = New Collection
    End Sub

    Public Function AddItem(ByRef ItemID As String) As AvailableItem
        Dim objItem As AvailableItem
        objItem = New AvailableItem
        objItem.Parent = Me

        ' The string is stored in an Integer, so a non-numeric ItemID throws.
        objItem.ID = ItemID

        ' Items are keyed by the ID as text, so a duplicate ID throws.
        mItems.Add(objItem, objItem.ID)

        AddItem = objItem
    End Function

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = mItems.GetEnumerator
    End Function

    Default Public ReadOnly Property Item(ByVal Index As Object) As AvailableItem
        Get
            ' The index is converted to text, so it is always a key lookup.
            Item = mItems(CStr(Index))
        End Get
    End Property

    Public Function Contains(ByRef Index As String) As Boolean
        Contains = mItems.Contains(Index)
    End Function

    Private Sub Class_Initialize_Renamed()
        mItems = New Collection
    End Sub
    Public Sub New(ByVal Ticket As String, ByRef CustFlds As CustomFields, ByRef CompanyPrefs As CompanyPreference)
        MyBase.New()
        ' A ticket missing from App.Sessions stops construction before any field is set.
        If App.Sessions.Contains(Ticket) = False Then
            Throw New Exception("Session expired.")
        End If
        objFlds = CustFlds
        objPrefs = CompanyPrefs
        TicketField = Ticket
        Class_Initialize_Renamed()
    End Sub

End Class
