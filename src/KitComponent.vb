' Holds one kit component: its name, description, type, display order and active/printable flags,
' plus its own selections and rule collections, both created in the constructor with this
' component set as their Parent. Most setters pass the old value, the new value and mHasChanged to
' changeval. HasChanged combines this object's flag with the flags of both child collections.
' Changing ComponentType also enforces rules on the selections and clears the rules when needed.
#If COMPACT_FRAMEWORK Then
Imports System
#End If
<System.Serializable(), System.Runtime.InteropServices.ProgId("KitComponent_NET.KitComponent")> _
Public Class KitComponent
	Private Const MODNAME As String = "KitComponent"
	Private mName As String
	Private mDescription As String
	Private mComponentID As Integer
	Private mType As NCDataTypes.KitType
	Private mHasChanged As Boolean
	Private mKitSelections As KitSelections
	Private mParent As KitComponents
	Private mDisplayOrder As Short
	Private mIsActive As Boolean
	Private mIsPrintable As Boolean
	Private mKitRuleComponents As KitRuleComponents		'4620 Rules Setup

	'4620 Rules Setup
	Public ReadOnly Property RuleComponents() As KitRuleComponents
		Get
			Return mKitRuleComponents
		End Get
	End Property

	Public Property IsPrintable() As Boolean
		Get
			Return mIsPrintable
		End Get
		Set(ByVal Value As Boolean)
			mIsPrintable = changeval(True, mIsPrintable, Value, mHasChanged, False, "")
		End Set
	End Property

	Public Property IsActive() As Boolean
		Get
			Return mIsActive
		End Get

		Set(ByVal Value As Boolean)
			mIsActive = changeval(True, mIsActive, Value, mHasChanged, False, "")
		End Set
	End Property

	Public Property DisplayOrder() As Short
		Get
			Return mDisplayOrder
		End Get
		Set(ByVal Value As Short)
			' This setter does not go through changeval, so reordering components does not by
			' itself mark this one as changed.
			mDisplayOrder = Value
		End Set
	End Property

	Public Property Parent() As KitComponents
		Get
			Return mParent
		End Get
		Set(ByVal Value As KitComponents)
			mParent = Value
		End Set
	End Property

	Public Property Name() As String
		Get
			Name = mName
		End Get
		Set(ByVal Value As String)
			' A name longer than 60 characters fails CheckFieldLen, and the old name is kept.
			If CheckFieldLen("Name", Value, 60, MODNAME) Then
				mName = changeval(True, mName, Value, mHasChanged, False, "")
			End If
		End Set
	End Property

	Public Property ComponentType() As NCDataTypes.KitType
		Get
			ComponentType = mType
		End Get
		Set(ByVal Value As NCDataTypes.KitType)
			Dim observj As KitSelection

			' A fixed component may hold at most one selection. With two or more, error 530 is
			' raised and the type stays as it was.
			If Value = NCDataTypes.KitType.fixed And Selections.Count > 1 Then
				RaiseError(530, "KitComponent:ComponentType", "A component cannot be changed to a fixed type if it has multiple selections.")
			Else
				' And binds tighter than Or here, so this matches only a switch from YesNo to
				' variable or from variable to YesNo. Kit.ValidatePrecedingRuleTypes judges these
				' two types differently, so any existing rules are dropped.
				If Value = NCDataTypes.KitType.variable And mType = NCDataTypes.KitType.YesNo Or Value = NCDataTypes.KitType.YesNo And mType = NCDataTypes.KitType.variable Then
					RuleComponents.DeleteAll() 'Following changes need user confirmation.
				End If

				' After a switch to variable, only default selections keep their BOMComponentID.
				' The others go to 0, which HasConfiguration and IsFullyConfigured read as not
				' configured.
				If Value = NCDataTypes.KitType.variable Then
					For Each observj In Selections
						If Not observj.IsDefault Then
							observj.BOMComponentID = 0 'Clear configured Item for non default selections.
						End If
					Next
				End If

				mType = changeval(True, mType, Value, mHasChanged, False, "")
			End If
		End Set
	End Property

	Public Property ComponentID() As Integer
		Get
			Return mComponentID
		End Get
		Set(ByVal Value As Integer)
			mComponentID = Value
		End Set
	End Property

	Public Property Description() As String
		Get
			Return mDescription
		End Get
		Set(ByVal Value As String)
			If CheckFieldLen("Description", Value, 4000, MODNAME) Then
				mDescription = changeval(True, mDescription, Value, mHasChanged, False, "")
			End If
		End Set
	End Property

	Public Property HasChanged() As Boolean
		Get
			If mHasChanged Then
				Return True
			Else
				If Selections.HasChanged Then
					Return True
				ElseIf RuleComponents.HasChanged Then
					Return True
				End If
			End If
		End Get
		Set(ByVal Value As Boolean)
			' Setting the flag also pushes the same value down to both child collections, so
			' clearing it here clears the whole component.
			mHasChanged = Value
			Selections.HasChanged = Value
			RuleComponents.HasChanged = Value
		End Set
	End Property
	Public ReadOnly Property Selections() As KitSelections
		Get
			Return mKitSelections
		End Get
	End Property
	Public ReadOnly Property ComponentTypeName() As String
		Get
			Select Case ComponentType
				Case NCDataTypes.KitType.fixed
					ComponentTypeName = "Fixed"
				Case NCDataTypes.KitType.variable
					Return "Variable"
				' Any type other than fixed or variable is shown as "Yes/No".
				Case Else
					Return "Yes/No"
			End Select
		End Get
	End Property

	Private Sub Class_Initialize_Renamed()
		mKitSelections = New KitSelections
		mKitSelections.Parent = Me
		mKitRuleComponents = New KitRuleComponents		 '4620 Rules Setup
		mKitRuleComponents.Parent = Me					 '4620 Rules Setup
		' New components start active and printable. Kit.load then overwrites both flags from each
		' row.
		mIsActive = True
		mIsPrintable = True
	End Sub

	Public Sub New()
		Class_Initialize_Renamed()
	End Sub

	Private Sub Class_Terminate_Renamed()
		mKitSelections = Nothing
	End Sub

	'usually called by update choices to choose a component item
	Public Function HasConfiguration() As Boolean

		Dim obj As KitSelection
		' Returns True at the first selection with a BOM component. If there is none, or the list
		' is empty, the function returns the default False.
		For Each obj In Selections
			If obj.BOMComponentID <> 0 Then
				Return True
			End If
		Next

	End Function

	'5845 2014-08-12
	'Returns true if all the selection items have associated BOM components configured
	'else false if not all BOM components have been selected for the current component
	Public Function IsFullyConfigured() As Boolean
		Dim obj As KitSelection
		IsFullyConfigured = True
		' With no selections the loop never runs, so an empty component counts as fully
		' configured.
		For Each obj In Selections
			If obj.BOMComponentID = 0 Then
				IsFullyConfigured = False
				Exit Function
			End If
		Next
	End Function
End Class
