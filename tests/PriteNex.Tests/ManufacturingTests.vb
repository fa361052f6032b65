''' <summary>
''' Bills of materials, work orders and production, labour time, and MRO orders.
''' </summary>
<Collection("Database")>
Public Class ManufacturingTests
    Public Sub New()
        Host.Start()
    End Sub

    ''' <summary>
    ''' Every item made here has average cost 2, which the cost, margin and total figures below are
    ''' built on.
    ''' </summary>
    Private Shared Function NewItem(ByVal name As String, ByVal price As Decimal) As Integer
        Return CInt(Scalar("INSERT INTO ItemInventory (Name, FullName, NCItemTypeID, MakeUseTypeID, NCUnitOfMeasureID, Price, AverageCost) VALUES ('" &
                           name & "', '" & name & "', 10, 1, 1, " & price & ", 2); SELECT @@IDENTITY"))
    End Function

    <Fact>
    Public Sub MRO_IsSavedLoadedApprovedAndTotalled()
        Dim cust As Integer = CustomerWithAddress("Repair Client")
        Dim vendor As Integer = CInt(Scalar("INSERT INTO Vendor (Name) VALUES ('Repair Shop'); SELECT @@IDENTITY"))
        Dim mro As New MRO(Admin(), App.CompanyPrefs, App.CustomFields)
        mro.AddNew(NC_TranType.NC_TranType_MRO)
        mro.Customer = cust
        mro.Vendor = vendor
        mro.LineItems.AddLine(NewItem("Repair Kit", 15), "", 2)
        ' TotalPrice 30 = 2 × 15. TotalCost 4 = 2 × the average cost of 2.
        Assert.Equal(30.0, mro.TotalPrice())
        Assert.Equal(4.0, mro.TotalCost())
        Assert.True(mro.Save())
        mro.LineItems(1).Comment = "first"
        Assert.True(mro.Save())
        Dim again As New MRO(Admin(), App.CompanyPrefs, App.CustomFields)
        again.Load(NC_TranType.NC_TranType_MRO, mro.DocNo)
        Assert.Equal(cust, again.Customer)
        Assert.Equal(2.0, again.LineItems(1).QtyOrdered)
        again.LineItems(1).Comment = "rush"
        ' Sold by the case of 12 at 180, the line reads back 180.
        again.LineItems(1).ConversionRate = 12
        again.LineItems(1).Price = 180
        Assert.Equal(180.0, again.LineItems(1).Price)
        Assert.True(again.Save())
        ' Saving the loaded order again updates its one item row instead of adding another.
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tblMROItem WHERE MROIMROID = " & mro.DocNo)))
        ' Setting IsApproved writes to tblMRO at once. The query right after finds it without a
        ' Save.
        again.IsApproved = True
        Assert.True(CBool(Scalar("SELECT MROIsApproved FROM tblMRO WHERE MROID = " & mro.DocNo)))
        ' A sales rep's pick of a customer with no data passes the rep check and ends in the invalid-customer error.
        Dim rep As Integer = CInt(Scalar("INSERT INTO [User] (UserName, SalesRepID, SOAccess) VALUES ('MRO rep', 1, 2); SELECT @@IDENTITY"))
        Dim byRep As New MRO(Host.SignIn("mro.rep@example.com", rep), App.CompanyPrefs, App.CustomFields)
        byRep.AddNew(NC_TranType.NC_TranType_MRO)
        ' No customer has this ID, so the setter throws.
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() byRep.Customer = cust + 1000)
        Assert.StartsWith("Error : Error: Could not get customer", ex.Message)
    End Sub

    <Fact>
    Public Sub BillOfMaterials_IsSavedWithItsItemAndLoadedAgain()
        Dim process As Integer = CInt(Scalar("INSERT INTO tblProcess (ProcessName, LocationID) VALUES ('Assemble table', 10); SELECT @@IDENTITY"))
        Dim leg As Integer = NewItem("Table Leg", 5)
        Dim top As Integer = NewItem("Table Top", 20)
        Dim table As New Item(Admin(), App.CompanyPrefs, App.CustomFields)
        table.AddNew()
        table.Name = "Table"
        table.GroupID = 3
        With table.ItemBOM.Processes.Load(0, process, 10, "Glue and screw", "Assemble table", 30, 3)
            .Components.Load(0, leg, "Table Leg", 4, "legs", 1, 1, 1, 2, NC_ItemType.NC_ItemType_InventoryPart)
            .Components.Load(0, top, "Table Top", 1, "top", 1, 1, 1, 2, NC_ItemType.NC_ItemType_InventoryPart)
        End With
        ' Parts cost 10 = 4 legs × 2 + 1 top × 2.
        Assert.Equal(10.0, table.ItemBOM.TotalPartsCost)
        table.Price = 40
        ' Margin 30 = price 40 − cost 10. Markup 300 = 30 / 10 × 100.
        Assert.Equal({10.0, 30.0, 300.0}, {table.ItemBOM.TotalCost, table.ItemBOM.Margin, table.ItemBOM.Markup})
        Assert.True(table.Save())
        Assert.Equal(10.0, CDbl(Scalar("SELECT PurchaseCost FROM ItemInventory WHERE NCItemInventoryID = " & table.ID)))

        Dim again As Item = New Item(Admin(), App.CompanyPrefs, App.CustomFields).Load(table.ID)
        Dim steps = again.ItemBOM.Processes.Cast(Of BOMProcess).ToList()
        Assert.Equal(process, steps.Single().ProcessID)
        Assert.Equal({4.0, 1.0}, steps.Single().Components.Cast(Of BOMComponent).Select(Function(c) c.QuantityPer).ToArray())
        ' Components are deleted by their item ID as a string.
        steps.Single().Components.Delete(CStr(top))
        again.SalesDesc = "Three-legged?"
        Assert.True(again.Save())
        ' The component count over the table's BOM drops to one, so the deleted top is gone from
        ' the database too.
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tblBOMComponents c JOIN tblBOMProcess p ON p.BOMProcessID = c.BOMProcessID JOIN tblBOM b ON b.BOMID = p.BOMID WHERE b.ItemID = " & table.ID)))
    End Sub

    Private Shared Function ItemNamed(ByVal name As String) As Integer
        ' The item is found by exact name. TableWithBOM prefixes its part names, so the names stay
        ' unique across tests.
        Return CInt(Scalar("SELECT NCItemInventoryID FROM ItemInventory WHERE Name = '" & name & "'"))
    End Function

    ''' <summary>What the ledger holds of an item, over all documents and bins.</summary>
    Private Shared Function InStock(ByVal item As Integer) As Double
        ' COALESCE makes an item with no lot rows count as 0.
        Return CDbl(Scalar("SELECT COALESCE(SUM(ItemLotQty), 0) FROM tblItemLot WHERE ItemLotItemID = " & item))
    End Function

    ''' <summary>The quantity a work order requires of a component, or Nothing when it has no such component.</summary>
    Private Shared Function Required(ByVal docNo As Integer, ByVal item As Integer) As Object
        ' Returns the raw value so that a missing component comes back as Nothing.
        Return Scalar("SELECT c.WOCQtyRequired FROM tblWOComponent c JOIN tblWOProcess p ON p.WOPID = c.WOPID JOIN tblWorkOrder w ON w.WOID = p.WOID " &
                      "WHERE w.WOTranType = 3 AND w.WODocNo = " & docNo & " AND c.WOCItemID = " & item)
    End Function

    ''' <summary>An unsaved work order for the quantity of an item, its steps and components from the item's BOM.</summary>
    Private Shared Function NewWorkOrder(ByVal item As Integer, ByVal quantity As Double) As WorkOrder
        ' Setting ItemID builds the steps from the BOM. QtyOrdered then scales the component
        ' quantities, for example 4 legs × 3 = 12.
        Dim wo As New WorkOrder(Admin(), App.CompanyPrefs, App.CustomFields)
        wo.AddNew(NC_TranType.NC_TranType_WO)
        wo.ItemID = item
        wo.QtyOrdered = quantity
        Return wo
    End Function

    ''' <summary>A table made of four legs and a top in one step; legs and tops in stock at bin 10.</summary>
    Private Shared Function TableWithBOM(ByVal name As String) As Integer
        ' The process is named after the table so that each test has its own.
        Dim process As Integer = CInt(Scalar("INSERT INTO tblProcess (ProcessName, LocationID) VALUES ('Assemble " & name & "', 10); SELECT @@IDENTITY"))
        Dim leg As Integer = NewItem(name & " Leg", 5)
        Dim top As Integer = NewItem(name & " Top", 20)
        ' Puts 40 legs and 10 tops in bin 10.
        Scalar("INSERT INTO tblItemLot (ItemLotDocNo, ItemLotTranType, ItemLotItemID, ItemLotBinID, ItemLotQty) VALUES (1, 1, " & leg & ", 10, 40), (1, 1, " & top & ", 10, 10)")
        ' The lot rows were written directly, so the stored procedure is run for both item IDs.
        Scalar("SELECT sp_RecalcAvailWithParam('" & leg & "," & top & "')")
        Dim table As New Item(Admin(), App.CompanyPrefs, App.CustomFields)
        table.AddNew()
        table.Name = name
        table.GroupID = 3
        With table.ItemBOM.Processes.Load(0, process, 10, "", "Assemble " & name, 30, 3)
            .Components.Load(0, leg, name & " Leg", 4, "legs", 1, 1, 1, 2, NC_ItemType.NC_ItemType_InventoryPart)
            .Components.Load(0, top, name & " Top", 1, "top", 1, 1, 1, 2, NC_ItemType.NC_ItemType_InventoryPart)
        End With
        table.Save()
        Return table.ID
    End Function

    <Fact>
    Public Sub WorkOrder_IsBuiltFromTheBOMSavedAndLoaded()
        Dim table As Integer = TableWithBOM("Desk")
        Dim wo As New WorkOrder(Admin(), App.CompanyPrefs, App.CustomFields)
        wo.AddNew(NC_TranType.NC_TranType_WO)
        wo.ItemID = table
        wo.QtyOrdered = 3
        Dim steps = wo.Processes.Cast(Of WOProcess).ToList()
        Assert.Equal(1, steps.Count)
        ' 12 legs = 4 per table × 3 ordered.
        Assert.Equal(12.0, steps(0).Components.colItems(1).QtyOrdered)
        steps(0).AssignedTime.Add(New AssignProcessTime With {.CategoryId = 1, .NameID = 1, .StartDt = #1/5/2026 8:00#, .EndDt = #1/5/2026 12:00#})
        Assert.True(wo.Save())
        Dim again As New WorkOrder(Admin(), App.CompanyPrefs, App.CustomFields)
        again.Load(NC_TranType.NC_TranType_WO, wo.DocNo)
        Assert.Equal("3 Admin", again.QtyOrdered & " " & again.RecordInfo.ModifiedBy)
        Dim loadedStep As WOProcess = again.Processes.Cast(Of WOProcess).Single()
        Assert.Equal(12.0, loadedStep.Components.colItems(1).QtyOrdered)
        Dim labour As AssignProcessTime = loadedStep.AssignedTime.Times(1)
        Assert.Equal("Admin", labour.AssigneeName)
        Assert.Equal(#1/5/2026 12:00#, labour.EndDt)
        ' A step inserted before the loaded one gets its own row; the loaded step keeps its row and components.
        Dim polish As Integer = CInt(Scalar("INSERT INTO tblProcess (ProcessName, LocationID) VALUES ('Polish desk', 10); SELECT @@IDENTITY"))
        ' Adds the polish step ahead of the loaded step's process.
        again.Processes.Add(polish, loadedStep.ProcessID)
        Assert.True(again.Save())
        ' The leg component is still under the original process ID.
        Assert.Equal(loadedStep.ProcessID, CInt(Scalar("SELECT p.WOProcessID FROM tblWOComponent c JOIN tblWOProcess p ON p.WOPID = c.WOPID JOIN tblWorkOrder w ON w.WOID = p.WOID " &
                                                        "WHERE w.WOTranType = 3 AND w.WODocNo = " & wo.DocNo & " AND c.WOCItemID = " & ItemNamed("Desk Leg"))))
        ' The inserted step is shown first.
        Assert.Equal(1, CInt(Scalar("SELECT p.WOPDisplayOrder FROM tblWOProcess p JOIN tblWorkOrder w ON w.WOID = p.WOID WHERE w.WOTranType = 3 AND w.WODocNo = " & wo.DocNo & " AND p.WOProcessID = " & polish)))
        ' A copy loaded before another user's save may not overwrite it.
        Dim stale As WorkOrder = New WorkOrder(Admin(), App.CompanyPrefs, App.CustomFields).Load(NC_TranType.NC_TranType_WO, wo.DocNo)
        ' The pause of over a second gives the save below a later modification time than the one
        ' 'stale' was loaded with.
        Threading.Thread.Sleep(1100)
        again.Memo = "first"
        Assert.True(again.Save())
        stale.Memo = "second"
        Assert.ThrowsAny(Of Exception)(Function() stale.Save())
    End Sub

    <Fact>
    Public Sub WorkOrder_FinishedUsesTheComponentsAndStocksTheItem()
        Dim table As Integer = TableWithBOM("Bench")
        Dim wo As WorkOrder = NewWorkOrder(table, 2)
        Assert.True(wo.Save())
        ' The order is reloaded so its step has the IDs it was saved with.
        wo = New WorkOrder(Admin(), App.CompanyPrefs, App.CustomFields).Load(NC_TranType.NC_TranType_WO, wo.DocNo)
        Dim assemble As WOProcess = wo.Processes.Cast(Of WOProcess).Single()
        assemble.AssignedTime.Add(New AssignProcessTime With {.CategoryId = 1, .NameID = 1, .StartDt = #1/6/2026 8:00#, .EndDt = #1/6/2026 9:00#})
        ' The step is activated before it is picked.
        assemble.Activate()
        Assert.True(assemble.Pick())
        ' 8 legs = 4 per table × 2 tables.
        Assert.Equal(8.0, assemble.Components.colItems(1).Quantity)
        wo.ChangeStatus(assemble.ProcessID, NC_Status.NC_Status_InProduction)
        Assert.True(wo.FinishAll())
        Assert.Equal(CInt(NC_Status.NC_Status_Finished), CInt(Scalar("SELECT WOStatus FROM tblWorkOrder WHERE WODocNo = " & wo.DocNo)))
        Assert.Equal(2.0, InStock(table))
        ' 40 − 8 picked = 32 legs left, and 2 finished tables are in stock.
        Assert.Equal(32.0, InStock(ItemNamed("Bench Leg")))
        ' Restart and Save remove the step's assigned work and time rows. The stock goes back to 0
        ' tables and 40 legs.
        Assert.True(wo.Restart())
        Assert.True(wo.Save())
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tblAssignProcess WHERE APTranTypeID = 3 AND APDocNo = " & wo.DocNo)))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tblAssignProcessTime WHERE APTTranTypeID = 3 AND APTDocNo = " & wo.DocNo)))
        Assert.Equal(0.0, InStock(table))
        Assert.Equal(40.0, InStock(ItemNamed("Bench Leg")))
    End Sub

    <Fact>
    Public Sub WorkOrder_SplitLeavesTheRestOnANewOrderWhereAComponentIsReplaced()
        Dim table As Integer = TableWithBOM("Stool")
        Dim wo As WorkOrder = NewWorkOrder(table, 10)
        Assert.True(wo.Save())
        Dim first As Integer = wo.DocNo
        wo.PickAll()
        ' Of 10 ordered, 3 are produced before the split.
        wo.QtyProduced = 3
        wo.ChangeStatus(wo.Processes.Cast(Of WOProcess).Single().ProcessID, NC_Status.NC_Status_InProduction)
        ' The original order is finished with the 3 produced, using 3 × 4 = 12 legs (40 − 12 =
        ' 28). The remaining 7 go to a new order, which 'wo' now refers to.
        Assert.True(wo.Split_Renamed(7, True))
        Assert.Equal(CInt(NC_Status.NC_Status_Finished), CInt(Scalar("SELECT WOStatus FROM tblWorkOrder WHERE WODocNo = " & first)))
        Assert.Equal(28.0, InStock(ItemNamed("Stool Leg")))
        Assert.NotEqual(first, wo.DocNo)
        Assert.Equal(7.0, wo.QtyOrdered)

        Dim top As Integer = ItemNamed("Stool Top")
        Dim roundTop As Integer = NewItem("Round Stool Top", 25)
        ' One component line was replaced.
        Assert.Equal(1, wo.ReplaceComponent(top, roundTop))
        Assert.True(wo.Save())
        ' The round top is now required 7 times (1 per stool), and the old top is not required at
        ' all.
        Assert.Equal(7.0, CDbl(Required(wo.DocNo, roundTop)))
        Assert.Null(Required(wo.DocNo, top))
    End Sub

    <Fact>
    Public Sub WorkOrder_DrillDownMakesSubOrdersForAssembledComponents()
        Dim cabinet As Integer = TableWithBOM("Cabinet")
        Dim process As Integer = CInt(Scalar("INSERT INTO tblProcess (ProcessName, LocationID) VALUES ('Fit desk', 10); SELECT @@IDENTITY"))
        Dim desk As New Item(Admin(), App.CompanyPrefs, App.CustomFields)
        desk.AddNew()
        desk.Name = "Office Desk"
        desk.GroupID = 3
        ' The cabinet is a BOM-type component, 2 per desk.
        desk.ItemBOM.Processes.Load(0, process, 10, "", "Fit desk", 30, 3).Components.Load(0, cabinet, "Cabinet", 2, "cabinets", 1, 1, 1, 2, NC_ItemType.NC_ItemType_BOM)
        desk.Save()
        Dim wo As WorkOrder = NewWorkOrder(desk.ID, 3)
        wo.ReloadComponentCost()
        ' After ReloadComponentCost, the cabinet's cost is its own parts cost: 4 × 2 + 1 × 2 = 10.
        Assert.Equal(10.0, wo.Processes.Cast(Of WOProcess).Single().Components.Item(cabinet).Cost)
        Assert.Contains("for item Cabinet", wo.DrillDown())
        ' The sub-order for the cabinet is 2 per desk × 3 desks = 6, and it refers back to this
        ' order's number.
        Assert.Equal(6.0, CDbl(Scalar("SELECT WOQtyOrdered FROM tblWorkOrder WHERE WOItemID = " & cabinet & " AND WODrillDownRef = " & wo.DocNo)))
        ' Calling DrillDown a second time throws.
        Assert.Throws(Of Exception)(Function() wo.DrillDown())
    End Sub

    <Fact>
    Public Sub WorkOrder_ReloadBOMTakesInTheItemsStepsAndComponents()
        Dim table As Integer = TableWithBOM("Shelf")
        Dim wo As WorkOrder = NewWorkOrder(table, 2)
        ' An extra Varnish step that is not in the BOM. The saved order then has two steps.
        wo.Processes.Add(CInt(Scalar("INSERT INTO tblProcess (ProcessName, LocationID) VALUES ('Varnish', 10); SELECT @@IDENTITY")))
        Assert.True(wo.Save())
        Assert.Equal(2, CInt(Scalar("SELECT COUNT(*) FROM tblWOProcess p JOIN tblWorkOrder w ON w.WOID = p.WOID WHERE w.WODocNo = " & wo.DocNo)))
        Dim bracket As Integer = NewItem("Shelf Bracket", 1)
        ' Adds a bracket at 6 per table straight to the item's BOM, after the order was built.
        Scalar("INSERT INTO tblBOMComponents (BOMProcessID, CompItemID, BOMComponentNo, QuantityPer) SELECT p.BOMProcessID, " & bracket &
               ", 3, 6 FROM tblBOMProcess p JOIN tblBOM b ON b.BOMID = p.BOMID WHERE b.ItemID = " & table)
        wo.ReloadBOM()
        Assert.True(wo.Save())
        ' 12 brackets = 6 × 2 tables. The step count falling back to one shows that ReloadBOM
        ' replaced the order's steps with the BOM's.
        Assert.Equal(12.0, CDbl(Required(wo.DocNo, bracket)))
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tblWOProcess p JOIN tblWorkOrder w ON w.WOID = p.WOID WHERE w.WODocNo = " & wo.DocNo)))
    End Sub

    <Fact>
    Public Sub WorkOrder_KeepsTheLotsItProducedThroughSaveAndLoad()
        Dim table As Integer = TableWithBOM("Crate")
        ' The crate gets HasLotSer before the order is built, so its fill can hold lots.
        Scalar("UPDATE ItemInventory SET HasLotSer = true WHERE NCItemInventoryID = " & table)
        Dim wo As WorkOrder = NewWorkOrder(table, 2)
        Dim bin As FillBin = wo.FillInfo.FillBins.Add(10)
        bin.Lots.AddLot("CR-1", "first crates", Date.MinValue, 2, "", "", "", "", "", "", True, False, Nothing, Nothing)
        Assert.True(wo.Save())
        Dim again As WorkOrder = WorkOrderEdit(NC_TranType.NC_TranType_WO, wo.DocNo, App.GetUserObject(Admin()), Admin())
        Dim lot As Lot = again.FillInfo.FillBins(1).Lots(1)
        Assert.Equal("CR-1", lot.ItemLot.LotSer)
        ' Loading through WorkOrderEdit brings back the lot, and its quantity of 2 is also the
        ' produced quantity.
        Assert.Equal(2.0, again.QtyProduced)
        Assert.Equal(2.0, lot.Quantity)
    End Sub

    <Fact>
    Public Sub SalesOrder_LineMakesAWorkOrderThatThePickAndFinishReach()
        Dim lamp As Integer = TableWithBOM("Lamp")
        Dim cust As Integer = CustomerWithAddress("Lamp Buyer")
        Dim so As New SalesOrder(Admin(), App.CompanyPrefs, App.CustomFields, NC_TranType.NC_TranType_SalesOrder)
        so.AddNew(NC_TranType.NC_TranType_SalesOrder)
        so.Customer = cust
        so.LineItems.AddLine(lamp, "", 2)
        Dim bulb As Integer = NewItem("Lamp Bulb", 1)
        so.LineItems.AddLine(bulb, "", 2)
        ' The lamp has a BOM, so its work order is made and completed. The bulb has none, so its
        ' message is not completed.
        Assert.Equal({True, False}, so.CreateBatchWO(New Integer() {lamp, bulb}).Messages.Cast(Of Message).Select(Function(m) m.Completed).ToArray())
        Dim woNo As Integer = CInt(Scalar("SELECT WODocNo FROM tblWorkOrder WHERE WOItemID = " & lamp))
        ' A dependency row carries the 2 lamps from the work order to the sales order.
        Assert.Equal(2.0, CDbl(Scalar("SELECT Quantity FROM tblDependency WHERE SourceID = " & woNo & " AND SourceTranType = 3 AND TargetID = " & so.DocNo)))

        Dim again As New SalesOrder(Admin(), App.CompanyPrefs, App.CustomFields, NC_TranType.NC_TranType_SalesOrder)
        again.Load(NC_TranType.NC_TranType_SalesOrder, so.DocNo)
        Assert.Equal(NC_Status.NC_Status_Waiting, again.LineItems(1).WOStatus)
        Assert.True(again.UpdateWOStaus(New Object() {1}))
        Assert.Equal(NC_Status.NC_Status_Ready, again.LineItems(1).WOStatus)
        ' A finish that fails is reported in the line's message.
        Dim refused As Message = again.FinishedSelectedWorkOrders(New Object() {1}).Messages.Cast(Of Message).Single()
        Assert.Contains("an error has been generated finishing work order", refused.Description)
        ' The finish succeeds once SkipStatus is "1". Finally resets the preference so other tests
        ' see "0".
        App.CompanyPrefs.SetValue("SkipStatus", "1")
        Try
            Assert.True(again.FinishedSelectedWorkOrders(New Object() {1}).Messages.Cast(Of Message).Single().Completed)
        Finally
            App.CompanyPrefs.SetValue("SkipStatus", "0")
        End Try
        Assert.Equal(2.0, InStock(lamp))

        Dim entered As New SalesOrder(Admin(), App.CompanyPrefs, App.CustomFields, NC_TranType.NC_TranType_SalesOrder)
        entered.AddNew(NC_TranType.NC_TranType_SalesOrder)
        entered.Customer = cust
        entered.LineItems.AddLine(lamp, "", 3)
        ' Batch creation also works from an unsaved order. The new work order's WOLastLocId is 10,
        ' the location of its process.
        entered.BatchCreateOrders(NC_TranType.NC_TranType_WO).Process()
        Assert.Equal(10, CInt(Scalar("SELECT WOLastLocId FROM tblWorkOrder WHERE WOItemID = " & lamp & " AND WOQtyOrdered = 3")))
    End Sub

    <Fact>
    Public Sub ConfigurableBOM_ChoiceOnAnOrderLineIsBuiltByItsWorkOrder()
        Dim desk As Integer = TableWithBOM("Config Desk")
        Dim top As Integer = ItemNamed("Config Desk Top")
        Dim oak As Integer = NewItem("Oak Desk Top", 35)
        Dim item As Item = New Item(Admin(), App.CompanyPrefs, App.CustomFields).Load(desk)
        With item.ItemKit.Components.Add(1, "Top", "", KitType.variable).Selections
            ' The default selection is tied to the BOM's own top component through its
            ' BOMComponentID.
            .Add(top, "Config Desk Top", 20, 1, True).BOMComponentID = CInt(Scalar("SELECT BOMComponentID FROM tblBOMComponents WHERE CompItemID = " & top))
            .Add(oak, "Oak Desk Top", 35, 1, False)
        End With
        Assert.True(item.Save())
        Dim cust As Integer = CustomerWithAddress("Desk Buyer")
        Dim so As New SalesOrder(Admin(), App.CompanyPrefs, App.CustomFields, NC_TranType.NC_TranType_SalesOrder)
        so.AddNew(NC_TranType.NC_TranType_SalesOrder)
        so.Customer = cust
        ' Kit(0, desk) supplies the item's kit for the new line. The line's KitGroupID then
        ' selects the order's own copy to change.
        so.LineItems.AddConfigurableBOM(desk, so.LineItems.Kit(0, desk), "", 2)
        Dim group As Integer = so.LineItems(1).KitGroupID
        Dim onOrder As Kit = so.LineItems.Kit(group, desk)
        onOrder.Components(1).Selections(CStr(oak)).IsDefault = True
        ' A credit line outside the kit keeps its negative price.
        Dim credit As OrderLineItem = so.LineItems.AddLine(NewItem("Desk Credit", 0), "", 1)
        credit.Price = -5
        ' Reapplies the changed kit to the group for a quantity of 2.
        so.LineItems.UpdateConfigureableBOM(onOrder, group, 2)
        Assert.Equal(-5.0, credit.Price)
        Assert.True(so.Save())

        Dim again As New SalesOrder(Admin(), App.CompanyPrefs, App.CustomFields, NC_TranType.NC_TranType_SalesOrder)
        again.Load(NC_TranType.NC_TranType_SalesOrder, so.DocNo)
        Assert.Equal(oak, again.LineItems(1).BOMConfig(1).ItemID)
        again.BatchCreateOrders(NC_TranType.NC_TranType_WO).Process()
        Dim woNo As Integer = CInt(Scalar("SELECT WODocNo FROM tblWorkOrder WHERE WOItemID = " & desk))
        ' The work order requires the oak top, 2 = 1 per desk × 2, and does not require the
        ' standard top.
        Assert.Equal(2.0, CDbl(Required(woNo, oak)))
        Assert.Null(Required(woNo, top))
    End Sub

    <Fact>
    Public Sub ReceivedLotsPartOfAFinishedLot_AreAllocatedToTheWaitingWorkOrder()
        Dim board As Integer = TableWithBOM("Board")
        Dim chip As Integer = ItemNamed("Board Top")
        ' Both the board and its chip get HasLotSer, so the received chip and the finished board
        ' each carry lots.
        Scalar("UPDATE ItemInventory SET HasLotSer = true WHERE NCItemInventoryID IN (" & board & ", " & chip & ")")
        Dim wo As WorkOrder = NewWorkOrder(board, 1)
        wo.Save()
        Dim vendor As Vendor = NewVendor("Chip Maker")
        Dim po As New PurchaseOrder(Admin(), App.CompanyPrefs, App.CustomFields)
        po.AddNew(NC_TranType.NC_TranType_PO)
        po.Vendor = vendor.ID
        po.Location = 10
        po.LineItems.AddLine(chip, "", 1, 20)
        po.Save()
        ' Links the PO's line to the work order's step by its ship-date row. The step's process ID
        ' is used as the target line number.
        Scalar("INSERT INTO tblDependency (SourceID, SourceTranType, SourceDate, SourceLineNo, DepItemID, TargetID, TargetTranType, TargetDate, TargetLineNo, Quantity) " &
               "SELECT " & po.DocNo & ", 6, SOIDShipDate, 1, " & chip & ", " & wo.DocNo & ", 3, SOIDShipDate, " & wo.Processes.Cast(Of WOProcess).Single().ProcessID &
               ", 1 FROM tblSalesOrderShipDate WHERE SOIDSOTranTypeID = 6 AND SOIDSOID = " & po.DocNo)
        po.Sent = True
        Dim receipt As ReceiveItems = po.Receive("Receive")
        ' The received chip lot CH-1 is marked as part of "BRD-1".
        receipt.LineItems(1).FillBins(1).Lots.AddLot("CH-1", "", Date.MinValue, 1, "BRD-1", "", "", "", "", "", True, False, Nothing, Nothing)
        receipt.Save()
        ' The preferences are changed only for AllocateDeps, and Finally puts them back for other
        ' tests.
        App.CompanyPrefs.SetValue("PartOfOnImport", "1")
        App.CompanyPrefs.SetValue("ShowLotSerPartOf", "0")
        Try
            receipt.AllocateDeps(Admin())
        Finally
            App.CompanyPrefs.SetValue("PartOfOnImport", "0")
            App.CompanyPrefs.SetValue("ShowLotSerPartOf", "1")
        End Try
        Dim made As WorkOrder = WorkOrderEdit(NC_TranType.NC_TranType_WO, wo.DocNo, App.GetUserObject(Admin()), Admin())
        Dim chipLot As Lot = made.Processes.Cast(Of WOProcess).Single().Components.Item(chip).FillBins(1).Lots(1)
        ' The chip lot allocated to the work order keeps PartOf "BRD-1", and the finished board's
        ' lot takes "BRD-1" as its name.
        Assert.Equal("BRD-1", chipLot.PartOf)
        Assert.Equal("BRD-1", made.FillInfo.FillBins(1).Lots(1).ItemLot.LotSer)
    End Sub
End Class
