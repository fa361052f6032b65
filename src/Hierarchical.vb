''' <summary>
''' One node of a flattened tree. SubLevel is the depth used for indenting in
''' GetHierarchicalCategoryListForDropDown; 0 gets no indent.
''' </summary>
Public Class Hierarchical

    ''' <summary>
    ''' Backing field for Id. It reads 0 until set, like every Integer field here, because the class
    ''' has no constructor that assigns values.
    ''' </summary>
    Private m_Id As Integer
    ''' <summary>
    ''' Id and DisplayName become the ListItem value and text in the drop-down.
    ''' </summary>
    Public Property Id() As Integer
        Get
            Return m_Id
        End Get
        Set(ByVal value As Integer)
            m_Id = value
        End Set
    End Property


    ''' <summary>
    ''' This field stays Nothing until assigned, as does m_Lineage, and the getter returns it
    ''' unchanged, so any caller that builds text from it must allow for Nothing.
    ''' </summary>
    Private m_DisplayName As String
    Public Property DisplayName() As String
        Get
            Return m_DisplayName
        End Get
        Set(ByVal value As String)
            m_DisplayName = value
        End Set
    End Property


    ''' <summary>
    ''' ParentId and FatherId have separate fields and independent setters, and nothing in this
    ''' class keeps them in step.
    ''' </summary>
    Private m_ParentId As Integer
    Public Property ParentId() As Integer
        Get
            Return m_ParentId
        End Get
        Set(ByVal value As Integer)
            m_ParentId = value
        End Set
    End Property


    Private m_FatherId As Integer
    Public Property FatherId() As Integer
        Get
            Return m_FatherId
        End Get
        Set(ByVal value As Integer)
            m_FatherId = value
        End Set
    End Property


    ''' <summary>
    ''' The setter stores any integer, negatives included, with no range check.
    ''' </summary>
    Private m_SubLevel As Integer
    Public Property SubLevel() As Integer
        Get
            Return m_SubLevel
        End Get
        Set(ByVal value As Integer)
            m_SubLevel = value
        End Set
    End Property


    Private m_Lineage As String
    Public Property Lineage() As String
        Get
            Return m_Lineage
        End Get
        Set(ByVal value As String)
            m_Lineage = value
        End Set
    End Property


    ''' <summary>
    ''' The field reads False until it is set.
    ''' </summary>
    Private m_IsActive As Boolean
    Public Property IsActive() As Boolean
        Get
            Return m_IsActive
        End Get
        Set(ByVal value As Boolean)
            m_IsActive = value
        End Set
    End Property

End Class
