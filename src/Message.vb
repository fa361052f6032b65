''' <summary>
''' Plain message record exposed to COM; Serializable means any added field must itself be
''' serializable. Numbers start at 0 and strings at Nothing until set.
''' </summary>
<Serializable(), System.Runtime.InteropServices.ProgId("Message_NET.Message")> _
Public Class Message

    ''' <summary>
    ''' Serialization records these private fields rather than the properties, so renaming or
    ''' retyping one changes the stored form.
    ''' </summary>
    Private m_ID As Integer
    Private m_Code As Integer
    Private m_Completed As Boolean
    Private m_Description As String
    Private m_TranType As Integer
    Private m_TranText As String
    Private m_DocNo As Integer

    ''' <summary>
    ''' Each property only passes its value through to its field; the setter keeps any value,
    ''' including negatives and zero.
    ''' </summary>
    Public Property DocNo() As Integer
        Get
            Return m_DocNo
        End Get
        Set(ByVal Val As Integer)
            m_DocNo = Val
        End Set
    End Property
    Public Property ID() As Integer
        Get
            Return m_ID
        End Get
        Set(ByVal Val As Integer)
            m_ID = Val
        End Set
    End Property
    Public Property Code() As Integer
        Get
            Return m_Code
        End Get
        Set(ByVal Val As Integer)
            m_Code = Val
        End Set
    End Property

    Public Property TranType() As Integer
        Get
            Return m_TranType
        End Get
        Set(ByVal Val As Integer)
            m_TranType = Val
        End Set
    End Property


    ''' <summary>
    ''' Completed is independent of the other fields; nothing in this class sets it from Code or
    ''' TranType.
    ''' </summary>
    Public Property Completed() As Boolean
        Get
            Return m_Completed
        End Get
        Set(ByVal Val As Boolean)
            m_Completed = Val
        End Set
    End Property
    ''' <summary>
    ''' Nothing and empty strings are stored unchanged, so readers must handle both.
    ''' </summary>
    Public Property Description() As String
        Get
            Return m_Description
        End Get
        Set(ByVal Val As String)
            m_Description = Val
        End Set
    End Property


    ''' <summary>
    ''' TranText is not derived from TranType; setting one never updates the other.
    ''' </summary>
    Public Property TranText() As String
        Get
            Return m_TranText
        End Get
        Set(ByVal Val As String)
            m_TranText = Val
        End Set
    End Property

End Class
