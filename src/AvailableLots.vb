' A keyed collection of AvailableLot objects for one bin, each stored under its lot number, whose
' quantities AvailableBin.Qty sums once any exist.
Imports System.Runtime.InteropServices
<Serializable(), ProgId("AvailableLots_NET.AvailableLots")> _
Public Class AvailableLots
    Implements System.Collections.IEnumerable
    Const MODNAME As String = "AvailableLots"
    Private mLots As Collection

    Friend Parent As AvailableBin

    Public Function AddLot(ByRef LotNum As String, Optional ByRef Qty As Double = 0) As AvailableLot
        Dim objLot As AvailableLot
        objLot = New AvailableLot
        objLot.Parent = Me

        objLot.LotNum = LotNum
        objLot.Qty = Qty

        ' The lot number is the key, so adding one already present throws.
        mLots.Add(objLot, objLot.LotNum)
        AddLot = objLot
    End Function

    Friend Sub Delete(ByRef LotNum As String)
        mLots.Remove(LotNum)
    End Sub

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = mLots.GetEnumerator
    End Function

    Default Public ReadOnly Property Lot(ByVal Index As Object) As AvailableLot
        Get
            ' Unlike the other collections, Index is not converted to text: a number picks a lot
            ' by its 1-based position, a string by lot number.
            Lot = mLots(Index)
        End Get
    End Property

    Private Sub Class_Initialize_Renamed()
        mLots = New Collection
    End Sub
    Friend Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Public Function Contains(ByRef LotNum As String) As Boolean
        Contains = mLots.Contains(LotNum)
    End Function

    Public Function Count() As Integer
        Count = mLots.Count
    End Function
End Class
