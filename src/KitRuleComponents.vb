' Holds the rules for one kit component, each keyed by its precomponent item ID and kit component
' item ID joined by a hyphen. Removed rules are kept in a second collection so that a save can
' delete their records. Add checks a new rule against the owning component and the kit's other
' components before storing it, using PreCompCount and CheckDefaultSelection. Delete runs the
' reverse default check through CheckDefaultForDelete. Parent must be set before Add or Delete,
' since both reach the kit through it.
Option Explicit On

Public Class KitRuleComponents
	Implements System.Collections.IEnumerable
	Private Const MODNAME As String = "KitRuleComponents"
	
	'2/7/08
	
	'***THIS LIST OF DELETED PRODUCTS IS USED UPON SAVE TO DETERMINE
	'   WHAT KIT_BINDER_COMPONENT RECORDS TO DELETE
	Private colRuleComponents As Collection
	''' <summary>
	''' Entries are added here without a key, in the order Delete or Remove handled them.
	''' </summary>
	Private colRuleDelComponents As Collection
	''' <summary>
	''' Set by Add, Delete and Remove; the HasChanged getter also reports True when any entry's own
	''' flag is set.
	''' </summary>
	Private m_HasChanged As Boolean '12/27/07
	
	'8/13/07
	Friend ReadOnly Property RulesCollection() As Collection
		Get
			RulesCollection = colRuleComponents
		End Get
	End Property
	'11/16/07
	Dim m_Parent As KitComponent
	Public Property Parent() As KitComponent
		Get
			Parent = m_Parent
		End Get
		Set(ByVal value As KitComponent) '2010/01/21 - Converted to standard set method
			m_Parent = value
		End Set
	End Property
	
	Friend Property DeletedItems() As Collection
		Get
			DeletedItems = colRuleDelComponents
		End Get
		Set(ByVal Value As Collection)
			colRuleDelComponents = Value
		End Set
	End Property
	
	
	Default Public ReadOnly Property Item(ByVal IndexKey As Object) As KitRuleComponent
		Get
			' Converting to String makes every lookup a key lookup, so an Integer 3 looks for key
			' "3" rather than the third entry; rule keys look like "7-12".
			Item = CType(colRuleComponents.Item(CStr(IndexKey)), KitRuleComponent)
		End Get
	End Property
	
	
	Public Property HasChanged() As Boolean '12/28/07
		Get
			' The collection's own flag is checked first, then each entry until one has changed;
			' if none has, the property keeps its default of False.
			If m_HasChanged = True Then
				HasChanged = True
				Exit Property
			Else
				'8/13/07
				Dim c As KitRuleComponent
				For Each c In Me
					If c.HasChanged = True Then
						HasChanged = True
						Exit Property
					End If
				Next c
			End If

		End Get
		Set(ByVal Value As Boolean)
			'8/13/07
			m_HasChanged = Value
			' Pushes the value down to every entry, so setting False clears the whole set at once.
			Dim c As KitRuleComponent
			For Each c In Me
				c.HasChanged = Value
			Next c
		End Set
	End Property
	'8/13/07
	Public ReadOnly Property Count() As Short
		Get
			Count = CShort(colRuleComponents.Count)
		End Get
	End Property
	
	Public ReadOnly Property PreCompCount(ByVal CompID As Integer, ByVal PreCompID As Integer, ByVal PreCompItemID As Integer) As Short
		Get
			Dim c As KitRuleComponent
			For Each c In Me
				' Counts entries matching all three IDs; with component 5, precomponent 3 and
				' precomponent item 7, only rules carrying exactly 5, 3 and 7 are counted.
				If c.PreComponentID = PreCompID And c.KitComponentID = CompID And c.PreComponentItemID = PreCompItemID Then
					PreCompCount += 1S
				End If
			Next c
		End Get
	End Property
	
	Private Sub Class_Initialize_Renamed()
		colRuleComponents = New Collection
		colRuleDelComponents = New Collection
	End Sub
	
	''' <summary>
	''' Both collections are created here; every other member depends on them existing.
	''' </summary>
	Public Sub New()
		MyBase.New()
		Class_Initialize_Renamed()
	End Sub
	
	Private Sub Class_Terminate_Renamed()
		'10/28/05
		
		colRuleComponents = Nothing
		colRuleDelComponents = Nothing
	End Sub
	
	Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
		' Lets the For Each loops over Me walk the rule entries directly.
		GetEnumerator = colRuleComponents.GetEnumerator
	End Function
	
	'8/13/07
	Public Function Exists(ByRef PreCompItemID As Integer, ByRef KitCompItemID As Integer) As Boolean
		' Matches the same two item IDs that form the key, so True means Add with these IDs would
		' hit a duplicate key.
		Dim r As KitRuleComponent
		
		For Each r In Me
			If r.PreComponentItemID = PreCompItemID And r.KitComponentItemID = KitCompItemID Then
				Exists = True
				Exit Function
			End If
		Next r
	End Function
	
	'1/23/12 - Bug Fix
	Public Function PreCompExists(ByRef PreCompID As Integer) As Boolean
		' True if any rule is preceded by the given component, whatever its items.
		Dim r As KitRuleComponent
		For Each r In Me
			If r.PreComponentID = PreCompID Then
				PreCompExists = True
				Exit Function
			End If
		Next r
	End Function
	'1/23/12 - Bug Fix
	Public Function CompExists(ByRef CompID As Integer) As Boolean
		Dim r As KitRuleComponent
		For Each r In Me
			If r.KitComponentID = CompID Then
				CompExists = True
				Exit Function
			End If
		Next r
	End Function
	
	''' <summary>
	''' Narrower than PreCompExists: both the precomponent and one of its items must match.
	''' </summary>
	Public Function PreCompAndPreCompItemExists(ByRef PreCompID As Integer, ByRef PreCompItemID As Integer) As Boolean
		Dim r As KitRuleComponent
		For Each r In Me
			If r.PreComponentID = PreCompID And r.PreComponentItemID = PreCompItemID Then
				PreCompAndPreCompItemExists = True
				Exit Function
			End If
		Next r
	End Function
	
	''' <summary>
	''' Climbs three Parent levels to the kit and finds the precomponent there. Returns True only
	''' when the precomponent item and this component's item are both defaults.
	''' </summary>
	Private Function CheckDefaultForDelete(ByRef KitCompID As Integer, ByRef PreCompID As Integer, ByRef KitItemID As Integer, ByRef PreItemID As Integer) As Boolean
		Dim k As Kit
		Dim pc As KitComponent = Nothing
		Dim c As KitComponent
		
		CheckDefaultForDelete = False
		k = Parent.Parent.Parent
		For	Each c In k.Components
			If c.ComponentID = PreCompID Then
				pc = c
				Exit For
			End If
		Next c
		
		' If no kit component has PreCompID, the result stays False.
		If pc Is Nothing = False Then
			If pc.Selections.Item(CStr(PreItemID)).IsDefault = True And Parent.Selections.Item(CStr(KitItemID)).IsDefault = True Then
				CheckDefaultForDelete = True
			End If
		End If
		
		pc = Nothing
		c = Nothing
		k = Nothing
		
	End Function
	
	''' <summary>
	''' Runs only for the first rule on a precomponent item. Example: no rules yet for precomponent
	''' item 7, which is a default, and kit item 12 is not a default, so the result is False and Add
	''' raises 595. A second rule on item 7 skips the check.
	''' </summary>
	Private Function CheckDefaultSelection(ByRef KitCompID As Integer, ByRef PreCompID As Integer, ByRef KitItemID As Integer, ByRef PreItemID As Integer) As Boolean
		Dim k As Kit = Nothing '9/23/11
		Dim pc As KitComponent = Nothing '9/12/06
		Dim c As KitComponent = Nothing
		Dim kc As KitComponent = Nothing
		
		CheckDefaultSelection = True
		If PreCompCount(KitCompID, PreCompID, PreItemID) = 0 Then
			k = Parent.Parent.Parent '9/23/11
			' Because of the ElseIf, a component whose ID equals both KitCompID and PreCompID is
			' taken only as kc.
			For	Each c In k.Components  '7/31/10 - Added Kit object as a result of restructure of KitComponents object
				If c.ComponentID = KitCompID Then
					kc = c
				ElseIf c.ComponentID = PreCompID Then 
					pc = c
				End If
			Next c
			
			If kc Is Nothing = False And pc Is Nothing = False Then
				If pc.Selections.Item(CStr(PreItemID)).IsDefault = True And kc.Selections.Item(CStr(KitItemID)).IsDefault = False Then
					CheckDefaultSelection = False
				End If
			End If
		End If
		c = Nothing
		kc = Nothing
		k = Nothing
		Exit Function
	End Function
	
	Public Function Add(ByRef KitItemID As Integer, ByRef KitItemName As String, Optional ByRef KitComponentID As Integer = 0, Optional ByRef KitCompName As String = "", Optional ByRef PreItemID As Integer = 0, Optional ByRef PreItemName As String = "", Optional ByRef PreComponentID As Integer = 0, Optional ByRef PreCompName As String = "", Optional ByRef IsPrintable As Short = 1) As KitRuleComponent
		Dim cr As KitRuleComponent = Nothing
		' Checks apply only when the object four Parent levels up reports IsLoaded; rules added
		' while it is False skip all of them.
		If (Me.Parent.Parent.Parent.Parent.IsLoaded = True) Then
			Dim lBool As Boolean
			Dim cSel As KitComponent '2/16/12 - Added to check to see if the selected component is preceeded by a yes/no component
			
			cSel = Parent.Parent.GetKitComponent(PreComponentID)
			
			'2/16/12 - Added to check to see if the selected component is preceeded by a yes/no component
			If cSel.ComponentType = NCDataTypes.KitType.fixed Or Parent.ComponentType = NCDataTypes.KitType.fixed Then
				Dim lRes As Integer = 521
				Dim lSrc As String = "KitRuleComponents.Add"
				Call RaiseError(lRes, lSrc, "You cannot apply rules to fixed components.")
			ElseIf cSel.ComponentType = NCDataTypes.KitType.YesNo And Parent.ComponentType = NCDataTypes.KitType.variable Then 
				Dim lRes As Integer = 521
				Dim lSrc As String = "KitRuleComponents.Add"
				Call RaiseError(lRes, lSrc, "You cannot apply rules if the preceeding component is yes/no and the rule component is variable.")
			ElseIf Parent.ComponentID = 0 Then 
				Dim lRes As Integer = 521
				Dim lSrc As String = "KitRuleComponents.Add"
				Call RaiseError(lRes, lSrc, "You must save the item before assigning rules.")
			ElseIf Parent.DisplayOrder = 0 Then 
				Dim lRes As Integer = 521
				Dim lSrc As String = "KitRuleComponents.Add"
				Call RaiseError(lRes, lSrc, "Rules cannot apply to the first component.")
			ElseIf Parent.DisplayOrder < cSel.DisplayOrder Then 
				Dim lRes As Integer = 521
				Dim lSrc As String = "KitRuleComponents.Add"
				Call RaiseError(lRes, lSrc, "Rules cannot subsequent components")
			End If
			
			' The default check applies only when both components are variable; every other
			' combination passes.
			If Parent.ComponentType = NCDataTypes.KitType.variable And cSel.ComponentType = NCDataTypes.KitType.variable Then
				lBool = CheckDefaultSelection(Parent.ComponentID, PreComponentID, KitItemID, PreItemID)
			Else
				lBool = True
			End If
			'2/16/12 - End of added code
			
			If lBool = False Then
				'Cannot Choose a selection of the prefixing component that is a default and then choose the not-default item new
				'7-13-09
				Dim lRes As Integer = 595
				Dim lSrc As String = "KitRuleComponents.Add"
				Call RaiseError(lRes, lSrc, "The precomponent item selected is the default, therefore the first rule item selected must also be the default.")
				Exit Function
			End If
		End If
		
		' The kit component name is stored in Name, and IsPrintable is not used.
		cr = New KitRuleComponent
		With cr
			
			.Name = KitCompName
			.PreComponentID = PreComponentID
			.PreComponentName = PreCompName
			.PreComponentItemID = PreItemID
			.PreComponentItemName = PreItemName
			.Parent = Me
			
			.KitComponentID = KitComponentID
			.KitComponentItemID = KitItemID
			.KitComponentItemName = KitItemName
			
		End With
		
		On Error Resume Next
		' A second rule with the same pair, such as "7-12", fails here and becomes error 530; On
		' Error GoTo 0 restores normal handling before the raise.
		colRuleComponents.Add(cr, CStr(cr.PreComponentItemID) & "-" & CStr(cr.KitComponentItemID))
		
		If Err.Number <> 0 Then
			On Error GoTo 0
			Dim lngRes As Integer = 530
			Dim lngSrc As String = "KitRuleComponents:Add"
			Call RaiseError(lngRes, lngSrc)
		Else
			On Error GoTo 0
		End If
		
		m_HasChanged = True
		Add = cr
	End Function
	
	Private bDeleteAll As Boolean '8/14/09
	Public Sub DeleteAll()
		Dim c As KitRuleComponent
		' The flag tells Delete to skip its default check so that every entry can go.
		bDeleteAll = True
		For	Each c In colRuleComponents
			Delete(c.KeyString)
		Next c
		bDeleteAll = False
	End Sub
	
	Public Sub Delete(ByRef IndexKey As Object)
		'10/24/05 added code to allow undo delete of child components on delete of primary component
		Dim intRes As Integer
		Dim strSrc As String
		
		Dim lpCR As KitRuleComponent
		' IndexKey is passed through unconverted, so unlike Item an Integer here selects by
		' position.
		lpCR = CType(colRuleComponents.Item(IndexKey), KitRuleComponent)
		If bDeleteAll = False Then
			' For non-yes/no components, deletion is refused with 595 when more than one matching
			' rule exists and both items are defaults.
			If Me.Parent.ComponentType <> NCDataTypes.KitType.YesNo Then '8/10/12 - This check is done in ApplyToAll For Yes/No rules.
				If PreCompCount(lpCR.KitComponentID, lpCR.PreComponentID, lpCR.PreComponentItemID) > 1 Then
					If CheckDefaultForDelete(Parent.ComponentID, lpCR.PreComponentID, lpCR.KitComponentItemID, lpCR.PreComponentItemID) = True Then
						intRes = 595
						strSrc = "KitRuleComponents:CheckDefaultSelection"
						RaiseError(intRes, strSrc, "The precomponent item selected is the default, therefore the first rule item selected must also be the default.")
					End If
				End If
			End If
		End If
		
		' Kept in the deleted list before removal so the save can delete the matching record.
		colRuleDelComponents.Add(lpCR)
		colRuleComponents.Remove(IndexKey)
		
		m_HasChanged = True
	End Sub
	
	''' <summary>
	''' Same as Delete but without any default checks.
	''' </summary>
	Public Sub Remove(ByRef IndexKey As Object)
		'10/24/05 added code to allow undo delete of child components on delete of primary component
		
		Dim lpCR As KitRuleComponent
		lpCR = CType(colRuleComponents.Item(IndexKey), KitRuleComponent)
		
		colRuleDelComponents.Add(lpCR)
		colRuleComponents.Remove(IndexKey)
		
		m_HasChanged = True
	End Sub
End Class
