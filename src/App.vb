' Holds application-wide shared state for the web application and the data access behind sign-in.
' That state is a process-wide collection of SessionObjects keyed by email, the session timeout
' taken from the sessionState configuration, and custom fields and company preferences kept in the
' ASP.NET cache. GetTicket is the sign-in path: it resolves an email to a User, either from the
' [User] table through asp_NCLink or from an in-memory row built from membership roles. It then
' checks the license for the chosen product code and stores the user so GetUserObject and GetUser
' can return it by the same key. The other methods read or write asp_NCLink rows that tie
' membership users to customer, vendor, user or rep records, and the company's web preferences
' XML. Most of them open an SQLHelper and release it in Finally or through Using.
Imports System.Xml
Imports System.Web
Imports PriteNex.NCDataTypes
Imports PriteNex.FlipTop.Text
Imports PriteNex.FunctionalityLib
Imports System.Web.Configuration
Imports System.Configuration

Public Class App
    ''' <summary>
    ''' One logger for the class; the catch blocks below log the exception and then rethrow it,
    ''' except GetRepId's non-rep path and UserHasAlerts, which swallow it.
    ''' </summary>
    Shared ReadOnly Log As log4net.ILog = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)
    ''' <summary>
    ''' Shared by every request. Keys are the email strings passed to GetTicket and values are
    ''' SessionObjects; GetTicket adds to it under SyncLock on this same object.
    ''' </summary>
    Private Shared sessionCol As New Collection
    ''' <summary>
    ''' Incremented by GetTicket each time an email not yet in sessionCol is found in the [User]
    ''' table; nothing in this class decrements it.
    ''' </summary>
    Private Shared CompanyUserCount As Single = 0
    ''' <summary>
    ''' Session timeout in whole minutes, filled once by the shared constructor from web.config.
    ''' </summary>
    Private Shared mTimeOut As Single

    Public Shared Property TimeOut() As Single
        Get
            Return mTimeOut
        End Get
        Set(ByVal value As Single)
            mTimeOut = value
        End Set
    End Property
    ''' <summary>
    ''' Holds the document last read or assigned through WebPrefs; the getter replaces it on every
    ''' read.
    ''' </summary>
    Private Shared domWebPrefs As XmlDocument

    ''' <summary>
    ''' Runs once, before the first use of App. It seeds CustomFields and CompanyPrefs through the
    ''' Cache property, so HttpContext.Current must exist at that moment or the seeding fails.
    ''' </summary>
    Shared Sub New()
        LoadTimeUOM(Nothing)


        Dim cf As New CustomFields
        cf.Load("")
        CustomFields = cf

        Dim cp As New CompanyPreference
        cp.Load()
        CompanyPrefs = cp

        Dim cs As New System.Web.Configuration.SessionStateSection
        cs = DirectCast(System.Configuration.ConfigurationManager.GetSection("system.web/sessionState"), System.Web.Configuration.SessionStateSection)
        Dim ts As TimeSpan = cs.Timeout
        ' Converts the configured TimeSpan to minutes and drops seconds; for example, 1 day, 2
        ' hours and 30 minutes gives 1440 + 120 + 30 = 1590.
        mTimeOut = ts.Days * 24 * 60 + ts.Hours * 60 + ts.Minutes

    End Sub
    ''' <summary>
    ''' Drops sessions older than TimeOut, measured in whole minutes from TimeCreated. With TimeOut
    ''' 20, an entry created 25 minutes ago is removed by its email, which must match the key
    ''' GetTicket used.
    ''' </summary>
    Private Shared Sub FlushSessions()
        For Each sessions As SessionObjects In sessionCol
            If DateDiff(DateInterval.Minute, sessions.TimeCreated, (Now)) > TimeOut Then
                sessionCol.Remove(sessions.email)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Loaded lazily: once the cache entry expires (60 minutes after it was first inserted through
    ''' Cache), the next read reloads it with the parameterless Load and caches it again.
    ''' </summary>
    Public Shared Property CustomFields() As CustomFields
        Get
            If HttpContext.Current.Cache("CustomFields") Is Nothing Then
                Dim cf As New CustomFields
                cf.Load()
                Cache("CustomFields") = cf
            End If
            Return CType(Cache("CustomFields"), CustomFields)
        End Get
        Friend Set(ByVal value As CustomFields)
            Cache("CustomFields") = value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy reload as CustomFields: an expired or missing cache entry is rebuilt from
    ''' CompanyPreference.Load on the next read.
    ''' </summary>
    Public Shared Property CompanyPrefs() As CompanyPreference
        Get
            If HttpContext.Current.Cache("CompanyPrefs") Is Nothing Then
                Dim cp As New CompanyPreference
                cp.Load()
                Cache("CompanyPrefs") = cp
            End If
            Return CType(Cache("CompanyPrefs"), CompanyPreference)

        End Get
        Friend Set(ByVal value As CompanyPreference)
            Cache("CompanyPrefs") = value
        End Set

    End Property

    ''' <summary>
    ''' This flag and the three that follow return a constant True and do not depend on the user.
    ''' </summary>
    Public Shared ReadOnly Property CustomerCanCreate() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Shared ReadOnly Property CustomerCanEdit() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Shared ReadOnly Property UserCanCreateCustomer() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Shared ReadOnly Property UserCanCanEditCustomer() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Returns the email itself as the ticket on success and an empty string when the license lacks
    ''' the chosen product. An email already in sessionCol returns at once, with no new lookup and
    ''' no new license check.
    ''' </summary>
    Public Shared Function GetTicket(ByVal email As String) As String
        If sessionCol.Contains(email) Then
            Dim session As SessionObjects = CType(sessionCol.Item(email), SessionObjects)
            Return email.ToString()
        Else
            Dim constraint As New SessionObjects
            constraint.email = email
            Dim au As New User
            Dim NCUserID As Integer
            Dim sql As String = ""
            Dim productCode As LicenseManager.NC_ProductCode
            Using db As New SQLHelper
                Try
                    ' GetUserIDByEmail returns 0 when no user link exists, in which case the
                    ' [User] query finds no row and the membership branch runs.
                    NCUserID = GetUserIDByEmail(email.ToString())
                    sql = "SELECT TOP 1 * FROM [User] WHERE ncuserid=" & NCUserID
                    Dim ds As DataSet = db.GetDataSet(sql, Nothing, Nothing, Nothing, True)
                    If ds IsNot Nothing And DsTableHasRows(ds, 0) Then
                        ' The first column of the [User] row is taken as the id passed to
                        ' User.Load.
                        au.Load(Integer.Parse(ds.Tables(0).Rows(0).Item(0).ToString()))
                        CompanyUserCount += 1
                        productCode = LicenseManager.NC_ProductCode.NC_Product_AOWEB
                    Else
                        ' The LEFT OUTER JOIN yields one row per membership role and keeps users
                        ' who have no asp_NCLink row, with TranID and NCID left null.
                        sql = " SELECT     aspnet_Roles.RoleName, asp_NCLink.TranID, asp_NCLink.NCID " & _
                        " FROM         aspnet_Users INNER JOIN " & _
                        " aspnet_UsersInRoles ON aspnet_Users.UserId = aspnet_UsersInRoles.UserId INNER JOIN " & _
                        " aspnet_Roles ON aspnet_UsersInRoles.RoleId = aspnet_Roles.RoleId LEFT OUTER JOIN" & _
                        " asp_NCLink ON aspnet_Users.UserId = asp_NCLink.aspUserId " & _
                        " WHERE (aspnet_Users.UserName =" & FixField(email.ToString, NCFieldType.ncString).ToString & ")"
                        Dim dsNew As DataSet = db.GetDataSet(sql, Nothing, Nothing, Nothing, True)
                        If dsNew.Tables(0).Rows.Count > 0 Then
                            ' Only the first row's link is used. A customer link sets
                            ' AssociatedCustomerId, a vendor link sets AssociatedVendorId, and
                            ' other tran types are ignored.
                            If Not IsDBNull(dsNew.Tables(0).Rows(0)("TranID")) Then
                                Select Case CType(dsNew.Tables(0).Rows(0)("TranID"), NC_TranType)
                                    Case NC_TranType.NC_TranType_Customer
                                        au.AssociatedCustomerId = Integer.Parse(dsNew.Tables(0).Rows(0)("NCID").ToString)
                                    Case NC_TranType.NC_TranType_Vendor
                                        au.AssociatedVendorId = Integer.Parse(dsNew.Tables(0).Rows(0)("NCID").ToString)
                                End Select
                            End If
                        End If

                        ' A user in the 'customer' role gets no built row, only the associated id
                        ' set above. Every other membership user gets a synthetic [User] row.
                        Dim drUserExists As DataRow() = dsNew.Tables(0).Select("RoleName = 'customer'")

                        productCode = LicenseManager.NC_ProductCode.NC_Product_AOWEB

                        If IsNothing(drUserExists) OrElse drUserExists.Length = 0 Then
                            ' The row takes its schema from the empty [User] result in ds. Every
                            ' column starts at no access, and each role below only raises it.
                            Dim newRow As DataRow = ds.Tables(0).NewRow
                            newRow("NCUserId") = 99999
                            newRow("UserName") = email.ToString
                            newRow("Password") = DBNull.Value
                            newRow("InventoryAccess") = AccessLevel.none
                            newRow("BOMAccess") = AccessLevel.none
                            newRow("POAccess") = AccessLevel.none
                            newRow("BillAccess") = AccessLevel.none
                            newRow("WOAccess") = AccessLevel.none
                            newRow("CanInvoice") = 0
                            newRow("ViewCostPrices") = 0
                            newRow("ActivityCounter") = 0
                            newRow("Admin") = 0
                            newRow("QBConnected") = 0
                            newRow("CanSync") = 0
                            newRow("SOAccess") = AccessLevel.none
                            newRow("ShipAccess") = AccessLevel.none
                            newRow("ProfileListsAccess") = AccessLevel.none
                            newRow("DeleteRecords") = 0
                            newRow("SalesRepID") = DBNull.Value
                            newRow("SOCanApprove") = 0
                            newRow("PRAccess") = AccessLevel.none
                            newRow("POApprovalLimit") = DBNull.Value
                            newRow("LocID") = DBNull.Value
                            newRow("Prefs") = DBNull.Value
                            newRow("CanEditDefault") = 0
                            newRow("POCanApprove") = 0
                            newRow("CanDesignReports") = 0
                            newRow("CanChangePrices") = 0
                            newRow("DateTimeModified") = DateTime.Now
                            newRow("ViewSellingPrices") = 0
                            newRow("CanViewQtyCount") = 0
                            newRow("UserID") = DBNull.Value
                            newRow("EmpId") = DBNull.Value

                            ' Roles are applied in a fixed order and later ones overwrite shared
                            ' columns. For a user in both warehouse and salesrep, InventoryAccess
                            ' is set to FULL and then back to View. Shipping, receiving and
                            ' warehouse pick AOMWEB; Vendor picks AOWEB, so shipping plus Vendor
                            ' ends with AOWEB.
                            drUserExists = dsNew.Tables(0).Select("RoleName = 'shipping'")
                            ' Length is converted to Boolean here, so any matching role row counts
                            ' as true.
                            If Not IsNothing(drUserExists) AndAlso drUserExists.Length Then
                                newRow("InventoryAccess") = AccessLevel.View
                                newRow("SOAccess") = AccessLevel.View
                                newRow("ShipAccess") = AccessLevel.FULL
                                newRow("CanEditDefault") = 1
                                productCode = LicenseManager.NC_ProductCode.NC_Product_AOMWEB
                            End If
                            drUserExists = dsNew.Tables(0).Select("RoleName = 'receiving'")
                            If Not IsNothing(drUserExists) AndAlso drUserExists.Length Then
                                newRow("InventoryAccess") = AccessLevel.View
                                newRow("POAccess") = AccessLevel.View
                                newRow("BillAccess") = AccessLevel.FULL
                                productCode = LicenseManager.NC_ProductCode.NC_Product_AOMWEB
                            End If

                            drUserExists = dsNew.Tables(0).Select("RoleName = 'Vendor'")
                            If Not IsNothing(drUserExists) AndAlso drUserExists.Length Then
                                newRow("InventoryAccess") = AccessLevel.View
                                newRow("POAccess") = AccessLevel.View
                                newRow("BillAccess") = AccessLevel.FULL
                                ' VendorAccess, CountAccess, AdjAccess and TransferAccess are not
                                ' set in the baseline above. They must exist in the [User] result
                                ' columns, or assigning them throws.
                                newRow("VendorAccess") = AccessLevel.View
                                productCode = LicenseManager.NC_ProductCode.NC_Product_AOWEB
                            End If
                            drUserExists = dsNew.Tables(0).Select("RoleName = 'warehouse'")
                            If Not IsNothing(drUserExists) AndAlso drUserExists.Length Then
                                newRow("InventoryAccess") = AccessLevel.FULL
                                newRow("CanViewQtyCount") = 1
                                newRow("CountAccess") = AccessLevel.FULL
                                newRow("AdjAccess") = AccessLevel.FULL
                                newRow("TransferAccess") = AccessLevel.FULL
                                productCode = LicenseManager.NC_ProductCode.NC_Product_AOMWEB
                            End If
                            drUserExists = dsNew.Tables(0).Select("RoleName = 'salesrep'")
                            If Not IsNothing(drUserExists) AndAlso drUserExists.Length Then
                                newRow("InventoryAccess") = AccessLevel.View
                                newRow("ViewCostPrices") = 0
                                newRow("SOAccess") = AccessLevel.FULL
                                newRow("ShipAccess") = AccessLevel.FULL
                                ' Reads the rep id from asp_NCLink through GetRepId's rep path,
                                ' which throws if that lookup fails.
                                newRow("SalesRepID") = GetRepId(email.ToString, True)
                                newRow("CanEditDefault") = 1
                                newRow("CanChangePrices") = 1
                                newRow("ViewSellingPrices") = 1
                            End If
                            ' The row is added only to the in-memory DataSet handed to the user;
                            ' this method writes nothing back to the database.
                            ds.Tables(0).Rows.Add(newRow)
                            au.UserDataSet = ds
                        End If

                    End If

                    ' The license check covers both branches. Only licensed users are cached, and
                    ' the Contains check inside the lock keeps a parallel request for the same
                    ' email from making Collection.Add throw on a duplicate key.
                    If LicenseManager.HasProduct(productCode, Nothing) Then
                        constraint.objUser = au
                        SyncLock sessionCol
                            If Not sessionCol.Contains(email) Then sessionCol.Add(constraint, email.ToString, Nothing, Nothing)
                        End SyncLock
                        Return email.ToString()
                    Else
                        ' An unlicensed user is not cached and gets the empty ticket, so later
                        ' GetUserObject calls for that email find no entry.
                        au.UserDataSet = Nothing
                        Return ""
                    End If
                Catch ex As Exception
                    Log.Error(ex)
                    Throw
                End Try
            End Using
        End If

    End Function

    ''' <summary>
    ''' Points every asp_NCLink row with TranID 370 for this membership user at RepId. It returns
    ''' True whenever no exception occurs, including when no row matched.
    ''' </summary>
    Public Shared Function SetRepId(ByVal UserName As String, ByVal RepId As Integer) As Boolean
        Dim db As New SQLHelper
        Try
            Dim strSQL As String = " UPDATE asp_NCLink SET NCID = " & RepId.ToString & _
            " FROM  asp_NCLink INNER JOIN  aspnet_Users ON asp_NCLink.aspUserId = aspnet_Users.UserId" & _
            " WHERE (asp_NCLink.TranID = 370) AND (aspnet_Users.UserName = " & FixField(UserName.ToString, NCFieldType.ncString).ToString & ")"
            db.ExecNonQuery(strSQL)
        Catch ex As Exception
            Log.Error(ex)
            Throw
        Finally
            db.CloseConnection()
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Returns the first customer linked to the membership user as a table with NCCustomerID and
    ''' FullName; the table is empty when there is no customer link.
    ''' </summary>
    Public Shared Function GetCustomerIDandName(ByVal username As String) As DataTable
        Using db As New SQLHelper
            Try

                Dim strSQL As String = " SELECT     TOP (1) Customer.NCCustomerID, Customer.FullName" & _
                " FROM         asp_NCLink INNER JOIN " & _
                " aspnet_Users ON asp_NCLink.aspUserId = aspnet_Users.UserId INNER JOIN " & _
                " Customer ON asp_NCLink.NCID = Customer.NCCustomerID " & _
                " WHERE    asp_NCLink.TranID = " & NC_TranType.NC_TranType_Customer & "  AND aspnet_Users.UserName = " & FixField(username.ToString, NCFieldType.ncString).ToString
                Dim dt As DataSet = db.GetDataSet(strSQL, Nothing, Nothing, Nothing, True)
                Return dt.Tables(0)
            Catch ex As Exception
                Log.Error(ex)
                Throw
            Finally
                If db IsNot Nothing Then db.CloseConnection()
            End Try
        End Using
    End Function
    ''' <summary>
    ''' With IsRep the id comes straight from the TranID 370 link row. Otherwise it goes through
    ''' GetTicket, which may load and cache the user as a side effect, and reads SalesRepID from the
    ''' user's DataSet. There, a null value gives 0 and any exception is logged and also gives 0.
    ''' </summary>
    Public Shared Function GetRepId(ByVal UserName As String, Optional ByVal IsRep As Boolean = True) As Integer
        Dim iRepID As Integer = 0
        Dim db As New SQLHelper

        If IsRep Then
            Try
                Dim strSQL As String = " Select asp_NCLink.NCID" & _
                " FROM  asp_NCLink INNER JOIN" & _
                "  aspnet_Users ON asp_NCLink.aspUserId = aspnet_Users.UserId" & _
                " WHERE (asp_NCLink.TranID = 370) AND (aspnet_Users.UserName = " & FixField(UserName.ToString, NCFieldType.ncString).ToString & ")"
                iRepID = Integer.Parse(db.ExecScalar(strSQL).ToString())
            Catch ex As Exception
                Log.Error(ex)
                Throw
            Finally
                db.CloseConnection()
            End Try
        Else
            Try
                Dim stUser As User = GetUserObject(GetTicket(UserName))
                Dim dsUser As DataSet = stUser.UserDataSet
                If DsTableHasRows(dsUser, 0) Then
                    Dim drUser As DataRow = dsUser.Tables(0).Rows(0)
                    If IsDBNull(drUser("SalesRepID")) Then
                        iRepID = 0
                    Else
                        iRepID = Integer.Parse(drUser("SalesRepID").ToString)
                    End If
                End If
            Catch ex As Exception
                Log.Error(ex)
                iRepID = 0
            End Try
        End If
        Return iRepID
    End Function
    ''' <summary>
    ''' Exposes the same shared collection as sessionCol to code in the same assembly.
    ''' </summary>
    Friend Shared ReadOnly Property Sessions() As Collection
        Get
            Return sessionCol
        End Get
    End Property
    ''' <summary>
    ''' The ticket is the key GetTicket stored under, which is the email. A ticket not in the
    ''' collection makes Collection.Item throw.
    ''' </summary>
    Public Shared Function GetUserObject(ByVal Ticket As String) As User
        Dim userSession As SessionObjects = CType(Sessions.Item(Ticket), SessionObjects)
        Return userSession.objUser
    End Function
    ''' <summary>
    ''' The name "webadmin", in any letter case, maps to the first [User] row with Admin set. Any
    ''' other name maps to its user-type asp_NCLink id, and 0 means ExecScalar returned Nothing.
    ''' </summary>
    Private Shared Function GetUserIDByEmail(ByVal username As String) As Integer
        Dim db As SQLHelper = Nothing
        Dim strSQL As String
        Try
            If username.ToLower = "webadmin" Then
                strSQL = " select top 1 NCUserID from [User] where Admin<>0"
            Else
                strSQL = " SELECT NCID FROM asp_NCLink " & _
                  " INNER JOIN aspnet_Users ON aspUserId = aspnet_Users.UserId " & _
                  " WHERE TranID =" & NC_TranType.NC_TranType_User & " AND aspnet_Users.UserName =" & FixString(username, 0)
            End If
            db = New SQLHelper
            Dim userId As Object = db.ExecScalar(strSQL)
            If userId IsNot Nothing Then
                Return Convert.ToInt32(userId)
            Else
                Return 0
            End If

        Catch ex As Exception
            Log.Error(ex)
            Throw
        Finally
            If db IsNot Nothing Then db.CloseConnection()
        End Try
    End Function
    ''' <summary>
    ''' Prefers a fresh load from [User] when the name has a user link. Otherwise it falls back to
    ''' the cached session entry built by GetTicket, which covers membership-only users; it throws
    ''' when that entry has no user object.
    ''' </summary>
    Public Shared Function GetUser(ByVal Ticket As String) As User
        Dim objUser As User = New User
        Dim NCUserID As Integer = GetUserIDByEmail(Ticket)
        If NCUserID <> 0 Then
            objUser.Load(NCUserID)
            Return objUser
        Else
            objUser = CType(Sessions.Item(Ticket).objUser, User)
            If objUser IsNot Nothing Then
                Return objUser
            Else
                Throw New Exception("Invalid Ticket")
            End If
        End If
    End Function

    ''' <summary>
    ''' Removes the cached session so the next GetTicket rebuilds it. It returns True whether or not
    ''' an entry existed.
    ''' </summary>
    Public Shared Function RemoveUserFromSessions(ByVal username As String) As Boolean
        If sessionCol.Contains(username) Then sessionCol.Remove(username)
        Return True
    End Function
    ''' <summary>
    ''' Reads the WebPrefs column from Company with no filter and turns a missing scalar into an
    ''' empty string.
    ''' </summary>
    Public Shared Function LoadWebPrefs() As String
        Dim strSQL As String
        Dim db As New SQLHelper

        Try
            strSQL = "SELECT WebPrefs FROM Company"
            Dim webPrefs As Object
            webPrefs = db.ExecScalar(strSQL)
            Return If(webPrefs Is Nothing, String.Empty, webPrefs).ToString
        Catch ex As Exception
            Log.Error(ex)
            Throw
        Finally
            db.CloseConnection()
        End Try


    End Function

    ''' <summary>
    ''' Each read re-queries the database. A blank stored value gives an empty XmlDocument, and
    ''' malformed XML makes LoadXml throw, which is logged and rethrown.
    ''' </summary>
    Public Shared Property WebPrefs() As XmlDocument
        Get

            Try

                domWebPrefs = New XmlDocument
                Dim strWebPrefs As String
                strWebPrefs = LoadWebPrefs()
                If Not String.IsNullOrWhiteSpace(strWebPrefs) Then
                    domWebPrefs.LoadXml(strWebPrefs)
                End If

            Catch ex As Exception
                Log.Error(ex)
                Throw
            End Try
            Return domWebPrefs
        End Get
        Set(ByVal value As XmlDocument)
            ' The UPDATE has no WHERE clause, so the new InnerXml is written to every Company row.
            Using db As New SQLHelper
                Try
                    domWebPrefs = value
                    db.ExecNonQuery("UPDATE Company SET WebPrefs =" & FixField(domWebPrefs.InnerXml.ToString, NCFieldType.ncString).ToString)
                Catch ex As Exception
                    Log.Error(ex)
                    Throw
                End Try
            End Using
        End Set
    End Property

    ''' <summary>
    ''' Role matching ignores case, and any role other than customer or vendor is linked as a user.
    ''' If the insert fails, the membership user is deleted so it is not left without its link row,
    ''' and the error is rethrown.
    ''' </summary>
    Public Shared Function AddWebUserID(ByVal ID As Long, ByVal username As String, ByVal role As String) As Boolean
        Dim db As New SQLHelper
        Dim TranType As NC_TranType
        Dim strSQL As String
        Try

            If UCase(role) = "CUSTOMER" Then
                TranType = NC_TranType.NC_TranType_Customer
            ElseIf UCase(role) = "VENDOR" Then
                TranType = NC_TranType.NC_TranType_Vendor
            Else
                TranType = NC_TranType.NC_TranType_User
            End If

            strSQL = " INSERT INTO asp_NCLink (TranID, NCID, aspUserId) " & _
             "SELECT " & TranType & ", " & ID.ToString & ", UserId from aspnet_users " & _
             "WHERE UserName = " & FixField(username.ToString, NCFieldType.ncString).ToString
            db.ExecNonQuery(strSQL)

        Catch ex As Exception
            System.Web.Security.Membership.DeleteUser(username)
            Log.Error(ex)
            Throw
        Finally
            db.CloseConnection()
        End Try
    End Function
    ''' <summary>
    ''' Same pattern as AddWebUserID, but with the fixed TranID 370 that GetRepId and SetRepId look
    ''' up. A failed insert deletes the membership user.
    ''' </summary>
    Public Shared Sub AddRepUserId(ByVal ID As Long, ByVal UserName As String)
        Dim strSQL As String
        Dim db As New SQLHelper

        Try
            strSQL = " INSERT INTO asp_NCLink (TranID, NCID, aspUserId) " & _
            "SELECT 370, " & ID.ToString & ", UserId from aspnet_users " & _
            "WHERE UserName = " & FixField(UserName, NCFieldType.ncString).ToString
            db.ExecNonQuery(strSQL)
        Catch ex As Exception
            System.Web.Security.Membership.DeleteUser(UserName)
            Log.Error(ex)
            Throw
        Finally
            db.CloseConnection()
        End Try
    End Sub

    ''' <summary>
    ''' True when the user created at least one tblalerts row. A blank name or any query failure
    ''' also returns True.
    ''' </summary>
    Public Shared Function UserHasAlerts(ByVal strUserName As String) As Boolean
        Dim db As SQLHelper = Nothing
        If strUserName.Trim <> "" Then
            Try
                db = New SQLHelper
                Dim count As Integer
                count = Integer.Parse(db.ExecScalar(" SELECT COUNT(*) FROM tblalerts ta, aspnet_users au WHERE ta.CreatedBy = au.UserId AND au.UserName = " & FixField(strUserName.ToString, NCFieldType.ncString).ToString).ToString)
                If count > 0 Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                Log.Error(ex)
                Return True
            Finally
                db.CloseConnection()
            End Try
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns the user name of the first membership user in the admin role.
    ''' </summary>
    Public Shared Function GetAdminName() As String
        Dim db As New SQLHelper
        Dim strSQL As String
        Try
            strSQL = " SELECT top 1 aspnet_Users.UserName " & _
            "FROM aspnet_Users INNER JOIN " & _
            " aspnet_UsersInRoles ON aspnet_Users.UserId = aspnet_UsersInRoles.UserId INNER JOIN " & _
            " aspnet_Roles ON aspnet_UsersInRoles.RoleId = aspnet_Roles.RoleId " & _
            " WHERE (aspnet_Roles.RoleName = N'admin') "
            Return db.ExecScalar(strSQL).ToString
        Catch ex As Exception
            Log.Error(ex)
            Throw
        Finally
            db.CloseConnection()
        End Try
    End Function

    ''' <summary>
    ''' The first set inserts with a 60-minute absolute expiry, which is what makes the CustomFields
    ''' and CompanyPrefs getters reload. Replacing an existing entry goes through the indexer
    ''' instead of that Insert call.
    ''' </summary>
    Public Shared Property Cache(ByVal name As String) As Object
        Get
            Return HttpContext.Current.Cache.Item(name)
        End Get
        Set(ByVal value As Object)

            If HttpContext.Current.Cache.Item(name) Is Nothing Then
                HttpContext.Current.Cache.Insert(name, value, Nothing, Now.AddMinutes(60), System.Web.Caching.Cache.NoSlidingExpiration)
            Else
                HttpContext.Current.Cache.Item(name) = value
            End If

        End Set
    End Property


    ''' <summary>
    ''' Returns the Password column of aspnet_Membership as stored for the user.
    ''' </summary>
    Public Shared Function GetPasswordByUsername(ByVal username As String) As String
        Dim db As New SQLHelper
        Dim strSQL As String
        Try
            strSQL = " SELECT aspnet_Membership.Password" & _
            " FROM aspnet_Membership INNER JOIN " & _
            " aspnet_Users ON aspnet_Membership.UserId = aspnet_Users.UserId" & _
            " WHERE aspnet_Users.UserName = " & FixField(username.ToString, NCFieldType.ncString).ToString
            Return db.ExecScalar(strSQL).ToString
        Catch ex As Exception
            Log.Error(ex)
            Throw
        Finally
            db.CloseConnection()
        End Try
    End Function

    ''' <summary>
    ''' Returns the membership email for the given user name, as ExecScalar returned it.
    ''' </summary>
    Public Shared Function GetEmailByUsername(ByVal username As String) As String
        Dim db As New SQLHelper
        Dim strSQL As String
        Try
            strSQL = " SELECT aspnet_Membership.email" & _
                 " FROM aspnet_Membership INNER JOIN " & _
                 " aspnet_Users ON aspnet_Membership.UserId = aspnet_Users.UserId" & _
                 " WHERE aspnet_Users.UserName = " & FixField(username.ToString, NCFieldType.ncString)
            Return db.ExecScalar(strSQL)
        Catch ex As Exception
            Log.Error(ex)
            Throw
        Finally
            db.CloseConnection()
        End Try
    End Function

    ''' <summary>
    ''' With ThrowError, a missing permission is written to the event log and RaiseError is called
    ''' with code 524; the Return False after it runs only if RaiseError returns. Without
    ''' ThrowError, the method just returns False.
    ''' </summary>
    Public Shared Function UserHasRights(ByVal objUser As User, ByVal TranType As NC_TranType, ByVal Level As AccessLevel, Optional ByVal ThrowError As Boolean = True) As Boolean
        If objUser.HasPermission(TranType, Level) = False Then
            If ThrowError Then
                Logging.WriteToEventLog("App:UserHasRights", "aoweb", System.Diagnostics.EventLogEntryType.Error)
                RaiseError(524, "App:UserHasRights")
            End If
            Return False
        End If
        Return True
    End Function
End Class
