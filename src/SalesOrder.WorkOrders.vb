' Links sales order lines to work orders and refreshes line data from the database. CreateBatchWO
' builds a new work order for each ship date of selected bill-of-materials or job lines and
' records a dependency back to the order. FinishedSelectedWorkOrders and UpdateWOStaus finish or
' pick the single work order already linked to a line. Both work-order batch and finish save the
' order first and gather one message per selected entry into a ResponseMessage instead of stopping
' at the first failed line. The remaining members reprice lines, reload availability, update
' shipped totals and write target-transaction links through SQLHelper.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports System.Web
Partial Public Class SalesOrder

    ''' <summary>
    ''' Lines holds item IDs matched against each line's ItemID. A non-zero qty replaces every ship
    ''' date's own quantity, and a non-zero lineid picks the line directly by index instead of
    ''' searching. The result is assigned in Finally, so every Exit Function below still returns the
    ''' messages collected so far.
    ''' </summary>
    Public Function CreateBatchWO(ByRef Lines() As Integer, Optional ByVal qty As Double = 0, Optional ByVal lineid As Double = 0) As ResponseMessage

        Dim i As Integer
        Dim lCounter As Integer
        Dim objLine As OrderLineItem
        Dim lWODocNo As Integer = 0
        Dim lSODocNo As Integer
        Dim objMsg As Message
        Dim lDep As Dep
        Dim objSDate As ItemShipDate
        Dim objWO As WorkOrder
        Dim objReturn As New ResponseMessage

        objLine = Nothing
        lSODocNo = 0

        Try
            ' RMAs and quotes cannot be batched and throw instead of returning a message.
            If TranType = NCDataTypes.NC_TranType.NC_TranType_RMA Or TranType = NCDataTypes.NC_TranType.NC_TranType_Quote Then
                Throw New Exception("Invalid Trantype : CreateBatchWO")
            ElseIf Not IsArray(Lines) Then
                ' A Nothing array fails IsArray, so the caller gets this single message and
                ' nothing is saved.
                objReturn.AddMessage(0, NCDataTypes.NC_TranType.NC_TranType_WO, "You must check items to create a batch", False, -1)
                Exit Function
            End If


            ' The order is saved before any work order exists; a failed save returns one error
            ' message and creates no work orders.
            If Me.Save() Then

                For i = 0 To UBound(Lines)
                    objMsg = New Message
                    objMsg.Completed = True
                    ' The search walks LineItems in order and gives every line it passes that has
                    ' DisplayOrder 0 its 1-based position, stopping at the first line whose ItemID
                    ' matches. For example, if the third line matches, lCounter is 3 and lines one
                    ' to three may get orders 1, 2 and 3.
                    If lineid = 0 Then
                        lCounter = 1
                        For Each objLine In Me.LineItems
                            If objLine.DisplayOrder = 0 Then
                                objLine.DisplayOrder = CShort(lCounter)
                            End If
                            If objLine.ItemID = Lines(i) Then
                                Exit For
                            End If
                            lCounter = lCounter + 1
                        Next
                    Else

                        ' With lineid given, only that one line is checked; a mismatch ends the
                        ' whole call, and any work orders saved for earlier entries of Lines stay
                        ' in place.
                        lCounter = lineid
                        objLine = Me.LineItems.Item(lCounter)
                        If objLine.ItemID = Lines(i) Then
                            If objLine.DisplayOrder = 0 Then
                                objLine.DisplayOrder = CShort(lCounter)
                            End If
                        Else
                            objReturn.AddMessage(0, NCDataTypes.NC_TranType.NC_TranType_WO, "Error creating batch WO", False)
                            Exit Function
                        End If

                    End If

                    ' Only BOM and job lines are batched, with one work order per ship date. With
                    ' qty = 5 and two ship dates, two work orders of 5 each are created.
                    If objLine.ItemType = NCDataTypes.NC_ItemType.NC_ItemType_BOM Or objLine.ItemType = NCDataTypes.NC_ItemType.NC_ItemType_Job Then
                        For Each objSDate In objLine.ShipDates
                            objWO = New WorkOrder(Me.TicketField, Me.mobjPrefs, Me.mobjFlds)
                            objWO = objWO.AddNew(NCDataTypes.NC_TranType.NC_TranType_WO)
                            objWO.ItemID = objLine.ItemID
                            objWO.QtyOrdered = IIf(qty = 0, objSDate.QtyOrdered, qty)
                            objWO.DueDate = objSDate.ShipDate

                            ' Custom fields are copied onto the work order before it is saved, so
                            ' they are stored with it.
                            Me.objFlds.CopyCustomFields(objLine.CustomFieldTable, objLine, objWO.CustomFieldTable, objWO)

                            objWO.Save()
                            With objMsg
                                .DocNo = objWO.DocNo
                            End With

                            ' lWODocNo keeps the last work order number. A later line that cannot
                            ' be batched reports this earlier number too, because the variable is
                            ' never reset between lines.
                            lWODocNo = objWO.DocNo
                            lSODocNo = DocNo

                            ' The dependency ties the new work order to this order, line display
                            ' order and ship date. Its quantity is first passed through
                            ' GetDisplayQty with the line's conversion rate.
                            lDep = modShared.LoadDep(False, 0, lWODocNo, objWO.TranType, objWO.DueDate, 1, objLine.ItemID, lSODocNo, TranType, objSDate.ShipDate, objLine.DisplayOrder, modShared.GetDisplayQty(objLine.ConversionRate, IIf(qty = 0, objSDate.QtyOrdered, qty)), False)

                            ' The dependency is added to the ship date in memory and then stored
                            ' by SaveDep, so the line sees the link without a reload.
                            objSDate.Dependency.Add(lDep)

                            modShared.SaveDep(False, lDep.Index, DocNo, TranType, lDep.ShipDate, objLine.DisplayOrder, lDep, objLine.ConversionRate)

                            ' The description is overwritten for each ship date, so the message
                            ' for a line describes only its last work order.
                            If objLine.ShipDates.Count > 1 Then
                                objMsg.Description = "Qty. " & System.Math.Round(objWO.QtyOrdered, 5) & " of item " & objLine.NameNumber & _
                                   "'s ship date of " & objSDate.ShipDate & " batched to Work Order # " & objWO.DocNo & ". The line item's dependency has been updated."
                            Else
                                objMsg.Description = "Qty. " & System.Math.Round(objWO.QtyOrdered, 5) & " of item " & objLine.NameNumber & _
                                    " batched to Work Order # " & objWO.DocNo & ". The line item's dependency has been updated."
                            End If
                            objMsg.Completed = True
                        Next
                    Else
                        objMsg.Description = "Unable to batch item " & objLine.NameNumber & ". The item does not have a bill of materials."
                        objMsg.Completed = False
                    End If

                    ' Message IDs are 1-based positions in Lines, not line numbers.
                    objMsg.ID = i + 1
                    objReturn.AddMessage(objMsg.ID, NCDataTypes.NC_TranType.NC_TranType_WO, objMsg.Description, objMsg.Completed, lWODocNo)
                Next

            Else
                objReturn.AddMessage(0, NCDataTypes.NC_TranType.NC_TranType_WO, "Error saving the Sales Order", False)
                Exit Function
            End If

            ' Only reached when the loop finishes. The early exits above leave the change flag as
            ' it was.
            Me.ResetHasChanged(False)

        Catch ex As Exception
            Throw
        Finally
            CreateBatchWO = objReturn
            objReturn = Nothing
            objMsg = Nothing
            objLine = Nothing
            objWO = Nothing
        End Try

    End Function

    Public Property ExchangeRate() As Double
        Get
            ExchangeRate = mFX.ExchangeRate
        End Get
        Set(ByVal Value As Double)
            mFX.ExchangeRate = ChangeVal(Me.mIsLoaded, mFX.ExchangeRate, Value, Me.mHasChanged, mReadOnly, "ExchangeRate_Set")
        End Set
    End Property

    ''' <summary>
    ''' Takes over the given line collection and re-parents it to this order. Stored indexes and
    ''' shipped quantities are zeroed, and every ship date gets an empty dependency collection, so
    ''' the lines carry no shipping history or work-order links from where they came from.
    ''' </summary>
    Friend Sub CloneHelper(ByRef OI As OrderLineItems)

        Dim OrdLine As OrderLineItem
        Dim objSDate As ItemShipDate
        Dim objAddr As ItemShipTo

        mItems = OI
        mItems.Parent = Me

        For Each OrdLine In mItems
            OrdLine.IsCleared = False

            For Each objSDate In OrdLine.ShipDates
                For Each objAddr In objSDate.ShipToAddr
                    objAddr.Index = 0
                    objAddr.QtyShipped = 0
                Next
                objSDate.Index = 0
                objSDate.Dependency.Coltn = New Collection
            Next

        Next

    End Sub

    ''' <summary>
    ''' Items holds indexes into LineItems. One message is added per index, carrying the index as
    ''' its ID and the result code; code 0 means the work order finished.
    ''' </summary>
    Public Function FinishedSelectedWorkOrders(ByRef Items As Object) As ResponseMessage
        Dim objDep As Dep
        Dim objLine As OrderLineItem
        Dim sDate As ItemShipDate
        Dim objReturn As New ResponseMessage
        Dim lErrCode As Integer
        Dim lCntr As Short
        Dim mTotalDeps As Short
        Dim sDesc As String

        Dim objWO As WorkOrder
        Dim objMsg As Message

        Try

            If TranType <> NCDataTypes.NC_TranType.NC_TranType_SalesOrder Then
                modErrorHandler.RaiseError(521, "SalesOrder:FinishedSelectedWorkOrders")
            End If

            ' The permission check runs only when the user record has an ID. A missing FULL
            ' work-order right is logged to the event log before error 524 is raised.
            If Not IsDBNull(objUser("NCUserID")) Then
                If objUser.HasPermission(NCDataTypes.NC_TranType.NC_TranType_WO, NCDataTypes.AccessLevel.FULL) = False Then
                    Call Logging.WriteToEventLog("SO:FinishedSelectedWorkOrders", "aoweb", EventLogEntryType.Error, "Application")
                    RaiseError(524, "SalesOrder:FinishedSelectedWorkOrders")
                End If
            End If

            ' A non-array Items or a failed save returns an empty response with no messages.
            If IsArray(Items) Then
                If Save() Then

                    For lCntr = 0 To UBound(Items)

                        objMsg = Nothing

                        objMsg = New Message
                        objMsg.Completed = True

                        objLine = Me.LineItems(CShort(Items(lCntr)))
                        ' A missing BOM marks the line failed, but a dependency-count failure
                        ' below replaces that description and code. A line with no BOM and exactly
                        ' one dependency keeps the 548 failure and is skipped.
                        If objLine.HasBOM = False Then
                            objMsg.Code = 548
                            objMsg.Completed = False
                            objMsg.Description = "Line: " & lCntr + 1 & " Item: " & objLine.NameNumber & " does not have a bill of materials."
                        End If
                        mTotalDeps = objLine.DepedencyCount()

                        If mTotalDeps = 0 Then
                            objMsg.Code = 523
                            objMsg.Completed = False
                            objMsg.Description = "Line: " & lCntr + 1 & " Item: " & objLine.NameNumber & " does not have a linked work order."
                        ElseIf mTotalDeps > 1 Then
                            objMsg.Code = 523
                            objMsg.Completed = False
                            objMsg.Description = "Line: " & lCntr + 1 & " Item: " & objLine.NameNumber & " has multiple linked work orders. You can only finish a work order from a sales order if there is only one linked work order."
                        End If

                        If objMsg.Completed Then
                            ' Both Exit For statements limit this to the first dependency of the
                            ' first ship date, which the count check above expects to be the only
                            ' one. A PO dependency is reported as having no linked work order.
                            For Each sDate In objLine.ShipDates
                                For Each objDep In sDate.Dependency
                                    If objDep.TranType = NCDataTypes.NC_TranType.NC_TranType_PO Then
                                        objMsg.Code = 521
                                        objMsg.Completed = False
                                        objMsg.Description = "Line: " & lCntr + 1 & " Item: " & objLine.NameNumber & " does not have a linked work order."
                                    Else

                                        objWO = WorkOrderEdit(objDep.TranType, objDep.DocNo, objUser, Me.TicketField)

                                        lErrCode = 0
                                        Try
                                            Call objWO.FinishAll()
                                        Catch exFinish As Exception
                                            ' The caught exception fills Err, and subtracting
                                            ' vbObjectError turns it back into the application
                                            ' code. For example, vbObjectError + 530 gives 530.
                                            lErrCode = Err.Number - vbObjectError
                                            sDesc = Err.Description
                                        End Try

                                        If lErrCode <> 0 Then
                                            objMsg.Code = lErrCode
                                            objMsg.Completed = False
                                            objMsg.Description = "Line: " & CShort(Items(lCntr)) & " Item: " & objLine.NameNumber & " an error has been generated finishing work order #" & objDep.DocNo & ": " & sDesc & "."
                                        Else
                                            objMsg.Code = 0
                                            objMsg.Completed = True
                                            objMsg.Description = "Line: " & CShort(Items(lCntr)) & " Item: " & objLine.NameNumber & " work order #" & objDep.DocNo & " finished successfully."
                                        End If
                                    End If
                                    Exit For
                                Next
                                Exit For
                            Next
                        End If

                        objMsg.ID = CShort(Items(lCntr))
                        objReturn.AddMessage(objMsg.ID, NCDataTypes.NC_TranType.NC_TranType_WO, objMsg.Description, objMsg.Completed, objMsg.Code)
                    Next lCntr
                End If
            End If

        Catch ex As Exception
            Throw
        Finally
            objWO = Nothing
            objLine = Nothing
            FinishedSelectedWorkOrders = objReturn
            objReturn = Nothing
            objMsg = Nothing
            sDate = Nothing
            objDep = Nothing
        End Try

    End Function

    Public Property IsEDIOrder() As Boolean
        Get
            IsEDIOrder = mIsEDIOrder
        End Get
        Set(ByVal value As Boolean)
            mIsEDIOrder = value
        End Set
    End Property

    ''' <summary>
    ''' Lines outside a kit group are always repriced; kit lines are repriced only when the
    ''' KitPricing preference is on. sp_GetPrice is asked for quantity 1 at this customer's currency
    ''' and exchange rate, and a line keeps its price when no row comes back.
    ''' </summary>
    Public Sub RecalcPricing()

        Dim objLine As OrderLineItem
        Dim mData As DataSet
        Dim sSQL As String
        Dim cnLookup As New SQLHelper

        Try
            For Each objLine In Me.LineItems
                If objLine.KitGroupID = 0 Or mobjPrefs.GetValue("KitPricing", False) Then
                    sSQL = "exec sp_GetPrice @ItemID,1,@Customer,@CurrencyID,@ExchangeRate"
                    mData = cnLookup.GetDataSet(sSQL, Nothing, Nothing, New SqlParameter() { _
                        New SqlParameter("@ItemID", objLine.ItemID), _
                        New SqlParameter("@Customer", Customer), _
                        New SqlParameter("@CurrencyID", Me.FX.ID), _
                        New SqlParameter("@ExchangeRate", Me.FX.ExchangeRate)})
                    If DsTableHasRows(mData, 0) Then
                        objLine.Price = mData.Tables(0).Rows(0)("Price")
                    End If
                End If
            Next
        Catch ex As Exception
            Throw
        Finally
            mData = Nothing
            ' Closing in Finally releases the connection even when a lookup throws partway through
            ' the lines.
            cnLookup.CloseConnection()
        End Try

    End Sub

    ''' <summary>
    ''' Unless availability is suppressed, the session stored under this ticket supplies the shared
    ''' objects for reloading available-to-sell quantities of all lines at the order's Location. No
    ''' return value is assigned.
    ''' </summary>
    Public Function ReloadAvailable() As Boolean
        If Me.SuppressAvailable = False Then
            Dim objSession2 As SessionObjects
            objSession2 = CType(App.Sessions(Me.TicketField), SessionObjects)
            GetAvailForObject(GetItemString2(Me.LineItems), NCDataTypes.NC_CheckQtyType.NC_AvailableToSell, objSession2.objShare, Me.mobjPrefs, Me.Location, Me.LineItems, True)
        End If
    End Function


    Public ReadOnly Property ToActive() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Points the tblSalesOrderItem row whose SOICntr equals lIndex at a target transaction, given
    ''' by document number, transaction type and line sequence.
    ''' </summary>
    Private Function UpdateDep(ByVal lDocNo As Integer, ByVal lTranType As NCDataTypes.NC_TranType, ByVal lLineNo As Integer, ByVal lIndex As Integer) As Boolean

        Dim mSQL As String
        Dim cnUpdateDep As New SQLHelper

        Try
            mSQL = " UPDATE tblSalesOrderItem " & _
                "SET SOITargetTranID = @TargetTranID, SOITargetTranType = @TargetTranType" _
                & " , SOITargetTranSeqNo = @TargetTranSeqNo " _
                & " WHERE SOICntr = @SOICntr"

            UpdateDep = cnUpdateDep.ExecNonQuery(mSQL, Nothing, Nothing, New SqlParameter() { _
                New SqlParameter("@TargetTranID", lDocNo), _
                New SqlParameter("@TargetTranType", CInt(lTranType)), _
                New SqlParameter("@TargetTranSeqNo", lLineNo), _
                New SqlParameter("@SOICntr", lIndex)})

        Catch ex As Exception
            Throw
        Finally
            cnUpdateDep.CloseConnection()
        End Try

    End Function

    Public Sub UpdateShipped()
        Dim cnShipped As New SQLHelper
        Try
            ' Shipped totals are recalculated by the stored procedure for this order's document
            ' number and transaction type.
            cnShipped.ExecNonQuery("exec sp_UpdateSOShipped @DocNo,@TranType", Nothing, Nothing, New SqlParameter() { _
                New SqlParameter("@DocNo", DocNo), _
                New SqlParameter("@TranType", CInt(TranType))})
        Catch ex As Exception
            Throw
        Finally
            cnShipped.CloseConnection()
        End Try

    End Sub

    ''' <summary>
    ''' Items holds indexes into LineItems. Only lines with exactly one dependency and a Waiting
    ''' work-order status are picked. The result is True when at least one PickAll succeeded.
    ''' </summary>
    Public Function UpdateWOStaus(ByRef Items As Object) As Boolean
        Dim objDep As Dep
        Dim sDate As ItemShipDate
        Dim objLine As OrderLineItem
        Dim i As Integer
        Dim objWO As WorkOrder
        Dim blnUpdated As Boolean
        Dim lErrorCode As Integer
        Dim sErrTitle As String

        If Not IsArray(Items) Then
            'raise error, no items checked
            lErrorCode = 526
            sErrTitle = "SalesOrder:UpdateWOStatus"
            ' RaiseError with code 526 stops the call when no items were passed.
            Call RaiseError(lErrorCode, sErrTitle, "You must select at least one item.")
        End If
        For i = 0 To UBound(Items)
            objLine = Me.LineItems(Items(i))
            ' As in FinishedSelectedWorkOrders, only the first dependency of the first ship date
            ' is examined, and it is acted on only when it is a work order.
            If objLine.DepedencyCount = 1 And objLine.WOStatus = NCDataTypes.NC_Status.NC_Status_Waiting Then
                For Each sDate In objLine.ShipDates
                    For Each objDep In sDate.Dependency
                        If objDep.TranType = NCDataTypes.NC_TranType.NC_TranType_WO Then
                            objWO = modShared.WorkOrderEdit(objDep.TranType, objDep.DocNo, Me.objUser, Me.TicketField)
                            Try
                                ' The line's WOStatus is refreshed from the work order only after
                                ' a successful pick. Exceptions from PickAll are swallowed, so one
                                ' failed pick does not stop the remaining lines.
                                If objWO.PickAll Then
                                    blnUpdated = True
                                    objLine.WOStatus = objWO.status
                                End If
                            Catch exPick As Exception
                            End Try
                        End If
                        Exit For
                    Next
                    Exit For
                Next
            End If
        Next

        UpdateWOStaus = blnUpdated

        objLine = Nothing
        objWO = Nothing
        sDate = Nothing
        objDep = Nothing

    End Function

End Class
