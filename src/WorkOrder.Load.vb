' Rebuilds this work order from the database and returns it. The caller must have view rights for
' the transaction type, or nothing is loaded. One stored procedure returns several result tables.
' Table 0 is a flat join read row by row: changes in process, component and lot keys decide when a
' new process, component line, fill bin or lot is created. Later tables add finished-item bins and
' lots, process bin flags, sales order and dependency data. A second procedure adds assigned
' times, then the object is marked loaded and current quantities are saved as originals.
Imports System.Web

Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports AOSecurity

Imports PriteNex.Modularization.BusinessContracts
Imports PriteNex.Modularization.Common

Partial Public Class WorkOrder
    ''' <summary>
    ''' Returns Nothing when the rights check fails and leaves the current state untouched.
    ''' Otherwise it clears and refills this instance and returns Me. Any exception is rethrown
    ''' after Finally closes the helper's connection.
    ''' </summary>
    Public Function Load(ByVal TranType As NCDataTypes.NC_TranType, ByVal DocNo As Integer, Optional ByRef IsNewObject As Boolean = True) As WorkOrder
        Dim sSQL As String = ""
        Dim sComps As String = ""
        Dim newComponent As FillLineItem = Nothing
        Dim objDAL As cDAL
        Dim ds As DataSet
        Dim newFillBin As FillBin = Nothing
        Dim newLot As Lot = Nothing
        ' prevItem, prevLot, prevLineNo and prevComp hold the key of the last group seen. A child
        ' object is created only when that key changes, so the rows must arrive grouped by
        ' process, then component, then lot.
        Dim prevItem As Integer = 0
        Dim prevLot As Integer = 0
        Dim prevLineNo As Integer
        Dim prevComp As Integer
        ' Ensures header fields are taken from the first row of table 0 only, since every joined
        ' row repeats them.
        Dim bHeaderLoaded As Boolean
        Dim prevDep As Dep = Nothing
        Dim objSQLH As New SQLHelper

        Dim counter As Integer
        Try
            ' Checked before Clear() so that a denied request does not wipe an already loaded
            ' order.
            If Not App.UserHasRights(objUser, TranType, NCDataTypes.AccessLevel.View, True) Then
                Load = Nothing
                Exit Function
            End If

            Clear()
            ' Stays False until every table has been applied, so code reading the flag mid-load
            ' sees the order as not loaded.
            m_IsLoaded = False
            ' DocNo and TranType are numeric, so concatenating them yields a plain two-argument
            ' exec call.
            sSQL = " exec sp_LoadWO " & DocNo & "," & TranType

            objDAL = New cDAL
            ds = objSQLH.GetDataSet(sSQL, Nothing, Nothing, Nothing, True)
            ' Holds the process that components attach to. If the first row's WOProcessID equals
            ' 0, no process is loaded from it and its components go to this unattached instance.
            Dim newWOProcess As New WOProcess(TicketField, mobjPrefs, mobjFlds)

            'Assert: ds.Tables(0) contains WorkOrder Definition
            If ds.Tables.Count = 0 Then
                ' Only a completely empty result is rejected here. The steps below read tables 1,
                ' 2 and 4 to 7 directly and expect them to exist.
                Throw New Exception("WO load:- DocNo " & DocNo & " cannot be found.")
            End If

            For counter = 0 To ds.Tables(0).Rows.Count - 1
                If Not bHeaderLoaded Then
                    With ds.Tables(0).Rows(counter)
                        Me.TranType = TranType
                        m_WOID = CInt(.Item("WOID"))
                        m_DocNo = DocNo
                        m_DocDate = CDate(.Item("WODate"))
                        m_DrillDownRef = Nlz(.Item("WODrillDownRef"), 0I)
                        m_ItemFullName = Nlz(.Item("FGName"), "")
                        m_WODescription = Nlz(.Item("SalesDesc"), "")
                        m_DueDate = CDate(.Item("WODueDate"))
                        m_RecInfo.ModifiedDate = Nlz(.Item("WOLastModified"), Now())
                        m_RecInfo.CreatedDate = Nlz(.Item("WODateCreated"), Now())
                        m_RecInfo.ModifiedBy = Nlz(.Item("WOModifiedBy"), "N/A")
                        m_RecInfo.CreatedBy = Nlz(.Item("WOCreatedBy"), "N/A")
                        m_ItemID = Nlz(.Item("WOItemID"), 0I)
                        ' Ordered and produced quantities are scaled by m_Factor. With m_Factor of
                        ' 2, a stored 10 becomes 20.
                        m_QtyOrdered = Nlz(.Item("WOQtyOrdered"), 0I) * m_Factor
                        m_FI.Quantity = Nlz(.Item("WOQtyProduced"), 0I) * m_Factor
                        m_Instructions = Nlz(.Item("WONotes"), "")
                        m_Memo = Nlz(.Item("WOMemo"), "")
                        m_EnteredBy = Nlz(.Item("WOEnteredBy"), "")

                        mobjFlds.LoadValues(ds, 0, counter, CustomFieldTable, Me)

                        bHeaderLoaded = True
                        ' Snapshots m_NCOnly as it stands after Clear(), since this row does not
                        ' set it.
                        m_PrevNCOnly = m_NCOnly
                        ' The finished-item line is marked as the dependency source, and its
                        ' conversion rate is fixed at 1. Its bin and lot quantities below
                        ' therefore stay in stored units.
                        m_FI.ItemID = CInt(ds.Tables(0).Rows(counter)("WOItemID"))
                        m_FI.IsSerialized = CBool(ds.Tables(0).Rows(counter)("FGHasLots"))
                        m_FI.ItemType = ds.Tables(0).Rows(counter)("FGItemType")
                        m_FI.ConversionRate = 1
                        m_FI.UOM = CInt(ds.Tables(0).Rows(counter)("NCUnitOfMeasureID"))
                        m_FI.Dependency.IsSource = True

                    End With

                End If
                ' A new process starts whenever WOProcessID differs from the previous row.
                ' Resetting prevComp makes the first component of the new process start a fresh
                ' line, even if it has the same item as the last one.
                If prevLineNo <> ds.Tables(0).Rows(counter)("WOProcessID") _
                Then
                    With ds.Tables(0).Rows(counter)
                        newWOProcess = Processes.Load(.Item("WOProcTblID"), .Item("WOProcessID"), .Item("ProcessName"), .Item("WOPLocID"), .Item("WOPTimeToBudget"), .Item("WOPTimeToActual"), .Item("WOPTimeUOMID"), .Item("WOPDateTimeStarted"), .Item("WOPDateTimeEnded"), .Item("WOPDateTimeToStart"), .Item("WOPDateTimeToEnd"), Nothing, 0, .Item("DefaultBin"))
                        ' A process with an end time counts as finished and one with only a start
                        ' time counts as in production. With neither, PriorStatus keeps what
                        ' Processes.Load gave it.
                        If Not IsDBNull(ds.Tables(0).Rows(counter)("WOPDateTimeEnded")) Then
                            newWOProcess.PriorStatus = NCDataTypes.NC_Status.NC_Status_Finished

                        ElseIf Not IsDBNull(ds.Tables(0).Rows(counter)("WOPDateTimeStarted")) Then
                            newWOProcess.PriorStatus = NCDataTypes.NC_Status.NC_Status_InProduction
                        End If
                        newWOProcess.Description = Nlz(.Item("ProcessDescription"), "")
                        newWOProcess.Comment = Nlz(.Item("WOPNotes"), "")
                        newWOProcess.DefaultBin = ds.Tables(0).Rows(counter)("DefaultBin")

                        prevLineNo = CInt(ds.Tables(0).Rows(counter)("WOProcessID"))
                        prevComp = 0
                    End With

                End If
                If Not IsDBNull(ds.Tables(0).Rows(counter)("WOCID")) Then
                    ' Components are grouped by item within a process. The same item appearing
                    ' again after a different item in that process adds a second line.
                    If prevComp <> ds.Tables(0).Rows(counter)("WOCItemID") Then
                        With ds.Tables(0).Rows(counter)
                            newComponent = newWOProcess.Components.AddLine(.Item("WOCItemID"), Nlz(.Item("WOCDesc"), ""), 0.0#, 0.0#, 0, 0, False, 0)

                            newComponent.UOM = ds.Tables(0).Rows(counter)("WOCUOMID")
                            newComponent.ConversionRate = ds.Tables(0).Rows(counter)("WOCConvRate")
                            ' Required and used quantities are converted for display with the
                            ' line's conversion rate, then scaled by m_Factor.
                            newComponent.QtyOrdered = GetDisplayQty((newComponent.ConversionRate), ds.Tables(0).Rows(counter)("WOCQtyRequired"), 1) * m_Factor
                            newComponent.Quantity = GetDisplayQty((newComponent.ConversionRate), ds.Tables(0).Rows(counter)("WOCQtyUsed"), 1) * m_Factor
                            newComponent.Cost = GetDisplayAmount((newComponent.ConversionRate), ds.Tables(0).Rows(counter)("WOCStandardCost"), -1, 1)
                            newComponent.OriginalQty = newComponent.Quantity
                            ' QuantityPer is required quantity per ordered unit. Required 20
                            ' against 10 ordered gives 2. With nothing ordered, the division is
                            ' skipped.
                            If m_QtyOrdered <> 0 Then
                                newComponent.QuantityPer = newComponent.QtyOrdered / m_QtyOrdered
                            End If
                            newComponent.IsCosted = ds.Tables(0).Rows(counter)("WOCIsCosted")
                            newComponent.Index = ds.Tables(0).Rows(counter)("WOCID")
                            newComponent.IsOneTime = ds.Tables(0).Rows(counter)("IsOneTime")
                            newComponent.FillBins.DefaultBin = ds.Tables(0).Rows(counter)("DefaultBin")
                            newComponent.NameNumber = ds.Tables(0).Rows(counter)("CompName")
                            newComponent.IsSerialized = ds.Tables(0).Rows(counter)("CompHasLots")
                            newComponent.ItemType = ds.Tables(0).Rows(counter)("CompItemType")
                            mobjFlds.LoadValues(ds, 0, counter, newComponent.CustomFieldTable, newComponent)

                            If IsItemCounted((newComponent.ItemType)) Then
                                ' sComps is a comma list with a leading comma. Appending ","
                                ' before the search lets the last entry match too. For example,
                                ' ",5,12," contains ",12,", so 12 is not added twice.
                                If InStr(sComps & ",", "," & newComponent.ItemID & ",") = 0 Then sComps = sComps & "," & newComponent.ItemID
                            End If

                            prevComp = CInt(ds.Tables(0).Rows(counter)("WOCItemID"))
                            ' Resetting prevItem makes the first bin row of this new component
                            ' always create a bin.
                            prevItem = 0
                        End With

                    End If
                    If Not IsDBNull(ds.Tables(0).Rows(counter)("ItemLotID")) Then
                        'Bins
                        If prevItem <> ds.Tables(0).Rows(counter)("ItemLotID") Then
                            With ds.Tables(0).Rows(counter)
                                newFillBin = newComponent.FillBins.Add(.Item("ItemLotbinID"))
                                ' Component bin quantities are negated after scaling, so a stored
                                ' -4 with m_Factor 1 shows as 4.
                                newFillBin.Quantity = GetDisplayQty((newComponent.ConversionRate), ds.Tables(0).Rows(counter).Item("ItemLotQty") * m_Factor * -1, 1)
                                newFillBin.Index = CInt(ds.Tables(0).Rows(counter)("ItemLotID"))
                                prevItem = CInt(ds.Tables(0).Rows(counter)("ItemLotID"))
                            End With

                        End If
                    End If
                    If Not IsDBNull(ds.Tables(0).Rows(counter)("ILNoNumber")) Then
                        'Lots
                        With ds.Tables(0).Rows(counter)
                            ' Each lot row attaches to the bin created most recently. The lot
                            ' comment comes from ILNoComment when present, otherwise from the item
                            ' Description. IIf evaluates both Nlz calls either way.
                            newLot = newFillBin.Lots.AddLot(.Item("ILNoNumber"), IIf(IsDBNull(ds.Tables(0).Rows(counter)("ILNoComment")), Nlz(.Item("Description"), ""), Nlz(.Item("ILNoComment"), "")), .Item("Expiry"), GetDisplayQty((newComponent.ConversionRate), ds.Tables(0).Rows(counter).Item("ILNoQuantity") * m_Factor * -1, 1), Nlz(.Item("ILNoPartOf"), ""), "", "", "", "", "", True, True, Nothing, Nothing)
                            mobjFlds.LoadValues(ds, 0, counter, newLot.ItemLot.CustomFieldTable, newLot.ItemLot)
                            newLot.Index = CInt(ds.Tables(0).Rows(counter)("ILNoID"))
                        End With
                    End If
                End If
            Next

            'Serialized items
            If ds.Tables(1).Rows.Count > 0 Then
                prevLot = 0
                For counter = 0 To ds.Tables(1).Rows.Count - 1
                    If Not IsDBNull(ds.Tables(1).Rows(counter)("ItemLotID")) Then
                        'Bins
                        If prevLot <> ds.Tables(1).Rows(counter)("ItemLotID") Then
                            newFillBin = m_FI.FillBins.Add(ds.Tables(1).Rows(counter)("ItemLotbinID"))
                            newFillBin.Quantity = GetDisplayQty((m_FI.ConversionRate), ds.Tables(1).Rows(counter)("ItemLotQty") * m_Factor, 1)
                            newFillBin.Index = CInt(ds.Tables(1).Rows(counter)("ItemLotID"))
                            prevLot = CInt(ds.Tables(1).Rows(counter)("ItemLotID"))
                        End If
                    End If
                    If Not IsDBNull(ds.Tables(1).Rows(counter)("ILNoNumber")) Then
                        'Lots
                        With ds.Tables(1).Rows(counter)
                            newLot = newFillBin.Lots.AddLot(.Item("ILNoNumber"), IIf(IsDBNull(ds.Tables(1).Rows(counter)("ILNoComment")), Nlz(.Item("Description"), ""), Nlz(.Item("ILNoComment"), "")), .Item("Expiry"), GetDisplayQty((m_FI.ConversionRate), ds.Tables(1).Rows(counter).Item("ILNoQuantity") * m_Factor, 1), Nlz(.Item("ILNoPartOf"), ""), "", "", "", "", "", True, True, Nothing, Nothing)
                            mobjFlds.LoadValues(ds, 1, counter, newLot.ItemLot.CustomFieldTable, newLot.ItemLot)
                            newLot.Index = CInt(ds.Tables(1).Rows(counter)("ILNoID"))
                        End With
                    End If
                Next

            End If

            If ds.Tables(2).Rows.Count > 0 Then
                'Update Processes HasBins flag to indicate that Bins are not available and therefore need to get them 
                'from Production Transfer 
                For counter = 0 To ds.Tables(2).Rows.Count - 1
                    ' Processes are looked up by WOProcessID as a string key. HasBins is True only
                    ' when the returned count exceeds 1.
                    Processes(CStr(ds.Tables(2).Rows(counter)("WOProcessID"))).HasBins = ds.Tables(2).Rows(counter)("HasBins") > 1
                Next
                If IsItemCounted((m_FI.ItemType)) Then
                    If InStr(sComps & ",", "," & m_ItemID & ",") = 0 Then sComps = sComps & "," & m_ItemID

                End If
                ' The finished item's default bin and parent link are set only when table 2 has
                ' rows.
                m_FI.FillBins.DefaultBin = DefaultBin
                m_FI.FillBins.Parent = m_FI
            End If

            Dim tmptbl As DataTable

            'Load Dependency for SO Used to produce FG
            tmptbl = ds.Tables(4)
            If tmptbl.Rows.Count > 0 Then
                Dim lSONo As Integer
                For counter = 0 To tmptbl.Rows.Count - 1
                    ' Each row overwrites m_SONo, so the last row's DocNo wins. Table 7 may
                    ' overwrite it again below.
                    lSONo = tmptbl.Rows(counter)("DocNo")
                    m_SONo = lSONo
                Next
            End If

            'Load Dependencies for Components Used
            tmptbl = ds.Tables(5)
            If tmptbl.Rows.Count > 0 Then
                Dim lQty As Double
                For counter = 0 To tmptbl.Rows.Count - 1
                    ' Outstanding quantity is ordered minus shipped, floored at zero. Ordered 10
                    ' and shipped 12 gives 0, not -2.
                    lQty = tmptbl.Rows(counter)("Ordered") - tmptbl.Rows(counter)("Shipped")
                    If lQty < 0 Then lQty = 0
                    prevDep = LoadDep(True, _
                             (tmptbl.Rows(counter)("DepID")), _
                            (tmptbl.Rows(counter)("SourceID")), _
                            (tmptbl.Rows(counter)("SourceTranType")), _
                            (tmptbl.Rows(counter)("SourceDate")), _
                            (tmptbl.Rows(counter)("SourceLineNo")), _
                            (tmptbl.Rows(counter)("DepItemID")), _
                            (tmptbl.Rows(counter)("TargetID")), _
                            (tmptbl.Rows(counter)("TargetTranType")), _
                            (tmptbl.Rows(counter)("TargetDate")), _
                            (tmptbl.Rows(counter)("TargetLineNo")), _
                            (tmptbl.Rows(counter)("Quantity")), _
                            (tmptbl.Rows(counter)("Locked")), _
                            lQty, True, Nothing)

                    ' These dependencies all hang on the finished-item line, not on individual
                    ' components.
                    m_FI.Dependency.Add(prevDep)

                Next
            End If

            'Load Dependencies for Processing of Components if exists
            tmptbl = ds.Tables(6)
            If tmptbl.Rows.Count > 0 Then
                For counter = 0 To tmptbl.Rows.Count - 1

                    ' The process is found by the dependency's TargetLineNo. The dependency is
                    ' kept only if that process has a component line for DepItemID.
                    newWOProcess = Processes(CStr(tmptbl.Rows(counter)("TargetLineNo")))

                    If newWOProcess.Components.Exists(tmptbl.Rows(counter)("DepItemID")) Then
                        newComponent = newWOProcess.Components(CInt(tmptbl.Rows(counter)("DepItemID")))
                        ' The quantity is converted with the component's conversion rate, and the
                        ' outstanding quantity is passed as 0, unlike the finished-item
                        ' dependencies above.
                        prevDep = LoadDep(False, _
                                 CInt(tmptbl.Rows(counter)("DepID")), _
                                CInt(tmptbl.Rows(counter)("SourceID")), _
                                CInt(tmptbl.Rows(counter)("SourceTranType")), _
                                CDate(tmptbl.Rows(counter)("SourceDate")), _
                                CShort(tmptbl.Rows(counter)("SourceLineNo")), _
                                CInt(tmptbl.Rows(counter)("DepItemID")), _
                                CInt(tmptbl.Rows(counter)("TargetID")), _
                                CInt(tmptbl.Rows(counter)("TargetTranType")), _
                                CDate(tmptbl.Rows(counter)("TargetDate")), _
                                CShort(tmptbl.Rows(counter)("TargetLineNo")), _
                                GetDisplayQty((newComponent.ConversionRate), tmptbl.Rows(counter)("Quantity"), 1), _
                                CBool(tmptbl.Rows(counter)("Locked")), _
                                0, True, Nothing)
                        newComponent.Dependency.Add(prevDep)
                    End If

                Next
            End If

            'Load SO Details 
            tmptbl = ds.Tables(7)
            If (Not tmptbl Is Nothing) Then
                If tmptbl.Rows.Count > 0 Then
                    ' Only the first row of table 7 is used. It replaces the header's sales order
                    ' number and also replaces the description read from the header.
                    m_SONo = Nlz((tmptbl.Rows(0).Item("SOID")), 0I)
                    m_CustomerID = Nlz((tmptbl.Rows(0).Item("SOCustomerID")), 0I)
                    m_CustomerName = Nlz((tmptbl.Rows(0).Item("FullName")), "")
                    m_WODescription = Nlz((tmptbl.Rows(0).Item("SOIDesc")), "")
                End If
            End If

            ds = Nothing 'Memory Mgt.

            ' A second call returns assigned process times. Each row is routed to its process by
            ' APLineNo used as a string key.
            ds = objSQLH.GetDataSet("sp_LoadAssignProcess " & CStr(TranType) & "," & CStr(DocNo), Nothing, Nothing, Nothing, True)
            If DsTableHasRows(ds, 0) Then
                'Update Processes AssignPrcs indicator
                For Each drRow As DataRow In ds.Tables(0).Rows
                    With drRow
                        newWOProcess = Processes(CStr(.Item("APLineNo")))
                        newWOProcess.AssignedTime.Load(drRow)
                    End With
                Next
            End If

            m_IsLoaded = True
            ' Change tracking is reset after loading so that the values just loaded are not
            ' reported as user edits. Header information is refreshed afterwards.
            ResetHasChanged(False)
            UpdateHeaderInfo()

            ' Availability is reloaded before the original quantities are captured below.
            ReloadAvailable(0)
            'Set the OriginalQuantities
            m_FI.OriginalQty = m_FI.Quantity
            If m_FI.Quantity <> 0 Then
                ' QuantityPer for the finished item is total cost per produced unit. A sum cost of
                ' 50 over 10 produced gives 5. With zero produced, the division is skipped.
                m_FI.QuantityPer = Me.GetSumCost / m_FI.Quantity
            End If

            Dim counter2 As Integer

            ' These collections are 1-based. Each bin and lot records its loaded quantity as
            ' OriginalQty, which is the baseline for later comparisons.
            For counter = 1 To m_FI.FillBins.Count
                newFillBin = m_FI.FillBins(counter)
                newFillBin.OriginalQty = newFillBin.Quantity
                For counter2 = 1 To newFillBin.Lots.Count
                    newLot = newFillBin.Lots(counter2)
                    newLot.OriginalQty = newLot.Quantity
                Next
            Next

            For counter = 1 To Processes.Count
                newWOProcess = Processes(counter)
                ' Each process also snapshots its component quantities, matching what was done for
                ' the finished item above.
                newWOProcess.Components.UpdatePrevQty(False)
            Next

            Return Me

        Catch Ex As Exception
            ' A bare Throw keeps the original stack trace.
            Throw
        Finally
            ds = Nothing
            ' Runs on every exit, including the early return when rights are denied, so the
            ' helper's connection is always closed.
            objSQLH.CloseConnection()
        End Try
    End Function
End Class
