''' <summary>
''' Locations and bins, availability, lots, counts, adjustments and transfers, with the stock
''' posting procedures.
''' </summary>
<Collection("Database")>
Public Class StockTests
    ''' <summary>
    ''' Each test starts the host first.
    ''' </summary>
    Public Sub New()
        Host.Start()
    End Sub

    Private Shared Function NewItem(ByVal name As String, Optional ByVal lotted As Boolean = False) As Integer
        ' The flag is written into the SQL as true or false; @@IDENTITY in the same batch returns
        ' the new item's ID.
        Return CInt(Scalar("INSERT INTO ItemInventory (Name, FullName, NCItemTypeID, MakeUseTypeID, NCUnitOfMeasureID, Price, AverageCost, HasLotSer) VALUES ('" &
                           name & "', '" & name & "', 10, 1, 1, 5, 2, " & If(lotted, "true", "false") & "); SELECT @@IDENTITY"))
    End Function

    Private Shared Function OnHand(ByVal item As Integer) As Double
        ' Reads the item's stored on-hand total, which the asserts show is updated by each
        ' posting.
        Return CDbl(Scalar("SELECT QuantityOnHand FROM ItemInventory WHERE NCItemInventoryID = " & item))
    End Function

    <Fact>
    Public Sub Adjustment_PostsBinsAndLots()
        Dim bolt As Integer = NewItem("Adjusted Bolt")
        Dim nut As Integer = NewItem("Lotted Nut", True)
        Dim adj As New Adjustment(Admin(), App.CompanyPrefs, App.CustomFields)
        adj.AddNew()
        adj.Account = 5
        ' Each new line comes with one fill bin; the bolt gets 12 there, and the nut gets 4 + 6 =
        ' 10 across two lots.
        Dim boltLine As FillLineItem = adj.LineItems.AddLine(bolt)
        boltLine.FillBins(1).Quantity = 12
        With adj.LineItems.AddLine(nut)
            With .FillBins(1).Lots
                .AddLot("L-1", "", Nothing, 4)
                .AddLot("L-2", "", Nothing, 6)
            End With
        End With
        Assert.True(adj.Save())
        Assert.Equal(12.0, OnHand(bolt))
        Assert.Equal(10.0, OnHand(nut))
        ' Each lot is recorded with its quantity and linked to its item, and the availability
        ' table sums the bolt's 12.
        Assert.Equal(4.0, CDbl(Scalar("SELECT ILNoQuantity FROM tblItemLotNumbers WHERE ILNoNumber = 'L-1'")))
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tblItem_LotSer WHERE LotSer = 'L-2' AND ItemID = " & nut)))
        Assert.Equal(12.0, CDbl(Scalar("SELECT SumQty FROM tblItemAvailable WHERE ItemID = " & bolt)))

        ' Resaving with 7 replaces the first posting rather than adding to it: on hand is 7, not
        ' 19.
        boltLine.FillBins(1).Quantity = 7
        adj.Save()
        Assert.Equal(7.0, OnHand(bolt))
        ' A removed line's stock goes with it.
        adj.LineItems.DeleteLine(nut)
        Assert.True(adj.Save())
        ' The nut goes from 10 on hand to 0.
        Assert.Equal(0.0, OnHand(nut))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tblItemAvailable WHERE ItemID = " & nut)))
    End Sub

    <Fact>
    Public Sub Adjustment_RefusesStockBelowZeroUnlessAllowed()
        Dim washer As Integer = NewItem("Scarce Washer")
        Dim adj As New Adjustment(Admin(), App.CompanyPrefs, App.CustomFields)
        adj.AddNew()
        adj.Account = 5
        ' Taking 3 from an item with none would leave it at -3, so the save throws and on hand
        ' stays at 0.
        adj.LineItems.AddLine(washer).FillBins(1).Quantity = -3
        Assert.ThrowsAny(Of Exception)(Function() adj.Save())
        Assert.Equal(0.0, OnHand(washer))
    End Sub

    <Fact>
    Public Sub Transfer_MovesStockBetweenLocations()
        ' A second location and its default bin are made for this test and removed in Finally, so
        ' other tests see only location 10 even if an assert fails.
        Scalar("INSERT INTO tblLocations (LocID, LocLocation) VALUES (20, 'Annex'); INSERT INTO tblBin (BinID, BinName, LocID, IsDefault) VALUES (20, 'Annex bin', 20, true)")
        Try
            Dim crate As Integer = NewItem("Moved Crate")
            ' 9 go in at bin 10; moving 4 leaves 5 there and puts 4 in bin 20.
            StockIn(crate, 9)

            Dim tfr As New Transfer(Admin(), App.CompanyPrefs, App.CustomFields)
            tfr.AddNew()
            tfr.LocationFrom = 10
            tfr.LocationTo = 20
            Dim line As FillLineItem = tfr.LineItems.AddLine(crate)
            line.FillBins(1).Quantity = 4
            tfr.ToActive = True
            line.FillBins(1).Quantity = 4
            tfr.ToActive = False
            Assert.True(tfr.Save())
            Assert.Equal(5.0, CDbl(Scalar("SELECT SUM(ItemLotQty) FROM tblItemLot WHERE ItemLotBinID = 10 AND ItemLotItemID = " & crate)))
            Assert.Equal(4.0, CDbl(Scalar("SELECT SUM(ItemLotQty) FROM tblItemLot WHERE ItemLotBinID = 20 AND ItemLotItemID = " & crate)))
            ' Not yet marked shipped, the 4 at the annex are in transit: on hand as InTran_In_Avail (1) says, not to sell.
            tfr.IsShipped = 0
            Assert.Equal(4.0, CDbl(Scalar("SELECT InTransit FROM sp_GetItemAvailable('" & crate & "', NULL, 0, 1, 20)")))
            Dim annex As New AvailableItems(Admin(), App.CustomFields, App.CompanyPrefs)
            ' On hand at the annex counts the 4 in transit, while available to sell, loaded into a
            ' new instance, counts none of them.
            annex.Load_CheckQty(CStr(crate), "20", NC_CheckQtyType.NC_OnHand, Today, False, 1)
            Assert.Equal(4.0, annex.Item(crate).Locations.Location(20).Qty)
            annex = New AvailableItems(Admin(), App.CustomFields, App.CompanyPrefs)
            annex.Load_CheckQty(CStr(crate), "20", NC_CheckQtyType.NC_AvailableToSell, Today, False, 1)
            Assert.Equal(0.0, annex.Item(crate).Locations.Location(20).Qty)
            ' Setting the flag writes it to the transfer row at once, with no Save, and the
            ' in-transit quantity drops to 0.
            tfr.IsShipped = 1
            Assert.True(CBool(Scalar("SELECT TfrIsShipped FROM tblTransfer WHERE TfrID = " & tfr.DocNo)))
            Assert.Equal(0.0, CDbl(Scalar("SELECT InTransit FROM sp_GetItemAvailable('" & crate & "', NULL, 0, 1, 20)")))
        Finally
            Scalar("DELETE FROM tblBin WHERE BinID = 20; DELETE FROM tblLocations WHERE LocID = 20")
        End Try
    End Sub

    <Fact>
    Public Sub Count_IsEnteredSavedFinalisedAndUndone()
        Dim gear As Integer = NewItem("Counted Gear")
        ' 8 gears in stock and 5 rivets in lot C-1 give the count known starting quantities.
        StockIn(gear, 8)
        Dim rivet As Integer = NewItem("Counted Rivet", True)
        Dim adj As New Adjustment(Admin(), App.CompanyPrefs, App.CustomFields)
        adj.AddNew()
        adj.Account = 5
        adj.LineItems.AddLine(rivet).FillBins(1).Lots.AddLot("C-1", "", Nothing, 5)
        adj.Save()

        Dim cnt As New Count(Admin(), App.CompanyPrefs, App.CustomFields)
        cnt.AddNew()
        cnt.Account = 5
        cnt.Location = 10
        ' A new count at location 10 comes with lines for the stocked items, showing current stock
        ' as Quantity; Single throws unless exactly one line is for the item.
        Dim line As CountItem = cnt.LineItems.Cast(Of CountItem).Single(Function(c) c.ItemID = gear)
        Assert.Equal(8.0, line.Quantity)
        line.NewQty = 6
        cnt.LineItems.Cast(Of CountItem).Single(Function(c) c.ItemID = rivet).NewQty = 4
        ' The counted quantities are only recorded here; the asserts after Finalize show them
        ' posted.
        Assert.True(cnt.Save())
        Dim docNo As Integer = cnt.DocNo
        Dim again As New Count(Admin(), App.CompanyPrefs, App.CustomFields)
        ' Reloading by DocNo shows that the counted 6 and the user stamp were saved.
        again.Load(docNo)
        Assert.Equal(6.0, again.LineItems.Cast(Of CountItem).Single(Function(c) c.ItemID = gear).NewQty)
        Assert.Equal("Admin", again.RecordInfo.ModifiedBy)
        ' A save refused by its checks keeps the record stamps, so the next save goes through.
        again.Memo = "recounted"
        again.Account = 0
        Assert.ThrowsAny(Of Exception)(Function() again.Save())
        again.Account = 5
        Assert.True(again.Save())
        ' Finalising posts the differences, gear 8 to 6 and rivet 5 to 4, through an adjustment
        ' whose ID the count keeps.
        Assert.True(again.Finalize_Renamed())
        Assert.Equal(6.0, OnHand(gear))
        Assert.Equal(4.0, OnHand(rivet))
        Dim finalised As New Count(Admin(), App.CompanyPrefs, App.CustomFields)
        finalised.Load(docNo)
        Assert.NotEqual(0, finalised.AdjID)
        ' Undoing the count reverses that adjustment, bringing the gear back to 8.
        Assert.True(finalised.DeFinalize())
        Assert.Equal(8.0, OnHand(gear))
    End Sub

    <Fact>
    Public Sub Availability_Locations_AndLots_AreRead()
        Dim pin As Integer = NewItem("Lotted Pin", True)
        Dim adj As New Adjustment(Admin(), App.CompanyPrefs, App.CustomFields)
        adj.AddNew()
        adj.Account = 5
        Dim lots As Lots = adj.LineItems.AddLine(pin).FillBins(1).Lots
        lots.AddLot("P-1", "", Nothing, 3)
        lots.AddLot("P-2", "", Nothing, 5)
        ' Renaming P-2 to P-9 keeps its 5; renaming P-1 to the now-held P-9 throws.
        lots.ReplaceItem("P-2", "P-9")
        Assert.True(lots.Exists("P-9"))
        Assert.Throws(Of Exception)(Sub() lots.ReplaceItem("P-1", "P-9"))
        ' An old number not held gives a new lot of 1 under the new number.
        lots.ReplaceItem("P-0", "P-4")
        ' 3 + 5 + the new 1 = 9; removing P-4, and adding then removing P-3, leaves 8.
        Assert.Equal(9.0, lots.Quantity)
        lots.Remove("P-4")
        lots.AddLot("P-3", "", Nothing, 1)
        lots.Remove("P-3")
        Assert.Equal(8.0, lots.Quantity)
        adj.Save()

        Dim avail As New AvailableItems(Admin(), App.CustomFields, App.CompanyPrefs)
        ' Summed by bin and lot, location 10 holds 8 and bin 10 holds P-1's 3; the stored
        ' procedure gives the same 8.
        avail.Load_CheckQty(CStr(pin), "10", NC_CheckQtyType.NC_SumBinLot, Today, False, 1)
        Dim atMain As AvailableLocation = avail.Item(pin).Locations.Location(10)
        Assert.Equal(8.0, atMain.Qty)
        Assert.Equal(3.0, atMain.Bins.Bin(10).Lots.Lot("P-1").Qty)
        Assert.Equal(8.0, CDbl(Scalar("SELECT Quantity FROM sp_GetItemAvailable('" & pin & "', NULL, 0, 1, 10)")))

        ' 12 in stock and 3 on an open order: 9 available to sell, on the order line too.
        Dim bolt As Integer = NewItem("Committed Bolt")
        StockIn(bolt, 12)
        Dim so As New SalesOrder(Admin(), App.CompanyPrefs, App.CustomFields, NC_TranType.NC_TranType_SalesOrder)
        so.AddNew(NC_TranType.NC_TranType_SalesOrder)
        so.Customer = CustomerWithAddress("Committed Buyer")
        so.Location = 10
        so.LineItems.AddLine(bolt, "", 3)
        so.Save()
        avail.Load_CheckQty(CStr(bolt), "10", NC_CheckQtyType.NC_AvailableToSell, Today, False, 1)
        Assert.Equal(9.0, avail.Item(bolt).Locations.Location(10).Qty)
        ' ReloadAvailable refreshes the order lines' Available from current stock, so it matches
        ' the 9 above.
        so.ReloadAvailable()
        Assert.Equal(9.0, so.LineItems(1).Available)
        ' A ship doc's picks move from committed to allocated: still 9 until it ships.
        Dim sd As ShipDoc = so.PrepareShipDoc(so.LineItems(1).ShipDates.ItemByIndex(1).ShipDate, 1, 10)
        sd.LineItems(1).FillBins.Add(10).Quantity = 3
        Assert.True(sd.Save())
        ' Allocated comes back as -3 once the picks are saved, while available to sell stays 9
        ' because the 3 were already committed to the order.
        Assert.Equal(-3.0, CDbl(Scalar("SELECT Allocated FROM sp_GetItemAvailable('" & bolt & "', NULL, 0, 1, 10)")))
        so.ReloadAvailable()
        Assert.Equal(9.0, so.LineItems(1).Available)

        Dim loc As New Location(Admin(), App.CompanyPrefs, App.CustomFields)
        ' Location 10 is the one every test stocks; its default bin is 10, named Default.
        loc.Load(10)
        Assert.Equal("Main Warehouse", loc.Name)
        Assert.Equal(10, loc.DefaultBin)
        Assert.Equal("Default", loc.Bins.BinByID(10).Name)
    End Sub
End Class
