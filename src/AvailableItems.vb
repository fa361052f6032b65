Imports System.Runtime.InteropServices
Imports NCDataTypes
<Serializable(), ProgId("AvailableItems_NET.AvailableItems")> _
Public Class AvailableItems
    Implements System.Collections.IEnumerable
    Const MODNAME As String = "AvailableItems"

    Public AvailableOnly As Boolean

    Private mItems As Collection

    Public objPrefs As CompanyPreference
    Public objFlds As CustomFields
    Public TicketField As String

    Public ReadOnly Property HasQuantity() As Boolean
        Get
            Dim Qty As Double = 0
            Dim Item As AvailableItem
            For Each Item In mItems
                Qty = Qty + Item.Qty
            Next

            ' A nonzero total counts, so a negative total also reports True.
            Return (Qty <> 0)
        End Get
    End Property
    Public Sub Clear()
        mItems = Nothing
        mItems = New Collection
    End Sub

    Public Function AddItem(ByRef ItemID As String) As AvailableItem
        Dim objItem As AvailableItem
        objItem = New AvailableItem
        objItem.Parent = Me

        ' The string is stored in an Integer, so a non-numeric ItemID throws.
        objItem.ID = ItemID

        ' Items are keyed by the ID as text, so a duplicate ID throws.
        mItems.Add(objItem, objItem.ID)

        AddItem = objItem
    End Function

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = mItems.GetEnumerator
    End Function

    Default Public ReadOnly Property Item(ByVal Index As Object) As AvailableItem
        Get
            ' The index is converted to text, so it is always a key lookup.
            Item = mItems(CStr(Index))
        End Get
    End Property

    Public Function Contains(ByRef Index As String) As Boolean
        Contains = mItems.Contains(Index)
    End Function

    Private Sub Class_Initialize_Renamed()
        mItems = New Collection
    End Sub
    Public Sub New(ByVal Ticket As String, ByRef CustFlds As CustomFields, ByRef CompanyPrefs As CompanyPreference)
        MyBase.New()
        ' A ticket missing from App.Sessions stops construction before any field is set.
        If App.Sessions.Contains(Ticket) = False Then
            Throw New Exception("Session expired.")
        End If
        objFlds = CustFlds
        objPrefs = CompanyPrefs
        TicketField = Ticket
        Class_Initialize_Renamed()
    End Sub

    ''' <summary>
    ''' Fills the tree item > location > bin > lot from tblItemAvailable for the comma-separated
    ''' ItemIDs at the comma-separated LocIDs ("" or "0" for every location). Each quantity is measured
    ''' as CheckType (TransformItemQuantity), divided by ConvRate when InDisplayUnits is set and raised
    ''' to 0 when negative with PutToMin. BinID and LotSer other than 0 and "" keep that bin or lot only;
    ''' AvailableOnly keeps bins and locations that are available. tblItemAvailable holds the current
    ''' stock, which serves every TranDate. FillsOrders (a document that fills sales orders) leaves out
    ''' what open order lines have committed, which limits what can be sold, not what can be shipped.
    ''' </summary>
    Public Sub Load_CheckQty(ByVal ItemIDs As String, ByVal LocIDs As String, ByVal CheckType As NC_CheckQtyType, ByVal TranDate As Date,
                             ByVal InDisplayUnits As Boolean, ByVal ConvRate As Double, Optional ByVal BinID As Integer = 0,
                             Optional ByVal LotSer As String = "", Optional ByVal AvailableOnly As Boolean = True, Optional ByVal PutToMin As Boolean = False,
                             Optional ByVal FillsOrders As Boolean = False)
        Me.AvailableOnly = AvailableOnly
        If Trim(ItemIDs) = "" Then Exit Sub
        Dim params As New List(Of SqlClient.SqlParameter)
        Dim committed As String = IIf(FillsOrders, "0", "a.[Committed]")
        Dim sql As String = "SELECT a.ItemID, b.LocID, l.LocLocation, l.LocIsAvailable, a.BinID, b.IsAvailable, b.IsDefault, a.LotSer, a.SumQty, " & _
            committed & " AS [Committed], a.Allocated, a.InTransit, a.RMA, a.WIP, s.Expiry, s.Description FROM tblItemAvailable a" & _
            " INNER JOIN tblBin b ON a.BinID = b.BinID INNER JOIN tblLocations l ON b.LocID = l.LocID" & _
            " LEFT JOIN tblItem_LotSer s ON s.ItemID = a.ItemID AND s.LotSer = a.LotSer" & _
            " WHERE a.ItemID IN (" & InList("@i", ItemIDs, params) & ")"
        If Trim(LocIDs) <> "" And Trim(LocIDs) <> "0" Then sql &= " AND b.LocID IN (" & InList("@l", LocIDs, params) & ")"
        If BinID <> 0 Then sql &= " AND a.BinID = @BinID" : params.Add(New SqlClient.SqlParameter("@BinID", BinID))
        If LotSer <> "" Then sql &= " AND a.LotSer = @LotSer" : params.Add(New SqlClient.SqlParameter("@LotSer", LotSer))
        If AvailableOnly Then sql &= " AND b.IsAvailable = 1 AND l.LocIsAvailable = 1"
        Dim sh As New SQLHelper
        Try
            For Each dr As DataRow In sh.GetDataSet(sql & " ORDER BY a.ItemID, b.LocID, a.BinID, a.LotSer", , , params.ToArray()).Tables(0).Rows
                Dim q As Double = TransformItemQuantity(dr("SumQty"), dr("Committed"), dr("Allocated"), dr("InTransit"), dr("RMA"), dr("WIP"), CheckType, objPrefs)
                If InDisplayUnits Then q = GetDisplayQty(ConvRate, q)
                If PutToMin And q < 0 Then q = 0
                Dim AI As AvailableItem = If(Contains(CStr(dr("ItemID"))), Item(dr("ItemID")), AddItem(CStr(dr("ItemID"))))
                Dim AL As AvailableLocation
                If AI.Locations.Contains(dr("LocID")) Then
                    AL = AI.Locations.Location(dr("LocID"))
                Else
                    AL = AI.Locations.AddLocation(dr("LocID"))
                    AL.name = Nlz(dr("LocLocation"), "")
                    AL.IsAvailable = Nlz(dr("LocIsAvailable"), True)
                End If
                Dim AB As AvailableBin = If(AL.Bins.Contains(CStr(dr("BinID"))), AL.Bins.Bin(dr("BinID")), AL.Bins.AddBin(CStr(dr("BinID"))))
                AB.IsAvailable = Nlz(dr("IsAvailable"), True)
                If Nlz(dr("IsDefault"), False) Then AL.DefaultBin = dr("BinID")
                If Nlz(dr("LotSer"), "") = "" Then
                    AB.Qty = AB.Qty + q
                Else
                    With AB.Lots.AddLot(CStr(dr("LotSer")), q)
                        .Expiry = Nlz(dr("Expiry"), Date.MinValue)
                        .Descrip = Nlz(dr("Description"), "")
                    End With
                End If
            Next
        Finally
            sh.CloseConnection()
        End Try
    End Sub

    ''' <summary>
    ''' The quantity of ItemID that dependencies (tblDependency) hold for a document line, as a bin
    ''' whose Qty and DepQty are that total: the line LineNo due on DueDate of document DocNo, or
    ''' every line of that document with ByItem.
    ''' </summary>
    Public Function Load_DepQty(ByVal DocNo As Integer, ByVal TranType As NC_TranType, ByVal LineNo As Short, ByVal DueDate As Date,
                                ByVal ItemID As Integer, ByVal ByItem As Boolean) As AvailableBin
        Dim sql As String = "SELECT SUM(Quantity) FROM tblDependency WHERE TargetID = @DocNo AND TargetTranType = @TranType AND DepItemID = @ItemID"
        If Not ByItem Then sql &= " AND TargetLineNo = @LineNo AND TargetDate = @DueDate"
        Dim sh As New SQLHelper
        Try
            Load_DepQty = New AvailableBin
            Load_DepQty.Qty = Nlz(sh.ExecScalar(sql, , , {New SqlClient.SqlParameter("@DocNo", DocNo), New SqlClient.SqlParameter("@TranType", CInt(TranType)),
                New SqlClient.SqlParameter("@ItemID", ItemID), New SqlClient.SqlParameter("@LineNo", LineNo), New SqlClient.SqlParameter("@DueDate", DueDate)}), 0)
            Load_DepQty.DepQty = Load_DepQty.Qty
        Finally
            sh.CloseConnection()
        End Try
    End Function

    ''' <summary>
    ''' One parameter per number of a comma-separated list, named Prefix and its position; returns
    ''' their names for an IN clause.
    ''' </summary>
    Private Shared Function InList(ByVal Prefix As String, ByVal List As String, ByVal Params As List(Of SqlClient.SqlParameter)) As String
        Dim names As New List(Of String)
        For Each s As String In Split(List, ",")
            names.Add(Prefix & names.Count)
            Params.Add(New SqlClient.SqlParameter(names(names.Count - 1), CInt(s)))
        Next
        Return String.Join(",", names)
    End Function

End Class
