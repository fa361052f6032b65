' A keyed collection of AvailableBin objects for one location, each stored under its BinID text,
' with add, lookup, membership test, removal and enumeration.
Imports System.Runtime.InteropServices
<Serializable(), ProgId("AvailableBins_NET.AvailableBins")> _
Public Class AvailableBins
    Implements System.Collections.IEnumerable
    Const MODNAME As String = "AvailableBins"
    Private mBins As Collection

    Friend Parent As AvailableLocation

    Public Function AddBin(ByRef BinID As String, Optional ByRef Qty As Double = 0) As AvailableBin
        Dim objBin As AvailableBin
        objBin = New AvailableBin
        objBin.Parent = Me

        objBin.BinID = BinID
        objBin.Qty = Qty

        ' Collection keys must be unique, so adding a BinID already present throws; Load_CheckQty
        ' checks Contains before calling this.
        mBins.Add(objBin, objBin.BinID)
        AddBin = objBin
    End Function

    Friend Sub Delete(ByRef BinID As Integer)
        ' The Integer ID is turned into text to match the key AddBin used; a missing key throws.
        mBins.Remove(CStr(BinID))
    End Sub

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = mBins.GetEnumerator
    End Function

    Default Public ReadOnly Property Bin(ByVal Index As Object) As AvailableBin
        Get
            ' Index is always converted to text, so a number looks up a BinID key, not a position.
            Bin = mBins(CStr(Index))
        End Get
    End Property

    Public Function Count() As Short
        Count = mBins.Count
    End Function

    Private Sub Class_Initialize_Renamed()
        mBins = New Collection
    End Sub
    Friend Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    Public Function Contains(ByRef BinID As String) As Boolean
        Contains = mBins.Contains(BinID)
    End Function
End Class
