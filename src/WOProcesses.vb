' Keeps the process steps of one session's work order in a Collection keyed by the process ID as a
' string, and lists removed steps that had a nonzero Index. Add reads a process row and its
' default bin with SQL, then passes it to Load. Load fills a WOProcess, works out the time per
' unit from the session's work order quantity, and can insert the step before another key. Delete
' checks the session status and the step dates before removing; DeleteAll and
' DeleteWithoutValidation use the same removal steps. The constructor needs the session key to
' already exist in App.Sessions.
Option Strict Off
Option Explicit On
Imports System.Web
Imports System.Web.SessionState
<Serializable(), System.Runtime.InteropServices.ProgId("WOProcesses_NET.WOProcesses")> Public Class WOProcesses
    Implements System.Collections.IEnumerable

    Private Const MODNAME As String = "WOProcesses"

    Private m_WOProcesses As Collection 'physical location of WOProcess objects
    ''' <summary>
    ''' Only steps whose Index is nonzero are put here. It is emptied when HasChanged is set to
    ''' False or when ResetDeleted runs.
    ''' </summary>
    Private m_DeletedItems As Collection 'location to store deleted WOProcess objects
    Private m_HasChanged As Boolean

    Friend TicketField As String

    Friend ReadOnly Property colProcs() As Collection
        Get
            colProcs = m_WOProcesses
        End Get
    End Property

    Friend ReadOnly Property DeletedItems() As Collection
        Get
            Return m_DeletedItems
        End Get
    End Property

    ''' <summary>
    ''' Tries a string-key lookup first and uses Index as given only if that lookup throws. So
    ''' Item(5) returns the step keyed "5" (process 5) when one exists, and falls back to position 5
    ''' only when no such key exists.
    ''' </summary>
    Default ReadOnly Property Item(ByVal Index As Object) As WOProcess
        Get
            Try
                Item = m_WOProcesses(CStr(Index))
            Catch ex As Exception
                Item = m_WOProcesses(Index)
            End Try
        End Get
    End Property

    Private mobjPrefs As CompanyPreference
    Private mobjFlds As CustomFields

    Public ReadOnly Property Count() As Short
        Get
            Count = m_WOProcesses.Count
        End Get
    End Property

    ''' <summary>
    ''' True if this collection's own flag is set or any child reports a change. If neither holds,
    ''' the getter falls through and returns the default False.
    ''' </summary>
    Public Property HasChanged() As Boolean
        Get
            'Did I change
            If m_HasChanged Then
                HasChanged = True
                Exit Property
            Else
                'Did my children change
                Dim p As WOProcess
                Dim i As Integer
                For i = 1 To Me.Count
                    p = Me.Item(i)
                    If p.HasChanged Then
                        HasChanged = True
                        Exit Property
                    End If
                Next i
            End If

        End Get

        Set(ByVal Value As Boolean)
            ' Setting the flag copies the value to every child by position. Setting it to False
            ' also empties the deleted list.
            m_HasChanged = Value

            Dim p As WOProcess
            Dim i As Integer
            For i = 1 To Me.Count
                p = m_WOProcesses(i)
                p.HasChanged = Value
            Next i

            If Value = False Then
                m_DeletedItems = Nothing
                m_DeletedItems = New Collection
            End If

        End Set
    End Property

    ''' <summary>
    ''' Returns the 1-based position of the first step whose ProcessID matches. Returns 0 when no
    ''' step matches.
    ''' </summary>
    ReadOnly Property Row(ByVal ID As Integer) As Integer
        Get
            Dim i As Integer
            Dim p As WOProcess
            For i = 1 To Count
                p = m_WOProcesses(i)
                If p.ProcessID = ID Then
                    Row = i
                    Exit For
                End If
            Next i
        End Get
    End Property

    Public ReadOnly Property LastLocation() As Integer
        Get
            ' An empty collection returns 0. Otherwise the result is the LocationID of the step at
            ' the last position.
            If Count = 0 Then
                Exit Property
            End If
            LastLocation = m_WOProcesses(m_WOProcesses.Count).LocationID
        End Get
    End Property

    Public ReadOnly Property CurrentProcess() As WOProcess
        Get
            'Get the current process this item is in
            'An item can be in only 1 process at a time
            Dim p As WOProcess
            Dim i As Integer
            Dim intStepNumber As Short
            ' Returns the first step with a null DateEnded. If every step has ended, the counter
            ' reaches Count and the last step is returned. For three ended steps, the third is
            ' returned. Nothing is returned only when the collection is empty.
            For i = 1 To Count

                p = m_WOProcesses(i)
                intStepNumber = intStepNumber + 1
                If IsDBNull(p.DateEnded) Then
                    ' Found where the item is located
                    Return p
                ElseIf intStepNumber = Me.Count Then
                    ' Found where the item is located
                    Return p
                End If
            Next i

            Return Nothing
      End Get
    End Property

    Friend Sub ResetDeleted()
        'During WorkOrder refresh, we reset the m_DeletedItems collection in case
        'a user cancels a WorkOrder screen update.  We do not want to delete this item.
        m_DeletedItems = Nothing
        m_DeletedItems = New Collection
    End Sub

    ''' <summary>
    ''' Index must be the string key, the process ID, because removal uses CStr(Index). Error 527 is
    ''' raised when the session status is Finished or later, or when the step has a start or end
    ''' date.
    ''' </summary>
    Public Function Delete(ByRef Index As Object) As Boolean

        Dim objSession As PriteNex.SessionObjects
        Dim Eval As WOProcess
        objSession = App.Sessions(TicketField)

        Eval = Me.Item(Index)
        ' NC CRITERIA
        If objSession.objShare.Status >= NCDataTypes.NC_Status.NC_Status_Finished Then
            Eval = Nothing
            Call modErrorHandler.RaiseError(527, "WOProcesses:Delete", "")
        ElseIf IsDBNull(Eval.DateEnded) = False Then
            Eval = Nothing
            Call modErrorHandler.RaiseError(527, "WOProcesses:Delete", "")
        ElseIf IsDBNull(Eval.DateStarted) = False Then
            Eval = Nothing
            Call modErrorHandler.RaiseError(527, "WOProcesses:Delete", "")
        End If

        Eval = Nothing

        'ALSO remove the common orphan record from the items

        If Not (Item(Index).Index = 0) Then
            m_DeletedItems.Add(Item(Index))
            m_HasChanged = True
        End If
        m_WOProcesses.Remove(CStr(Index))
        m_HasChanged = True
        Delete = True

    End Function

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' Enumerates the underlying Collection in position order, including any order set by
        ' Before inserts.
        GetEnumerator = m_WOProcesses.GetEnumerator
    End Function

    Public ReadOnly Property objPrefs() As CompanyPreference
        Get
            objPrefs = mobjPrefs
        End Get
    End Property

    Public ReadOnly Property objFlds() As CustomFields
        Get
            objFlds = mobjFlds
        End Get
    End Property

    Private Sub Class_Initialize_Renamed()
        m_WOProcesses = New Collection
        m_DeletedItems = New Collection
    End Sub

    Public Sub New(ByVal Ticket As String, ByVal CoPrefs As CompanyPreference, ByVal CustFlds As CustomFields)
        ' Throws before any field is set if the session key is unknown.
        If App.Sessions.Contains(Ticket) = False Then
            Throw New Exception("Session expired.")
        End If
        TicketField = Ticket
        mobjPrefs = CoPrefs
        mobjFlds = CustFlds
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()
        m_WOProcesses = Nothing
        m_DeletedItems = Nothing
    End Sub

    ''' <summary>
    ''' Before is the process ID key of an existing step. That step's status must not be past Ready.
    ''' The session's ItemID must be nonzero before any step can be added.
    ''' </summary>
    Public Function Add(ByRef ProcessID As Integer, Optional ByRef Before As Integer = 0) As WOProcess

        Dim mobjProcess As WOProcess = Nothing
        Dim mrsProcess As DataTable
        Dim objSession As PriteNex.SessionObjects
        objSession = App.Sessions(TicketField)

        If objSession.objShare.ItemID = 0 Then
            Call modErrorHandler.RaiseError(527, "WOProcesses:AddProcess", "Steps cannot be added before the item to be produced is selected.")
        End If

        If Before <> 0 Then


            mobjProcess = Me.Item(CStr(Before))
            If mobjProcess.Status > NCDataTypes.NC_Status.NC_Status_Ready Then
                Call modErrorHandler.RaiseError(527, "WOProcesses:Delete", "A step cannot only be inserted before a step that is not in production.")
            End If
        End If
        Dim objSQL As SQLHelper = New SQLHelper
        ' The inner join keeps only rows with a default bin. A process with no default bin
        ' therefore gives zero rows, and error 532 is raised.
        Dim strSQL As String = "SELECT tblProcess.* , tblBin.BinID AS DefaultBin " & _
                                " FROM         tblProcess INNER JOIN " & _
                                " tblBin ON tblProcess.LocationID = tblBin.LocID WHERE     tblBin.IsDefault <> 0 and ProcessID = " & ProcessID
        With objSQL
            Try
            mrsProcess = .GetDataSet(strSQL, Nothing, Nothing, Nothing, True).Tables(0)
            If mrsProcess.Rows.Count = 0 Then
                Call modErrorHandler.RaiseError(532, "WOProcesses:Add", "")
            Else
                With mrsProcess.Rows(0)
                    ' Note the "Before as the index"
                    mobjProcess = Me.Load(0, ProcessID, CStr(.Item("ProcessName")), CInt(.Item("LocationID")), 1, _
                     System.DBNull.Value, NC_UOM_HR, System.DBNull.Value, System.DBNull.Value, System.DBNull.Value, System.DBNull.Value, Nothing, Before, CInt(.Item("DefaultBin")))

                    ' Marks only the new step as changed; the collection's own flag is left alone.
                    mobjProcess.HasChanged = True
                End With
            End If
            Finally
                ' The connection is closed even when the query or Load throws.
                objSQL.CloseConnection()
            End Try
            mrsProcess = Nothing
            Add = mobjProcess
            mobjProcess = Nothing
        End With
    End Function

    Public Function Exists(ByRef ID As Integer) As Boolean
        'Sample Call: myVar = col.Exists(ID) where ID = 1 or 'key1'
        Exists = m_WOProcesses.Contains(ID.ToString())
    End Function

    ''' <summary>
    ''' When objToAdd is given, that object is filled and stored instead of the newly built one. The
    ''' key is always CStr(ProcessID), so each process can appear only once.
    ''' </summary>
    Public Function Load(ByRef Index As Integer, ByRef ProcessID As Integer, ByRef ProcessName As String, ByRef LocationID As Integer, ByRef TimeToComplete As Double, ByRef TimeActual As Object, ByRef UOM As Integer, ByRef DateStarted As Object, ByRef DateEnded As Object, ByRef DateToStart As Object, ByRef DateToEnd As Object, Optional ByRef objToAdd As WOProcess = Nothing, Optional ByRef Before As Integer = 0, Optional ByRef DefaultBin As Integer = 0) As WOProcess

        Dim mobjWOProcess As New WOProcess(TicketField, mobjPrefs, mobjFlds)
        Dim objSession As PriteNex.SessionObjects
        objSession = App.Sessions(TicketField)

        If Not objToAdd Is Nothing Then
            mobjWOProcess = objToAdd
        End If
        With mobjWOProcess
            .Index = Index
            .ProcessID = ProcessID
            .ProcessName = ProcessName
            .TimeToComplete = TimeToComplete
            ' TimePer starts equal to TimeToComplete. If the session's shared object is a
            ' WorkOrder with a nonzero QtyOrdered, TimePer is divided by that quantity. For
            ' example, TimeToComplete 6 with QtyOrdered 4 gives a TimePer of 1.5.
            .TimePer = .TimeToComplete  'reset as UOM changes
            If Not objSession.objShare Is Nothing Then
                If TypeName(objSession.objShare) = "WorkOrder" Then
                    .WorkOrder = objSession.objShare
                    Dim lngQty As Object
                    lngQty = objSession.objShare.QtyOrdered
                    If lngQty <> 0 Then
                        .TimePer = CDbl(.TimeToComplete / lngQty)
                    End If
                End If
            End If
            .TimeActual = TimeActual
            .UOM = UOM
            .DateStarted = DateStarted
            .DateEnded = DateEnded
            .DateToStart = DateToStart
            .DateToEnd = DateToEnd
            .DefaultBin = DefaultBin
            .LocationID = LocationID

        End With
        ' Collection.Add fails on a duplicate key or an unknown Before key. That failure is caught
        ' through Err and reported as error 530.
        On Error Resume Next
        If Before = 0 Then
            m_WOProcesses.Add(mobjWOProcess, CStr(ProcessID))
        Else
            m_WOProcesses.Add(mobjWOProcess, CStr(ProcessID), CStr(Before))
        End If
        If Err.Number Then
            On Error GoTo 0
            Call modErrorHandler.RaiseError(530, "WOProcesses:Add", "")
        Else
            On Error GoTo 0
        End If
        Load = mobjWOProcess
        mobjWOProcess = Nothing

    End Function


    Friend Sub DeleteAll()
        Dim i As Integer
        ' Walks backwards so that each removal does not shift the positions still to be visited.
        ' Each step is passed to Delete by its ProcessID key, so the same status and date checks
        ' apply.
        For i = Me.Count To 1 Step -1
            Call Me.Delete(CStr(Me.Item(i).ProcessID))
        Next i

    End Sub

    ''' <summary>
    ''' Uses the same removal and deleted-list steps as Delete, but skips the status and date
    ''' checks.
    ''' </summary>
    Friend Function DeleteWithoutValidation(ByRef Index As Object) As Boolean
        'Validation will catch if we can delete or not, but this function is
        'used when re-sequencing or changing processes.

        If Not (Item(Index).Index = 0) Then
            m_DeletedItems.Add(Item(Index))
            m_HasChanged = True
        End If
        m_WOProcesses.Remove(CStr(Index))
        m_HasChanged = True
        Return True
    End Function

End Class
