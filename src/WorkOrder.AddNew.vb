' Supplies work-order helpers: one returns the first process step, or Nothing when there are none;
' another reports whether any step has components. AddNew checks that the user has full work-order
' permission, then clears this object and sets it up as a new, loaded document. It refreshes the
' header info and returns the same instance.
Partial Public Class WorkOrder

    Public Function GetFirstStep() As WOProcess
        Dim objStep As WOProcess = Nothing

        ' The loop exits on its first pass, so objStep keeps the first item; an empty collection
        ' leaves it Nothing.
        For Each objStep In Me.Processes
            Exit For
        Next
        Return objStep
    End Function

    '.......................................................................
    Private Function HasOneComponent() As Boolean
        ' returns true if at least 1 step has a component
        Dim i As Integer
        Dim objProc As WOProcess

        ' Indexing starts at 1. If no step has a component, the function falls through and returns
        ' the Boolean default, False.
        For i = 1 To Me.Processes.Count
            objProc = Processes.Item(i)
            If objProc.Components.Count > 0 Then
                HasOneComponent = True
                Exit Function

            End If
        Next i

    End Function
    Public Function AddNew(ByRef TranType As NCDataTypes.NC_TranType) As WorkOrder
        'make sure they have the permit to Add a WO 
        If Not objUser.HasPermission(NCDataTypes.NC_TranType.NC_TranType_WO, NCDataTypes.AccessLevel.FULL) Then
            Logging.WriteToEventLog("WorkOrder:AddNew", "aoweb", EventLogEntryType.Error, "Application")
            modErrorHandler.RaiseError(524, "WorkOrder:AddNew", "")
        End If
        Me.Clear()
        Me.TranType = TranType

        ' DocNo 0 with m_IsLoaded True marks a new, unsaved document as loaded.
        Me.DocNo = 0
        m_IsLoaded = True

        ' NCOnly is set only when the preference is Force; otherwise this code leaves it
        ' unchanged.
        If Me.mobjPrefs("NCOnly", NCDataTypes.EnableFeature.Enable) = NCDataTypes.EnableFeature.Force Then
            NCOnly = 1
        End If
        Me.ResetHasChanged(False)
        UpdateHeaderInfo()

        Return Me

    End Function

End Class
