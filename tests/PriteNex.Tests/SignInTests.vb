Imports System.Web.Security

''' <summary>
''' Sign-in, users and rights, web accounts and the licence.
''' </summary>
<Collection("Database")>
Public Class SignInTests
    ''' <summary>
    ''' Each test starts the host first, as in the other database test classes.
    ''' </summary>
    Public Sub New()
        Host.Start()
    End Sub

    ''' <summary>
    ''' Creates a membership user, with the name also as email and a fixed password, only when none
    ''' exists; roles are added only then, so a name reused across runs keeps its first roles. The
    ''' name is returned so callers can use it inline.
    ''' </summary>
    Private Shared Function NewWebUser(ByVal name As String, ParamArray roleNames() As String) As String
        If Membership.GetUser(name) Is Nothing Then
            Membership.CreateUser(name, "secret", name)
            For Each r As String In roleNames
                Roles.AddUserToRole(name, r)
            Next
        End If
        Return name
    End Function

    <Fact>
    Public Sub GetTicket_WithoutLicenceKey_RefusesCompanyAndWebRoleUsers()
        ' One account is linked to company user 1 and the other only holds a web role; without a
        ' licence key both get an empty ticket and no session is recorded.
        NewWebUser("linked@example.com")
        App.AddWebUserID(1, "linked@example.com", "user")
        NewWebUser("shipper@example.com", "shipping")
        Assert.Equal("", App.GetTicket("linked@example.com"))
        Assert.Equal("", App.GetTicket("shipper@example.com"))
        Assert.False(App.Sessions.Contains("linked@example.com"))
        Assert.False(App.Sessions.Contains("shipper@example.com"))
    End Sub

    <Fact>
    Public Sub SignedInUser_HasItsRightsUntilSignedOut()
        ' Signs in as company user 1, whose record is then read back through the ticket.
        Dim ticket As String = Host.SignIn("admin@example.com", 1)
        Dim user As User = App.GetUserObject(ticket)
        Assert.Equal("Admin", user("UserName"))
        Assert.Equal(10, user.LocationID)
        Assert.Equal(0, user.SalesRepID)
        Assert.True(user.HasPermission(NCDataTypes.NC_TranType.NC_TranType_SalesOrder, NCDataTypes.AccessLevel.FULL))
        ' Vendor returns and disassemblies are checked against the receiving and work-order rights.
        Assert.True(user.HasPermission(NCDataTypes.NC_TranType.NC_TranType_CreditMemo, NCDataTypes.AccessLevel.FULL))
        Assert.True(App.UserHasRights(user, NCDataTypes.NC_TranType.NC_TranType_Disassembly, NCDataTypes.AccessLevel.View))
        ' Removing the ticket from the sessions ends the signed-in state the asserts above relied
        ' on.
        App.RemoveUserFromSessions(ticket)
        Assert.False(App.Sessions.Contains(ticket))
    End Sub

    <Fact>
    Public Sub DeniedRight_RaisesError524()
        Using db As New SQLHelper
            ' A user whose sales order access allows viewing but not full access, as the asserts
            ' below show.
            db.ExecNonQuery("INSERT INTO [User] (UserName, SOAccess) VALUES ('Viewer', 1)")
            Dim id As Integer = CInt(db.ExecScalar("SELECT NCUserID FROM [User] WHERE UserName = 'Viewer'"))
            Dim user As User = App.GetUserObject(Host.SignIn("viewer@example.com", id))
            Assert.True(App.UserHasRights(user, NCDataTypes.NC_TranType.NC_TranType_SalesOrder, NCDataTypes.AccessLevel.View))
            ' With False as the last argument a missing right returns False; without it the same
            ' check throws with error 524's text.
            Assert.False(App.UserHasRights(user, NCDataTypes.NC_TranType.NC_TranType_SalesOrder, NCDataTypes.AccessLevel.FULL, False))
            Dim ex = Assert.ThrowsAny(Of Exception)(Sub() App.UserHasRights(user, NCDataTypes.NC_TranType.NC_TranType_SalesOrder, NCDataTypes.AccessLevel.FULL))
            Assert.Equal(GetErrorTextFromResource(524), ex.Message)
        End Using
    End Sub

    <Fact>
    Public Sub GetUser_ReloadsALinkedUser()
        NewWebUser("relinked@example.com")
        ' Linking the web name to company user 1 is enough for GetUser to return that user.
        App.AddWebUserID(1, "relinked@example.com", "user")
        Assert.Equal(1, App.GetUser("relinked@example.com").UserID)
    End Sub

    <Fact>
    Public Sub UserLocations_AreReplacedAsAWhole()
        Dim user As User = App.GetUserObject(Host.SignIn("admin@example.com", 1))
        ' The second save holds only location 11 and afterwards 10 is gone, so each save replaces
        ' the list instead of adding to it.
        user.SaveUserLocations(New List(Of UserLocation) From {New UserLocation(1, 10), New UserLocation(1, 11)})
        Assert.Equal(2, user.GetUserLocations().Count)
        user.SaveUserLocations(New List(Of UserLocation) From {New UserLocation(1, 11)})
        Assert.Equal({11}, user.GetUserLocations().Select(Function(l) l.LocId).ToArray())
    End Sub

    <Fact>
    Public Sub WebAccounts_AreLinkedToCustomersAndSalesReps()
        Dim custID As Integer
        Using db As New SQLHelper
            ' SCOPE_IDENTITY returns the new customer's ID from the same batch.
            custID = CInt(db.ExecScalar("INSERT INTO Customer (Name, FullName) VALUES ('Linked Co', 'Linked Co'); SELECT SCOPE_IDENTITY()"))
        End Using
        ' NewWebUser returns its name, so the account is made and linked in one statement.
        App.AddWebUserID(custID, NewWebUser("buyer@example.com", "customer"), "customer")
        Dim dt As DataTable = App.GetCustomerIDandName("buyer@example.com")
        Assert.Equal(custID, CInt(dt.Rows(0)("NCCustomerID")))
        Assert.Equal("Linked Co", dt.Rows(0)("FullName"))
        App.AddRepUserId(5, NewWebUser("rep@example.com", "salesrep"))
        Assert.Equal(5, App.GetRepId("rep@example.com"))
        ' SetRepId overwrites the link made by AddRepUserId: 5 becomes 7.
        App.SetRepId("rep@example.com", 7)
        Assert.Equal(7, App.GetRepId("rep@example.com"))
    End Sub

    <Fact>
    Public Sub CreatememberShip_WithoutKey_IsRefusedForEveryRole()
        Dim status As String = ""
        ' The status argument is ByRef and receives the refusal text; a customer role and a set of
        ' other roles are both refused, and no membership user is left behind.
        Assert.False(LicenseManager.CreatememberShip("new@example.com", "pw", "new@example.com", "q", "a", {"customer"}, "customer", status, 0))
        Assert.Equal("License limitation! Could not add user.", status)
        Assert.False(LicenseManager.CreatememberShip("new@example.com", "pw", "new@example.com", "q", "a", {"shipping", "warehouse"}, "Others", status, 0))
        Assert.Null(Membership.GetUser("new@example.com"))
    End Sub

    <Fact>
    Public Sub MembershipData_IsRead()
        NewWebUser("boss@example.com", "admin")
        ' The password and email come back as NewWebUser set them, and the admin name is the user
        ' given the admin role.
        Assert.Equal("secret", App.GetPasswordByUsername("boss@example.com"))
        Assert.Equal("boss@example.com", App.GetEmailByUsername("boss@example.com"))
        Assert.Equal("boss@example.com", App.GetAdminName())
        ' The alert user ID is the membership provider key as text.
        Assert.Equal(Membership.GetUser("boss@example.com").ProviderUserKey.ToString(), AlertManager.GetUserID("boss@example.com"))
    End Sub

    <Fact>
    Public Sub Licence_WithNoKey_HasNoProduct()
        ' With no key stored, no product is licensed and every key and product list is empty.
        Assert.False(LicenseManager.HasProduct(LicenseManager.NC_ProductCode.NC_Product_AOWEB))
        Assert.Equal(0, LicenseManager.Keys.Count)
        Assert.Equal(0, LicenseManager.Products.Count)
        Assert.Equal(0, LicenseManager.AvailableProducts.Count)
        Assert.False(LicenseManager.IsAOTrial)
    End Sub

    <Fact>
    Public Sub AddLicense_RefusesAKeyThatFailsItsCheck()
        ' A key that fails its check is refused with error 517 and not stored, so deleting it also
        ' throws and the key table stays empty.
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() Call New LicenseManager().AddLicense("ZZZZZZZZZZ04"))
        Assert.Equal(GetErrorTextFromResource(517), ex.Message)
        Assert.ThrowsAny(Of Exception)(Sub() LicenseManager.DeleteKey("ZZZZZZZZZZ04"))
        Using db As New SQLHelper
            Assert.Equal(0, CInt(db.ExecScalar("USE NCKEYS; SELECT COUNT(*) FROM NCKeys")))
        End Using
    End Sub

    <Fact>
    Public Sub GetTrialCode_IsRefusedByTheService()
        ' The trial request is refused, and the message is error 592's text followed by a reply
        ' that holds Refused.
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() Call New LicenseManager().GetTrialCode(12345))
        Assert.StartsWith(GetErrorTextFromResource(592), ex.Message)
        Assert.Contains("Refused", ex.Message)
    End Sub
End Class
