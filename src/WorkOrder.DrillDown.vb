' Work order maintenance: drilling down into child work orders for required components, refreshing
' component availability and cost, rebuilding processes and components from the item's current
' bill of materials, and updating average cost. DrillDown saves and validates the order, then uses
' a Req to find generated orders and recurses through DrillDownRecursive. Both methods add to the
' shared colDrillDown collection, which DrillDown must create first. When they finish, DrillDown
' stamps every order in the chain with this order's DocNo. ReloadBOM compares this order against a
' freshly built template order and places added entries using FindBeforeProcess and
' FindBeforeComponent.
Imports System.Data.SqlClient

Partial Public Class WorkOrder


#Region "Public Variables"

#End Region

#Region "private variables"

#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Returns one text line per generated work order, such as "Work Order # 1052 for item Widget"
    ''' followed by CRLF. It returns an empty string when Save fails or no requirement item is
    ''' marked Done. DeficientOnly is handed to every Req at every level of the recursion.
    ''' </summary>
    Public Function DrillDown(Optional ByVal DeficientOnly As Boolean = False) As String
        'Get the min qty available of each component. 
        'Then check if there is enough finished items in stock
        Dim i As Integer
        Dim Req As Req
        Dim oProc As WOProcess
        Dim LastOrder As String = ""
        Dim Drilled As String = ""
        Dim aDrill As New SQLHelper
        Dim Sql As String
        Dim oWO As WorkOrder
        Dim oFils As FillLineItem
        Dim oreqItem As ReqItem

        ' All drill-down work is skipped when Save does not return True; only the connection close
        ' and cleanup at the end still run.
        If Save() = True Then

            'get all the materials required for a work order
            ' build collection

            If Me.TranType <> NCDataTypes.NC_TranType.NC_TranType_WO Then
                ' DrillDownRef equal to DocNo marks this order as the root of an earlier drill
                ' down, because the update below includes the root's own DocNo; any other nonzero
                ' value means it is a child in another chain.
                modErrorHandler.RaiseError(521, "WorkOrder:DrillDown", "") 'Only for work orders.
            ElseIf (Me.status > NCDataTypes.NC_Status.NC_Status_Ready) Then
                modErrorHandler.RaiseError(527, "WorkOrder:DrillDown", "You cannot drill down the work order if status if one of the steps / operations are 'In Production' or 'Finished'.")
            ElseIf Me.DrillDownRef = Me.DocNo Then
                modErrorHandler.RaiseError(521, "WorkOrder:DrillDown", "Drill-down has already been performed on this work order.")
            ElseIf Me.DrillDownRef <> 0 Then
                modErrorHandler.RaiseError(521, "WorkOrder:DrillDown", "This work order is part of a drill-down chain.")
            End If

            RaiseEvent ActivityMessage("Validating...")
            ' Each process is checked: any allocated component quantity, or any component with
            ' dependencies, raises an error before requirements are built.
            For Each oProc In Me.Processes
                If oProc.CheckOneComponentHasQuantity Then
                    modErrorHandler.RaiseError(527, "WorkOrder:DrillDown", "You cannot drill down the work order if components have been allocated.")
                End If
                For Each oFils In oProc.Components
                    If oFils.Dependency.Count > 0 Then
                        modErrorHandler.RaiseError(527, "WorkOrder:DrillDown", "You cannot drill down the work order if components have dependencies.")
                    End If
                Next
            Next
            ' A fresh collection keyed by order number is shared with DrillDownRecursive, so
            ' results from every level gather in one place.
            colDrillDown = Nothing
            colDrillDown = New Collection

            Req = Nothing
            Req = New Req(TicketField, mobjPrefs, mobjFlds)
            With Req
                .DeficientOnlyRequired = DeficientOnly
                ' ByPassWONoItems is set only for this top-level Req; the recursive Reqs leave it
                ' at its default.
                .ByPassWONoItems = True
                .LoadFromWorkOrder(Me, NCDataTypes.NC_TranType.NC_TranType_WO)
                If .Items.Count > 0 Then
                    .Process()
                    For Each oreqItem In .Items
                        If oreqItem.Done = True Then
                            ' The key is the order number as a string, so an order reached through
                            ' several branches is listed once; the stored value "ItemName|OrderNo"
                            ' is split apart after the recursion.
                            If Not colDrillDown.Contains(CStr(oreqItem.OrderNo)) Then
                                colDrillDown.Add(oreqItem.ItemName + "|" + CStr(oreqItem.OrderNo), CStr(oreqItem.OrderNo))
                            End If
                            ' When DrillDownLocation is set, every process of the generated order
                            ' is moved to that location and the order is saved before recursing
                            ' into it.
                            oWO = WorkOrderEdit(NCDataTypes.NC_TranType.NC_TranType_WO, oreqItem.OrderNo, objUser, TicketField)
                            If Not Me.DrillDownLocation = 0 Then
                                ' re-assign location for all processes in the drill down.
                                Dim oWOProc As WOProcess
                                For Each oWOProc In oWO.Processes
                                    oWOProc.LocationID = Me.DrillDownLocation
                                Next
                                oWO.Save()
                            End If
                            ' Recursion goes on as long as each child's Req marks items Done; its
                            ' results land in the same colDrillDown.
                            DrillDownRecursive(oWO, DeficientOnly)
                        End If
                    Next oreqItem
                End If
            End With
            Activate()
            'Create new records for each work order needed and attach them to this work order.
            For i = 1 To colDrillDown.Count
                ' ParsePipe splits the stored value; for "Widget|1052", index 0 is the item name
                ' and index 1 is the order number.
                Dim varArray = ParsePipe(colDrillDown(i))
                Drilled = Drilled & "Work Order # " & varArray(1) & " for item " & varArray(0) & vbCrLf
                'Remember work orders for later deficiency assignment
                LastOrder = LastOrder & "," & varArray(1)
            Next i

            'Update the drill down field on all new work orders
            If LastOrder <> "" Then
                ' LastOrder starts with a comma, for example ",1052,1053". Appending DocNo 1000
                ' gives ",1052,1053,1000", and Mid then drops the leading comma to give
                ' "1052,1053,1000". Including the root's own number is what the DrillDownRef =
                ' DocNo check above depends on.
                LastOrder = LastOrder & "," & DocNo
                LastOrder = Mid(LastOrder, 2)
                Sql = " UPDATE tblWorkOrder SET WODrillDownRef=" & DocNo & " WHERE WOTranType=" & TranType & " AND WODocNo IN (" & _
                      LastOrder & ")"
                aDrill.ExecNonQuery(Sql)
                ' The in-memory field is set to match the database row, so a second DrillDown on
                ' this same object is rejected.
                m_DrillDownRef = DocNo

            End If
        End If
        ' The connection is closed on every path, including when Save failed.
        aDrill.CloseConnection()
        DrillDown = Drilled
        oProc = Nothing
        oFils = Nothing
        oreqItem = Nothing
        Req = Nothing
        colDrillDown = Nothing
    End Function

#End Region
#Region "Private Methods"
    ''' <summary>
    ''' Does the same work as the body of DrillDown's requirement loop, but for a given parent
    ''' order. It needs colDrillDown to exist already, because it adds to it without creating it. It
    ''' returns True once its loop ends.
    ''' </summary>
    Private Function DrillDownRecursive(ByRef ParentWO As WorkOrder, Optional ByVal DeficientOnly As Boolean = False) As Boolean

        'the qtyreq value in the req matrix calculation is wrong. 
        'will touch the matrix logic in future release. For now, 
        'add the calculation for a work order needed, recursively, for each work order so the qty adds up. 
        Dim Req As Req
        Dim oWO As WorkOrder
        Dim oreqItem As ReqItem
        Req = New Req(TicketField, mobjPrefs, mobjFlds)
        With Req
            .DeficientOnlyRequired = DeficientOnly
            RaiseEvent ActivityMessage("Checking components...")
            .LoadFromWorkOrder(ParentWO, NCDataTypes.NC_TranType.NC_TranType_WO)
            If .Items.Count > 0 Then
                RaiseEvent ActivityMessage("Creating work orders...")
                .Process()
                For Each oreqItem In .Items
                    If oreqItem.Done = True Then
                        If Not colDrillDown.Contains(CStr(oreqItem.OrderNo)) Then
                            colDrillDown.Add(oreqItem.ItemName + "|" + CStr(oreqItem.OrderNo), CStr(oreqItem.OrderNo))
                        End If
                        oWO = WorkOrderEdit(NCDataTypes.NC_TranType.NC_TranType_WO, oreqItem.OrderNo, objUser, TicketField)
                        If Not Me.DrillDownLocation = 0 Then
                            ' re-assign location for all processes in the drill down.
                            Dim oWOProc As WOProcess
                            For Each oWOProc In oWO.Processes
                                oWOProc.LocationID = Me.DrillDownLocation
                            Next
                            oWO.Save()
                        End If
                        DrillDownRecursive(oWO, DeficientOnly)
                    End If
                Next oreqItem
            End If
        End With
        DrillDownRecursive = True
        Req = Nothing
        oreqItem = Nothing
        oWO = Nothing
    End Function

    ''' <summary>
    ''' Returns a SQL literal rather than a number. For work orders the result is "NULL" if the
    ''' process has not started, "-2" if it has started but not ended, and "-3" once it has ended.
    ''' For other transaction types only DateEnded matters, giving "NULL" or "-3".
    ''' </summary>
    Private Function GetStatusForItemAvail(ByRef P As WOProcess) As String
        If Me.TranType = NCDataTypes.NC_TranType.NC_TranType_WO Then
            If IsDBNull(P.DateStarted) Then
                GetStatusForItemAvail = "NULL"
            ElseIf IsDBNull(P.DateEnded) Then
                GetStatusForItemAvail = CStr(-2)
            Else
                GetStatusForItemAvail = CStr(-3)
            End If
        Else
            If IsDBNull(P.DateEnded) Then
                GetStatusForItemAvail = "NULL"
            Else
                GetStatusForItemAvail = CStr(-3)
            End If
        End If
    End Function

    ''' <summary>
    ''' A WOPID of 0 refreshes every process; a nonzero value refreshes only the process with that
    ''' ProcessID. Nothing is done when SuppressAvailable is set or the order is not a work order.
    ''' </summary>
    Public Function ReloadAvailable(Optional ByRef WOPID As Integer = 0) As Boolean
        If SuppressAvailable = False And Me.TranType = NCDataTypes.NC_TranType.NC_TranType_WO Then
            Dim wop As WOProcess
            For Each wop In Processes
                If ((WOPID <> 0 And WOPID = wop.ProcessID) Or WOPID = 0) Then
                    Dim s As SessionObjects = App.Sessions(TicketField)
                    ' Availability is looked up per process, using that process's LocationID and
                    ' its component list. The CheckAvailableOnWOPick preference defaults to False
                    ' when unset.
                    GetAvailForObject(GetItemString(wop.Components, False),
                                  NCDataTypes.NC_CheckQtyType.NC_AvailableToSell,
                                  s.objShare,
                                  mobjPrefs,
                                  wop.LocationID,
                                  wop.Components,
                                  CType(mobjPrefs.GetValue("CheckAvailableOnWOPick", False), Boolean))
                End If
            Next wop
        End If
    End Function
    ''' <summary>
    ''' Collects component item IDs from all processes into a single IN list and runs one query.
    ''' Each component's cost becomes the BOM SumOfCosts when a tblBOM row exists, and otherwise the
    ''' item's PurchaseCost, scaled through GetDisplayAmount by the component's own ConversionRate.
    ''' </summary>
    Public Function ReloadComponentCost() As Boolean
        Dim SH As New SQLHelper, Sql As String
        Dim dr As DataRow
        Dim ds As DataSet
        Dim oFil As FillLineItem
        Dim oProc As wOProcess
        Dim strItems As String = ""

        For Each oProc In Processes
            If oProc.Components.Count > 0 Then
                strItems = strItems & "," & GetItemString(oProc.Components, False)
            End If
        Next oProc
        ' Mid strips the leading comma; if no process has components the list is empty and the
        ' method exits before querying.
        strItems = Mid(strItems, 2)
        If strItems = "" Then
            SH.CloseConnection()
            Exit Function
        End If
        Sql = " SELECT ItemInventory.NCItemInventoryID, ISNULL(tblBOM.SumOfCosts, ItemInventory.PurchaseCost) AS NewCost, ISNULL(ItemInventory.UseFactor, 1) AS ConvRate " & _
                " FROM ItemInventory " & _
                " LEFT OUTER JOIN  tblBOM ON ItemInventory.NCItemInventoryID = tblBOM.ItemID " & _
                " WHERE     ItemInventory.NCItemInventoryID IN (" & strItems & ")"
        ds = SH.GetDataSet(Sql)

        If DsTableHasRows(ds, 0) Then
            For Each dr In ds.Tables(0).Rows
                For Each oProc In Processes
                    For Each oFil In oProc.Components
                        ' Each returned row is matched against every component of every process,
                        ' so an item used in several processes gets the same new cost in each.
                        If dr("NCItemInventoryID") = oFil.ItemID Then
                            oFil.Cost = GetDisplayAmount( _
                                                            oFil.ConversionRate, _
                                                            dr("NewCost"), , _
                                                            1)
                        End If
                    Next
                Next oProc
            Next
        End If
        ds = Nothing : dr = Nothing : oFil = Nothing : oProc = Nothing
        SH.CloseConnection()
    End Function
    ''' <summary>
    ''' Builds the availability recalculation call for this order's header item plus all component
    ''' items. For ItemID 12 and components "30,31", the list ",12,30,31" becomes "12,30,31" and is
    ''' passed as a string argument. A list longer than 4000 characters falls back to the
    ''' parameterless procedure.
    ''' </summary>
    Private Function UpdateItemAvailSQL(Optional ByRef ProcessID As Integer = 0) As String
        Dim oProc As WOProcess
        'On Edit, add the main inventID here, so that the search can fetch available records for component that were edited to a 0 qty.
        'On create, of course, this is 0.
        Dim InventList As String = "," & ItemID
        For Each oProc In Processes
            If oProc.Components.Count > 0 Then
                InventList = InventList & "," & GetItemString(oProc.Components, True)
            End If
        Next
        If Not InventList = "" Then
            InventList = Mid(InventList, 2)
            If InventList.Length > 4000 Then
                Return "exec sp_RecalcAvail "
            Else
                Return "exec sp_RecalcAvailWithParam " & FixField(InventList, NCDataTypes.NCFieldType.ncString)
            End If
        Else
            Return ""
        End If
    End Function


