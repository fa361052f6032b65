''' <summary>
''' SQLHelper against the SQL Server stand-in and PostgreSQL, and App's start.
''' </summary>
<Collection("Database")>
Public Class DatabaseTests
    Public Sub New()
        Host.Start()
    End Sub

    <Fact>
    Public Sub Select_WithParameters()
        Using db As New SQLHelper
            ' The parameter array is the fourth argument; the two optional arguments before it are
            ' skipped.
            Dim ds = db.GetDataSet("SELECT PreferenceValue FROM CompanyPreference WHERE PreferenceName = @Name", , , {New SqlParameter("@Name", "QBVer")})
            Assert.Equal("US", ds.Tables(0).Rows(0)(0))
        End Using
    End Sub

    <Fact>
    Public Sub Procedure_ReturnsItsResultSetsInOrder()
        Using db As New SQLHelper
            Dim id As Integer = CInt(db.ExecScalar("INSERT INTO Customer (Name, FullName) VALUES (N'Multi', N'Multi'); SELECT @@IDENTITY"))
            db.ExecNonQuery("INSERT INTO tblAddresses (AddSourceID, AddSeqNo, AddDefault, AddTitle) VALUES (" & id & ", 1, 1, 'Main')")
            ' The procedure returns the customer row as table 0 and its addresses as table 1.
            Dim ds = db.GetDataSet("exec sp_LoadCustomer " & id & ", -1")
            Assert.Equal(2, ds.Tables.Count)
            Assert.Equal("Multi", ds.Tables(0).Rows(0)("FullName"))
            Assert.Equal("Main", ds.Tables(1).Rows(0)("AddTitle"))
            Assert.Equal(True, ds.Tables(1).Rows(0)("AddDefault"))
        End Using
    End Sub

    <Fact>
    Public Sub Transaction_IsCommittedOrRolledBack()
        Using db As New SQLHelper
            ' Each transaction is named; RollBack takes the name as well as the transaction.
            Dim tran = db.BeginTrans("T1")
            db.ExecNonQuery("INSERT INTO UserLocation (NCUserId, LocId) VALUES (1, 901)", db.Connection, tran)
            db.RollBack("T1", tran)
            tran = db.BeginTrans("T2")
            db.ExecNonQuery("INSERT INTO UserLocation (NCUserId, LocId) VALUES (1, 902)", db.Connection, tran)
            db.CommitTrans(tran)
            ' Only the committed row, 902, remains.
            Assert.Equal(0, CInt(db.ExecScalar("SELECT COUNT(*) FROM UserLocation WHERE LocId = 901")))
            Assert.Equal(1, CInt(db.ExecScalar("SELECT COUNT(*) FROM UserLocation WHERE LocId = 902")))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateAdapter_InsertsThenUpdates()
        ' The first call inserts the property and the second updates the same row; reading back
        ' gives the latest value.
        cDAL.SetCompanyProperty("AdapterTest", "one")
        Assert.Equal("one", cDAL.GetCompanyProperty("AdapterTest", ""))
        cDAL.SetCompanyProperty("AdapterTest", "two")
        Assert.Equal("two", cDAL.GetCompanyProperty("AdapterTest", ""))
    End Sub

    <Fact>
    Public Sub BadStatement_RaisesSqlException()
        Using db As New SQLHelper
            Dim ex = Assert.Throws(Of SqlException)(Sub() db.GetDataSet("SELECT * FROM NoSuchTable"))
            ' 208 is SQL Server's error number for an invalid object name.
            Assert.Equal(208, ex.Number)
            ' The connection stays usable after the error.
            Assert.Equal(1, CInt(db.ExecScalar("SELECT COUNT(*) FROM Company")))
        End Using
    End Sub

    <Fact>
    Public Sub App_StartsWithItsReferenceData()
        ' The indexer takes a default value, here an empty string, used when the preference is
        ' missing.
        Assert.Equal("US", App.CompanyPrefs("QBVer", ""))
        Assert.Equal("###0.00", App.CompanyPrefs.DECIMAL_Qty)
        Assert.True(App.CustomFields.Exists("CustomerRegion"))
        Assert.Equal(4, NC_UOM_HR)
        ' TimeOut is a Single, so the expected value is written 25.0F.
        Assert.Equal(25.0F, App.TimeOut)
    End Sub

End Class
