' Loads, lists, saves and deletes activity rows through SQLHelper and the shared SaveObject and
' DeleteObject routines. The read methods build SQL text from their arguments and run it through
' the helper. They close the connection in a Finally block whether or not the query succeeds.
' Every caught exception is rethrown unchanged, so callers see the original error.
Imports System.Data.Sql
Imports System.Data.SqlClient

Public Class ActivityManager
    Public Function GetActivity(ByVal activityId As Integer) As Activity
        Dim loader As SQLHelper = Nothing
        Dim act As New Activity
        Try
            loader = New SQLHelper
            Dim query As String = " select * from Activity where ActivityId = " & activityId
            Dim dataReader As SqlDataReader = loader.GetDataReader(query, Nothing)
            ' Each returned row is copied into the same object, so with several rows the last one
            ' wins. With no rows, a default Activity is returned.
            While dataReader.Read
                PopulateObjectFromDataReader(act, dataReader)
            End While
        Catch ex As Exception
            Throw
        Finally
            If Not loader Is Nothing Then
                loader.CloseConnection()
            End If
        End Try
        Return act
    End Function
    ''' <summary>
    ''' IsClosed 2 means no status filter. Any other value is appended as a filter; for example, 1
    ''' adds " AND ActivityStatus.IsClosed = 1".
    ''' </summary>
    Public Function GetActivityList(ByVal TranType As NCDataTypes.NC_TranType, ByVal ObjectId As Integer, Optional ByVal IsClosed As Byte = 2) As DataTable
        Dim loader As SQLHelper = Nothing
        Dim dtActivityList As DataTable = Nothing
        Try
            loader = New SQLHelper
            Dim query As String = (" select activity.*, refActivityType.activityTypeName, ActivityStatus.ActivityStatusName, ActivityStatus.IsClosed" & _
                                   "    FROM Activity " & _
                                   "INNER JOIN    refActivityType ON Activity.ActivityTypeId = refActivityType.activityTypeId " & _
                                   "INNER JOIN  ActivityStatus ON Activity.ActivityStatusId = ActivityStatus.ActivityStatusId " & _
                                   " where RelatedToObjectId = " & ObjectId & " And RelatedToTypeId = " & TranType & _
                                   IIf(IsClosed = 2, " ", " AND ActivityStatus.IsClosed = " & IsClosed) & _
                                   " ORDER BY DueDate ")
            ' Only the first table of the returned DataSet is kept.
            dtActivityList = loader.GetDataSet(query, Nothing, Nothing, Nothing, True).Tables(0)
        Catch ex As Exception
            Throw
        Finally
            If Not loader Is Nothing Then
                loader.CloseConnection()
            End If
        End Try
        Return dtActivityList
    End Function
    Public Function SaveActivity(ByVal act As Activity) As Integer
        Dim sqlHelper As SQLHelper = Nothing
        Dim result As Integer = 0
        sqlHelper = New SQLHelper
        Dim skipkeys As New List(Of String)
        ' SaveActivity returns SaveObject's result as is.
        skipkeys.Add("DateCreated")
        skipkeys.Add("UserCreated")
        result = SaveObject(sqlHelper, act, "Activity", "ActivityId", 0, Nothing, skipkeys, Nothing, Nothing)
        Return result
    End Function
    Public Function DeleteActivity(ByVal activityId As Integer) As Boolean
        Dim sqlHelper As SQLHelper = Nothing
        Try
            sqlHelper = New SQLHelper
            sqlHelper.HasTransaction = True
            DeleteObject(New SQLHelper, activityId, "Activity", "activityId", Nothing, Nothing)
            ' True is reached only when DeleteObject returns without throwing; any failure
            ' propagates to the caller.
            Return True
        Catch ex As Exception
            Throw
        Finally
            ' HandleCloseConnection runs even after an exception, and it receives Nothing if the
            ' SQLHelper constructor failed.
            HandleCloseConnection(sqlHelper)
        End Try
    End Function
End Class
