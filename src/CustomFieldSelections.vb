Imports PriteNex.modErrorHandler
Imports System.Data.SqlClient
Imports System.Diagnostics
<Serializable()> _
Public Class CustomFieldSelections

    Const MODNAME As String = "CustomFieldSelections"
    Dim m_DeletedItems As Collection
    Dim mParent As CustomField
    ' local variable to hold collection
    Private mCol As Collection

    Public Property Parent() As CustomField
        Get
            Parent = mParent
        End Get
        Set(ByVal Value As CustomField)
            mParent = Value
        End Set
    End Property
    ''' <summary>
    ''' The duplicate check runs only when Parent.Parent.IsLoaded is true, and Parent must be set or
    ''' this line throws. Otherwise a repeated name is rejected by the Collection key with an
    ''' ArgumentException instead of error 527.
    ''' </summary>
    Public Function Add(ByVal Name As String) As CustomFieldSelection
        'create a new object
        Dim objNewMember As CustomFieldSelection

        If Parent.Parent.IsLoaded Then If Me.Exists(Name) Then RaiseError(527, "CustomFieldSelections.Add")


        objNewMember = New CustomFieldSelection
        With objNewMember
            .Name() = Name
            .Parent = Me
        End With
        ' assign this object to the collection
        mCol.Add(objNewMember, Name)
        ' return the object created
        Add = objNewMember
        objNewMember = Nothing
    End Function
    ''' <summary>
    ''' vntIndexKey is a 1-based position or the name used as key in Add.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal vntIndexKey As Object) As CustomFieldSelection
        Get
            ' used when referencing an element in the collection
            ' vntIndexKey contains either the Index or Key to the collection
            ' Syntax: foo = x.Item(xyz) or foo = x.Item(5)
            Item = mCol.Item(vntIndexKey)
        End Get
    End Property
    Public ReadOnly Property Count() As Long
        Get
            ' used when retrieving the number of elements in the
            ' collection. Syntax: Debug.Print x.Count
            Count = mCol.Count
        End Get
    End Property
    Public Sub Remove(ByVal vntIndexKey As Object)
        ' used when removing an element from the collection
        ' vntIndexKey contains either the Index or Key
        ' Syntax: x.Remove(xyz)
        mCol.Remove(vntIndexKey)
    End Sub

    ''' <summary>
    ''' Returns -1 when a selection with that name exists and 0 otherwise, so callers can test it as
    ''' a Boolean, where -1 is True.
    ''' </summary>
    Public Function Exists(ByVal sKey) As Integer
        Dim Item As CustomFieldSelection
        Dim k As Integer = 0
        For Each Item In Me.mCol
            k = k + 1
            If Item.Name = sKey Then
                Exists = -1
                Exit For
            End If
        Next Item

    End Function

    Friend ReadOnly Property DeletedItems() As Collection
        Get
            DeletedItems = m_DeletedItems
        End Get
    End Property

    Friend Sub New()
        mCol = New Collection
        m_DeletedItems = New Collection
    End Sub

End Class
