Imports System.IO
Imports System.Web
Imports DataDynamics.ActiveReports

''' <summary>
''' Report definitions from db/10-reports.sql, the SQL built from them, their output through the
''' renderer stand-in, and the report helpers.
''' </summary>
<Collection("Database")>
Public Class ReportTests
    ''' <summary>
    ''' Seeded runs Seed at most once and shares its array with every test in the class that reads
    ''' Value. Index 0 holds the sales rep, and indexes 1 to 4 hold the order numbers in the order
    ''' Seed enters them.
    ''' </summary>
    Private Shared ReadOnly Seeded As New Lazy(Of Integer())(AddressOf Seed)

    ''' <summary>
    ''' xUnit builds a new instance for each test, so Host.Start runs before every test and not once
    ''' for the whole class.
    ''' </summary>
    Public Sub New()
        Host.Start()
    End Sub

    ''' <summary>
    ''' Orders of one customer entered through SalesOrder while there are two locations: at the default
    ''' ship-from (none given), at a location since removed, and in the future; returns a sales rep and
    ''' the order numbers.
    ''' </summary>
    Private Shared Function Seed() As Integer()
        Dim rep As Integer = CInt(Scalar("INSERT INTO SalesRep (Name) VALUES ('Rory'); SELECT @@IDENTITY"))
        Dim cust As Integer = CustomerWithAddress("Report Buyer")
        Dim item As Integer = CInt(Scalar("INSERT INTO ItemInventory (Name, FullName, NCItemTypeID, MakeUseTypeID, NCUnitOfMeasureID) VALUES ('Reported', 'Reported', 10, 1, 1); SELECT @@IDENTITY"))
        ' enter saves one sales order for the seeded customer, with a single line of the seeded
        ' item at the given amount, and returns the order number. A location of 0 leaves Location
        ' unset, so the order keeps whatever ship-from SalesOrder gives a new order. A refused
        ' Save fails the assert, and that makes Seed itself fail.
        Dim enter = Function(salesRep As Integer, orderDate As Date, amount As Double, location As Integer)
                        Dim so As New SalesOrder(Host.Admin(), App.CompanyPrefs, App.CustomFields, NC_TranType.NC_TranType_SalesOrder)
                        so.AddNew(NC_TranType.NC_TranType_SalesOrder)
                        so.Customer = cust
                        so.SalesRep = salesRep
                        so.OrderDate = orderDate
                        If location <> 0 Then so.Location = location
                        so.LineItems.AddLine(item, "", 1, amount)
                        Assert.True(so.Save())
                        Return so.DocNo
                    End Function
        ' The annex location exists only while the orders are entered. The order placed there
        ' therefore points at a location that is gone by the time any report reads it.
        Dim annex As Integer = CInt(Scalar("INSERT INTO tblLocations (LocLocation) VALUES ('Report Annex'); SELECT @@IDENTITY"))
        Try
            ' The array is computed in full before Finally runs, so the annex is deleted only
            ' after all four saves. The orders are, in turn: a repped order at the default
            ' location, an order with rep 0 and amount 0.5, a repped order at the annex, and a
            ' repped order with a far-future date.
            Return {rep, enter(rep, #1/5/2026 10:30#, 250, 0), enter(0, #2/1/2026#, 0.5, 0), enter(rep, #1/6/2026#, 99, annex), enter(rep, #1/1/2999#, 75, 0)}
        Finally
            ' The delete sits in Finally, so the annex is removed even if one of the saves throws.
            Scalar("DELETE FROM tblLocations WHERE LocID = " & annex)
        End Try
    End Function

    Private Shared Function Admin() As User
        Return App.GetUserObject(Host.SignIn("admin@example.com", 1))
    End Function

    ''' <summary>
    ''' Rows returns the first table of the result set. Callers go on reading these rows after the
    ''' helper has been disposed.
    ''' </summary>
    Private Shared Function Rows(ByVal sql As String) As DataRowCollection
        Using db As New SQLHelper
            Return db.GetDataSet(sql).Tables(0).Rows
        End Using
    End Function

    <Fact>
    Public Sub GetReport_LoadsTheDefinitionWithItsFiltersAndSorts()
        Dim rpt As New aoReport(Admin(), App.CompanyPrefs)
        ' GetReport returns an empty string on success and a message on failure, as the calls
        ' further down show.
        Assert.Equal("", rpt.GetReport("Sales Orders"))
        Assert.Equal("qryRptSalesOrders", rpt.Source)
        Assert.EndsWith("SalesOrders.rpx", rpt.RPXFile)
        Assert.Equal("#,##0.00", rpt("QtyDecimal"))
        ' The definition has six fields. Amount comes with a preset ">= 1" filter, which is why it
        ' is the first active filter at (1, 0) below, while OrderDate is the first sort.
        Assert.Equal(6, rpt.Fields.Count)
        Assert.Equal(">=", rpt.Fields("Amount").Operator_Renamed)
        Assert.Equal("1", rpt.Fields("Amount").Criteria1)
        Assert.Contains("tblLocations", rpt.Fields("Location").FilterSQL)
        Assert.True(rpt.Fields.Exists("Location"))
        Assert.False(rpt.Fields.Exists("Nothing Here"))
        Dim sorted = rpt.Fields.BuildClauseArray("Sorted")
        Assert.Equal("OrderDate", sorted(1, 0))
        Dim active = rpt.Fields.BuildClauseArray("AllFilters")
        Assert.Equal("Amount >= 1", active(1, 0))
        ' A name with a default report maps to that default. A name without one comes back
        ' unchanged.
        Assert.Equal("Sales Orders", rpt.GetDefaultReport("Sales Orders To Date"))
        Assert.Equal("Unknown", rpt.GetDefaultReport("Unknown"))
        ' A fresh aoReport is used here, so the report loaded into rpt above stays intact for the
        ' ByteArray check at the end.
        Assert.Equal("No report called Unknown exists.", New aoReport(Admin(), App.CompanyPrefs).GetReport("Unknown"))
        ' A definition that fails to read, here with no display order, reports the error.
        Scalar("INSERT INTO refReports (ReportText, ReportSource, ReportType) VALUES ('Half Report', 'qryRptSalesOrders', 'Report')")
        ' The inserted definition has no display order, so reading it fails and GetReport returns
        ' its error text instead of throwing. The row stays in refReports after the test.
        Assert.StartsWith("Error ", New aoReport(Admin(), App.CompanyPrefs).GetReport("Half Report"))
        ' ByteArray is read from rpt, which still holds the Sales Orders layout, compared here
        ' byte for byte as ASCII.
        Assert.Equal(Text.Encoding.ASCII.GetBytes("<ActiveReportsLayout/>"), rpt.ByteArray)
    End Sub

    <Fact>
    Public Sub BuildQueryString_AppliesFiltersSortsAndTheUsersLimits()
        Dim rep As Integer = Seeded.Value(0)
        Dim orders = Seeded.Value
        Dim rpt As New aoReport(Admin(), App.CompanyPrefs)
        rpt.GetReport("Sales Orders")
        rpt.Fields("OrderDate").Operator_Renamed = "From"
        rpt.Fields("OrderDate").Criteria1 = "01/01/2026"
        rpt.Fields("OrderDate").Criteria2 = "01/31/2026"
        ' A "From" operator turns Criteria1 and Criteria2 into a range. The definition adds a
        ' location filter and the preset Amount >= 1. Seeded orders, traced: order 1 meets all
        ' three filters. Order 2 fails the amount check. Order 3 sits at the removed annex. Order
        ' 4 lies outside the range. Only order 1 remains.
        Dim sql As String = rpt.BuildQueryString(False)
        Assert.Contains("[Location] = 'Main Warehouse'", sql)
        Assert.EndsWith("ORDER BY [OrderDate]", sql)
        Assert.Equal({orders(1)}, Rows(sql).Cast(Of DataRow).Select(Function(r) CInt(r("SOID"))).ToArray())

        ' This user is tied to the seeded rep, so every query built for them gets an extra
        ' SalesRepID condition.
        Dim repID As Integer = CInt(Scalar("INSERT INTO [User] (UserName, SalesRepID) VALUES ('Rep user', " & rep & "); SELECT @@IDENTITY"))
        Dim forRep As New aoReport(App.GetUserObject(Host.SignIn("rep@example.com", repID)), App.CompanyPrefs)
        forRep.GetReport("Sales Orders")
        ' Design mode caps the query at TOP 20, which shows in the leading "SELECT  TOP 20 "
        ' below.
        forRep.DesignMode = True
        sql = forRep.BuildQueryString(False)
        Assert.StartsWith("SELECT  TOP 20 ", sql)
        Assert.Contains("AND SalesRepID = " & rep, sql)
        ' For the rep user, the annex and future orders come back while the order with rep 0 does
        ' not. So the location and date limits of the admin query do not apply here. The ids are
        ' sorted so that row order does not matter.
        Assert.Equal({orders(1), orders(3), orders(4)}, Rows(sql).Cast(Of DataRow).Select(Function(r) CInt(r("SOID"))).OrderBy(Function(i) i).ToArray())
        ' With no other filter, the rep's filter alone makes the WHERE clause.
        forRep.Fields("OrderDate").Operator_Renamed = ""
        ' With the date and amount operators cleared, only the rep condition remains. That still
        ' leaves three rows, because the rep-0 order has no match.
        forRep.Fields("Amount").Operator_Renamed = ""
        sql = forRep.BuildQueryString(False)
        Assert.Equal(3, Rows(sql).Count)
    End Sub

    <Fact>
    Public Sub BuildQueryString_RunsTheReportProcedureForTheUser()
        Dim orders = Seeded.Value
        Dim rpt As New aoReport(Admin(), App.CompanyPrefs)
        Assert.Equal("", rpt.GetReport("Sales Orders To Date"))
        Dim sql As String = rpt.BuildQueryString(False)
        ' This report reads from a stored procedure rather than a view. The "_1" suffix matches
        ' the user id 1 that Admin signs in with.
        Assert.Contains(" FROM sp_rptSalesOrdersToDate_1 ", sql)
        Dim ids = Rows(sql).Cast(Of DataRow).Select(Function(r) CInt(r("SOID"))).ToArray()
        ' The to-date procedure keeps the order with rep 0 and leaves out the future order and the
        ' order at the removed annex.
        Assert.Contains(orders(1), ids)
        Assert.DoesNotContain(orders(4), ids)
        Assert.DoesNotContain(orders(3), ids)
    End Sub

    <Fact>
    Public Sub BuildFilterLine_WritesEachOperator()
        Dim f As New aoReportFields
        ' Arguments are field, data type, operator and two criteria. "|" splits several values for
        ' Select and "<>". "*" becomes "%" for LIKE. Strings are quoted, and numbers stay bare.
        Assert.Equal("[Name] IN ('a','b')", f.BuildFilterLine("Name", "String", "Select", "a|b", ""))
        Assert.Equal("[Name] LIKE '%ab%'", f.BuildFilterLine("Name", "String", "LIKE", "*ab*", ""))
        Assert.Equal("[Name] NOT IN ('a','b')", f.BuildFilterLine("Name", "String", "<>", "a|b", ""))
        Assert.Equal("[Qty] IN (10,2.5)", f.BuildFilterLine("Qty", "Number", "Select", "10|2.5", ""))
        Assert.Equal("[Qty] BETWEEN 1 AND 5", f.BuildFilterLine("Qty", "Number", "From", "1", "5"))
        Assert.Equal("[Qty] > 3", f.BuildFilterLine("Qty", "Number", ">", "3", ""))
        ' An empty criterion with an ordinary operator yields no filter at all.
        Assert.Equal("", f.BuildFilterLine("Qty", "Number", ">", "", ""))
        ' The last two flags switch off SQL output and allow a blank criterion. With the blank
        ' criterion allowed, "<>" on an empty value becomes a not-null-and-not-empty test, and the
        ' text form reads "is blank".
        Assert.Equal("NOT  (([Note]) IS NULL  OR  ([Note]='' ))", f.BuildFilterLine("Note", "String", "<>", "", "", True, True))
        Assert.Equal("Note is blank", f.BuildFilterLine("Note", "String", "=", "", "", False, True))
        ' A date with "=" becomes a BETWEEN over converted datetimes, while the text form at 137
        ' keeps the plain date.
        Assert.StartsWith("[Due] BETWEEN CONVERT(DATETIME, ", f.BuildFilterLine("Due", "Date", "=", "03/04/2026", ""))
        Assert.Equal("Due = 03/04/2026", f.BuildFilterLine("Due", "Date", "=", "03/04/2026", "", False))
        Assert.Equal("Qty Between 1 and 5", f.BuildFilterLine("Qty", "Number", "From", "1", "5", False))

        f.Add(New aoReportField With {.FieldName = "Total", .DataType = "Number", .FieldFormula = "Qty*Price", .Operator_Renamed = ">", .Criteria1 = "9", .SortOrder = 2})
        f.Add(New aoReportField With {.FieldName = "Site", .DataType = "String", .IsDataField = NCDataTypes.NC_ReportDataField.Location, .SortOrder = 1})
        ' A field with a formula is filtered on its parenthesised formula. A Location data field
        ' takes the location passed to BuildFilterString, with its apostrophe doubled.
        Assert.Equal("(Qty*Price) > 9  AND  [Site] = 'O''Hare' ", f.BuildFilterString(0, "", "O'Hare"))
        Assert.Equal("Qty*Price AS [Total],[Site]", f.BuildClause("Select"))
        ' Sorting follows SortOrder, so Site (1) comes before Total (2), whatever order the fields
        ' were added in.
        Assert.Equal("[Site],[Total]", f.BuildSortString())
        Dim rpt As New aoReport(Admin(), App.CompanyPrefs)
        Assert.Equal("Sales from 01/02/2026 to 01/09/2026", rpt.FormatReportTitle("Sales", "Due", "From", "01/02/2026", "01/09/2026"))
    End Sub

    <Fact>
    Public Sub GetReportPath_WritesPdfHtmlAndText()
        ' Reading Value forces the seed, so the rendered report contains the seeded customer.
        Seeded.Value.ToString()
        Dim docs As String = Path.Combine(HttpContext.Current.Server.MapPath("~"), "docs")
        Dim rpt As New aoReport(Admin(), App.CompanyPrefs)
        ' Without an output type the report is written as HTML under docs. The file is named after
        ' the layout file plus "_" plus the suffix, and the call returns a site-relative path.
        Assert.Equal("/docs/SalesOrders_jan.htm", rpt.GetReportPath("Sales Orders", "jan", Nothing))
        Assert.Contains("<td>Report Buyer</td>", File.ReadAllText(Path.Combine(docs, "SalesOrders_jan.htm")))
        ' Asking for the physical file gives the full disk path instead of the site path.
        Dim pdf As String = rpt.GetReportPath("Sales Orders", "jan", Nothing, ReportOutputType.PDF, ReportReturnFile.Physical)
        Assert.Equal(Path.Combine(docs, "SalesOrders_jan.pdf"), pdf)
        Dim pdfText As String = File.ReadAllText(pdf)
        Assert.StartsWith("%PDF-1.4", pdfText)
        Assert.Contains("(Sales Orders) '", pdfText)
        Dim filter As New aoReportFields
        filter.Add(New aoReportField With {.FieldName = "Customer", .Operator_Renamed = "=", .Criteria1 = "Report Buyer", .Criteria2 = ""})
        ' Substring(6) drops the six characters of "/docs/" so the name can be joined to the docs
        ' folder. TXT output is comma-separated, with a header line and then one line per row.
        Dim csv = File.ReadAllLines(Path.Combine(docs, rpt.GetReportPath("Sales Orders", "buyer", filter, ReportOutputType.TXT).Substring(6)))
        Assert.Equal("SOID,OrderDate,Customer,Location,Amount", csv(0))
        ' Three lines are the header plus two orders that pass the customer filter and the
        ' report's own filters.
        Assert.Equal(3, csv.Length)
        ' A suffix that climbs out of docs is refused with ArgumentException rather than written.
        Assert.Throws(Of ArgumentException)(Function() rpt.GetReportPath("Sales Orders", "../../../x", Nothing))
    End Sub

    <Fact>
    Public Sub ReportHelpers_SpellAmountsWriteAddressesAndSetScripts()
        Dim rpt As New aoReport(Admin(), App.CompanyPrefs)
        ' The CentPrefix preference, " AND " when unset, joins the whole part and the cents,
        ' upper-cased like the rest of the words.
        Dim prefix As String = UCase(App.CompanyPrefs("CentPrefix", " AND "))
        ' Whole units are spelled without "and" or hyphens. The fraction is read as whole cents,
        ' so 0.5 gives FIFTY, 0.05 gives FIVE and no fraction gives ZERO.
        Assert.Equal("ONE MILLION TWO HUNDRED THIRTY FOUR THOUSAND FIVE HUNDRED SIXTY SEVEN" & prefix & "FIFTY CENTS", rpt.ProcessNumber(1234567.5))
        Assert.Equal("NINETEEN" & prefix & "ZERO CENTS", rpt.ProcessNumber(19))
        Assert.Equal("TWO MILLION FIFTEEN" & prefix & "FIVE CENTS", rpt.ProcessNumber(2000015.05))
        Assert.Equal("ONE MILLION" & prefix & "ZERO CENTS", rpt.ProcessNumber(1000000))
        Assert.Equal("Sample Company", rpt.GetCompanyName())
        ' With Phone:=True the phone number goes on a last line after the city line.
        Assert.Equal("Sample Company" & vbCrLf & "1 Main Street" & vbCrLf & "Springfield, IL 62701" & vbCrLf & "555-0100", rpt.GetCompanyNameAddress(Phone:=True))
        ' The location id is passed as a string. Location 10 is the ship-from that SalesOrderTests
        ' finds on a new order.
        Assert.Equal("Main Warehouse" & vbCrLf & "1 Main Street" & vbCrLf & "Springfield, IL 62701", rpt.GetShipToAddress("10"))

        Dim layout As New ActiveReport
        ' The path climbs five folders from the test output to the repository's db/reports, so it
        ' depends on that folder layout.
        Using reader = Xml.XmlReader.Create(Path.Combine(AppContext.BaseDirectory, "../../../../../db/reports/SalesOrders.rpx"))
            layout.LoadLayout(reader)
        End Using
        rpt.GetReport("Sales Orders")
        ' Header controls are filled from company data, and the Detail section gets a script that
        ' spells its Amount value through ProcessNumber.
        rpt.SetReportScripts(layout, rpt)
        Assert.Equal("Sample Company", layout.Sections("PageHeader").Controls("CompanyName").Caption)
        Assert.StartsWith("Sample Company" & vbCrLf & "1 Main Street", layout.Sections("PageHeader").Controls("CompanyInfo").Text)
        Assert.Contains(".Caption = RO.ProcessNumber(rpt.Sections(""Detail"").Controls(""Amount"").DataValue)", layout.Sections("Detail").Script)
        ' The script is VBScript for the named section's OnFormat. It sets the subreport's query
        ' and splices the group header text into the string literal.
        Dim script As String = rpt.BuildSubReportScript(layout, "Detail", rpt)
        Assert.StartsWith("option explicit " & vbCrLf & "Sub OnFormat()  " & vbCrLf & "rpt.sections(""Detail"").Controls(""Sales Orders"").Object", script)
        ' The group value joins the query's own WHERE before its ORDER BY, and the literal is closed.
        Assert.EndsWith(" and [Customer] = "" &  rpt.sections(""GroupHeader"").Controls(""CustomerHeader"").Text & "" ORDER BY [OrderDate]""" & vbCrLf & "End Sub", script)
    End Sub
End Class
