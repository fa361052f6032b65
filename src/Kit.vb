#If COMPACT_FRAMEWORK Then
Imports System
Imports System.Data
#End If
<System.Serializable(), System.Runtime.InteropServices.ProgId("Kit_NET.Kit")> _
Public Class Kit
	Private Const MODNAME As String = "Kit"
	Private m_KitComponents As KitComponents
	Private m_HasChanged As Boolean
	Private m_Parent As Item
	Private m_ForSO As Boolean '4905 include for sales or purchase?
	Private mMarkedForDeletion As Boolean		'4471 Delete this object from database
	'4620 Rule Setup - Validate that selected rule component can be part of relation
	Public Function ValidatePrecedingRuleTypes(ByVal DisplayOrder As Integer) As Boolean

		Dim obj As KitComponent
		Dim objPre As KitComponent
		Dim badRefs As New Collection

		If DisplayOrder = 0 Then
			RaiseError(521, "Kit.ValidatePrecedingRuleType", "Rules cannot apply to the first component.")
		End If

		' The target component is looked up by its DisplayOrder as a string key.
		objPre = Components(CStr(DisplayOrder))
		If objPre.ComponentID = 0 Then
			RaiseError(521, "Kit.ValidatePrecedingRuleType", "You must save the item before assigning rules.")
		End If

		If objPre.ComponentType <> NCDataTypes.KitType.fixed Then

			' Collects every earlier non-fixed component, skipping Yes/No ones when the target is
			' variable. An unsaved component among them raises an error.
			For Each obj In Components
				If obj.DisplayOrder < DisplayOrder Then
					If obj.ComponentType <> NCDataTypes.KitType.fixed Then
						If obj.ComponentType = NCDataTypes.KitType.YesNo And objPre.ComponentType = NCDataTypes.KitType.variable Then
							'same as if previous is no object.componenttype <> variable 
						Else
							If obj.ComponentID = 0 Then
								RaiseError(521, "Kit.ValidatePrecedingRuleType", "You must save the item before assigning rules.")
							End If
							badRefs.Add(obj.ComponentType, , , )
						End If
					End If
				End If
			Next

		End If

		' An error is raised if nothing was collected, which also covers a fixed target. Otherwise
		' the result is always True.
		If badRefs.Count = 0 Then
			RaiseError(521, "Kit.ValidatePrecedingRuleType", "You cannot apply rules to this component type and the types of the preceeding components.")

		End If

		Return True
	End Function

	Public Property MarkForDeletion() As Boolean
		Get
			Return mMarkedForDeletion
		End Get
		Set(ByVal Value As Boolean)
			mMarkedForDeletion = Value
			' The flag is set even when the value is unchanged, so a deletion request always
			' counts as a pending change.
			m_HasChanged = True
		End Set
	End Property

	'4905 - include for sales or purchase flag
	Public Property ForSO() As Boolean
		Get
			Return m_ForSO
		End Get
		Set(ByVal Value As Boolean)
			If m_ForSO <> Value Then			 'If not changed, then we're done.
				m_ForSO = Value
				' Setting False leaves the rule includes as they are.
				If Value Then
					'PO is included by default. Reset this.
					Components.SetRuleIncludes()
				End If
			End If
		End Set
	End Property

	Public ReadOnly Property Components() As KitComponents
		Get
			Return m_KitComponents
		End Get
	End Property

	Public Property Parent() As Item
		Set(ByVal Value As Item)
			m_Parent = Value
		End Set
		Get
			Return m_Parent
		End Get
	End Property

	Public ReadOnly Property ItemID() As Integer
		Get
			Return Parent.ID
		End Get
	End Property


	Public Property HasChanged() As Boolean
		Get
			' Returns False when neither the kit nor Components reports a change.
			If m_HasChanged Then
				Return True
			Else
				If Components.HasChanged Then
					Return True
				Else
				End If
			End If
		End Get

		Set(ByVal Value As Boolean)
			' Clearing the kit's flag also clears Components.HasChanged.
			m_HasChanged = Value
			Components.HasChanged = Value
		End Set
	End Property

	Public ReadOnly Property TranType() As NCDataTypes.NC_TranType
		Get
			TranType = NCDataTypes.NC_TranType.NC_TranType_Kit
		End Get
	End Property
	Private Function Validate() As Boolean
		'validate the kit does NOT contain itself

		Dim objComponent As KitComponent
		For Each objComponent In Components
			' Every component must have at least one selection. Error 545 is raised for the first
			' component that has none.
			If objComponent.Selections.Count < 1 Then
				RaiseError(545, "Kit:Validate_Kit", "Kit Component " & objComponent.Name & " must have at least one item associated with it.")
			End If
		Next

		Return True
	End Function

	Private Sub Class_Initialize_Renamed()
		' Components hold a back-reference to this kit, and load sets it again.
		m_KitComponents = New KitComponents
		m_KitComponents.Parent = Me
	End Sub

	Public Sub New()
		Class_Initialize_Renamed()
	End Sub

	Private Sub Class_Terminate_Renamed()
		m_KitComponents = Nothing
	End Sub

	Public Function load(ByRef objItem As Item, ByRef dt As DataTable) As Boolean
		' Get all comonents and selections by look through the record set.  Each time
		' the component id changes, add a component object to the collection.  Each record
		' contains a selection, which is always added to the component's selection collection.

		Dim objComponent As KitComponent
		Dim objSelection As KitSelection
		Dim KitComponentID As Integer
		Dim i As Integer
		Dim DBaseReader As cDAL

		objComponent = Nothing
		objSelection = Nothing
		KitComponentID = 0
		m_Parent = objItem
		Components.Parent = Me
		DBaseReader = New cDAL

		For i = 0 To dt.Rows.Count - 1
			' Rows must arrive grouped by KitComponentID. A component is added each time the ID
			' differs from the previous row, so a split group would add the same component twice.
			' IDs must be nonzero, because 0 is the starting value and a first row with ID 0 would
			' have no component for its selection.
			If dt.Rows(i)("KitComponentID") <> KitComponentID Then
				'load when new component arises
				objComponent = Components.Add(dt.Rows(i)("DisplayOrder"), dt.Rows(i)("ComponentName"), Nlz(dt.Rows(i)("Description"), ""), dt.Rows(i)("ComponentType"), dt.Rows(i)("KitComponentID"))
				with objcomponent
					.IsActive = dt.Rows(i)("IsActive")
					.IsPrintable = dt.Rows(i)("IsPrintable")
				end with
				KitComponentID = dt.Rows(i)("KitComponentID")
			End If
			objSelection = objComponent.Selections.Add(dt.Rows(i)("KitSelectionItemID"), dt.Rows(i)("FullName"), dt.Rows(i)("Price"), dt.Rows(i)("QtyPerUnit"), dt.Rows(i)("IsDefault"), 0, "", False, 0, 0)
			objSelection.KitSelectionID = dt.Rows(i)("KitSelectionID")
			objSelection.BOMComponentID = Nlz(dt.Rows(i)("BOMCompID"), 0)
			objSelection.SalesDescription = Nlz(dt.Rows(i)("SalesDesc"), "")
			If dt.Rows(i)("ComponentType") = NCDataTypes.KitType.YesNo Then
				' For Yes/No components, inclusion is the inverse of IsOptional. The loaded state
				' is also kept in OriginalIsIncluded.
				objSelection.IsIncluded = Not dt.Rows(i)("IsOptional")
				objSelection.OriginalIsIncluded = objSelection.IsIncluded
			End If
		Next

		' The setter also resets Components.HasChanged.
		HasChanged = False 'Set to false as a new object will be set to true by ChangeVal in class level

		Return True

	End Function
	Friend Sub LoadKitRules(ByRef dt As DataTable)
		Dim objRule As KitRuleComponent
		Dim compobj As KitComponent

		For Each dr As DataRow In dt.Rows
			'in form displaying rules, repetitive data is not shown, so DisplayOrder as to be incremented by one.
			compobj = Components(dr("DisplayOrder") + 1)
			objRule = compobj.RuleComponents.Add(dr("KitComponentItemID"), dr("KitItemName"), dr("KitComponentID"), dr("KitComponentName"), dr("PreComponentItemID"), dr("PreItemName"), dr("PreComponentID"), dr("PreComponentName"), 1)
			objRule.CntrID = dr("CntrID")
		Next

		'Fix annoying warnings
		compobj = Nothing
		objRule = Nothing

	End Sub

	''' <summary>
	''' Writes the kit of its item: deleted components go with their selections, the others are
	''' inserted (taking their new IDs) or rewritten, each with its selections, and the rules are
	''' written again.
	''' </summary>
	Friend Sub Save(ByVal Conn As SqlClient.SqlConnection, ByVal Tran As SqlClient.SqlTransaction)
		Dim db As New SQLHelper(False)
		For Each comp As KitComponent In Components.DeletedItems
			db.ExecNonQuery("DELETE FROM KitRule WHERE KitComponentID = @ID OR PreComponentID = @ID; DELETE FROM KitComponent WHERE KitComponentID = @ID", Conn, Tran, P("@ID", comp.ComponentID))
		Next
		db.ExecNonQuery("DELETE FROM KitRule WHERE KitItemID = @Kit", Conn, Tran, P("@Kit", Parent.ID))
		For Each comp As KitComponent In Components
			Dim compParams = P("@Kit", Parent.ID, "@ID", comp.ComponentID, "@Order", comp.DisplayOrder, "@Name", comp.Name, "@Desc", comp.Description, "@Type", CInt(comp.ComponentType), "@Active", comp.IsActive, "@Printable", comp.IsPrintable)
			If comp.ComponentID = 0 Then
				comp.ComponentID = CInt(db.ExecScalar("INSERT INTO KitComponent (KitItemID, DisplayOrder, ComponentName, Description, ComponentType, IsActive, IsPrintable) VALUES (@Kit, @Order, @Name, @Desc, @Type, @Active, @Printable); SELECT @@IDENTITY", Conn, Tran, compParams))
			Else
				db.ExecNonQuery("UPDATE KitComponent SET DisplayOrder = @Order, ComponentName = @Name, Description = @Desc, ComponentType = @Type, IsActive = @Active, IsPrintable = @Printable WHERE KitComponentID = @ID", Conn, Tran, compParams)
			End If
			Dim kept As New List(Of String) From {"0"}
			For Each sel As KitSelection In comp.Selections
				Dim selParams = P("@Comp", comp.ComponentID, "@ID", sel.KitSelectionID, "@Item", sel.ItemID, "@Price", sel.Price, "@Qty", sel.QtyPerUnit, "@Default", sel.IsDefault, "@BOM", CInt(sel.BOMComponentID), "@Optional", Not sel.IsIncluded)
				If sel.KitSelectionID = 0 Then
					sel.KitSelectionID = CInt(db.ExecScalar("INSERT INTO KitSelection (KitComponentID, KitSelectionItemID, Price, QtyPerUnit, IsDefault, BOMCompID, IsOptional) VALUES (@Comp, @Item, @Price, @Qty, @Default, NULLIF(@BOM, 0), @Optional); SELECT @@IDENTITY", Conn, Tran, selParams))
				Else
					db.ExecNonQuery("UPDATE KitSelection SET KitSelectionItemID = @Item, Price = @Price, QtyPerUnit = @Qty, IsDefault = @Default, BOMCompID = NULLIF(@BOM, 0), IsOptional = @Optional WHERE KitSelectionID = @ID", Conn, Tran, selParams)
				End If
				kept.Add(CStr(sel.KitSelectionID))
			Next
			db.ExecNonQuery("DELETE FROM KitSelection WHERE KitComponentID = @Comp AND NOT KitSelectionID IN (" & String.Join(",", kept) & ")", Conn, Tran, P("@Comp", comp.ComponentID))
		Next
		For Each comp As KitComponent In Components
			For Each rule As KitRuleComponent In comp.RuleComponents
				rule.CntrID = CInt(db.ExecScalar("INSERT INTO KitRule (KitItemID, KitComponentID, KitComponentItemID, PreComponentID, PreComponentItemID) VALUES (@Kit, @Comp, @CompItem, @Pre, @PreItem); SELECT @@IDENTITY", Conn, Tran, _
					P("@Kit", Parent.ID, "@Comp", comp.ComponentID, "@CompItem", rule.KitComponentItemID, "@Pre", rule.PreComponentID, "@PreItem", rule.PreComponentItemID)))
			Next
		Next
		Components.DeletedItems = New Collection
		HasChanged = False
	End Sub

	' Parameters from name and value pairs.
	Private Shared Function P(ByVal ParamArray pairs() As Object) As SqlClient.SqlParameter()
		Return Enumerable.Range(0, pairs.Length \ 2).Select(Function(i) New SqlClient.SqlParameter(CStr(pairs(2 * i)), pairs(2 * i + 1))).ToArray()
	End Function

	Public Sub Price(ByVal NewPrice As Double, ByVal Qty As Double)
		' 4631
		Dim CmpObj As KitComponent
		Dim Sobj As KitSelection
		Dim KitTotal As Double
		Dim NewTotal As Double

		' Only group items are repriced. For any other item type the call does nothing.
		If Parent.ItemType = NCDataTypes.NC_ItemType.NC_ItemType_Group Then
			' Components.Total(Qty) is multiplied by Qty again, and NewPrice is multiplied by Qty
			' too, so both totals are on the same scale.
			KitTotal = Components.Total(Qty) * Qty
			NewTotal = NewPrice * Qty
			If KitTotal = NewTotal Then Exit Sub
			If KitTotal = 0 Then Exit Sub			 ' be sure we don't get a zero division error
			' adjust prices so that when extended price is summed, it will equal the target value
			' Preserves relative prices of components.
			For Each CmpObj In Components
				For Each Sobj In CmpObj.Selections
					If Sobj.IsIncluded Then
						' 4599 if included, adjust the price so total = target total
						Sobj.Price = Round((Sobj.Price * Sobj.QtyPerUnit * Qty / KitTotal * NewPrice / Sobj.QtyPerUnit), 4)
					End If
				Next
			Next
		End If

	End Sub

End Class
