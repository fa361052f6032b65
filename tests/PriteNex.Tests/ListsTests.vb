Imports System.Web.UI.WebControls

''' <summary>
''' Lists and lookups for screens, work-order figures, deleting a customer and activities.
''' </summary>
<Collection("Database")>
Public Class ListsTests
    ''' <summary>
    ''' Seed runs on the first Seeded.Value only. Every test can ask for the rows, and they are
    ''' inserted once however many tests use them.
    ''' </summary>
    Private Shared ReadOnly Seeded As New Lazy(Of Integer())(AddressOf Seed)

    Public Sub New()
        Host.Start()
    End Sub

    ''' <summary>
    ''' Converts the first column of the first row to Integer. For a statement that returns no rows,
    ''' such as an UPDATE, CInt(Nothing) gives 0.
    ''' </summary>
    Private Shared Function Scalar(ByVal sql As String) As Integer
        Using db As New SQLHelper
            Return CInt(db.ExecScalar(sql))
        End Using
    End Function

    ''' <summary>One row of each list; returns the ids of the customer, the vendor and the timed item.</summary>
    Private Shared Function Seed() As Integer()
        Using db As New SQLHelper
            ' Two reps, one inactive, so the rep list can be shown to leave the inactive one out.
            db.ExecNonQuery("INSERT INTO SalesRep (Name, IsActive) VALUES ('Rita', 1), ('Old Rep', 0)")
            Dim rep As Integer = CInt(db.ExecScalar("SELECT NCSalesRepID FROM SalesRep WHERE Name = 'Rita'"))
            Dim cust As Integer = CInt(db.ExecScalar("INSERT INTO Customer (Name, FullName, SalesRepRef) VALUES ('Zeta', 'Zeta', " & rep & "); SELECT @@IDENTITY"))
            ' A default address titled "Dock 4" for the customer, found later through
            ' GetShipAddresses.
            db.ExecNonQuery("INSERT INTO tblAddresses (AddSourceID, AddSeqNo, AddDefault, AddTitle) VALUES (" & cust & ", 1, 1, 'Dock 4')")
            Dim vend As Integer = CInt(db.ExecScalar("INSERT INTO Vendor (Name) VALUES ('Volt Supply'); SELECT @@IDENTITY"))
            db.ExecNonQuery("INSERT INTO tblVendorAddresses (VendorId, SeqNo, AddTitle) VALUES (" & vend & ", 1, 'Remit')")
            db.ExecNonQuery("INSERT INTO Term (Name) VALUES ('Net 30'); INSERT INTO FOB (FOB) VALUES ('Origin'); INSERT INTO ItemStatus (ItemStatus) VALUES ('Stocked')")
            db.ExecNonQuery("INSERT INTO Class (Name, FullName) VALUES ('Retail', 'Retail'); INSERT INTO Account (Name, FullName) VALUES ('Sales', 'Income:Sales')")
            ' One taxable and one non-taxable code. The non-taxable one backs the default
            ' non-tax-code check, and "Non" is matched by value in the item sales-tax list.
            db.ExecNonQuery("INSERT INTO SalesTaxCode (Name, IsTaxable) VALUES ('Tax', 1), ('Non', 0); INSERT INTO ItemSalesTax (Name, TaxRate) VALUES ('State tax', 0.06)")
            Dim tax As Integer = CInt(db.ExecScalar("SELECT NCSalesTaxCodeID FROM SalesTaxCode WHERE Name = 'Tax'"))
            db.ExecNonQuery("INSERT INTO ItemDiscount (Name, FullName, DiscountRate, SalesTaxCodeRef) VALUES ('Spring', 'Spring', 0.1, " & tax & ")")
            db.ExecNonQuery("INSERT INTO tblProcess (ProcessName) VALUES ('Assemble')")
            ' The timed item carries UPC "0420" and the taxable code, so it can be found by scan
            ' and its tax code can be read back. Its unit 4 reads as "hr".
            Dim timed As Integer = CInt(db.ExecScalar("INSERT INTO ItemInventory (Name, FullName, NCItemTypeID, MakeUseTypeID, NCUnitOfMeasureID, SalesTaxCodeRef, UPC) " &
                                                      "VALUES ('Labour', 'Labour', 20, 2, 4, " & tax & ", '0420'); SELECT @@IDENTITY"))
            ' A report filed under tran type 7. GetReportList(7) finds it, and 99 finds nothing.
            db.ExecNonQuery("INSERT INTO refReports (ReportText, ReportTextReportRPX, ReportTranType) VALUES ('Picking list', 'pick.rpx', 7)")
            ' Callers index the result by position: 0 is the customer, 1 the vendor, 2 the timed
            ' item.
            Return {cust, vend, timed}
        End Using
    End Function

    <Fact>
    Public Sub DropDownLists_AreBoundWithTheirRows()
        Dim ids = Seeded.Value
        ' Each list may hold other rows, so the check only requires that some entry has the given
        ' text.
        Dim check = Sub(ddl As DropDownList, text As String)
                        Assert.Contains(ddl.Items.Cast(Of ListItem)(), Function(li) li.Text = text)
                    End Sub
        ' Each Get function fills the DropDownList it is given and returns it, which is why the
        ' result can be cast back to DropDownList.
        check(ComboListManager.GetCustomers(New DropDownList), "Zeta")
        ' Filtering by Rita's rep ID still lists Zeta, whose SalesRepRef is Rita.
        check(ComboListManager.GetCustomers(New DropDownList, Scalar("SELECT NCSalesRepID FROM SalesRep WHERE Name = 'Rita'")), "Zeta")
        check(ComboListManager.GetVendors(New DropDownList), "Volt Supply")
        check(ComboListManager.GetSalesRep(New DropDownList), "Rita")
        ' The inactive rep is not offered.
        Assert.DoesNotContain(CType(ComboListManager.GetSalesRep(New DropDownList), DropDownList).Items.Cast(Of ListItem)(), Function(li) li.Text = "Old Rep")
        check(ComboListManager.GetTerm(New DropDownList), "Net 30")
        check(ComboListManager.GetClass(New DropDownList), "Retail")
        check(ComboListManager.GetAllItemStatus(New DropDownList), "Stocked")
        check(ComboListManager.GetAccounts(New DropDownList), "Income:Sales")
        check(ComboListManager.GetDiscounts(New DropDownList), "Spring")
        check(ComboListManager.GetItemTaxCodes(New DropDownList), "State tax")
        ' Matches on Value: the entry's value is the code name "Non".
        Assert.Contains(CType(ComboListManager.GetItemSalesTaxCodes(New DropDownList), DropDownList).Items.Cast(Of ListItem)(), Function(li) li.Value = "Non")
        ' "Main Warehouse" and its "Default" bin at location 10 are not inserted by Seed.
        check(ComboListManager.GetLocations(New DropDownList), "Main Warehouse")
        check(ComboListManager.GetBins(10, New DropDownList), "Default")
        check(ComboListManager.GetShipAddresses(ids(0), New DropDownList), "Dock 4")
        check(ComboListManager.GetPaymentAddresses(ids(1), New DropDownList), "Remit")
        check(ComboListManager.GetTranType(New DropDownList), "Sales Order")
        check(ComboListManager.GetCostingItem(New DropDownList), "Labour")
        check(ComboListManager.GetUOMList(New DropDownList), "hr")
        check(ComboListManager.GetItemsList(New DropDownList), "Labour")
        ' AP name values are built as "2-" followed by the vendor ID.
        Assert.Contains(ComboListManager.GetAPNames(New DropDownList).Items.Cast(Of ListItem)(), Function(li) li.Value = "2-" & ids(1))
        check(ComboListManager.User_UnusedRepList(New DropDownList), "Rita")
    End Sub

    <Fact>
    Public Sub TableLists_ReturnTheirRows()
        Dim ids = Seeded.Value
        Assert.Contains(ComboListManager.GetCountryList().Rows.Cast(Of DataRow)(), Function(r) r("Country") = "Canada")
        Assert.Equal("Illinois", ComboListManager.GetStatesList("USA").Rows(0)("State"))
        Assert.Equal("Origin", ComboListManager.GetFOB().Rows(0)("FOB"))
        Assert.Equal("Picking list", ComboListManager.GetReportList(7).Rows(0)("ReportText"))
        ' The table overload of GetUOMList, called with no arguments, returns five units.
        Assert.Equal(5, ComboListManager.GetUOMList().Rows.Count)
        ' Every sales tax code is listed when inactive ones are included.
        Assert.Equal(CInt(Scalar("SELECT COUNT(*) FROM SalesTaxCode")), CType(ComboListManager.GetItemSalesTaxCodes(Nothing, True), DataTable).Rows.Count)
        Assert.Contains(ComboListManager.Customer_UnusedWebUserList().Rows.Cast(Of DataRow)(), Function(r) r("FullName") = "Zeta")
        Assert.Contains(ComboListManager.User_UnusedWebVendorList().Rows.Cast(Of DataRow)(), Function(r) r("FullName") = "Volt Supply")
        ' With no report for a tran type, GetReportList returns Nothing rather than an empty
        ' table.
        Assert.Null(ComboListManager.GetReportList(99))
    End Sub

    <Fact>
    Public Sub Lookups_FindOneValue()
        Dim ids = Seeded.Value
        Assert.Equal("Default", ComboListManager.GetBinName(10))
        Assert.Equal("Main Warehouse", ComboListManager.GetLocation(10))
        Assert.Equal(10, ComboListManager.GetLocationId("Main Warehouse"))
        Assert.Equal("Main Warehouse", ComboListManager.GetLocationAddr(10).Addr1)
        Assert.Equal("hr", ComboListManager.GetUOM(4))
        Assert.Equal("Tax", ComboListManager.GetNameFromSalesTaxCode(Scalar("SELECT NCSalesTaxCodeID FROM SalesTaxCode WHERE Name = 'Tax'")))
        Assert.Equal(False, ComboListManager.StateIsChargeable("OR").Rows(0)(0))
        ' The timed item is found by its UPC. An unknown code returns 0 rather than throwing.
        Assert.Equal(ids(2), ComboListManager.GetScannedItemID("0420", 0, True))
        Assert.Equal(0, ComboListManager.GetScannedItemID("nothing"))
        ' The bin is looked up by name within location 10 and returns its ID, 10.
        Assert.Equal(10, ComboListManager.GetScannedBinID("Default", 10))
        Assert.Equal(Scalar("SELECT ProcessID FROM tblProcess WHERE ProcessName = 'Assemble'"), ComboListManager.GetScannedProcessID("Assemble"))
        ' An unknown technician gives 0.
        Assert.Equal(0, ComboListManager.GetTechnician("nobody@example.com"))
        ' A location has bins of its own only beside its default one.
        Assert.False(LocHasBins(10))
        Dim hasBins As Boolean, defBin As Integer, defName As String = ""
        ' GetLocInfo returns its results through the ByRef arguments. Location 10's default bin is
        ' 10, named "Default".
        GetLocInfo(10, hasBins, defBin, defName)
        Assert.Equal(10, defBin)
        Assert.Equal("Default", defName)
        Assert.Equal(10, GetBinLocation(10))
        Assert.Equal(10, GetDefaultBin(ids(2), 10))
        Assert.False(HasMultipleLocations())
        Assert.True(HasOneLoc())
        Assert.False(IsCustomerLoc(10))
        ' Whatever code is the default non-tax code, its IsTaxable value reads False.
        Assert.False(CBool(Scalar("SELECT IsTaxable FROM SalesTaxCode WHERE NCSalesTaxCodeID = " & GetDefaultNonTaxCode())))
        Assert.Equal(Scalar("SELECT NCSalesTaxCodeID FROM SalesTaxCode WHERE Name = 'Tax'"), GetItemTaxCode(ids(2)))
        ' The result is compared as a Long, and the discount's tax code is the taxable "Tax" code
        ' given in Seed.
        Assert.Equal(CLng(Scalar("SELECT NCSalesTaxCodeID FROM SalesTaxCode WHERE Name = 'Tax'")), GetItemDiscountTaxCode(Scalar("SELECT NCItemDiscountID FROM ItemDiscount WHERE Name = 'Spring'")))
        Dim ds As New DataSet
        ' GetCustomerSOData fills the DataSet passed in. Its first table carries the customer's
        ' rep in the SalesRep column.
        GetCustomerSOData(ds, ids(0))
        Assert.Equal(Scalar("SELECT NCSalesRepID FROM SalesRep WHERE Name = 'Rita'"), CInt(ds.Tables(0).Rows(0)("SalesRep")))
        Assert.False(ItemHasChildren("Labour"))
    End Sub

    <Fact>
    Public Sub WorkOrderFigures_ComeFromFinishedOrders()
        ' The seeded 'Assemble' is the first process (ID 1), the step whose time the repair figure counts.
        Dim ids = Seeded.Value
        ' Puts the process at location 10. The Integer that Scalar returns for this UPDATE is
        ' discarded.
        Scalar("UPDATE tblProcess SET LocationID = 10 WHERE ProcessID = 1")
        ' Average cost 5 is the figure the average work-order cost below is built on.
        Dim part As Integer = Scalar("INSERT INTO ItemInventory (Name, FullName, NCItemTypeID, MakeUseTypeID, NCUnitOfMeasureID, AverageCost) VALUES ('Repair Part', 'Repair Part', 10, 1, 1, 5); SELECT @@IDENTITY")
        StockIn(part, 20)
        Dim unit As New Item(Admin(), App.CompanyPrefs, App.CustomFields)
        unit.AddNew()
        unit.Name = "Repaired Unit"
        unit.GroupID = 3
        unit.HasLotSer = True
        ' The repair step uses process 1 at location 10 and needs 2 of the repair part for each
        ' unit.
        unit.ItemBOM.Processes.Load(0, 1, 10, "", "Repair", 3, 4).Components.Load(0, part, "Repair Part", 2, "parts", 1, 1, 1, 2, NC_ItemType.NC_ItemType_InventoryPart)
        unit.Save()
        Dim docNo As Integer
        ' Two orders, one with 2 hours of time and one with 4. The average repair time is then (2
        ' + 4) / 2 = 3.
        For Each hours As Integer In {2, 4}
            Dim wo As New WorkOrder(Admin(), App.CompanyPrefs, App.CustomFields)
            wo.AddNew(NC_TranType.NC_TranType_WO)
            wo.ItemID = unit.ID
            wo.QtyOrdered = 1
            ' Each order produces one lot named from its hours, "SN-2" or "SN-4". These names are
            ' looked up by GetWoInfo and the item history.
            wo.FillInfo.FillBins.Add(10).Lots.AddLot("SN-" & hours, "", Date.MinValue, 1, "", "", "", "", "", "", True, False, Nothing, Nothing)
            Dim repair As WOProcess = wo.Processes.Cast(Of WOProcess).Single()
            ' EndDt is the start plus the loop's hours, so the assigned time is exactly 2 or 4
            ' hours.
            repair.AssignedTime.Add(New AssignProcessTime With {.CategoryId = 1, .NameID = 1, .StartDt = #1/6/2026 8:00#, .EndDt = #1/6/2026 8:00#.AddHours(hours)})
            ' Spreads the assigned time into the step's values before the order is saved.
            repair.PropigateTimeValues()
            Assert.True(wo.Save())
            ' Picking, moving to In Production and FinishAll are called in that order after the
            ' save.
            wo.PickAll()
            wo.ChangeStatus(1, NC_Status.NC_Status_InProduction)
            Assert.True(wo.FinishAll())
            ' After the loop, docNo holds the 4-hour order, whose lot is "SN-4".
            docNo = wo.DocNo
        Next
        Assert.Equal(3.0, CDbl(CType(ComboListManager.GetAvgRepairTime(unit.ID), DataTable).Rows(0)("AvgRepairTime")))
        ' Each order uses 2 parts at an average cost of 5, so both cost 10 and their average is
        ' 10.
        Assert.Equal(10D, CDec(CType(ComboListManager.GetAvgWOItemCost(unit.ID), DataTable).Rows(0)("AvgCost")))
        Assert.Equal(docNo, ComboListManager.GetWoInfo("SN-4").Rows(0)("WODocNo"))
        Assert.Contains(ComboListManager.GetWOItemHistory(New DropDownList, unit.ID).Items.Cast(Of ListItem)(), Function(li) li.Value = "SN-2")
    End Sub

    <Fact>
    Public Sub NextSeqNo_CountsOnFromTheGivenNumber()
        ' The number after the prefix is raised by 1 and keeps its width: "LOT005" becomes
        ' "LOT006".
        Assert.Equal("LOT006", ComboListManager.GetNextSeqNO(SeqTypes.Lot, "LOT005", 1))
    End Sub

    <Fact>
    Public Sub DeleteCustomer_RemovesItAndQueuesTheDelete_UnlessItHasSubCustomers()
        ' The ticket from signing in is what DeleteCustomer is given as the acting user.
        Dim ticket As String = Host.SignIn("admin@example.com", 1)
        Dim parent, child, plain As Integer
        Using db As New SQLHelper
            parent = CInt(db.ExecScalar("INSERT INTO Customer (Name, FullName, ListID) VALUES ('Parent', 'Parent', 'QB-1'); SELECT @@IDENTITY"))
            ' Kid is tied to Parent only through its FullName "Parent:Kid" and SubLevel 1. No
            ' parent key is set.
            child = CInt(db.ExecScalar("INSERT INTO Customer (Name, FullName, SubLevel) VALUES ('Kid', 'Parent:Kid', 1); SELECT @@IDENTITY"))
            plain = CInt(db.ExecScalar("INSERT INTO Customer (Name, FullName, ListID, EditSequence) VALUES ('Solo', 'Solo', 'QB-2', 'E1'); SELECT @@IDENTITY"))
            For Each id As Integer In {parent, child, plain}
                db.ExecNonQuery("INSERT INTO tblAddresses (AddSourceID, AddSeqNo, AddDefault) VALUES (" & id & ", 1, 1)")
            Next
        End Using
        ' A customer with a sub-customer is refused with False, and its row stays.
        Assert.False(ComboListManager.DeleteCustomer(NCDataTypes.NC_TranType.NC_TranType_Customer, parent, ticket, App.CompanyPrefs, App.CustomFields))
        Assert.True(ComboListManager.DeleteCustomer(NCDataTypes.NC_TranType.NC_TranType_Customer, plain, ticket, App.CompanyPrefs, App.CustomFields))
        Assert.Equal(0, Scalar("SELECT COUNT(*) FROM Customer WHERE NCCustomerID = " & plain))
        Assert.Equal(1, Scalar("SELECT COUNT(*) FROM Customer WHERE NCCustomerID = " & parent))
        ' Deleting Solo queues exactly one SyncQ row that carries its ListID.
        Assert.Equal(1, Scalar("SELECT COUNT(*) FROM SyncQ WHERE TxnTypeID = 120 AND UniqueID = " & plain & " AND ListID = 'QB-2'"))
    End Sub

    <Fact>
    Public Sub Activities_AreSavedListedAndDeleted()
        Dim mgr As New ActivityManager
        Dim act As New Activity With {.Subject = "Quote follow-up", .ActivityTypeId = 1, .ActivityStatusId = 1, .RelatedToTypeId = 120,
                                      .RelatedToObjectId = 77, .CreatedBy = "Admin", .DueDate = #2/1/2027#}
        ' SaveActivity returns the new activity's ID, which GetActivity and DeleteActivity then
        ' take.
        Dim id As Integer = mgr.SaveActivity(act)
        Assert.Equal("Quote follow-up", mgr.GetActivity(id).Subject)
        ' The list is asked for by the related type and object ID the activity was saved with.
        Assert.Equal(1, mgr.GetActivityList(NCDataTypes.NC_TranType.NC_TranType_Customer, 77).Rows.Count)
        mgr.DeleteActivity(id)
        Assert.Equal(0, mgr.GetActivityList(NCDataTypes.NC_TranType.NC_TranType_Customer, 77).Rows.Count)
    End Sub
End Class
