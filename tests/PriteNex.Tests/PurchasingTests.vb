''' <summary>
''' Vendors, purchase orders and requests for price, receipts and vendor returns.
''' </summary>
<Collection("Database")>
Public Class PurchasingTests
    ''' <summary>
    ''' As in the other database tests, the host starts before each test, and the collection keeps
    ''' these tests from running alongside others that share the database.
    ''' </summary>
    Public Sub New()
        Host.Start()
    End Sub

    Private Shared Function NewItem(ByVal name As String) As Integer
        ' Inserts an inventory item with a sale price of 9, a purchase cost of 3 and a factor of
        ' 1, then returns its key through @@IDENTITY; the name is spliced into the SQL as it
        ' stands, so it must not contain a quote.
        Return CInt(Scalar("INSERT INTO ItemInventory (Name, FullName, NCItemTypeID, MakeUseTypeID, NCUnitOfMeasureID, Price, PurchaseCost, PurchaseFactor) VALUES ('" &
                           name & "', '" & name & "', 10, 1, 1, 9, 3, 1); SELECT @@IDENTITY"))
    End Function

    ''' <summary>An order of a new customer for two new items, of the quantities given, that a new vendor supplies at 3.</summary>
    Private Shared Function OrderOfSuppliedItems(ByVal name As String, ByVal first As Double, ByVal second As Double) As SalesOrder
        ' One vendor per call, named after the prefix, supplies both items.
        Dim v As Vendor = NewVendor(name & " Supplier")
        Dim so As New SalesOrder(Admin(), App.CompanyPrefs, App.CustomFields, NC_TranType.NC_TranType_SalesOrder)
        so.AddNew(NC_TranType.NC_TranType_SalesOrder)
        so.Customer = CustomerWithAddress(name & " Buyer")
        For Each qty As Double In {first, second}
            ' The quantity is part of the item name, so two equal quantities would give two items
            ' with the same name.
            Dim item As Integer = NewItem(name & " Part " & qty)
            ' A default vendor row at cost 3 ties each item to this call's vendor.
            Scalar("INSERT INTO ItemVendor (NCItemInventoryID, NCVendorID, Cost, IsDefault) VALUES (" & item & ", " & v.ID & ", 3, true)")
            so.LineItems.AddLine(item, "", qty)
        Next
        Return so
    End Function

    <Fact>
    Public Sub Vendor_IsSavedWithItsAddressAndLoaded()
        Dim v As Vendor = NewVendor("Mill Supplies")
        ' Saving the vendor queued exactly one sync row for it.
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM SyncQ WHERE TxnTypeID = 130 AND UniqueID = " & v.ID)))
        Dim again As New Vendor(Admin(), App.CompanyPrefs, App.CustomFields)
        again.Load(v.ID)
        Assert.Equal("Mill Supplies", again.Name)
        ' Address collections are indexed from 1.
        Assert.Equal("4 Mill Lane", again.BillingAddresses(1).Addr1)
        ' After a committed save, a duplicate name is refused by the save itself, with its reason.
        Dim twin As New Vendor(Admin(), App.CompanyPrefs, App.CustomFields)
        ' AddNew starts an unsaved record; the duplicate name is caught inside Save, which throws
        ' with the reason rather than returning False.
        twin.AddNew()
        twin.Name = "Mill Supplies"
        Assert.Equal("The vendor's name must be unique.", Assert.ThrowsAny(Of Exception)(Function() twin.Save()).Message)
    End Sub

    <Fact>
    Public Sub PurchaseOrder_IsSavedLoadedSentAndReceived()
        Dim v As Vendor = NewVendor("Bolt Foundry")
        Dim bolt As Integer = NewItem("Foundry Bolt")
        Dim po As New PurchaseOrder(Admin(), App.CompanyPrefs, App.CustomFields)
        po.AddNew(NC_TranType.NC_TranType_PO)
        po.Vendor = v.ID
        ' Orders 20 of the item at a cost of 3.
        po.LineItems.AddLine(bolt, "", 20, 3)
        Assert.True(po.Save())
        Dim again As New PurchaseOrder(Admin(), App.CompanyPrefs, App.CustomFields)
        again.Load(NC_TranType.NC_TranType_PO, po.DocNo)
        Assert.Equal(v.ID, again.Vendor)
        Assert.Equal(20.0, again.LineItems(1).QtyOrdered)
        ' Moving the ship date keeps one ship-to row, so on order counts once.
        again.CascadeShipDate(Today.AddDays(9))
        Assert.True(again.Save())
        ' The quantity on order sums to 20, not 40, after the ship date change and the save.
        Assert.Equal(20.0, CDbl(Scalar("SELECT SUM(SOILQuantity) FROM tblSalesOrderItemLoc WHERE SOILSOTranTypeID = 6 AND SOILSOID = " & po.DocNo)))
        ' Reloading after the save gives a fresh state before the order is marked sent and
        ' received.
        again.Load(NC_TranType.NC_TranType_PO, po.DocNo)
        again.Sent = True
        ' Receive builds a receipt holding each line's quantity, here 20; nothing reaches stock
        ' until the receipt is saved.
        Dim receipt As ReceiveItems = again.Receive("Receive")
        ' The bill's open-line list for this vendor shows the purchase order line with 20 ordered
        ' and a reference to the order's number.
        Dim open As FillLineItems = New OrderLineAddList(Admin(), App.CompanyPrefs, App.CustomFields).Load(NC_TranType.NC_TranType_Bill, v.ID)
        Assert.Equal({20.0, CDbl(po.DocNo)}, {open.colItems(1).QtyOrdered, CDbl(open.colItems(1).OrderRef.DocNo)})
        Assert.Equal(20.0, receipt.LineItems.colItems(1).Quantity)
        Assert.True(receipt.Save())
        Assert.Equal(20.0, CDbl(Scalar("SELECT QuantityOnHand FROM ItemInventory WHERE NCItemInventoryID = " & bolt)))
        ' UpdateReceived writes the received 20 back to the order's ship-to row as shipped.
        again.UpdateReceived()
        Assert.Equal(20.0, CDbl(Scalar("SELECT SOILShipped FROM tblSalesOrderItemLoc WHERE SOILSOTranTypeID = 6 AND SOILSOID = " & po.DocNo)))
        ' The order now lists exactly one related receipt.
        Assert.Equal(1, again.GetRelatedReceivers().Rows.Count)

        Dim receiptNo As Integer = receipt.DocNo
        Dim reopened As New ReceiveItems(Admin(), App.CompanyPrefs, App.CustomFields)
        reopened.Load(NC_TranType.NC_TranType_Bill, receiptNo)
        Assert.Equal(20.0, reopened.LineItems.colItems(1).Quantity)
        ' A reloaded line carries a nonzero Index, which ties it to its stored row.
        Assert.NotEqual(0, reopened.LineItems.colItems(1).Index)
        reopened.Memo = "checked"
        Assert.True(reopened.Save())
        ' Re-saving the reloaded receipt keeps a single bill item row instead of adding a second
        ' one.
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tblBillItem WHERE BItemBillTranID = 2 AND BItemBillID = " & receiptNo)))

        Dim back As New ReceiveItems(Admin(), App.CompanyPrefs, App.CustomFields)
        back.AddNew(NC_TranType.NC_TranType_CreditMemo)
        back.Vendor = v.ID
        ' A vendor return of 5 taken from bin 1, with IsShipped set to 1 before the save.
        back.LineItems.AddLine(bolt).FillBins(1).Quantity = 5
        back.IsShipped = 1
        Assert.True(back.Save())
        ' Worked through: 20 received less 5 returned leaves 15 on hand.
        Assert.Equal(15.0, CDbl(Scalar("SELECT QuantityOnHand FROM ItemInventory WHERE NCItemInventoryID = " & bolt)))
    End Sub

    <Fact>
    Public Sub Bill_ReSavedTakesItsEarlierPostingOutOfTheAverageCost()
        Dim v As Vendor = NewVendor("Costing Vendor")
        Dim cog As Integer = NewItem("Costed Cog")
        Dim bill As ReceiveItems = Nothing
        ' Two bills of 10 each, at costs of 2 and 4; after the loop, bill holds the second one.
        For Each cost As Double In {2.0, 4.0}
            bill = New ReceiveItems(Admin(), App.CompanyPrefs, App.CustomFields)
            bill.AddNew(NC_TranType.NC_TranType_Bill)
            bill.Vendor = v.ID
            With bill.LineItems.AddLine(cog)
                .Cost = cost
                .FillBins(1).Quantity = 10
            End With
            Assert.True(bill.Save())
        Next
        Dim average = Function() CDbl(Scalar("SELECT AverageCost FROM ItemInventory WHERE NCItemInventoryID = " & cog))
        ' Worked through: (10×2 + 10×4) / 20 = 60/20 = 3, compared to four decimal places.
        Assert.Equal(3.0, average(), 4)
        Dim again As New ReceiveItems(Admin(), App.CompanyPrefs, App.CustomFields)
        again.Load(NC_TranType.NC_TranType_Bill, bill.DocNo)
        ' The second bill's quantity goes from 10 to 20.
        again.LineItems.colItems(1).FillBins(1).Quantity = 20
        Assert.True(again.Save())
        ' Worked through: the earlier 10 at 4 is taken out, leaving 10 at 2, and then 20 at 4 is
        ' added, giving (20 + 80) / 30 = 100/30, about 3.3333.
        Assert.Equal(100 / 30, average(), 4)
        again.Memo = "checked"
        Assert.True(again.Save())
        ' A save that changes only the memo leaves the average at 100/30, so the earlier posting
        ' is not counted twice.
        Assert.Equal(100 / 30, average(), 4)
    End Sub

    <Fact>
    Public Sub RequestForPrice_BecomesAPurchaseOrder_AndSendingNeedsTheRight()
        Dim v As Vendor = NewVendor("Quote Works")
        Dim rfp As New PurchaseOrder(Admin(), App.CompanyPrefs, App.CustomFields)
        rfp.AddNew(NC_TranType.NC_TranType_RFP)
        rfp.Vendor = v.ID
        ' Four of the item at a cost of 2.
        rfp.LineItems.AddLine(NewItem("Quoted Bolt"), "", 4, 2)
        rfp.Save()
        Dim rfpNo As Integer = rfp.DocNo
        Dim reopened As New PurchaseOrder(Admin(), App.CompanyPrefs, App.CustomFields)
        reopened.Load(NC_TranType.NC_TranType_RFP, rfpNo)
        Assert.Equal(4.0, reopened.LineItems(1).QtyOrdered)
        ' GetPOFromRFP builds a new purchase order from the request; the next line saves it
        ' separately.
        Dim po As PurchaseOrder = reopened.GetPOFromRFP()
        Assert.Equal(NC_TranType.NC_TranType_PO, po.TranType)
        Assert.True(po.Save())
        ' Saving the new purchase order records its number on the request's row.
        Assert.Equal(po.DocNo, CInt(Scalar("SELECT POFromRFPID FROM tblPO WHERE POTranID = 12 AND POID = " & rfpNo)))
        Assert.Equal(4.0, CDbl(Scalar("SELECT SUM(SOILQuantity) FROM tblSalesOrderItemLoc WHERE SOILSOTranTypeID = 6 AND SOILSOID = " & po.DocNo)))
        ' The request keeps its own 4 on order beside the 4 on the new purchase order.
        Assert.Equal(4.0, CDbl(Scalar("SELECT SUM(SOILQuantity) FROM tblSalesOrderItemLoc WHERE SOILSOTranTypeID = 12 AND SOILSOID = " & rfpNo)))

        ' The approval preference is added for this test only, and a new CompanyPreference is
        ' loaded so the change is seen; App.CompanyPrefs is not reloaded.
        Scalar("INSERT INTO CompanyPreference (PreferenceName, PreferenceValue) VALUES ('PORequireApproval', '1')")
        Try
            Dim prefs As New CompanyPreference
            prefs.Load()
            ' The buyer user is created with POAccess set to 2.
            Dim buyer As Integer = CInt(Scalar("INSERT INTO [User] (UserName, POAccess) VALUES ('Buyer', 2); SELECT @@IDENTITY"))
            Dim byBuyer As New PurchaseOrder(Host.SignIn("buyer@example.com", buyer), prefs, App.CustomFields)
            byBuyer.Load(NC_TranType.NC_TranType_PO, po.DocNo)
            ' Flipping Sent throws whichever state it starts from, and the message is the resource
            ' text for error 524.
            Assert.Equal(GetErrorTextFromResource(524), Assert.ThrowsAny(Of Exception)(Sub() byBuyer.Sent = Not byBuyer.Sent).Message)
        Finally
            ' Removing the preference in Finally keeps later tests free of the approval rule even
            ' when an assert fails.
            Scalar("DELETE FROM CompanyPreference WHERE PreferenceName = 'PORequireApproval'")
        End Try
    End Sub

    <Fact>
    Public Sub ReorderAnalysis_BuysWhatIsBelowItsReorderPoint()
        Dim v As Vendor = NewVendor("Reorder Supplies")
        Dim low As Integer = NewItem("Low Stock Rivet")
        ' A new item has no stock, so it sits below a reorder point of 5.
        Scalar("UPDATE ItemInventory SET ReorderPoint = 5, ReorderAmount = 50 WHERE NCItemInventoryID = " & low)
        Scalar("INSERT INTO ItemVendor (NCItemInventoryID, NCVendorID, Cost, IsDefault) VALUES (" & low & ", " & v.ID & ", 2.5, true)")
        Dim req As New Req(Admin(), App.CompanyPrefs, App.CustomFields)
        req.TranType = NC_TranType.NC_TranType_PO
        req.ReorderType = NC_ReorderType.NC_ReorderPoint
        req.ReorderAmount = NC_ReorderAmountType.NC_ReorderAmount
        ' Load builds the candidate lines; nothing is ordered until Process.
        req.Load()
        Dim rivet As ReqItem = req.Items.Cast(Of ReqItem).Single(Function(r) r.ItemID = low)
        ' The quantity to buy is the reorder amount of 50, from the default vendor.
        Assert.Equal(50.0, rivet.Quantity)
        Assert.Equal(v.ID, rivet.VendorID)
        ' Process turns the lines into purchase orders and fills in each line's OrderNo.
        req.Process()
        Assert.Equal(50.0, CDbl(Scalar("SELECT SUM(SOILQuantity) FROM tblSalesOrderItemLoc WHERE SOILSOTranTypeID = 6 AND SOILSOIItemID = " & low)))
        Assert.Equal(v.ID, CInt(Scalar("SELECT POVendorID FROM tblPO WHERE POTranID = 6 AND POID = " & rivet.OrderNo)))
        ' Short of its reorder point but over its maximum, an item is given no negative quantity to buy.
        Dim full As Integer = NewItem("Overfull Rivet")
        ' StockIn puts 10 on hand before the limits are set.
        StockIn(full, 10)
        Scalar("UPDATE ItemInventory SET ReorderPoint = 20, ReorderAmount = 50, MaxQty = 8 WHERE NCItemInventoryID = " & full)
        Dim deficiency As New Req(Admin(), App.CompanyPrefs, App.CustomFields)
        deficiency.TranType = NC_TranType.NC_TranType_PO
        deficiency.ReorderType = NC_ReorderType.NC_ReorderPoint
        deficiency.ReorderAmount = NC_ReorderAmountType.NC_DeficiencyPlusReorderAmount
        deficiency.Load()
        ' Stock of 10 is under the reorder point of 20 but above the maximum of 8, and the
        ' quantity comes out as 0.
        Assert.Equal(0.0, deficiency.Items.Cast(Of ReqItem).Single(Function(r) r.ItemID = full).Quantity)
    End Sub

    <Fact>
    Public Sub Receipt_IsAllocatedToTheOrderWaitingOnIt()
        Dim so As SalesOrder = OrderOfSuppliedItems("Awaited", 6, 4)
        Dim gear As Integer = so.LineItems(1).ItemID
        Dim chain As Integer = so.LineItems(2).ItemID
        Dim req As Req = so.BatchCreateOrders(NC_TranType.NC_TranType_PO)
        req.Process()
        Dim po As New PurchaseOrder(Admin(), App.CompanyPrefs, App.CustomFields)
        ' The first request line's order number is enough, because the next line checks that both
        ' quantities are on that one order.
        po.Load(NC_TranType.NC_TranType_PO, req.Items.Cast(Of ReqItem).First().OrderNo)
        ' Sorting by item key follows creation order, so the quantities read 6 then 4.
        Assert.Equal({6.0, 4.0}, po.LineItems.Cast(Of OrderLineItem).OrderBy(Function(l) l.ItemID).Select(Function(l) l.QtyOrdered).ToArray())
        po.Sent = True
        Dim receipt As ReceiveItems = po.Receive("Receive")
        receipt.Save()
        ' AllocateDeps runs after the receipt is saved and hands the received stock to the sales
        ' order waiting on it.
        receipt.AllocateDeps(Admin())
        ' The lowest ship document number for the sales order is the one whose lots are checked.
        Dim sdid As Object = Scalar("SELECT MIN(SDISDID) FROM tblShipDocItem WHERE SDISDTranTypeID = 4 AND SDISOILSOID = " & so.DocNo)
        ' Lot quantities on that document are stored as negatives, so -6 and -4 mean both full
        ' quantities were allocated.
        Assert.Equal(-6.0, CDbl(Scalar("SELECT SUM(ItemLotQty) FROM tblItemLot WHERE ItemLotTranType = 4 AND ItemLotItemID = " & gear & " AND ItemLotDocNo = " & CInt(sdid))))
        Assert.Equal(-4.0, CDbl(Scalar("SELECT SUM(ItemLotQty) FROM tblItemLot WHERE ItemLotTranType = 4 AND ItemLotItemID = " & chain & " AND ItemLotDocNo = " & CInt(sdid))))
    End Sub

    <Fact>
    Public Sub SalesOrderLines_ArePurchasedInABatchAndByDirectShip()
        Dim so As SalesOrder = OrderOfSuppliedItems("Batched", 4, 3)
        Dim belt As Integer = so.LineItems(2).ItemID
        Dim req As Req = so.BatchCreateOrders(NC_TranType.NC_TranType_PO, New Object() {1})
        req.Process()
        Dim batched As Integer = req.Items.Cast(Of ReqItem).Single().OrderNo
        ' A dependency row links the new purchase order to the sales order with a quantity of 4.
        Assert.Equal(4.0, CDbl(Scalar("SELECT Quantity FROM tblDependency WHERE SourceTranType = 6 AND SourceID = " & batched & " AND TargetID = " & so.DocNo)))

        Dim reply As ResponseMessage = so.BatchDirectShipPO(New Object() {2})
        Dim added As Message = reply.Messages.Cast(Of Message).Single()
        ' The message's Description is shown as the failure text if it did not complete.
        Assert.True(added.Completed, added.Description)
        Dim direct As Integer = CInt(Scalar("SELECT SourceID FROM tblDependency WHERE SourceTranType = 6 AND DepItemID = " & belt & " AND TargetID = " & so.DocNo))
        ' The direct-ship purchase order carries the sales order's customer.
        Assert.Equal(so.Customer, CInt(Scalar("SELECT POCustomerID FROM tblPO WHERE POTranID = 6 AND POID = " & direct)))
    End Sub
End Class
