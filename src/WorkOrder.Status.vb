Imports System.Data.SqlClient

Partial Public Class WorkOrder

    ''' <summary>
    ''' Changes one step's status, checking preferences and quantities, then writes dates, status
    ''' and the last location in one transaction.
    ''' </summary>
    Public Function ChangeStatus(ByRef ProcessID As Integer, ByRef NewStatus As NCDataTypes.NC_Status) As Boolean
        Dim strSQL As String = "", oTran As SqlTransaction = Nothing
        Dim cntI As Short
        Dim con As SqlConnection
        Dim sqlH As New SQLHelper
        Dim oLine As FillLineItem
        Dim oProcess As WOProcess
        Dim dtStatus As Date, bSuccess As Boolean
        Dim Using2 As Boolean
        Dim currentProcessStatus As NCDataTypes.NC_Status
        Try

            ' With WOFinishOnShipDate on, status dates use the due date instead of the current
            ' time.
            Using2 = CBool(mobjPrefs("WOFinishOnShipDate", False))
            If Using2 Then
                dtStatus = DueDate
            Else
                dtStatus = Now()
            End If
            InChangeStatus = True
            For Each p As WOProcess In Me.Processes
                cntI = cntI + 1
                currentProcessStatus = p.Status
                ' Steps are visited in order and the loop leaves at the target step, so only steps
                ' before it reach this test. Any earlier step below Finished stops the change.
                If p.ProcessID <> ProcessID And p.Status < NCDataTypes.NC_Status.NC_Status_Finished Then
                    If currentProcessStatus <> NCDataTypes.NC_Status.NC_Status_Finished Then
                        Throw New Exception("The status of all prior steps/operations must be 'Finished' in order to change the status of a subsequent step/operation.")
                    End If
                    Me.MoveProcess(ProcessID, p.ProcessID, NewStatus)
                    Exit For
                ElseIf p.ProcessID = ProcessID Then
                    ' If the save fails, the loop exits and the function returns False with
                    ' nothing written.
                    If Not Save() Then Exit For 'this will refresh work orders from the database
                    If currentProcessStatus = NCDataTypes.NC_Status.NC_Status_Finished Then
                        Throw New Exception("ChangeStatus :- Status is already finished.")
                    End If
                    ' A step with no components passes. A step with components needs at least one
                    ' of them to have quantity allocated or used.
                    If Not p.CheckOneComponentHasQuantity And p.Components.Count > 0 Then
                        Throw New Exception("ChangeStatus - At least one of the components must have quantity allocated or used before you can change status.")
                    ElseIf currentProcessStatus = NCDataTypes.NC_Status.NC_Status_Waiting And Not CBool(mobjPrefs("ForceStatus", True)) Then
                        Throw New Exception("Status cannot be changed when the current status is 'Waiting' and you do not allow status forcing. You can allow status forcing in Preferences.")
                    ElseIf currentProcessStatus < NCDataTypes.NC_Status.NC_Status_InProduction And NewStatus = NCDataTypes.NC_Status.NC_Status_Finished And Not CBool(mobjPrefs("SkipStatus", False)) Then
                        Throw New Exception("Status cannot be changed to 'Finished' when the current status is 'Waiting' or 'Ready' and you do not allow status skipping. You can allow status skipping in Preferences.")
                    ElseIf NewStatus = NCDataTypes.NC_Status.NC_Status_Finished Then
                        ' When time was logged, the finish date is the last logged end. This
                        ' overrides both Now and the ship-date preference.
                        If p.AssignedTime.Times.Count > 0 Then
                            dtStatus = p.AssignedTime.LastEndDate
                        End If
                        'Order of operations here is critical: 
                        '    Remove unneeded bins
                        For Each l As FillLineItem In p.Components
                            l.RemoveUnusedBins()
                        Next

                        'Must be last item to finish in work order
                        If cntI = Me.Processes.Count And Me.FillInfo.Quantity = 0 Then
                            Throw New Exception("You must enter quantity produced before finishing the work order.")
                        End If

                        ' An existing start date is kept. Only a missing one is filled, from the
                        ' first logged start or else the status date.
                        If IsDBNull(p.DateStarted) Then
                            If p.AssignedTime.Times.Count > 0 Then
                                p.DateStarted = p.AssignedTime.FirstStartDate
                            Else
                                p.DateStarted = dtStatus
                            End If
                        End If
                        p.DateEnded = dtStatus
                        ' Quantities move only when finishing a step that is not the last, with
                        ' some quantity produced, and the current process is at a different
                        ' location.
                        If cntI < Me.Processes.Count And Me.FillInfo.Quantity <> 0 Then
                            'If the step is not the last step in the process and 
                            'we have provided some quantity produced on this step... 
                            Dim p2 As WOProcess
                            p2 = Me.Processes.CurrentProcess
                            If p2.LocationID <> p.LocationID Then
                                'Move all the quantity from the current node to the next node if the quantity exists in the current node,
                                'This way we would be able to change the status back and forth without any error...
                                strSQL = MoveQuantities(Nothing, Nothing)
                                'Put all the unposted quantity from the current node to the next node...
                            End If
                        End If
                    Else

                        'Start of process.
                        If NewStatus = NCDataTypes.NC_Status.NC_Status_InProduction Then 'If started, need to set date started
                            If p.AssignedTime.Times.Count > 0 Then
                                p.DateStarted = p.AssignedTime.FirstStartDate
                            Else
                                p.DateStarted = dtStatus
                            End If
                            p.DateEnded = System.DBNull.Value
                        Else 'If changing back from a start/finish, need to erase dates. 
                            p.DateEnded = System.DBNull.Value
                            p.DateStarted = System.DBNull.Value
                        End If

                    End If
                    'Update process
                    con = sqlH.Connection
                    ' bSuccess marks an open, uncommitted transaction. The catch block rolls back
                    ' only while it is True, and it is cleared after Commit so a later failure
                    ' never rolls back committed work.
                    oTran = con.BeginTransaction
                    bSuccess = True
                    strSQL = strSQL & "; UPDATE tblWOProcess set WOPDateTimeStarted=" & FixField(p.DateStarted, NCDataTypes.NCFieldType.ncDatetime) &
                                               ",WOPDateTimeEnded=" & FixField(p.DateEnded, NCDataTypes.NCFieldType.ncDatetime) &
                                               " where WOPID=" & p.Index & "; exec sp_UpdateProcessStatus " & m_DocNo & "," & m_TranType
                    strSQL = strSQL & ";update tblWorkOrder set WOLastLocId =" & Me.Location & " where WODocNo=" & Me.DocNo & " and WOTranType=" & CInt(Me.TranType)
                    ' When no quantity-move SQL came first, the batch starts with ';', and this
                    ' removes it.
                    strSQL = Mid(strSQL, 2)
                    sqlH.ExecNonQuery(strSQL, con, oTran, Nothing)
                    'HERE I'M RECORDING THE STATUS HISTORY TO THE DATABASE IF ADMIN SETTING IS CORRECT
                    If (NewStatus = NCDataTypes.NC_Status.NC_Status_Finished Or NewStatus = NCDataTypes.NC_Status.NC_Status_InProduction) And Not CBool(mobjPrefs("RecordWOWhenHistory", False)) Then
                        sqlH.ExecNonQuery("exec sp_RecordTransaction " & Me.DocNo & "," & CInt(Me.TranType) & "," & p.ProcessID, con, oTran, Nothing)
                    End If
                    'Check if no longer using process... 
                    If Me.status > NCDataTypes.NC_Status.NC_Status_InProduction And Not CBool(mobjPrefs("RecordWOWhenHistory", False)) Then
                        'We want to change it to false because we are not running work order in history... 
                        sqlH.ExecNonQuery("exec sp_RecordTransaction " & Me.DocNo & "," & CInt(Me.TranType), con, oTran, Nothing)
                    ElseIf Me.status > NCDataTypes.NC_Status.NC_Status_InProduction And CBool(mobjPrefs("RecordWOWhenHistory", False)) And Me.NCOnly Then
                        For Each wop As WOProcess In Me.Processes 'de-activate all process items... 
                            sqlH.ExecNonQuery("exec sp_RecordTransaction " & Me.DocNo & "," & CInt(Me.TranType) & "," & wop.ProcessID, con, oTran, Nothing)
                        Next
                        sqlH.ExecNonQuery("exec sp_RecordTransaction " & Me.DocNo & "," & CInt(Me.TranType), con, oTran, Nothing)
                    End If

                    If bSuccess Then
                        oTran.Commit()
                        bSuccess = False
                        ChangeStatus = True
                    End If
                    ' Item availability is updated on its own connection after the commit. Errors
                    ' here are only written to the event log, so the status change stands even if
                    ' this update fails.
                    Dim sqlH2 As SQLHelper = Nothing
                    Try
                        sqlH2 = New SQLHelper
                        strSQL = UpdateItemAvailSQL(p.ProcessID)
                        If strSQL.Trim <> "" Then
                            sqlH2.ExecNonQuery(strSQL)
                        End If
                    Catch ex As Exception
                        Logging.WriteToEventLog(ex.Message, "aoweb", EventLogEntryType.Information, "Application")
                    Finally
                        sqlH2.CloseConnection()
                        sqlH2 = Nothing
                    End Try
                    InChangeStatus = False
                    Exit For
                End If
            Next
        Catch ex As Exception
            ' Rollback happens only when the transaction was opened and not yet committed.
            If bSuccess = True Then oTran.Rollback() : bSuccess = False
            InChangeStatus = False
            Throw ex
        Finally
            sqlH.CloseConnection()
            'I am setting this so that, the default bin wil be refreshed properly...
            m_FI.FillBins.DefaultBin = Me.DefaultBin
            oLine = Nothing : oProcess = Nothing
            InChangeStatus = False
        End Try
    End Function

    ''' <summary>
    ''' Removes the step and loads it again ahead of step Before with the same fields and
    ''' components. It then runs ChangeStatus again for it.
    ''' </summary>
    Friend Function MoveProcess(ByVal ProcessID As Long, ByVal Before As Long, ByVal NewStatus As NCDataTypes.NC_Status) As Boolean
        Dim c As FillLineItems
        Dim wop2 As WOProcess

        wop2 = Processes.Item(ProcessID)
        c = wop2.Components
        Me.Processes.DeleteWithoutValidation(ProcessID)
        wop2 = Me.Processes.Load(0, wop2.ProcessID, wop2.ProcessName, wop2.LocationID, _
                wop2.TimeToComplete, wop2.TimeActual, wop2.UOM, wop2.DateStarted, wop2.DateEnded, wop2.DateToStart, wop2.DateToEnd, Nothing, CInt(Before), wop2.DefaultBin)
        ' Components must be reindexed before being added to the reloaded step.
        c.ClearIndex() 'has to reindex so that components can be added
        wop2.AddComponents(c)
        ChangeStatus(ProcessID, NewStatus) 'this will make sure the correct status is applied to the new location
    End Function

    ''' <summary>
    ''' Returns False when there are no steps, no components, or no costed component.
    ''' </summary>
    Private Function CheckForOneComponent() As Boolean
        'This function checks to see if any operation has at least one costed component in the list...
        Dim oComp As FillLineItem
        For Each oProcess As WOProcess In Me.Processes
            If oProcess.Components.Count > 0 Then
                For Each oComp In oProcess.Components
                    If oComp.IsCosted Then
                        CheckForOneComponent = True
                        Exit Function
                    End If
                Next
            End If
        Next
    End Function

    Private Function VerifyQuantity() As Boolean
        Dim oLoc As Location, oA As AvailableItem, oAL As AvailableLocation, AI As AvailableItems
        Dim sql As String = "", oAB As AvailableBin, cntI As Integer, oAT As AvailableLot
        Dim oLine As FillLineItem, bOnlyAvailable As Boolean, oB As FillBin, bStatus As Short
        Dim CheckType As NCDataTypes.NC_CheckQtyType, strItemID As String
        Dim oLot As Lot
        Dim relatedDocs As Collection
        relatedDocs = New Collection

        Try
            oLoc = New Location(Me.TicketField, mobjPrefs, mobjFlds)
            AI = New AvailableItems(Me.TicketField, objFlds, objPrefs)
            cntI = Me.Location
            bStatus = m_Factor
            CheckType = NCDataTypes.NC_CheckQtyType.NC_AvailableToSell
            bOnlyAvailable = CBool(mobjPrefs("CheckAvailableOnWOPick", False))
            oLine = m_FI
            ' An unavailable location is refused only when CheckAvailableOnWOPick is on.
            If oLoc.IsAvailable = False And bOnlyAvailable Then Throw New Exception("Location: " & oLoc.Name & " is marked as not available.")
            strItemID = oLine.ItemID
            ' Availability entries are created on demand, and only for counted items.
            If IsItemCounted(oLine.ItemType) Then
                If AI.Contains(oLine.ItemID) = False Then
                    oA = AI.AddItem(oLine.ItemID)
                Else
                    oA = AI(CStr(oLine.ItemID))
                End If
                If oA.Locations.Contains(cntI) = False Then
                    oAL = oA.Locations.AddLocation(cntI)
                Else
                    oAL = oA.Locations(CStr(cntI))
                End If
            End If
            Return True
        Catch ex As Exception
            Throw ex
        Finally
            'Cleanup
            oA = Nothing : AI = Nothing : oAL = Nothing : oAB = Nothing
            oAT = Nothing : oLoc = Nothing : oLine = Nothing : oB = Nothing
            oLot = Nothing
        End Try
    End Function

    Public Function Restart() As Boolean
        'Summary: This function clears all the components on the work order and sets all the quantity used back to 0
        Dim CurrentLineItem As FillLineItem
        Dim WOP As WOProcess
        Dim sqlH As New SQLHelper
        If Me.InQB Then
            ' A TEMP id means the bill was never created remotely, so its pending SyncQ rows
            ' without a ListID are dropped instead of queueing an update.
            If m_QB.ID = "TEMP" Then
                'SyncQ - store Id's to create later
                sqlH.ExecNonQuery("delete from SyncQ where ListID is null and TxnTypeID=" & CInt(Me.TranType) & " and UniqueID=" & Me.DocNo)
            Else
                SyncQ_Add(CInt(Me.TranType), Me.DocNo, m_QB.ID, "Bill", Nothing, Nothing) 'calls sproc that updates record in syncq
            End If
        End If
        Dim DefBin As Integer
        For Each WOP In Me.Processes
            ' Logged time and all dates are cleared so every step starts again from Waiting.
            WOP.AssignedTime.DeleteAll()
            WOP.DateStarted = System.DBNull.Value
            WOP.DateEnded = System.DBNull.Value
            WOP.TimeActual = System.DBNull.Value
            For Each CurrentLineItem In WOP.Components
                ' All bins are removed. Counted items then get their default bin back.
                CurrentLineItem.FillBins.DeleteAll()
                If IsItemCounted(CurrentLineItem.ItemType) Then
                    With CurrentLineItem.FillBins
                        ' The default bin is read before Add and written back after, so it is
                        ' still the same bin.
                        DefBin = CurrentLineItem.FillBins.DefaultBin
                        .Add(DefBin)
                        CurrentLineItem.FillBins.DefaultBin = DefBin
                    End With
                End If
            Next
            WOP.Components.UpdatePrevQty(False)
        Next
        ' The finished item's bins go back to the work order's default bin, and its quantity to
        ' zero.
        m_FI.FillBins.DeleteAll()
        Me.m_FI.FillBins.DefaultBin = Me.DefaultBin
        If IsItemCounted(m_FI.ItemType) Then
            With m_FI.FillBins
                DefBin = m_FI.FillBins.DefaultBin
                .Add(DefBin)
                m_FI.FillBins.DefaultBin = DefBin
            End With
        End If
        Me.m_FI.Quantity = 0
        m_Restarted = True
        Restart = True
        WOP = Nothing
        CurrentLineItem = Nothing
        sqlH.CloseConnection()
    End Function

    Public Function FinishAll() As Boolean
        'This function sets the currrent process of all the processes for this wo to finished. 
        If Not m_FI.IsSerialized And Me.status < NCDataTypes.NC_Status.NC_Status_Finished Then
            If Not InSplit Then Me.QtyProduced = Me.QtyOrdered
        End If
        For Each WOP As WOProcess In Me.Processes
            'if any return phase, etc... do not set to finished
            If WOP.Status < NCDataTypes.NC_Status.NC_Status_Finished Then
                ' Components are picked before finishing, except during a split.
                If Not InSplit Then WOP.Pick()
                ' Each ChangeStatus call commits on its own. If a later step throws, earlier steps
                ' stay finished.
                Me.ChangeStatus(WOP.ProcessID, NCDataTypes.NC_Status.NC_Status_Finished)
            End If
        Next
        FinishAll = True
    End Function

    Public Function PickAll() As Object
        'This function picks all the processes for this wo. DOESN'T change status at all

        For Each WOP As WOProcess In Me.Processes
            ' Every step is picked whatever its status.
            WOP.Pick()
        Next
        Return True
    End Function

    Private Sub IncludeComponent(ByRef c As BOMComponent, ByRef WOP As WOProcess, ByRef Qty As Double)
        'Summary: Function receives the current bom component (like a raw material used by the process) along with the process and the Qty
        'Function then adds the raw material to lineitems (if it doesn't already exist) and then adds the quantity to the existing component
        Dim cLI As FillLineItem
        ' Lines are keyed by component item ID, so repeated BOM rows add up. For example, rows of
        ' 2 and 3 give one line with QtyOrdered 5.
        If WOP.Components.Exists(c.CompItemID) Then
            cLI = WOP.Components.Item(c.CompItemID)
        Else
            ' A new line starts at zero ordered and copies unit, conversion, cost, type and serial
            ' settings from the BOM component.
            cLI = WOP.Components.AddLine(c.CompItemID, c.Description, 0, 0, 0, 0, False, 0)
            cLI.FillBins.DefaultBin = c.DefaultBin
            cLI.UOM = c.UOM
            cLI.ConversionRate = c.ConvRate
            cLI.Cost = c.CostPer
            cLI.QuantityPer = c.QuantityPer
            cLI.IsCosted = c.IsCosted
            cLI.NameNumber = c.CompName
            cLI.IsSerialized = c.IsSerialized
            cLI.ItemType = c.ItemType
        End If
        cLI.QtyOrdered = cLI.QtyOrdered + Qty
        cLI = Nothing
    End Sub

End Class
