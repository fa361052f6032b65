' Holds the definition of one user-defined field for a table, keeping most of its attributes
' inside an NCField instance and tracking edits in a single mHasChanged flag. Setters for tracked
' attributes pass the old value, the new value and mHasChanged to modDalFuncs.ChangeVal and store
' what it returns. Setters such as name, TableName and ID write directly instead. Each field
' reaches its owning CustomFields collection through Parent, which Caption uses to report
' duplicate captions within one table and IsRequired consults while the collection is still
' loading. A CustomFieldSelections list is created with each field and points back to it.
Option Explicit On

<System.Runtime.InteropServices.ProgId("CustomField_NET.CustomField")> _
<Serializable()> _
Public Class CustomField

    Private Const MODNAME As String = "CustomField"

    'local variable(s) to hold property value(s)
    Private mID As Integer
    Private mTableName As String
    ''' <summary>
    ''' Backing store for Caption, name, DataType, IsRequired and AllowNegative. It is created in
    ''' Class_Initialize_Renamed so those properties work on a fresh instance, and the Friend Field
    ''' property can replace it.
    ''' </summary>
    Private mFld As NCField
    Private mQBMappable As Boolean
    Private mIsQBMapped As Boolean
    Private mHasChanged As Boolean
    Private mQBMappingUpdated As Boolean
    Private mFillFromTable As String
    Private mSelections As CustomFieldSelections
    Private mCopyFrom As CFCopyFromType
    Private mParent As CustomFields
    Private mIsSourceTable As Boolean
    Private mOriginalRequired As Boolean        'By default False.  This is for SST0405.
    Private mFieldSize As Integer               ' Instead of depending upon the value of IsRequired being
                                                ' changed and lost, the value is "saved" before the parent
                                                ' is loaded so we have a reference to determine whether it
                                                ' changed.

    Public Property IsRequired() As Boolean
        Get
            ' The value is held in mFld.IsFilter.
            Return mFld.IsFilter
        End Get
        Set(ByVal value As Boolean)

            If Not mParent.IsLoaded Then mOriginalRequired = value
            ' This setter passes mParent.IsLoaded where the other tracked setters pass a constant
            ' True. Both this line and the one above dereference mParent, so Parent must be
            ' assigned before IsRequired is set.
            mFld.IsFilter = CBool(modDalFuncs.ChangeVal(mParent.IsLoaded, mFld.IsFilter, value, mHasChanged))

        End Set
    End Property

    Public ReadOnly Property Selections() As CustomFieldSelections
        Get
            Return mSelections
        End Get
    End Property

    Public Property Parent() As CustomFields
        Get
            Return mParent
        End Get
        Set(ByVal value As CustomFields)
            mParent = value
        End Set
    End Property

    Public Property QBMappable() As Boolean
        Get
            Return mQBMappable
        End Get
        Set(ByVal value As Boolean)
            mQBMappable = value
        End Set
    End Property

    Public Property IsQBMapped() As Boolean
        Get
            Return mIsQBMapped
        End Get
        Set(ByVal value As Boolean)
            Dim lMappable As Boolean
            ' Assigning the current value returns at once, so it neither reports an error nor
            ' touches mHasChanged.
            If value = mIsQBMapped Then Exit Property
            ' Only a request to map a field that is not QBMappable is refused. For example, value
            ' True with QBMappable False gives True And Not False = True and takes the error path,
            ' while value False always gives False, so unmapping is never blocked here.
            lMappable = value And Not QBMappable
            If lMappable Then
                RaiseError(549, "CustomField:CustomField", "The custom field cannot be mapped to a QuickBooks custom field.")
                Exit Property
            End If
            mIsQBMapped = CBool(modDalFuncs.ChangeVal(True, mIsQBMapped, value, mHasChanged))
            ' mQBMappingUpdated is set only when the field becomes mapped and is never cleared in
            ' this setter; clearing it is left to the Friend QBMappingUpdated setter.
            If mIsQBMapped Then mQBMappingUpdated = True
        End Set
    End Property

    Friend Property IsSourceTable() As Boolean
        Get
            Return mIsSourceTable
        End Get
        Set(ByVal value As Boolean)
            ' This write bypasses change tracking.
            mIsSourceTable = value
        End Set
    End Property

    Public Property AllowNegative() As Boolean
        Get
            ' AllowNegative is stored in mFld.CanShow, so code reading the NCField directly sees
            ' it under that name.
            Return mFld.CanShow
        End Get
        Set(ByVal value As Boolean)
            mFld.CanShow = CBool(modDalFuncs.ChangeVal(True, mFld.CanShow, value, mHasChanged))
        End Set
    End Property

    Friend Property CopyFromType() As CFCopyFromType
        Get
            Return mCopyFrom
        End Get
        Set(ByVal value As CFCopyFromType)
            mCopyFrom = value
        End Set
    End Property

    Public Enum CFCopyFromType
        CF_Item = 0
        CF_Customer = 1
    End Enum

    Friend Property Field() As NCField
        Get
            Return mFld
        End Get
        Set(ByVal value As NCField)
            mFld = value
        End Set
    End Property

    Public Property TableName() As String
        Get
            Return mTableName
        End Get
        Set(ByVal value As String)
            mTableName = value
        End Set
    End Property

    Public Property Caption() As String
        Get
            Return mFld.Caption
        End Get
        Set(ByVal value As String)
            Dim x As CustomField
            Dim lFoundItem As Boolean
            Dim X1 As Integer
            If Not Parent Is Nothing Then
                ' Parent items are indexed from 1 to Count. A clash needs the same TableName and
                ' the same non-empty caption on another instance, so blank captions may repeat,
                ' and giving a field its own caption again is not a clash.
                For X1 = 1 To Parent.Count
                    x = Parent.Item(X1)
                    lFoundItem = (x.TableName = Me.TableName) And (x.Caption = value) And (x IsNot Me) And (x.Caption <> "")
                    If lFoundItem Then _
                        RaiseError(530, "CustomField:Caption_Let", "A custom field with the caption " & value & " is listed multiple times for table " & TableName)
                Next
            End If
            mFld.Caption = CStr(modDalFuncs.ChangeVal(True, mFld.Caption, value, mHasChanged))

        End Set
    End Property

    Public Property name() As String
        Get
            Return mFld.FieldName
        End Get
        Set(ByVal value As String)
            ' Unlike Caption and DataType, renaming does not go through ChangeVal and leaves
            ' mHasChanged untouched.
            mFld.FieldName = value
        End Set
    End Property

    Public Property DataType() As NCDataTypes.NCFieldType
        Get
            Return mFld.DataType
        End Get
        Set(ByVal value As NCDataTypes.NCFieldType)
            mFld.DataType = CType(modDalFuncs.ChangeVal(True, mFld.DataType, value, mHasChanged), NCDataTypes.NCFieldType)
        End Set
    End Property

    Friend Property ID() As Integer
        Get
            Return mID
        End Get
        Set(ByVal Value As Integer)
            mID = Value
        End Set
    End Property

    Public Property HasChanged() As Boolean
        Get
            Return mHasChanged
        End Get
        Set(ByVal value As Boolean)
            mHasChanged = value
        End Set
    End Property

    Friend Property QBMappingUpdated() As Boolean
        Get
            Return mQBMappingUpdated
        End Get
        Set(ByVal value As Boolean)
            mQBMappingUpdated = value
        End Set
    End Property

    Friend Property FillFromTable() As String
        Get
            Return mFillFromTable
        End Get
        Set(ByVal value As String)
            mFillFromTable = CStr(modDalFuncs.ChangeVal(True, mFillFromTable, value, mHasChanged))
        End Set
    End Property

    Private Sub Class_Initialize_Renamed()
        ' mFld must exist before any NCField-backed property is used, and the new selections
        ' receive this field as their Parent.
        mFld = New NCField
        mSelections = New CustomFieldSelections
        mSelections.Parent = Me
    End Sub

    ''' <summary>
    ''' Friend, so instances can only be created inside this assembly.
    ''' </summary>
    Friend Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Public Property FieldSize() As Integer
        Get
            Return mFieldSize
        End Get
        Set(ByVal Value As Integer)
            mFieldSize = Value
        End Set
    End Property

End Class
