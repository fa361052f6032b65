' Holds one rate entry of a price level: an item or interval number, a rate and its database ID,
' with a back link to PriceLevelDetails. Both value setters go through ChangeVal together with
' mHasChanged. The rate setter validates against the price level type found through the parent
' chain. Load fills the fields from query results and then clears mHasChanged; IsNew starts True
' for every instance.
Imports System.Data.SqlClient

'************************************************************************************
'   Product:    Advanced Obsolescence Library
'   File:       PriceLevelDetail.cls
'   Purpose:    Implimentation for the PriceLevelDetail objects
'       Used to help calculate based on the PriceLevel definitions.  Pricelevels
'       allow us to get the Selling price for a particular item for a particular
'       group of Customers
'
'   Created     11/04/08    
'************************************************************************************
<Serializable(), _
System.Runtime.InteropServices.ProgID("PriceLevelDetail_NET.PriceLevelDetail")> Public Class PriceLevelDetail
    Const MODNAME As String = "PriceLevelDetail"

    Private mID As Integer
    Private mItem As Integer
    Private mRate As Double
    Private mHasChanged As Boolean
    Private mParent As PriceLevelDetails
    Private mIsNew As Boolean

    Public Property Parent() As PriceLevelDetails
        Get
            Parent = mParent
        End Get
        Set(ByVal Value As PriceLevelDetails)
            mParent = Value
        End Set
    End Property

    Public Property ItemOrInterval() As Integer
        Get
            ItemOrInterval = mItem
        End Get
        Set(ByVal Value As Integer)
            mItem = ChangeVal(True, mItem, Value, mHasChanged, False, "")
        End Set
    End Property

    Public Property Rate_Renamed() As Double
        Get
            Rate_Renamed = mRate
        End Get
        Set(ByVal Value As Double)
            Dim lPrVal As Integer

            ' Reads the price level type through Parent.Parent, so both parents must be set before
            ' any rate is assigned, including through Load.
            lPrVal = Parent.Parent.PriceLevelType.ID

            ' Negative rates are refused and 0 is allowed; when the type ID is 80 the rate is
            ' compared against 1, so 0.25 passes and 1.5 is refused.
            If Value < 0 Then
                RaiseError(527, MODNAME & ":Rate", "The Rate must be positive.")
                Exit Property
            ElseIf lPrVal = 80 And Value > 1 Then
                RaiseError(527, MODNAME & ":Rate_PriceLevel", "The Rate must be less than 100.")
                Exit Property
            End If

            mRate = ChangeVal(True, mRate, Value, mHasChanged, False, "")
        End Set
    End Property

    Public Property ID() As Integer
        Get
            ID = mID
        End Get
        Set(ByVal Value As Integer)
            mID = Value
        End Set
    End Property

    Public Property HasChanged() As Boolean
        Get
            HasChanged = mHasChanged
        End Get
        Set(ByVal Value As Boolean)
            mHasChanged = Value
        End Set
    End Property

    Friend Property IsNew() As Boolean
        Get
            IsNew = mIsNew
        End Get
        Set(ByVal Value As Boolean)
            mIsNew = Value
        End Set
    End Property

    'loads the data from a query
    Friend Sub Load(ByRef Item As Integer, ByRef Rate_Renamed As Double, ByRef ID As Integer)

        ' The item number bypasses ChangeVal while the rate goes through the property, so its
        ' checks apply on load too.
        mItem = Item
        Me.Rate_Renamed = Rate_Renamed
        mID = ID
        ' Cleared last so values set while loading do not count as changes.
        mHasChanged = False

    End Sub

    Private Sub Class_Initialize_Renamed()
        ' IsNew is True for every new instance until Friend code clears it.
        mIsNew = True
    End Sub

    Public Sub New()
        Class_Initialize_Renamed()
    End Sub
End Class
