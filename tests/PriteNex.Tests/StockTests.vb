''' <summary>
''' Locations and bins, availability, lots, counts, adjustments and transfers, with the stock
''' posting procedures.
''' </summary>
<Collection("Database")>
Public Class StockTests
    Public Sub New()
        Host.Start()
    End Sub

    Private Shared Function Admin() As String
        Return Host.SignIn("admin@example.com", 1)
    End Function

    Private Shared Function NewItem(ByVal name As String, Optional ByVal lotted As Boolean = False) As Integer
        Return CInt(Scalar("INSERT INTO ItemInventory (Name, FullName, NCItemTypeID, MakeUseTypeID, NCUnitOfMeasureID, Price, AverageCost, HasLotSer) VALUES ('" &
                           name & "', '" & name & "', 10, 1, 1, 5, 2, " & If(lotted, "true", "false") & "); SELECT @@IDENTITY"))
    End Function

    Private Shared Function OnHand(ByVal item As Integer) As Double
        Return CDbl(Scalar("SELECT QuantityOnHand FROM ItemInventory WHERE NCItemInventoryID = " & item))
    End Function

    <Fact>
    Public Sub Adjustment_PostsBinsAndLots()
        Dim bolt As Integer = NewItem("Adjusted Bolt")
        Dim nut As Integer = NewItem("Lotted Nut", True)
        Dim adj As New Adjustment(Admin(), App.CompanyPrefs, App.CustomFields)
        adj.AddNew()
        adj.Account = 5
        With adj.LineItems.AddLine(bolt)
            .FillBins(1).Quantity = 12
        End With
        With adj.LineItems.AddLine(nut)
            With .FillBins(1).Lots
                .AddLot("L-1", "", Nothing, 4)
                .AddLot("L-2", "", Nothing, 6)
            End With
        End With
        Assert.True(adj.Save())
        Assert.Equal(12.0, OnHand(bolt))
        Assert.Equal(10.0, OnHand(nut))
        Assert.Equal(4.0, CDbl(Scalar("SELECT ILNoQuantity FROM tblItemLotNumbers WHERE ILNoNumber = 'L-1'")))
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tblItem_LotSer WHERE LotSer = 'L-2' AND ItemID = " & nut)))
        Assert.Equal(12.0, CDbl(Scalar("SELECT SumQty FROM tblItemAvailable WHERE ItemID = " & bolt)))

        adj.LineItems(1).FillBins(1).Quantity = 7
        adj.Save()
        Assert.Equal(7.0, OnHand(bolt))
    End Sub
End Class
