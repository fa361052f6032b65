' Serves lookup data for web forms: each shared function builds a SQL statement or stored
' procedure call, reads it through SQLHelper, and either returns the rows or loads them into a
' DropDownList. Most list methods follow one pattern. With no list passed, they return the result
' of getDataTable. With a list, they pass the rows to GetDropDownList, which clears the list, adds
' a placeholder and binds it. getDataTable gives Nothing for a result with no rows, while methods
' that call GetDataSet directly hand back an empty table, so callers must expect both. Functions
' declared without a return type return Object, which is a DataTable, a DropDownList or Nothing
' depending on the arguments. Each method that creates a SQLHelper closes it in a Finally block.
Imports NCDataTypes
Imports NCDataTypes.SQLHelpers
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls

''' <summary>
''' Marked Serializable but holds no instance state; every member is Shared, so callers use it
''' without creating an instance.
''' </summary>
<Serializable()> Public Class ComboListManager

#Region "Combolist Functions"

    ''' <summary>
    ''' Returns active customers whose NCCustomerID has no asp_NCLink row with TranId 120, sorted by
    ''' FullName. It reads through GetDataSet directly, so no matching rows gives an empty table
    ''' rather than Nothing.
    ''' </summary>
    Public Shared Function Customer_UnusedWebUserList() As DataTable
        Dim sqlhelp As New SQLHelper, dsCustomer As DataTable
        Try
            ' The constant is concatenated into the subquery text, so changing it changes which
            ' link rows exclude a customer.
            Const tt As Integer = 120
            Dim sql As String = _
             "SELECT NCCustomerID,FullName from Customer where " & _
             " NCCustomerID NOT IN (SELECT NCID FROM asp_NCLink " & _
             " WHERE TranId= " & tt & ") and IsActive <> 0 " & _
             "ORDER BY FullName"
            dsCustomer = sqlhelp.GetDataSet(sql).Tables(0)

        Catch ex As Exception
            ' Rethrows to the caller; the Finally block below still runs first, so the connection
            ' is closed either way.
            Throw ex
        Finally
            ' Runs on both success and failure, so the connection is released before the table is
            ' returned or the exception leaves the method.
            sqlhelp.CloseConnection()
        End Try

        Return dsCustomer
    End Function

    ''' <summary>
    ''' Same exclusion pattern against [User] with TranId 470. Columns are aliased to ID and
    ''' FullName, so this table binds with the same field names as the vendor list below.
    ''' </summary>
    Public Shared Function User_UnusedWebUserList() As DataTable
        Dim sqlhelp As New SQLHelper, dsCustomer As DataTable
        Try
            Const tt As Integer = 470
            Dim sql = _
             "SELECT NCUserID as ID, UserName as FullName" & _
             " FROM [User] where" & _
             " NCUserID NOT IN (SELECT NCID FROM asp_NCLink " & _
             " WHERE TranId= " & tt & ") ORDER BY UserName "
            ' Returns the first table as is, which may hold zero rows.
            dsCustomer = sqlhelp.GetDataSet(sql).Tables(0)
        Catch ex As Exception
            Throw ex
        Finally
            sqlhelp.CloseConnection()
        End Try

        Return dsCustomer
    End Function


    ''' <summary>
    ''' Vendor variant of the same query, excluding vendors linked under TranId 130, with columns
    ''' aliased to ID and FullName.
    ''' </summary>
    Public Shared Function User_UnusedWebVendorList() As DataTable
        Dim sqlhelp As New SQLHelper, dsCustomer As DataTable
        Try
            Const tt As Integer = 130
            Dim sql = _
             "SELECT NCVendorID as ID, Name as FullName" & _
             " FROM [Vendor] where" & _
             " NCVendorID NOT IN (SELECT NCID FROM asp_NCLink " & _
             " WHERE TranId= " & tt & ") ORDER BY Name "
            dsCustomer = sqlhelp.GetDataSet(sql).Tables(0)
        Catch ex As Exception
            Throw ex
        Finally
            sqlhelp.CloseConnection()
        End Try

        Return dsCustomer
    End Function

    ''' <summary>
    ''' Lists active sales reps not linked under TranID 370. Without a list it returns the
    ''' getDataTable result, which is Nothing when no rep qualifies. With a list it returns that
    ''' list, bound with a " Select " entry first.
    ''' </summary>
    Public Shared Function User_UnusedRepList(Optional ByRef ddl As DropDownList = Nothing)

        ' This helper is only closed in Finally; the query itself runs through getDataTable, which
        ' opens and closes its own helper.
        Dim sqlhelp As New SQLHelper
        Try

            Dim sql As String = " SELECT NCSalesRepID, Name FROM SalesRep " _
                & "WHERE IsActive <> 0 AND " _
                & "NCSalesRepID NOT IN  (SELECT NCID FROM asp_NCLink " _
                & "WHERE TranID = 370) " _
                & "ORDER BY Name"
            If ddl Is Nothing Then Return getDataTable(sql)
            Dim dt As DataTable = getDataTable(sql)
            Return GetDropDownList(dt, ddl, True, "NCSalesRepID", "Name", "Name")

        Catch ex As Exception
            Throw ex
        Finally
            sqlhelp.CloseConnection()
        End Try

    End Function

    ''' <summary>
    ''' A repId of 0 returns all active customers; any other value also filters on SalesRepRef, e.g.
    ''' repId 5 adds "AND SalesRepRef = 5" before the ORDER BY.
    ''' </summary>
    Public Shared Function GetCustomers(Optional ByRef ddl As DropDownList = Nothing, Optional ByVal repId As Integer = 0)
        Dim sql As String, sqlhelp As New SQLHelper, dt As DataTable
        Try

            If (repId = 0) Then
                sql = "SELECT NCCustomerID,FullName FROM Customer WHERE IsActive <> 0 ORDER BY FullName"
            Else
                sql = "SELECT NCCustomerID, FullName FROM Customer WHERE IsActive <> 0 AND SalesRepRef = " & CStr(repId) & " ORDER BY FullName"
            End If

            If (ddl Is Nothing) Then Return getDataTable(sql)

            dt = getDataTable(sql)
            ' The value column NCCustomerID comes first and FullName second, which is the column
            ' order GetDropDownList relies on when it writes its placeholder row.
            Return GetDropDownList(dt, ddl, True, "NCCustomerID", "FullName", "FullName")
        Catch ex As Exception
            Throw ex
        Finally
            sqlhelp.CloseConnection()
        End Try

    End Function ' GetCustomers

    ''' <summary>
    ''' No SQLHelper is created here because getDataTable manages its own connection.
    ''' </summary>
    Public Shared Function GetVendors(Optional ByRef ddl As DropDownList = Nothing)
        Dim sql As String, dt As DataTable
        Try
            sql = "SELECT NCVendorID, Name FROM Vendor WHERE IsActive <> 0 ORDER BY Name"
            If (ddl Is Nothing) Then
                Return getDataTable(sql)
            End If

            dt = getDataTable(sql)
            Return GetDropDownList(dt, ddl, True, "NCVendorID", "Name", "Name")
        Catch ex As Exception
            Throw ex
        Finally
            ' The Return expression is already evaluated before Finally runs, so clearing the
            ' local does not change what the caller receives.
            dt = Nothing
        End Try

    End Function

    Public Shared Function GetCountryList() As DataTable
        Dim SQL As String, sqlhelp As New SQLHelper, dt As DataTable
        Try
            ' Returns every country row; an empty table, not Nothing, when tblCountry has no rows.
            SQL = "SELECT CountryID, Country FROM tblCountry ORDER BY Country"
            dt = sqlhelp.GetDataSet(SQL).Tables(0)
        Catch ex As Exception
            Throw ex
        Finally
            sqlhelp.CloseConnection()
        End Try
        Return dt
    End Function

    Public Shared Function GetStatesList(ByVal Country As String) As DataTable
        Dim SQL As String, sqlhelp As New SQLHelper, dt As DataTable
        Try
            SQL = "SELECT StateID, State FROM tblStates WHERE StateCountryID = @Country ORDER BY State"
            ' Country is sent as a parameter value; Nothing is replaced by an empty string before
            ' the parameter is built.
            dt = sqlhelp.GetDataSet(SQL, Nothing, Nothing, New SqlParameter() {New SqlParameter("@Country", If(Country, ""))}).Tables(0)
        Catch ex As Exception
            Throw ex
        Finally
            sqlhelp.CloseConnection()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Returns a table with a SalesRepID column; it has zero rows when no user has that UserID, and
    ''' callers read the value from its first row.
    ''' </summary>
    Public Shared Function GetSalesRepId(ByVal UserId As String) As DataTable
        Dim SQL As String, sqlhelp As New SQLHelper, dt As DataTable
        Try
            SQL = "Select SalesRepID from [User] where [UserID] = @UserId"
            ' A null UserId is sent as an empty string, the same convention used by the other
            ' parameterised lookups here.
            dt = sqlhelp.GetDataSet(SQL, Nothing, Nothing, New SqlParameter() {New SqlParameter("@UserId", If(UserId, ""))}).Tables(0)
        Catch ex As Exception
            Throw ex
        Finally
            sqlhelp.CloseConnection()
        End Try
        Return dt
    End Function

    Public Shared Function GetCompanyData() As DataTable
        Dim SQL As String, sqlhelp As New SQLHelper, dt As DataTable
        Try
            ' Selects every column of Company, so callers must look up values by column name.
            SQL = "Select * from Company"
            dt = sqlhelp.GetDataSet(SQL).Tables(0)
        Catch ex As Exception
            Throw ex
        Finally
            sqlhelp.CloseConnection()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Returns a table rather than a Boolean; the caller reads StateIsChargeable from the first
    ''' row, and the table is empty when StateID does not match.
    ''' </summary>
    Public Shared Function StateIsChargeable(ByVal state As String) As DataTable
        Dim sqlhelp As New SQLHelper, dt As DataTable, sql As String
        Try
            sql = "SELECT StateIsChargeable FROM tblStates WHERE StateID=@State"
            dt = sqlhelp.GetDataSet(sql, Nothing, Nothing, New SqlParameter() {New SqlParameter("@State", If(state, ""))}).Tables(0)
        Catch ex As Exception
            Throw ex
        Finally
            sqlhelp.CloseConnection()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Accepts IsActive values of both 1 and -1 as active; the Active column exposes that flag cast
    ''' to an integer for callers that need it.
    ''' </summary>
    Public Shared Function GetSalesRep(Optional ByRef ddl As DropDownList = Nothing)
        Dim sqlhelp As New SQLHelper, sql As String, dt As DataTable
        Try

            sql = "SELECT NCSalesRepID, Name, Cast(IsActive as int) as Active" & _
                    " FROM SalesRep" & _
                    " WHERE IsActive = 1 or IsActive = -1" & _
                    " ORDER BY Name"

            If (ddl Is Nothing) Then
                Return getDataTable(sql)
            End If

            dt = getDataTable(sql)
            Return GetDropDownList(dt, ddl, True, "NCSalesRepID", "Name", "Name")
        Catch ex As Exception
            Throw ex
        Finally
            sqlhelp.CloseConnection()
        End Try
    End Function

    ''' <summary>
    ''' Finds the name of the active sales rep assigned to sales order SOID, limited to orders with
    ''' SOTranTypeID 7.
    ''' </summary>
    Public Shared Function GetSalesRepName(ByVal SOID As Integer) As String
        Dim sql As String, sqlhelp As New SQLHelper, result As String = ""
        Try
            ' The rep must have IsActive 1 or -1, the same two values GetSalesRep accepts.
            sql = "SELECT Name FROM SalesRep Where (Cast(IsActive as int) = 1 OR Cast(IsActive as int) = -1) AND NCSalesRepID = (Select SOSalesRepID from tblsalesorder Where SOID = " & SOID & " and SOTranTypeID = 7)"
            result = sqlhelp.ExecScalar(sql).ToString
            Return result
        Catch ex As Exception
            Throw ex
        Finally
            sqlhelp.CloseConnection()
        End Try
    End Function

    ''' <summary>
    ''' Returns one row per process and item with the average time, or Nothing from getDataTable
    ''' when no work order qualifies.
    ''' </summary>
    Public Shared Function GetAvgRepairTime(ByVal Id As Integer)
        Dim sql As String
        Try
            ' Only process 1 on work orders with a finish date in the twelve months before the
            ' server's current time is counted. A null WOPTimeToActual counts as 0 in the average,
            ' so times 4, null and 8 average to 4 instead of 6.
            sql = " SELECT tblWOProcess.WOProcessID, tblWorkOrder.WOItemID, AVG(isnull(tblWOProcess.WOPTimeToActual, 0))" & _
                        " AS AvgRepairTime " & _
                        " FROM  tblWorkOrder INNER JOIN" & _
                        " tblWOProcess ON tblWorkOrder.WOID = tblWOProcess.WOID" & _
                        " where (tblWorkOrder.WOItemID = " & Id & _
                        " And (tblWOProcess.WOProcessID = 1) " & _
                        "   And tblWorkOrder.WOFinishedDate >= DateAdd(mm, -12, getdate())) " & _
                        "  And tblWorkOrder.WOFinishedDate is not null" & _
                        " GROUP BY tblWOProcess.WOProcessID, tblWorkOrder.WOItemID"

            Return getDataTable(sql)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Passes ID straight into the stored procedure call. There is no Try block, so exceptions from
    ''' getDataTable reach the caller unchanged.
    ''' </summary>
    Public Shared Function GetAvgWOItemCost(ByVal ID As Integer)
        Dim sql As String
        sql = "exec sp_b2b_AvgWOCostPerItem " & ID
        Return getDataTable(sql)
    End Function

    ''' <summary>
    ''' Loads active terms, with IsActive 1 or -1, ordered by name; the list variant adds " Select "
    ''' first.
    ''' </summary>
    Public Shared Function GetTerm(Optional ByRef ddl As DropDownList = Nothing)
        Dim sql As String = "SELECT NCTermID, Name, CAST(IsActive AS INT) AS Active FROM Term WHERE IsActive IN (1, -1) ORDER BY Name"
        If (ddl Is Nothing) Then Return getDataTable(sql)
        Dim dt As DataTable = getDataTable(sql)
        Return GetDropDownList(dt, ddl, True, "NCTermID", "Name", "Name")
    End Function

    ''' <summary>
    ''' Always returns a DataTable or Nothing, never a list; active FOB rows carry their flag in
    ''' Active.
    ''' </summary>
    Public Shared Function GetFOB() As DataTable
        Dim sql As String = "SELECT FOBID, FOB, CAST(IsActive AS INT) AS Active FROM FOB WHERE IsActive IN (1, -1) ORDER BY FOB"
        Return getDataTable(sql)
    End Function

    ''' <summary>
    ''' The stored procedure's result must supply NCClassID and FullName, in that column order, for
    ''' binding and the placeholder row to work.
    ''' </summary>
    Public Shared Function GetClass(Optional ByRef ddl As DropDownList = Nothing)
        Dim dt As DataTable = Nothing
        Dim sql As String = "exec sp_ComboClasses"
        If (ddl Is Nothing) Then Return getDataTable(sql)
        dt = getDataTable(sql)
        Return GetDropDownList(dt, ddl, True, "NCClassID", "FullName", "FullName")
    End Function ' GetClass

    Public Shared Function GetAllItemStatus(Optional ByRef ddl As DropDownList = Nothing)
        Dim dt As DataTable
        ' Ordered by NCItemStatusID, not by name, so the list follows id order.
        Dim sql As String = "SELECT NCItemStatusID, ItemStatus FROM ItemStatus ORDER BY NCItemStatusID"
        If (ddl Is Nothing) Then Return getDataTable(sql)
        dt = getDataTable(sql)
        Return GetDropDownList(dt, ddl, True, "NCItemStatusID", "ItemStatus", "ItemStatus")
    End Function ' GetAllItemStatus

    Public Shared Function GetAccounts(Optional ByRef ddl As DropDownList = Nothing)
        Dim dt As DataTable
        ' As with GetClass, the procedure must return NCAccountID first and FullName second.
        Dim sql As String = "exec sp_AccountClasses"
        If (ddl Is Nothing) Then Return getDataTable(sql)
        dt = getDataTable(sql)
        Return GetDropDownList(dt, ddl, True, "NCAccountID", "FullName", "FullName")
    End Function ' GetAccounts

    ''' <summary>
    ''' Fills the list by hand and never clears it, so items are appended to whatever the list
    ''' already holds. The list passed in is returned.
    ''' </summary>
    Public Shared Function GetItemsList(ByRef ddl As System.Web.UI.WebControls.DropDownList, Optional ByVal sResultType As String = "")
        Dim Line As System.Data.DataRow
        Dim sql As String
        Dim dt As System.Data.DataTable
        Dim ListItem As System.Web.UI.WebControls.ListItem
        Dim Description As String
        Dim ItemName As String

        ' dont change above sql to only get SalesDesc -- it is used everywhere
        If sResultType = "mroitems" Then
            ' The "mroitems" branch also joins ItemType, requires the make/use type's ItemType to
            ' match the item's type, excludes NCItemTypeID 10 and 45, and accepts any nonzero
            ' IsSold. Every other value, including the default empty string, takes the branch
            ' below with IsSold = 1.
            sql = " SELECT ItemInventory.NCItemInventoryID, ItemInventory.FullName," _
            & "ItemInventory.SalesDesc" _
            & " FROM  ItemInventory INNER JOIN" _
            & " tblMakeUseType ON ItemInventory.MakeUseTypeID = tblMakeUseType.MakeUseTypeID" _
            & " INNER JOIN ItemType ON ItemInventory.NCItemTypeID = ItemType.NCItemTypeID" _
            & " AND tblMakeUseType.ItemType = ItemType.NCItemTypeID" _
            & " WHERE (ItemInventory.IsActive = 1 OR ItemInventory.IsActive = - 1)" _
            & " AND  (NOT (ItemInventory.NCItemTypeID IN (10, 45)))" _
            & " AND (tblMakeUseType.IsSold <> 0)" _
            & " ORDER BY ItemInventory.SalesDesc, ItemInventory.FullName"
        Else
            sql = " SELECT ItemInventory.NCItemInventoryID, ItemInventory.FullName," _
            & " ItemInventory.SalesDesc" _
            & " FROM  ItemInventory INNER JOIN" _
            & " tblMakeUseType ON ItemInventory.MakeUseTypeID = tblMakeUseType.MakeUseTypeID" _
            & " WHERE (ItemInventory.IsActive = 1 OR ItemInventory.IsActive = - 1)" _
            & " AND (tblMakeUseType.IsSold = 1)" _
            & " ORDER BY ItemInventory.SalesDesc, ItemInventory.FullName"
        End If
        ' getDataTable returns Nothing for no rows, so an empty result adds nothing, not even the
        ' "Select Item" entry.
        dt = getDataTable(sql)

        If Not dt Is Nothing Then
            ' add default item
            Description = String.Format("{0}", "Select Item")
            ' The default entry has value "0", which callers can test to see that nothing was
            ' chosen.
            ddl.Items.Add(New ListItem(Description, "0"))

            For Each Line In dt.Rows
                ' Shows SalesDesc when it is not null, otherwise FullName. A row with SalesDesc
                ' null and FullName "Bolt:M6" displays "Bolt:M6".
                ItemName = _
                    If(IsDBNull(Line("SalesDesc")), Line("FullName"), Line("SalesDesc")).ToString
                ItemName = ItemName.TrimEnd()
                ListItem = New ListItem(ItemName, Line("NCItemInventoryID").ToString)
                ' Sets the HTML title attribute, so the browser shows the full item name as a
                ' tooltip even when the sales description is displayed.
                ListItem.Attributes.Add("title", Line("FullName").ToString)
                ddl.Items.Add(ListItem)
            Next
        End If
        Return ddl

    End Function

    ''' <summary>
    ''' Appends an "All" entry and one entry per distinct item recorded in tblCountItem for count
    ''' CntId, ordered by item type and then full name.
    ''' </summary>
    Public Shared Function GetItems_Count(ByVal CntId As Integer, ByRef ddl As System.Web.UI.WebControls.DropDownList)
        Dim Line As System.Data.DataRow
        Dim sql As String
        Dim dt As System.Data.DataTable
        Dim Description As String
        Dim ItemName, ItemType As String
        ' Character 160 is the non-breaking space. The browser collapses runs of ordinary spaces
        ' but keeps these, so padded columns stay visually aligned.
        Dim ItemSpacer As Char = Convert.ToChar(160)
        Dim Sales_Desc As String

        sql = " SELECT NCItemInventoryID, ItemInventory.FullName, ItemType.ItemType, " _
                & " CASE WHEN  SalesDesc IS NULL THEN '''' ELSE SalesDesc END AS SalesDesc " _
                & " FROM ItemInventory INNER JOIN ItemType" _
                & " ON ItemInventory.NCItemTypeID = ItemType.NCItemTypeID " _
                & " WHERE NCItemInventoryID IN (SELECT DISTINCT CntIItemID FROM tblCountItem" _
                & " WHERE CntICntId = " & CntId & " ) ORDER BY ItemType, FullName"

        dt = getDataTable(sql)

        If Not dt Is Nothing Then
            ' add default  
            Description = String.Format("{0}", "All")
            ddl.Items.Add(New ListItem(Description, "0"))

            For Each Line In dt.Rows
                ItemName = Line("FullName").ToString
                ItemType = Line("ItemType").ToString
                Sales_Desc = Line("SalesDesc").ToString

                ItemName = ItemName.TrimEnd()
                ItemType = ItemType.TrimEnd()
                ' Each name and type is padded to at least 50 characters, e.g. "Bolt" gets 46
                ' non-breaking spaces. PadRight never truncates, so longer values push the later
                ' columns right. Mid keeps at most the first 50 characters of the description.
                Description = _
                    String.Format("{0} | {1} | {2}", _
                                       ItemName.PadRight(50, ItemSpacer), _
                                       ItemType.PadRight(50, ItemSpacer), _
                                    Mid(Sales_Desc, 1, 50))
                ddl.Items.Add(New ListItem(Description, Line("NCItemInventoryID").ToString))
            Next
        End If
        Return ddl
    End Function

    ''' <summary>
    ''' Without a list it returns the getDataTable result. With a list it appends "All" with value 0
    ''' and one entry per bin used in count CntId, without clearing existing items.
    ''' </summary>
    Public Shared Function GetBins_Count(ByVal CntId As Integer, Optional ByRef ddl As System.Web.UI.WebControls.DropDownList = Nothing)

        Dim sql As String = " SELECT BinID, BinName FROM tblBin" _
                & " WHERE BinID IN " _
                & " (SELECT DISTINCT CntIBinID FROM tblCountItem" _
                & " WHERE CntICntId = " & CntId & " ) ORDER BY BinName"

        Dim dt As DataTable = getDataTable(sql)
        If (ddl Is Nothing) Then Return dt

        If Not dt Is Nothing Then
            ddl.Items.Add(New ListItem("All", "0"))
            For Each Line As DataRow In dt.Rows
                ddl.Items.Add(New ListItem(Line("BinName").ToString, Line("BinID").ToString))
            Next
        End If

        Return ddl
    End Function

    Public Shared Function GetDiscounts(Optional ByRef ddl As DropDownList = Nothing)
        ' Active discounts only, with IsActive 1 or -1, ordered by name.
        Dim sql As String = "SELECT NCItemDiscountID, Name, CAST(IsActive AS INT) AS Active" _
            & " FROM ItemDiscount" _
            & " WHERE IsActive IN (1, -1) Order BY Name"

        If (ddl Is Nothing) Then Return getDataTable(sql)
        Dim dt As DataTable = getDataTable(sql)
        Return GetDropDownList(dt, ddl, True, "NCItemDiscountID", "Name", "Name")
    End Function ' GetDiscounts

    ''' <summary>
    ''' The includeInactive flag only applies when no list is passed. In that case, False keeps just
    ''' the rows whose Active column equals 1. A list is always bound with the unfiltered result.
    ''' </summary>
    Public Shared Function GetItemTaxCodes(Optional ByRef ddl As DropDownList = Nothing, Optional ByVal includeInactive As Boolean = True)
        Dim sql As String = "sp_ItemTaxDropDown"
        Dim dt As DataTable

        If (ddl Is Nothing) Then
            If includeInactive Then
                Return getDataTable(sql)
            Else
                dt = getDataTable(sql)
                ' A Nothing result from getDataTable is returned as is, so the filter only runs on
                ' a table that has rows.
                Return If(dt Is Nothing, dt,
                    dt.Select("Active = 1").CopyToDataTable())
            End If
        End If

        dt = getDataTable(sql)
        Return GetDropDownList(dt, ddl, True, "NCItemSalesTaxID", "Name", "Name")
    End Function ' GetItemTaxCodes

    ''' <summary>
    ''' Same shape as GetItemTaxCodes, but the list is bound with Name as its value field and no
    ''' text or member field.
    ''' </summary>
    Public Shared Function GetItemSalesTaxCodes(Optional ByRef ddl As DropDownList = Nothing, Optional ByVal includeInactive As Boolean = True)
        Dim sql As String = "sp_ListSalesTaxCode"
        Dim dt As DataTable

        If (ddl Is Nothing) Then
            If includeInactive Then
                Return getDataTable(sql)
            Else
                dt = getDataTable(sql)
                Return If(dt Is Nothing, dt,
                    dt.Select("Active = 1").CopyToDataTable())
            End If
        End If

        dt = getDataTable(sql)
        Return GetDropDownList(dt, ddl, True, "Name")
    End Function ' GetItemSalesTaxCodes

    ''' <summary>
    ''' Returns the first column of the first row, or an empty string when getDataTable returns
    ''' Nothing because no code matches.
    ''' </summary>
    Public Shared Function GetNameFromSalesTaxCode(ByVal strCode As Integer) As String

        Dim result As String
        Dim dt As System.Data.DataTable
        Dim sql As String = "select Name from salestaxcode where(NCSalesTaxcodeId = " & strCode & ")"

        dt = getDataTable(sql)
        If Not dt Is Nothing Then
            result = dt.Rows(0).Item(0).ToString
            Return result
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Passes False for the placeholder flag, so the list holds only the customer's active
    ''' addresses. It has no " Select " entry, and the first address is the one selected by default.
    ''' </summary>
    Public Shared Function GetShipAddresses(ByVal custId As Integer, Optional ByRef ddl As DropDownList = Nothing)
        Dim sql As String = " SELECT AddSeqNo, AddTitle FROM tblAddresses" & _
                            " WHERE AddRefTable=20 AND AddSourceID = " & custId & " AND AddType=60" & _
                            " AND (AddIsActive = 1 OR AddIsActive = -1) ORDER BY AddTitle"
        If (ddl Is Nothing) Then Return getDataTable(sql)
        Dim dt As DataTable = getDataTable(sql)
        Return GetDropDownList(dt, ddl, False, "AddSeqNo", "AddTitle", "AddTitle")
    End Function

    ''' <summary>
    ''' The list is passed ByVal here, but it is a reference type, so GetDropDownList still clears
    ''' and rebinds the caller's list.
    ''' </summary>
    Public Shared Function GetBins(ByVal Loc As Integer, Optional ByVal ddl As DropDownList = Nothing)
        Dim sql As String = " SELECT BinId, BinName FROM tblBin" & _
                            " WHERE LocId=" & Loc & " AND (IsAvailable = 1 OR IsAvailable = -1) ORDER BY BinName"
        If (ddl Is Nothing) Then Return getDataTable(sql)
        Dim dt As DataTable = getDataTable(sql)
        ' Only bins in location Loc with IsAvailable 1 or -1 are listed.
        Return GetDropDownList(dt, ddl, True, "BinId", "BinName", "BinName")
    End Function

    ''' <summary>
    ''' Any exception is caught and ignored, so a failed lookup returns an empty string instead of
    ''' throwing.
    ''' </summary>
    Public Shared Function GetBinName(ByVal Id As Integer) As String
        Dim sql As String = ""
        Dim result As String = ""
        Dim sqlhelp As New SQLHelper
        sql = "select BinName from tblbin where binId = " & Id
        Try
            result = sqlhelp.ExecScalar(sql).ToString
        Catch ex As Exception
        Finally
            sqlhelp.CloseConnection()
        End Try
        Return result
    End Function

    Public Shared Function GetLocation(ByVal LocId As Integer) As String
        Dim sql As String
        Dim sqlhandler As SQLHelper = Nothing
        Try
            sqlhandler = New SQLHelper()
            sql = "SELECT LocLocation FROM tblLocations WHERE LocID = " + CStr(LocId)
            ' The scalar value is converted to a string and returned; Finally closes the helper
            ' afterwards.
            Return sqlhandler.ExecScalar(sql).ToString()
        Catch ex As Exception
            Throw ex
        Finally
            If Not IsNothing(sqlhandler) Then sqlhandler.CloseConnection()
        End Try
    End Function

    ''' <summary>
    ''' The location name is passed as a parameter. Integer.Parse throws when the scalar is not a
    ''' valid integer, and that exception is rethrown after the connection closes.
    ''' </summary>
    Public Shared Function GetLocationId(ByVal LocName As String) As Integer
        Dim sql As String
        Dim sqlhandler As SQLHelper = Nothing
        Try
            sqlhandler = New SQLHelper()
            sql = "SELECT LocID FROM tblLocations WHERE LocLocation = @LocName"
            Return Integer.Parse(sqlhandler.ExecScalar(sql, Nothing, Nothing, New SqlParameter() {New SqlParameter("@LocName", If(LocName, ""))}).ToString())
        Catch ex As Exception
            Throw ex
        Finally
            If Not IsNothing(sqlhandler) Then sqlhandler.CloseConnection()
        End Try
    End Function

    Public Shared Function GetLocations(Optional ByRef ddl As DropDownList = Nothing)
        Dim sql As String = "SELECT LocID, LocLocation FROM tblLocations ORDER BY LocLocation"
        If (ddl Is Nothing) Then Return getDataTable(sql)
        Dim dt As DataTable = getDataTable(sql)
        ' Lists all locations by name, with the " Select " entry first when a list is passed.
        Return GetDropDownList(dt, ddl, True, "LocID", "LocLocation", "LocLocation")
    End Function

    ''' <summary>
    ''' Returns Nothing when no location row is found.
    ''' </summary>
    Public Shared Function GetLocationAddr(ByVal LocId As Integer) As Library.Address
        Dim returnAddress As Address = Nothing
        Dim dtAddress As DataTable
        Dim SQL As String
        Dim line As DataRow

        ' The inner select yields the requested LocId when its LocActive is 1 and 10 otherwise. So
        ' an inactive location 3 returns the address of location 10, and an active one returns its
        ' own.
        SQL = " SELECT LocLocation, LocAddr1, LocAddr2, LocAddr3, LocCity, LocState, LocZip, LocCountry " _
              & " FROM  tblLocations WHERE LocID = (SELECT (Case when LocActive = 1 then LocId else 10 end )  As LocId " _
              & "FROM tblLocations where LocID = " & LocId & ")"
        dtAddress = getDataTable(SQL)
        If Not dtAddress Is Nothing Then
            returnAddress = New Address
            line = dtAddress.Rows(0)
            ' The location name goes into Addr1, so every LocAddrN shifts down one slot: LocAddr1
            ' fills Addr2, LocAddr2 fills Addr3 and LocAddr3 fills Addr4.
            returnAddress.Addr1 = GetStringValue(line, "LocLocation", "")
            returnAddress.Addr2 = GetStringValue(line, "LocAddr1", "")
            returnAddress.Addr3 = GetStringValue(line, "LocAddr2", "")
            returnAddress.Addr4 = GetStringValue(line, "LocAddr3", "")
            returnAddress.City = GetStringValue(line, "LocCity", "")
            returnAddress.State = GetStringValue(line, "LocState", "")
            returnAddress.Zip = GetStringValue(line, "LocZip", "")
            returnAddress.Country = GetStringValue(line, "LocCountry", "")
        End If

        Return returnAddress
    End Function

    Public Shared Function GetTranType(Optional ByRef ddl As DropDownList = Nothing)
        ' Ordered by TxnTypeActive before display order, so rows are grouped by their active flag
        ' first.
        Dim sql As String = "SELECT TxnTypeID, TxnTypeName FROM refTranType" & _
                            " ORDER BY TxnTypeActive, TxnTypeDisplayOrder"
        If (ddl Is Nothing) Then Return getDataTable(sql)
        Dim dt As DataTable = getDataTable(sql)
        Return GetDropDownList(dt, ddl, True, "TxnTypeID", "TxnTypeName", "TxnTypeName")
    End Function

    Public Shared Function GetCostingItem(Optional ByRef ddl As DropDownList = Nothing)
        ' The procedure must return NCItemInventoryID and FullName, value column first.
        Dim sql As String = "exec sp_ComboListForTimeBasedItems"
        If (ddl Is Nothing) Then Return getDataTable(sql)
        Dim dt As DataTable = getDataTable(sql)
        Return GetDropDownList(dt, ddl, True, "NCItemInventoryID", "FullName", "FullName")
    End Function

    ''' <summary>
    ''' Appends items without clearing. Each text is "Category - Name" padded to 200 non-breaking
    ''' spaces, then "|" and the CostingItemID, while the item value is Code.
    ''' </summary>
    Public Shared Function GetAPNames(ByRef ddl As DropDownList) As DropDownList
        Dim Line As DataRow
        Dim sql As String = "exec sp_CombolistForAssignment"
        Dim dt As DataTable
        dt = getDataTable(sql)
        Dim li As ListItem
        Dim bin As String
        Dim Spacer As Char = Convert.ToChar(160)

        If Not dt Is Nothing Then
            ' add default  
            bin = String.Format("{0}|{1}", "-- Select --".PadRight(200, Spacer), "")
            ' The default entry carries value "0-0" and an empty part after the pipe, matching the
            ' shape of the real entries.
            ddl.Items.Add(New ListItem(bin, "0-0"))
            For Each Line In dt.Rows
                ' For Category "Labor" and Name "Setup" with CostingItemID 12, the text is "Labor
                ' - Setup" plus padding, followed by "|12".
                bin = String.Format("{0}|{1}",
                                    (GetStringValue(Line, "Category", "") & " - " & GetStringValue(Line, "Name", "")).PadRight(200, Spacer),
                                    Line("CostingItemID").ToString
                                    )
                li = New ListItem(bin, GetStringValue(Line, "Code", ""))
                ddl.Items.Add(li)
            Next Line
        End If
        Return ddl
    End Function

    ''' <summary>
    ''' Appends a header row followed by one entry per work order returned for item id. The value of
    ''' each entry is its ILNoNumber.
    ''' </summary>
    Public Shared Function GetWOItemHistory(ByRef ddl As DropDownList, ByVal id As Integer) As DropDownList
        Dim Line As DataRow
        Dim sql As String = "exec sp_GetWoItemHistory " & id
        Dim dt As DataTable
        dt = getDataTable(sql)
        Dim li As ListItem
        Dim bin As String
        Dim Spacer As Char = Convert.ToChar(160)

        If Not dt Is Nothing Then
            ' add default  
            bin = String.Format("{0}|{1}|{2}", "WO No".PadRight(10, Spacer), " Finish Date".PadRight(14, Spacer), " Item Lot No".PadRight(25, Spacer))
            ' The header row uses value "0" and the same column widths, 10, 14 and 25, as the data
            ' rows, so it lines up above them.
            ddl.Items.Add(New ListItem(bin, "0"))
            For Each Line In dt.Rows
                bin = String.Format("{0}|{1}|{2}",
                                    (Line("WODocNo").ToString.PadRight(10, Spacer)),
                                    " " & (Line("WOFinishedDate").ToString.PadRight(14, Spacer)),
                                    " " & (Line("ILNoNumber").ToString.PadRight(25, Spacer))
                                    )
                li = New ListItem(bin, Line("ILNoNumber").ToString)
                ddl.Items.Add(li)
            Next Line
        Else
            ' When the procedure returns no rows, the list gets no entries and is disabled.
            ddl.Enabled = False
        End If
        Return ddl
    End Function

    ''' <summary>
    ''' Returns the EmpId of the user, or 0 when the query fails or its value is not a valid
    ''' integer.
    ''' </summary>
    Public Shared Function GetTechnician(ByVal UserName As Object) As Integer
        Dim empNoId As Integer = 0
        Dim sql As String = ""
        Dim sqlhelp As New SQLHelper
        ' The output of FixString is concatenated directly after "UserID=", so it must already be
        ' a complete SQL value.
        sql = "select EmpId from [User] where UserID=" & FixString(UserName, 0)
        Try
            empNoId = Integer.Parse(sqlhelp.ExecScalar(sql).ToString())
        Catch ex As Exception
            empNoId = 0
        Finally
            sqlhelp.CloseConnection()
        End Try

        Return empNoId
    End Function

    ''' <summary>
    ''' Clears the list and ensures there is a table to bind. When asked, it inserts a " Select "
    ''' row with value 0 at index 0, then binds using the given field names.
    ''' </summary>
    Private Shared Function GetDropDownList(ByRef dt As DataTable, _
                                            ByVal ddl As DropDownList, _
                                            ByVal bMsgAtZeroIdx As Boolean, _
                                            Optional ByVal DataValueField As String = Nothing, _
                                            Optional ByVal DataTextField As String = Nothing, _
                                            Optional ByVal DataMember As String = Nothing, _
                                            Optional ByVal bEmptyAtZeroIdx As Boolean = False) As DropDownList
        ' Clearing first means repeated calls rebind instead of appending, unlike the methods that
        ' fill lists by hand.
        ddl.Items.Clear()
        Dim dr As DataRow

        If (Not dt Is Nothing) Then
            dr = dt.NewRow()
        Else
            ' A Nothing table is replaced by an empty one with the value and text columns. A query
            ' with no rows therefore still yields a list holding only " Select ".
            dt = New DataTable
            dt.Columns.Add(DataValueField)
            dt.Columns.Add(DataTextField)
            dr = dt.NewRow()
        End If

        ' The placeholder is written by position: column 1 gets " Select " and column 0 gets 0.
        ' Every query bound through here must therefore return its value column first and its text
        ' column second.
        If (bMsgAtZeroIdx) Then
            dr(1) = " Select "
            dr(0) = 0
            ' The row is inserted into the caller's table object itself, so a table reused after
            ' this call already contains the placeholder row.
            dt.Rows.InsertAt(dr, 0)
        End If


        ddl.DataSource = dt
        ddl.DataMember = DataMember
        ddl.DataTextField = DataTextField
        ddl.DataValueField = DataValueField
        ddl.DataBind()
        Return ddl
    End Function

    ''' <summary>
    ''' Lists active vendor addresses with AddRefTable 30 and AddType 50 for vendor VndrId, with "
    ''' Select " first when a list is passed.
    ''' </summary>
    Public Shared Function GetPaymentAddresses(ByVal VndrId As Integer, Optional ByRef ddl As DropDownList = Nothing)
        Dim sql As String = " SELECT SeqNo, AddTitle FROM tblVendorAddresses" & _
                           " WHERE VendorId = " & VndrId & " AND AddRefTable = 30" & _
                           " AND AddType = 50 AND (AddIsActive = 1 OR AddIsActive = -1) ORDER BY AddTitle"
        If (ddl Is Nothing) Then Return getDataTable(sql)
        Dim dt As DataTable = getDataTable(sql)
        Return GetDropDownList(dt, ddl, True, "SeqNo", "AddTitle", "AddTitle")
    End Function

    Public Shared Function GetReportList(ByVal TranType As Integer) As DataTable
        ' Only reports whose ReportTextReportRPX is not null are returned; Nothing when none
        ' match.
        Dim sql As String = " SELECT ReportText FROM refReports" & _
                           " where not ReportTextReportRPX is null and ReportTranType = " & CStr(TranType)

        Return getDataTable(sql)
    End Function

    ''' <summary>
    ''' Shared reader for most methods above. It opens its own SQLHelper per call and closes it in
    ''' Finally.
    ''' </summary>
    Private Shared Function getDataTable(ByVal sql As String) As DataTable
        Dim sqlhelp As New SQLHelper, ds As DataSet
        Try
            ds = sqlhelp.GetDataSet(sql)
            ' Returns Nothing when DsTableHasRows reports no rows for table 0. Every caller that
            ' tests for Nothing depends on this, not on an empty table.
            If Not DsTableHasRows(ds, 0) Then Return Nothing
            Return ds.Tables(0)
        Catch ex As Exception
            Throw ex
        Finally
            sqlhelp.CloseConnection()
        End Try
    End Function

    ''' <summary>
    ''' A UOMid of 0 skips the query and returns an empty string.
    ''' </summary>
    Public Shared Function GetUOM(ByVal UOMid As Integer) As String
        Dim sql As String
        Dim result As String = ""

        Dim sqlhelp As New SQLHelper
        Try
            If (Not UOMid = 0) Then
                sql = "Select UOMShort from tblUnitOfMeasure where UOMID = " & UOMid
                result = sqlhelp.ExecScalar(sql).ToString
                If IsDBNull(result) Then result = ""
            End If
        Catch ex As Exception
            Throw ex
        Finally
            sqlhelp.CloseConnection()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' With a list, it binds UOMID as the value and UOMShort as the text, with a " Select " entry
    ''' first. The parameterless overload below returns a table even when empty, whereas this one
    ''' returns Nothing when ddl is Nothing and no rows exist.
    ''' </summary>
    Public Shared Function GetUOMList(ByRef ddl As DropDownList)
        Dim sql As String = "Select UOMID, UOMShort from tblUnitOfMeasure "
        If (ddl Is Nothing) Then Return getDataTable(sql)

        Dim dt As DataTable = getDataTable(sql)
        ' "ItemStatus" is passed as the DataMember.
        Return GetDropDownList(dt, ddl, True, "UOMID", "UOMShort", "ItemStatus")
    End Function

    Public Shared Function GetUOMList() As DataTable
        Dim sql As String, sqlhelp As New SQLHelper, dt As DataTable
        Try
            sql = "Select UOMID, UOMShort from tblUnitOfMeasure "
            ' Reads through GetDataSet directly, so no units gives an empty table rather than
            ' Nothing.
            dt = sqlhelp.GetDataSet(sql).Tables(0)
        Catch ex As Exception
            Throw ex
        Finally
            sqlhelp.CloseConnection()
        End Try
        Return dt
    End Function

    Public Shared Function GetScannedItemID(ByVal ScanCode As String, Optional ByVal VendorID As Integer = 0, Optional ByVal IsSales As Boolean = False) As Integer
        Dim sql As String
        Dim dt As DataTable
        Dim sqlhelp As New SQLHelper

        Try
            ' IsSales becomes 1 or 0, because CInt(True) is -1 in Visual Basic and Math.Abs turns
            ' it into 1. A vendor-specific sales scan therefore ends with ",<vendor>,1". VendorID
            ' goes through mZTN first.
            sql = "exec sp_GetItemID " & FixString(ScanCode.ToString, 0) & "," & mZTN(VendorID, True, Nothing).ToString & "," & Math.Abs(CInt(IsSales))
            dt = sqlhelp.GetDataSet(sql).Tables(0)
            ' Zero rows means the scanned code matched no item, and 0 is the not-found value
            ' callers receive.
            If dt.Rows.Count = 0 Then
                Return 0
            End If
            Return Integer.Parse(dt.Rows(0).Item(0).ToString)
        Catch ex As Exception
            ' Rethrows the caught exception after Finally has closed the connection.
            Throw
        Finally
            sqlhelp.CloseConnection()
        End Try
    End Function

    ''' <summary>
    ''' Looks up the bin whose name equals the scanned code within location LocID; returns 0 when
    ''' there is no match.
    ''' </summary>
    Public Shared Function GetScannedBinID(ByVal ScanCode As String, ByVal LocID As Integer) As Integer
        Dim sql As String
        Dim dt As DataTable
        Dim sqlhelp As New SQLHelper

        Try
            sql = "SELECT BinID FROM tblBin WHERE LocID=" & _
                  LocID & " AND BinName = " & FixString(ScanCode.ToString, 0)
            dt = sqlhelp.GetDataSet(sql).Tables(0)
            If dt.Rows.Count = 0 Then
                Return 0
            End If
            ' Only the first row's first column is used, so if several bins in the location share
            ' the name, the first one returned wins.
            Return Integer.Parse(dt.Rows(0).Item(0).ToString)
        Catch ex As Exception
            Throw ex
        Finally
            sqlhelp.CloseConnection()
        End Try
    End Function

    ''' <summary>
    ''' Resolves a scanned process name to its ProcessID, or 0 when no process matches.
    ''' </summary>
    Public Shared Function GetScannedProcessID(ByVal ScanCode As String) As Integer
        Dim sql As String
        Dim dt As DataTable
        Dim sqlhelp As New SQLHelper

        Try
            sql = "SELECT ProcessID FROM  tblProcess WHERE ProcessName = " & _
                FixString(ScanCode.ToString, 0)
            dt = sqlhelp.GetDataSet(sql).Tables(0)
            If dt.Rows.Count = 0 Then
                Return 0
            End If
            Return Integer.Parse(dt.Rows(0).Item(0).ToString)
        Catch ex As Exception
            Throw ex
        Finally
            sqlhelp.CloseConnection()
        End Try
    End Function

    ''' <summary>
    ''' Fetches the session stored under Ticket and passes its objUser to DeleteNCEntity along with
    ''' the preferences and custom fields.
    ''' </summary>
    Public Shared Function DeleteCustomer(ByVal TranType As NCDataTypes.NC_TranType, _
                             ByVal ID As Long, _
                             ByVal Ticket As String, _
                             ByRef CoPrefs As Library.CompanyPreference, _
                             ByRef CustFlds As Library.CustomFields) As Boolean

        Dim Session As SessionObjects = CType(App.Sessions.Item(Ticket), Library.SessionObjects)
        Dim result As String = DeleteNCEntity(TranType, ID, Session.objUser, Ticket, CoPrefs, CustFlds, True)
        ' Only a result that trims to exactly "Failure" counts as failure; the comparison is
        ' case-sensitive, so any other text, including empty, returns True.
        If (result.Trim() <> "Failure") Then
            Return True
        Else
            Return False
        End If
    End Function ' DeleteCustomer

    ''' <summary>
    ''' strSlno has no declared type and is passed to FixString with 1 before being appended to the
    ''' procedure call; the result is Nothing when the procedure returns no rows.
    ''' </summary>
    Public Shared Function GetWoInfo(ByVal strSlno) As DataTable
        Dim sql As String = ""
        sql = "exec sp_GetWoInfo " & FixString(strSlno, 1)
        Return getDataTable(sql)
    End Function

    ''' <summary>
    ''' Delegates to NextSeqNo, always supplying 0L as the final argument.
    ''' </summary>
    Public Shared Function GetNextSeqNO(ByRef type As SeqTypes, ByVal lotser As String, ByVal id As Integer) As String
        Return NextSeqNo(type, lotser, id, 0L)
    End Function

#End Region

End Class
