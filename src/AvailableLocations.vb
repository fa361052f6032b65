' A keyed collection of AvailableLocation objects for one item, each stored under its location ID
' as the key.
Imports System.Runtime.InteropServices
<Serializable(), ProgId("AvailableLocations_NET.AvailableLocations")> _
Public Class AvailableLocations
    Implements System.Collections.IEnumerable
    Const MODNAME As String = "AvailableLocations"

    Private mLocations As Collection

    Friend Parent As AvailableItem

    Public Function AddLocation(ByRef LocationID As Integer) As AvailableLocation
        Dim objLoc As AvailableLocation
        objLoc = New AvailableLocation
        objLoc.Parent = Me
        objLoc.LocationID = LocationID
        ' The Integer ID becomes the text key, so location 5 is stored under "5"; adding the same
        ' ID twice throws.
        mLocations.Add(objLoc, objLoc.LocationID)
        AddLocation = objLoc
    End Function

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = mLocations.GetEnumerator
    End Function

    Default Public ReadOnly Property Location(ByVal Index As Object) As AvailableLocation
        Get
            ' CStr makes every lookup go by key, so Location(5) finds location 5, not the fifth
            ' entry.
            Location = mLocations(CStr(Index))
        End Get
    End Property

    Public Function Count() As Integer
        Return mLocations.Count
    End Function


    Private Sub Class_Initialize_Renamed()
        mLocations = New Collection
    End Sub
    Friend Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    Public Function Contains(ByRef LocID As Integer) As Boolean
        ' The Integer ID is converted to the same text key AddLocation stored.
        Contains = mLocations.Contains(LocID)
    End Function
End Class
