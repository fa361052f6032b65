' Holds one kit rule, which pairs an item of a precomponent with an item of a kit component and
' carries the IDs and display names of both sides. Name properties are length-checked and routed
' through ChangeVal together with the HasChanged flag. The ID properties are plain assignments.
Option Strict Off
Option Explicit On

Public Class KitRuleComponent
    Const MODNAME As String = "KitRuleComponent"
    Private mCntrID As Integer
    Private mName As String
    Private mPName As String
    Private mPItemName As String
    Private mKItemName As String
    Private mDescription As String
    Private mPreComponentID As Integer
    Private mKitComponentID As Integer
    Private mPreComponentItemID As Integer
    Private mKitComponentItemID As Integer
    Private mPreSelectionItemID As Integer
    Private mPreSelectionKitItemID As Integer
    Private mHasChanged As Boolean
    ''' <summary>
    ''' The owning rule collection; this class never sets it on its own.
    ''' </summary>
    Private mParent As KitRuleComponents

    ''' <summary>
    ''' Identifies the item pair, e.g. PreComponentItemID 12 and KitComponentItemID 40 give "12-40".
    ''' </summary>
    Public ReadOnly Property KeyString() As String
        Get
            KeyString = CStr(PreComponentItemID) & "-" & CStr(KitComponentItemID)
        End Get
    End Property
    Public Property Parent() As KitRuleComponents
        Get
            Parent = mParent
        End Get
        Set(ByVal Value As KitRuleComponents)
            mParent = Value
        End Set
    End Property
    Public Property Name() As String
        Get
            Name = mName
        End Get
        Set(ByVal Value As String)
            ' The value is stored only if CheckFieldLen accepts it against 60 characters;
            ' ChangeVal receives the old value, the new one and mHasChanged.
            If CheckFieldLen("Name", Value, 60, MODNAME) Then mName = ChangeVal(True, mName, Value, mHasChanged, False, "")
        End Set
    End Property
    Public Property PreComponentName() As String
        Get
            PreComponentName = mPName
        End Get
        Set(ByVal Value As String)
            ' Every name setter passes the label "Name" to CheckFieldLen, whichever property is
            ' being set.
            If CheckFieldLen("Name", Value, 60, MODNAME) Then mPName = ChangeVal(True, mPName, Value, mHasChanged, False, "")
        End Set
    End Property
    Public Property PreComponentItemName() As String
        Get
            PreComponentItemName = mPItemName
        End Get
        Set(ByVal Value As String)
            If CheckFieldLen("Name", Value, 60, MODNAME) Then mPItemName = ChangeVal(True, mPItemName, Value, mHasChanged, False, "")
        End Set
    End Property
    Public Property KitComponentItemName() As String
        Get
            KitComponentItemName = mKItemName
        End Get
        Set(ByVal Value As String)
            If CheckFieldLen("Name", Value, 60, MODNAME) Then mKItemName = ChangeVal(True, mKItemName, Value, mHasChanged, False, "")
        End Set
    End Property
    Public Property CntrID() As Integer
        Get
            CntrID = mCntrID
        End Get
        Set(ByVal Value As Integer)
            mCntrID = Value
        End Set
    End Property
    ''' <summary>
    ''' ID setters assign directly and leave mHasChanged untouched, unlike the name setters.
    ''' </summary>
    Public Property PreComponentID() As Integer
        Get
            PreComponentID = mPreComponentID
        End Get
        Set(ByVal Value As Integer)
            mPreComponentID = Value
        End Set
    End Property
    Public Property PreComponentItemID() As Integer
        Get
            PreComponentItemID = mPreComponentItemID
        End Get
        Set(ByVal Value As Integer)
            mPreComponentItemID = Value
        End Set
    End Property
    Public Property KitComponentItemID() As Integer
        Get
            KitComponentItemID = mKitComponentItemID
        End Get
        Set(ByVal Value As Integer)
            mKitComponentItemID = Value
        End Set
    End Property
    Public Property KitComponentID() As Integer
        Get
            KitComponentID = mKitComponentID
        End Get
        Set(ByVal Value As Integer)
            mKitComponentID = Value
        End Set
    End Property
    ''' <summary>
    ''' Can be set or cleared directly, independent of the stored values.
    ''' </summary>
    Public Property HasChanged() As Boolean
        Get
            HasChanged = mHasChanged
        End Get
        Set(ByVal Value As Boolean)
            mHasChanged = Value
        End Set
    End Property
End Class
