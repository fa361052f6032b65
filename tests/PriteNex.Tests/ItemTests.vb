''' <summary>
''' Items with their vendors, customer part numbers, relations, images and kits; the item hierarchy,
''' status panel and reference data; categories.
''' </summary>
<Collection("Database")>
Public Class ItemTests
    ''' <summary>
    ''' xUnit creates a new instance for each test, so Host.Start runs before every test here. The
    ''' shared Database collection keeps these tests from running in parallel with other classes in
    ''' that collection.
    ''' </summary>
    Public Sub New()
        Host.Start()
    End Sub

    ''' <summary>
    ''' Returns an item in new-record state for the admin user. Callers still have to set Name and
    ''' GroupID before Save, because Item_NeedsANameAndAGroup shows that Save throws without them.
    ''' </summary>
    Private Shared Function NewItem() As Item
        Dim it As New Item(Admin(), App.CompanyPrefs, App.CustomFields)
        Return it.AddNew()
    End Function

    ''' <summary>
    ''' Reads the item through a fresh instance, so assertions see what Save wrote to the database
    ''' rather than values still held in memory.
    ''' </summary>
    Private Shared Function Loaded(ByVal id As Integer) As Item
        Return New Item(Admin(), App.CompanyPrefs, App.CustomFields).Load(id)
    End Function

    <Fact>
    Public Sub Item_IsCreatedWithItsListsAndLoadedBack()
        ' @@IDENTITY returns the key of the row just inserted. The vendor and customer only need
        ' to exist so the item's vendor and customer-part lists can point at them.
        Dim vendor As Integer = CInt(Scalar("INSERT INTO Vendor (Name) VALUES ('Bracket Works'); SELECT @@IDENTITY"))
        Dim cust As Integer = CInt(Scalar("INSERT INTO Customer (Name, FullName) VALUES ('Bracket Buyer', 'Bracket Buyer'); SELECT @@IDENTITY"))
        ' The other item is saved first so it has an ID for the relation to point at.
        Dim other As Item = NewItem()
        other.Name = "Old Bracket"
        other.GroupID = 1
        other.Save()

        Dim it As Item = NewItem()
        it.Name = "Bracket"
        it.GroupID = 1
        it.Price = 12.5
        it.SalesDesc = "Steel bracket"
        it.HasLotSer = True
        ' The 2.5 and 0.5 arguments come back as MinOrder and OrderIncrement in the read-back
        ' below.
        it.Vendors.Add(vendor, "BW-1", 4, 2.5, 0.5, 0, True)
        it.ItemCustomers.Add(cust, "CUST-9")
        ' CascadeRelated makes Save also write the reverse relation. The count below checks for
        ' exactly one row with the older item as primary and this one as related, so the cascade
        ' is neither skipped nor doubled.
        it.ItemRelations.Add(other.ID, other.Name, ItemRelationTypes.Replacement, "newer").CascadeRelated = True
        it.ItemImages.Add("front", "/images/bracket.png")
        Assert.True(it.Save())
        Assert.True(it.ID > 0)
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM ItemRelation WHERE PrimaryItemID = " & other.ID & " AND RelatedItemID = " & it.ID & " AND RelatedItemTypeID = 3")))

        Dim again As Item = Loaded(it.ID)
        Assert.Equal("Bracket", again.Name)
        Assert.Equal(1, again.GroupID)
        ' ItemType is never assigned above, so the inventory-part type must come from group 1 or a
        ' default applied on save or load.
        Assert.Equal(NC_ItemType.NC_ItemType_InventoryPart, again.ItemType)
        Assert.Equal(12.5, again.Price)
        Assert.True(again.HasLotSer)
        Assert.Equal("BW-1", again.Vendors(vendor).PartNo)
        Assert.Equal({2.5, 0.5}, {again.Vendors(vendor).MinOrder, again.Vendors(vendor).OrderIncrement})
        Assert.Equal("CUST-9", again.ItemCustomers(cust).PartNo)
        ' Relations are keyed by the related item's ID as a string, hence CStr.
        Assert.Equal("newer", again.ItemRelations(CStr(other.ID)).Description)
        Assert.Equal("/images/bracket.png", again.ItemImages("front").Path)

        Dim child As Item = NewItem()
        child.Name = "Small"
        ' Setting Parent by name joins it onto the child's full name with a colon, giving
        ' "Bracket:Small".
        child.Parent = "Bracket"
        child.GroupID = 1
        child.Save()
        Assert.Equal("Bracket:Small", Loaded(child.ID).FullName)
        ' 'again' was loaded before the child was saved and still reports it, so HasChildren and
        ' Children read the database when called, not at load time.
        Assert.True(again.HasChildren())
        Assert.Equal({child.ID}, again.Children())
        Assert.False(Loaded(child.ID).HasChildren())

        again.SalesDesc = "Galvanised bracket"
        ' Removing the image from the collection and saving deletes its row, so a reload finds
        ' none.
        again.ItemImages.Remove("front")
        again.Save()
        Assert.Equal("Galvanised bracket", Loaded(it.ID).SalesDesc)
        Assert.Equal(0, Loaded(it.ID).ItemImages.Count)

        ' Only a field of a vendor line changes here. Save must still return True and persist it,
        ' so a change limited to a child list is detected.
        Dim vendorOnly As Item = Loaded(it.ID)
        vendorOnly.Vendors(vendor).Cost = 4.5
        Assert.True(vendorOnly.Save())
        Assert.Equal(4.5, Loaded(it.ID).Vendors(vendor).Cost)
        ' A saved line moved to another vendor is stored under that vendor.
        Dim moved As Item = Loaded(it.ID)
        Dim second As Vendor = NewVendor("Second Bracket Works")
        moved.Vendors(vendor).Vendor = second.ID
        Assert.True(moved.Save())
        ' Looking up the new vendor ID finds the 4.5 cost set earlier, so the line was moved with
        ' its values rather than recreated empty.
        Assert.Equal(4.5, Loaded(it.ID).Vendors(second.ID).Cost)
    End Sub

    <Fact>
    Public Sub Item_NeedsANameAndAGroup()
        Dim it As Item = NewItem()
        it.GroupID = 1
        ' Save reports a missing name by throwing, not by returning False. The name is checked
        ' even though a group is present.
        Assert.Equal("Name cannot be blank.", Assert.ThrowsAny(Of Exception)(Function() it.Save()).Message)
        Dim noGroup As Item = NewItem()
        noGroup.Name = "Groupless"
        Assert.Equal("Item Group cannot be blank.", Assert.ThrowsAny(Of Exception)(Function() noGroup.Save()).Message)
    End Sub

    <Fact>
    Public Sub Kit_IsDefinedSavedAndLoadedWithItsItem()
        Dim red As Item = NewItem()
        red.Name = "Red Cap"
        red.GroupID = 1
        red.Price = 2
        red.Save()
        Dim blue As Item = NewItem()
        blue.Name = "Blue Cap"
        blue.GroupID = 1
        blue.Price = 3
        blue.Save()
        Dim pen As Item = NewItem()
        pen.Name = "Pen Kit"
        ' Group 5 gives the item a kit (see the last test), which is why ItemKit can be filled
        ' here.
        pen.GroupID = 5
        Dim caps As KitComponent = pen.ItemKit.Components.Add(1, "Cap", "Choose a cap", KitType.variable)
        caps.Selections.Add(red.ID, red.Name, 2, 1, True)
        caps.Selections.Add(blue.ID, blue.Name, 3, 1, False)
        Dim inks As KitComponent = pen.ItemKit.Components.Add(2, "Ink", "", KitType.variable)
        inks.Selections.Add(red.ID, red.Name, 2, 2, True)
        pen.Save()

        Dim again As Item = Loaded(pen.ID)
        Assert.Equal(2, again.ItemKit.Components.Count)
        ' Selections come back in the order they were added.
        Assert.Equal({"Red Cap", "Blue Cap"}, again.ItemKit.Components(1).Selections.Cast(Of KitSelection).Select(Function(s) s.ItemName).ToArray())
        Assert.Equal(2.0, again.ItemKit.Components(2).Selections(1).QtyPerUnit)
        ' ComponentID is assigned on save, so it is read from the loaded copy before the rule
        ' refers to it.
        Dim capID As Integer = again.ItemKit.Components(1).ComponentID
        ' The rule ties the ink's red selection to the cap's red selection. The cap component
        ' becomes PreComponentID, as checked after the next reload.
        again.ItemKit.Components(2).RuleComponents.Add(red.ID, red.Name, again.ItemKit.Components(2).ComponentID, "Ink", red.ID, red.Name, capID, "Cap")
        ' Remove(2) drops one of the two cap selections, so one remains after the save and reload.
        again.ItemKit.Components(1).Selections.Remove(2)
        again.Save()
        Dim third As Item = Loaded(pen.ID)
        Assert.Equal(1, third.ItemKit.Components(1).Selections.Count)
        ' Single also proves that exactly one rule was stored.
        Assert.Equal(capID, third.ItemKit.Components(2).RuleComponents.Cast(Of KitRuleComponent).Single().PreComponentID)
    End Sub

    <Fact>
    Public Sub StatusPanelAndReferenceData_AreRead()
        Dim it As Item = NewItem()
        it.Name = "Panel Part"
        it.GroupID = 1
        it.Price = 9
        it.SalesDesc = "For the panel"
        it.Save()
        StockIn(it.ID, 14)
        Dim v As Vendor = NewVendor("Panel Supplier")
        Dim po As New PurchaseOrder(Admin(), App.CompanyPrefs, App.CustomFields)
        po.AddNew(NC_TranType.NC_TranType_PO)
        po.Vendor = v.ID
        ' Five ordered at 3 each. The 3 is the unit cost, because YTDPurchases below comes to 3
        ' bought × 3 = 9.
        po.LineItems.AddLine(it.ID, "", 5, 3)
        po.Save()
        ' The PO is saved and marked sent before Receive builds a receipt from it. Its first
        ' line's first bin then takes 4 of the 5 ordered.
        po.Sent = True
        Dim receipt As ReceiveItems = po.Receive()
        receipt.LineItems.colItems(1).FillBins(1).Quantity = 4
        Assert.True(receipt.Save())
        ' A vendor return of 1 on the PO line it was received on: 3 bought, 2 still on order.
        Dim back As New ReceiveItems(Admin(), App.CompanyPrefs, App.CustomFields)
        back.AddNew(NC_TranType.NC_TranType_CreditMemo)
        back.Vendor = v.ID
        ' The add list loaded for a credit memo and this vendor supplies the received line that
        ' the return is made against.
        back.AddDocs(New OrderLineAddList(Admin(), App.CompanyPrefs, App.CustomFields).Load(NC_TranType.NC_TranType_CreditMemo, v.ID))
        back.LineItems.colItems(1).FillBins(1).Quantity = 1
        back.IsShipped = 1
        Assert.True(back.Save())
        Dim info As ItemInfoList = Loaded(it.ID).GetItemInfoList()
        ' Available 17 = 14 stocked + 4 received − 1 returned. OnOrder 2 = 5 − 4 + 1 returned.
        ' PurchasedUnits 3 = 4 − 1. YTDPurchases 9 = 3 × 3.
        Assert.Equal({17.0, 2.0, 9.0, 3.0}, {info.Available, info.OnOrder, info.YTDPurchases, info.PurchasedUnits})
        ' The ETA is the ship date of the PO line.
        Assert.Equal(po.LineItems(1).ShipDates.ItemByIndex(1).ShipDate, CDate(info.ETA))
        Assert.Equal("Panel Part", info.FullName)
        Assert.Equal("ea", info.UOM)
        Assert.Equal(1, info.StatusList.Count)

        ' Group, type and unit objects given only an ID fill their names from the reference data.
        ' Here group 2 reads as Service and unit 4 reads as "hr".
        Dim grp As New ItemGroup With {.ID = 2}
        Assert.Equal("Service", grp.Name)
        Assert.Equal(NC_ItemType.NC_ItemType_Service, grp.ItemType)
        Assert.Equal("Job", New ItemType With {.ID = NC_ItemType.NC_ItemType_Job}.Name)
        Assert.Equal("hr", New UOM With {.ID = 4}.Short_Renamed)
    End Sub

    <Fact>
    Public Sub Categories_HoldItems()
        Dim manager As New CategoryManager
        ' SaveCategory returns the new category's ID, which is then used as the parent of the next
        ' one.
        Dim tools As Integer = manager.SaveCategory(New Category With {.Name = "Workshop Tools", .IsActive = True})
        Dim saws As Integer = manager.SaveCategory(New Category With {.Name = "Saws", .ParentId = tools, .IsActive = True})
        Assert.Equal(tools, CategoryManager.GetCategoryID("Workshop Tools"))
        Assert.Equal("Saws", CategoryManager.GetCategory(saws).Name)
        ' A second "Saws" under the same parent throws instead of being saved.
        Assert.Throws(Of Exception)(Function() manager.SaveCategory(New Category With {.Name = "Saws", .ParentId = tools}))
        ' Lineage joins the names from the root down, each followed by "/".
        Assert.Contains("Workshop Tools/Saws/", manager.GetHierarchicalCategoryList(0).Select(Function(h) h.Lineage))
        ' A list rooted at a category holds no lineage beginning with that category's own name.
        Assert.DoesNotContain(manager.GetHierarchicalCategoryList(tools), Function(h) h.Lineage.StartsWith("Workshop Tools"))
        Dim saw As Item = NewItem()
        saw.Name = "Hand Saw"
        saw.GroupID = 1
        saw.Save()
        manager.SaveCategoryItems(New List(Of CategoryItem) From {New CategoryItem With {.CategoryId = saws, .ItemId = saw.ID}})
        Assert.Equal({saw.ID}, manager.GetCategoryItems(saws).Select(Function(c) c.ItemId).ToArray())
        ' The first column of ItemsNotIncluded is the item ID, and an item already in the category
        ' is left out.
        Assert.DoesNotContain(manager.ItemsNotIncluded(saws).Rows.Cast(Of DataRow), Function(r) CInt(r(0)) = saw.ID)
        Assert.True(manager.DeleteCategory(saws))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM Category WHERE CategoryId = " & saws)))
    End Sub

    <Fact>
    Public Sub CopyFromAndTypeChange_CarryTheSetupAndClearKits()
        Dim vendor As Integer = CInt(Scalar("INSERT INTO Vendor (Name) VALUES ('Copy Source Vendor'); SELECT @@IDENTITY"))
        Dim source As Item = NewItem()
        source.Name = "Source Part"
        source.GroupID = 1
        source.Price = 7
        source.Weight = 2
        source.Vendors.Add(vendor, "SRC", 3, 1, 1, 0, True)
        source.ItemImages.Add("front", "/images/front.png")
        source.ItemImages.Add("back", "/images/back.png")
        source.Save()
        Dim copy As Item = NewItem()
        copy.Name = "Copied Part"
        copy.GroupID = 1
        ' The copy gets its Name and GroupID before CopyFrom and is saved as "Copied Part". Price,
        ' weight, vendor lines and images are taken from the loaded source.
        copy.CopyFrom(Loaded(source.ID))
        Assert.True(copy.Save())
        Dim again As Item = Loaded(copy.ID)
        Assert.Equal(7.0, again.Price)
        Assert.Equal(2.0, again.Weight)
        Assert.Equal("SRC", again.Vendors(vendor).PartNo)
        ' The source still has exactly one vendor row, so copying adds rows for the new item
        ' instead of moving the source's rows.
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM ItemVendor WHERE NCItemInventoryID = " & source.ID)))
        Assert.Equal("/images/back.png", again.ItemImages("back").Path)
        Assert.Equal(2, Loaded(source.ID).ItemImages.Count)
        ' Copying an item onto itself throws.
        Assert.Throws(Of Exception)(Sub() again.CopyFrom(again))

        Dim kit As Item = NewItem()
        ' Group 5 creates the kit. Moving the item to group 2 (Service) drops it again.
        kit.GroupID = 5
        Assert.NotNull(kit.ItemKit)
        kit.GroupID = 2
        Assert.Null(kit.ItemKit)
    End Sub
End Class
