' Splits a work order in two: a new order of the same transaction type and item takes part of the
' remaining quantity, its header, custom fields, processes and components, and this instance is
' then reloaded as that new order. Split first trims this order's produced fill bins or lots and,
' if asked, component allocations, then finishes and saves this order before building and saving
' the new one. ReplaceComponent swaps a component in processes not yet complete. MoveQuantities
' merges all fill bins into the default bin and returns a batch of stored-procedure calls to
' persist the result. ParsePipe splits a string at its last pipe.
Imports System.Data.SqlClient
Partial Public Class WorkOrder

#Region " Property Transfer "

    ''' <summary>
    ''' Returns True only when both orders save; every exit after FinishAll is reached clears
    ''' InSplit first.
    ''' </summary>
    Public Function Split_Renamed(ByRef NewQty As Double, ByRef Reallocate As Boolean) As Boolean
        Dim pFillInfo_Dependency As Dep
        Dim lResult As Boolean
        Dim iDoc As WorkOrder
        Dim fb As FillBin
        Dim fb2 As FillBin
        Dim fli1 As FillLineItem
        Dim fli2 As FillLineItem
        Dim aproc As WOProcess
        Dim newProc As WOProcess
        Dim lQtyNeeded As Double
        Dim lQty As Double
        Dim l1 As Lot
        Dim l2 As Lot
        Dim qw As Double

        ' A split is refused when nothing is asked for or when the whole ordered quantity is asked
        ' for.
        If NewQty = 0 Or QtyOrdered - NewQty = 0 Then
            'Raise error here 
            RaiseError(527, "WorkOrder:Split", "In order to split a work order you must have remaining quantity to produce.")
        End If
        'Clone this instance.  Verify it has the qty remaining by removing items
        iDoc = New WorkOrder(TicketField, mobjPrefs, mobjFlds)
        iDoc.AddNew(TranType)
        iDoc.ItemID = ItemID
        iDoc.Processes.DeleteAll()
        'Check quantity of the existing work order
        lQty = NewQty
        ' lQty is how much of the requested quantity exceeds what is still unproduced. Example:
        ' ordered 100, produced 30, NewQty 80 gives 80 - 70 = 10 units to take back from this
        ' order's produced stock.
        lQty = NewQty - (QtyOrdered - QtyProduced)

        If lQty > 0 Then
            'Reduce this order's quantities
            'Check the quantity to produce first 
            If FillInfo.FillBins.Count > 1 And Not FillInfo.HasLots Then
                For Each fb In FillInfo.FillBins
                    fb2 = iDoc.FillInfo.FillBins.Add(fb.BinID)
                    If fb.Quantity <= lQty Then
                        fb2.Quantity = fb.Quantity
                        FillInfo.FillBins.Delete(fb.BinID)
                    Else
                        fb.Quantity = fb.Quantity - lQty
                        fb2.Quantity = lQty
                    End If
                    lQty = lQty - fb2.Quantity
                    If lQty <= 0 Then Exit For
                Next
            ElseIf FillInfo.HasLots Then
                ' Lot-tracked stock is moved lot by lot with the same lot/serial, and both loops
                ' stop once lQty reaches zero.
                For Each fb In FillInfo.FillBins
                    fb2 = iDoc.FillInfo.FillBins.Add(fb.BinID)
                    For Each l1 In fb.Lots
                        l2 = fb2.Lots.AddLot(l1.ItemLot.LotSer, "", Date.MinValue, 0, "", "", "", "", "", "", True, False, Nothing, Nothing)
                        If l1.Quantity <= lQty Then
                            l2.Quantity = l1.Quantity
                            fb.Lots.Remove(l1.ItemLot.LotSer)
                        Else
                            l1.Quantity = l1.Quantity - lQty
                            l2.Quantity = lQty
                        End If
                        lQty = lQty - l2.Quantity
                        If lQty <= 0 Then Exit For
                    Next
                    If lQty <= 0 Then Exit For
                Next
            Else
                ' With ordered 100 and NewQty 80, QtyProduced becomes 20.
                QtyProduced = QtyOrdered - NewQty
            End If
        End If

        If Reallocate = True Then
            'Reallocate the quantities by totaling the quantities in the lost lot.
            'If we are splitting a work order, all lots are no longer available and should go to the new work
            ' order.  Any orphan quantities should be added to the fill info's fill bins as if we were de-producing
            ' the existing work order (making it less pofitable).
            For Each aproc In Processes
                For Each fli1 In aproc.Components
                    ' Only components whose issued quantity differs from QtyProduced × QuantityPer
                    ' are touched; that product is the amount walked off their bins or lots.
                    If fli1.Quantity <> QtyProduced * fli1.QuantityPer Then
                        lQtyNeeded = QtyProduced * fli1.QuantityPer
                        If fli1.FillBins.Count > 1 And Not fli1.HasLots Then
                            For Each fb In fli1.FillBins
                                ' Example: needed 6 over bins of 4 and 5: the 4 bin is deleted,
                                ' leaving 2 needed, and the 5 bin drops to 3.
                                If fb.Quantity <= lQtyNeeded Then
                                    qw = fb.Quantity
                                    fli1.FillBins.Delete(fb.BinID)
                                Else
                                    'Only take the quantity we need
                                    qw = lQtyNeeded
                                    fb.Quantity = fb.Quantity - lQtyNeeded
                                End If
                                lQtyNeeded = lQtyNeeded - qw
                                If lQtyNeeded <= 0 Then Exit For
                            Next
                        ElseIf fli1.HasLots Then
                            For Each fb In fli1.FillBins
                                For Each l1 In fb.Lots
                                    If l1.Quantity <= lQtyNeeded Then
                                        qw = l1.Quantity
                                        fb.Lots.Remove(l1.ItemLot.LotSer)
                                    Else
                                        l1.Quantity = l1.Quantity - lQtyNeeded
                                        qw = lQtyNeeded
                                    End If
                                    lQtyNeeded = lQtyNeeded - qw
                                    If lQtyNeeded <= 0 Then Exit For
                                Next
                                If lQtyNeeded <= 0 Then
                                    Exit For
                                End If
                            Next
                        Else
                            'Just reset the non-lot quantities
                            fli1.Quantity = QtyProduced * fli1.QuantityPer
                        End If
                    End If
                Next
            Next
        End If
        ' InSplit stays set only while this order is finished and saved.
        InSplit = True
        If FinishAll() <> True Then
            InSplit = False
            Exit Function
        End If
        If Not Save() Then
            InSplit = False
            GoTo funcReturn
        End If
        iDoc.IsLoaded = False
        With iDoc
            ' The new order gets whatever of this order's ordered quantity is left unproduced
            ' after FinishAll and Save have run.
            .QtyOrdered = QtyOrdered - QtyProduced
            .Instructions = Instructions
            .Memo = Memo
            .EnteredBy = EnteredBy
        End With
        Dim qtos As Double
        'Now re-allocate existing quantities across dependencies
        qtos = iDoc.QtyOrdered
        For Each pFillInfo_Dependency In m_FI.Dependency
            ' The walk stops at the first dependency with no required amount.
            If pFillInfo_Dependency.Required > 0.0# Then
                ' Example: qtos 20 against dependencies of 15, 10 and 8: the 15 is kept here,
                ' leaving 5; the 10 drops to 10 - 5 = 5 and is added to the new order; the 8 is
                ' added unchanged because qtos is then 0.
                If pFillInfo_Dependency.Quantity > qtos And qtos > 0 Then
                    lQty = pFillInfo_Dependency.Quantity
                    pFillInfo_Dependency.Quantity = qtos
                    pFillInfo_Dependency.Quantity = lQty - pFillInfo_Dependency.Quantity
                    pFillInfo_Dependency.Index = 0
                    iDoc.FillInfo.Dependency.Add(pFillInfo_Dependency)
                    qtos = 0
                ElseIf qtos = 0 Then
                    lQty = pFillInfo_Dependency.Quantity
                    pFillInfo_Dependency.Quantity = 0.0#
                    pFillInfo_Dependency.Quantity = lQty
                    pFillInfo_Dependency.Index = 0
                    iDoc.FillInfo.Dependency.Add(pFillInfo_Dependency)
                Else
                    qtos = qtos - pFillInfo_Dependency.Quantity
                End If
            Else
                Exit For
            End If
        Next
        ' Custom fields and the drill-down reference carry over before any lines are added.
        mobjFlds.CloneCustomFields(CustomFieldTable, Me, iDoc)
        iDoc.DrillDownRef = DrillDownRef
        For Each aproc In Processes
            ' Processes are loaded with a zero ID and no dates or status values, so the new order
            ' starts them fresh.
            newProc = iDoc.Processes.Load( _
            0, _
            aproc.ProcessID, _
            aproc.ProcessName, _
            aproc.LocationID, _
            aproc.TimeToComplete, _
            System.DBNull.Value, _
            aproc.UOM, _
            System.DBNull.Value, _
            System.DBNull.Value, _
            System.DBNull.Value, _
            System.DBNull.Value, _
            Nothing, _
            0, _
            0)
            For Each fli1 In aproc.Components
                ' Components start with zero quantities, and only their ordered quantity is
                ' derived. Example: new order quantity 20 and QuantityPer 2.5 give 50.
                fli2 = newProc.Components.AddLine(fli1.ItemID, fli1.Description, 0, 0, 0, 0, False, 0)
                fli2.UOM = fli1.UOM
                fli2.ConversionRate = fli1.ConversionRate
                fli2.QuantityPer = fli1.QuantityPer
                fli2.QtyOrdered = iDoc.QtyOrdered * fli2.QuantityPer
                fli2.Cost = fli1.Cost
                fli2.IsCosted = fli1.IsCosted
                fli2.FillBins.DefaultBin = fli1.FillBins.DefaultBin
                fli2.NameNumber = fli1.NameNumber
                fli2.IsSerialized = fli1.IsSerialized
                fli2.ItemType = fli1.ItemType
                mobjFlds.CloneCustomFields(fli2.CustomFieldTable, fli1, fli2)
            Next
        Next
        'Double Save 
        iDoc.IsLoaded = True
        If Not iDoc.Save() Then
            InSplit = False
            GoTo funcReturn
        End If
        ' This instance now becomes the new order, so callers holding it see the split-off order
        ' afterwards.
        Load(iDoc.TranType, iDoc.DocNo, True)
        InSplit = False

        lResult = True
