' Writes a work order and all of its child data to the database inside one SQL transaction, then
' refreshes the in-memory baselines used by the next save. The header row goes in first and its
' WOID is read back. Finished-item dependencies and bin/lot stock follow, then process rows, then
' component rows with their own dependencies and bin/lot stock, each child keyed by an ID obtained
' after its parent is written. Stored-procedure calls then update status, average cost and
' history. Any failure rolls everything back and rethrows. Item availability is refreshed
' afterwards on a separate connection whose errors are only logged.
Partial Public Class WorkOrder

	''' <summary>
	''' Returns True when nothing changed or the save committed, and False when Validate fails. Any
	''' other failure is rethrown after the rollback.
	''' </summary>
	Public Function Save() As Boolean
		Dim blnStartedTranHere As Boolean
		Dim sc As SqlClient.SqlConnection = Nothing
		Dim SQLHelperException As SQLHelper
		Dim sqlT As SqlClient.SqlTransaction = Nothing
		Dim rowMain As DataRow
		Dim adp As SqlClient.SqlDataAdapter
		Dim adpProcess As SqlClient.SqlDataAdapter
		Dim adpComp As SqlClient.SqlDataAdapter
		Dim errCode As Integer
		Dim errMsg As String
		Dim recInfo As NCDataTypes.RecordInfo
		Dim ds As DataSet, dsProc As DataSet, dsComp As DataSet
		'---- Datasets for the data tables
		Dim sql As String
		'----------------------------------------
		Dim depItem As Dep
		'----------------------------------------
		Dim FillBin As FillBin
		Dim Lot As Lot
		'----------------------------------------
		Dim processID As Integer
		Dim comp As FillLineItem
		Dim newRowIndex As Integer = 0  '---- Flags a search for a blank row in the Fill Line item table.
		Dim findRowIndex As Integer
		'-----------------------------------------
		Dim rowProcess As DataRow
		Dim rowComp As DataRow
		Dim proc As WOProcess
		Dim i As Integer
		Dim iProcessPriority As Short
		Dim iCompPriority As Short
		'------------------------------------------
		Dim j As Integer
		'----------------------------------------------
		'---- Backup the recinfo in case of rollback
		recInfo = m_RecInfo

		' An unchanged order returns before any SQLHelper or connection is created, so no database
		' work happens.
		If HasChanged = False Then
			'------------------------------------------------------------------
			'>>>> RETURN....NOTHING TO SAVE
			'------------------------------------------------------------------
			Return True
		End If

		' Created outside the Try so that the Finally block always has an object to close,
		' including on the validation exit.
		SQLHelperException = New SQLHelper

		Try
			' Exit Function leaves Save at its default of False, and the Finally block still
			' closes the connection.
			If Validate() = False Then
				'------------------------------------------------------------------
				'>>>> RETURN....VALIDATION FAILED
				'------------------------------------------------------------------
				Exit Function
			End If

			'---- Set the sc
			sc = SQLHelperException.Connection
			'---- Create a local transaction if one was not passed into this method.
			sqlT = sc.BeginTransaction
			' Because this flag is set, the commit and the rollback below both apply only to the
			' transaction begun here.
			blnStartedTranHere = True

			'---- First assign the doc number with a routine that prevents
			'---- duplicate doc number situations
			If IsNew() = True Then
				' A zero number takes the next sequence value. A nonzero number is kept only if it
				' is unique. Either way, the sequence is then advanced to the chosen number inside
				' the transaction, so a rollback also undoes that advance.
				If m_DocNo = 0 Then
					m_DocNo = cDAL.GetNextDocNo(m_TranType, sc, sqlT)
				Else
					'---- This must be duplicating an existing record-- 
					'---- see if this document number exists -- if it does
					'---- not, we can simply enter it without changing the next doc number.
					If modDalFuncs.IsUniqueDocNo(m_TranType, m_DocNo, False, sc, sqlT) = False Then
						m_DocNo = cDAL.GetNextDocNo(m_TranType, sc, sqlT)
					End If
				End If
				'---- Set the next available number
				cDAL.SetNextDocNo(m_TranType, m_DocNo, sc, sqlT)
			Else
				' Ensure the record has not been modified.
				'---- Get current time stamp from sql server..
				sql = "SELECT WOLastModified FROM tblWorkOrder WHERE WOID=" & m_WOID
				' The concurrency check runs inside the same transaction, so the timestamp it
				' compares against belongs to the row this save will overwrite.
				Dim dtSQLTime As Date = SQLHelperException.ExecScalar(sql, sc, sqlT, CType(Nothing, SqlClient.SqlParameter()))

				'---- Get current time stamp from sql server..
				If DateDiff("s", Convert.ToDateTime(m_RecInfo.ModifiedDate), Convert.ToDateTime(dtSQLTime)) > 0 Then
					errCode = 546
					errMsg = ""
					Throw New Exception("This record has been updated at the same time by another user. This save has aborted.")

				End If
			End If
			''''''''''''''''''''''''''''''''''''''''''''''''''''''
			'---- Start the Save process..
			sql = " SELECT * FROM tblWorkOrder WHERE WOID=" & m_WOID
			adp = SQLHelperException.Execute_Command_Adapter(sql, sc, sqlT)
			'---- Create a new dataset with no data tables, both source dataset
			'---- and destination dataset should be the same.
			ds = New DataSet
			' The adapter built from the SELECT is reused later to push the edited row back, so
			' the dataset must keep the same single table.
			adp.Fill(ds)

			If Me.IsNew Then
				' For a new order a blank row is appended. That makes the count check pass, and
				' Rows(0) below becomes the row being filled.
				rowMain = ds.Tables(0).NewRow
				rowMain.Table.Rows.Add(rowMain)
			End If

			' An existing order whose row has vanished reaches here with no rows and aborts, which
			' rolls back the doc-number work.
			If ds.Tables(0).Rows.Count = 0 Then
				errCode = 532
				errMsg = ""
				Throw New Exception("No Record Found! save aborted.")

			End If

			'---- Set up the item table
			sql = " SELECT * FROM tblWOProcess WHERE WOID = " & m_WOID & " ORDER BY WOPDisplayOrder"
			' The process and component tables are loaded once up front. All later inserts, edits
			' and deletes are made on these datasets and pushed through their adapters.
			adpProcess = SQLHelperException.Execute_Command_Adapter(sql, sc, sqlT)
			dsProc = New DataSet
			adpProcess.Fill(dsProc)

			sql = " SELECT * FROM tblWOComponent " & " WHERE WOPID IN (SELECT WOPID FROM tblWOProcess WHERE WOID =" & m_WOID & ")" & " ORDER BY WOPID, WOCDisplayOrder"
			adpComp = SQLHelperException.Execute_Command_Adapter(sql, sc, sqlT)
			dsComp = New DataSet
			adpComp.Fill(dsComp)

			' Row 0 is the only row for an existing WOID. For a new order it is the row appended
			' above.
			rowMain = ds.Tables(0).Rows(0)

			With rowMain
				.Item("WODocNo") = m_DocNo
				.Item("WOTranType") = m_TranType
				.Item("WODate") = m_DocDate
				.Item("WODueDate") = m_DueDate
				' The same timestamp and user are written to the row and kept in m_RecInfo, so the
				' next concurrency check compares against what was stored.
				m_RecInfo.ModifiedDate = Now()
				m_RecInfo.ModifiedBy = Nlz(objUser("UserName"), "")
				.Item("WOModifiedBy") = m_RecInfo.ModifiedBy
				.Item("WOLastModified") = m_RecInfo.ModifiedDate

				If Me.IsNew Then
					'----- On Save Set The Modified History
					m_RecInfo.CreatedDate = m_RecInfo.ModifiedDate
					m_RecInfo.CreatedBy = m_RecInfo.ModifiedBy
					.Item("WODateCreated") = m_RecInfo.CreatedDate
					.Item("WOCreatedBy") = m_RecInfo.CreatedBy
				End If

				.Item("WOItemID") = m_ItemID
				' Both quantities are multiplied by m_Factor before storage. The same factor is
				' applied to every bin, lot and component quantity written later.
				.Item("WOQtyOrdered") = m_QtyOrdered * m_Factor
				.Item("WOQtyProduced") = m_FI.Quantity * m_Factor
				.Item("WONotes") = cDAL.Ztn(m_Instructions)
				.Item("WOMemo") = cDAL.Ztn(m_Memo)
				.Item("WOEnteredBy") = cDAL.Ztn(m_EnteredBy)

				.Item("WOStatus") = status

				' Update NC/QB specific fields
				.Item("WOSyncQB") = NCOnly
				.Item("WOQBTxnID") = cDAL.Ztn(m_QB.ID)
				.Item("WODrillDownRef") = cDAL.Ztn(DrillDownRef)

				.Item("WOLastLocId") = Me.Location
			End With

			' Custom field values are written into the same row before the adapter update, so a
			' single update carries both.
			mobjFlds.SaveValues(ds, 0, 0, CustomFieldTable, Me)

			'---- Update the data set.
			If SQLHelperException.Update_Adapter(adp, ds.Tables(0), , ) = False Then
				Throw New Exception("Error in WorkOrder:Save")
			End If

			sql = "Select WOID from tblWorkOrder where WODOCNO = " & m_DocNo
			' The WOID is re-read by document number after the insert or update, so that new
			' orders have a real ID before any process row refers to it.
			m_WOID = SQLHelperException.ExecScalar(sql, sc, sqlT)

			'-----------------------------------------------
			'---- SAVE THE FINISHED DEP ITEM AND LOTS
			'-----------------------------------------------
			For i = 1 To Me.m_FI.Dependency.Count
				depItem = Me.m_FI.Dependency.Item(i)
				' Finished-item dependencies are saved with the True flag and the due date.
				' Component dependencies further down use False and the order date.
				SaveDep(True, depItem.Index, m_DocNo, m_TranType, DueDate, 1, depItem, 1, sc, sqlT)
			Next i

			' Runs after the dependency saves, so rows just written for this document also get the
			' current due date.
			sql = " update tblDependency SET TargetDate = " & modShared.FixField(m_DueDate, NCDataTypes.NCFieldType.ncDate) & " where TargetID=" & m_DocNo & " and TargetTranType = " & m_TranType
			SQLHelperException.ExecNonQuery(sql, sc, sqlT)
			'-------------------------------------------------
			sql = ""
			For i = 1 To m_FI.FillBins.DeletedItems.Count
				FillBin = CType(m_FI.FillBins.DeletedItems.Item(i), FillBin)
				' Statements are joined with a leading ";". Mid(sql, 2) then removes only the
				' first separator, so two bins give "exec A;exec B".
				sql = sql & ";exec " & "sp_DeleteItemLot " & m_DocNo & "," & m_TranType & "," & m_ItemID & "," & FillBin.BinID & ",0,0,0"
			Next i
			If sql <> "" Then
				sql = Mid(sql, 2)
				SQLHelperException.ExecNonQuery(sql, sc, sqlT)
			End If

			' Stock for the finished item is touched only for counted item types, and only when
			' the item has or had a quantity. A quantity dropping to zero still enters the block.
			If (m_FI.Quantity > 0 Or m_FI.OriginalQty > 0) And IsItemCounted(m_FI.ItemType) = True Then
				If m_FI.Quantity > 0 And m_FI.FillBins.Count > 0 Then

					'---- We must see if the location has changed
					j = GetBinLocation(m_FI.FillBins.FinBinsCol(1).BinID, sc, sqlT)
					If Me.Location <> j Then
						sql = MoveQuantities(sc, sqlT)
						If sql <> "" Then
							sql = Mid(sql, 2)
							SQLHelperException.ExecNonQuery(sql, sc, sqlT)
						End If
					End If
				End If

				'------------------------------------------
				sql = ""
				For Each FillBin In m_FI.FillBins
					For i = 1 To FillBin.Lots.DeletedItems.Count
						Lot = CType(FillBin.Lots.DeletedItems.Item(i), Lot)
						sql = sql & ";exec " & "sp_DeleteItemLotNumbers " & m_DocNo & "," & m_TranType & "," & m_ItemID & "," & FillBin.BinID & ",0,0,0," & modShared.FixField(Lot.ItemLot.LotSer, NCDataTypes.NCFieldType.ncString)
					Next i
					If sql <> "" Then
						sql = Mid(sql, 2)
						SQLHelperException.ExecNonQuery(sql, sc, sqlT)
					End If
					' The string is reset per bin, so each bin's deletions, update and lot
					' catalogue run as separate batches.
					sql = ""
					' The procedure name has no EXEC. This works in SQL Server only because, once
					' Mid strips the ";", it is the first statement of its batch.
					sql = sql & ";sp_UpdateItemLot " & m_DocNo & "," & m_TranType & "," & m_ItemID & "," & FillBin.BinID & ",0,0,0," & modShared.FixField(DateTime.Now, NCDataTypes.NCFieldType.ncDate) & ",NULL," & FillBin.Quantity * m_Factor
					If sql <> "" Then
						sql = Mid(sql, 2)
						SQLHelperException.ExecNonQuery(sql, sc, sqlT)
					End If
					FillBin.Index = 1
					sql = ""
					'---- Catalogue the lot numbers.
					For Each Lot In FillBin.Lots
						' Finished-item lot quantities are stored positive. The component path
						' below passes the same figures multiplied by -1.
						sql = sql & ";exec " & "sp_UpdateItemLotNumbers " & m_DocNo & "," & m_TranType & "," & m_ItemID & "," & FillBin.BinID & ",0,0,0," & modDalFuncs.FixValue(Lot.ItemLot.LotSer, "String") & "," & modDalFuncs.FixValue(Lot.Comment, "String") & "," & GetSaveQty(m_FI.ConversionRate, Lot.Quantity * m_Factor) & "," & modShared.FixField(Now, NCDataTypes.NCFieldType.ncDatetime) & "," & modShared.FixField(Now, NCDataTypes.NCFieldType.ncDatetime) & "," & modShared.FixField(Lot.PartOf, NCDataTypes.NCFieldType.ncString)
						Lot.ItemLot.ItemID = m_FI.ItemID
						' Each lot's own record is saved immediately inside the transaction, while
						' its catalogue call is batched and run after the loop.
						Lot.ItemLot.Save("SAVE_WO", sc, sqlT)
						Lot.Index = 1
					Next Lot
					If sql <> "" Then
						sql = Mid(sql, 2)
						SQLHelperException.ExecNonQuery(sql, sc, sqlT)
					End If
					sql = ""
				Next FillBin
			End If

			'---- Save the items in the collection
			For j = 1 To Processes.DeletedItems.Count
				proc = CType(Processes.DeletedItems.Item(j), WOProcess)

				' Rows for a removed process are marked deleted in the dataset. The adapter update
				' then issues the deletes.
				For Each deletedRow As DataRow In dsProc.Tables(0).Select("WOPID=" & proc.Index) : deletedRow.Delete() : Next

				SQLHelperException.Update_Adapter(adpProcess, dsProc.Tables(0), , )
				proc.AssignedTime.Delete("SAVE_WO", sc, sqlT)
			Next j

			'---- Save the processes in the collection
			For j = 1 To Processes.Count
				proc = Processes.Item(j)
				For i = 1 To proc.Components.DeletedItems.Count
					comp = CType(proc.Components.DeletedItems(i), FillLineItem)
					' The row is found by a linear scan on WOCID. A deleted component with no
					' saved row is skipped.
					findRowIndex = -1
					For n As Integer = 0 To dsComp.Tables(0).Rows.Count - 1
						If dsComp.Tables(0).Rows(n).Item("WOCID") = comp.Index Then
							findRowIndex = n
							Exit For
						End If
					Next
					If findRowIndex > -1 Then
						dsComp.Tables(0).Rows(findRowIndex).Delete()
						SQLHelperException.Update_Adapter(adpComp, dsComp.Tables(0), , )
					End If

				Next i
				' Both counters start at zero and are never reset. Process display order runs 1,
				' 2, 3, and component order also runs on across processes, so a second process's
				' first component follows the last component of the first.
				iProcessPriority += 1
				findRowIndex = -1
				'---- Get a new row or find the existing one in the table
				If proc.Index <> 0 Then
					' An existing process must have a row with its WOPID. If it does not, indexing
					' the empty result throws and the whole save rolls back.
					rowProcess = dsProc.Tables(0).Select("WOPID=" & proc.Index)(0)
				Else
					rowProcess = dsProc.Tables(0).NewRow
					rowProcess.Table.Rows.Add(rowProcess)
				End If

				With rowProcess
					.Item("WOID") = m_WOID
					.Item("WOProcessID") = proc.ProcessID
					.Item("WOPLocID") = proc.LocationID
					.Item("WOPDisplayOrder") = iProcessPriority
					.Item("WOPTimeToBudget") = proc.TimeToComplete
					.Item("WOPTimeToActual") = proc.TimeActual
					.Item("WOPTimeUOMID") = proc.UOM
					.Item("WOPDateTimeToStart") = proc.DateToStart
					.Item("WOPDateTimeToEnd") = proc.DateToEnd
					.Item("WOPDateTimeStarted") = proc.DateStarted
					.Item("WOPDateTimeEnded") = proc.DateEnded
					.Item("WOPNotes") = cDAL.Ztn(proc.Comment)
				End With
				' The adapter is updated per process, so this row is in the database before the
				' WOPID lookup below.
				SQLHelperException.Update_Adapter(adpProcess, dsProc.Tables(0), , )

				proc.AssignedTime.DocNo = DocNo
				proc.AssignedTime.TranTypeID = Me.TranType
				proc.AssignedTime.LineNo = proc.ProcessID
				proc.AssignedTime.Save("SAVE_WO", sc, sqlT)

				'--- In the case where the row was entered from the web, we must get the lineno
				If proc.Index = 0 Then 'is NEW
					sql = " SELECT WOPID FROM tblWOProcess WHERE WOID = " & m_WOID & " AND WOProcessID = " & proc.ProcessID & " AND WOPLocID = " & proc.LocationID & " AND WOPTimeUOMID = " & proc.UOM
					' New process rows get their WOPID by matching order, process, location and
					' UOM. This must happen before components are written, because their WOPID
					' column takes proc.Index.
					proc.Index = SQLHelperException.ExecScalar(sql, sc, sqlT)
				End If

				For Each comp In proc.Components
					iCompPriority += 1
					'----- Assign the proc item from the collection then update the row.
					newRowIndex = 0
					' A new component is appended and takes the last index. For an existing one
					' the scan finds its row, and if no row matches, newRowIndex stays 0 and row 0
					' is used.
					If comp.Index = 0 Then
						rowComp = dsComp.Tables(0).NewRow
						rowComp.Table.Rows.Add(rowComp)
						newRowIndex = dsComp.Tables(0).Rows.Count - 1
					Else
						For n As Integer = 0 To dsComp.Tables(0).Rows.Count - 1

							If dsComp.Tables(0).Rows(n).Item("WOCID") = comp.Index Then
								newRowIndex = n
								Exit For
							End If
						Next

					End If
					rowComp = dsComp.Tables(0).Rows(newRowIndex)

					With rowComp
						'----- Do this because a new row might be saved before the process item.  When it is saved a qpropID
						'----- is set and the database clears the new table.
						.Item("WOPID") = proc.Index
						.Item("WOCItemID") = comp.ItemID
						.Item("WOCUOMID") = comp.UOM
						.Item("WOCDisplayOrder") = iCompPriority
						.Item("WOCConvRate") = comp.ConversionRate
						.Item("WOCQtyRequired") = GetSaveQty(comp.ConversionRate, comp.QtyOrdered) * m_Factor
						.Item("WOCQtyUsed") = GetSaveQty(comp.ConversionRate, comp.Quantity) * m_Factor
						.Item("WOCStandardCost") = GetSaveAmount(comp.ConversionRate, comp.Cost)
						' A VB True converts to -1, so Abs stores 1 and False stores 0. The same
						' holds for CInt on the next line.
						.Item("WOCIsCosted") = System.Math.Abs(comp.IsCosted)
						.Item("IsOneTime") = System.Math.Abs(CInt(comp.IsOneTime))
						.Item("WOCDesc") = cDAL.Ztn(comp.Description)
					End With

					' Custom fields go into the same row index as the component, before the
					' adapter update writes both.
					mobjFlds.SaveValues(dsComp, 0, newRowIndex, comp.CustomFieldTable, comp)
					SQLHelperException.Update_Adapter(adpComp, dsComp.Tables(0), , )
					If comp.Index = 0 Then
						sql = " SELECT WOCID FROM  tblWOComponent WHERE WOPID = " & proc.Index & " AND WOCItemID = " & comp.ItemID & " AND WOCUOMID = " & comp.UOM
						' New component IDs are read back by process, item and UOM, so the lot
						' statements below carry the real WOCID.
						comp.Index = SQLHelperException.ExecScalar(sql, sc, sqlT)
					End If

					'---- Save the component back to the work order from the requisition.  Also
					'---- go through and check the Dep table.  If it is not correct, fix it.
					For Each depItem In comp.Dependency
						'---- Save the dependency status
						depItem.Required = comp.QtyOrdered
						SaveDep(False, depItem.Index, m_DocNo, Me.TranType, Me.OrderDate, proc.ProcessID, depItem, comp.ConversionRate, sc, sqlT)
					Next

					'-------------------------------------------------
					sql = ""
					For i = 1 To comp.FillBins.DeletedItems.Count
						FillBin = CType(comp.FillBins.DeletedItems.Item(i), FillBin)
						sql = sql & ";exec " & "sp_DeleteItemLot " & m_DocNo & "," & m_TranType & "," & comp.ItemID & "," & FillBin.BinID & "," & proc.ProcessID & "," & comp.Index & " ,0"
					Next i
					If sql <> "" Then
						sql = Mid(sql, 2)
						SQLHelperException.ExecNonQuery(sql, sc, sqlT)
					End If
					' Components follow the same gate as the finished item: counted type, and a
					' current or previous quantity.
					If (comp.Quantity > 0 Or comp.OriginalQty > 0) And IsItemCounted(comp.ItemType) = True Then

						'------------------------------------------
						For binIndex As Integer = 1 To comp.FillBins.Count
							FillBin = comp.FillBins.Item(binIndex)
							sql = ""
							For i = 1 To FillBin.Lots.DeletedItems.Count
								Lot = CType(FillBin.Lots.DeletedItems.Item(i), Lot)
								sql = sql & ";exec " & "sp_DeleteItemLotNumbers " & m_DocNo & "," & m_TranType & "," & comp.ItemID & "," & FillBin.BinID & "," & proc.ProcessID & "," & comp.Index & " ,0," & modShared.FixField(Lot.ItemLot.LotSer, NCDataTypes.NCFieldType.ncString)
							Next i
							If sql <> "" Then
								sql = Mid(sql, 2)
								SQLHelperException.ExecNonQuery(sql, sc, sqlT)
							End If
							sql = ""
							' A component whose quantity fell to zero has its bin lot records
							' deleted rather than updated with a zero amount.
							If comp.Quantity > 0 Then
								sql = sql & ";sp_UpdateItemLot " & m_DocNo & "," & m_TranType & "," & comp.ItemID & "," & FillBin.BinID & "," & proc.ProcessID & " ," & comp.Index & " ,0," & modShared.FixField(DateTime.Now, NCDataTypes.NCFieldType.ncDate) & ",NULL," & GetSaveQty(comp.ConversionRate, FillBin.Quantity * m_Factor * -1)
							Else
								sql = sql & ";exec " & "sp_DeleteItemLot " & m_DocNo & "," & m_TranType & "," & comp.ItemID & "," & FillBin.BinID & "," & proc.ProcessID & "," & comp.Index & " ,0"
							End If
							If sql <> "" Then
								sql = Mid(sql, 2)
								SQLHelperException.ExecNonQuery(sql, sc, sqlT)
							End If
							FillBin.Index = 1
							sql = ""
							'---- Catalogue the lot numbers.
							For i = 1 To FillBin.Lots.Count
								Lot = FillBin.Lots.Lot(i)
								' Only changed lot records contribute their save SQL, which joins
								' the same batch as the catalogue calls for that bin.
								If Lot.ItemLot.HasChanged = True Then
									sql = sql & "; " & Lot.ItemLot.GetSaveSQL
								End If
								'---- Catalogue the lot numbers.
								sql = sql & ";" & "EXEC " & "sp_UpdateItemLotNumbers " & m_DocNo & "," & m_TranType & "," & comp.ItemID & "," & FillBin.BinID & "," & proc.ProcessID & "," & comp.Index & ",0," & modDalFuncs.FixValue(Lot.ItemLot.LotSer, "String") & "," & modDalFuncs.FixValue(Lot.Comment, "String") & "," & GetSaveQty(comp.ConversionRate, Lot.Quantity * m_Factor * -1) & "," & modShared.FixField(Now, NCDataTypes.NCFieldType.ncDatetime) & "," & modShared.FixField(Now, NCDataTypes.NCFieldType.ncDatetime) & "," & modShared.FixField(Lot.PartOf, NCDataTypes.NCFieldType.ncString)
								Lot.Index = 1
							Next i
							If sql <> "" Then
								sql = Mid(sql, 2)
								SQLHelperException.ExecNonQuery(sql, sc, sqlT)
							End If

							sql = ""
						Next binIndex
					End If

				Next comp
			Next j

			' Both procedures run only after every process and component row is written, so they
			' see the full order.
			SQLHelperException.ExecNonQuery("exec sp_UpdateProcessStatus " & m_DocNo & "," & m_TranType & "; exec sp_UpdateWOAvgCost  " & m_DocNo & "," & m_TranType, sc, sqlT)


			' In VB, And binds tighter than Or. The condition is therefore (restarted with a
			' number) or (preference on, finished, and previously flagged 1). Neither operator
			' short-circuits, so the preference is always read.
			If m_Restarted And m_DocNo <> 0 Or CBool(mobjPrefs("RecordWOWhenHistory", False)) And status = NCDataTypes.NC_Status.NC_Status_Finished And m_PrevNCOnly = 1 Then
				'-------------------------------------------------
				'---- Copy the Work order processes to history
				'-------------------------------------------------
				For processID = Me.Processes.Count To 1 Step -1
					proc = CType(Processes.colProcs(processID), WOProcess)
					SQLHelperException.ExecNonQuery("exec sp_DeleteTransaction " & DocNo & "," & Me.TranType & "," & proc.ProcessID, sc, sqlT)
				Next
				SQLHelperException.ExecNonQuery("exec sp_DeleteTransaction " & DocNo & "," & Me.TranType, sc, sqlT)
			End If

			'----------------------------------------------------
			'---- Save the processes if status, plays action over history
			'---- This should come first -- so that the ptype of no processes can be aggregated
			'---- For the order
			'----------------------------------------------------
			For Each proc In Me.Processes
				'---Proc_NotProduce is to make sure the WO's status will not change to at least "incomplete" or "history" when it is reversed to "new" from "Not producing"
				'---Do not need to save those removed processes into history when they are being reversed from "NotProducing"
				If proc.Status > NCDataTypes.NC_Status.NC_Status_Proc_NotProduce And Not Me.InChangeStatus And proc.PriorStatus < NCDataTypes.NC_Status.NC_Status_Complete And Not CBool(mobjPrefs("RecordWOWhenHistory", False)) Then
					SQLHelperException.ExecNonQuery("exec sp_RecordTransaction " & DocNo & "," & Me.TranType & "," & proc.ProcessID, sc, sqlT)
				End If
			Next

			If status > NCDataTypes.NC_Status.NC_Status_Unreleased And Not Me.InChangeStatus And PriorStatus < NCDataTypes.NC_Status.NC_Status_Finished And Not CBool(mobjPrefs("RecordWOWhenHistory", False)) Then

				SQLHelperException.ExecNonQuery("exec sp_RecordTransaction " & DocNo & "," & Me.TranType, sc, sqlT)

			ElseIf status > NCDataTypes.NC_Status.NC_Status_Unreleased And Not Me.InChangeStatus And PriorStatus < NCDataTypes.NC_Status.NC_Status_History And CBool(mobjPrefs("RecordWOWhenHistory", False)) And Me.NCOnly Then
				For Each proc In Me.Processes
					SQLHelperException.ExecNonQuery("exec sp_RecordTransaction " & DocNo & "," & Me.TranType & "," & proc.ProcessID, sc, sqlT)
				Next
				SQLHelperException.ExecNonQuery("exec sp_RecordTransaction " & DocNo & "," & Me.TranType, sc, sqlT)
			End If


			' Average costs are updated inside the transaction, so a failure here still undoes the
			' whole save.
			UpdateAvgCosts(sc, sqlT)

			If blnStartedTranHere Then
				sqlT.Commit()
				' Clearing the flag after the commit stops the Catch block from trying to roll
				' back a committed transaction if a later step throws.
				blnStartedTranHere = False
				' The committed record info becomes what the Catch block restores, should anything
				' after this point fail.
				recInfo = m_RecInfo
			End If
			Dim SQLHelper2 As SQLHelper = Nothing

			Try
				' Availability is refreshed on a separate helper after the commit. Its errors are
				' written to the event log as information and do not fail the save.
				SQLHelper2 = New SQLHelper
				sql = Me.UpdateItemAvailSQL()
				If sql.Trim <> "" Then
					SQLHelper2.ExecNonQuery(sql)
				End If
			Catch ex As Exception
				Logging.WriteToEventLog(ex.Message, "aoweb", EventLogEntryType.Information, "Application")
			Finally
				SQLHelper2.CloseConnection()
				SQLHelper2 = Nothing
			End Try

			UpdatePrevDepQty()
			m_PrevNCOnly = m_NCOnly
			' The current quantities become the originals, so the next save compares against what
			' was just stored.
			m_FI.OriginalQty = m_FI.Quantity
			If m_FI.Quantity <> 0 Then
				' Guarded against division by zero. For example, a summed cost of 50 over a
				' quantity of 10 gives 5.
				m_FI.QuantityPer = GetSumCost() / m_FI.Quantity
			End If
			For Each FillBin In m_FI.FillBins
				' Deleted bins are cleared so the next save does not issue their deletes again.
				m_FI.FillBins.ClearDeletedItems()
				FillBin.OriginalQty = FillBin.Quantity
				For Each Lot In FillBin.Lots
					Lot.OriginalQty = Lot.Quantity
				Next Lot
			Next FillBin
			For Each proc In Processes
				' Prior statuses are updated here, which changes the history-recording conditions
				' on the next save.
				proc.PriorStatus = proc.Status
				proc.Components.UpdatePrevQty()
			Next proc

			' Setting Save is not strictly needed, since control falls through to Return True
			' after the Finally block.
			Save = True
			m_Restarted = False
			Me.ResetHasChanged(False)
			'------------------------------------------------------------------
			'>>>> RETURN....WITH NO ERRORS
			'------------------------------------------------------------------
		Catch ex As Exception

			' Whatever recInfo held, captured at entry or after the commit, is assigned back. A
			' transaction begun here is rolled back, and the original exception is rethrown.
			m_RecInfo = recInfo
			If blnStartedTranHere Then
				sqlT.Rollback()
				blnStartedTranHere = False
			End If
			Throw

		Finally

			' Runs on every path, including the validation exit and rethrown errors, so the
			' connection is always closed.
			SQLHelperException.CloseConnection()
			'---- Destroy the local objects
			comp = Nothing
			Lot = Nothing
			ds = Nothing
			dsProc = Nothing
			dsComp = Nothing
			FillBin = Nothing

		End Try

		Return True

	End Function

End Class
