Imports System.Runtime.InteropServices
Imports NCDataTypes
''' <summary>
''' The ProgId attribute gives the class a fixed COM name, and Serializable lets an item be
''' serialized along with its locations.
''' </summary>
<Serializable(), ProgId("AvailableItem_NET.AvailableItem")> _
Public Class AvailableItem
    Const MODNAME As String = "AvailableItem"

    Private mID As Integer

    ''' <summary>
    ''' The constructor creates this and Clear replaces it, so Qty, HasLots and Locations never see
    ''' Nothing after New.
    ''' </summary>
    Private mLocations As AvailableLocations

    ''' <summary>
    ''' The owning collection sets this link. A lot's CustomField passes through it on the way to
    ''' objFlds, so custom fields fail while it is unset.
    ''' </summary>
    Friend Parent As AvailableItems

    Friend Function Clear() As Boolean
        ' This drops all locations and gives the new empty set a parent link.
        mLocations = Nothing
        mLocations = New AvailableLocations
        mLocations.Parent = Me
    End Function

    Public Property ID() As Integer
        Get
            ID = mID
        End Get
        Set(ByVal Value As Integer)
            mID = Value
        End Set
    End Property

    Public ReadOnly Property Locations() As AvailableLocations
        Get
            Locations = mLocations
        End Get
    End Property
    Public ReadOnly Property Qty() As Double
        Get
            Dim objLoc As AvailableLocation
            ' An item with no locations has a quantity of 0.
            For Each objLoc In mLocations
                ' Each location's Qty is itself a sum over its bins. For example, locations
                ' holding 3 and 4.5 give 7.5.
                Qty = Qty + objLoc.Qty
            Next
        End Get
    End Property

    ''' <summary>
    ''' This is the default property, so item(rate) converts the total from Qty through
    ''' GetDisplayQty.
    ''' </summary>
    Default Public ReadOnly Property DisplayQty(ByVal ConvRate As Double) As Double
        Get
            DisplayQty = GetDisplayQty(ConvRate, _
                                       Me.Qty)
        End Get
    End Property

    Public ReadOnly Property HasLots() As Boolean
        Get
            Dim oLoc As AvailableLocation
            Dim oBin As AvailableBin
            ' This is true as soon as any bin in any location holds at least one lot.
            For Each oLoc In mLocations
                For Each oBin In oLoc.Bins
                    If oBin.Lots.Count > 0 Then
                        Return True
                    End If
                Next
            Next
            Return False
        End Get
    End Property

    Private Sub Class_Initialize_Renamed()
        mLocations = New AvailableLocations
        mLocations.Parent = Me
    End Sub
    ''' <summary>
    ''' Class_Initialize_Renamed runs here, so the empty collection and its parent link exist before
    ''' any caller can add to it.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()
        mLocations = Nothing
    End Sub
End Class
