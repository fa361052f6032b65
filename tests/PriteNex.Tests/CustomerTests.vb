''' <summary>
''' Customers with their addresses, credit, holds and sub-customers, vendor addresses, and the sales
''' reference lookups.
''' </summary>
<Collection("Database")>
Public Class CustomerTests
    Public Sub New()
        Host.Start()
    End Sub

    ''' <summary>
    ''' Admin() is called only when no ticket is given; the Customer is loaded through the library,
    ''' not read from SQL.
    ''' </summary>
    Private Shared Function Loaded(ByVal id As Integer, Optional ByVal ticket As String = Nothing) As Customer
        Dim cust As New Customer(If(ticket, Admin()), App.CompanyPrefs, App.CustomFields)
        cust.Load(id)
        Return cust
    End Function

    ''' <summary>
    ''' Columns and values are pasted into the SQL as they are, so each must begin with a comma: ",
    ''' CreditLimit" with ", 5000". Each customer gets address 1 'Main' as the default and address 2
    ''' 'Dock'.
    ''' </summary>
    Private Shared Function NewCustomer(ByVal name As String, Optional ByVal columns As String = "", Optional ByVal values As String = "") As Integer
        Dim id As Integer = CInt(Scalar("INSERT INTO Customer (Name, FullName" & columns & ") VALUES ('" & name & "', '" & name & "'" & values & "); SELECT @@IDENTITY"))
        Scalar("INSERT INTO tblAddresses (AddSourceID, AddSeqNo, AddDefault, AddTitle) VALUES (" & id & ", 1, 1, 'Main'), (" & id & ", 2, 0, 'Dock')")
        Return id
    End Function

    <Fact>
    Public Sub Customer_IsSavedAndLoadedWithAddressesCardAndCustomField()
        Dim cust As New Customer(Admin(), App.CompanyPrefs, App.CustomFields)
        ' AddNew gives the new customer ship-to 1, which is why the count after saving is 3 with
        ' only 2 and 3 added.
        cust.AddNew()
        cust.Name = "Harbor Supply"
        cust.CreditLimit = 5000
        cust.CreditCardNo = "4111111111111111"
        cust.CID = "737"
        cust.BillingAddress.Addr1 = "9 Quay Road"
        ' The custom field is set through the indexer by its name, which must be defined in
        ' App.CustomFields.
        cust("CustomerRegion") = "South"
        With cust.ShippingAddresses.Add(2)
            .Title = "Pier"
            .Addr1 = "Pier 2"
        End With
        cust.ShippingAddresses.Add(3).Title = "Spare"
        Assert.True(cust.Save())
        Dim id As Integer = cust.ID
        ' The card number and CID are not stored as entered, yet Load gives back the entered
        ' values below.
        Assert.NotEqual("4111111111111111", Scalar("SELECT CreditCardNo FROM Customer WHERE NCCustomerID = " & id))
        Assert.NotEqual("737", Scalar("SELECT CID FROM Customer WHERE NCCustomerID = " & id))
        ' Saving queues the customer for sync once: one SyncQ row of type 120.
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM SyncQ WHERE TxnTypeID = 120 AND UniqueID = " & id)))

        Dim again As Customer = Loaded(id)
        Assert.Equal("Harbor Supply", again.Name)
        Assert.Equal("4111111111111111", again.CreditCardNo)
        Assert.Equal("737", again.CID)
        Assert.Equal("9 Quay Road", again.BillingAddress.Addr1)
        Assert.Equal("South", again("CustomerRegion"))
        Assert.Equal(3, again.ShippingAddresses.Count)
        Assert.Equal("Pier 2", again.ShippingAddresses("2").Addr1)
        Assert.True(again.ShippingAddresses("1").IsDefault)
        ' Cards of 15 and 19 digits must each survive a save and a fresh load unchanged.
        For Each card As String In {"378282246310005", "6011000990139424123"}
            again.CreditCardNo = card
            Assert.True(again.Save())
            Assert.Equal(card, Loaded(id).CreditCardNo)
        Next

        ' Deleting only drops the address from the collection; the row goes when Save runs,
        ' leaving 2 rows.
        again.ShippingAddresses.Delete("3")
        again.ShippingAddresses("2").City = "Hull"
        Assert.True(again.Save())
        Assert.Equal(2, CInt(Scalar("SELECT COUNT(*) FROM tblAddresses WHERE AddSourceID = " & id)))
        Assert.Equal("Hull", Scalar("SELECT AddCity FROM tblAddresses WHERE AddSeqNo = 2 AND AddSourceID = " & id))
        ' The default address, 1, cannot be deleted.
        Assert.Throws(Of Exception)(Sub() again.ShippingAddresses.Delete("1"))
        ' A default bill-to is made beside the ship-to of the same number; it is no ship-to, and a ship-to
        ' made the default leaves it the default bill-to.
        Dim billTo = Function() GetDefaultAddress(NC_TableName.NC_Table_Customer, id, NC_AddressType.NC_AddType_BillTo, "AddTitle")
        Assert.Equal("Default", billTo())
        ' A fresh load still shows two ship-tos, so the default bill-to row is not counted among
        ' them.
        Dim withBill As Customer = Loaded(id)
        Assert.Equal(2, withBill.ShippingAddresses.Count)
        ' The sales order is only built for this customer; it is never saved.
        Dim so As New SalesOrder(Admin(), App.CompanyPrefs, App.CustomFields, NC_TranType.NC_TranType_SalesOrder)
        so.AddNew(NC_TranType.NC_TranType_SalesOrder)
        so.Customer = id
        withBill.ShippingAddresses.SaveDefault("2")
        Assert.Equal("Default", billTo())
        ' A new address after the middle one of three is deleted takes the next free number.
        withBill.ShippingAddresses.Add(3).Title = "Yard"
        ' Adding a number already in use returns Nothing rather than throwing.
        Assert.Null(withBill.ShippingAddresses.Add(3))
        withBill.ShippingAddresses.Delete("2")
        ' After deleting 2 of 1, 2 and 3, the numbers left are 1 and 3, and the new address gets
        ' 4.
        Assert.Equal(4, withBill.ShippingAddresses.Add(New Address).SeqNum)
        ' Ship-to 1 never had a street set, so it loads as an empty string.
        Assert.Equal("", withBill.LoadCustomerAddress(1).Addr1)
    End Sub

    <Fact>
    Public Sub Customer_NamesMustBeUnique()
        ' The clash is with a row written straight to the table, with Name and FullName both
        ' 'Twin'.
        NewCustomer("Twin")
        Dim cust As New Customer(Admin(), App.CompanyPrefs, App.CustomFields)
        cust.AddNew()
        cust.Name = "Twin"
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() cust.Validate())
        Assert.Equal("The customer's full name must be unique.", ex.Message)
        cust.Name = ""
        ' An empty name fails validation too.
        Assert.ThrowsAny(Of Exception)(Sub() cust.Validate())
    End Sub

    <Fact>
    Public Sub CreditHold_ReachesOpenOrdersAndNeedsTheRight()
        Dim id As Integer = NewCustomer("Held")
        ' Order 8101's only line is still open, while order 8102's only line is cleared
        ' (SOIIsCleared 1).
        Scalar("INSERT INTO tblSalesOrder (SOID, SOTranTypeID, SOCustomerID) VALUES (8101, 7, " & id & "), (8102, 7, " & id & ")")
        Scalar("INSERT INTO tblSalesOrderItem (SOISOID, SOISOTranTypeID, SOIItemID, SOIDisplayOrder, SOIIsCleared) VALUES (8101, 7, 1, 1, 0), (8102, 7, 1, 1, 1)")
        ' Yields the hold flags of 8101 and 8102 in that order, e.g. "True,False".
        Dim holds = Function() String.Join(",", {8101, 8102}.Select(Function(so) CStr(CBool(Scalar("SELECT SOIsCreditHold FROM tblSalesOrder WHERE SOID = " & so)))))

        Dim cust As Customer = Loaded(id)
        cust.IsCreditHold = True
        cust.Save()
        ' Saving the hold flags only the order that still has an open line.
        Assert.Equal("True,False", holds())
        ' The stored hold loads for a user who may not manage holds, and for a customer with no session.
        Dim clerk As Integer = CInt(Scalar("INSERT INTO [User] (UserName) VALUES ('Clerk'); SELECT @@IDENTITY"))
        Assert.True(Loaded(id, Host.SignIn("clerk@example.com", clerk)).IsCreditHold)
        ' A Customer built without a ticket still loads the stored hold.
        Dim plain As New Customer()
        plain.Load(id)
        Assert.True(plain.IsCreditHold)
        ' A synced customer's stored proxy and inactive flag load as stored.
        Assert.Equal(id, Loaded(NewCustomer("Synced Proxy", ", EditSequence, Proxy", ", '7', " & id)).Proxy)
        Assert.False(Loaded(NewCustomer("Synced Inactive", ", EditSequence, IsActive", ", '8', false")).IsActive)
        cust.IsCreditHold = False
        cust.Save()
        ' Clearing the hold on the customer clears it on the open order as well.
        Assert.Equal("False,False", holds())

        Dim byClerk As Customer = Loaded(id, Host.SignIn("clerk@example.com", clerk))
        ' The check runs in the property setter, so the clerk fails at the assignment, before any
        ' Save.
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() byClerk.IsCreditHold = True)
        ' The message is the text of error resource 524.
        Assert.Equal(GetErrorTextFromResource(524), ex.Message)
    End Sub

    <Fact>
    Public Sub PriceLevel_LoadsWithItsSyncReference()
        Dim id As Integer = CInt(Scalar("INSERT INTO tblPriceLevel (ListID, EditSequence, Name, PriceLevelTypeID, Rate) VALUES ('PL-1', '3', 'Synced level', 10, 0.1); SELECT @@IDENTITY"))
        Dim level As New PriceLevel
        ' Setting ID is enough to load the row; no Load call is made.
        level.ID = id
        ' The three values joined with spaces: name, ListID, then IsInQB as True.
        Assert.Equal("Synced level PL-1 True", level.Name & " " & level.ListID & " " & level.IsInQB)
    End Sub

    <Fact>
    Public Sub Addresses_SaveOneMakeDefaultAndLoadOne()
        Dim id As Integer = NewCustomer("Addressed")
        Dim cust As Customer = Loaded(id)
        ' Number 2 is 'Dock' from NewCustomer.
        Dim dock As Address = cust.ShippingAddresses("2")
        dock.City = "Leeds"
        ' Address.Save writes just this one row, without saving the customer.
        dock.Save()
        Assert.Equal("Leeds", Scalar("SELECT AddCity FROM tblAddresses WHERE AddSeqNo = 2 AND AddSourceID = " & id))

        ' MakeDefault only moves the flag in memory; SaveDefault below writes it.
        cust.ShippingAddresses.MakeDefault("2")
        Assert.True(cust.ShippingAddresses("2").IsDefault)
        Assert.False(cust.ShippingAddresses("1").IsDefault)
        ' A vendor row (AddRefTable 30) with the same source id and number 1, to check that
        ' SaveDefault leaves it alone.
        Scalar("INSERT INTO tblAddresses (AddRefTable, AddSourceID, AddType, AddSeqNo, AddDefault, AddTitle) VALUES (30, " & id & ", 50, 1, 1, 'Vendor of the same id')")
        cust.ShippingAddresses.SaveDefault("2")
        ' Among the customer's rows (AddRefTable 20), only number 2 is now the default.
        Assert.Equal("2", CStr(Scalar("SELECT AddSeqNo FROM tblAddresses WHERE AddDefault = 1 AND AddRefTable = 20 AND AddSourceID = " & id)))
        ' The vendor's row with the same id keeps its default flag.
        Assert.True(CBool(Scalar("SELECT AddDefault FROM tblAddresses WHERE AddRefTable = 30 AND AddSourceID = " & id)))

        Dim one As Address = cust.LoadCustomerAddress(2)
        Assert.Equal("Leeds", one.City)
        ' After LoadCustomerAddress the collection holds only the loaded address, so the count is
        ' 1 where it was 2.
        Assert.Equal(1, cust.ShippingAddresses.Count)

        Dim vendorID As Integer = CInt(Scalar("INSERT INTO Vendor (Name) VALUES ('Addressed Vendor'); SELECT @@IDENTITY"))
        Scalar("INSERT INTO tblVendorAddresses (VendorId, SeqNo, AddDefault, AddTitle) VALUES (" & vendorID & ", 1, 1, 'Remit')")
        Dim vend As New Vendor(Admin(), App.CompanyPrefs, App.CustomFields)
        vend.Load(vendorID)
        vend.BillingAddresses("1").City = "Derby"
        vend.BillingAddresses("1").Save()
        Assert.Equal("Derby", Scalar("SELECT AddCity FROM tblVendorAddresses WHERE VendorId = " & vendorID))
        ' Saving a vendor address queues the vendor once: one SyncQ row of type 130.
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM SyncQ WHERE TxnTypeID = 130 AND UniqueID = " & vendorID)))
    End Sub

    <Fact>
    Public Sub CheckCreditLimit_SubtractsBalanceOpenOrdersAndUninvoicedShipments()
        Dim id As Integer = NewCustomer("Creditworthy", ", CreditLimit, TotalBalance", ", 5000, 1200")
        Scalar("INSERT INTO tblSalesOrder (SOID, SOTranTypeID, SOCustomerID) VALUES (8201, 7, " & id & ")")
        Scalar("INSERT INTO tblSalesOrderItem (SOISOID, SOISOTranTypeID, SOIItemID, SOIDisplayOrder, SOIPrice, SOIIsCleared) VALUES (8201, 7, 5, 1, 25, 0)")
        ' Order 8201 has 10 ordered and 4 shipped at 25 each, so 6 × 25 = 150 is still open.
        Scalar("INSERT INTO tblSalesOrderItemLoc (SOILSOID, SOILSOTranTypeID, SOILSOIItemID, SOILSOIDisplayOrder, SOILQuantity, SOILShipped) VALUES (8201, 7, 5, 1, 10, 4)")
        Scalar("INSERT INTO tblShipDoc (SDID, SDTranType, SDCustomerID) VALUES (8201, 11, " & id & "), (8202, 11, " & id & ")")
        ' Ship doc 8202 has a target transaction, INV-1, so its 5 × 100 is left out; only 8201's 3
        ' × 100 = 300 counts as not invoiced.
        Scalar("UPDATE tblShipDoc SET SDTargetTranID = 'INV-1' WHERE SDID = 8202")
        Scalar("INSERT INTO tblShipDocItem (SDISDID, SDISDTranTypeID, SDIQuantity, SDIPrice) VALUES (8201, 11, 3, 100), (8202, 11, 5, 100)")

        Dim check = Loaded(id).CheckCreditLimit()
        Assert.Equal(150D, check.OpenOrders)
        Assert.Equal(300D, check.SDNotInvoiced)
        ' 5000 limit − 1200 balance − 150 open orders − 300 shipped but not invoiced = 3350.
        Assert.Equal(3350.0, Loaded(id).OpenCredit)
        ' A customer that was never loaded cannot be checked.
        Assert.ThrowsAny(Of Exception)(Function() New Customer().CheckCreditLimit())
    End Sub

    <Fact>
    Public Sub HasChildren_FindsDirectSubCustomersOnly()
        Dim trunk As Integer = NewCustomer("Trunk")
        NewCustomer("Branch")
        Dim leaf As Integer = NewCustomer("Leaf")
        ' Parenthood is read from the ':' path in FullName: Branch is 'Trunk:Branch' under Trunk,
        ' and nothing lies under Leaf's path.
        Scalar("UPDATE Customer SET FullName = 'Trunk:Branch' WHERE Name = 'Branch'; UPDATE Customer SET FullName = 'Trunk:Branch:Leaf' WHERE Name = 'Leaf'")
        Assert.True(Loaded(trunk).HasChildren())
        Assert.False(Loaded(leaf).HasChildren())
    End Sub

    <Fact>
    Public Sub ReferenceLookups_LoadTheirRows()
        Dim euro As Integer = CInt(Scalar("INSERT INTO Currency (Name, ExchangeRate, Symbol, Code) VALUES ('Euro', 1.25, 'E', 'EUR'); SELECT @@IDENTITY"))
        Dim level As Integer = CInt(Scalar("INSERT INTO tblPriceLevel (Name, PriceLevelTypeID, Rate, NCCurrencyID) VALUES ('Wholesale', 20, -10, " & euro & "); SELECT @@IDENTITY"))
        Dim custType As Integer = CInt(Scalar("INSERT INTO CustomerType (Name, FullName, PriceLevel) VALUES ('Trade', 'Trade', " & level & "); SELECT @@IDENTITY"))
        Dim taxCode As Integer = CInt(Scalar("INSERT INTO SalesTaxCode (Name, IsTaxable, Tax1Rate, Tax2Rate, IsTax1Exempt) VALUES ('Export', 1, 5, 6, 1); SELECT @@IDENTITY"))
        Dim itemTax As Integer = CInt(Scalar("INSERT INTO ItemSalesTax (Name, TaxRate) VALUES ('County', 7.25); SELECT @@IDENTITY"))
        Dim term As Integer = CInt(Scalar("INSERT INTO Term (Name, TermType) VALUES ('Net 45', 1); SELECT @@IDENTITY"))
        Dim discount As Integer = CInt(Scalar("INSERT INTO ItemDiscount (Name, FullName, DiscountRate, SalesTaxCodeRef) VALUES ('Loyal', 'Loyal', 0.1, " & taxCode & "); SELECT @@IDENTITY"))
        Dim ship As Integer = CInt(Scalar("INSERT INTO ShipMethod (Name, Price) VALUES ('Courier', 12); SELECT @@IDENTITY"))
        ' Tiers start at 0, 10 and 50, with prices 5, 4 and 3.
        Scalar("INSERT INTO ShipMethodPrice (NCShipMethodID, Increment, Price) VALUES (" & ship & ", 0, 5), (" & ship & ", 10, 4), (" & ship & ", 50, 3)")
        Dim rep As Integer = CInt(Scalar("INSERT INTO SalesRep (Name, Initial) VALUES ('Sam', 'SM'); SELECT @@IDENTITY"))
        Dim buyer As Integer = NewCustomer("Euro Buyer", ", Currency", ", " & euro)

        Dim ct As New CustomerType With {.ID = custType}
        Assert.Equal("Trade", ct.Name)
        Assert.Equal(level, ct.PriceLevel)
        Dim pl As New PriceLevel With {.ID = level}
        ' PriceLevelTypeID 20 loads as CustomerPrice.
        Assert.Equal(NCDataTypes.PriceLevelTypeID.CustomerPrice, pl.PriceLevelType.ID)
        Assert.Equal("E", pl.CurrencySymbol)
        Assert.Equal(-10.0, pl.Rate_Renamed)
        Dim stc As New SalesTaxCode With {.ID = taxCode}
        Assert.Equal("Export", stc.Name)
        ' IsTax1Exempt sets FedIsExempt only; Tax2Rate, 6, is read as StateTaxRate.
        Assert.True(stc.FedIsExempt)
        Assert.False(stc.StateIsExempt)
        Assert.Equal(6.0, stc.StateTaxRate)
        Assert.Equal(7.25, New ItemSalesTax With {.ID = itemTax}.TaxRate)
        Assert.Equal("Net 45", New Term With {.ID = term}.Name)
        ' The Visa payment method is already in the database.
        Assert.Equal("Visa", New PaymentMethod With {.ID = CInt(Scalar("SELECT NCPaymentMethodID FROM PaymentMethod WHERE Name = 'Visa'"))}.name)
        Dim disc As New Discount With {.ID = discount}
        Assert.Equal(0.1, disc.Rate, 6)
        Assert.Equal(taxCode, disc.SalesTaxCodeRef)
        Dim courier As New ShipMethod With {.ID = ship}
        Assert.Equal(3, CInt(courier.Prices.Count))
        ' A weight of exactly 10 still gets the 0 tier's 5; only above 10, as with 10.5, does it
        ' get 4, and 60 falls in the 50 tier.
        Assert.Equal(5D, courier.GetSubPrice(10))
        Assert.Equal(4D, courier.GetSubPrice(10.5))
        Assert.Equal(3D, courier.GetSubPrice(60))
        Assert.Equal("Euro", New aoCurrency With {.ID = euro}.Name)
        Dim fx As New aoCurrency
        ' The customer's Currency column leads to the Euro row and its rate of 1.25.
        fx.LoadByNameID(NCDataTypes.NC_AddressType.NC_AddType_Customer, buyer)
        Assert.Equal(1.25, fx.ExchangeRate)
        fx.LoadByNameID(NCDataTypes.NC_AddressType.NC_AddType_Customer, NewCustomer("Home Buyer"))
        ' With no currency on the customer, the ID is 0 and the rate is 1.0.
        Assert.Equal(0, fx.ID)
        Assert.Equal(1.0, fx.ExchangeRate)
        Dim sam As New SalesRep With {.ID = rep}
        Assert.Equal("SM", sam.Initial)
        ' Loading by ID makes the rep not new.
        Assert.False(sam.IsNew)
    End Sub

    <Fact>
    Public Sub InMemoryEditing_KeepsPriceBracketsAndShipTiersInOrder()
        Dim volume As Integer = CInt(Scalar("INSERT INTO tblPriceLevel (Name, PriceLevelTypeID) VALUES ('Volume', 60); SELECT @@IDENTITY"))
        Dim pl As New PriceLevel With {.ID = volume}
        pl.Details.Add(1, 10)
        pl.Details.Add(10, 9)
        ' Adding 5 with two arguments throws, yet the same bracket with a third argument is
        ' accepted and sorted between 1 and 10.
        Assert.Throws(Of Exception)(Function() pl.Details.Add(5, 8))
        pl.Details.Add(5, 9.5, 2)
        Assert.Equal({1, 5, 10}, pl.Details.Cast(Of PriceLevelDetail).Select(Function(d) d.ItemOrInterval).ToArray())

        Dim tiers As New ShipMethodPrices
        tiers.Add(50, 3)
        tiers.Add(10, 4)
        ' A tier starting at an increment already in the list throws.
        Assert.Throws(Of Exception)(Function() tiers.Add(10, 2))
        ' After Reorder(6) the list is sorted and starts with a tier at 0 priced 6, giving 0, 10
        ' and 50.
        tiers.Reorder(6)
        ' RecalcTo ends each tier one below the next start, so the 0 tier ends at 9, and the last
        ' reads "And Over"; the list is 1-based.
        tiers.RecalcTo()
        Assert.Equal({0, 10, 50}, tiers.Cast(Of ShipMethodPrice).Select(Function(t) t.Increment).ToArray())
        Assert.Equal(6D, tiers(1).Price)
        Assert.Equal(9, CInt(tiers(1).IncrementTo))
        Assert.Equal("And Over", tiers(3).IncrementTo)
        ' ReplaceItem moves the tier at 10 to start at 20.
        tiers.ReplaceItem(10, 20)
        Assert.True(tiers.Exists(20))
        Assert.False(tiers.Exists(10))
    End Sub
End Class
