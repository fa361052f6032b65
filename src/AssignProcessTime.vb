''' <summary>
''' Holds one timed entry of an assignment process: the category and name it belongs to, a start and
''' an optional end, a comment and a costing item, plus the owning AssignProcess and audit record
''' info. Setters for the costing item, name, dates and comment pass each new value through
''' ChangeVal together with mbHasChanged, while the other setters store values directly. A new
''' instance starts at the current time with Counter 0, so IsNew is True until a counter is
''' assigned. TotalTime, NameCode and KeyString are worked out from the stored fields on every read.
''' </summary>
Public Class AssignProcessTime
    Const MODNAME As String = "AssignProcessTime"

    Private mParent As AssignProcess
    Private mvCounter As Integer
    Private mvCategoryID As Short
    Private mvNameID As Integer
    Private mvStartDt As Date
    Private mvEndDt As Object
    Private mvComment As String
    Private mbHasChanged As Boolean
    Private mCostingItemID As Integer
    Private mCatName As String
    Private msAssigneeName As String

    Private m_RecInfo As NCDataTypes.RecordInfo
    Private mOldKey As String


    ''' <summary>
    ''' Only reads its ByRef arguments, copying the four audit values into m_RecInfo, which
    ''' RecordInfo returns.
    ''' </summary>
    Friend Sub SetRecordInfo(ByRef CreatedBy As String, ByRef ModifiedBy As String, ByRef CreatedDate As Date, ByRef ModifiedDate As Date)
        m_RecInfo.CreatedBy = CreatedBy
        m_RecInfo.CreatedDate = CreatedDate
        m_RecInfo.ModifiedBy = ModifiedBy
        m_RecInfo.ModifiedDate = ModifiedDate
    End Sub

    Public ReadOnly Property RecordInfo() As NCDataTypes.RecordInfo
        Get
            Return m_RecInfo
        End Get
    End Property


    Friend Property OldKey() As String
        Get
            Return mOldKey
        End Get
        Set(ByVal Value As String)
            mOldKey = Value
        End Set
    End Property

    Public Property CategoryName() As String
        Get
            Return mCatName
        End Get
        Set(ByVal Value As String)
            mCatName = Value
        End Set

    End Property

    Public Property Parent() As AssignProcess
        Get
            Return mParent
        End Get
        Set(ByVal Value As AssignProcess)
            mParent = Value
        End Set
    End Property

    Public Property Counter() As Integer
        Get
            Return mvCounter
        End Get
        Set(ByVal Value As Integer)
            mvCounter = Value
        End Set
    End Property

    Public Property CostingItemID() As Integer
        Get
            Return mCostingItemID
        End Get
        Set(ByVal Value As Integer)
            ' Routed through ChangeVal with mbHasChanged, as are NameID, StartDt, EndDt and
            ' Comment; Counter, CategoryId, CategoryName and AssigneeName assign directly and
            ' leave the flag alone.
            mCostingItemID = ChangeVal(True, mCostingItemID, Value, mbHasChanged)
        End Set
    End Property

    Public Property CategoryId() As Integer
        Get

            CategoryId = mvCategoryID
        End Get
        Set(ByVal Value As Integer)
            ' The field is a Short, so an Integer outside the Short range fails here on
            ' conversion.
            mvCategoryID = Value

        End Set
    End Property

    Public Property NameID() As Object
        Get
            NameID = mvNameID
        End Get
        Set(ByVal Value As Object)
            mvNameID = ChangeVal(True, mvNameID, Value, mbHasChanged)
        End Set
    End Property

    Public Property StartDt() As Date
        Get
            StartDt = mvStartDt
        End Get
        Set(ByVal Value As Date)
            mvStartDt = ChangeVal(True, mvStartDt, Value, mbHasChanged)
        End Set
    End Property

    Public Property EndDt() As Object
        Get
            EndDt = mvEndDt
        End Get
        Set(ByVal Value As Object)
            mvEndDt = ChangeVal(True, mvEndDt, Value, mbHasChanged)
        End Set
    End Property

    Public Property Comment() As String
        Get
            Comment = mvComment
        End Get
        Set(ByVal Value As String)
            mvComment = ChangeVal(True, mvComment, Value, mbHasChanged)
        End Set
    End Property

    Public ReadOnly Property TotalTime() As Double
        Get
            ' With no end time the entry counts as zero hours; otherwise seconds become hours, so
            ' 09:00 to 10:30 gives 5400 / 3600 = 1.5, and an end before the start gives a negative
            ' result.
            If IsNothing(EndDt) Then
                Return (0)
            Else
                Return (DateDiff(DateInterval.Second, Me.StartDt, EndDt) / 3600)
            End If
        End Get
    End Property

    Public ReadOnly Property NameCode() As String
        Get
            NameCode = CategoryId & "-" & NameID
        End Get

    End Property

    Public Property AssigneeName() As String
        Get
            AssigneeName = msAssigneeName
        End Get
        Set(ByVal Value As String)
            msAssigneeName = Value
        End Set
    End Property

    Public ReadOnly Property KeyString() As String
        Get
            ' The start date is turned into text by the current culture, so the key follows that
            ' format; category 3 and name 42 give "3-42-" followed by the date text.
            KeyString = mvCategoryID & "-" & mvNameID & "-" & mvStartDt
        End Get
    End Property

    Public ReadOnly Property IsNew() As Boolean
        Get
            IsNew = (Counter = 0)
        End Get
    End Property

    Public Property HasChanged() As Boolean
        Get
            HasChanged = mbHasChanged
        End Get
        Set(ByVal Value As Boolean)
            mbHasChanged = Value
        End Set
    End Property

    Private Sub Class_Initialize_Renamed()
        ' Set on the field rather than through StartDt, so construction does not go through
        ' ChangeVal.
        mvStartDt = Now
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
End Class
