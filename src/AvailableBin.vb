' A bin within an available location holds either a plain quantity or a set of lots, along with a
' dependency quantity and an availability flag. Its AvailableLots is created at construction with
' Parent pointing back to this bin.
Imports System.Runtime.InteropServices
<Serializable(), ProgId("AvailableBin_NET.AvailableBin")> _
Public Class AvailableBin
    Const MODNAME As String = "AvailableBin"

    Private mBinID As String

    Private mQty As Double
    Private mDepQty As Double

    Private mIsAvailable As Boolean

    Private mLots As AvailableLots

    Friend Parent As AvailableBins

    Public Property IsAvailable() As Boolean
        Get
            IsAvailable = mIsAvailable
        End Get
        Set(ByVal Value As Boolean)
            mIsAvailable = Value
        End Set
    End Property

    Public Property BinID() As String
        Get
            BinID = mBinID
        End Get
        Set(ByVal Value As String)
            mBinID = Value
        End Set
    End Property


    Public Property Qty() As Double
        Get
            ' Once any lot exists, mQty is ignored and Qty is the sum of the lot quantities (lots
            ' of 2 and 3.5 give 5.5); the setter still writes mQty, which shows only while there
            ' are no lots.
            If mLots.Count > 0 Then
                Dim Lot As AvailableLot
                For Each Lot In mLots
                    Qty = Qty + Lot.Qty
                Next
            Else
                Qty = mQty
            End If
        End Get
        Set(ByVal Value As Double)
            mQty = Value
        End Set
    End Property

    Public ReadOnly Property Lots() As AvailableLots
        Get
            Lots = mLots
        End Get

    End Property

    Public Property DepQty() As Double
        Get
            DepQty = mDepQty
        End Get
        Set(ByVal Value As Double)
            mDepQty = Value
        End Set
    End Property

    Private Sub Class_Initialize_Renamed()
        mLots = New AvailableLots
        mLots.Parent = Me
    End Sub
    Friend Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
End Class
