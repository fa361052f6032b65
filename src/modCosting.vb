' Allocates inventory for documents that depend on a given document, and keeps item average costs
' in step with fill lines. AllocatePartOf reads dependency rows and lot rows from one stored
' procedure. It links component lots to finished-goods lot numbers on each target work order, then
' saves each one. UpdateAvgCosts reads on-hand quantity and average cost for the fill lines' items
' and passes each row to UpdateFillLineItemAvgCost, which recomputes and writes the weighted
' average. AutoAllocateDeps loads availability once for all dependent items at a location, then
' allocates matching sales-order ship lines or work-order components. When a caller passes Conn,
' each routine builds SQLHelper(False), runs on that connection and transaction, and leaves it
' open; otherwise it makes its own helper and closes it.
Imports System.Data.SqlClient


Module modCosting
    Private Const MODNAME As String = "modCosting"


    ''' <summary>
    ''' The dependency rows must arrive grouped by TargetID, because a work order is loaded only
    ''' when TargetID differs from the previous row. A TargetID that shows up again later would be
    ''' loaded and saved a second time.
    ''' </summary>
    Public Function AllocatePartOf(ByVal DocNo As Long, ByVal TranType As NCDataTypes.NC_TranType, ByVal Ticket As String) As Boolean
        ' When you Ship from a work order you need to allocate correctly so the inventory becomes correct.
        ' If you have selected Ship item set to Lot/Ser for in the Inventory Accounting Preferences window then you need to specify at a minimum the
        ' number of units per lot for the AutoLot function to work correctly. Otherwise you'll be shipping all the items with the same lot number.
        ' if you allocate from the bins with no lot numbers then when you create the next product you may use the same lot number with the inventory from
        ' the bins with no lot numbers, pulled earlier when the lots are created in the work order.Otherwise when you correct it so
        ' the lot # is correct, the product inventory will remain the same, and you'll then ship the wrong products because the inventory
        ' is inaccurate. You need to assign lot #s immediately when you do your receiving and then create products that way and then ship.
        Const PROCNAME As String = MODNAME & ": AllocatePartOf: "
        Dim oDRLot As DataRow
        Dim oDTLots As DataTable = Nothing
        ' Despite its name, this holds the AllowNegInv value as it was on entry, so the Finally
        ' block can put it back.
        Dim bDontAllowNegInv As Boolean = Nothing
        Dim bShowLotSerPartOf As Boolean = Nothing
        Dim sSQL As String = Nothing
        Dim oDS As DataSet
        Dim oWork As WorkOrder = Nothing
        Dim Helper As New SQLHelper
        Dim TargetID As Long
        Dim oDRLoc As DataRow
        Dim oPref As CompanyPreference

        oPref = Nothing
        Try
            oPref = App.CompanyPrefs
            ' Both preferences are overridden only for this call, and the Finally block restores
            ' them even when an exception escapes.
            bDontAllowNegInv = oPref.GetValue("AllowNegInv", False)
            oPref.SetValue("AllowNegInv", True, "") 'Turn off so we can allocate the upcore inventory for allocate part of to work.+

            bShowLotSerPartOf = oPref.GetValue("ShowLotSerPartOf", True) 'doesn't show a window 
            oPref.SetValue("ShowLotSerPartOf", False, "")

            sSQL = " exec " & _
                   "sp_GetAllocatePartOfInfo " & DocNo & "," & CType(TranType, NCDataTypes.NC_TranType)
            oDS = Helper.GetDataSet(sSQL)

            ' The lot table is optional. When it is missing or empty, oDTLots stays Nothing and
            ' the lot reconciliation before each save is skipped.
            If modShared.DsTableHasRows(oDS, 1) Then oDTLots = oDS.Tables(1)
            For Each oDRLot In oDS.Tables(0).Rows
                ' A new TargetID first flushes the work order built so far (lot reconciliation,
                ' then Save) and only then loads the next one.
                If (TargetID <> oDRLot("TargetID")) Then
                    If (TargetID <> 0) Then
                        ' Every lot row is checked against the current work order, not only the
                        ' rows for its TargetID. A row whose LotSerCust5 is a different DocNo has
                        ' that lot number removed from the component's bin. A row for this DocNo
                        ' has the lot re-added with its PartOf link.
                        If (oDTLots IsNot Nothing AndAlso oDTLots.Rows.Count <> 0) Then
                            ' remove all previous lot info if there were no part ofs the first time around

                            For Each oDRLoc In oDTLots.Rows
                                If (oWork.DocNo <> CLng(oDRLoc("LotSerCust5"))) Then
                                    oWork.Processes(oDRLoc("TargetLineNo")).Components.Item(oDRLoc("DepItemID")).FillBins.Item(oDRLoc("ItemLotBinID")).Lots.Remove(oDRLoc("ILNoNumber"))
                                Else
                                    If (oWork.DocNo = oDRLoc("LotSerCust5")) Then
                                        ' Math.Abs makes the lot quantity positive whatever the
                                        ' stored sign, so an ILNoQuantity of -3 adds a lot of 3.
                                        oWork.Processes(oDRLoc("TargetLineNo")).Components.Item(oDRLoc("DepItemID")).FillBins.Item(oDRLoc("ItemLotBinID")).Lots.AddLot(oDRLoc("ILNoNumber"), "", #12:00:00 AM#, Math.Abs(oDRLoc("ILNoQuantity")), oDRLoc("ILNoPartOf"))
                                    End If
                                End If
                            Next oDRLoc
                        End If

                        oWork.Save() 'this will automatically allocate out of the bin with the lot 
                    End If

                    ' Loads the next target work order for editing under the user tied to Ticket.
                    ' It becomes oWork for all following rows with the same TargetID.
                    oWork = modShared.WorkOrderEdit(NCDataTypes.NC_TranType.NC_TranType_WO, oDRLot("TargetID"), App.GetUserObject(Ticket), Ticket)
                    TargetID = oDRLot("TargetID")
                End If

                ' The finished-goods fill needs at least its default bin before a PartOf lot can
                ' be added to it.
                If oWork.FillInfo.FillBins.Count = 0 Then
                    oWork.FillInfo.FillBins.Add(oWork.DefaultBin)
                End If

                ' Each distinct ILNoPartOf is added once, with quantity 1, to the default fill
                ' bin. Further rows with the same PartOf value do not add it again.
                If Not oWork.FillInfo.FillBins.Item(oWork.DefaultBin).Lots.Exists(oDRLot("ILNoPartOf")) Then
                    oWork.FillInfo.FillBins.Item(oWork.DefaultBin).Lots.AddLot(oDRLot("ILNoPartOf"), "", #12:00:00 AM#, 1)   ' add a lot with 1 item out of the default bin
                End If

                ' The PartOf link is set only when the component bin already holds that lot
                ' number. Otherwise the row changes nothing.
                If oWork.Processes(oDRLot("TargetLineNo")).Components.Item(oDRLot("DepItemID")).FillBins.Item(oDRLot("ItemLotBinID")).Lots.Exists(oDRLot("ILNoNumber")) Then
                    oWork.Processes(oDRLot("TargetLineNo")).Components.Item(oDRLot("DepItemID")).FillBins.Item(oDRLot("ItemLotBinID")).Lots(oDRLot("ILNoNumber")).PartOf = oDRLot("ILNoPartOf")
                End If
            Next oDRLot

            ' The loop saves a work order only when the next TargetID appears, so the last (or
            ' only) work order is reconciled and saved here. TargetID still 0 means no rows were
            ' returned.
            If (TargetID <> 0) Then
                If (oDTLots IsNot Nothing AndAlso oDTLots.Rows.Count <> 0) Then
                    ' remove all previous lot info if there were no part ofs the first time around
                    For Each oDRLoc In oDTLots.Rows
                        If (oWork.DocNo <> CLng(oDRLoc("LotSerCust5"))) Then
                            oWork.Processes(oDRLoc("TargetLineNo")).Components.Item(oDRLoc("DepItemID")).FillBins.Item(oDRLoc("ItemLotBinID")).Lots.Remove(oDRLoc("ILNoNumber"))

                        Else
                            If (oWork.DocNo = oDRLoc("LotSerCust5")) Then
                                oWork.Processes(oDRLoc("TargetLineNo")).Components.Item(oDRLoc("DepItemID")).FillBins.Item(oDRLoc("ItemLotBinID")).Lots.AddLot(oDRLoc("ILNoNumber"), "", #12:00:00 AM#, Math.Abs(oDRLoc("ILNoQuantity")), oDRLoc("ILNoPartOf"))
                            End If
                        End If
                    Next oDRLoc
                End If
                oWork.Save() 'this will automatically allocate out of the bin with the lot 
            End If

            AllocatePartOf = True
        Catch ex As Exception
            ' The exception is rethrown straight after, so callers see the exception rather than a
            ' False result.
            AllocatePartOf = False
            Throw ex
        Finally
            oDS = Nothing
            oDTLots = Nothing
            oDRLot = Nothing
            oDRLoc = Nothing
            oWork = Nothing
            ' oPref is Nothing only if reading CompanyPrefs failed, and then there is nothing to
            ' restore.
            If Not (oPref Is Nothing) Then
                oPref.SetValue("AllowNegInv", bDontAllowNegInv, "")
                oPref.SetValue("ShowLotSerPartOf", bShowLotSerPartOf, "")
            End If
            Helper.CloseConnection()
        End Try
    End Function
    ''' <summary>
    ''' Backs out the earlier fill, then adds the new one. Example: QOH 10, avgCost 5, OriginalQty
    ''' 2, QuantityPer 4 gives oldQOH 8 and value 50 - 8 = 42. Then Quantity 3 at Cost 6 gives
    ''' newQOH 11 and value 42 + 18 = 60, so avgCost is about 5.455.
    ''' </summary>
    Public Sub UpdateFillLineItemAvgCost(ByVal FI As FillLineItem, ByVal ItemId As Long, ByVal avgCost As Double, ByVal QOH As Double, Optional ByRef Conn As SqlConnection = Nothing, Optional ByRef Tran As SqlTransaction = Nothing)
        Const PROCNAME As String = MODNAME & ":" & "UpdateFillLineItemAvgCost"
        Dim Helper As SQLHelper
        Dim oldQOH As Double
        Dim newQOH As Double
        Dim newValue As Double
        ' The stock value before any change, used unchanged when the line has no earlier posting.
        Dim oldValue As Double = QOH * avgCost
        Dim sSQL As String

        ' QOH holds the line's earlier posting (OriginalQty at the original cost, kept in
        ' QuantityPer), which is taken out first: oldQOH is what is on hand without it.
        If FI.OriginalQty <> 0 Then
            oldQOH = QOH - FI.OriginalQty
            ' Backing out the earlier posting leaves no stock, so the cost is reset to 0 rather
            ' than divided by zero.
            If oldQOH = 0 Then
                avgCost = 0
                newValue = 0
            Else
                newValue = avgCost * QOH - FI.OriginalQty * FI.QuantityPer
                avgCost = newValue / oldQOH
            End If
        Else
            oldQOH = QOH
            newValue = oldValue
        End If


        ' FI.Quantity is added as it stands. If it exactly cancels oldQOH, the branch below sets
        ' the cost to 0 and skips the division.
        newQOH = oldQOH + FI.Quantity
        If newQOH = 0 Then
            avgCost = 0
        Else
            newValue = newValue + (FI.Quantity * FI.Cost)
            avgCost = newValue / newQOH
        End If
        ' A supplied Conn means the caller owns the connection and transaction, so the helper must
        ' neither open its own nor close it.
        If Conn Is Nothing Then
            Helper = New SQLHelper
        Else
            Helper = New SQLHelper(False)
        End If
        Try
            ' The new average overwrites AverageCost for this one inventory row. Quantity on hand
            ' is not written here.
            sSQL = " Update  iteminventory set AverageCost =" & avgCost & " where NCItemInventoryID = " & ItemId
            Helper.ExecNonQuery(sSQL, Conn, Tran)
        Catch ex As Exception
            Throw ex
        Finally
            If Conn Is Nothing Then
                Helper.CloseConnection()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Returns True as soon as a selected row has a null quantity or cost. Processing stops there,
    ''' and rows handled before it keep their updated costs. Returns False otherwise, including when
    ''' no rows are selected.
    ''' </summary>
    Public Function UpdateAvgCosts(ByVal f As FillLineItems, ByVal Ticket As String, Optional ByRef Conn As SqlConnection = Nothing, Optional ByRef Tran As SqlTransaction = Nothing) As Boolean
        Const PROCNAME As String = MODNAME & ":" & "UpdateAvgCosts"
        Dim oDS As DataSet
        Dim Helper As SQLHelper
        Dim oDT As DataTable
        Dim sSQL As String
        Dim oFI As FillLineItem
        Dim i As Integer
        Dim ReadQty As Double
        Dim avgCost As Double
        Dim ItemId As Long
        Dim rowsHaveNul As Boolean
        ' The session for Ticket supplies objShare. Its TranType is read late-bound below to
        ' decide how rows map to fill lines.
        Dim oTran As SessionObjects = CType(App.Sessions.Item(Ticket), SessionObjects)
        Dim objShareLocal As Object = oTran.objShare
        Dim itemStrings As String

        If Conn IsNot Nothing Then
            Helper = New SQLHelper(False)
        Else
            Helper = New SQLHelper
        End If

        ' The comma-separated ID list from modShared.GetItemString is placed directly into the IN
        ' clause of the query.
        itemStrings = modShared.GetItemString(f, False)
        Try
            sSQL = "SELECT NCItemInventoryID, QuantityOnHand, AverageCost " & _
                "From ItemInventory " & _
                " WHERE  (NCItemInventoryID IN (" & itemStrings & ")) AND (NCItemTypeID = 45 OR NCItemTypeID = 10)" 'item can be stock or just BOM
            oDS = Helper.GetDataSet(sSQL, Conn, Tran)

        Catch ex As Exception
            Throw ex
        Finally
            If Conn Is Nothing Then
                Helper.CloseConnection()
            End If
        End Try

        If modShared.DsTableHasRows(oDS) Then
            oDT = oDS.Tables(0)
            For i = 0 To oDT.Rows.Count - 1
                Dim oTSessionObject As Object = objShareLocal
                ' For transaction types flagged by FillLineTranTypeException, the inventory ID
                ' itself is the collection key. Otherwise f.ItemIDExists turns it into the key
                ' that Exists and Item use.
                If modShared.FillLineTranTypeException(oTSessionObject.TranType) Then ' We Must come here becuase the Fill Line Item Added from FillLineItemWindow.vb
                    ItemId = CLng(oDT.Rows(i)(0))
                Else
                    ItemId = f.ItemIDExists(CInt(CLng(oDT.Rows(i)(0))), 0)
                End If
                ' Inventory rows with no matching fill line are skipped.
                If f.Exists(ItemId) Then
                    oFI = f.Item(CInt(ItemId))
                    ' Only lines with a positive quantity change the average. Zero or negative
                    ' lines leave the stored cost as it is.
                    If oFI.Quantity > 0 Then
                        If (IsDBNull(oDT.Rows(i)(1)) Or IsDBNull(oDT.Rows(i)(2))) Then
                            rowsHaveNul = True
                            Exit For
                        Else
                            ReadQty = CDbl(oDT.Rows(i)(1))
                            avgCost = CDbl(oDT.Rows(i)(2))
                            ' Passes the caller's Conn and Tran through, so the cost update runs
                            ' in the same transaction as the read.
                            Call UpdateFillLineItemAvgCost(oFI, CLng(oDT.Rows(i)(0)), avgCost, ReadQty, Conn, Tran)
                        End If
                    End If
                End If
            Next
        End If
        Return rowsHaveNul
    End Function

    ''' <summary>
    ''' Returns "" on success. bAllocated is only ever switched from False to True, so a caller must
    ''' pass False to learn whether anything changed.
    ''' </summary>
    Public Function AutoAllocateDeps(ByVal DocNo As Long, ByVal TranType As NCDataTypes.NC_TranType, ByVal LocID As Long, ByRef bAllocated As Boolean, ByVal Ticket As String) As String
        Const PROCNAME As String = MODNAME & ":" & "AutoAllocateDeps"
        Dim SOS As New SalesOrder(Ticket, App.CompanyPrefs, App.CustomFields)
        Dim Work As New WorkOrder(Ticket, App.CompanyPrefs, App.CustomFields) 'will only work in Plant
        Dim SD As ShipDoc = New ShipDoc(Ticket, App.CompanyPrefs, App.CustomFields)
        Dim oSalesLoc As Location = New Location(Ticket, App.CompanyPrefs, App.CustomFields)
        Dim AI As AvailableItems = New AvailableItems(Ticket, App.CustomFields, App.CompanyPrefs)
        Dim FI As FillLineItem
        Dim l As Long
        Dim DepTranType As NCDataTypes.NC_TranType
        Dim i As Integer
        Dim OLI As OrderLineItem
        Dim WOP As WOProcess
        Dim SDates As ItemShipDate
        Dim SDoc As Long
        Dim sItems As String = ""
        Dim oDS As DataSet
        Dim oDSShip As DataSet
        Dim oDR As DataRow
        Dim oHelper As SQLHelper = Nothing
        Dim SQL As String
        Dim OrderRef As NCDataTypes.DependencyInfo
        Dim ItemShipTo As ItemShipTo

        Try
            oHelper = New SQLHelper
            oSalesLoc.Load(LocID, False, False)
            'ticket 9516 As an Allocate wants to create a Ship document, I need to check if a Ship Document has already been created from FL.
            SQL = " exec sp_GetDepDocs " & DocNo & "," & CType(TranType, NCDataTypes.NC_TranType)
            oDS = oHelper.GetDataSet(SQL)
            If modShared.DsTableHasRows(oDS) Then
                For Each oDR In oDS.Tables(0).Rows
                    sItems = sItems & "," & oDR("DepItemID")
                Next
            End If
            ' Mid drops the leading comma: items 5 and 9 give ",5,9", which becomes "5,9".
            sItems = Mid(sItems, 2)
            ' Availability is loaded once for every dependent item at LocID. The same AI object is
            ' then passed to each Allocate call below.
            AI.Load_CheckQty(sItems, CStr(LocID), NCDataTypes.NC_CheckQtyType.NC_SumBinLot, Nothing, False, 1, 0, "", True, False)
            'ticket 9516 done
            For Each oDR In oDS.Tables(0).Rows
                ' The target document is reloaded only when the transaction type or the target ID
                ' changes from the previous row.
                If (DepTranType <> oDR("TargetTranType")) Or _
                    (DepTranType = oDR("TargetTranType") And l <> oDR("TargetID")) Then
                    l = oDR("TargetID")
                    DepTranType = CType(oDR("TargetTranType"), NCDataTypes.NC_TranType)

                    ' Any target type other than a work order is loaded as a sales order.
                    If DepTranType = NCDataTypes.NC_TranType.NC_TranType_WO Then
                        Work.Load(NCDataTypes.NC_TranType.NC_TranType_WO, l, True)
                    Else
                        SOS.Load(NCDataTypes.NC_TranType.NC_TranType_SalesOrder, l, True)
                    End If
                End If

                If DepTranType = NCDataTypes.NC_TranType.NC_TranType_SalesOrder Then
                    i = 0
                    SOS.Activate()
                    ' Only sales orders with no location (0) or with this location are allocated.
                    If SOS.Location = 0 Or _
                        SOS.Location = LocID Then
                        For Each OLI In SOS.LineItems
                            i = i + 1
                            ' TargetLineNo is matched against the 1-based position of the line in
                            ' LineItems, counted by i.
                            If i = oDR("TargetLineNo") Then
                                For Each SDates In OLI.ShipDates
                                    If SDates.ShipDate = oDR("TargetDate") Then
                                        For Each ItemShipTo In SDates.ShipToAddr
                                            With OrderRef
                                                .DocNo = SOS.DocNo
                                                .TranType = SOS.TranType
                                                .ItemID = OLI.ItemID
                                                .LineNo = CShort(i)
                                                .ShipDate = SDates.ShipDate
                                                .ShiptoID = ItemShipTo.ShipToAddr
                                                ' Looks for a ship document already made for this
                                                ' order, date, ship-to, customer, location, item and
                                                ' line, so a second one is not created.
                                                SQL = " exec sp_GetExistingShipDocNo " & OrderRef.DocNo & "," & CType(NCDataTypes.NC_TranType.NC_TranType_SalesOrder, NCDataTypes.NC_TranType) & ","
                                                SQL = SQL & modShared.FixField(.ShipDate, NCDataTypes.NCFieldType.ncDate) & "," & OrderRef.ShiptoID & "," & SOS.Customer & "," & LocID & "," & OrderRef.ItemID & "," & OrderRef.LineNo
                                                oDSShip = oHelper.GetDataSet(SQL)
                                                SDoc = 0
                                                If modShared.DsTableHasRows(oDSShip) Then
                                                    SDoc = oDSShip.Tables(0).Rows(0).Item("SDID")
                                                End If
                                                oDSShip = Nothing
                                                If SDoc <> 0 Then
                                                    SD.Load(NCDataTypes.NC_TranType.NC_TranType_Shipping, SDoc, True)
                                                    SD.Activate()
                                                    FI = SD.LineItems.GetLineItemByOrder(OrderRef)
                                                    If FI Is Nothing Then
                                                        mDontFireShipGreaterThanOrdered = True
                                                        ' The line is added with zero quantities. Ordered
                                                        ' and previously shipped quantities are then copied
                                                        ' from the ship-to entry, and OrderRef ties the line
                                                        ' back to the order.
                                                        FI = SD.LineItems.AddLine(OLI.ItemID, OLI.Description, 0, OLI.Price, 0, 0, False, 0)
                                                        FI.HasDeps = SDates.Dependency.Count > 0
                                                        App.CustomFields.CopyCustomFields(OLI.CustomFieldTable, OLI, FI.CustomFieldTable, FI)
                                                        FI.FrQtyOrdered = ItemShipTo.QtyOrdered
                                                        FI.ShippedPrev = ItemShipTo.QtyShipped
                                                        FI.OrderRef = OrderRef
                                                    End If
                                                Else
                                                    SD = Nothing
                                                    ' With no existing ship document, the sales order
                                                    ' prepares one for this date, ship-to and location,
                                                    ' and the order's line is then looked up in it.
                                                    SD = SOS.PrepareShipDoc(SDates.ShipDate, ItemShipTo.ShipToAddr, LocID)
                                                    SD.Activate()
                                                    FI = SD.LineItems.GetLineItemByOrder(OrderRef)
                                                End If
                                                If FI IsNot Nothing Then
                                                    FI.Allocate(AI, oSalesLoc, -1, NCDataTypes.NC_CheckQtyType.NC_SumBinLot, False, False, 0, "")
                                                    ' Allocation counts as having happened when it
                                                    ' leaves Quantity different from OriginalQty.
                                                    If Not bAllocated Then bAllocated = FI.OriginalQty <> FI.Quantity
                                                    ' Each ship-to's ship document is saved right after
                                                    ' its line is allocated.
                                                    SD.Save(False)
                                                End If
                                            End With
                                        Next
                                        ' Only the first ship date equal to TargetDate is used,
                                        ' and then the line scan stops as well.
                                        Exit For
                                    End If
                                Next
                                Exit For
                            End If
                        Next
                    End If
                Else
                    ' Allocates only the first component with DepItemID, inside the first process
                    ' at LocID whose ProcessID equals TargetLineNo.
                    Work.Activate()
                    For Each WOP In Work.Processes
                        If WOP.LocationID = LocID Then
                            If WOP.ProcessID = oDR("TargetLineNo") Then
                                For Each FI In WOP.Components
                                    If FI.ItemID = oDR("DepItemID") Then
                                        FI.Allocate(AI, oSalesLoc, -1, NCDataTypes.NC_CheckQtyType.NC_SumBinLot, False, False, 0, "")
                                        If Not bAllocated Then bAllocated = FI.OriginalQty <> FI.Quantity
                                        Exit For
                                    End If
                                Next
                                Exit For
                            End If
                        End If
                    Next
                    ' The work order is saved once for every dependency row, whether or not a
                    ' component matched.
                    Work.Save()
                End If
            Next
            Return ""

        Catch ex As Exception
            ' The message is set as the return value, but the rethrow means callers receive the
            ' exception instead.
            AutoAllocateDeps = ex.Message
            Throw ex
        Finally
            oDS = Nothing
            oDSShip = Nothing
            SOS = Nothing
            Work = Nothing
            SD = Nothing
            AI = Nothing
            oSalesLoc = Nothing
            ' oHelper is Nothing only if creating it failed, so the connection is closed only when
            ' one was made.
            If Not IsNothing(oHelper) Then oHelper.CloseConnection()
        End Try
    End Function
End Module
