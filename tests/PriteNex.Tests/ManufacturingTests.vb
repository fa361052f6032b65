''' <summary>
''' Bills of materials, work orders and production, labour time, and MRO orders.
''' </summary>
<Collection("Database")>
Public Class ManufacturingTests
    Public Sub New()
        Host.Start()
    End Sub

    Private Shared Function Admin() As String
        Return Host.SignIn("admin@example.com", 1)
    End Function

    Private Shared Function NewItem(ByVal name As String, ByVal price As Decimal) As Integer
        Return CInt(Scalar("INSERT INTO ItemInventory (Name, FullName, NCItemTypeID, MakeUseTypeID, NCUnitOfMeasureID, Price, AverageCost) VALUES ('" &
                           name & "', '" & name & "', 10, 1, 1, " & price & ", 2); SELECT @@IDENTITY"))
    End Function

    <Fact>
    Public Sub MRO_IsSavedLoadedApprovedAndTotalled()
        Dim cust As Integer = CInt(Scalar("INSERT INTO Customer (Name, FullName) VALUES ('Repair Client', 'Repair Client'); SELECT @@IDENTITY"))
        Scalar("INSERT INTO tblAddresses (AddSourceID, AddSeqNo, AddDefault, AddTitle) VALUES (" & cust & ", 1, 1, 'Main')")
        Dim vendor As Integer = CInt(Scalar("INSERT INTO Vendor (Name) VALUES ('Repair Shop'); SELECT @@IDENTITY"))
        Dim mro As New MRO(Admin(), App.CompanyPrefs, App.CustomFields)
        mro.AddNew(NC_TranType.NC_TranType_MRO)
        mro.Customer = cust
        mro.Vendor = vendor
        mro.LineItems.AddLine(NewItem("Repair Kit", 15), "", 2)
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
        Assert.True(again.Save())
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tblMROItem WHERE MROIMROID = " & mro.DocNo)))
        again.IsApproved = True
        Assert.True(CBool(Scalar("SELECT MROIsApproved FROM tblMRO WHERE MROID = " & mro.DocNo)))
    End Sub
End Class
