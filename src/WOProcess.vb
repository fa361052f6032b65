' Represents one work-order process step, holding its component lines, assigned labour times,
' location and schedule dates, all tied to a session found by ticket. The constructor pulls the
' user and shared object from that session and creates the component collection and the
' time-assignment object, which HasChanged and the time methods then rely on. Status is worked out
' from the dates and the component quantities, and it gates both location changes and Pick. Pick
' fills or allocates component quantities, and PropigateTimeValues turns assigned times into
' actual minutes and into quantities on time-costed components.
Imports System.Runtime.InteropServices

<Serializable(), ProgId("WOProcess_NET.WOProcess")> Public Class WOProcess
    Const MODNAME As String = "WOProcess"
    'local variable(s) to hold property value(s)
    Private mProcess As Integer
    Private m_Index As Integer
    Private m_WODescription As String
    Private mProcessName As String
    ''' <summary>
    ''' Component lines of this step; the constructor creates it with this step as its Parent, and
    ''' Cost, Status, Pick and the time methods all iterate it.
    ''' </summary>
    Private m_WOComp As FillLineItems   'local copy
    Private m_HasChanged As Boolean
    Private mMins As Double
    ''' <summary>
    ''' Kept as Object so it can hold DBNull as well as a number; TimeActual and Status-style checks
    ''' use IsDBNull on it.
    ''' </summary>
    Private mMinsActual As Object
    Private mMinsPer As Double
    ''' <summary>
    ''' These four date fields are Objects so that DBNull can mean "not set"; Status treats a
    ''' non-DBNull DateEnded or DateStarted as finished or in production.
    ''' </summary>
    Private mDateStarted As Object
    Private mDateEnded As Object
    Private mDateToStart As Object
    Private mDateToEnd As Object
    Private m_Comment As String
    Private mLocID As Integer
    Private m_UOM As Integer
    Private m_DefaultBin As Integer
    Private m_HasBins As Boolean
    ''' <summary>
    ''' Starts as Ready in Class_Initialize_Renamed and is only read or written through the Friend
    ''' PriorStatus property.
    ''' </summary>
    Private m_PriorStatus As NCDataTypes.NC_Status

    ''' <summary>
    ''' Session key used to look up this step's SessionObjects in App.Sessions and passed on to
    ''' every helper object created here.
    ''' </summary>
    Public TicketField As String
    'local variable(s) to hold property value(s)
    Private mobjPrefs As CompanyPreference
    Private mobjFlds As CustomFields
    'local variable(s) to hold property value(s)
    Private objUser As User
    Private mTranType As NCDataTypes.NC_TranType

    Private mIsLoaded As Boolean
    Private mAssignProcess As PriteNex.AssignProcess
    ''' <summary>
    ''' The session's shared object as captured in the constructor; LocationID reads its isloaded
    ''' flag.
    ''' </summary>
    Private objShare As Object
    ' The work order the step was loaded into (WOProcesses.Load), which WorkOrderManager picks for.
    Friend WorkOrder As WorkOrder
    '
    '*****************************************************************************************
    '   Property:   AssignedTime
    '   Purpose:    To set see just the accessor to the sub-class for folks to know about.
    '*****************************************************************************************
    Public Property AssignedTime() As AssignProcess
        Get
            AssignedTime = mAssignProcess
        End Get
        Set(ByVal Value As AssignProcess)
            mAssignProcess = Value
        End Set
    End Property

    Public Property TimePer() As Double
        Get
            TimePer = mMinsPer
        End Get
        Set(Value As Double)
            mMinsPer = Value
        End Set
    End Property

    Friend Property PriorStatus() As NCDataTypes.NC_Status
        Get
            PriorStatus = m_PriorStatus
        End Get
        Set(ByVal Value As NCDataTypes.NC_Status)
            m_PriorStatus = Value
        End Set
    End Property

    Public Property DefaultBin() As Integer
        Get
            DefaultBin = m_DefaultBin
        End Get
        Set(ByVal Value As Integer)
            m_DefaultBin = Value
        End Set
    End Property
    ''' <summary>
    ''' Sums QtyOrdered times Cost over every component line, so an empty collection gives 0; for
    ''' example 4 units at 2.5 plus 1 unit at 10 gives 20.
    ''' </summary>
    Public ReadOnly Property Cost() As Double
        Get
            Dim objLnItm As FillLineItem, curCost As Double
            For Each objLnItm In Components
                curCost += objLnItm.QtyOrdered * objLnItm.Cost
            Next
            Cost = curCost
        End Get
    End Property

    Public ReadOnly Property RequiredCost() As Double
        Get
            Dim objLnItm As FillLineItem, curCost As Double
            For Each objLnItm In Components
                curCost += objLnItm.QtyOrdered * objLnItm.Cost
            Next
            ' Same sum as Cost, but passed through the current culture's two-decimal currency
            ' format and converted back, so the result carries at most two decimal places.
            RequiredCost = CDbl(curCost.ToString("C2"))
        End Get
    End Property

    Public Property Comment() As String
        Get
            Comment = m_Comment
        End Get
        Set(ByVal Value As String)
            ' Unlike the date setters, this passes IsLoaded to ChangeVal rather than True.
            m_Comment = ChangeVal(IsLoaded, m_Comment, Value, m_HasChanged, False, "")
        End Set
    End Property

    Public Property DateStarted() As Object
        Get
            DateStarted = mDateStarted
        End Get
        Set(ByVal Value As Object)
            mDateStarted = ChangeVal(True, mDateStarted, Value, m_HasChanged, False, "")
        End Set
    End Property

    Public Property DateEnded() As Object
        Get
            DateEnded = mDateEnded
        End Get
        Set(ByVal Value As Object)
            mDateEnded = ChangeVal(True, mDateEnded, Value, m_HasChanged, False, "")
        End Set
    End Property

    Public Property DateToStart() As Object
        Get
            DateToStart = mDateToStart
        End Get
        Set(ByVal Value As Object)
            mDateToStart = ChangeVal(True, mDateToStart, Value, m_HasChanged, False, "")
        End Set
    End Property

    Public Property DateToEnd() As Object
        Get
            DateToEnd = mDateToEnd
        End Get
        Set(ByVal Value As Object)
            mDateToEnd = ChangeVal(True, mDateToEnd, Value, m_HasChanged, False, "")
        End Set
    End Property

    Public Property UOM() As Integer
        Get
            UOM = m_UOM
        End Get
        Set(ByVal Value As Integer)
            m_UOM = ChangeVal(True, m_UOM, Value, m_HasChanged, False, "")
        End Set
    End Property
    '*****************************************************************************************
    '*****************************************************************************************
    Public Property TimeToComplete() As Double
        Get
            TimeToComplete = mMins
        End Get
        Set(ByVal Value As Double)
            Dim WO As SessionObjects
            Dim WOQty As Double
            ' After storing the new minutes, the per-unit time is recomputed from the session's
            ' work order quantity; for example 120 minutes on a work order for 40 gives TimePer 3.
            mMins = ChangeVal(True, mMins, Value, m_HasChanged, False, "")
            WO = App.Sessions.Item(TicketField)
            ' Only done when the session's shared object is a WorkOrder with a non-zero
            ' QtyOrdered; otherwise TimePer keeps its previous value.
            If Not WO.objShare Is Nothing Then
                If TypeName(WO.objShare) = "WorkOrder" Then
                    WOQty = WO.objShare.QtyOrdered
                    If WOQty <> 0 Then TimePer = mMins / WOQty
                End If
            End If
        End Set
    End Property
    '*****************************************************************************************
    '*****************************************************************************************
    Public Property TimeActual() As Object
        Get
            TimeActual = mMinsActual
        End Get
        Set(ByVal Value As Object)
            ' Once assigned times exist, actual time can't be typed in directly; error 600 is
            ' raised instead, and PropigateTimeValues writes the field from those times.
            If AssignedTime.Times.Count > 0 Then RaiseError(600, "WOProcess:TimeActual_Let", "")
            ' Moving from DBNull to a real value always marks the step changed, before ChangeVal
            ' is called.
            If IsDBNull(mMinsActual) And Not IsDBNull(Value) Then m_HasChanged = True
            mMinsActual = ChangeVal(True, mMinsActual, Value, m_HasChanged, False, "")
        End Set
    End Property
    '*****************************************************************************************
    '*****************************************************************************************
    Public Property ProcessName() As String
        Get
            ProcessName = mProcessName
        End Get
        Set(ByVal sVal As String)
            mProcessName = sVal
        End Set
    End Property
    Public Property HasBins() As Boolean
        Get
            HasBins = m_HasBins
        End Get
        Set(ByVal Value As Boolean)
            m_HasBins = Value
        End Set
    End Property
    '*****************************************************************************************
    '*****************************************************************************************
    Friend Property Index() As Integer
        Get
            Index = m_Index
        End Get
        Set(ByVal Value As Integer)
            m_Index = Value
        End Set
    End Property

    Public Property LocationID() As Integer
        Get
            LocationID = mLocID
        End Get
        Set(ByVal Value As Integer)
            ' The status check and location lookup run only for a real change while the shared
            ' object is loaded; any other assignment just stores the value.
            If mLocID <> Value And objShare.isloaded Then
                ' Relies on the NC_Status ordering: anything above Ready counts as In Production
                ' or Finished, and then error 527 is raised.
                If Status > NCDataTypes.NC_Status.NC_Status_Ready Then RaiseError(527, "WOProcess:Let_LocationID", "The location cannot be changed once the status is 'In Production' or 'Finished'.")
                mLocID = ChangeVal(IsLoaded, mLocID, Value, m_HasChanged, False, "")
                ' The new location's ID is passed to GetLocInfo together with the HasBins and
                ' DefaultBin fields.
                GetLocInfo(mLocID, m_HasBins, m_DefaultBin, "")
            Else
                mLocID = Value
            End If
        End Set
    End Property

    Public Property ProcessID() As Integer
        Get
            ProcessID = mProcess
        End Get
        Set(ByVal Value As Integer)
            mProcess = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Description = m_WODescription
        End Get
        Set(ByVal Value As String)
            m_WODescription = ChangeVal(True, m_WODescription, Value, m_HasChanged, False, "")
        End Set
    End Property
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

    Public Property HasChanged() As Boolean
        Get
            'if either object is TRUE then return it as TRUE-- else return FALSE
            HasChanged = m_HasChanged Or m_WOComp.HasChanged _
                Or mAssignProcess.HasChanged
        End Get
        Set(ByVal Value As Boolean)
            'set all objects to the same value (so reset works)
            m_HasChanged = Value
            ' Setting pushes one value to all three flags, so assigning False clears the whole
            ' step at once.
            m_WOComp.HasChanged = Value
            mAssignProcess.HasChanged = Value
        End Set
    End Property

    Public ReadOnly Property Components() As FillLineItems
        Get
            Components = m_WOComp
        End Get
    End Property

    Public ReadOnly Property Status() As NCDataTypes.NC_Status
        Get
            Dim objLnItm_Renamed As FillLineItem
            Dim mStatus As NCDataTypes.NC_Status = NCDataTypes.NC_Status.NC_Status_Ready
            Dim mItemType As NCDataTypes.NC_ItemType

            ' DateEnded wins over DateStarted: a step with both set is Finished.
            If Not IsDBNull(mDateEnded) Then
                mStatus = NCDataTypes.NC_Status.NC_Status_Finished
            ElseIf Not IsDBNull(mDateStarted) Then
                mStatus = NCDataTypes.NC_Status.NC_Status_InProduction
            Else
                ' With neither date set, counted components decide: the first one whose QtyOrdered
                ' exceeds Quantity gives Waiting and stops the loop; for example ordered 5 with 3
                ' on hand gives Waiting. Uncounted lines and an empty collection leave it Ready.
                For Each objLnItm_Renamed In m_WOComp
                    mItemType = objLnItm_Renamed.ItemType
                    If IsItemCounted(mItemType) Then
                        If objLnItm_Renamed.QtyOrdered <= objLnItm_Renamed.Quantity Then
                            mStatus = NCDataTypes.NC_Status.NC_Status_Ready
                        Else
                            mStatus = NCDataTypes.NC_Status.NC_Status_Waiting
                            Exit For
                        End If
                    Else
                        mStatus = NCDataTypes.NC_Status.NC_Status_Ready 'don't change the status of the WO due to a recommended kit (or nonstock)
                    End If
                Next
            End If
            Status = mStatus
        End Get
    End Property

    Public Sub AddComponents(ByRef Value As FillLineItems)
        ' Replaces the whole component collection that Cost, Status, Pick and the time methods
        ' read.
        m_WOComp = Value
    End Sub
    Public Sub New(Ticket As String, CoPrefs As CompanyPreference, CustFlds As CustomFields)
        Dim WO As SessionObjects
        ' The ticket must already be in App.Sessions, otherwise construction fails with "Session
        ' expired."; the user and shared object are copied from that session entry.
        If Not App.Sessions.Contains(Ticket) Then Throw New Exception("Session expired.")
        TicketField = Ticket
        WO = App.Sessions.Item(TicketField)
        objUser = WO.objUser
        mobjPrefs = CoPrefs
        mobjFlds = CustFlds
        objShare = WO.objShare
        Class_Initialize_Renamed()
    End Sub
    Private Sub Class_Initialize_Renamed()
        ' Creates the collections that HasChanged and Pick read, so this must run before either is
        ' used.
        m_WOComp = New FillLineItems(TicketField, objPrefs, objFlds)
        'pass a pointer to oneself to the lineitems collection
        m_WOComp.Parent = Me
        m_PriorStatus = NCDataTypes.NC_Status.NC_Status_Ready
        mAssignProcess = New AssignProcess(TicketField)
    End Sub

    Private Sub Class_Terminate_Renamed()
        m_WOComp = Nothing
    End Sub

    Public Sub Activate()
        UpdateHeaderInfo()
    End Sub

    Friend Sub UpdateHeaderInfo()
        With CType(App.Sessions.Item(TicketField), SessionObjects)
            ' Makes this step the session's shared object; Activate calls this.
            .objShare = Me
        End With
    End Sub
    Function CheckOneComponentHasQuantity() As Boolean
        Dim objLnItm As FillLineItem
        ' Returns True at the first line with a non-zero Quantity; with no lines or all zeros it
        ' returns the Boolean default, False.
        For Each objLnItm In Components
            If objLnItm.Quantity <> 0 Then
                CheckOneComponentHasQuantity = True
                Exit For
            End If
        Next
    End Function
    '*****************************************************************************************

    '   This routine assigns a quanitity to all of the components based on #finished product
    '       Status <> in-process or finished
    '       For Item requirement, ensures a bin is specified
    '       Determines if another process is in progress, so does not allocate (Only used if
    '           process 1 is complete but another process is not started.
    Function Pick() As Boolean
        'whenever a lot or serial number is used, the quantity for that item changes - this forces the system
        'to re-check inventory.
        With New NCFunctions.SessionObject(TicketField)
            ' When the session's key isn't a work order, picking is handed to WorkOrderManager for
            ' the same ticket and its result returned.
            If .Key <> NCFunctions.SessionObject.SessionKey.WorkOrder Then
                Return (New NCFunctions.WorkOrderManager(TicketField)).Pick()
            End If
        End With

        Dim objLnItm As FillLineItem
        Dim objAvailItms As AvailableItems = New AvailableItems(TicketField, objFlds, objPrefs)
        Dim objWO As SessionObjects = App.Sessions.Item(TicketField)
        Dim acceptNeg As Boolean
        Dim CheckType As NCDataTypes.NC_CheckQtyType
        Dim objLoc As Location = New Location(TicketField, mobjPrefs, mobjFlds)
        Dim bin As Short
        Dim mLoc As Integer
        ' For disassembly, every non-serialized line is simply filled to its ordered quantity;
        ' serialized lines are left alone.
        If objWO.objShare.TranType = NCDataTypes.NC_TranType.NC_TranType_Disassembly Then
            'If child lines can't be picked then don't pick anything
            If Status > NCDataTypes.NC_Status.NC_Status_Waiting Then Exit Function
            For Each objLnItm In Components
                If Not objLnItm.IsSerialized Then objLnItm.Quantity = objLnItm.QtyOrdered
            Next
        Else
            If Status > NCDataTypes.NC_Status.NC_Status_Waiting Then Exit Function
            ' Any error from here on goes to ErrHandler, which re-raises it as error 551 carrying
            ' the original description.
            On Error GoTo ErrHandler
            mLoc = LocationID
            ' -1 asks for any bin at the location.
            bin = -1    'get any bin
            CheckType = NCDataTypes.NC_CheckQtyType.NC_AvailableToSell

            ' Company preference read through the default indexer, with False as the default when
            ' it is not set.
            acceptNeg = mobjPrefs("CheckAvailableOnWOPick", False)

            objLoc.Load(mLoc, False, False)
            ' When the location is not available and this preference is on, nothing is picked and
            ' the function returns False.
            If Not objLoc.IsAvailable And acceptNeg Then Exit Function

            Dim curTrack As String = GetItemString(Components, False)
            'since there is an easier way to do the item track 
            objAvailItms.Load_CheckQty(curTrack, CStr(mLoc), CheckType, Date.MinValue, False, 1, 0, "", True, False)
            For Each objLnItm In Components
                ' Lines that are not BOM or inventory parts, and non-serialized lines when
                ' negative inventory is allowed, skip allocation and just get a quantity filled
                ' in; everything else is allocated from stock.
                If (Not objLnItm.IsSerialized And mobjPrefs("AllowNegInv", False)) OrElse (objLnItm.ItemType <> NCDataTypes.NC_ItemType.NC_ItemType_BOM And objLnItm.ItemType <> NCDataTypes.NC_ItemType.NC_ItemType_InventoryPart) Then
                    If objLnItm.ItemType <> NCDataTypes.NC_ItemType.NC_ItemType_BOM And objLnItm.ItemType <> NCDataTypes.NC_ItemType.NC_ItemType_InventoryPart Then
                        'If time quantity is checked allow to be entered and fill in the blanks with reqd qty if no time is entered.
                        If AssignedTime.Times.Count = 0 Then
                            If objLnItm.Quantity = 0 Then objLnItm.Quantity = objLnItm.QtyOrdered
                        End If
                    Else
                        ' A zero quantity is filled with the ordered quantity; a quantity already
                        ' entered is kept.
                        If objLnItm.Quantity = 0 Then objLnItm.Quantity = objLnItm.QtyOrdered
                    End If
                Else
                    objLnItm.Allocate(objAvailItms, objLoc, bin, CheckType, acceptNeg, False, 0, "")
                End If
            Next
        End If
        ' Reaching here means every line was handled, so the function reports success and jumps
        ' past the error handler.
        Pick = True
        GoTo CleanUp
