''' <summary>
''' Holds plain data records for a category and for one link between a category and an inventory
''' item. Each property only stores a value in its private field. Category carries a parent id, an
''' active flag and audit fields, and CategoryItem pairs a category with an item and carries that
''' item's display name.
''' </summary>
Public Class Category

    Public Shared ReadOnly CategoryIdString As String = "CategoryId"

    Private mCategoryId As Integer
    Public Property CategoryId() As Integer
        Get
            Return mCategoryId
        End Get
        Set(ByVal value As Integer)
            mCategoryId = value
        End Set
    End Property

    Private mName As String
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            mName = value
        End Set
    End Property

    ''' <summary>
    ''' The uniqueness check compares a null parent in the table as 0, so 0 here matches top-level
    ''' categories.
    ''' </summary>
    Private mParentId As Integer
    Public Property ParentId() As Integer
        Get
            Return mParentId
        End Get
        Set(ByVal value As Integer)
            mParentId = value
        End Set
    End Property

    ''' <summary>
    ''' New objects start active, and the drop-down list skips inactive categories.
    ''' </summary>
    Private mIsActive As Boolean = True
    Public Property IsActive() As Boolean
        Get
            Return mIsActive
        End Get
        Set(ByVal value As Boolean)
            mIsActive = value
        End Set
    End Property

    ''' <summary>
    ''' SaveCategory names DateTimeCreated and UserCreated in the field list it passes to
    ''' SaveObject.
    ''' </summary>
    Private mDateTimeCreated As DateTime
    Public Property DateTimeCreated() As DateTime
        Get
            Return mDateTimeCreated
        End Get
        Set(ByVal value As DateTime)
            mDateTimeCreated = value
        End Set
    End Property

    Private mDateTimeModified As DateTime
    Public Property DateTimeModified() As DateTime
        Get
            Return mDateTimeModified
        End Get
        Set(ByVal value As DateTime)
            mDateTimeModified = value
        End Set
    End Property

    Private mUserCreated As String
    Public Property UserCreated() As String
        Get
            Return mUserCreated
        End Get
        Set(ByVal value As String)
            mUserCreated = value
        End Set
    End Property

    Private mUserModified As String
    Public Property UserModified() As String
        Get
            Return mUserModified
        End Get
        Set(ByVal value As String)
            mUserModified = value
        End Set
    End Property

End Class


Public Class CategoryItem

    Private mCategoryItemId As Integer
    Public Property CategoryItemId() As Integer
        Get
            Return mCategoryItemId
        End Get
        Set(ByVal value As Integer)
            mCategoryItemId = value
        End Set
    End Property

    Private mCategoryId As Integer
    ''' <summary>
    ''' SaveCategoryItems deletes a link whose CategoryItemId is nonzero but whose CategoryId is 0,
    ''' and saves every other link.
    ''' </summary>
    Public Property CategoryId() As Integer
        Get
            Return mCategoryId
        End Get
        Set(ByVal value As Integer)
            mCategoryId = value
        End Set
    End Property

    Private mItemId As Integer
    Public Property ItemId() As Integer
        Get
            Return mItemId
        End Get
        Set(ByVal value As Integer)
            mItemId = value
        End Set
    End Property

    Private mItemName As String
    Public Property ItemName() As String
        Get
            Return mItemName
        End Get
        Friend Set(ByVal value As String)
            mItemName = value
        End Set
    End Property
End Class
