' Stand-in for the ASP.NET sign-in service: Membership and Role providers that keep users and roles in
' the aspnet_* tables that the library's own SQL reads. Only what the library and its host call is
' implemented; passwords are kept as given.
Imports System.Collections.Specialized
Imports System.Configuration
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.Security

Namespace MembershipStandIn

    Friend Module Db
        Public Function Connect(ByVal config As NameValueCollection) As String
            Return ConfigurationManager.ConnectionStrings(If(config("connectionStringName"), "DatabaseConnection")).ConnectionString
        End Function

        Public Function Scalar(ByVal cs As String, ByVal sql As String, ParamArray args() As Object) As Object
            Using cn As New SqlConnection(cs), cmd As New SqlCommand(sql, cn)
                For i As Integer = 0 To args.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, If(args(i), DBNull.Value))
                Next
                cn.Open()
                Return cmd.ExecuteScalar()
            End Using
        End Function

        Public Function Column(ByVal cs As String, ByVal sql As String, ParamArray args() As Object) As String()
            Dim list As New List(Of String)
            Using cn As New SqlConnection(cs), cmd As New SqlCommand(sql, cn)
                For i As Integer = 0 To args.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, args(i))
                Next
                cn.Open()
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        list.Add(r.GetValue(0).ToString())
                    End While
                End Using
            End Using
            Return list.ToArray()
        End Function
    End Module

    Public Class MembershipProviderStandIn
        Inherits MembershipProvider
        Private mCs As String

        Public Overrides Sub Initialize(ByVal name As String, ByVal config As NameValueCollection)
            mCs = Db.Connect(config)
            MyBase.Initialize(name, New NameValueCollection())
        End Sub

        Public Overrides Property ApplicationName As String = "/"

        Public Overrides Function CreateUser(ByVal username As String, ByVal password As String, ByVal email As String, ByVal passwordQuestion As String,
                                             ByVal passwordAnswer As String, ByVal isApproved As Boolean, ByVal providerUserKey As Object,
                                             ByRef status As MembershipCreateStatus) As MembershipUser
            If Db.Scalar(mCs, "SELECT COUNT(*) FROM aspnet_Users WHERE UserName = @p0", username) > 0 Then
                status = MembershipCreateStatus.DuplicateUserName
                Return Nothing
            End If
            Dim id As Guid = Guid.NewGuid()
            Db.Scalar(mCs, "INSERT INTO aspnet_Users (UserId, UserName, LoweredUserName) VALUES (@p0, @p1, @p2)", id, username, username.ToLowerInvariant())
            Db.Scalar(mCs, "INSERT INTO aspnet_Membership (UserId, Password, Email, PasswordQuestion, PasswordAnswer, IsApproved) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)",
                      id, password, email, passwordQuestion, passwordAnswer, isApproved)
            status = MembershipCreateStatus.Success
            Return GetUser(username, False)
        End Function

        Public Overrides Function DeleteUser(ByVal username As String, ByVal deleteAllRelatedData As Boolean) As Boolean
            Dim id As Object = Db.Scalar(mCs, "SELECT UserId FROM aspnet_Users WHERE UserName = @p0", username)
            If id Is Nothing Then Return False
            Db.Scalar(mCs, "DELETE FROM aspnet_UsersInRoles WHERE UserId = @p0", id)
            Db.Scalar(mCs, "DELETE FROM aspnet_Membership WHERE UserId = @p0", id)
            Db.Scalar(mCs, "DELETE FROM aspnet_Users WHERE UserId = @p0", id)
            Return True
        End Function

        Public Overrides Function GetUser(ByVal username As String, ByVal userIsOnline As Boolean) As MembershipUser
            Dim id As Object = Db.Scalar(mCs, "SELECT UserId FROM aspnet_Users WHERE UserName = @p0", username)
            If id Is Nothing Then Return Nothing
            Dim email As Object = Db.Scalar(mCs, "SELECT Email FROM aspnet_Membership WHERE UserId = @p0", id)
            Return New MembershipUser(Name, username, id, If(TypeOf email Is String, CStr(email), Nothing), Nothing, Nothing, True, False,
                                      Date.Now, Date.Now, Date.Now, Date.Now, Date.MinValue)
        End Function

        Public Overrides Function ValidateUser(ByVal username As String, ByVal password As String) As Boolean
            Return Db.Scalar(mCs, "SELECT COUNT(*) FROM aspnet_Users u INNER JOIN aspnet_Membership m ON m.UserId = u.UserId WHERE u.UserName = @p0 AND m.Password = @p1",
                             username, password) > 0
        End Function

        Public Overrides ReadOnly Property EnablePasswordRetrieval As Boolean = True
        Public Overrides ReadOnly Property EnablePasswordReset As Boolean = False
        Public Overrides ReadOnly Property RequiresQuestionAndAnswer As Boolean = False
        Public Overrides ReadOnly Property MaxInvalidPasswordAttempts As Integer = 5
        Public Overrides ReadOnly Property PasswordAttemptWindow As Integer = 10
        Public Overrides ReadOnly Property RequiresUniqueEmail As Boolean = False
        Public Overrides ReadOnly Property PasswordFormat As MembershipPasswordFormat = MembershipPasswordFormat.Clear
        Public Overrides ReadOnly Property MinRequiredPasswordLength As Integer = 1
        Public Overrides ReadOnly Property MinRequiredNonAlphanumericCharacters As Integer = 0
        Public Overrides ReadOnly Property PasswordStrengthRegularExpression As String = ""

        ' Not called by the library or its host.
        Public Overrides Function ChangePassword(username As String, oldPassword As String, newPassword As String) As Boolean
            Throw New NotSupportedException()
        End Function
        Public Overrides Function ChangePasswordQuestionAndAnswer(username As String, password As String, newPasswordQuestion As String, newPasswordAnswer As String) As Boolean
            Throw New NotSupportedException()
        End Function
        Public Overrides Function GetPassword(username As String, answer As String) As String
            Throw New NotSupportedException()
        End Function
        Public Overrides Function ResetPassword(username As String, answer As String) As String
            Throw New NotSupportedException()
        End Function
        Public Overrides Sub UpdateUser(user As MembershipUser)
            Throw New NotSupportedException()
        End Sub
        Public Overrides Function UnlockUser(userName As String) As Boolean
            Throw New NotSupportedException()
        End Function
        Public Overrides Function GetUser(providerUserKey As Object, userIsOnline As Boolean) As MembershipUser
            Throw New NotSupportedException()
        End Function
        Public Overrides Function GetUserNameByEmail(email As String) As String
            Throw New NotSupportedException()
        End Function
        Public Overrides Function GetAllUsers(pageIndex As Integer, pageSize As Integer, ByRef totalRecords As Integer) As MembershipUserCollection
            Throw New NotSupportedException()
        End Function
        Public Overrides Function GetNumberOfUsersOnline() As Integer
            Throw New NotSupportedException()
        End Function
        Public Overrides Function FindUsersByName(usernameToMatch As String, pageIndex As Integer, pageSize As Integer, ByRef totalRecords As Integer) As MembershipUserCollection
            Throw New NotSupportedException()
        End Function
        Public Overrides Function FindUsersByEmail(emailToMatch As String, pageIndex As Integer, pageSize As Integer, ByRef totalRecords As Integer) As MembershipUserCollection
            Throw New NotSupportedException()
        End Function
    End Class

    Public Class RoleProviderStandIn
        Inherits RoleProvider
        Private mCs As String

        Public Overrides Sub Initialize(ByVal name As String, ByVal config As NameValueCollection)
            mCs = Db.Connect(config)
            MyBase.Initialize(name, New NameValueCollection())
        End Sub

        Public Overrides Property ApplicationName As String = "/"

        Public Overrides Sub AddUsersToRoles(ByVal usernames As String(), ByVal roleNames As String())
            For Each u As String In usernames
                For Each r As String In roleNames
                    Db.Scalar(mCs, "INSERT INTO aspnet_UsersInRoles (UserId, RoleId) SELECT u.UserId, r.RoleId FROM aspnet_Users u, aspnet_Roles r WHERE u.UserName = @p0 AND r.RoleName = @p1", u, r)
                Next
            Next
        End Sub

        Public Overrides Function RoleExists(ByVal roleName As String) As Boolean
            Return Db.Scalar(mCs, "SELECT COUNT(*) FROM aspnet_Roles WHERE RoleName = @p0", roleName) > 0
        End Function

        Public Overrides Function IsUserInRole(ByVal username As String, ByVal roleName As String) As Boolean
            Return Db.Scalar(mCs, "SELECT COUNT(*) FROM aspnet_UsersInRoles ur INNER JOIN aspnet_Users u ON u.UserId = ur.UserId INNER JOIN aspnet_Roles r ON r.RoleId = ur.RoleId WHERE u.UserName = @p0 AND r.RoleName = @p1",
                             username, roleName) > 0
        End Function

        Public Overrides Function GetRolesForUser(ByVal username As String) As String()
            Return Db.Column(mCs, "SELECT r.RoleName FROM aspnet_UsersInRoles ur INNER JOIN aspnet_Users u ON u.UserId = ur.UserId INNER JOIN aspnet_Roles r ON r.RoleId = ur.RoleId WHERE u.UserName = @p0", username)
        End Function

        Public Overrides Function GetAllRoles() As String()
            Return Db.Column(mCs, "SELECT RoleName FROM aspnet_Roles")
        End Function

        ' Not called by the library or its host.
        Public Overrides Sub CreateRole(roleName As String)
            Throw New NotSupportedException()
        End Sub
        Public Overrides Function DeleteRole(roleName As String, throwOnPopulatedRole As Boolean) As Boolean
            Throw New NotSupportedException()
        End Function
        Public Overrides Sub RemoveUsersFromRoles(usernames As String(), roleNames As String())
            Throw New NotSupportedException()
        End Sub
        Public Overrides Function GetUsersInRole(roleName As String) As String()
            Throw New NotSupportedException()
        End Function
        Public Overrides Function FindUsersInRole(roleName As String, usernameToMatch As String) As String()
            Throw New NotSupportedException()
        End Function
    End Class

End Namespace
