''' <summary>
''' Ship docs made from orders, saved, reopened, shipped and returned; filling and batch shipping.
''' </summary>
<Collection("Database")>
Public Class ShipDocTests
    ''' <summary>
    ''' xUnit builds a fresh instance for each test, so the host is started before every test; tests
    ''' in the shared Database collection run one at a time, which lets them read and write the same
    ''' tables.
    ''' </summary>
    Public Sub New()
        Host.Start()
    End Sub

    ''' <summary>An approved order for a new customer: 6 of an item that has 10 in stock at bin 10.</summary>
    Private Shared Function StockedOrder(ByVal name As String) As SalesOrder
        ' The stock is chosen so later asserts can count: shipping 4 of the 6 ordered leaves 6 of
        ' the 10 on hand.
        Return Order(CustomerWithAddress(name & " Buyer"), StockedItem(name, 10), 6)
    End Function

    Private Shared Function StockedItem(ByVal name As String, ByVal stock As Double) As Integer
        ' The insert and the @@IDENTITY read run in one batch, so the ID returned is that of the
        ' row just inserted.
        Dim item As Integer = CInt(Scalar("INSERT INTO ItemInventory (Name, FullName, NCItemTypeID, MakeUseTypeID, NCUnitOfMeasureID, Price, AverageCost, SaleFactor) VALUES ('" &
                                          name & "', '" & name & "', 10, 1, 1, 4, 2, 1); SELECT @@IDENTITY"))
        ' Stocking happens before the ID is returned, so every caller gets an item with the given
        ' quantity on hand; the batch test relies on this for its 4 axles.
        StockIn(item, stock)
        Return item
    End Function

    ''' <summary>An order saved for the customer at location 10; lines as item and quantity pairs.</summary>
    Private Shared Function Order(ByVal cust As Integer, ByVal ParamArray lines() As Integer) As SalesOrder
        Dim so As New SalesOrder(Admin(), App.CompanyPrefs, App.CustomFields, NC_TranType.NC_TranType_SalesOrder)
        so.AddNew(NC_TranType.NC_TranType_SalesOrder)
        so.Customer = cust
        so.Location = 10
        ' The arguments are read two at a time, item then quantity: Order(cust, widget, 6, axle,
        ' 4) makes two lines; an odd count makes lines(i + 1) run past the array end and throw.
        For i As Integer = 0 To lines.Length - 1 Step 2
            so.LineItems.AddLine(lines(i), "", lines(i + 1))
        Next
        ' The order is saved here so callers can prepare ship docs from it and find its rows by
        ' DocNo.
        so.Save()
        Return so
    End Function

    Private Shared Function Shipped(ByVal so As SalesOrder) As String
        ' Joins the shipped quantity of every line of the order in display order, so an order
        ' whose two lines each shipped 4 gives "4,4".
        Return CStr(Scalar("SELECT string_agg(CAST(SOILShipped AS varchar), ',' ORDER BY SOILSOIDisplayOrder) FROM tblSalesOrderItemLoc WHERE SOILSOTranTypeID = 7 AND SOILSOID = " & so.DocNo))
    End Function

    <Fact>
    Public Sub ShipDoc_IsMadeFromAnOrderSavedShippedAndReopened()
        Dim so As SalesOrder = StockedOrder("Shipped Widget")
        Dim item As Integer = so.LineItems(1).ItemID
        Dim washer As Integer = StockedItem("Doc Washer", 20)
        so.LineItems.AddLine(washer, "", 3)
        so.LineItems.MoveLine(True, 2)
        so.Save()
        ' The date is the first order line's first ship date; 1 is the ship-to sequence that the
        ' next test swaps for 2, and 10 matches the order's location.
        Dim sd As ShipDoc = so.PrepareShipDoc(so.LineItems(1).ShipDates.ItemByIndex(1).ShipDate, 1, 10)
        Assert.Equal(2, CInt(sd.LineItems.Count))
        sd.LineItems(1).FillBins.Add(10).Quantity = 3
        sd.LineItems(2).FillBins.Add(10).Quantity = 4
        Assert.True(sd.Save())
        Dim docNo As Integer = sd.DocNo
        ' The washer line deleted and the widget line renumbered: the ledger holds what the lines hold.
        sd.LineItems.DeleteLine(1)
        Assert.True(sd.Save())
        ' Only the widget's 4 remain in the ledger for this doc, posted as a negative quantity
        ' because the stock leaves.
        Assert.Equal(-4.0, CDbl(Scalar("SELECT SUM(ItemLotQty) FROM tblItemLot WHERE ItemLotTranType = 4 AND ItemLotDocNo = " & docNo)))

        ' Setting IsShipped posts at once, with no Save: on hand falls from 10 to 6 and the order
        ' line records 4 shipped.
        sd.IsShipped = True
        Assert.Equal(6.0, CDbl(Scalar("SELECT QuantityOnHand FROM ItemInventory WHERE NCItemInventoryID = " & item)))
        Assert.Equal(4.0, CDbl(Scalar("SELECT SOILShipped FROM tblSalesOrderItemLoc WHERE SOILSOTranTypeID = 7 AND SOILSOID = " & so.DocNo)))
        ' A fresh object loaded by DocNo shows that the saved 4 and the shipped flag come from the
        ' database, not from the object above.
        Dim again As New ShipDoc(Admin(), App.CompanyPrefs, App.CustomFields)
        again.Load(NC_TranType.NC_TranType_Shipping, docNo, True)
        Assert.Equal(4.0, again.LineItems(1).Quantity)
        Assert.True(again.IsShipped)
        ' Clearing the flag on the reloaded doc puts the 4 back, returning on hand to 10.
        again.IsShipped = False
        Assert.Equal(10.0, CDbl(Scalar("SELECT QuantityOnHand FROM ItemInventory WHERE NCItemInventoryID = " & item)))
    End Sub

    <Fact>
    Public Sub ShipDoc_ToASecondShipToIsReloadedAndSaved()
        Dim so As SalesOrder = StockedOrder("Docked Widget")
        ' Adds a second address, sequence 2, for the order's customer so the ship doc can go
        ' somewhere other than the default.
        Scalar("INSERT INTO tblAddresses (AddSourceID, AddSeqNo, AddDefault, AddTitle) VALUES (" & so.Customer & ", 2, 0, 'Dock')")
        Dim shipDate As Date = so.LineItems(1).ShipDates.ItemByIndex(1).ShipDate
        so.LineItems(1).ShipDates.ItemByIndex(1).ShipToAddr.Add(2, 2)
        ' Ship-to 2 is passed in so the saved doc's SDShipTo can be checked after a reload and a
        ' second save that changes only the memo.
        Dim sd As ShipDoc = so.PrepareShipDoc(shipDate, 2, 10)
        sd.LineItems(1).FillBins.Add(10).Quantity = 2
        Assert.True(sd.Save())
        Dim again As New ShipDoc(Admin(), App.CompanyPrefs, App.CustomFields)
        again.Load(NC_TranType.NC_TranType_Shipping, sd.DocNo, True)
        again.Memo = "to the dock"
        Assert.True(again.Save())
        ' The second save keeps ship-to 2 rather than falling back to the customer's default
        ' address.
        Assert.Equal(2, CInt(Scalar("SELECT SDShipTo FROM tblShipDoc WHERE SDTranType = 4 AND SDID = " & sd.DocNo)))
    End Sub

    <Fact>
    Public Sub Return_TakesBackWhatWasShipped_AndHeldOrdersAreRefused()
        Dim so As SalesOrder = StockedOrder("Returned Widget")
        Dim item As Integer = so.LineItems(1).ItemID
        ' A lotted item with no stock: the adjustment below brings in 5, as lot LA with 2 and lot
        ' LB with 3.
        Dim lotted As Integer = CInt(Scalar("INSERT INTO ItemInventory (Name, FullName, NCItemTypeID, MakeUseTypeID, NCUnitOfMeasureID, Price, AverageCost, HasLotSer) VALUES ('Returned Lotted', 'Returned Lotted', 10, 1, 1, 4, 2, true); SELECT @@IDENTITY"))
        Dim adj As New Adjustment(Admin(), App.CompanyPrefs, App.CustomFields)
        adj.AddNew()
        adj.Account = 5
        With adj.LineItems.AddLine(lotted).FillBins(1).Lots
            .AddLot("LA", "", Nothing, 2)
            .AddLot("LB", "", Nothing, 3)
        End With
        adj.Save()
        so.LineItems.AddLine(lotted, "", 5)
        so.Save()
        Dim shipDate As Date = so.LineItems(1).ShipDates.ItemByIndex(1).ShipDate
        Dim sd As ShipDoc = so.PrepareShipDoc(shipDate, 1, 10)
        ' All 5 widgets and all 5 lotted units ship, the lots split as they were stocked.
        sd.LineItems(1).FillBins.Add(10).Quantity = 5
        With sd.LineItems(2).FillBins.Add(10).Lots
            .AddLot("LA", "", Nothing, 2)
            .AddLot("LB", "", Nothing, 3)
        End With
        sd.Save()
        sd.IsShipped = True
        ' The return is built from the shipped doc with its full quantities; lowering them takes
        ' back only part: 2 widgets and one of each lot.
        Dim ret As ShipDoc = sd.ReturnShipDoc()
        Assert.Equal(NC_TranType.NC_TranType_CustReturn, ret.TranType)
        Assert.Equal(5.0, ret.LineItems(1).Quantity)
        ret.LineItems(1).Quantity = 2
        ret.LineItems(2).FillBins(1).Lots(1).Quantity = 1
        ret.LineItems(2).FillBins(1).Lots(2).Quantity = 1
        Assert.True(ret.Save())
        ret.IsShipped = True
        ' 10 stocked, 5 shipped and 2 returned leaves 7; net sold units are 5 - 2 = 3, and at the
        ' price of 4 that makes 12 in sales.
        Assert.Equal(7.0, CDbl(Scalar("SELECT QuantityOnHand FROM ItemInventory WHERE NCItemInventoryID = " & item)))
        Dim sold As ItemInfoList = New Item(Admin(), App.CompanyPrefs, App.CustomFields).Load(item).GetItemInfoList()
        Assert.Equal({3.0, 12.0}, {sold.SoldUnits, sold.YTDSales})
        ' The next return offers what is left of each line and lot.
        Dim again As ShipDoc = sd.ReturnShipDoc()
        ' After the 2 returned, 3 widgets remain; the lotted line offers 3, with LA at 2 - 1 = 1
        ' and LB at 3 - 1 = 2.
        Assert.Equal(3.0, again.LineItems(1).Quantity)
        Assert.Equal("3 LA:1 LB:2", again.LineItems(2).Quantity & String.Concat(again.LineItems(2).FillBins(1).Lots.Cast(Of Lot).Select(Function(l) " " & l.ItemLot.LotSer & ":" & l.Quantity)))
        ' A return of the widgets alone takes nothing of the lotted line's lots.
        Dim widgets As ShipDoc = sd.ReturnShipDoc({item})
        ' Passing item IDs limits the return to those lines: one line, holding the 3 widgets left.
        Assert.Equal("1 3", widgets.LineItems.Count & " " & widgets.LineItems(1).Quantity)

        Dim held As SalesOrder = StockedOrder("Held Widget")
        ' A credit hold makes the order unapproved, so preparing a ship doc throws with the
        ' message checked below.
        held.IsCreditHold = True
        Assert.Equal("Salesorder is not approved", Assert.ThrowsAny(Of Exception)(Function() held.PrepareShipDoc(shipDate, 1, 10)).Message)
    End Sub

    <Fact>
    Public Sub Fill_ShipsTheWholeOrderFromStock()
        Dim so As SalesOrder = StockedOrder("Filled Widget")
        Dim item As Integer = so.LineItems(1).ItemID
        ' Fill makes and ships a ship doc for the whole order in one call; its DocNo is found
        ' through the order's ship doc item rows.
        so.Fill()
        Dim sdid As Object = Scalar("SELECT SDISDID FROM tblShipDocItem WHERE SDISDTranTypeID = 4 AND SDISOILSOID = " & so.DocNo)
        Assert.NotNull(sdid)
        ' All 6 of the 10 leave stock, and the order line records 6 shipped.
        Assert.Equal(-6.0, CDbl(Scalar("SELECT SUM(ItemLotQty) FROM tblItemLot WHERE ItemLotTranType = 4 AND ItemLotDocNo = " & CInt(sdid))))
        Assert.Equal(6.0, CDbl(Scalar("SELECT SOILShipped FROM tblSalesOrderItemLoc WHERE SOILSOTranTypeID = 7 AND SOILSOID = " & so.DocNo)))
    End Sub

    <Fact>
    Public Sub BatchFill_ShipsACustomersOrdersAndLogsThem()
        Dim so As SalesOrder = StockedOrder("Batched Widget")
        Dim picked As New OrderLineAddList(Admin(), App.CompanyPrefs, App.CustomFields)
        ' Lists the customer's open order lines for shipping: before the later order exists there
        ' is one, for 6.
        Dim open As FillLineItems = picked.Load(NC_TranType.NC_TranType_Shipping, so.Customer)
        Assert.Equal(1, CInt(open.Count))
        Assert.Equal(6.0, open.colItems(1).QtyOrdered)
        ' A later order wants 6 more of the 10 and 4 axles: the earlier order's 6 ship, then 4 and the axles.
        Dim later As SalesOrder = Order(so.Customer, so.LineItems(1).ItemID, 6, StockedItem("Batched Axle", 4), 4)
        GetDefaultAddress(NC_TableName.NC_Table_Customer, so.Customer, NC_AddressType.NC_AddType_BillTo) ' a bill-to, which is no ship-to
        ' The later order's axles are already on an open ship doc, its widgets not.
        Dim axles As ShipDoc = later.PrepareShipDoc(later.LineItems(1).ShipDates.ItemByIndex(1).ShipDate, 1, 10)
        axles.LineItems.DeleteLine(1)
        axles.LineItems(1).FillBins.Add(10).Quantity = 1
        axles.Save()

        Dim batch As New OrdersToFillList(Admin(), App.CompanyPrefs, App.CustomFields)
        ' Limits the batch to this customer at location 10; allocating by order date gives the
        ' earlier order first call on the 10 widgets.
        batch.Filter_Renamed = New BatchShipFilter With {.CustomerID = so.Customer, .LocationID = 10}
        batch.AllocationType = BatchShipAllocation.OrderDate
        batch.LoadOrders()
        Assert.Equal(2, CInt(batch.Count))
        batch.AllocateAll()
        Dim log As BatchShipment = Nothing
        ' The ByRef log receives the batch record; the test reads the batch back by its memo
        ' instead.
        batch.ProcessOrders(True, "nightly", log)
        ' MAX picks the newest batch with this memo in case earlier runs left others.
        Dim batchNo As Integer = CInt(Scalar("SELECT MAX(BatchCntr) FROM BatchShip WHERE Memo = 'nightly'"))
        Assert.Equal(CInt(BatchLineStatusCode.Success), CInt(Scalar("SELECT BatchStatusID FROM BatchShipDetails WHERE BatchNum = " & batchNo & " AND SOID = " & so.DocNo)))
        Assert.Equal("6", Shipped(so))
        ' The later order's widget line gets the 4 left after the earlier 6, and its axle line
        ' reports 4, its whole order and the whole axle stock.
        Assert.Equal("4,4", Shipped(later))
    End Sub

    <Fact>
    Public Sub FillLine_AllocatesFromStockAndRefusesMoreThanAvailable()
        Dim so As SalesOrder = StockedOrder("Allocated Widget")
        ' Another order's open line limits what can be sold, not what can be shipped; other ship docs' picks do.
        Dim other As SalesOrder = Order(so.Customer, so.LineItems(1).ItemID, 6)
        Dim sd As ShipDoc = so.PrepareShipDoc(so.LineItems(1).ShipDates.ItemByIndex(1).ShipDate, 1, 10)
        Dim line As FillLineItem = sd.LineItems(1)
        Dim stock As New AvailableItems(Admin(), App.CustomFields, App.CompanyPrefs)
        ' Loads stock for the item at location 10, summed by bin and lot, for Allocate to pick
        ' from.
        stock.Load_CheckQty(CStr(line.ItemID), "10", NC_CheckQtyType.NC_SumBinLot, Today, False, 1)
        Dim main As New Location(Admin(), App.CompanyPrefs, App.CustomFields)
        main.Load(10)
        ' Allocate fills the line to its ordered 6 from the 10 on hand.
        line.Allocate(stock, main)
        Assert.Equal(6.0, line.Quantity)
        line.FillBins(1).Quantity = 12
        ' 12 is more than the 10 on hand, so the save throws and posts nothing: no ledger rows of
        ' this kind exist for the item afterwards.
        Assert.ThrowsAny(Of Exception)(Function() sd.Save())
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tblItemLot WHERE ItemLotTranType = 4 AND ItemLotItemID = " & line.ItemID)))
        line.FillBins(1).Quantity = 6
        Assert.True(sd.Save())
        Dim second As ShipDoc = other.PrepareShipDoc(other.LineItems(1).ShipDates.ItemByIndex(1).ShipDate, 1, 10)
        second.LineItems(1).FillBins.Add(10).Quantity = 5
        ' With 6 picked on the first doc only 4 are left, so 5 is refused and 4 goes through.
        Assert.ThrowsAny(Of Exception)(Function() second.Save())
        second.LineItems(1).FillBins(1).Quantity = 4
        Assert.True(second.Save())
    End Sub
End Class
