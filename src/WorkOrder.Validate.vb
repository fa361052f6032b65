Partial Public Class WorkOrder

	Public Sub Activate()
		UpdateHeaderInfo()
	End Sub

	Public Sub UpdateHeaderInfo()
		Dim objShare As SessionObjects

		objShare = App.Sessions(TicketField)
		objShare.objShare = Me
	End Sub

	''' <summary>
	''' Resets every field to a new-order state: quantity 1, factor 1, version 1, both dates now,
	''' and the current ticket as creator and modifier.
	''' </summary>
	Friend Sub Clear()

		m_WODescription = ""

		m_SONo = 0
		m_CustomerID = 0
		m_CustomerName = ""
		m_Restarted = False
		m_DrillDownRef = 0
		m_WOID = 0
		m_DocNo = 0
		m_DueDate = Date.Now
		m_DocDate = Date.Now
		m_ItemID = 0
		m_Version = 1
		m_ByProductItemID = 0
		m_ByProductQty = 0
		m_ByProductFraction = 0
		m_Instructions = ""
		m_Memo = ""
		m_EnteredBy = ""
		m_Processes = Nothing
		m_Processes = New WOProcesses(TicketField, mobjPrefs, mobjFlds)

		colCF = Nothing
		colCF = New Collection

		m_QtyOrdered = 1
		m_RecInfo.ModifiedBy = Nlz(objUser("UserName"), "")
		m_RecInfo.CreatedBy = m_RecInfo.ModifiedBy
		m_RecInfo.ModifiedDate = Now
		m_RecInfo.CreatedDate = Now
		m_Factor = 1
		m_IsLoaded = False
		m_HasChanged = False
		m_NCOnly = 0
		m_QB.ID = ""


		' Puts this order back into the session for the ticket, so the session points at the reset
		' order.
		UpdateHeaderInfo()

		'clear item fill
		m_Fis = Nothing
		' The finished item is kept as the single line of a fresh FillLineItems, and it is marked
		' as the dependency source.
		m_Fis = New FillLineItems(TicketField, Me.objPrefs, Me.objFlds)
		m_Fis.Parent = Me
		m_FI = Nothing
		m_FI = m_Fis.AddLine(0, "", 0, 0, 0, 0, False, 0)
		m_FI.Dependency.IsSource = True
	End Sub

	Private Function Validate() As Boolean
		Dim sSource As String = "WorkOrder:Validate"

		' Saving needs full work order access; without it the failure is logged and an exception
		' is thrown.
		If Not objUser.HasPermission(NCDataTypes.NC_TranType.NC_TranType_WO, NCDataTypes.AccessLevel.FULL) Then
			Call Logging.WriteToEventLog("WorkOrder:validate", "aoweb", EventLogEntryType.Error, "Application")
			Throw New Exception(sSource & " - User access violation")
		End If

		If m_ItemID = 0 Then Throw New Exception("No item to produce.")

		If Processes.Count = 0 Then Throw New Exception("WO has no process defined.")

		Dim fb As FillBin
		Dim fi As FillLineItem
		Dim proc As WOProcess
		Dim i, k, z As Integer

		'remove any bins with 0 qty
		m_FI.RemoveUnusedBins()
		For i = 1 To Processes.Count
			proc = Processes.Item(i)
			If proc.Status < NC_Status.NC_Status_Complete Then
				For Each fi In proc.Components
					fi.RemoveUnusedBins()
				Next
			End If
		Next

		'If quantity is 0 then don't check the qty in bin...this is for turning off the dependency.
		If CBool(mobjPrefs.GetValue("AllowNegInv", False)) = False Then
			' Finished-item stock is checked only when its quantity is nonzero and the order is
			' not a new work order, or is a disassembly.
			If m_FI.Quantity <> 0 And (Not (IsNew And Me.TranType = NCDataTypes.NC_TranType.NC_TranType_WO) Or Me.TranType = NCDataTypes.NC_TranType.NC_TranType_Disassembly) Then VerifyQuantity()

			For z = 1 To Processes.Count
				proc = Processes.Item(z)
				' THe following lines will decrement the components.
				proc.Components.VerifyQuantity(proc.LocationID, CShort(m_Factor * -1), NCDataTypes.NC_CheckQtyType.NC_SumBinLot, CBool(mobjPrefs.GetValue("CheckAvailableOnWOPick", False)), True, False, "")

				For Each fi In proc.Components
					For k = 1 To fi.FillBins.Count
						fb = fi.FillBins.Item(k)
						fb.Lots.ValidatePartOf()
					Next
				Next
			Next
		End If

		Return True
	End Function

	Private Function LoadItem(ByRef ID As Integer) As Boolean
		'ID = ID of master, i.e. the production item
		Dim rs As DataSet
		Dim exists As Boolean
		Dim ProcessID As Integer
		Dim BOMCompID As Integer
		Dim LocID As Long
		Dim clsDB As New SQLHelper
		Dim sSQL As String = ""
		Dim strList As String = ""

		Dim objComp As FillLineItem
		Dim objproc As WOProcess = Nothing

		Try
			m_IsLoaded = False
			sSQL = "exec sp_LoadBOM " & ID & ",NULL,1,1"
			rs = clsDB.GetDataSet(sSQL, Nothing, Nothing, Nothing, True)

			If rs.Tables(0).Rows.Count = 0 Then Throw New System.Exception("WO:LoadItem - Item does not have a bill of materials.")

			exists = False

			For Each Row As DataRow In rs.Tables(0).Rows

				' Version and instructions are taken from the first row only.
				If Not exists Then
					m_Version = Nlz(Row.Item("BOMVer"), 1)                    'version number of BOM
					If CBool(mobjPrefs("AutoFillBOMInst", True)) Then m_Instructions = Nlz(Row.Item("BOMInstructions"), "")   'work order instructions
					exists = True
				End If

				m_WODescription = Nlz(Row.Item("SalesDesc"), "")   ' description to show on work order
				m_FI.ItemID = ID         'ItemID
				m_FI.ItemType = CType(Row.Item("FGItemType"), NCDataTypes.NC_ItemType)       'ItemType
				m_FI.IsSerialized = CBool(Row.Item("FGHasLots"))             'Serial/Lot flag
				m_ItemFullName = Nlz(Row.Item("FGName"), "")             'item full name,description
				m_FI.UOM = Row.Item("NCUnitOfMeasureID")              'finished goods unit of measure

				' Rows of one process must be consecutive, because a new process is loaded only
				' when ProcessID differs from the previous row.
				If Not IsDBNull(Row.Item("ProcessID")) Then
					If ProcessID <> Row.Item("ProcessID") Then
						' A nonzero location on the user overrides the location stored on the bill
						' of materials.
						If Nlz(objUser.Value("LocID"), 0) <> 0 Then
							LocID = CLng(objUser.Value("LocID"))
						Else
							LocID = CLng(Row.Item("LocationID"))
						End If

						objproc = m_Processes.Load( _
						   0, _
						   Row.Item("ProcessID"), _
						   Row.Item("ProcessName"), _
						   LocID, _
						   Row.Item("TimeToComplete"), _
						   System.DBNull.Value, _
						   Row.Item("TimeUOMID"), _
						   System.DBNull.Value, _
						   System.DBNull.Value, _
						   System.DBNull.Value, _
						   System.DBNull.Value, _
						   Nothing, _
						   0, _
						   Row.Item("FGDefaultBin"))

						objproc.Description = Nlz(Row.Item("ProcessDescription"), "")   'additional description for WO to know what's going on in the process

						ProcessID = CInt(Row.Item("ProcessID"))
						' Resetting this lets a component already used in the prior process be
						' added again under the new process.
						BOMCompID = 0
					End If
				End If

				If Not IsDBNull(Row.Item("BOMComponentID")) Then
					If BOMCompID <> Row.Item("BOMComponentID") Then

						objComp = objproc.Components.AddLine(Row.Item("CompItemID"), Nlz(Row.Item("CompDescription"), ""), 0, 0, 0, 0, False, 0) 'component description is used as location description
						objComp.UOM = GetUOM(Row.Item("CompDefaultUOMID"), Row.Item("UseUOMID")) 'where to pick item
						objComp.ConversionRate = GetConvRate(Row.Item("UseFactor"))  '   "
						objComp.Cost = GetDisplayAmount(objComp.ConversionRate, Row.Item("CostPer"), -1, 1)     '   "
						objComp.QuantityPer = GetDisplayQty(objComp.ConversionRate, Row.Item("QuantityPer"), 1)   'from comp inventory. Used on the comp line items on WO
						objComp.ItemType = Row.Item("NCItemTypeID")
						objComp.IsCosted = Row.Item("IsCosted")
						objComp.NameNumber = Row.Item("CompName")
						objComp.IsSerialized = CBool(Row.Item("CompHasLots"))
						objComp.FillBins.DefaultBin = CInt(Row.Item("DefaultBin"))
						objComp.IsOneTime = CBool(Row.Item("IsOneTime"))
						objComp.BOMCompID = CInt(Row.Item("BOMComponentID"))

						' Component quantity is per-unit quantity times the order quantity, e.g. 2
						' per unit for 5 ordered gives 10.
						objComp.QtyOrdered = objComp.QuantityPer * m_QtyOrdered

						If IsItemCounted(objComp.ItemType) Then
							If InStr(strList, Str(objComp.ItemID)) = 0 Then
								strList = strList & "," & objComp.ItemID
							End If
						End If

						mobjFlds.CopyCustomFields("ItemInventory", Row, objComp.CustomFieldTable, objComp)

						BOMCompID = CInt(Row.Item("BOMComponentID"))
					End If
				End If

			Next

			For Each row2 As DataRow In rs.Tables(1).Rows
				' A process counts as having bins only when the stored count is above 1.
				Processes(row2("ProcessID")).HasBins = row2("HasBins") > 1
			Next

			For Each row As DataRow In rs.Tables(2).Rows
				' These rows fill the custom fields of the work order itself, not its components.
				mobjFlds.CopyCustomFields("ItemInventory", row, CustomFieldTable, Me)
			Next

			If IsItemCounted(m_FI.ItemType) Then
				If InStr(strList, CStr(m_ItemID)) = 0 Then
					strList = strList & "," & m_ItemID
				End If
			End If

			m_FI.FillBins.DefaultBin = DefaultBin

			m_FI.FillBins.Parent = m_FI
			m_IsLoaded = True
			Return True

		Catch exc As Exception
			Throw exc
		Finally
			' The connection is closed whether the load succeeds or throws.
			clsDB.CloseConnection()
		End Try
	End Function

	''' <summary>
	''' Dependencies with zero quantity are removed; every other one keeps its current quantity as
	''' the previous quantity.
	''' </summary>
	Private Function UpdatePrevDepQty() As Boolean
		For i As Integer = m_FI.Dependency.Count To 1 Step -1
			Dim d As Dep = m_FI.Dependency.Item(i)
			If d.Quantity = 0 Then
				m_FI.Dependency.Coltn.Remove(d.Key)
			Else
				d.PrevQuantity = d.Quantity
			End If
		Next
	End Function
End Class
