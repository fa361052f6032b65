Imports System.Net


''' <summary>
''' Holds one process-wide cache of licence keys, licensed products, web users and role names, all
''' in Shared fields. Load clears the four collections and refills them from the database. Keys and
''' Products reload on first access while isLoaded is False. Users and AvailableRoles return
''' whatever is cached. DeleteUser and a successful CreatememberShip clear isLoaded, so the next
''' Keys or Products read reloads.
''' </summary>
Public Class LicenseManager
    ''' <summary>
    ''' A 36-character alphabet. GetColValues maps each key character to its 1-based index here and
    ''' back, so decoded keys depend on the exact order of this string.
    ''' </summary>
    Private Shared ENC_ASP_CHARS As String = "MSJI75OCXVDN4F2A3EQUBZHL8PRYWKTG9106"
    ''' <summary>
    ''' Read through IsAOTrial. When True, AvailableProducts returns every product, GetAllRoles
    ''' drops its product filter, and HasProductForRole passes every code.
    ''' </summary>
    Private Shared mIsAOTrial As Boolean

    ''' <summary>
    ''' Set by the instance constructor that takes a helper. It is shared, so the last such
    ''' constructor call decides which helper GetTrialCode passes to AddKey.
    ''' </summary>
    Private Shared mSqlHelper As ISQLHelper

    ''' <summary>
    ''' Keyed by the full key string, as the Contains(key) and Remove(key) calls show.
    ''' </summary>
    Private Shared mKeys As New LicenseKeys
    ''' <summary>
    ''' Keyed by the product code as a string, for example "19".
    ''' </summary>
    Private Shared mProducts As New LicensedProducts
    Private Shared mUsers As New WebUsers
    Private Shared mRoles As New ProductCodeRoles

    ''' <summary>
    ''' Set True only after LoadLicensedProducts completes. It is set before Load has fetched users
    ''' and roles.
    ''' </summary>
    Private Shared isLoaded As Boolean


    Public Shared ReadOnly Property Keys() As LicenseKeys
        Get
            If Not isLoaded Then
                Load()
            End If
            Return mKeys
        End Get
    End Property

    ''' <summary>
    ''' Never triggers Load; it is empty until Load or AddUser has run.
    ''' </summary>
    Public Shared ReadOnly Property Users() As WebUsers
        Get
            Return mUsers
        End Get
    End Property

    Public Shared ReadOnly Property AvailableRoles() As ProductCodeRoles
        Get
            Return mRoles
        End Get
    End Property

    Public Shared ReadOnly Property Products() As LicensedProducts
        Get
            If Not isLoaded Then
                Load()
            End If
            Return mProducts
        End Get
    End Property

    ''' <summary>
    ''' Does not trigger Load, so GetAllRoles can call it while Load is still running. A product is
    ''' kept when it is not over its licence. For example, 10 licensed and 10 active is kept, but 10
    ''' licensed and 11 active is dropped unless it is a trial.
    ''' </summary>
    Public Shared ReadOnly Property AvailableProducts() As LicensedProducts
        Get
            Dim lp As New LicensedProducts

            For Each p As LicensedProduct In mProducts
                If p.LicensedUsers >= p.ActiveUsers OrElse p.IsTrial OrElse
                   IsAOTrial Then
                    lp.Add(p)
                End If
            Next
            Return lp
        End Get
    End Property

    ''' <summary>
    ''' GetColValues yields three fields: a 4-character MMYY value, a 2-digit user count and a
    ''' 2-digit product code. Non-numeric fields make CInt throw.
    ''' </summary>
    Private Shared Function loadKey(ByVal value As String) As LicenseKey
        Dim lk As New LicenseKey
        Dim ar(2) As String
        Dim iYear As Integer
        Dim iMonth As Integer

        ar = GetColValues(value)

        ' With only two year digits, the year always falls in 2000 to 2099.
        iYear = 2000 + CInt(Mid(ar(0), 3, 2))
        iMonth = CInt(Left(ar(0), 2))

        With lk
            ' RegDate is the first day of the month after the encoded month, so a December value
            ' rolls into January of the next year.
            .RegDate = (New Date(iYear, iMonth, 1)).AddMonths(1).Date
            .Users = CInt(ar(1))
            .ProductCode = CInt(ar(2))
            .Key = value
        End With

        Return lk

    End Function

    ''' <summary>
    ''' Runs in two passes: first it keeps every unexpired, distinct key from the table, then it
    ''' sums the user counts of those keys per product.
    ''' </summary>
    Private Shared Sub LoadLicensedProducts(Optional ByVal sqlHelper As ISQLHelper = Nothing)

        Dim sqlHelp As ISQLHelper
        Dim sql As String
        Dim dt As DataTable
        Dim rStart As Integer


        ' CloseConnection in Finally also runs on a helper passed in by Load, which then goes on
        ' to use it for users and roles.
        sqlHelp = If(sqlHelper IsNot Nothing, sqlHelper, New SQLHelper)
        sql = "USE NCKEYS; SELECT * FROM NCKeys ORDER BY ProdCode"
        Try
            dt = sqlHelp.GetDataSet(sql, Nothing, Nothing, Nothing, False).Tables(0)
            Dim lk As LicenseKey
            For Each RowDt As DataRow In dt.Rows
                lk = loadKey(Trim(RowDt.Item(0).ToString))
                ' Counts whole days from now to ExpDate. A key must have at least one day left
                ' (rStart > 0) to be kept.
                rStart = CInt(DateDiff(DateInterval.Day, Date.Now, lk.ExpDate))
                ' Repeated key rows are skipped, because adding an existing key to the keyed
                ' collection would throw.
                If rStart > 0 AndAlso Not mKeys.Contains(Trim(RowDt.Item(0).ToString)) Then
                    mKeys.Add(lk)
                End If
            Next

            Dim lp As LicensedProduct
            For Each k As LicenseKey In mKeys
                If mProducts.Contains(k.ProductCode.ToString) Then
                    lp = mProducts(k.ProductCode.ToString)
                Else
                    lp = New LicensedProduct
                    lp.ProductCode = k.ProductCode
                    mProducts.Add(lp)
                End If
                ' Each key only adds users to its product, so a product with two keys of 5 and 10
                ' ends with 15.
                lp.LicensedUsers += k.Users

                ' A running total of zero marks the product as a trial capped at 5 users. For
                ' example, a single key with user field "00" gives IsTrial True and LicensedUsers
                ' 5.
                If lp.LicensedUsers = 0 Then
                    'Trial user accounts are limited to 5
                    lp.IsTrial = True
                    lp.LicensedUsers = 5
                ElseIf lp.ProductCode = 19 And mProducts.Contains(CStr(17)) Then
                    lp.LicensedUsers = mProducts(CStr(17)).LicensedUsers
                End If
            Next

            ' Product 17 is dropped only after its count has been copied. As a result it never
            ' appears in Products, and HasProduct(17) returns False.
            If mProducts.Contains(CStr(17)) Then mProducts.Remove(CStr(17))

            isLoaded = True

        Catch ex As Exception

            ' Rethrown with its stack intact. isLoaded stays False and the collections keep
            ' whatever was added before the failure.
            Throw

        Finally
            sqlHelp.CloseConnection()
        End Try

    End Sub

    ''' <summary>
    ''' Caches the name if new, then recounts active users in update mode. That mode zeroes each
    ''' product's ActiveUsers before re-reading and skips reloading the user list.
    ''' </summary>
    Public Shared Sub AddUser(ByVal UserName As String)
        Dim sqlHelp As New SQLHelper

        Try
            Dim wu As New WebUser
            wu.UserName = UserName
            If Not mUsers.Contains(wu.UserName) Then
                mUsers.Add(wu)
            End If
            GetActiveUsers(sqlHelp, True)
        Catch ex As Exception
            Throw
        Finally
            sqlHelp.CloseConnection()
        End Try
    End Sub

    ''' <summary>
    ''' The key is decoded before anything else, so a malformed key throws before any database work.
    ''' Load then refreshes the caches, and the expiry and duplicate checks run against that fresh
    ''' data.
    ''' </summary>
    Private Shared Function AddKey(ByVal key As String, Optional ByVal sqlHelper As ISQLHelper = Nothing) As Boolean

        Dim lk As LicenseKey = loadKey(key)
        Dim rStart As Integer = CInt(DateDiff(DateInterval.Day, Date.Now, lk.ExpDate))
        Dim sql As String

        Load(sqlHelper)

        ' Only a negative day count is rejected here, so a key with zero days left passes this
        ' check.
        If rStart < 0 Then Throw New Exception("Expired Key! Please renew your maintenance")
        If mKeys.Contains(key) Then Throw New Exception("Duplicate Key!")

        Dim sqlHelp As ISQLHelper = If(sqlHelper IsNot Nothing, sqlHelper, New SQLHelper)

        Try

            ' The key text is quoted through FixField, while ProductCode is an Integer appended as
            ' digits.
            sql = " USE NCKEYS; INSERT INTO NCKeys (LicKey,ProdCode)  " & _
                          "VALUES(" & FixField(lk.Key.ToString, NCDataTypes.NCFieldType.ncString) & ", " & _
                          lk.ProductCode & ")"

            sqlHelp.ExecNonQuery(sql, Nothing, Nothing, Nothing)

        Catch ex As Exception

            Throw

        Finally
            sqlHelp.CloseConnection()
        End Try

        ' Reached only when the insert succeeded, because the Catch rethrows. Unlike
        ' LoadLicensedProducts, this path applies neither the trial rule nor the product 17/19
        ' rule; those take effect on the next Load.
        mKeys.Add(lk)

        Dim lp As LicensedProduct
        If mProducts.Contains(CStr(lk.ProductCode)) Then
            lp = mProducts(lk.ProductCode.ToString)
        Else
            'Should create a new Product object
            'Add Licensed Product and user to it
            lp = New LicensedProduct
            lp.ProductCode = lk.ProductCode
            mProducts.Add(lp)
        End If
        lp.LicensedUsers += lk.Users

        Return True

    End Function

    ''' <summary>
    ''' Always reloads, whatever isLoaded says. The order matters: products must exist before
    ''' GetActiveUsers attaches counts to them, and GetAllRoles filters on AvailableProducts, which
    ''' needs those counts.
    ''' </summary>
    Public Shared Sub Load(Optional ByVal sqlHelper As ISQLHelper = Nothing)

        Dim sqlHelp As ISQLHelper
        sqlHelp = If(sqlHelper IsNot Nothing, sqlHelper, New SQLHelper)

        mKeys.Clear()
        mProducts.Clear()
        mUsers.Clear()
        mRoles.Clear()


        LoadLicensedProducts(sqlHelp)
        GetActiveUsers(sqlHelp)
        GetAllRoles(sqlHelp)

    End Sub

    ''' <summary>
    ''' The role query sits inside an existence test for refRoleProductCode. If that table is
    ''' missing, the batch returns no result set and no roles are added.
    ''' </summary>
    Private Shared Sub GetAllRoles(ByVal db As ISQLHelper)

        Dim sql As String = " IF (EXISTS (SELECT *  FROM INFORMATION_SCHEMA.TABLES " + _
                           " WHERE TABLE_SCHEMA = 'dbo' " + _
                           " AND  TABLE_NAME = 'refRoleProductCode')) " + _
                           "BEGIN " + _
                           " {0} " + _
                           " END "

        Dim ds As DataSet
        Dim r As DataRow
        Dim aLicenseProduct As LicensedProduct

        Dim localSQL As String = " SELECT DISTINCT aspnet_Roles.RoleName " + _
                            "FROM  refRoleProductCode INNER JOIN aspnet_Roles " + _
                            "ON refRoleProductCode.roleId = aspnet_Roles.RoleId "

        If Not IsAOTrial Then
            Dim aLicenseProducts As LicensedProducts = AvailableProducts
            Dim any As Boolean = False

            ' For products 19 and 20, this builds " IN (19, 20, ", and the trailing ", " is
            ' trimmed below before ")" closes it.
            Dim where As String = " Where refRoleProductCode.productcode IN ("
            For Each aLicenseProduct In aLicenseProducts
                where &= aLicenseProduct.ProductCode & ", "
                any = True
            Next

            If any Then
                where = Mid(where, 1, where.Length - 2)
                where &= ")"
                localSQL &= where
            Else
                ' An empty IN () list would be invalid SQL, so code 0 is used as the filter
                ' instead.
                where = " Where refRoleProductCode.productcode = 0"
                localSQL &= where
            End If
        End If
        sql = String.Format(sql, localSQL)

        ds = db.GetDataSet(sql, Nothing, Nothing, Nothing, False)
        If DsTableHasRows(ds, 0) Then

            ' The Contains check is what stops repeats, since Add on the role-keyed collection
            ' throws on an existing name.
            For Each r In ds.Tables(0).Rows.Cast(Of DataRow).Distinct
                If Not mRoles.Contains(CStr(r.Item(0))) Then
                    mRoles.Add(CStr(r.Item(0)))
                End If
            Next

        End If

    End Sub

    ''' <summary>
    ''' Touches neither mUsers nor the database here. Clearing isLoaded makes the next Keys or
    ''' Products read reload everything.
    ''' </summary>
    Public Shared Function DeleteUser(ByVal username As String) As Boolean
        isLoaded = False
        Return App.RemoveUserFromSessions(username)
    End Function

    Public Shared Function DeleteKey(ByVal key As String) As Boolean
        ' Item throws if the key is not cached, before any database call is made.
        Dim lk As LicenseKey = mKeys.Item(key)
        Dim sqlHelp As New SQLHelper
        Dim sql As String

        Try
            sql = "USE NCKEYS; DELETE NCKeys WHERE LicKey=" & _
                                    FixField(lk.Key.ToString, NCDataTypes.NCFieldType.ncString)

            sqlHelp.ExecNonQuery(sql)
            mKeys.Remove(key)

        Catch ex As Exception

            Throw

        Finally
            sqlHelp.CloseConnection()
        End Try

        Dim lp As LicensedProduct
        ' The product's licensed total drops by this key's users. For example, 15 minus a 10-user
        ' key leaves 5.
        If mProducts.Contains(CStr(lk.ProductCode)) Then
            lp = mProducts(lk.ProductCode.ToString)
            lp.LicensedUsers -= lk.Users
        End If

        ' Codes are collected first and removed afterwards, because removing from mProducts inside
        ' its own For Each would break the enumeration.
        Dim pList As ArrayList = New ArrayList()
        For Each p As LicensedProduct In mProducts
            Dim any As Boolean = False
            For Each k As LicenseKey In mKeys
                If p.ProductCode = k.ProductCode Then
                    any = True
                    Exit For
                End If
            Next
            If Not any Then
                pList.Add(p.ProductCode.ToString)
            End If
        Next

        For i As Integer = 0 To pList.Count - 1
            mProducts.Remove(pList(i).ToString)
        Next

        Return True
    End Function

    ''' <summary>
    ''' The last two characters give a count N. Each of the first 2N characters maps to its alphabet
    ''' index minus three times its position, wrapped to 1..36. For example, index 5 at position 2
    ''' gives 5 − 6 = −1, which becomes 35. The two halves must decode identically, or error 517 is
    ''' thrown.
    ''' </summary>
    Private Shared Function GetColValues(ByVal Value As String) As String()
        Dim Char4 As Long, strOut As String
        Dim i As Long, strIn As String
        Dim pos As Long
        Dim ac(2) As String ' Array assegnato alle colonne
        strOut = ""
        Char4 = CLng(Right(Value, 2))
        strIn = Left(Value, Len(Value) - 2)
        For i = 1 To Char4 * 2
            pos = (InStr(ENC_ASP_CHARS, Mid(strIn, CInt(i), 1)) - i * 3) Mod 36
            ' VB Mod keeps the sign of the dividend, so negative results need 36 added to land in
            ' 1..36.
            If pos <= 0 Then pos = pos + 36
            strOut = strOut & Mid(ENC_ASP_CHARS, CInt(pos), 1)
        Next
        If Left(strOut, CInt(Char4)) <> Right(strOut, CInt(Char4)) Then
            Throw New Exception(GetErrorTextFromResource(517))
        End If
        ' The first four decoded characters are discarded, and the fields take the next eight. N
        ' below 12 leaves fields short or empty, and loadKey's CInt then throws.
        strOut = Mid(Left(strOut, CInt(Char4)), 5)
        ac(0) = Left(strOut, 4)
        ac(1) = Mid(strOut, 5, 2)
        ac(2) = Mid(strOut, 7, 2)
        Return ac
    End Function

    ''' <summary>
    ''' Counts distinct users per product code through their roles, leaving out the customer and
    ''' salesrep roles. Only non-update calls also load every membership user name.
    ''' </summary>
    Private Shared Sub GetActiveUsers(ByVal db As ISQLHelper, Optional ByVal update As Boolean = False)

        Dim sql As String = " IF (EXISTS (SELECT *  FROM INFORMATION_SCHEMA.TABLES " + _
                            " WHERE TABLE_SCHEMA = 'dbo' " + _
                            " AND  TABLE_NAME = 'aspnet_Users')) " + _
                            "BEGIN " + _
                            " SELECT  refRoleProductCode.productcode, COUNT(DISTINCT aspnet_Users.UserId) " + _
                            "FROM " & vbTab & "aspnet_Users INNER JOIN  aspnet_UsersInRoles ON aspnet_Users.UserId = aspnet_UsersInRoles.UserId " & _
                            "INNER JOIN refRoleProductCode ON aspnet_UsersInRoles.RoleId = refRoleProductCode.roleId " & _
                            "WHERE aspnet_UsersInRoles.RoleId NOT IN (SELECT RoleId " & _
                            "FROM  aspnet_Roles WHERE RoleName IN (N'customer', N'salesrep')) " & _
                            "GROUP BY refRoleProductCode.productcode " & _
                            "END "


        If update Then
            For Each p As LicensedProduct In mProducts
                ' Zeroing first means a product missing from the result, because it now has no
                ' users, ends at 0 rather than its old count.
                p.ActiveUsers = 0
            Next
        End If

        Dim ds As DataSet = db.GetDataSet(sql, Nothing, Nothing, Nothing, False)

        ' If aspnet_Users is missing, the guarded batch returns no table, and both counts and user
        ' names stay as they are.
        If ds.Tables.Count <= 0 Then Exit Sub
        Dim dt As DataTable = ds.Tables(0)

        For Each RowDt As DataRow In dt.Rows
            ' Codes with no cached product, such as the removed 17, are ignored.
            If mProducts.Contains(RowDt.Item(0).ToString) Then
                mProducts(RowDt.Item(0).ToString).ActiveUsers = CInt(RowDt.Item(1))
            End If
        Next

        If Not update Then
            dt = db.GetDataSet(" SELECT aspnet_Users.UserName FROM  aspnet_Users INNER JOIN " + _
                            "aspnet_Membership ON aspnet_Users.UserId = aspnet_Membership.UserId", Nothing, Nothing, Nothing, False).Tables(0)

            For Each RowDt As DataRow In dt.Rows
                If Not mUsers.Contains(RowDt.Item(0).ToString) Then
                    Dim wu As New WebUser
                    wu.UserName = RowDt.Item(0).ToString
                    mUsers.Add(wu)
                End If
            Next

        End If

    End Sub

    Public Shared ReadOnly Property IsAOTrial() As Boolean
        Get
            Return mIsAOTrial
        End Get
    End Property

    ''' <summary>
    ''' Calls Load first so that licence counts are current before the check. strStatus is written
    ''' only on failure.
    ''' </summary>
    Public Shared Function CreatememberShip(ByVal UserId As String, ByVal Password As String, ByVal Email As String, ByVal Question As String, _
                                            ByVal Answer As String, ByVal strRoles As String(), ByVal strSelected As String, ByRef strStatus As String, ByVal strDropDownSelection As Integer) As Boolean

        Load()
        Dim strRoleNames As String
        Dim I As Integer

        If strRoles.Length = 1 Then
            ' Names are upper-cased and single quotes are doubled so that they can sit inside the
            ' SQL IN list. For example, {"Admin","Sales"} becomes ", 'ADMIN', 'SALES'", and Mid
            ' then drops the leading comma. An empty array gives "''".
            strRoleNames = "'" & Replace(UCase(strRoles(0)), "'", "''") & "'"
        Else
            strRoleNames = ""
            For I = 0 To strRoles.Length - 1
                strRoleNames = strRoleNames & ", " & "'" & Replace(UCase(strRoles(I)), "'", "''") & "'"
            Next
            If strRoleNames <> "" Then
                strRoleNames = Mid(strRoleNames, 2)
            Else
                strRoleNames = "''"
            End If
        End If

        If HasProductForRole(strRoleNames) Then
            Dim newUser As System.Web.Security.MembershipUser
            Dim newUserStatus As System.Web.Security.MembershipCreateStatus

            newUser = System.Web.Security.Membership.CreateUser(UserId, Password, Email, _
                Question, Answer, True, newUserStatus)

            If newUserStatus = System.Web.Security.MembershipCreateStatus.DuplicateUserName Then
                strStatus = "UserId already exists."
                Return False
            ElseIf newUserStatus <> System.Web.Security.MembershipCreateStatus.Success Then
                strStatus = "Error Adding User: " & newUserStatus.ToString
                Return False
            Else
                ' Only "Others" grants every role in strRoles. Every other branch adds the user
                ' just to the role named by strSelected, and strRoles then served only the licence
                ' check.
                If strSelected = "Others" Then
                    System.Web.Security.Roles.AddUserToRoles(newUser.UserName, strRoles)
                ElseIf strSelected = "SalesRep" Then
                    System.Web.Security.Roles.AddUserToRole(newUser.UserName, strSelected)
                    App.AddRepUserId(strDropDownSelection, Email)
                Else
                    System.Web.Security.Roles.AddUserToRole(newUser.UserName, strSelected)
                    App.AddWebUserID(strDropDownSelection, Email, strSelected)
                End If
                isLoaded = False
                Return True
            End If
        Else
            strStatus = "License limitation! Could not add user."
            Return False
        End If
    End Function

    ''' <summary>
    ''' Expects strRoleNames already quoted and upper-cased, as CreatememberShip builds it, because
    ''' it is placed inside IN (...) as is. Returns True only if every product code found passes.
    ''' The first failing code stops the loop, and no rows give False.
    ''' </summary>
    Public Shared Function HasProductForRole(ByVal strRoleNames As String) As Boolean
        Dim sqlHelp As New SQLHelper
        Dim row As DataRow
        Dim iProductCode As Integer
        Dim ds As DataSet

        Try
            Dim sql As String = " Select refRoleProductCode.productcode " &
                                        "FROM refRoleProductCode INNER JOIN aspnet_Roles" & vbTab &
                                        "ON refRoleProductCode.roleId = aspnet_Roles.RoleId WHERE UPPER(aspnet_Roles.RoleName) IN (" & strRoleNames & ")"

            ds = sqlHelp.GetDataSet(sql, Nothing, Nothing, Nothing, True)

            If DsTableHasRows(ds, 0) Then
                For Each row In ds.Tables(0).Rows
                    iProductCode = CInt(row(0))

                    If mProducts.Contains(iProductCode) Then

                        ' Needs LicensedUsers strictly above ActiveUsers, meaning room for one
                        ' more user, which is stricter than the >= used by AvailableProducts. The
                        ' customer, salesrep and vendor roles bypass the count.
                        If mProducts(iProductCode.ToString).LicensedUsers > mProducts(iProductCode.ToString).ActiveUsers Or
                            mProducts(iProductCode.ToString).IsTrial Or
                            IsAOTrial Or
                            InStr(strRoleNames, "CUSTOMER") > 0 Or
                            InStr(strRoleNames, "SALESREP") Or
                            InStr(strRoleNames, "VENDOR") > 0 Then

                            HasProductForRole = True

                        Else
                            HasProductForRole = False
                            Exit For
                        End If

                    ElseIf iProductCode = 20 And IsAOTrial Then
                        HasProductForRole = True
                    Else
                        HasProductForRole = False
                        Exit For
                    End If

                Next
            Else
                HasProductForRole = False
            End If
            Return HasProductForRole

        Catch ex As Exception
            Throw
        Finally
            sqlHelp.CloseConnection()
        End Try
    End Function


    Public Shared Function HasProduct(ByVal iProductCode As Integer, Optional ByVal sqlHelper As ISQLHelper = Nothing) As Boolean

        Dim sqlHelp As ISQLHelper
        sqlHelp = If(sqlHelper IsNot Nothing, sqlHelper, New SQLHelper)

        Load(sqlHelp)

        If mProducts.Contains(iProductCode) Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Requests a trial key from a SOAP service and stores it through AddKey. Every failure throws
    ''' rather than returning False.
    ''' </summary>
    Public Function GetTrialCode(ByVal sTrialID As Long, Optional ByVal productCode As NC_ProductCode = NC_ProductCode.NC_Product_AOWEB) As Boolean

        Dim xmlRet As New Xml.XmlDocument
        Dim prdRes As String
        Dim xmlRes As Xml.XmlNode
        Dim strReq, strUrl, strKey As String
        Dim AccessDate As Date

        ' The URL comes from the LicenceServiceUrl app setting, with a built-in fallback when that
        ' setting is absent.
        strUrl = If(System.Configuration.ConfigurationManager.AppSettings("LicenceServiceUrl"), "http://www.licensing.example/NCGen/Service.asmx")

        strReq = "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf
        strReq = strReq & "<soap:Envelope xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" " & _
        "xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/"">" & vbCrLf
        strReq = strReq & vbTab & "<soap:Body>" & vbCrLf

        strReq = strReq & vbTab & vbTab & "<GetTrialActivationCode xmlns=""http://www.licensing.example/ncgen/"">" & vbCrLf
        strReq = strReq & vbTab & vbTab & vbTab & "<TrialID>" & sTrialID & "</TrialID>" & vbCrLf
        strReq = strReq & vbTab & vbTab & vbTab & "<ProductCode>" & CInt(productCode) & "</ProductCode>" & vbCrLf
        strReq = strReq & vbTab & vbTab & vbTab & "<NodeName>" & Dns.GetHostName & "</NodeName>" & vbCrLf
        strReq = strReq & vbTab & vbTab & "</GetTrialActivationCode>" & vbCrLf

        strReq = strReq & vbTab & "</soap:Body>" & vbCrLf
        strReq = strReq & "</soap:Envelope>" & vbCrLf

        prdRes = PostReq(strUrl, strReq, "text/xml; charset=utf-8", "http://www.licensing.example/ncgen/GetTrialActivationCode")

        If prdRes = "" Then
            Throw New Exception(ErrorToString(517) & " LicenseManager:GetTrialCode - System date is incorrect.")
        End If

        ' With no resolver, LoadXml does not fetch external DTDs or entities named in the
        ' response.
        xmlRet.XmlResolver = Nothing
        xmlRet.LoadXml(prdRes)

        ' The node is found by fixed positions: the second document node is taken as the envelope,
        ' then body, response and result. Within the result, child 1 holds the key, child 2 the
        ' status and child 3 the server date.
        xmlRes = xmlRet.ChildNodes(1).ChildNodes(0).ChildNodes(0).ChildNodes(0)

        If xmlRes.ChildNodes(2).InnerText <> "OK" Then
            Throw New Exception(GetErrorTextFromResource(592) & " LicenseManager:GetTrialCode - " & xmlRes.ChildNodes(2).InnerText)
        End If

        strKey = xmlRes.ChildNodes(1).InnerText

        AccessDate = ParseServerDate(xmlRes.ChildNodes(3).InnerText)

        ' DateDiff "d" counts day boundaries, so a difference of one day passes and two days fail.
        If Math.Abs(DateDiff("d", Now(), AccessDate)) > 1 Then
            Throw New Exception(GetErrorTextFromResource(517) & " LicenseManager:GetTrialCode - System date is incorrect.")
        Else
            ' mSqlHelper is Nothing unless the helper-taking constructor ran, in which case AddKey
            ' creates its own helper.
            AddKey(strKey, mSqlHelper)
            Return True
        End If

    End Function

    ''' <summary>
    ''' Reads year from characters 1 to 4, month from 6 to 7 and day from 9 to 10, as in yyyy-MM-dd.
    ''' Any trailing text is ignored.
    ''' </summary>
    Private Function ParseServerDate(ByVal str As String) As Date
        Dim iYear, iMonth, iDay As Integer
        iYear = CInt(Left(str, 4))
        iMonth = CInt(Mid(str, 6, 2))
        iDay = CInt(Mid(str, 9, 2))

        Return DateSerial(iYear, iMonth, iDay)
    End Function

    ''' <summary>
    ''' These values match the literal codes 17, 19 and 20 used above. GetTrialCode defaults to 19.
    ''' </summary>
    <Serializable()> Public Enum NC_ProductCode
        NC_Product_AO = 17
        NC_Product_AOWEB = 19
        NC_Product_AOMWEB = 20
        NC_Product_AOeCommerceIntegrator = 23
    End Enum

    ''' <summary>
    ''' Passes no helper, so AddKey creates and closes its own.
    ''' </summary>
    Public Function AddLicense(ByVal sKey As String) As Boolean
        Return AddKey(sKey)
    End Function

    Public Sub New()

    End Sub

    Public Sub New(ByVal sqlHelper As ISQLHelper)
        ' Writes a Shared field, so this setting affects every instance.
        mSqlHelper = sqlHelper
    End Sub


End Class