funcReturn:
        iDoc = Nothing
        fli1 = Nothing
        fli2 = Nothing
        aproc = Nothing
        newProc = Nothing
        Return lResult
    End Function
    ''' <summary>
    ''' Returns how many processes had the old component replaced; ByRef IDs are only read.
    ''' </summary>
    Public Function ReplaceComponent(ByRef OldCompID As Integer, ByRef NewCompID As Integer) As Integer
        'We need to check all the processes to see if the old part was used
        'If it was then it should be in their components collectioin.  Simply replace it there.
        Dim lQty As Double
        Dim cCnt As Integer
        Dim fli As FillLineItem
        For Each p As WOProcess In Processes
            ' Only processes below complete status are changed, and only where nothing of the old
            ' component has been issued.
            If p.Status < NC_Status.NC_Status_Complete Then
                If p.Components.Exists(OldCompID) Then
                    fli = p.Components(CStr(OldCompID))
                    If fli.Quantity = 0 Then
                        lQty = fli.QtyOrdered
                        cCnt += 1
                        p.Components.DeleteLine(OldCompID)
                        ' If the new component is already present, the old line's ordered quantity
                        ' is added to it rather than creating a duplicate line.
                        If p.Components.Exists(NewCompID) = False Then
                            fli = p.Components.AddLine(NewCompID, "", 0, 0, 0, 0, False, 0)
                            fli.QtyOrdered = lQty
                        Else
                            fli = p.Components(NewCompID)
                            fli.QtyOrdered = fli.QtyOrdered + lQty
                        End If
                    End If
                End If
            End If

        Next p
        Return cCnt
    End Function
#End Region
    ''' <summary>
    ''' The returned string is a semicolon-joined batch for the caller to run; Conn and Tran are
    ''' only passed to AddLot.
    ''' </summary>
    Private Function MoveQuantities(Optional ByRef Conn As SqlConnection = Nothing, Optional ByRef Tran As SqlTransaction = Nothing) As String
        'moves the work orders quantities from the fill bins into this new items
        Dim fb As FillBin
        Dim fb2 As FillBin
        Dim l1 As Lot
        Dim l2 As Lot
        Dim lKey As cFields
        Dim cf As cField
        Dim lQty As Double
        Dim lTemp As String = ""
        ' lKey maps each lot/serial to the first Lot seen with it, and later lots of the same
        ' number add their quantity to that object.
        lKey = New cFields
        If FillInfo.HasLots Then
            For Each fb In FillInfo.FillBins
                For Each l1 In fb.Lots
                    If Not lKey.Exists(l1.ItemLot.LotSer) Then
                        lKey.Add(l1.ItemLot.LotSer, "System.Type.Array", l1)
                    Else
                        l2 = lKey.Item(l1.ItemLot.LotSer).Value
                        l2.Quantity = l2.Quantity + l1.Quantity
                    End If
                    fb.Lots.Remove(l1.ItemLot.LotSer)
                Next
                FillInfo.FillBins.Delete(fb.BinID)
            Next
            ' Example: lot A with 3 in one bin and 2 in another becomes a single lot A of 5 in the
            ' default bin, keeping the first lot's comment, expiry and PartOf.
            fb = FillInfo.FillBins.Add(DefaultBin)
            For Each cf In lKey.Items
                l2 = lKey(cf.Name).Value
                l1 = fb.Lots.AddLot(l2.ItemLot.LotSer, l2.Comment, l2.ItemLot.Expiry, 0, l2.PartOf, "", "", "", "", "", True, False, Conn, Tran)
                l1.Quantity = l2.Quantity
            Next
        Else
            'Spool up the items
            For Each fb In FillInfo.FillBins
                ' Without lots, bin quantities are simply summed into one default bin.
                lQty = lQty + fb.Quantity
                FillInfo.FillBins.Delete(fb.BinID)
            Next
            fb = FillInfo.FillBins.Add(DefaultBin)
            fb.Quantity = lQty
        End If
        ' Bins deleted above are removed in the database first, then deleted lot numbers, then
        ' each remaining bin and its lots are rewritten.
        For Each fb In m_FI.FillBins.DeletedItems
            lTemp = lTemp & ";exec sp_DeleteItemLot " & m_DocNo & "," & CStr(m_TranType) & "," & m_ItemID & "," & fb.BinID & ",0,0,0"
        Next
        'Update the item record
        For Each fb In m_FI.FillBins
            For Each l1 In fb.Lots.DeletedItems
                lTemp = lTemp & ";exec sp_DeleteItemLotNumbers " & m_DocNo & "," & CStr(m_TranType) & "," & m_ItemID & "," & fb.BinID & ",0,0,0," & FixField(l1.ItemLot.LotSer, NCDataTypes.NCFieldType.ncString)
            Next
            ' Stored quantities are scaled by m_Factor; lot quantities also go through GetSaveQty
            ' with the fill info's conversion rate.
            lTemp = lTemp & ";exec sp_UpdateItemLot " & m_DocNo & "," & CStr(m_TranType) & "," & m_ItemID & "," & fb.BinID & ",0,0,0," & FixField(Date.Now, NCDataTypes.NCFieldType.ncDate) & ",NULL," & (fb.Quantity * m_Factor)
            For Each l1 In fb.Lots
                lTemp = lTemp & ";exec sp_UpdateItemLotNumbers " & m_DocNo & "," & CStr(m_TranType) & "," & m_ItemID & "," & fb.BinID & ",0,0,0," & FixValue(l1.ItemLot.LotSer, "String", 0) & "," & FixValue(l1.Comment, "String", 0) & "," & GetSaveQty(m_FI.ConversionRate, l1.Quantity * m_Factor, 1) & ",'" & Now & "','" & Now & "'," & FixField(l1.PartOf, NCDataTypes.NCFieldType.ncString)
                ' Index is set to 1 on every lot and bin written here.
                l1.Index = 1
            Next
            fb.Index = 1
        Next
        MoveQuantities = lTemp
        l1 = Nothing
        l2 = Nothing
        fb = Nothing
        fb2 = Nothing
        lKey = Nothing
        cf = Nothing
    End Function
    ''' <summary>
    ''' Splits at the last pipe: "A|B|C" gives "A|B" and "C". The input must contain a pipe.
    ''' </summary>
    Private Function ParsePipe(ByRef str_Renamed As Object) As Object
        Dim lArr(1) As Object
        Dim i As Integer
        'Splits a string on a pipe
        i = InStrRev(CStr(str_Renamed), "|")
        lArr(0) = Left(CStr(str_Renamed), i - 1)
        lArr(1) = Mid(CStr(str_Renamed), i + 1, Len((str_Renamed)))
        Return lArr
    End Function
End Class
