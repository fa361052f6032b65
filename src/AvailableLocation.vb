Imports System.Runtime.InteropServices
''' <summary>
''' Like the item, this class has a fixed COM ProgId and can be serialized together with its bins.
''' </summary>
<Serializable(), ProgId("AvailableLocation_NET.AvailableLocation")> _
Public Class AvailableLocation
    Const MODNAME As String = "AvailableLocation"

    Private mLocID As Integer
    Private mLoc As String

    ''' <summary>
    ''' This is a plain stored number and is never checked against the contents of Bins.
    ''' </summary>
    Private mDefaultBin As Integer
    ''' <summary>
    ''' This is only a flag. Qty and DisplayQty add up the bins whether it is True or False.
    ''' </summary>
    Private mIsAvailable As Boolean

    ''' <summary>
    ''' QtyAllocated is kept separately and is never subtracted from Qty.
    ''' </summary>
    Private mQtyAllocated As Double

    Private mBins As AvailableBins

    ''' <summary>
    ''' The owning AvailableLocations sets this link. It is one of the hops a lot's CustomField
    ''' takes up the tree.
    ''' </summary>
    Friend Parent As AvailableLocations

    Public Property DefaultBin() As Integer
        Get
            DefaultBin = mDefaultBin
        End Get
        Set(ByVal Value As Integer)
            mDefaultBin = Value
        End Set
    End Property

    Public Property IsAvailable() As Boolean
        Get
            IsAvailable = mIsAvailable
        End Get
        Set(ByVal Value As Boolean)
            mIsAvailable = Value
        End Set
    End Property
    ''' <summary>
    ''' The lowercase name is backed by mLoc, and nothing checks whether it is empty or unique.
    ''' </summary>
    Public Property name() As String
        Get
            name = mLoc
        End Get
        Set(ByVal Value As String)
            mLoc = Value
        End Set
    End Property

    Public Property LocationID() As Integer
        Get
            LocationID = mLocID
        End Get
        Set(ByVal Value As Integer)
            mLocID = Value
        End Set
    End Property

    Public ReadOnly Property Qty() As Double
        Get
            Dim objBin As AvailableBin
            ' The sum of the bin quantities, or 0 when there are no bins.
            For Each objBin In Me.Bins
                ' For example, bins of 2 and 5 give 7. Because the property's own return variable
                ' starts at 0, an empty Bins collection yields 0.
                Qty = Qty + objBin.Qty
            Next
        End Get
    End Property

    Public Property QtyAllocated() As Double
        Get
            QtyAllocated = mQtyAllocated
        End Get
        Set(ByVal Value As Double)
            mQtyAllocated = Value
        End Set
    End Property

    Public ReadOnly Property Bins() As AvailableBins
        Get
            Bins = mBins
        End Get
    End Property

    ''' <summary>
    ''' This is the default property, so location(rate) passes this location's bin total to
    ''' GetDisplayQty along with the rate.
    ''' </summary>
    Default Public ReadOnly Property DisplayQty(ByVal ConvRate As Double) As Double
        Get
            DisplayQty = GetDisplayQty(ConvRate, _
                                   Me.Qty)
        End Get
    End Property

    Private Sub Class_Initialize_Renamed()
        ' The parent link lets bins and lots walk up to the item tree.
        mBins = New AvailableBins
        ' Without this link, any lot under these bins could not reach objFlds.
        mBins.Parent = Me
    End Sub
    ''' <summary>
    ''' Locations are created only through AvailableLocations.AddLocation.
    ''' </summary>
    Friend Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

End Class
