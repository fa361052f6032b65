' Exposes a location ID and a loosely typed status list as read-only values, and also keeps lots
' and transactions as late-bound Object fields that have no accessor.
Imports System.Runtime.InteropServices

<Serializable(),  _
ProgId("LocationInfoList_NET.LocationInfoList")>  _
Public Class LocationInfoList

#Region "Constants, Members and Property Accessors"

    Private Const MODNAME As String = "LocationInfoList"
    Private mLocationID As Integer
    ''' <summary>
    ''' Because the type is Object, callers of StatusList get a late-bound value whose members are
    ''' resolved at run time.
    ''' </summary>
    Private mStatus As Object
    Private mLots As Object
    Private mTransactions As Object

    Public ReadOnly Property LocationID() As Integer
        Get
            LocationID = mLocationID
        End Get
    End Property

    Public ReadOnly Property StatusList() As Object
        Get
            StatusList = mStatus
        End Get
    End Property

#End Region
#Region "Constructors, Destructors and Initializers"
#End Region
#Region "Methods"
#End Region

End Class
