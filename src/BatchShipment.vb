' Builds a batch that links sales orders to shipping documents: a header with date, creator and
' memo, and a set of BatchShipmentLines. Save writes the header to BatchShip, takes the new
' identity as BatchNum and then writes each line to BatchShipDetails under that number. All of
' these statements run in a single transaction.
Imports System.Runtime.InteropServices
Imports NCDataTypes
<ProgId("BatchShipment_NET.BatchShipment")> _
Public Class BatchShipment
    Const MODNAME As String = "BatchShipment"

    Private mBatchLines As BatchShipmentLines
    Private mBatchNum As Integer, mDate As Date, mCreatedBy As String, mMemo As String
    Private mIsNew As Boolean

    Private Sub Class_Initialize_Renamed()
        mBatchLines = New BatchShipmentLines
        mIsNew = True
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()
        mBatchLines = Nothing

    End Sub
    Public Property BatchDate() As Date
        Get
            BatchDate = mDate
        End Get
        Set(ByVal value As Date)
            mDate = value
        End Set
    End Property

    Public Property Memo() As String
        Get
            Memo = mMemo
        End Get
        Set(ByVal value As String)
            mMemo = value
        End Set
    End Property
    Public Property CreatedBy() As String
        Get
            CreatedBy = mCreatedBy
        End Get
        Set(ByVal value As String)
            mCreatedBy = value
        End Set
    End Property
    Public Property BatchNum() As Integer
        Get
            BatchNum = mBatchNum
        End Get
        Set(ByVal value As Integer)
            mBatchNum = value
        End Set
    End Property
    Public ReadOnly Property BatchLines() As BatchShipmentLines
        Get
            BatchLines = mBatchLines
        End Get

    End Property
    Public Sub Save()
        ' This runs only while the batch is new, so a successful Save is never repeated. If a line
        ' insert fails, the header and lines are rolled back, mIsNew stays True and a later Save
        ' starts again.
        If mIsNew = False Then Exit Sub
        Dim Sql As String
        Dim SQL2 As New SQLHelper
        Dim ds As DataSet
        Dim objL As BatchShipmentLine
        Dim tn As SqlClient.SqlTransaction = Nothing
        Try
            ' The transaction is begun on SQL2's own connection, and every statement below passes
            ' tn so that they all run inside it.
            tn = SQL2.Connection.BeginTransaction
            Sql = " INSERT INTO BatchShip (DateCreated, CreatedBy, Memo) VALUES (" & FixField(BatchDate, NCFieldType.ncDate) & "," & cDAL.FixString(CreatedBy, 0) & "," & cDAL.FixString(Memo, -1) & ") "
            ' This reads back the BatchCntr that the insert just assigned, in the same batch, as this batch's number.
            Sql = Sql & "; SELECT CAST(SCOPE_IDENTITY() AS INT) AS BatchCntr "
            ds = SQL2.GetDataSet(Sql, Nothing, tn, Nothing, True)
            ' If no row comes back, BatchNum keeps its earlier value and the lines are inserted
            ' under it.
            If DsTableHasRows(ds, 0) = True Then
                BatchNum = ds.Tables(0).Rows(0)("BatchCntr")
            End If
            For Each objL In BatchLines
                ' SOTranType and SDTranType are always the sales order and shipping types; only
                ' the IDs, ship date, status and message vary from line to line.
                Sql = " INSERT INTO BatchShipDetails  (BatchNum, SOID, SOTranType, SOShipDate, SOShipTo, SOShipFrom, SDID, SDTranType, BatchStatusID, ErrorMsg) " & _
                 " VALUES (" & BatchNum & "," & objL.SOID & "," & NC_TranType.NC_TranType_SalesOrder & "," & FixField(objL.ShipDate, NCFieldType.ncDate) & "," & objL.ShiptoID & "," & objL.ShipFromID & "," & cDAL.Ztn(objL.SDID, True, Nothing) & "," & NC_TranType.NC_TranType_Shipping & "," & objL.StatusCode & "," & cDAL.FixString(objL.ErrorMessage, -1) & ") "
                SQL2.ExecNonQuery(Sql, Nothing, tn)
            Next
            tn.Commit()
            mIsNew = False
        Catch ex As Exception
            ' tn is Nothing only when BeginTransaction itself failed, and then there is nothing to
            ' roll back.
            If tn IsNot Nothing Then tn.Rollback()
            Throw ex
        Finally
            ' The connection is closed in every outcome, after either a commit or a rollback.
            SQL2.CloseConnection()
        End Try

    End Sub
End Class
