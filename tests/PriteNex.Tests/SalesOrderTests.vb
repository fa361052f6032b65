''' <summary>
''' Quotes, sales orders and RMAs: created, edited, saved, loaded, approved and held, converted,
''' paid, taxed and totalled, with their kits and shipped quantities.
''' </summary>
<Collection("Database")>
Public Class SalesOrderTests
    Public Sub New()
        Host.Start()
    End Sub

    Private Shared Function Admin() As String
        Return Host.SignIn("admin@example.com", 1)
    End Function

    Private Shared Function NewCustomer(ByVal name As String) As Integer
        Dim id As Integer = CInt(Scalar("INSERT INTO Customer (Name, FullName) VALUES ('" & name & "', '" & name & "'); SELECT @@IDENTITY"))
        Scalar("INSERT INTO tblAddresses (AddSourceID, AddSeqNo, AddDefault, AddTitle, AddCity) VALUES (" & id & ", 1, 1, 'Main', 'Leeds'), (" & id & ", 2, 0, 'Dock', 'Hull')")
        Return id
    End Function

    Private Shared Function NewItem(ByVal name As String, ByVal price As Decimal) As Integer
        Return CInt(Scalar("INSERT INTO ItemInventory (Name, FullName, NCItemTypeID, MakeUseTypeID, NCUnitOfMeasureID, Price, AverageCost, SaleFactor) VALUES ('" &
                           name & "', '" & name & "', 10, 1, 1, " & price & ", 4, 1); SELECT @@IDENTITY"))
    End Function

    Private Shared Function NewOrder(ByVal tranType As NC_TranType) As SalesOrder
        Dim so As New SalesOrder(Admin(), App.CompanyPrefs, App.CustomFields, tranType)
        so.AddNew(tranType)
        Return so
    End Function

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
            .Add(#2/1/2030#).ShipToAddr.Add(2, 3)
        End With
        Assert.True(so.Save())
        Dim nextSO As Integer = CInt(Scalar("SELECT PreferenceValue FROM CompanyPreference WHERE PreferenceName = 'NextSO'"))
        Assert.Equal(so.DocNo + 1, nextSO)

        Dim again As SalesOrder = Loaded(NC_TranType.NC_TranType_SalesOrder, so.DocNo)
        Assert.Equal("PO-77", again.CustomerPO)
        Assert.Equal(cust, again.Customer)
        Assert.Equal(2, CInt(again.LineItems.Count))
        Assert.Equal(5.0, again.LineItems(1).QtyOrdered)
        Assert.Equal(10.0, again.LineItems(1).Price)
        Assert.Equal(2, CInt(again.LineItems(2).ShipDates.Count))
        Assert.Equal(3.0, again.LineItems(2).ShipDates.Item(#2/1/2030#).ShipToAddr(2).QtyOrdered)
        Assert.Equal(8.0, again.LineItems(2).QtyOrdered)
        Assert.Equal(70.0, CDbl(again.Amount(False)))

        Dim quote As SalesOrder = NewOrder(NC_TranType.NC_TranType_Quote)
        quote.Customer = cust
        quote.LineItems.AddLine(widget, "", 1)
        quote.Save()
        Dim rma As SalesOrder = NewOrder(NC_TranType.NC_TranType_RMA)
        rma.Customer = cust
        rma.LineItems.AddLine(widget, "", 1)
        rma.Save()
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
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() second.Save())
        Assert.StartsWith("This record has been updated at the same time by another user.", ex.Message)
    End Sub

    <Fact>
    Public Sub Lines_AreMovedDeletedSortedAndRepriced()
        Dim volume As Integer = CInt(Scalar("INSERT INTO tblPriceLevel (Name, PriceLevelTypeID) VALUES ('Bulk', 60); SELECT @@IDENTITY"))
        Scalar("INSERT INTO tblPriceLevelDetail (PriceLevelID, DetailID, Rate) VALUES (" & volume & ", 1, 8), (" & volume & ", 10, 6)")
        Dim bulk As Integer = NewItem("Bulk Bolt", 8)
        Scalar("UPDATE ItemInventory SET PriceLevelID = " & volume & " WHERE NCItemInventoryID = " & bulk)
        Dim so As SalesOrder = NewOrder(NC_TranType.NC_TranType_SalesOrder)
        so.Customer = NewCustomer("Line Buyer")
        Dim line As OrderLineItem = so.LineItems.AddLine(bulk, "", 2)
        Assert.Equal(8.0, line.Price)
        line.QtyOrdered = 12
        Assert.Equal(6.0, line.Price)

        so.LineItems.AddLine(NewItem("Axle", 1), "", 1)
        so.LineItems.AddLine(NewItem("Cog", 1), "", 1)
        so.LineItems.MoveLine(True, 3)
        Assert.Equal({"Bulk Bolt", "Cog", "Axle"}, so.LineItems.Cast(Of OrderLineItem).Select(Function(l) l.NameNumber).ToArray())
        so.LineItems.SortAlpa()
        Assert.Equal({"Axle", "Bulk Bolt", "Cog"}, so.LineItems.Cast(Of OrderLineItem).Select(Function(l) l.NameNumber).ToArray())
        so.Save()
        Dim again As SalesOrder = Loaded(NC_TranType.NC_TranType_SalesOrder, so.DocNo)
        again.LineItems.DeleteLine(1)
        again.Save()
        Assert.Equal({"Bulk Bolt", "Cog"}, Loaded(NC_TranType.NC_TranType_SalesOrder, so.DocNo).LineItems.Cast(Of OrderLineItem).Select(Function(l) l.NameNumber).ToArray())

        Dim level As Integer = CInt(Scalar("INSERT INTO tblPriceLevel (Name, PriceLevelTypeID, Rate) VALUES ('Less ten', 20, -10); SELECT @@IDENTITY"))
        Scalar("UPDATE Customer SET PriceNameID = " & level & " WHERE NCCustomerID = " & again.Customer)
        Dim cog As OrderLineItem = again.LineItems(2)
        cog.Price = 5
        again.RecalcPricing()
        Assert.Equal(0.9, cog.Price, 6)
    End Sub
End Class

