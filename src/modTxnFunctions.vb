' Deletes stock adjustments and rebuilds the item availability table. DeleteTrans deletes each
' document number on its own connection and transaction, and collects one pass or fail message per
' number. It then calls ResetItemAvail with no arguments, so the whole table is rebuilt once,
' after all deletions, outside those transactions.
Imports NCDataTypes
Imports System.Data.SqlClient
Module modTxnFunctions
    Public RunningSyncQ As Boolean
    Public DoNotDeleteFromQB As Boolean


    ''' <summary>
    ''' Deletes each adjustment in pvDocNos (one number or an array) with its lines, its stock postings
    ''' and its ledger rows, each in its own transaction, and reports each in a message: Completed, or
    ''' not with the error text. Availability is then recalculated.
    ''' </summary>
    Public Function DeleteTrans(ByRef pTranType As NC_TranType _
                                    , ByRef pvDocNos As Object _
                                    , ByVal Ticket As String _
                                    , Optional ByRef pbResumeOnQBError As Boolean = True) As ResponseMessage
        Dim result As New ResponseMessage
        ' A single value is wrapped in a one-element array, so 42 and {42} loop the same way.
        For Each docNo As Object In If(IsArray(pvDocNos), pvDocNos, New Object() {pvDocNos})
            Dim db As New SQLHelper
            ' A fresh helper and transaction per number means a failure rolls back only that
            ' number; earlier commits stay.
            Dim tran As SqlTransaction = db.Connection.BeginTransaction()
            Try
                ' The check sits inside Try, so a wrong type yields a failure message for every
                ' number rather than an exception.
                If pTranType <> NC_TranType.NC_TranType_Adjustment Then Throw New Exception("Only adjustments can be deleted.")
                ' A non-numeric docNo makes CInt throw here, which also becomes a failure message;
                ' all four statements share the transaction.
                db.ExecNonQuery("exec sp_DeleteTransaction " & CInt(docNo) & "," & CInt(pTranType) & _
                    "; DELETE FROM tblItemLot WHERE ItemLotDocNo = " & CInt(docNo) & " AND ItemLotTranType = " & CInt(pTranType) & _
                    "; DELETE FROM tblAdjItem WHERE AdjItemAdjID = " & CInt(docNo) & "; DELETE FROM tblAdj WHERE AdjID = " & CInt(docNo), db.Connection, tran)
                tran.Commit()
                result.AddMessage(CLng(docNo), pTranType, "Deleted.", True)
            Catch ex As Exception
                tran.Rollback()
                result.AddMessage(CLng(docNo), pTranType, ex.Message, False)
            Finally
                db.CloseConnection()
            End Try
        Next
        ' Defaults mean ItemID 0 and no connection, so every item is rebuilt.
        ResetItemAvail()
        Return result
    End Function

    Public Function ResetItemAvail(Optional ByRef ItemID As Integer = 0 _
                                        , Optional ByRef Conn As SqlConnection = Nothing _
                                        , Optional ByRef Tran As SqlTransaction = Nothing) As Boolean
        Dim DB As SQLHelper
        Dim SQL As String
        ' With a caller's Conn and Tran, the rebuild joins that transaction.
        If Conn Is Nothing Then
            DB = New SQLHelper(True)
        Else
            DB = New SQLHelper(False)
        End If
        ' Clear, refill from the summary query, then drop all-zero rows; ItemID 7 limits all three
        ' statements to item 7, while 0 covers every item.
        SQL = "  delete from tblItemAvailable "
        If ItemID <> 0 Then
            SQL &= " WHERE ItemID =  " & ItemID
        End If
        SQL &= ";"
        SQL &= " insert into tblItemAvailable (ItemID,BinID,LotSer,SumQty,[Committed],Allocated,InTransit,RMA,WIP) " & _
               " select ItemID, BinID, isnull(LotSer,'') , Qty,[Committed],Allocated,InTransit,RMA,WIP  From dBO.qryItemAvailableSummaryByBin "
        If ItemID <> 0 Then
            SQL &= " WHERE ItemID =  " & ItemID
        End If
        SQL &= ";"
        SQL &= " delete from tblItemAvailable  where SumQty=0 and [Committed]=0 and [Allocated]=0 and InTransit=0 " & _
                " and RMA=0 and WIP=0 "
        If ItemID <> 0 Then
            SQL = SQL & " and ItemID =  " & ItemID
        End If
        SQL &= ";"
        DB.ExecNonQuery(SQL, Conn, Tran, Nothing)
        ' Always True; a failed batch throws instead.
        Return True
    End Function

End Module