ErrHandler:
        Dim sDetail As String = Err.Description
        On Error GoTo 0
        RaiseError(551, "WOProcess:VerifyQuantity", sDetail)
CleanUp:
        ' Runs on both the success path and after RaiseError.
        objAvailItms = Nothing
        objLoc = Nothing
    End Function

    Public Property IsLoaded() As Boolean
        Get
            IsLoaded = mIsLoaded
        End Get
        Set(ByVal Value As Boolean)
            mIsLoaded = Value
        End Set
    End Property

    Public ReadOnly Property TimeBasedComponents()
        Get
            ' Builds a 2-row array: row 0 holds ItemIDs and row 1 NameNumbers, one column per
            ' uncounted component whose UOM is a time unit. Column 0 starts with ItemID -1, so a
            ' caller sees -1 when no component qualifies.
            Dim vArray(,) As Object = New Object(1, 0) {}, counter As Integer
            vArray(0, 0) = -1
            For Each objLnItm As FillLineItem In Components
                If Not IsItemCounted(objLnItm.ItemType) And TimeUOM(objLnItm.UOM) <> 0 Then
                    ' The first match reuses column 0; each later match grows the array by one
                    ' column, so three matches give columns 0 to 2.
                    If counter Then ReDim Preserve vArray(1, counter)
                    vArray(0, counter) = objLnItm.ItemID
                    vArray(1, counter) = objLnItm.NameNumber
                    counter += 1
                End If
            Next
            TimeBasedComponents = vArray
        End Get
    End Property

    Function PropigateTimeValues() As Boolean

        Dim objATM As AssignProcessTime
        Dim ObjECol As New Collection
        Dim objLnItm As FillLineItem, mQty As Double
        'Get total time
        mMinsActual = Round(ConvertTimeFactor(NC_UOM_HR, UOM) * AssignedTime.TotalTime, 4, False)

        For Each objATM In AssignedTime.Times
            If Not objATM.CostingItemID = 0 Then
                ' Sums TotalTime per costing item in a Collection keyed by the item ID string; a
                ' stored value can't be changed in place, so it is removed and re-added. For
                ' example entries of 1.5 and 0.5 for item 42 leave 2.0 under "42".
                If Not ObjECol.Contains(CStr(objATM.CostingItemID)) Then
                    ObjECol.Add(objATM.TotalTime, CStr(objATM.CostingItemID))
                Else
                    mQty = ObjECol(CStr(objATM.CostingItemID))
                    mQty += objATM.TotalTime
                    ObjECol.Remove((CStr(objATM.CostingItemID)))
                    ObjECol.Add(mQty, CStr(objATM.CostingItemID))
                End If
                With objATM
                    ' A costing item with no component line yet gets an empty line added, so the
                    ' loop below finds it.
                    If Not Components.Exists(.CostingItemID) Then
                        Components.AddLine(.CostingItemID, "", 0, 0, 0, 0, False, 0)
                    End If
                End With
            End If
        Next
        If ObjECol.Count > 0 Then
            For Each objLnItm In Components
                If ObjECol.Contains(CStr(objLnItm.ItemID)) Then
                    ' Each matching line's FrQuantity becomes its summed time converted from hours
                    ' to that line's own UOM.
                    objLnItm.FrQuantity = ConvertTimeFactor(NC_UOM_HR, objLnItm.UOM) * ObjECol(CStr(objLnItm.ItemID))
                End If
            Next
        End If
    End Function
End Class
