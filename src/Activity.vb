''' <summary>
''' Holds the values of one activity record: a related object, a type, a status, a contact, dates,
''' and creator and modifier names. Each property reads and writes its own private field with no
''' checks and no side effects. ActivityManager fills an instance from a row of the Activity table,
''' reads it back by ActivityId, and hands the whole object to SaveActivity for storage.
''' </summary>
Public Class Activity
    ''' <summary>
    ''' A default instance has ActivityId 0, and GetActivity returns such an instance unchanged when
    ''' no row matches. SaveActivity names ActivityId as the key column passed to SaveObject.
    ''' </summary>
    Private m_ActivityId As Integer
    Public Property ActivityId() As Integer
        Get
            Return m_ActivityId
        End Get
        Set(ByVal value As Integer)
            m_ActivityId = value
        End Set
    End Property
    Private m_AssignedTo As String
    Public Property AssignedTo() As String
        Get
            Return m_AssignedTo
        End Get
        Set(ByVal value As String)
            m_AssignedTo = value
        End Set
    End Property
    ''' <summary>
    ''' GetActivityList joins this value to refActivityType.activityTypeId to fetch the type name.
    ''' </summary>
    Private m_ActivityTypeId As Integer
    Public Property ActivityTypeId() As Integer
        Get
            Return m_ActivityTypeId
        End Get
        Set(ByVal value As Integer)
            m_ActivityTypeId = value
        End Set
    End Property
    ''' <summary>
    ''' GetActivityList joins this value to ActivityStatus to fetch the status name and its IsClosed
    ''' flag, which the optional closed filter tests.
    ''' </summary>
    Private m_ActivityStatusId As Integer
    Public Property ActivityStatusId() As Integer
        Get
            Return m_ActivityStatusId
        End Get
        Set(ByVal value As Integer)
            m_ActivityStatusId = value
        End Set
    End Property
    Private m_Subject As String
    Public Property Subject() As String
        Get
            Return m_Subject
        End Get
        Set(ByVal value As String)
            m_Subject = value
        End Set
    End Property
    Private m_Body As String
    Public Property Body() As String
        Get
            Return m_Body
        End Get
        Set(ByVal value As String)
            m_Body = value
        End Set
    End Property
    ''' <summary>
    ''' SaveActivity lists "DateCreated" among the skip keys it gives SaveObject. Being a DateTime
    ''' value type, an unset date here is DateTime.MinValue, not Nothing.
    ''' </summary>
    Private m_DateCreated As DateTime
    Public Property DateCreated() As DateTime
        Get
            Return m_DateCreated
        End Get
        Set(ByVal value As DateTime)
            m_DateCreated = value
        End Set
    End Property
    Private m_DateModified As DateTime
    Public Property DateModified() As DateTime
        Get
            Return m_DateModified
        End Get
        Set(ByVal value As DateTime)
            m_DateModified = value
        End Set
    End Property
    Private m_CreatedBy As String
    Public Property CreatedBy() As String
        Get
            Return m_CreatedBy
        End Get
        Set(ByVal value As String)
            m_CreatedBy = value
        End Set
    End Property
    Private m_ModifiedBy As String
    Public Property ModifiedBy() As String
        Get
            Return m_ModifiedBy
        End Get
        Set(ByVal value As String)
            m_ModifiedBy = value
        End Set
    End Property
    ''' <summary>
    ''' DateTime is not nullable, so a missing reminder can only be represented by
    ''' DateTime.MinValue.
    ''' </summary>
    Private m_ReminderDateTime As DateTime
    Public Property ReminderDateTime() As DateTime
        Get
            Return m_ReminderDateTime
        End Get
        Set(ByVal value As DateTime)
            m_ReminderDateTime = value
        End Set
    End Property
    ''' <summary>
    ''' GetActivityList sorts its rows by the DueDate column, ascending by default.
    ''' </summary>
    Private m_DueDate As DateTime
    Public Property DueDate() As DateTime
        Get
            Return m_DueDate
        End Get
        Set(ByVal value As DateTime)
            m_DueDate = value
        End Set
    End Property
    ''' <summary>
    ''' GetActivityList matches this column against the numeric value of the NC_TranType argument.
    ''' </summary>
    Private m_RelatedToTypeId As Integer
    Public Property RelatedToTypeId() As Integer
        Get
            Return m_RelatedToTypeId
        End Get
        Set(ByVal value As Integer)
            m_RelatedToTypeId = value
        End Set
    End Property
    ''' <summary>
    ''' GetActivityList uses this column, together with RelatedToTypeId, to select the activities of
    ''' one object.
    ''' </summary>
    Private m_RelatedToObjectId As Integer
    Public Property RelatedToObjectId() As Integer
        Get
            Return m_RelatedToObjectId
        End Get
        Set(ByVal value As Integer)
            m_RelatedToObjectId = value
        End Set
    End Property
    Private m_ContactId As Integer
    Public Property ContactId() As Integer
        Get
            Return m_ContactId
        End Get
        Set(ByVal value As Integer)
            m_ContactId = value
        End Set
    End Property
End Class
