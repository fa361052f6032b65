''' <summary>
''' Keeps one assignment header (Counter, TranTypeID, DocNo, LineNo, record dates) together with its
''' time entries, and persists both through SQL. Time entries live in a Collection keyed by each
''' entry's KeyString. Entries removed after being saved wait in a second collection until Save
''' deletes their rows. Load fills the header and adds one time entry per DataRow, while AddTime,
''' Add, DeleteTime and DeleteAll change the entries in memory. Save writes everything only when
''' HasChanged is True, and it deletes the header row instead when no entries remain. The session
''' user found through the constructor's ticket is stamped as creator and modifier on saved entries.
''' </summary>
<Serializable()> Public Class AssignProcess
    Private Const MODNAME As String = "AssignProcess"
    ''' <summary>
    ''' Live time entries, keyed by AssignProcessTime.KeyString, so two entries with the same key
    ''' cannot coexist.
    ''' </summary>
    Private mcolTimes As New Collection
    ''' <summary>
    ''' Entries removed from mcolTimes that already had a database Counter; they are stored without
    ''' keys, and Save deletes their rows and then empties this collection.
    ''' </summary>
    Private mcolDelTimes As New Collection
    Private mvCounter As Integer
    Private mvTranTypeID As Short
    Private mvDocNo As Integer
    Private mvLineNo As Integer
    Private m_RecInfo As NCDataTypes.RecordInfo
    Private mbHasChanged As Boolean
    Private m_IsLoaded As Boolean
    ''' <summary>
    ''' Session user resolved in the constructor; Save reads its "UserName" value, falling back to
    ''' "Admin".
    ''' </summary>
    Private objuser As User
    Public Ticketfield As String
#Region "Properties"

    Public ReadOnly Property TotalTime() As Double
        Get
            Dim apt As AssignProcessTime
            Dim dblTotal As Double
            For Each apt In Times
                ' Sums each entry's own TotalTime, so an empty collection gives 0.
                dblTotal += apt.TotalTime
            Next
            TotalTime = dblTotal
        End Get
    End Property

    Public ReadOnly Property FirstStartDate() As Date
        Get
            Dim apt As AssignProcessTime
            ' Starting from Now means the result is Now when there are no entries or when every
            ' entry starts in the future.
            Dim dtFirstStart As Date = System.DateTime.Now
            For Each apt In Times
                If apt.StartDt < dtFirstStart Then dtFirstStart = apt.StartDt
            Next
            FirstStartDate = dtFirstStart
        End Get
    End Property

    Public ReadOnly Property LastEndDate() As Date
        Get
            Dim apt As AssignProcessTime
            ' The OLE Automation zero date serves as a marker for "no end date seen", and it is
            ' turned into Now below when no entry beat it.
            Dim dtLastEnd As Date = Date.FromOADate(0)
            For Each apt In Times
                If apt.EndDt > dtLastEnd Then dtLastEnd = CDate(apt.EndDt)
            Next
            If dtLastEnd = Date.FromOADate(0) Then dtLastEnd = System.DateTime.Now
            LastEndDate = dtLastEnd
        End Get
    End Property

    Public Property IsLoaded As Boolean
        Get
            Return m_IsLoaded
        End Get
        Set(ByVal Value As Boolean)
            m_IsLoaded = Value
        End Set
    End Property

    Public Property RecordInfo() As NCDataTypes.RecordInfo
        Get
            Return m_RecInfo
        End Get
        Set(ByVal Value As NCDataTypes.RecordInfo)
            m_RecInfo = Value
        End Set
    End Property

    Public ReadOnly Property Times() As Collection
        Get
            Times = mcolTimes
        End Get
    End Property

    Public ReadOnly Property DeletedTimes() As Collection
        Get
            DeletedTimes = mcolDelTimes
        End Get
    End Property

    Public Property Counter() As Integer
        Get
            Counter = mvCounter
        End Get
        Set(ByVal Value As Integer)
            mvCounter = Value
        End Set
    End Property

    Public Property TranTypeID() As Short
        Get
            TranTypeID = mvTranTypeID
        End Get
        Set(ByVal Value As Short)
            mvTranTypeID = Value
        End Set
    End Property

    Public Property DocNo() As Integer
        Get
            DocNo = mvDocNo
        End Get
        Set(ByVal Value As Integer)
            mvDocNo = Value
        End Set
    End Property

    Public Property LineNo() As Integer
        Get
            LineNo = mvLineNo
        End Get
        Set(ByVal Value As Integer)
            mvLineNo = Value
        End Set
    End Property

    Public ReadOnly Property IsNew() As Boolean
        Get
            ' A Counter of 0 means the header has no database row yet; Save replaces it with the
            ' key it reads back.
            IsNew = (Counter = 0)
        End Get
    End Property

    Public Property HasChanged() As Boolean
        Get
            Dim apt As AssignProcessTime
            ' The object counts as changed if its own flag is set or any entry's flag is set; when
            ' neither holds, the getter ends without a Return and yields False.
            If mbHasChanged Then
                Return True
            End If

            For Each apt In Times
                If apt.HasChanged Then
                    Return True
                End If
            Next
        End Get
        Set(ByVal bValue As Boolean)
            Dim apt As AssignProcessTime

            mbHasChanged = bValue

            ' Setting the flag also pushes it to every entry, so setting False after a load or
            ' save clears all entry flags too.
            For Each apt In Times
                apt.HasChanged = bValue
            Next
        End Set
    End Property
#End Region

#Region "Methods"
    Friend Function AddTime(ByRef CategoryId As Short, ByRef NameID As Integer, ByRef Start As Date) As AssignProcessTime
        Dim apt As AssignProcessTime

        apt = New AssignProcessTime
        apt.Parent = Me
        apt.CategoryId = CategoryId
        apt.NameID = NameID
        apt.StartDt = Start
        ' OldKey records the key the entry is filed under, which lets Add re-file it after its
        ' category, name or start date change.
        apt.OldKey = apt.KeyString

        On Error Resume Next
        ' A duplicate key makes Collection.Add fail; the error is trapped here and reported as
        ' code 530.
        mcolTimes.Add(apt, apt.KeyString)
        If Err.Number Then
            On Error GoTo 0
            Call modErrorHandler.RaiseError(530, "AssignProcess:Add", "")
        Else
            On Error GoTo 0
        End If

        ' Marks this object and every existing entry as changed, which is why Load and Clone reset
        ' the flag afterwards.
        HasChanged = True
        AddTime = apt
        apt = Nothing
    End Function

    Public Sub Add(ByRef Value As AssignProcessTime)

        If ValidateTime(Value) Then
            ' An entry whose key changed may not move onto a key another entry already holds; an
            ' entry whose key is unchanged passes this check and is simply replaced.
            If Not String.Equals(Value.KeyString, Value.OldKey, StringComparison.OrdinalIgnoreCase) AndAlso mcolTimes.Contains(Value.KeyString) Then
                Call modErrorHandler.RaiseError(530, "AssignProcess:Add", "")
                Exit Sub
            End If
            ' Removes the entry under its previous key before adding it back under the current
            ' one; an entry with an empty OldKey is just added.
            If Value.OldKey <> "" Then mcolTimes.Remove(Value.OldKey)

            On Error Resume Next

            Value.Parent = Me
            Value.OldKey = Value.KeyString
            mcolTimes.Add(Value, Value.KeyString)

            If Err.Number Then
                On Error GoTo 0
                Call modErrorHandler.RaiseError(530, "AssignProcess:Add", "")
            Else
                On Error GoTo 0
            End If

            HasChanged = True
        End If
    End Sub
#Region "Validation Rutines"
    ''' <summary>
    ''' Checks the rules in a fixed order and calls RaiseError with code 526 for the first one that
    ''' fails: name, category, start date, end date, then end before start.
    ''' </summary>
    Private Function ValidateTime(ByRef apt As AssignProcessTime) As Boolean

        If apt.NameID = 0 Then
            Call modErrorHandler.RaiseError(526, "AssignProcessValidate Time", "Name cannot be blank")
        ElseIf apt.CategoryId = 0 Then
            Call modErrorHandler.RaiseError(526, "AssignProcessValidate Time", "Name category cannot be blank")
        ElseIf apt.StartDt = Date.FromOADate(0) Then
            Call modErrorHandler.RaiseError(526, "AssignProcessValidate Time", "Start date cannot be blank")
        ElseIf IsNothing(apt.EndDt) Then
            Call modErrorHandler.RaiseError(526, "AssignProcessValidate Time", "End date cannot be blank")
        ElseIf apt.EndDt < apt.StartDt Then
            Call modErrorHandler.RaiseError(526, "AssignProcessValidate Time", "Start time cannot be more than end time")
        End If


        ValidateTime = True
    End Function
#End Region

#Region "Delete Rutines"
    Public Function DeleteTime(ByRef Key As String) As Boolean

        On Error Resume Next

        Dim apt As AssignProcessTime

        ' An unknown key returns False and leaves both collections untouched.
        If Not mcolTimes.Contains(Key) Then Return False

        apt = mcolTimes.Item(Key)

        ' Only entries that already have a database row are queued for deletion; entries that were
        ' never saved are just dropped.
        If apt.Counter > 0 Then mcolDelTimes.Add(apt)

        mcolTimes.Remove(Key)

        ' Sets only the header flag, so HasChanged stays True even after the last entry is
        ' removed, and Save then takes its no-entries path.
        mbHasChanged = True
        DeleteTime = True
    End Function

#End Region

#Region "Data Access Rutines"
    Private Sub Clear(Optional ByRef TimesOnly As Boolean = False)

        ' A full clear resets the header fields so that IsNew becomes True, while TimesOnly only
        ' marks the object as changed.
        If Not TimesOnly Then
            mvCounter = 0
            mvTranTypeID = 0
            mvDocNo = 0
            m_RecInfo.CreatedBy = ""
            m_RecInfo.ModifiedBy = ""
            m_RecInfo.CreatedDate = Date.FromOADate(0)
            m_RecInfo.ModifiedDate = Date.FromOADate(0)
            mbHasChanged = False
        Else
            mbHasChanged = True
        End If
    End Sub

    Friend Sub Load(ByRef dr As DataRow)

        Dim apt As AssignProcessTime

        Counter = CInt(dr("APCounter"))
        TranTypeID = CShort(dr("APTranTypeID"))
        DocNo = CInt(dr("APDocNo"))
        LineNo = CInt(dr("APLineNo"))
        m_RecInfo.CreatedDate = CDate(dr("APDateTimeCreated"))
        m_RecInfo.ModifiedDate = CDate(dr("APDateTimeModified"))

        ' Values from the row are passed straight into AddTime, so a row whose key duplicates an
        ' existing entry leads to error 530.
        apt = AddTime(dr("APTCategoryID"), dr("APTNameID"), dr("APTStartDt"))

        apt.AssigneeName = dr.Item("AssignedName")
        apt.CategoryName = dr("APTCategoryName")
        ' Missing column values become defaults: an empty comment, no end date, costing item 0,
        ' "Admin" as creator and modifier, and Now for both record dates.
        apt.Comment = Nlz(dr("APTComment"), "")
        apt.Counter = CInt(dr("APTCounter"))
        apt.EndDt = Nlz(dr("APTEndDt"), Nothing)
        apt.CostingItemID = Nlz(dr("APTCostingItemID"), 0)
        apt.SetRecordInfo(CStr(Nlz(dr("APTCreatedBy"), "Admin")), CStr(Nlz(dr("APTModifiedBy"), "Admin")), CDate(Nlz(dr("APTDateTimeCreated"), Now)), CDate(Nlz(dr("APTDateTimeModified"), Now)))

        apt = Nothing
        ' Load marks the object unchanged because the data matches the database; calling it again
        ' with another row adds a further entry and overwrites the header fields.
        HasChanged = False
    End Sub

    Public Function Clone() As AssignProcess

        Dim apc As AssignProcess
        Dim apt As AssignProcessTime
        ' The copy uses the same ticket, so it resolves the same session user for Save.
        apc = New AssignProcess(Ticketfield)

        apc.Counter() = Counter
        apc.TranTypeID = TranTypeID
        apc.DocNo = DocNo
        apc.LineNo = LineNo
        apc.RecordInfo = RecordInfo

        ' Each entry is rebuilt through AddTime so that the copy files it under a freshly computed
        ' key; the deleted-entries queue is not copied.
        For Each apterrt As AssignProcessTime In Times
            apt = apc.AddTime(CShort(apterrt.CategoryId), CInt(apterrt.NameID), CDate(apterrt.StartDt))
            apt.AssigneeName = apterrt.AssigneeName
            apt.CategoryName = apterrt.CategoryName
            apt.Comment = apterrt.Comment
            apt.Counter = apterrt.Counter
            apt.StartDt = apterrt.StartDt
            apt.EndDt = apterrt.EndDt
            apt.CostingItemID = apterrt.CostingItemID
            apt.SetRecordInfo(apterrt.RecordInfo.CreatedBy, apterrt.RecordInfo.ModifiedBy, apterrt.RecordInfo.CreatedDate, apterrt.RecordInfo.ModifiedDate)
            apt = Nothing
        Next
        ' Clearing the flag last undoes the changed marks that AddTime set while the copy was
        ' being built.
        apc.HasChanged = False
        Clone = apc
    End Function
    Public Function Save(Optional ByVal StrTranName As String = "", Optional ByRef Conn As SqlClient.SqlConnection = Nothing, Optional ByRef Tran As SqlClient.SqlTransaction = Nothing) As Boolean

        Dim xSQL As String
        Dim sqlH As SQLHelper
        Dim strcba As String
        Dim apt As AssignProcessTime
        Dim dtModified As Date

        Dim i As Integer

        ' A caller-supplied connection and transaction are used as given; otherwise the helper is
        ' created with True and its connection is closed in Finally.
        If Not IsNothing(Conn) Then
            sqlH = New SQLHelper(False)
        Else
            sqlH = New SQLHelper(True)
        End If


        ' An unchanged object returns True without touching the database.
        If HasChanged = False Then
            Save = True
            Exit Function
        Else
            Try
                'Delete
                If Times.Count = 0 Then
                    For Each apt In DeletedTimes
                        sqlH.ExecNonQuery(" delete from tblAssignProcessTime where APTCounter=" & apt.Counter, Conn, Tran, Nothing)
                    Next
                    Delete(StrTranName, Conn, Tran)
                    mcolDelTimes.Clear()
                    Save = True
                    Exit Function
                End If
                'Save
                If IsNew Then
                    m_RecInfo.CreatedDate = Now
                End If
                m_RecInfo.ModifiedDate = Now
                ' The final argument i is still 0 here because it has not been assigned yet.
                xSQL = "exec sp_SaveAssignProcess " & Counter & "," & TranTypeID & "," & DocNo & "," & LineNo & "," & _
                FixField(RecordInfo.CreatedDate, NCDataTypes.NCFieldType.ncDatetime) & "," & _
                FixField(RecordInfo.ModifiedDate, NCDataTypes.NCFieldType.ncDatetime) & "," & i

                sqlH.ExecNonQuery(xSQL, Conn, Tran, Nothing)
                ' A new header's key is read back using TranTypeID, DocNo and LineNo, so the code
                ' relies on those three values identifying a single row.
                If Counter = 0 Then
                    xSQL = " SELECT     APCounter " & _
                " From tblAssignProcess " & _
                " Where APTranTypeID = " & TranTypeID & _
                " And APDocNo = " & DocNo & _
                " And APLineNo = " & LineNo

                    Counter = CInt(sqlH.ExecScalar(xSQL, Conn, Tran, Nothing))
                End If

                For Each apt In DeletedTimes
                    xSQL = " delete from tblAssignProcessTime where APTCounter=" & apt.Counter
                    sqlH.ExecNonQuery(xSQL, Conn, Tran, Nothing)

                Next

                For Each apt In Times
                    i = 0
                    ' New entries record the current user and Now as creator and creation time,
                    ' while saved entries keep theirs; the modifier and modification time are
                    ' always refreshed.
                    If apt.IsNew Then
                        dtModified = Now
                        strcba = Nlz(objuser("UserName"), "Admin")
                    Else
                        dtModified = apt.RecordInfo.CreatedDate
                        strcba = apt.RecordInfo.CreatedBy
                    End If
                    apt.SetRecordInfo(strcba, Nlz(objuser("UserName"), "Admin"), dtModified, Now)

                    xSQL = "exec sp_SaveAssignProcessTime " & apt.Counter & "," & TranTypeID & "," & DocNo & "," & LineNo & "," & _
                    apt.CategoryId & "," & apt.NameId & "," & _
                    FixField(apt.StartDt, NCDataTypes.NCFieldType.ncDatetime) & "," & _
                    FixField(apt.EndDt, NCDataTypes.NCFieldType.ncDatetime) & "," & _
                    FixField(apt.Comment, NCDataTypes.NCFieldType.ncString) & "," & _
                    mZTN(apt.CostingItemID, True, Nothing) & "," & _
                    FixField(apt.RecordInfo.CreatedDate, NCDataTypes.NCFieldType.ncDatetime) & "," & FixField(apt.RecordInfo.CreatedBy, NCDataTypes.NCFieldType.ncString) & "," & _
                     FixField(apt.RecordInfo.ModifiedDate, NCDataTypes.NCFieldType.ncDatetime) & "," & _
                    FixField(apt.RecordInfo.ModifiedBy, NCDataTypes.NCFieldType.ncString) & "," & i
                    sqlH.ExecNonQuery(xSQL, Conn, Tran, Nothing)
                    ' A new entry's key is read back by matching the header triple together with
                    ' category, name and start date, which are the same fields that build its
                    ' collection key.
                    If apt.Counter = 0 Then


                        xSQL = "   SELECT     APTCounter " & _
                               " From tblAssignProcessTime " & _
                               " Where APTTranTypeID =" & TranTypeID & _
                               " And APTDocNo =" & DocNo & _
                               " And APTLineNo =" & LineNo & _
                               " And APTCategoryID =" & apt.CategoryId & _
                               " And APTNameID =" & apt.NameID & _
                               " And APTStartDt = " & _
                               FixField(apt.StartDt, NCDataTypes.NCFieldType.ncDatetime)

                        apt.Counter = CInt(sqlH.ExecScalar(xSQL, Conn, Tran, Nothing))
                    End If
                Next
                ' The queue is emptied and the flags are cleared only after every statement has
                ' succeeded; an exception is rethrown with both left as they were.
                mcolDelTimes.Clear()
                HasChanged = False
                Save = True
            Catch ex As Exception
                Throw (ex)
            Finally
                If IsNothing(Conn) Then
                    sqlH.CloseConnection()
                End If
            End Try
        End If
    End Function
    Friend Sub Delete(Optional ByVal StrTranName As String = "", Optional ByRef Conn As SqlClient.SqlConnection = Nothing, Optional ByRef Tran As SqlClient.SqlTransaction = Nothing)

        Dim xSQL As String
        Dim sqlH As SQLHelper

        If Not IsNothing(Conn) Then
            sqlH = New SQLHelper(False)
        Else
            sqlH = New SQLHelper(True)
        End If

        Try
            ' After this, Clear(False) resets Counter to 0, so a later Save inserts a fresh
            ' header.
            If Not Counter = 0 Then '' this is code copied from other objects the last module, some record should never be deleted however, these structures are only sub structures i.e. detail
                ''this means that if a detail record is deleted the header must be deleted from this process also
                ''this will also mark this object as a new object and subsequently all managed records will need to be deleted as well
                ''called with in the transaction
                ''in these cases the store procedure will have to delete all sub records
                ''or you can add code that does not send this to the database but only sends the detail record to be deleted.
                xSQL = "delete from tblAssignProcess where APCounter=" & Counter
                sqlH.ExecNonQuery(xSQL, Conn, Tran, Nothing)
            End If

            ''clear object must be called to indicate that it is no longer an existing object
            Clear(False)
        Catch ex As Exception
            Throw (ex)
            ''message could be logged here, then either discarded or re-thrown with extra information            
        Finally
            If IsNothing(Conn) Then
                sqlH.CloseConnection()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Example: with two entries where only one has Counter 7, only that one is queued, and the
    ''' next Save deletes APTCounter 7 and then the header row.
    ''' </summary>
    Public Sub DeleteAll()
        ' Saved entries are queued for Save as DeleteTime queues them; the collection is emptied.
        For Each apt As AssignProcessTime In mcolTimes
            If apt.Counter > 0 Then mcolDelTimes.Add(apt)
        Next
        mcolTimes = New Collection
        ' Clear(True) marks the object changed so that Save does not skip the deletions.
        Clear(True)
    End Sub
#End Region
#End Region

    Public Sub New(ByRef sTicketfield As String)
        Ticketfield = sTicketfield
        Dim objsession As SessionObjects
        ' The ticket selects an entry in App.Sessions, which is cast to SessionObjects to obtain
        ' the user that Save stamps on entries.
        objsession = CType(App.Sessions(sTicketfield), PriteNex.SessionObjects)
        objuser = objsession.objUser
        mcolTimes = New Collection
        mcolDelTimes = New Collection

    End Sub

End Class
