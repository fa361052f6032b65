' Reads and writes categories and their item links through SQLHelper. Read methods run a query,
' walk the data reader and copy each row into a Category, CategoryItem or Hierarchical object with
' PopulateObjectFromDataReader, then close the connection. SaveCategory checks that a name is
' unique among its siblings before calling SaveObject. SaveCategoryItems and DeleteCategory begin
' a transaction on SQLHelper's connection, set HasTransaction, then commit or roll back before
' closing. The hierarchical list also feeds an indented drop-down.
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient

Public Class CategoryManager
	
    Public Shared Function GetCategoryID(ByVal categoryName As String) As Integer
        Using db As New SQLHelper
            Dim CategoryId As Integer
            Dim sql As String
            sql = "Select categoryId from category where Name = @Name"
            Dim o As Object = db.ExecScalar(sql, New Dictionary(Of String, Object) From {{"@Name", categoryName}})
            ' Assigning Nothing to an Integer gives 0, so callers get 0 when the name matches no
            ' row or the value does not parse.
            If Not Integer.TryParse(o, CategoryId) Then CategoryId = Nothing
            Return CategoryId
        End Using
    End Function
    Public Shared Function GetCategory(ByVal categoryId As Integer) As Category
        Dim data As New Category
        Using db As New SQLHelper
            Dim sql As String = " select * from category where categoryId = " & categoryId

            Dim dr As SqlDataReader = db.GetDataReader(sql, Nothing)
            ' Every row fills the same object, so the last row wins. With no rows, a default
            ' Category comes back with id 0 and IsActive True.
            While dr.Read
                PopulateObjectFromDataReader(data, dr)
            End While
        End Using
        Return data
    End Function
    Public Function GetCategoryList(ByVal activeStatus As NCDataTypes.NC_ActiveStatus) As List(Of Category)

        Dim db As SQLHelper = Nothing
        Dim lst As New List(Of Category)
        Try
            db = New SQLHelper

            Dim sql As String = " select * from category "
            If activeStatus <> NCDataTypes.NC_ActiveStatus.Both Then
                ' Math.Abs makes the enum value non-negative before it is appended as the IsActive
                ' filter. Both adds no filter and returns every row.
                sql &= "where IsActive=" & Math.Abs(activeStatus)
            End If
            Dim dr As SqlDataReader = db.GetDataReader(sql, Nothing)
            While dr.Read
                Dim data As New Category
                PopulateObjectFromDataReader(data, dr)
                lst.Add(data)
            End While
        Catch ex As Exception
            ' The exception is rethrown unchanged. Finally still closes the connection, but only
            ' if the SQLHelper constructor succeeded.
            Throw
        Finally
            If Not db Is Nothing Then
                db.CloseConnection()
            End If
        End Try
        Return lst
    End Function
    Public Function GetCategoryItems(ByVal categoryId As Integer) As List(Of CategoryItem)
        Dim db As SQLHelper = Nothing
        Dim lst As New List(Of CategoryItem)
        Try
            db = New SQLHelper
            ' With CategoryIdString "CategoryId", the placeholder becomes @CategoryId, which
            ' matches the parameter below. The inner select narrows links to one category before
            ' the inner join, so links whose item has no inventory row are dropped. Results are
            ' sorted by item name.
            Dim sql As String = String.Format(
            " SELECT categoryitem.*, " &
            " iteminventory.fullname AS ItemName " &
            " FROM   " &
            "(SELECT * " &
            " FROM CategoryItem " &
            " WHERE  categoryid = @{0}" &
            ") categoryitem " &
            " INNER JOIN iteminventory  " &
            " ON nciteminventoryid = itemid " &
            " ORDER  BY iteminventory.fullname ",
           Category.CategoryIdString
         )
            Dim dr As SqlDataReader = db.GetDataReader(sql, New SqlParameter() {
               New SqlParameter(String.Format("@{0}", Category.CategoryIdString), categoryId)
                                                                             })
            While dr.Read
                Dim data As New CategoryItem
                PopulateObjectFromDataReader(data, dr)
                lst.Add(data)
            End While
        Catch ex As Exception
            Throw
        Finally
            If Not db Is Nothing Then
                db.CloseConnection()
            End If
        End Try
        Return lst
    End Function
    Public Function GetHierarchicalCategoryList(ByVal categoryId As Integer) As List(Of Hierarchical)
        Dim db As SQLHelper = Nothing
        Dim lst As New List(Of Hierarchical)
        Try
            db = New SQLHelper

            ' The query text comes from GetSQLforSubLevel. The drop-down reads SubLevel, Id,
            ' DisplayName and IsActive from each Hierarchical.
            Dim sql As String = GetSQLforSubLevel("Category", "CategoryId", "Name", "", True, False, categoryId)
            Dim dr As SqlDataReader = db.GetDataReader(sql, Nothing)
            While dr.Read
                Dim data As New Hierarchical
                PopulateObjectFromDataReader(data, dr)
                lst.Add(data)
            End While
        Catch ex As Exception
            Throw
        Finally
            If Not db Is Nothing Then
                db.CloseConnection()
            End If
        End Try
        Return lst
    End Function
    Public Function GetHierarchicalCategoryListForDropDown(ByVal categoryId As Integer) As List(Of System.Web.UI.WebControls.ListItem)
        Dim li As System.Web.UI.WebControls.ListItem
        Dim lst As New List(Of System.Web.UI.WebControls.ListItem)
        ' A placeholder with value 0 always heads the list, even when no categories come back.
        lst.Add(New System.Web.UI.WebControls.ListItem("--select--", 0))

        For Each c As Hierarchical In GetHierarchicalCategoryList(categoryId)
            If c.IsActive Then
                li = New System.Web.UI.WebControls.ListItem
                ' Indents by three spaces per SubLevel, so SubLevel 2 gives six. HtmlDecode turns
                ' each &nbsp; into a real non-breaking space, so the text does not show a literal
                ' "&nbsp;".
                li.Text = Web.HttpUtility.HtmlDecode(String.Concat(Enumerable.Repeat("&nbsp;", c.SubLevel * 3))) & c.DisplayName
                li.Value = c.Id
                lst.Add(li)
            End If
        Next
        Return lst
    End Function
    Public Function SaveCategory(ByVal cat As Category) As Integer
        Dim mCategoryId As Integer = 0
        Dim db As SQLHelper = Nothing
        ' db is created before Try, so Finally can close it without a null check.
        db = New SQLHelper
        Try

        ' A duplicate sibling name raises an exception before anything is written.
        If Not CheckIsUnique(db, cat.CategoryId, cat.Name, cat.ParentId) Then
            Throw New Exception(cat.Name & " is already used.")
        End If

        Dim lst As New List(Of String)
        lst.Add("DateTimeCreated")
        lst.Add("UserCreated")

        ' SaveObject's return value becomes this method's result.
        mCategoryId = SaveObject(db, cat, "Category", "CategoryId", Nothing, Nothing, lst)
        Finally
            db.CloseConnection()
        End Try

        Return mCategoryId
    End Function

    Private Function CheckIsUnique(ByVal db As SQLHelper, ByVal catId As Integer, ByVal name As String, ByVal parentId As Integer) As Boolean
        ' Counts other categories with the same name under the same parent, treating a null parent
        ' as 0. The categoryid filter stops a record from clashing with itself on update. Example:
        ' saving id 12 under parent 5 ignores row 12 and counts any other row named the same under
        ' parent 5.
        Dim strSql As String = " SELECT count(*) " _
                             & " FROM Category " _
                             & "Where name = @Name" _
                             & " and isnull(parentid,0)=" & parentId _
                             & " and  categoryid <> " & catId
        Try
            ' A Nothing name is sent as DBNull.
            Dim ob As Object = db.ExecScalar(strSql, Nothing, Nothing, New SqlParameter() {New SqlParameter("@Name", If(CObj(name), DBNull.Value))})
            ' A count of 0 converts to False and the method returns True. Any positive count
            ' returns False.
            Return Not Convert.ToBoolean(ob)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function SaveCategoryItems(ByVal list As List(Of CategoryItem)) As Boolean
        Dim db As SQLHelper = Nothing
        Dim objConn As SqlConnection = Nothing
        Dim transaction As SqlTransaction = Nothing
        Try
            Dim lst As New List(Of String)
            lst.Add("ItemName")

            db = New SQLHelper
            objConn = db.Connection
            ' All deletes and saves share this transaction, so one failure rolls back the whole
            ' batch and the exception is rethrown.
            transaction = objConn.BeginTransaction
            ' HasTransaction enables the commit and rollback branches. Finally resets it before
            ' HandleCloseConnection.
            db.HasTransaction = True
            Try
                For Each ci As CategoryItem In list
                    If (ci.CategoryItemId <> 0) And (ci.CategoryId = 0) Then
                        DeleteObject(db, ci.CategoryItemId, "CategoryItem", "CategoryItemId", objConn, transaction)
                    Else
                        SaveObject(db, ci, "CategoryItem", "CategoryItemId", Nothing, Nothing, lst, objConn, transaction)
                    End If
                Next
                If db.HasTransaction Then transaction.Commit()
                Return True
            Catch ex As Exception
                If db.HasTransaction Then transaction.Rollback()
                Throw ex
            End Try
        Finally
            db.HasTransaction = False
            HandleCloseConnection(db)
        End Try
    End Function

    Public Function DeleteCategory(ByVal categoryId As Integer) As Boolean
        Dim db As SQLHelper = Nothing
        Dim objConn As SqlConnection = Nothing
        Dim transaction As SqlTransaction = Nothing
        Try
            db = New SQLHelper
            objConn = db.Connection
            transaction = objConn.BeginTransaction
            db.HasTransaction = True
            ' The category row is deleted first, then its children are detached by nulling their
            ' ParentId. Both steps are in one transaction, so they happen together or not at all.
            DeleteObject(db, categoryId, "Category", "CategoryId", objConn, transaction)
            db.ExecNonQuery("update Category Set ParentId = null where parentId = " & categoryId, objConn, transaction)
            If db.HasTransaction Then transaction.Commit()
            Return True
        Catch ex As Exception
            ' On any error the transaction is rolled back and the function returns the default
            ' False instead of throwing.
            If db IsNot Nothing AndAlso db.HasTransaction Then transaction.Rollback()
        Finally
            If db IsNot Nothing Then
                db.HasTransaction = False
                HandleCloseConnection(db)
            End If
        End Try

    End Function
    Public Function ItemsNotIncluded(ByVal categoryId As Integer) As DataTable
        Using db As New SQLHelper
            Dim sql As String = _
          (
            " SELECT nciteminventoryid, " &
            " fullname " &
            " FROM iteminventory " &
            " WHERE  NOT nciteminventoryid IN " &
            "(SELECT itemid " &
            " FROM CategoryItem " &
            " WHERE  categoryid = @CategoryId) " &
            " AND IsActive <> 0 " &
            " ORDER BY fullname "
          )
            ' Returns active inventory items not yet linked to the category, ordered by full name,
            ' as the first table of the result set.
            Return db.GetDataSet(sql, Nothing, Nothing, New SqlParameter() {New SqlParameter("@CategoryId", categoryId)}, True).Tables(0)
        End Using
    End Function
End Class
