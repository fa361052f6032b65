' Wraps one row of the [User] table in a DataSet and exposes its columns through a default
' indexer. It also reads and writes the user's location assignments. GetTicket looks up NCUserID
' by email and passes it to Load, which fills ds_User and sets mUserID to that ID, or to 0 when no
' row matches. SalesRepID, LocationID and HasPermission all read through the indexer, which
' returns DBNull until a row is loaded, so they give their fallbacks before Load. The location
' methods key on mUserID, and the save deletes and then inserts inside one transaction.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient

Imports System.Web
Imports System
Imports System.Collections.Generic
Imports System.Security.Cryptography


<Serializable(), _
    System.Runtime.InteropServices.ProgId("User_NET.User")> _
Public Class User

#Region "Private fields"
    Private Const MODNAME As String = "User"
    ''' <summary>
    ''' The indexer reads only row 0 of table 0 of this DataSet.
    ''' </summary>
    Private ds_User As DataSet
    ''' <summary>
    ''' Set only by Load and GetTicket; 0 means nothing was loaded or no row matched, and the
    ''' location queries still run with 0.
    ''' </summary>
    Private mUserID As Integer
    Private mAssociatedCustomerId As Integer
    Private mAssociatedVendorId As Integer
    Public Property AssociatedCustomerId As Integer
        Get
            Return mAssociatedCustomerId
        End Get
        Set(value As Integer)
            mAssociatedCustomerId = value
        End Set
    End Property
    Public Property AssociatedVendorId As Integer
        Get
            Return mAssociatedVendorId
        End Get
        Set(value As Integer)
            mAssociatedVendorId = value
        End Set
    End Property

#End Region

    Public Function GetUserLocations() As List(Of UserLocation)
        Dim userLocs As New List(Of UserLocation)
        Dim SH As SQLHelper = Nothing
        Try
            SH = New SQLHelper()
            Dim strsql As String = " select * from UserLocation where NCUserId = " & mUserID
            Dim dt As DataTable = SH.GetDataSet(strsql, Nothing, Nothing, Nothing, True).Tables(0)
            For Each dr As DataRow In dt.Rows
                ' The LocId column value is an Object converted implicitly to Integer, and the
                ' user ID comes from mUserID rather than from the row.
                Dim UserLoc As New UserLocation(mUserID, dr.Item("LocId"))
                userLocs.Add(UserLoc)
            Next
            Return userLocs
        Catch ex As Exception
            Throw
        Finally
            ' SH stays Nothing if the SQLHelper constructor throws, hence the check before
            ' closing.
            If SH IsNot Nothing Then SH.CloseConnection()
        End Try
    End Function
    Public ReadOnly Property SalesRepID() As Integer
        Get
            Return GetIntegerValue("SalesRepID")
        End Get
    End Property
    Public ReadOnly Property LocationID() As Integer
        Get
            Return GetIntegerValue("LocID")
        End Get
    End Property
    ''' <summary>
    ''' Reads the column through the indexer and parses its text form; DBNull gives an empty string
    ''' and so 0, "12" gives 12 and "abc" gives 0.
    ''' </summary>
    Private Function GetIntegerValue(ByVal name As String) As Object
        Dim ret As Integer = 0
        Integer.TryParse(Me(name).ToString, ret)
        Return ret
    End Function
    ''' <summary>
    ''' Replaces the whole assignment set; an empty list leaves the user with no rows, and each
    ''' item's own NCUserID is written rather than mUserID.
    ''' </summary>
    Public Function SaveUserLocations(ByVal UserLocations As List(Of UserLocation)) As Boolean
        Dim SH As SQLHelper = Nothing
        Dim conn As SqlConnection = Nothing
        Dim trans As SqlTransaction = Nothing
        Dim TransOpen As Boolean = False
        Try
            SH = New SQLHelper()
            conn = SH.Connection
            ' The delete and every insert share this connection and transaction, so Commit keeps
            ' all of them and Rollback discards all of them.
            trans = conn.BeginTransaction
            TransOpen = True
            ' Every existing row for this user is removed before the new ones are inserted.
            SH.ExecNonQuery("delete from UserLocation from UserLocation where NCUserId = " & mUserID, conn, trans, Nothing)
            For Each UserLoc As UserLocation In UserLocations
                Dim strsql As String = " insert into UserLocation ( NCUserId, LocId)values (" & _
                    UserLoc.NCUserID & "," & _
                    UserLoc.LocId & ")"
                SH.ExecNonQuery(strsql, conn, trans, Nothing)
            Next
            ' TransOpen makes sure the transaction is committed or rolled back at most once, and
            ' the rollback runs only if BeginTransaction succeeded.
            If TransOpen Then
                trans.Commit()
                TransOpen = False
            End If
            Return True
        Catch ex As Exception
            If TransOpen Then
                trans.Rollback()
                TransOpen = False
            End If
            Throw ex
        Finally
            If SH IsNot Nothing Then SH.CloseConnection()
        End Try
    End Function
    ''' <summary>
    ''' Starts with an empty DataSet that has no tables, so the indexer returns DBNull until Load
    ''' runs.
    ''' </summary>
    Public Sub New()

        ds_User = New DataSet

    End Sub

    ''' <summary>
    ''' Uses an existing DataSet as is; mUserID stays 0, so UserID and the location methods see no
    ''' user even though the indexer returns data.
    ''' </summary>
    Friend Sub New(ByVal dataset As DataSet)
        ds_User = dataset
    End Sub
    Public ReadOnly Property UserID() As Integer
        Get
            Return mUserID
        End Get
    End Property


    Public Sub LoginUser(ByVal Ticket As String)
        Dim decryptedString As String = ""
    End Sub

    'Used to Login the User
    Public Function GetTicket(ByVal email As String) As String
        Dim SH As New SQLHelper
        Dim sqlQuery As String = ""
        Try
            ' The email is passed through FixField as an ncString before it is embedded, and top 1
            ' takes the first matching row.
            sqlQuery = "select top 1 ncuserid from [user] where userid=" & FixField(email, NCDataTypes.NCFieldType.ncString)
            Dim dt As DataTable = SH.GetDataSet(sqlQuery, Nothing, Nothing, Nothing, True).Tables(0)
            If dt.Rows.Count > 0 Then
                ' The first column is an Object passed to Load's Integer parameter by implicit
                ' conversion.
                Load(dt.Rows(0).Item(0))
            Else
                Me.mUserID = 0
            End If
        Catch ex As Exception
            Throw (ex)
        Finally
            SH.CloseConnection()
        End Try

        Return ""
    End Function
    Friend Property UserDataSet() As DataSet
        Get
            Return ds_User
        End Get
        Set(ByVal Value As DataSet)
            ds_User = Value
        End Set
    End Property
    Friend Function Load(ByVal UserID As Integer) As Boolean
        Dim SH As New SQLHelper
        Try
            ds_User = SH.GetDataSet("SELECT * From [User] Where NCUserID = " & UserID, Nothing, Nothing, Nothing, True)
            If DsTableHasRows(ds_User, 0) Then
                mUserID = UserID
            Else
                Me.mUserID = 0
            End If
        Catch ex As Exception
            Throw (ex)
        Finally
            SH.CloseConnection()
        End Try

    End Function

    ''' <summary>
    ''' An unknown column name raises from DataRow.Item when a row exists.
    ''' </summary>
    Default Public Property Value(ByVal FieldName As String) As Object
        Get
            If ds_User.Tables.Count > 0 Then
                If ds_User.Tables(0).Rows.Count = 0 Then Return DBNull.Value
                Return ds_User.Tables(0).Rows(0).Item(FieldName)
            Else
                Return DBNull.Value
            End If
        End Get
        Friend Set(value As Object)
            If ds_User.Tables.Count > 0 Then
                If ds_User.Tables(0).Rows(0).Item(FieldName) IsNot Nothing Then
                    If ds_User.Tables.Count > 0 Then ds_User.Tables(0).Rows(0).Item(FieldName) = value
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Maps the transaction type to an access column, so Bill and CreditMemo share BillAccess, and
    ''' WO and Disassembly share WOAccess.
    ''' </summary>
    Public ReadOnly Property HasPermission(ByVal TranType As NCDataTypes.NC_TranType, ByVal lvl As NCDataTypes.AccessLevel) As Boolean
        Get
            Dim fld As String = ""
            Select Case TranType
                Case NCDataTypes.NC_TranType.NC_TranType_Bill, NCDataTypes.NC_TranType.NC_TranType_CreditMemo : fld = "BillAccess"
                Case NCDataTypes.NC_TranType.NC_TranType_WO, NCDataTypes.NC_TranType.NC_TranType_Disassembly : fld = "WOAccess"
                Case NCDataTypes.NC_TranType.NC_TranType_BOM : fld = "BOMAccess"
                Case NCDataTypes.NC_TranType.NC_TranType_SalesOrder : fld = "SOAccess"
                Case NCDataTypes.NC_TranType.NC_TranType_PO : fld = "POAccess"
                Case NCDataTypes.NC_TranType.NC_TranType_RFP : fld = "PRAccess"
                Case NCDataTypes.NC_TranType.NC_TranType_Shipping : fld = "ShipAccess"

                Case NCDataTypes.NC_TranType.NC_TranType_Item : fld = "InventoryAccess"
                Case NCDataTypes.NC_TranType.NC_TranType_ProfileList : fld = "ProfileListsAccess"
                Case NCDataTypes.NC_TranType.NC_TranType_Customer : fld = "CustomerAccess"
                Case NCDataTypes.NC_TranType.NC_TranType_Vendor : fld = "VendorAccess"
                Case NCDataTypes.NC_TranType.NC_TranType_Location : fld = "LocationAccess"
                Case NCDataTypes.NC_TranType.NC_TranType_Transfer : fld = "TransferAccess"
                Case NCDataTypes.NC_TranType.NC_TranType_Adjustment : fld = "AdjAccess"
                Case NCDataTypes.NC_TranType.NC_TranType_ValAdj : fld = "ValAdjAccess"
                Case NCDataTypes.NC_TranType.NC_TranType_Count : fld = "CountAccess"
                Case NCDataTypes.NC_TranType.NC_TranType_Consignment : fld = "ConsignmentAccess"
            End Select
            ' Transaction types with no mapped column never grant access.
            If fld = "" Then Return False
            ' The column value goes to Nlz together with AccessLevel.none.
            Dim permission As Object = Nlz(Value(fld), NCDataTypes.AccessLevel.none)
            ' A late-bound comparison because permission is an Object; for example, a stored 2
            ' against a requested 1 gives True.
            Return (permission >= lvl)
        End Get
    End Property
End Class

''' <summary>
''' A plain pair of IDs that GetUserLocations builds and SaveUserLocations writes.
''' </summary>
Public Class UserLocation
    Private _ncUserID As Integer
    Private _locId As Integer
    Public Property NCUserID() As Integer
        Get
            Return _ncUserID
        End Get
        Set(ByVal value As Integer)
            _ncUserID = value
        End Set
    End Property
    Public Property LocId() As Integer
        Get
            Return _locId
        End Get
        Set(ByVal value As Integer)
            _locId = value
        End Set
    End Property
    ''' <summary>
    ''' Leaves both IDs at 0.
    ''' </summary>
    Public Sub New()

    End Sub
    Public Sub New(ByVal userId As Integer, ByVal locId As Integer)
        _ncUserID = userId
        _locId = locId
    End Sub
End Class