#Region "Initializers"
    ''' <summary>
    ''' The ticket must already be in App.Sessions; otherwise the constructor throws "Session
    ''' expired.". TicketField, objUser and the preference objects are set before UpdateHeaderInfo
    ''' runs, and TranType is forced to work order afterward.
    ''' </summary>
    Sub New(ByVal Ticket As String, ByVal CoPrefs As CompanyPreference, ByVal CustFlds As CustomFields)
        MyBase.New()
        If Not App.Sessions.Contains(Ticket) Then
            Throw New Exception("Session expired.")
        End If
        TicketField = Ticket
        Dim s As SessionObjects = App.Sessions(TicketField)
        objUser = s.objUser
        mobjPrefs = CoPrefs
        mobjFlds = CustFlds
        UpdateHeaderInfo()
        m_TranType = NCDataTypes.NC_TranType.NC_TranType_WO
    End Sub
#End Region

#End Region
    ''' <summary>
    ''' Resynchronises this order's processes and components with a template order built for the
    ''' same ItemID. First it updates or deletes existing processes and components, then it adds
    ''' those found only in the template. The order is saved before the changes but not after; they
    ''' are only flagged through m_HasChanged.
    ''' </summary>
    Public Function ReloadBOM() As Boolean
        Dim oComp, oExComp As FillLineItem
        Dim iProcID As Integer
        Dim oProc, oExProc As WOProcess
        Dim oWo As WorkOrder
        If Me.Save = True Then
            If Me.ItemID = 0 Then
                modErrorHandler.RaiseError(527, "WorkOrder:ReloadBOM", "You cannot reload the BOM if you have not yet selected an item.")
            ElseIf Me.TranType <> NCDataTypes.NC_TranType.NC_TranType_WO Then
                modErrorHandler.RaiseError(521, "WorkOrder:ReloadBOM", "This will available for work orders only.")
            ElseIf (Me.status > NCDataTypes.NC_Status.NC_Status_InProduction) Then
                modErrorHandler.RaiseError(527, "WorkOrder:ReloadBOM", "You cannot reload the BOM if the work order is finished, you first must restart the work order.")
            Else
                For Each oProc In Processes
                    If (oProc.Status > NCDataTypes.NC_Status.NC_Status_InProduction) Then
                        modErrorHandler.RaiseError(527, "WorkOrder:ReloadBOM", "You cannot reload the BOM if any of the steps are finished, you first must restart the work order.")
                    End If
                Next
            End If

            ' The template order exists only to supply the current process and component layout
            ' for comparison and is discarded at the end.
            oWo = WorkOrderAdd(NCDataTypes.NC_TranType.NC_TranType_WO, objUser, TicketField, mobjPrefs, mobjFlds, 0)
            oWo.ItemID = Me.ItemID
            UpdateHeaderInfo()
            'Add all processes that are not there, and update processes
            For Each oProc In Me.Processes
                'delete if unneeded
                If oWo.Processes.Exists(oProc.ProcessID) = False Then
                    ' The process is removed while the loop is still enumerating, and GoTo GoOn
                    ' jumps straight to Next, so none of the update code runs for it.
                    Me.Processes.Delete(oProc.ProcessID)
                    GoTo GoOn
                End If
                oExProc = oWo.Processes(oProc.ProcessID)
                With oProc
                    .DefaultBin = oExProc.DefaultBin
                    .LocationID = oExProc.LocationID
                    .HasBins = oExProc.HasBins
                    .Description = oExProc.Description
                    .ProcessName = oExProc.ProcessName
                    ' Time is recomputed from this process's own TimePer, not the template's; a
                    ' TimePer of 0.5 with QtyOrdered 40 gives 20.
                    .TimeToComplete = .TimePer * Me.QtyOrdered
                    .UOM = oExProc.UOM
                End With
                'Delete all components that do not exist anymore
                For Each oComp In oProc.Components
                    If oExProc.Components.Exists(oComp.ItemID) = False Then
                        oProc.Components.DeleteLine(oComp.ItemID)
                        GoTo GoNext
                    End If
                    oExComp = oExProc.Components(oComp.ItemID)
                    'update if ok
                    With oComp
                        .Description = oExComp.Description
                        .Cost = oExComp.Cost
                        ' One-time components keep their entered quantity; others are rescaled, so
                        ' 3 per unit times QtyOrdered 40 gives 120.
                        If Not oComp.IsOneTime Then
                            .QtyOrdered = oExComp.QuantityPer * Me.QtyOrdered
                        End If
                    End With
GoNext:
                Next oComp
GoOn:
            Next oProc
            For Each oExProc In oWo.Processes
                'Add all new processes
                If Me.Processes.Exists(oExProc.ProcessID) = False Then
                    With oExProc
                        ' The result is the ProcessID the new process should be placed before, or
                        ' 0 to append it at the end.
                        iProcID = FindBeforeProcess(.ProcessID, Me, oWo)
                        Me.Processes.Load(0, .ProcessID, .ProcessName, .LocationID, .TimePer * Me.QtyOrdered, DBNull.Value, .UOM, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, oExProc, iProcID, .DefaultBin)
                    End With

                Else
                    'Add all new components
                    oProc = Me.Processes(oExProc.ProcessID)
                    For Each oComp In oExProc.Components
                        If Not oProc.Components.Exists(oComp.ItemID) Then
                            iProcID = FindBeforeComponent(oComp.ItemID, oProc, oExProc)
                            ' A before-ID of 0 is passed as an empty string, which adds the
                            ' component without a position to insert before.
                            oProc.Components.Add(oComp, "", IIf(iProcID = 0, "", CStr(iProcID)), False)
                            oProc.Components(oComp.ItemID).QtyOrdered = oComp.QuantityPer * Me.QtyOrdered
                        End If
                    Next
                End If
            Next oExProc
            m_HasChanged = True
        End If
        oProc = Nothing
        oComp = Nothing
        oWo = Nothing
    End Function

    ''' <summary>
    ''' Walks the template's processes in order. Once lProcID is found, it takes the next process's
    ''' ID and returns it only if the old order also has that process; otherwise it returns the
    ''' default 0. With a template order of 10, 20, 30, adding 20 gives 30, or 0 if the old order
    ''' lacks 30 or if 20 is last.
    ''' </summary>
    Private Function FindBeforeProcess(ByRef lProcID As Integer, ByRef OldWO As WorkOrder, ByRef NewWO As WorkOrder) As Integer
        'Look for a process that needs to be added
        'Add it before that one or at the end of the collection if it's the last one
        Dim bFound As Boolean
        Dim lOrig As Integer
        Dim lPrev As Integer
        Dim p As WOProcess
        For Each p In NewWO.Processes
            If lProcID = p.ProcessID Then
                bFound = True
            ElseIf bFound Then
                lOrig = p.ProcessID
                Exit For
            ElseIf Not bFound Then
                lPrev = p.ProcessID
            End If
        Next
        If OldWO.Processes.Exists(lOrig) Then
            FindBeforeProcess = lOrig
        End If
        p = Nothing
    End Function

    ''' <summary>
    ''' Works like FindBeforeProcess but matches components by ItemID. It returns the ItemID of the
    ''' template component that follows lCompItemID when the old process also has that component,
    ''' and 0 otherwise.
    ''' </summary>
    Private Function FindBeforeComponent(ByRef lCompItemID As Integer, ByRef OldP As WOProcess, ByRef NewP As WOProcess) As Integer
        'Look for a component that needs to be added
        'Add it before that one or at the end of the collection if it's the last one
        Dim bFound As Boolean
        Dim lOrig As Integer
        Dim lPrev As Integer
        Dim f As FillLineItem
        For Each f In NewP.Components
            If lCompItemID = f.ItemID Then
                bFound = True
            ElseIf bFound Then
                lOrig = f.ItemID
                Exit For
            ElseIf Not bFound Then
                lPrev = f.ItemID
            End If
        Next
        If OldP.Components.Exists(lOrig) Then
            FindBeforeComponent = lOrig
        End If
        f = Nothing
    End Function
    ''' <summary>
    ''' Returns True as soon as any component in any process has a nonzero Quantity, and False after
    ''' checking them all.
    ''' </summary>
    Private Function WOHasAllocation() As Boolean
        Dim oFil As FillLineItem
        Dim oProc As WOProcess
        For Each oProc In Me.Processes
            For Each oFil In oProc.Components
                If oFil.Quantity <> 0 Then
                    WOHasAllocation = True
                    Exit Function
                End If
            Next
        Next oProc
        oProc = Nothing
        oFil = Nothing
    End Function
    ''' <summary>
    ''' Runs only for a BOM-type item on a work order, and only if the item query returns a row. It
    ''' reads QuantityOnHand and AverageCost through the caller's connection and transaction, so it
    ''' can take part in that transaction.
    ''' </summary>
    Private Function UpdateAvgCosts(Optional ByRef Conn As SqlConnection = Nothing, Optional ByRef Tran As SqlTransaction = Nothing) As Boolean
        'check tran, if the operation is credit, just return.
        'Output lines get a special treatment. Their cost will be calculated from last process on.
        Dim sSQL As String
        Dim nCost, QtyOH As Double
        Dim SH As SQLHelper
        Dim ds As DataSet
        If Me.FillInfo.ItemType <> NCDataTypes.NC_ItemType.NC_ItemType_BOM Then Exit Function
        If TranType <> NCDataTypes.NC_TranType.NC_TranType_WO Then Exit Function
        sSQL = " SELECT  QuantityOnHand, AverageCost From ItemInventory " & _
               " WHERE  (NCItemInventoryID IN (" & Me.ItemID & ")) AND (NCItemTypeID = 45 OR NCItemTypeID = 10)"
        SH = New SQLHelper(False)
        ds = SH.GetDataSet(sSQL, Conn, Tran)
        If DsTableHasRows(ds, 0) = False Then Exit Function
        ' Unit cost is the summed cost divided by the output quantity, so 250 over 10 gives 25; a
        ' zero quantity leaves Cost unchanged to avoid dividing by zero.
        If Me.FillInfo.Quantity <> 0 Then Me.FillInfo.Cost = GetSumCost() / Me.FillInfo.Quantity
        QtyOH = CDbl(ds.Tables(0).Rows(0).Item(0))
        nCost = CDbl(ds.Tables(0).Rows(0).Item(1))
        UpdateFillLineItemAvgCost(Me.FillInfo, Me.ItemID, nCost, QtyOH, Conn, Tran)
    End Function

End Class
