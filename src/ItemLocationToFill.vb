'************************************************************************************
'   Product:    Advanced Obsolescence Library
'   File:       ItemLocationToFill.cls
'   Purpose:    Implimentation for the ItemLocationToFill collects to hold items
'
'   Created     4/03/03 
'************************************************************************************
<System.Runtime.InteropServices.ProgID("ItemLocationToFill_NET.ItemLocationToFill")> _
Public Class ItemLocationToFill
    Const MODNAME As String = "ItemLocationToFill"

    ''' <summary>
    ''' Also the key under which ItemLocationsToFill.AddItem stores this entry; that method sets it
    ''' from an Integer, so it holds the number as text.
    ''' </summary>
    Private mLocationID As String
    Private mLocation As String
    Private mQty As Double
    ''' <summary>
    ''' Set by ItemLocationsToFill.AddItem when the entry is created.
    ''' </summary>
    Private mParent As ItemLocationsToFill

    Friend Property Parent() As ItemLocationsToFill
        Get
            Parent = mParent
        End Get
        Set(ByVal Value As ItemLocationsToFill)
            mParent = Value
        End Set
    End Property

    ''' <summary>
    ''' Changing LocationID after AddItem does not change the collection key.
    ''' </summary>
    Public Property LocationID() As String
        Get
            LocationID = mLocationID
        End Get
        Set(ByVal Value As String)
            mLocationID = Value
        End Set
    End Property

    Public Property Location() As String
        Get
            Location = mLocation
        End Get
        Set(ByVal Value As String)
            mLocation = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored as given, with no range check.
    ''' </summary>
    Public Property Qty() As Double
        Get
            Qty = mQty
        End Get
        Set(ByVal Value As Double)
            mQty = Value
        End Set
    End Property
End Class
