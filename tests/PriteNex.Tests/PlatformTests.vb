Imports System.IO

''' <summary>
''' Preferences, company data, custom fields, object mapping, COM helpers, document numbers, errors and
''' the web cache.
''' </summary>
<Collection("Database")>
Public Class PlatformTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so the host is started before every test. The
    ''' Database collection keeps these tests from running in parallel with other classes in that
    ''' collection, which matters because they share one database and its preferences.
    ''' </summary>
    Public Sub New()
        Host.Start()
    End Sub

    <Fact>
    Public Sub Preferences_AreReadAndWritten()
        Dim prefs As New CompanyPreference
        ' Load must run before any read; the asserted values come from the preference rows already
        ' in the test database.
        prefs.Load()
        ' The default indexer takes a name and a fallback; here the stored value comes back, not
        ' the fallback.
        Assert.Equal("US", prefs("QBVer", ""))
        Assert.Equal(2, prefs.GetIntegerValue("PriceDecimal"))
        Assert.True(prefs.GetBooleanValue("InTran_In_Avail"))
        ' A missing name yields the supplied fallback through GetStringValue, while Value yields
        ' DBNull for the same name, so callers choose between a typed default and a null marker.
        Assert.Equal("none", prefs.GetStringValue("NoSuchPref", "none"))
        Assert.Equal(DBNull.Value, prefs.Value("NoSuchPref"))
        prefs.SetValue("CentPrefix", "and ")
        ' Setting the same name a second time checks that the stored value is replaced rather than
        ' the first value staying readable.
        prefs.SetValue("CentPrefix", "with ")
        Assert.Equal("with ", prefs("CentPrefix", ""))
        ' The module helper inserts a missing preference with its default.
        Assert.Equal(7, modDalFuncs.GetCompanyProperty("ReorderDays", 7))
        ' Worked through: the module helper found no ReorderDays row, so it returned 7 and stored
        ' it; this call, with a fallback of 0, therefore reads back 7.0 from the stored row.
        Assert.Equal(7.0, cDAL.GetCompanyProperty("ReorderDays", 0))
        Dim v As String = ""
        ' GetCompanyPref reports presence as its result and passes the text back by reference, so
        ' PriceDecimal 2 arrives as the string "2".
        Assert.True(GetCompanyPref("PriceDecimal", v))
        Assert.Equal("2", v)
        ' For a missing name the result is False; the test does not check what v holds afterwards.
        Assert.False(GetCompanyPref("NoSuchPref", v))
    End Sub

    <Fact>
    Public Sub DecimalFormats_FollowThePreferences()
        Dim prefs As New CompanyPreference
        prefs.Load()
        Assert.Equal(2, GetDecimalPrice(prefs))
        ' With PriceDecimal at 2, the price format gets two currency decimals and the pattern
        ' below gets two zeros after the point.
        Assert.Equal("{0:C2}", GetPriceFormatString(prefs))
        Assert.Equal("{0:N2}", GetQuantityFormatString(prefs))
        Assert.Equal("###0.00", prefs.DECIMAL_Price)
        ' An unset sales-order quantity format takes the quantity format.
        Assert.Equal(prefs.DECIMAL_Qty, prefs.DECIMAL_SOQty)
        ' Setting CostDecimal to 0 drops the decimal part from the cost pattern entirely.
        prefs.SetValue("CostDecimal", "0")
        Assert.Equal("###0", prefs.DECIMAL_Cost)
        ' Restores the stored value so later tests sharing the database see two cost decimals
        ' again.
        prefs.SetValue("CostDecimal", "2")
    End Sub

    <Fact>
    Public Sub WebPrefs_AndCompanyData_AreReadFromCompany()
        Dim doc As New Xml.XmlDocument
        doc.LoadXml("<WebPrefs><Theme>Blue</Theme></WebPrefs>")
        ' Assigning the document first means LoadWebPrefs returns the XML that was just set.
        App.WebPrefs = doc
        Assert.Contains("<Theme>Blue</Theme>", App.LoadWebPrefs())
        Assert.Equal("Blue", App.WebPrefs.SelectSingleNode("WebPrefs/Theme").InnerText)
        ' Both calls read the same company row, one through the data layer and one through the
        ' combo list manager.
        Assert.Equal("Sample Company", cDAL.GetCompanyInfo().Rows(0)("CompanyName"))
        Assert.Equal("Springfield", ComboListManager.GetCompanyData().Rows(0)("City"))
    End Sub

    <Fact>
    Public Sub LastCompanyFile_IsReadFromConfigXml()
        ' The folder sits under the roaming application data folder of the user running the tests.
        Dim dir As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "CalteZo", "AllOrders")
        Dim file As String = Path.Combine(dir, "Config.xml")
        Directory.CreateDirectory(dir)
        Try
            ' Writes a minimal config that holds only the element the reader needs.
            IO.File.WriteAllText(file, "<Config><LastCompanyFile>Sample.company</LastCompanyFile></Config>")
            Assert.Equal("Sample.company", New Application().GetLastCompanyFile())
            IO.File.Delete(file)
            ' Once the file is gone, the reader raises an IO error; ThrowsAny also accepts
            ' subclasses such as FileNotFoundException.
            Assert.ThrowsAny(Of IOException)(Function() New Application().GetLastCompanyFile())
        Finally
            ' Combining dir with ".." names its parent folder, so the recursive delete removes
            ' that whole parent folder and not just AllOrders.
            Directory.Delete(Path.Combine(dir, ".."), True)
        End Try
    End Sub

    <Fact>
    Public Sub CustomFields_LoadTheirDefinitionsAndMoveValues()
        Dim cf As CustomFields = App.CustomFields
        ' In the test data, the CustomerRegion definition carries two selections, and North is
        ' marked as the default.
        Assert.Equal(2, cf("CustomerRegion").Selections.Count)
        Assert.True(cf("CustomerRegion").Selections("North").IsDefault)
        Assert.True(cf.TableHasCustomFieldsDefined("Customer"))
        ' A table with no definitions reports False rather than throwing.
        Assert.False(cf.TableHasCustomFieldsDefined("tblBin"))
        ' The customer is built with the same field set, so its indexer knows CustomerRegion.
        Dim customer As New Customer(Host.SignIn("admin@example.com", 1), App.CompanyPrefs, cf)
        ' A value is taken from a row of another table by its caption.
        Dim dt As New DataTable
        dt.Columns.Add("SORegion")
        dt.Rows.Add("South")
        ' The source column is named SORegion, not CustomerRegion, yet the value still lands
        ' because the match is made by caption.
        cf.CopyCustomFields("tblSalesOrder", dt.Rows(0), "Customer", customer)
        Assert.Equal("South", customer("CustomerRegion"))
        ' The key name and key value arrays are paired to form the WHERE clause; the text value is
        ' quoted and the numeric key is not.
        Assert.Equal("UPDATE Customer SET CustomerRegion='South' WHERE NCCustomerID=5;", cf.GetSaveSQL("Customer", customer, {"NCCustomerID"}, {5}))
        Dim ds As New DataSet
        ds.Tables.Add(New DataTable)
        ds.Tables(0).Columns.Add("CustomerRegion")
        ' The column starts as DBNull, so the assert shows that SaveValues wrote the customer's
        ' value into it.
        ds.Tables(0).Rows.Add(DBNull.Value)
        cf.SaveValues(ds, "Customer", customer)
        Assert.Equal("South", ds.Tables(0).Rows(0)("CustomerRegion"))
        ds.Tables(0).Rows(0)("CustomerRegion") = "North"
        ' After the row is changed, loading it back shows that values also flow from the dataset
        ' to the object.
        cf.LoadValues(ds, "Customer", customer)
        Assert.Equal("North", customer("CustomerRegion"))
        ' A table others copy from keeps that mark beside a field that is not required.
        Scalar("INSERT INTO refCustomFieldTables (TableName, CanCopyFrom) VALUES ('tblCopySource', 1); INSERT INTO refCustomFields (NCTable, NCField, NCFieldTypeID) VALUES ('tblCopySource', 'CopyNote', 1)")
        ' A fresh instance loaded for just that table keeps the check apart from the shared
        ' App.CustomFields.
        Dim source As New CustomFields
        source.Load("tblCopySource")
        Assert.True(source.IsSourceTable("tblCopySource"))
        Assert.False(source("CopyNote").IsRequired)
    End Sub

    <Fact>
    Public Sub ReferenceTable_IsDeletedInTheCallersTransaction()
        ' One helper owns the connection and both transactions, so the deletes and the counts all
        ' run on the same connection.
        Using db As New SQLHelper
            Dim id As Integer = CInt(db.ExecScalar("INSERT INTO aoReferenceTable (TableName) VALUES ('Regions'); SELECT SCOPE_IDENTITY()"))
            Dim ref As New aoReferenceTable With {.ReferenceTableID = id}
            Dim tran = db.BeginTrans("REF")
            ' The delete is handed the caller's connection and transaction, which is why the
            ' rollback on the next line undoes it.
            ref.delete(db.Connection, tran)
            db.RollBack("REF", tran)
            ' A count of 1 after the rollback shows the row survived; the count of 0 after the
            ' commit shows the same delete took effect.
            Assert.Equal(1, CInt(db.ExecScalar("SELECT COUNT(*) FROM aoReferenceTable WHERE ReferenceTableID = " & id)))
            tran = db.BeginTrans("REF")
            ref.delete(db.Connection, tran)
            db.CommitTrans(tran)
            Assert.Equal(0, CInt(db.ExecScalar("SELECT COUNT(*) FROM aoReferenceTable WHERE ReferenceTableID = " & id)))
            ' After a delete inside a passed-in transaction, the object's Commit property reads
            ' False.
            Assert.False(ref.Commit)
        End Using
    End Sub

    <Fact>
    Public Sub ObjectMapping_SavesLoadsAndDeletesByReflection()
        Dim act As New Activity With {.Subject = "Call back", .Body = "About the order", .ActivityTypeId = 1, .ActivityStatusId = 1,
                                      .DueDate = #1/15/2027#, .CreatedBy = "Admin"}
        ' An id of 0 makes SaveObject insert the row and return the new key; DateCreated is in the
        ' exclusion list, so the insert does not write that property.
        Dim id As Integer = SaveObject(New SQLHelper, act, "Activity", "ActivityId", 0, Nothing, New List(Of String) From {"DateCreated"})
        Assert.True(id > 0)
        act.ActivityId = id
        act.Subject = "Call again"
        ' With ActivityId now set, the same call updates the existing row instead of inserting a
        ' new one.
        SaveObject(New SQLHelper, act, "Activity", "ActivityId")
        Dim loaded As New Activity
        Using db As New SQLHelper, dr = db.GetDataReader("SELECT * FROM Activity WHERE ActivityId = " & id)
            dr.Read()
            ' Properties are filled from the reader's columns by name, so both the changed subject
            ' and the due date round-trip.
            PopulateObjectFromDataReader(loaded, dr)
        End Using
        Assert.Equal("Call again", loaded.Subject)
        Assert.Equal(#1/15/2027#, loaded.DueDate)
        ' IsUnique takes the table, the column, the key column, a key to leave out and the value;
        ' leaving out 0 finds the saved row, so the subject is taken.
        Assert.False(IsUnique("Activity", "Subject", "ActivityId", 0, "Call again"))
        ' Leaving out the row's own key makes the value count as unique, which is what an edit of
        ' that same row needs.
        Assert.True(IsUnique("Activity", "Subject", "ActivityId", id, "Call again"))
        DeleteObject(New SQLHelper, id, "Activity", "ActivityId")
        ' After the delete, no row holds the subject, so it is unique again.
        Assert.True(IsUnique("Activity", "Subject", "ActivityId", 0, "Call again"))
    End Sub

    <Fact>
    Public Sub SubLevelSql_ListsATreeWithItsLineage()
        Using db As New SQLHelper
            ' SCOPE_IDENTITY returns the new root key from this batch, which is then used as the
            ' parent of both children.
            Dim root As Integer = CInt(db.ExecScalar("INSERT INTO Category (Name) VALUES ('Tools'); SELECT SCOPE_IDENTITY()"))
            db.ExecNonQuery("INSERT INTO Category (Name, ParentId) VALUES ('Saws', " & root & ")")
            db.ExecNonQuery("INSERT INTO Category (Name, ParentId, IsActive) VALUES ('Old saws', " & root & ", 0)")
            ' Lineage joins the names from the root down, with a slash after each; Saws, one step
            ' below the root, has SubLevel 1.
            Dim dt As DataTable = db.GetDataSet(GetSQLforSubLevel("Category", "CategoryId", "Name", "", True, False, 0)).Tables(0)
            Dim saws As DataRow = dt.Select("Lineage = 'Tools/Saws/'")(0)
            Assert.Equal(1, CInt(saws("SubLevel")))
            Assert.Equal(True, saws("IsActive"))
            ' The inactive child is still listed, with IsActive False, so this query does not
            ' filter out inactive rows.
            Assert.Equal(False, dt.Select("Lineage = 'Tools/Old saws/'")(0)("IsActive"))
        End Using
    End Sub

    <Fact>
    Public Sub ComHelpers_BuildLiteralsAndFieldLists()
        ' The apostrophe is doubled and the result is wrapped in quotes, ready to splice into SQL
        ' text.
        Assert.Equal("'O''Neil'", cDAL.FixString("O'Neil"))
        ' With a second argument of 1, an empty string becomes the bare NULL keyword.
        Assert.Equal("NULL", cDAL.FixString("", 1))
        Assert.Equal("'2/3/2026'", cDAL.FixDate(#2/3/2026#))
        ' Zero goes to NULL.
        Assert.Equal(DBNull.Value, cDAL.Ztn(0))
        ' Passing True returns the literal text NULL for building SQL, instead of DBNull.
        Assert.Equal("NULL", cDAL.Ztn(0, True))
        ' A nonzero value passes through unchanged.
        Assert.Equal(5, cDAL.Ztn(5))
        Assert.Equal("x", cDAL.Nlz(DBNull.Value, "x"))
        ' The parent is the part of a full name before the colon.
        Assert.Equal("Tools", cDAL.GetParentName("Tools:Saws"))
        Assert.Equal("Sample Company", cDAL.OpenRS1("SELECT CompanyName FROM Company", NCDataTypes.ncOutputMode.ncOutArray)(0)(0))
        Using db As New SQLHelper
            ' @@IDENTITY returns the last identity value created on this connection.
            Dim cust As Integer = CInt(db.ExecScalar("INSERT INTO Customer (Name, FullName) VALUES ('Acme', 'Acme:Main'); SELECT @@IDENTITY"))
            Assert.Equal("Acme:Main", cDAL.GetItemFullName("Customer", cust))
            ' The reverse lookup by FullName returns the same key that GetItemFullName started
            ' from.
            Assert.Equal(cust, cDAL.GetItemNCID("Customer", "Acme:Main", "FullName", True))
        End Using
        Dim fields As New cFields
        fields.Add("Qty", "Double", 3)
        Assert.Equal(3, fields("Qty").Value)
        ' Exists gives the number 0 for a missing field, not a Boolean.
        Assert.Equal(0, fields.Exists("Price"))
        Using db As New SQLHelper
            ' A user with ViewCostPrices set to 0 is stored first, so the column list can be built
            ' for that user.
            db.ExecNonQuery("INSERT INTO [User] (UserName, ViewCostPrices) VALUES ('NoCosts', 0)")
        End Using
        Dim user As Integer
        Using db As New SQLHelper
            user = CInt(db.ExecScalar("SELECT NCUserID FROM [User] WHERE UserName = 'NoCosts'"))
        End Using
        Dim cols As New NCFields(Host.SignIn("nocosts@example.com", user))
        ' For this user a cost column cannot be shown while a quantity column can, so visibility
        ' depends on both the field type and the user.
        Assert.False(cols.Add("Cost", NCDataTypes.NCFieldType.ncCost).CanShow)
        Assert.True(cols.Add("Qty", NCDataTypes.NCFieldType.ncQuantity).CanShow)
    End Sub

    <Fact>
    Public Sub DocumentNumbers_ComeFromPreferencesAndTheNumbersInUse()
        ' Each listed transaction type must give a next number of at least 1 and must treat a
        ' far-off number as free.
        For Each t As NCDataTypes.NC_TranType In {NCDataTypes.NC_TranType.NC_TranType_WO, NCDataTypes.NC_TranType.NC_TranType_PO,
                NCDataTypes.NC_TranType.NC_TranType_Bill, NCDataTypes.NC_TranType.NC_TranType_Adjustment, NCDataTypes.NC_TranType.NC_TranType_Disassembly,
                NCDataTypes.NC_TranType.NC_TranType_RFP, NCDataTypes.NC_TranType.NC_TranType_CreditMemo, NCDataTypes.NC_TranType.NC_TranType_Transfer,
                NCDataTypes.NC_TranType.NC_TranType_Quote, NCDataTypes.NC_TranType.NC_TranType_SalesOrder, NCDataTypes.NC_TranType.NC_TranType_RMA,
                NCDataTypes.NC_TranType.NC_TranType_Shipping, NCDataTypes.NC_TranType.NC_TranType_CustReturn, NCDataTypes.NC_TranType.NC_TranType_MRO,
                NCDataTypes.NC_TranType.NC_TranType_MRS, NCDataTypes.NC_TranType.NC_TranType_ValAdj}
            Assert.True(cDAL.GetNextDocNo(t) >= 1)
            Assert.True(IsUniqueDocNo(t, 999999))
        Next
        Using db As New SQLHelper
            ' Inserts a purchase order numbered 40, which becomes the highest purchase order
            ' number in use.
            db.ExecNonQuery("INSERT INTO tblPO (POID, POTranID) VALUES (40, 6)")
        End Using
        ' The next number goes past the highest one in use, for its own transaction type only.
        modDalFuncs.SetNextDocNo(NCDataTypes.NC_TranType.NC_TranType_PO, 3)
        ' Worked through: the stored next number is 3 but 40 is in use, and the result is 41, one
        ' past the highest number in use.
        Assert.Equal(41, cDAL.GetNextDocNo(NCDataTypes.NC_TranType.NC_TranType_PO))
        Assert.False(IsUniqueDocNo(NCDataTypes.NC_TranType.NC_TranType_PO, 40))
        ' Number 40 stays free for requests for price, because uniqueness is checked within each
        ' transaction type.
        Assert.True(IsUniqueDocNo(NCDataTypes.NC_TranType.NC_TranType_RFP, 40))
        cDAL.SetNextDocNo(NCDataTypes.NC_TranType.NC_TranType_PO, 60)
        ' With 60 stored and 40 the highest in use, the result is 61; with 3 stored it was 41, so
        ' the larger of the two plus one is returned.
        Assert.Equal(61, cDAL.GetNextDocNo(NCDataTypes.NC_TranType.NC_TranType_PO))
    End Sub

    <Fact>
    Public Sub Scroll_GivesTheLastModifiedTimeOfADocument()
        Using db As New SQLHelper
            ' Document 501 gets a fixed modified time, 502 gets none, and 503 is never inserted.
            db.ExecNonQuery("INSERT INTO tblSalesOrder (SOID, SOTranTypeID, SOLastModified) VALUES (501, 7, '2026-05-04 10:30:00')")
            db.ExecNonQuery("INSERT INTO tblSalesOrder (SOID, SOTranTypeID) VALUES (502, 7)")
        End Using
        Dim nav As New Scroll With {.TranType = NCDataTypes.NC_TranType.NC_TranType_SalesOrder, .LastDocNo = 501}
        Assert.Equal(#5/4/2026 10:30:00 AM#, nav.LastModified)
        nav.LastDocNo = 502
        ' A document without a stored time reports about one day before now; the one-minute window
        ' absorbs the time the test takes.
        Assert.InRange(nav.LastModified, Now.AddDays(-1).AddMinutes(-1), Now.AddDays(-1).AddMinutes(1))
        nav.LastDocNo = 503
        ' A document number with no row at all reports about the current time.
        Assert.InRange(nav.LastModified, Now.AddMinutes(-1), Now.AddMinutes(1))
    End Sub

    <Fact>
    Public Sub RaiseError_LogsToTheDaysFile()
        ' The log file sits beside the assembly, under a name built from the current date
        ' formatted as yyMMdd.
        Dim log As String = Path.Combine(Path.GetDirectoryName(GetType(App).Assembly.Location), "ErrLog_" & Format(Now, "yyMMdd") & ".txt")
        ' RaiseError throws rather than returning; the exception message is the text passed in,
        ' and the same text is written to the day's log.
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() RaiseError(ERR_DUP_ITEM, "PlatformTests", "Duplicate widget."))
        Assert.Equal("Duplicate widget.", ex.Message)
        Assert.Contains("Duplicate widget.", File.ReadAllText(log))
    End Sub

    <Fact>
    Public Sub WebCache_KeepsValues()
        App.Cache("PlatformTests") = 5
        Assert.Equal(5, App.Cache("PlatformTests"))
        App.Cache("PlatformTests") = 6
        ' Reading through CacheHelper sees the value set through App.Cache, so both reach one
        ' store, and the second assignment replaced the first value.
        Assert.Equal(6, CacheHelper.Cache("PlatformTests"))
    End Sub
End Class
