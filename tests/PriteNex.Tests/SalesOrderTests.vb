''' <summary>
''' Quotes, sales orders and RMAs: created, edited, saved, loaded, approved and held, converted,
''' paid, taxed and totalled, with their kits and shipped quantities.
''' </summary>
<Collection("Database")>
Public Class SalesOrderTests
    Public Sub New()
        Host.Start()
    End Sub

    ''' <summary>
    ''' Each customer gets two addresses: sequence 1, the default in Leeds, and sequence 2 in Hull.
    ''' Orders can ship to the second one, as at 326. Names are written straight into the SQL, so
    ''' test names here contain no apostrophes.
    ''' </summary>
    Private Shared Function NewCustomer(ByVal name As String) As Integer
        Dim id As Integer = CInt(Scalar("INSERT INTO Customer (Name, FullName) VALUES ('" & name & "', '" & name & "'); SELECT @@IDENTITY"))
        Scalar("INSERT INTO tblAddresses (AddSourceID, AddSeqNo, AddDefault, AddTitle, AddCity) VALUES (" & id & ", 1, 1, 'Main', 'Leeds'), (" & id & ", 2, 0, 'Dock', 'Hull')")
        Return id
    End Function

    ''' <summary>
    ''' Every test item has an average cost of 4 and a sale factor of 1, so line quantities and
    ''' prices need no unit conversion.
    ''' </summary>
    Private Shared Function NewItem(ByVal name As String, ByVal price As Decimal) As Integer
        Return CInt(Scalar("INSERT INTO ItemInventory (Name, FullName, NCItemTypeID, MakeUseTypeID, NCUnitOfMeasureID, Price, AverageCost, SaleFactor) VALUES ('" &
                           name & "', '" & name & "', 10, 1, 1, " & price & ", 4, 1); SELECT @@IDENTITY"))
    End Function

    Private Shared Function NewOrder(ByVal tranType As NC_TranType) As SalesOrder
        Dim so As New SalesOrder(Admin(), App.CompanyPrefs, App.CustomFields, tranType)
        so.AddNew(tranType)
        Return so
    End Function

    ''' <summary>
    ''' Loaded reads an order back through a new SalesOrder, so the checks see what Save stored
    ''' rather than what is held in memory.
    ''' </summary>
    Private Shared Function Loaded(ByVal tranType As NC_TranType, ByVal docNo As Integer) As SalesOrder
        Dim so As New SalesOrder(Admin(), App.CompanyPrefs, App.CustomFields, tranType)
        so.Load(tranType, docNo)
        Return so
    End Function

    <Fact>
    Public Sub SalesOrder_IsSavedAndLoadedWithItsLines()
        Dim cust As Integer = NewCustomer("Order Buyer")
        Dim widget As Integer = NewItem("Widget", 10)
        Dim gadget As Integer = NewItem("Gadget", 2.5D)
        Dim so As SalesOrder = NewOrder(NC_TranType.NC_TranType_SalesOrder)
        so.Customer = cust
        so.CustomerPO = "PO-77"
        so.LineItems.AddLine(widget, "", 5)
        With so.LineItems.AddLine(gadget, "", 4).ShipDates
            ' A second ship date takes 3 units of the line to address sequence 2.
            .Add(#2/1/2030#).ShipToAddr.Add(2, 3)
        End With
        Assert.True(so.Save())
        Dim nextSO As Integer = CInt(Scalar("SELECT PreferenceValue FROM CompanyPreference WHERE PreferenceName = 'NextSO'"))
        ' Saving the order advanced NextSO to one past the number it used.
        Assert.Equal(so.DocNo + 1, nextSO)
        ' With no location chosen, the saved order gets ship-from 10.
        Assert.Equal(10, CInt(Scalar("SELECT SOShipFromID FROM tblSalesOrder WHERE SOTranTypeID = 7 AND SOID = " & so.DocNo)))

        Dim again As SalesOrder = Loaded(NC_TranType.NC_TranType_SalesOrder, so.DocNo)
        Assert.Equal("PO-77", again.CustomerPO)
        Assert.Equal(cust, again.Customer)
        Assert.Equal(2, CInt(again.LineItems.Count))
        Assert.Equal(5.0, again.LineItems(1).QtyOrdered)
        Assert.Equal(10.0, again.LineItems(1).Price)
        Assert.Equal(2, CInt(again.LineItems(2).ShipDates.Count))
        Assert.Equal(3.0, again.LineItems(2).ShipDates.Item(#2/1/2030#).ShipToAddr(2).QtyOrdered)
        Assert.Equal(8.0, again.LineItems(2).QtyOrdered)
        ' 70 is 5 widgets at 10 plus 8 gadgets at 2.5, that is 50 + 20.
        Assert.Equal(70.0, CDbl(again.Amount(False)))
        ' Another item on the line with two ship dates drops both; the line starts again with one.
        again.LineItems(2).ItemID = widget
        ' Changing the item of a line that had two ship dates resets it to a single ship date.
        Assert.Equal(1, CInt(again.LineItems(2).ShipDates.Count))

        Dim quote As SalesOrder = NewOrder(NC_TranType.NC_TranType_Quote)
        quote.Customer = cust
        quote.LineItems.AddLine(widget, "", 1)
        quote.Save()
        Dim rma As SalesOrder = NewOrder(NC_TranType.NC_TranType_RMA)
        rma.Customer = cust
        rma.LineItems.AddLine(widget, "", 1)
        rma.LineItems.AddLine(gadget, "", 2)
        rma.Save()
        Assert.Equal(2.0, Loaded(NC_TranType.NC_TranType_RMA, rma.DocNo).LineItems(2).QtyOrdered)
        ' Quotes take their numbers from NextQuote, separate from the sales order counter.
        Assert.Equal(quote.DocNo + 1, CInt(Scalar("SELECT PreferenceValue FROM CompanyPreference WHERE PreferenceName = 'NextQuote'")))
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tblSalesOrder WHERE SOTranTypeID = 17 AND SOID = " & rma.DocNo)))
    End Sub

    <Fact>
    Public Sub Save_RefusesAnOrderChangedSinceItWasLoaded()
        Dim so As SalesOrder = NewOrder(NC_TranType.NC_TranType_SalesOrder)
        so.Customer = NewCustomer("Stale Buyer")
        so.LineItems.AddLine(NewItem("Stale Part", 1), "", 1)
        so.Save()
        Dim first As SalesOrder = Loaded(NC_TranType.NC_TranType_SalesOrder, so.DocNo)
        Dim second As SalesOrder = Loaded(NC_TranType.NC_TranType_SalesOrder, so.DocNo)
        first.Memo = "first"
        Assert.True(first.Save())
        second.Memo = "second"
        ' Both copies were loaded before first saved, so second still holds the older state and
        ' its Save throws rather than overwrite first's memo.
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() second.Save())
        Assert.StartsWith("This record has been updated at the same time by another user.", ex.Message)
    End Sub

    <Fact>
    Public Sub Lines_AreMovedDeletedSortedAndRepriced()
        Dim volume As Integer = CInt(Scalar("INSERT INTO tblPriceLevel (Name, PriceLevelTypeID) VALUES ('Bulk', 60); SELECT @@IDENTITY"))
        ' The volume level's detail rows make the item cost 8 from quantity 1 and 6 from quantity
        ' 10, as the price list at 417 confirms.
        Scalar("INSERT INTO tblPriceLevelDetail (PriceLevelID, DetailID, Rate) VALUES (" & volume & ", 1, 8), (" & volume & ", 10, 6)")
        Dim bulk As Integer = NewItem("Bulk Bolt", 8)
        Scalar("UPDATE ItemInventory SET PriceLevelID = " & volume & " WHERE NCItemInventoryID = " & bulk)
        Dim so As SalesOrder = NewOrder(NC_TranType.NC_TranType_SalesOrder)
        so.Customer = NewCustomer("Line Buyer")
        Dim line As OrderLineItem = so.LineItems.AddLine(bulk, "", 2)
        Assert.Equal(8.0, line.Price)
        ' Raising the quantity past 10 reprices the line at once, from 8 to 6.
        line.QtyOrdered = 12
        Assert.Equal(6.0, line.Price)

        so.LineItems.AddLine(NewItem("Axle", 1), "", 1)
        so.LineItems.AddLine(NewItem("Cog", 1), "", 1)
        so.LineItems.MoveLine(True, 3)
        Assert.Equal({"Bulk Bolt", "Cog", "Axle"}, so.LineItems.Cast(Of OrderLineItem).Select(Function(l) l.NameNumber).ToArray())
        ' The first line moved up stays first.
        so.LineItems.MoveLine(True, 1)
        Assert.Equal({"Bulk Bolt", "Cog", "Axle"}, so.LineItems.Cast(Of OrderLineItem).Select(Function(l) l.NameNumber).ToArray())
        ' SortAlpa orders lines by NameNumber.
        so.LineItems.SortAlpa()
        Assert.Equal({"Axle", "Bulk Bolt", "Cog"}, so.LineItems.Cast(Of OrderLineItem).Select(Function(l) l.NameNumber).ToArray())
        so.Save()
        Dim again As SalesOrder = Loaded(NC_TranType.NC_TranType_SalesOrder, so.DocNo)
        Dim axle As Integer = again.LineItems(1).ItemID
        again.LineItems.DeleteLine(1)
        again.Save()
        Assert.Equal({"Bulk Bolt", "Cog"}, Loaded(NC_TranType.NC_TranType_SalesOrder, so.DocNo).LineItems.Cast(Of OrderLineItem).Select(Function(l) l.NameNumber).ToArray())
        ' Deleting the line and saving also removes that line's rows in tblSalesOrderItemLoc.
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tblSalesOrderItemLoc WHERE SOILSOTranTypeID = 7 AND SOILSOIItemID = " & axle)))
        again = Loaded(NC_TranType.NC_TranType_SalesOrder, so.DocNo)
        ' The same item can be added back after its line was deleted, and the order again saves
        ' with three lines.
        again.LineItems.AddLine(axle, "", 1)
        again.Save()
        Assert.Equal(3, CInt(Loaded(NC_TranType.NC_TranType_SalesOrder, so.DocNo).LineItems.Count))

        Dim level As Integer = CInt(Scalar("INSERT INTO tblPriceLevel (Name, PriceLevelTypeID, Rate) VALUES ('Less ten', 20, -10); SELECT @@IDENTITY"))
        Scalar("UPDATE Customer SET PriceNameID = " & level & " WHERE NCCustomerID = " & again.Customer)
        Dim cog As OrderLineItem = again.LineItems(2)
        cog.Price = 5
        ' RecalcPricing replaces the manual price of 5 with the customer's level price. A rate of
        ' -10 takes ten percent off the item price of 1, giving 0.9. The same rate on Bulk Bolt
        ' gives 8 × 0.9 = 7.2 in the price list below.
        again.RecalcPricing()
        Assert.Equal(0.9, cog.Price, 6)
        Dim prices = CType(again.LineItems(1).PriceList, DataRowCollection).Cast(Of DataRow).Select(Function(r) r("PriceLevel").ToString() & " " & CDbl(r("Qty")) & " " & CDbl(r("Price")))
        ' The price list has a row with a blank level name for the item's own price, one row per
        ' volume break, and the customer's level. Rows whose level name starts with "Wholesale"
        ' are left out of the comparison.
        Assert.Equal({" 1 8", "Bulk 1 8", "Bulk 10 6", "Less ten 1 7.2"}, prices.Where(Function(p) Not p.StartsWith("Wholesale")).ToArray())

        Dim style As Integer = CInt(Scalar("INSERT INTO tblStyle (StyleName, StyleDescription, Attr1, Attr2) VALUES ('Tee', 'cotton', 'Colour', 'Size'); SELECT @@IDENTITY"))
        Dim matrix As Integer = CInt(Scalar("INSERT INTO tblStyleMatrix (StyleID, AttrSelName1, AttrSelName2, SIPrice, SICost) VALUES (" & style & ", 'Red', 'L', 12.5, 5); SELECT @@IDENTITY"))
        ' Passing a style matrix id prices the line at its SIPrice. The description is built as
        ' style name, style description, then each attribute joined to its selection by a hyphen.
        Dim tee As OrderLineItem = again.LineItems.AddLine(axle, "", 1, 0, "", matrix)
        Assert.Equal(12.5, tee.Price)
        Assert.Equal("Tee cotton Colour-Red Size-L", tee.Description)
    End Sub

    <Fact>
    Public Sub Approval_HoldAndLock_FollowRightsAndPreference()
        ' The preference row is read only by a freshly loaded CompanyPreference. Finally removes
        ' it so that other tests run without approval.
        Scalar("INSERT INTO CompanyPreference (PreferenceName, PreferenceValue) VALUES ('SORequireApproval', '1')")
        Try
            Dim prefs As New CompanyPreference
            prefs.Load()
            Dim so As New SalesOrder(Admin(), prefs, App.CustomFields, NC_TranType.NC_TranType_SalesOrder)
            so.AddNew(NC_TranType.NC_TranType_SalesOrder)
            so.Customer = NewCustomer("Approval Buyer")
            so.LineItems.AddLine(NewItem("Approved Part", 3), "", 1)
            Assert.False(so.IsApproved)
            so.IsApproved = True
            ' Setting IsApproved writes to the database at once, before any Save.
            Assert.True(CBool(Scalar("SELECT SOApproved FROM tblSalesOrder WHERE SOTranTypeID = 7 AND SOID = " & so.DocNo)))
            so.IsCreditHold = True
            ' Putting the order on credit hold withdraws its approval.
            Assert.False(so.IsApproved)
            so.Save()
            Assert.True(CBool(Scalar("SELECT SOIsCreditHold FROM tblSalesOrder WHERE SOTranTypeID = 7 AND SOID = " & so.DocNo)))

            ' A user with SOAccess 2 may neither approve nor change credit hold, and both attempts
            ' fail with the resource 524 text. Such a user may still lock the order, but only
            ' admins can unlock it.
            Dim clerk As Integer = CInt(Scalar("INSERT INTO [User] (UserName, SOAccess) VALUES ('Order clerk', 2); SELECT @@IDENTITY"))
            Dim byClerk As New SalesOrder(Host.SignIn("orderclerk@example.com", clerk), prefs, App.CustomFields, NC_TranType.NC_TranType_SalesOrder)
            byClerk.Load(NC_TranType.NC_TranType_SalesOrder, so.DocNo)
            For Each change As Action In {Sub() byClerk.IsApproved = True, Sub() byClerk.IsCreditHold = False}
                Assert.Equal(GetErrorTextFromResource(524), Assert.ThrowsAny(Of Exception)(change).Message)
            Next
            byClerk.Locked = True
            Assert.True(byClerk.Locked)
            Assert.Equal("Only Admins can unlock a transaction.", Assert.ThrowsAny(Of Exception)(Sub() byClerk.Locked = False).Message)
        Finally
            Scalar("DELETE FROM CompanyPreference WHERE PreferenceName = 'SORequireApproval'")
        End Try
    End Sub

    <Fact>
    Public Sub Quote_IsConvertedToAnOrderAndThenStaysActive()
        Dim quote As SalesOrder = NewOrder(NC_TranType.NC_TranType_Quote)
        quote.Customer = NewCustomer("Quote Buyer")
        quote.LineItems.AddLine(NewItem("Quoted Part", 7), "", 2)
        quote.Save()
        Dim quoteNo As Integer = quote.DocNo
        Assert.True(quote.QuoteIsActive)
        quote.QuoteIsActive = False
        Assert.False(quote.QuoteIsActive)
        quote.QuoteIsActive = True
        Assert.True(quote.QuoteIsActive)

        ' Converting switches this same object to a sales order. The following Save writes it
        ' under a new number, makes the quote inactive, and links the two numbers both ways.
        quote.ConvertQuoteToSalesOrder()
        Assert.Equal(NC_TranType.NC_TranType_SalesOrder, quote.TranType)
        Assert.True(quote.Save())
        Dim reloadedQuote As SalesOrder = Loaded(NC_TranType.NC_TranType_Quote, quoteNo)
        Assert.False(reloadedQuote.QuoteIsActive)
        Assert.Equal(quote.DocNo, reloadedQuote.LinkedDocNo)
        Assert.Equal(quoteNo, Loaded(NC_TranType.NC_TranType_SalesOrder, quote.DocNo).LinkedDocNo)
        ' A converted quote cannot be made inactive again, and converting an order that is already
        ' a sales order throws.
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() reloadedQuote.QuoteIsActive = False)
        Assert.Equal("Quote has already been converted to Sales Order# " & quote.DocNo, ex.Message)
        Assert.ThrowsAny(Of Exception)(Sub() Loaded(NC_TranType.NC_TranType_SalesOrder, quote.DocNo).ConvertQuoteToSalesOrder())
    End Sub

    <Fact>
    Public Sub Payment_IsCheckedPreparedSavedAndReloaded()
        Dim cashTerms As Integer = CInt(Scalar("INSERT INTO Term (Name, TermType) VALUES ('Cash with order', 2); SELECT @@IDENTITY"))
        Dim so As SalesOrder = NewOrder(NC_TranType.NC_TranType_SalesOrder)
        so.Customer = NewCustomer("Paying Buyer")
        so.Terms = cashTerms
        so.LineItems.AddLine(NewItem("Paid Part", 12.5D), "", 2)
        ' With these cash terms, the payment must equal the order amount. PreparePayment sets it
        ' to 2 × 12.5 = 25.
        Assert.Equal("Payment amount must equal order amount.", so.PaymentIsValid())
        so.PreparePayment()
        Assert.Equal(25.0, so.Payment.PaymentAmount)
        Assert.Equal("", so.PaymentIsValid())
        so.Payment.Customer.CreditCardNo = "4111111111111111"
        so.Payment.Customer.CID = "737"
        so.Payment.Customer.CreditCardName = "Smith & Sons <Ltd>"
        Dim visa As Integer = CInt(Scalar("SELECT NCPaymentMethodID FROM PaymentMethod WHERE Name = 'Visa'"))
        so.Payment.PaymentMethodID = visa
        so.Save()
        ' The stored order holds neither the card number nor its security code in plain text.
        Dim stored As String = CStr(Scalar("SELECT SOPaymentInfo || COALESCE(SOPaymentRef, '') FROM tblSalesOrder WHERE SOTranTypeID = 7 AND SOID = " & so.DocNo))
        Assert.DoesNotContain("4111111111111111", stored)
        Assert.DoesNotContain("<CID>737</CID>", stored)
        Dim again As SalesOrder = Loaded(NC_TranType.NC_TranType_SalesOrder, so.DocNo)
        Assert.Equal(25.0, again.Payment.PaymentAmount)
        Assert.Equal("Sales Order # " & so.DocNo, again.Payment.Memo)
        ' Loading restores the card number, the security code and a name containing & and <
        ' unchanged.
        Assert.Equal("4111111111111111", again.CustomerObject.CreditCardNo)
        Assert.Equal("737", again.CustomerObject.CID)
        Assert.Equal("Smith & Sons <Ltd>", again.CustomerObject.CreditCardName)
        ' ProcessCreditCard returns False in this test setup.
        Assert.False(again.Payment.ProcessCreditCard())
        ' A method chosen on the order stays when the order goes to a customer with no default method.
        again.Payment.PaymentMethodID = visa
        again.Customer = NewCustomer("Second Payer")
        Assert.Equal(visa, again.Payment.PaymentMethodID)
    End Sub

    <Fact>
    Public Sub TaxAndTotals_FollowTaxableLinesShippingAndDiscount()
        Dim taxable As Integer = CInt(Scalar("INSERT INTO SalesTaxCode (Name, IsTaxable) VALUES ('Taxable goods', 1); SELECT @@IDENTITY"))
        Dim county As Integer = CInt(Scalar("INSERT INTO ItemSalesTax (Name, TaxRate) VALUES ('County rate', 0.08); SELECT @@IDENTITY"))
        Dim discount As Integer = CInt(Scalar("INSERT INTO ItemDiscount (Name, FullName, DiscountRate) VALUES ('Tenth off', 'Tenth off', 0.1); SELECT @@IDENTITY"))
        Dim shipItem As Integer = NewItem("Freight", 0)
        Dim ship As Integer = CInt(Scalar("INSERT INTO ShipMethod (Name, Price, ItemID) VALUES ('Van', 15, " & shipItem & "); SELECT @@IDENTITY"))
        Dim taxed As Integer = NewItem("Taxed Part", 50)
        Scalar("UPDATE ItemInventory SET SalesTaxCodeRef = " & taxable & " WHERE NCItemInventoryID = " & taxed)
        Dim so As SalesOrder = NewOrder(NC_TranType.NC_TranType_SalesOrder)
        so.Customer = NewCustomer("Taxed Buyer")
        so.ItemSalesTax = county
        so.LineItems.AddLine(taxed, "", 2)
        so.LineItems.AddLine(NewItem("Untaxed Part", 20), "", 1)
        Assert.True(so.LineItems(1).IsTaxable)
        Assert.False(so.LineItems(2).IsTaxable)
        so.ShipMethod = ship
        so.DiscountID = discount
        ' The amount is 2 × 50 + 20 = 120, and the discount is 10 percent of that, 12. Tax is 0.08
        ' on the taxed line's 100 only, so 8, and the untaxable discount does not lower it. The
        ' total is 120 − 12 + 15 shipping + 8 = 131.
        Assert.Equal(120.0, CDbl(so.Amount(False)))
        Assert.Equal(12.0, so.DiscountAmount, 6)
        Assert.Equal(15.0, so.ShipAmount)
        Assert.Equal(8.0, so.StateTaxAmount())
        Assert.Equal(0.0, so.FederalTaxAmount())
        Assert.Equal(131.0, so.TotalAmount, 6)
        so.DiscountIsTaxable = True
        so.Save()
        ' The flags are stored as 1 for a taxable discount and 0 for untaxed shipping.
        Assert.Equal("1 0", CStr(Scalar("SELECT SODiscountIsTaxable || ' ' || SOShipIsTaxable FROM tblSalesOrder WHERE SOTranTypeID = 7 AND SOID = " & so.DocNo)))
        Dim again As SalesOrder = Loaded(NC_TranType.NC_TranType_SalesOrder, so.DocNo)
        Assert.Equal(so.TotalAmount, again.TotalAmount, 6)
        ' The stored SOAmount and the reloaded total both match the in-memory total to six decimal
        ' places.
        Assert.Equal(so.TotalAmount, CDbl(Scalar("SELECT SOAmount FROM tblSalesOrder WHERE SOTranTypeID = 7 AND SOID = " & so.DocNo)), 6)
        Assert.Equal(so.StateTaxAmount(), again.StateTaxAmount(), 6)
        ' Giving the line a taxable code makes it taxable and resolves the code's name.
        again.LineItems(2).SalesTaxCode = taxable
        Assert.True(again.LineItems(2).IsTaxable)
        Assert.Equal("Taxable goods", again.LineItems(2).SalesTaxCodeName)
    End Sub

    <Fact>
    Public Sub UpdateShipped_ReadsShipDocsAndListsThem()
        Dim so As SalesOrder = NewOrder(NC_TranType.NC_TranType_SalesOrder)
        so.Customer = NewCustomer("Shipped Buyer")
        Dim part As Integer = NewItem("Shipped Part", 4)
        so.LineItems.AddLine(part, "", 6)
        so.Save()
        Dim shipDate As Date = so.LineItems(1).ShipDates.ItemByIndex(1).ShipDate
        ' Two ship documents for the customer: 9301 has SDShipped 1 and 9302 has SDShipped 0. The
        ' loop below attaches 4 and 1 units of the order's line to them.
        Scalar("INSERT INTO tblShipDoc (SDID, SDTranType, SDCustomerID, SDShipped, SDAmount) VALUES (9301, 4, " & so.Customer & ", 1, 16), (9302, 4, " & so.Customer & ", 0, 4)")
        For Each doc In {"9301, 4", "9302, 1"}
            Dim parts = doc.Split(","c)
            Scalar("INSERT INTO tblShipDocItem (SDISDID, SDISDTranTypeID, SDISOILSOID, SDISOILSOTranTypeID, SDISOILItemID, SDISOILDisplayOrder, SDISOILShipDate, SDIAddSeqNo, SDIQuantity) " &
                   "VALUES (" & parts(0) & ", 4, " & so.DocNo & ", 7, " & part & ", 1, '" & shipDate.ToString("yyyy-MM-dd") & "', 1, " & parts(1) & ")")
        Next
        so.UpdateShipped()
        ' QtyShipped counts both documents, 4 + 1 = 5, whatever their SDShipped flag.
        Assert.Equal(5.0, Loaded(NC_TranType.NC_TranType_SalesOrder, so.DocNo).LineItems(1).QtyShipped)
        ' Argument 2 lists both documents, while argument 1 lists only 9301, the one with
        ' SDShipped 1.
        Assert.Equal({9301, 9302}, so.GetRelatedShipDocs(2).Rows.Cast(Of DataRow).Select(Function(r) CInt(r("SDID"))).OrderBy(Function(i) i).ToArray())
        Assert.Equal({9301}, so.GetRelatedShipDocs(1).Rows.Cast(Of DataRow).Select(Function(r) CInt(r("SDID"))).ToArray())
        ' A line that has shipments cannot be deleted.
        Assert.Throws(Of Exception)(Function() Loaded(NC_TranType.NC_TranType_SalesOrder, so.DocNo).LineItems.DeleteLine(1))
    End Sub

    <Fact>
    Public Sub Kit_IsPutOnAnOrderSavedAndRemoved()
        Dim cap As Integer = NewItem("Order Cap", 2)
        Dim ink As Integer = NewItem("Order Ink", 3)
        Dim pen As New Item(Admin(), App.CompanyPrefs, App.CustomFields)
        pen.AddNew()
        pen.Name = "Order Pen Kit"
        pen.GroupID = 5
        ' Prices and quantities per kit are set so that one kit costs 2 × 1 + 3 × 2 = 8. That is
        ' the kit price at 592 and the ink QtyPerUnit of 2 at 601.
        pen.ItemKit.Components.Add(1, "Cap", "", KitType.variable).Selections.Add(cap, "Order Cap", 2, 1, True)
        pen.ItemKit.Components.Add(2, "Ink", "", KitType.variable).Selections.Add(ink, "Order Ink", 3, 2, True)
        pen.Save()

        Dim so As SalesOrder = NewOrder(NC_TranType.NC_TranType_SalesOrder)
        so.Customer = NewCustomer("Kit Buyer")
        ' Kit(0, id) builds the kit without a group. AddKit puts one line per component on the
        ' order under a new nonzero KitGroupID.
        so.LineItems.AddKit(so.LineItems.Kit(0, pen.ID), 3)
        Assert.Equal({cap, ink}, so.LineItems.Cast(Of OrderLineItem).Select(Function(l) l.ItemID).ToArray())
        Dim group As Integer = so.LineItems(1).KitGroupID
        Assert.NotEqual(0, group)
        Assert.Equal(8.0, so.LineItems.KitPrice(group))
        so.LineItems.SetKitPrice(group, 16)
        ' Setting the kit price to 16 doubles the per-kit price of 8, so the cap line goes from 2
        ' to 4.
        Assert.Equal(4.0, so.LineItems(1).Price)
        so.Save()

        Dim again As SalesOrder = Loaded(NC_TranType.NC_TranType_SalesOrder, so.DocNo)
        Assert.Equal(pen.ID, again.LineItems(2).KitID)
        ' Three kits need 2 ink each, giving 6 on the ink line.
        Assert.Equal(6.0, again.LineItems(2).QtyOrdered)
        Dim onOrder As Kit = again.LineItems.Kit(group, pen.ID)
        Assert.Equal(2.0, onOrder.Components(2).Selections(1).QtyPerUnit)
        ' A kit's lines cannot be deleted one by one. DeleteKit removes the whole group, and after
        ' the save no kit lines remain in the stored order.
        Assert.Throws(Of Exception)(Function() again.LineItems.DeleteLine(1))
        again.LineItems.DeleteKit(group)
        Assert.Equal(0, CInt(again.LineItems.Count))
        again.LineItems.AddLine(cap, "", 1)
        again.Save()
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tblSalesOrderItem WHERE KitGroupID <> 0 AND SOISOTranTypeID = 7 AND SOISOID = " & so.DocNo)))
    End Sub
End Class
