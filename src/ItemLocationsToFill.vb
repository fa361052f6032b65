'************************************************************************************
'   Product:    Advanced Obsolescence Library
'   File:       ItemLocationsToFill.cls
'   Purpose:    Implimentation for the ItemLocationsToFill collects to hold items
'
'   Created     4/03/03 
'************************************************************************************
<System.Runtime.InteropServices.ProgID("ItemLocationsToFill_NET.ItemLocationsToFill")> _
Public Class ItemLocationsToFill
    Implements System.Collections.IEnumerable

    Const MODNAME As String = "ItemLocationsToFill"

    ''' <summary>
    ''' Entries keyed by location ID text, one entry per location.
    ''' </summary>
    Private mItemLocations As Collection
    Private mParent As ItemToFill

    Friend Property Parent() As ItemToFill
        Get
            Parent = mParent
        End Get
        Set(ByVal Value As ItemToFill)
            mParent = Value
        End Set
    End Property

    Public ReadOnly Property Count() As Short
        Get
            Return mItemLocations.Count
        End Get
    End Property

    Public Function AddItem(ByRef Loc_Renamed As Integer) As ItemLocationToFill
        Dim il As New ItemLocationToFill

        ' The Integer location is converted to text for both LocationID and the key; adding a
        ' location already present makes Collection.Add throw.
        il.LocationID = Loc_Renamed
        il.Parent = Me
        mItemLocations.Add(il, il.LocationID)

        Return il
    End Function

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' Enumerates the ItemLocationToFill entries in insertion order.
        GetEnumerator = mItemLocations.GetEnumerator

        Return GetEnumerator
    End Function

    Public Function Item(ByRef Index As Object) As ItemLocationToFill
        ' CStr turns any index into a key lookup, so Item(5) finds location "5", not the fifth
        ' entry.
        Item = mItemLocations.Item(CStr(Index))
    End Function

    Private Sub Class_Initialize_Renamed()
        mItemLocations = New Collection
    End Sub

    Public Sub New()
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()
        mItemLocations = Nothing
    End Sub

    Public Function Contains(ByRef Index As Object) As Boolean
        ' Looks up by key, the location ID text.
        Contains = mItemLocations.Contains(Index)
    End Function
End Class
