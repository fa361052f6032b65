' Models a work order or disassembly order as a COM-visible, serializable object, and checks edits
' against company preferences, user permissions and the state of its processes. Most setters pass
' the old and new values through ChangeVal together with m_IsLoaded, m_HasChanged and m_ReadOnly,
' so assignments made while loading are told apart from user edits. Status, location and default
' bin all come from the current process in m_Processes, and quantities are pushed down into each
' process and its components. HasChanged combines the object's own flag with the change flags of
' m_FI and m_Processes, and ResetHasChanged sets all three together.
Imports System.Runtime.InteropServices
Imports PriteNex.modErrorHandler
Imports PriteNex.NCDataTypes

<ProgId("WorkOrder_NET.WorkOrder")> <Serializable()> Partial Public Class WorkOrder
    Public Const MODNAME As String = "WorkOrder"

    'local variable(s) to hold property value(s)
    Private m_WOID As Integer 'local copy
    Private m_DocNo As Integer
    ''' <summary>
    ''' Only WO or Disassembly are accepted through TranType, which also sets m_Factor to match.
    ''' </summary>
    Private m_TranType As NC_TranType

    ''' <summary>
    ''' Set by TranType: -1 for disassembly and 1 for a work order.
    ''' </summary>
    Private m_Factor As Short 'local copy

    Private m_DueDate As Date 'local copy
    Private m_DocDate As Date 'local copy
    Private m_ItemID As Integer
    Private m_ByProductItemID As Integer
    Private m_ByProductQty As Double
    Private m_ByProductFraction As Single

    Private m_Instructions As String 'local copy
    Private m_Memo As String 'local copy
    Private m_EnteredBy As String 'local copy
    Private m_Processes As WOProcesses
    Private m_QtyOrdered As Double
    ''' <summary>
    ''' Refreshed each time ReadOnly_Renamed is read, and passed into ChangeVal by several setters,
    ''' so those setters see the value from the last such read.
    ''' </summary>
    Private m_ReadOnly As Boolean

    Private m_Version As Short 'local copy
    ''' <summary>
    ''' While False, setters such as QtyOrdered and ItemID skip validation and follow-up work, so
    ''' stored values can be filled in without side effects.
    ''' </summary>
    Private m_IsLoaded As Boolean
    Private m_HasChanged As Boolean
    Private colCF As Collection
    Private m_Fis As FillLineItems
    ''' <summary>
    ''' Holds the produced quantity (QtyProduced) and the reserved quantity (Dependency.Quantity)
    ''' that QtyOrdered checks against.
    ''' </summary>
    Private m_FI As FillLineItem
    Private m_RecInfo As RecordInfo
    Private m_ItemFullName As String
    Private m_WODescription As String
    Private colDrillDown As Collection

    Private m_DrillDownRef As Integer
    Private m_NCOnly As Short
    Private m_PrevNCOnly As Short

    Private mIsNew As Boolean
    Private m_QB As QBRef

    Public Event ActivityMessage As ActivityMessageEventHandler

    Public Event AutoAllocated As AutoAllocatedEventHandler

    Private m_SONo As Integer
    Private m_CustomerID As Integer
    Private m_CustomerName As String
    Private m_Restarted As Boolean
    Public SuppressAvailable As Boolean

    Private InSplit As Boolean
    Private InChangeStatus As Boolean
    Public DrillDownLocation As Integer
    Public TicketField As String

    Private mobjPrefs As CompanyPreference
    Private mobjFlds As CustomFields
    Private objUser As User

    Public ReadOnly Property IsNewRecord() As Boolean
        Get
            IsNewRecord = mIsNew
        End Get
    End Property

    Public ReadOnly Property FGItemName() As String
        Get
            FGItemName = m_ItemFullName
        End Get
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

    Public ReadOnly Property CustomerName() As String
        Get
            CustomerName = m_CustomerName
        End Get
    End Property

    Public ReadOnly Property CustomerID() As Integer
        Get
            CustomerID = m_CustomerID
        End Get
    End Property

    Public ReadOnly Property SONo() As Integer
        Get
            SONo = m_SONo
        End Get
    End Property

    Public Property DrillDownRef() As Integer
        Get
            DrillDownRef = m_DrillDownRef
        End Get
        Set(ByVal value As Integer)
            m_DrillDownRef = value
        End Set
    End Property

    Public Property Description() As String
        Get
            Description = m_WODescription
        End Get

        Set(ByVal Value As String)
            ' Passes True as the loaded flag, so a description edit is tracked even before
            ' IsLoaded is set, and read-only state is not checked here.
            m_WODescription = ChangeVal(True, m_WODescription, Value, m_HasChanged, False, "")
        End Set
    End Property

    Friend WriteOnly Property WOID() As Integer
        Set(ByVal Value As Integer)
            m_WOID = Value
        End Set
    End Property

    Public ReadOnly Property InQB() As Boolean
        Get
            ' Any non-empty QuickBooks ID counts as already recorded there.
            InQB = m_QB.ID <> ""
        End Get
    End Property

    Public Property NCOnly() As Short
        Get
            NCOnly = m_NCOnly
        End Get
        Set(ByVal Value As Short)
            ' Only a change between zero and non-zero matters, so setting 2 when the value is
            ' already 1 does nothing.
            If (Value <> 0) = (m_NCOnly <> 0) Then Exit Property
            If (m_QB.ID <> "") And (Value <> 0) Then
                RaiseError(549, "WorkOrder:NCOnly", "This transaction is already recorded in QuickBooks.")
            ElseIf (mobjPrefs("NCOnly", EnableFeature.Enable) = EnableFeature.Disable) And (Value <> 0) Then
                RaiseError(549, "WorkOrder:NCOnly", "The current company preference does not allow 'NC Only' transactions to be created.")
            ElseIf mobjPrefs("NCOnly", EnableFeature.Enable) = EnableFeature.Force And Not Value <> 0 Then
                RaiseError(549, "WorkOrder:NCOnly", "The current company preference does not allow non 'NC Only' transactions to be created.")
            Else
                ' Math.Abs stores a VB True (-1) as 1, so the stored flag is never negative.
                m_NCOnly = ChangeVal(m_IsLoaded, m_NCOnly, Math.Abs(Value), m_HasChanged)
            End If
        End Set
    End Property

    Public ReadOnly Property RecordInfo() As RecordInfo
        Get
            RecordInfo = m_RecInfo
        End Get
    End Property

    Public ReadOnly Property Location() As Integer 'Moved to WOProcess class
        Get
            Dim WOP As WOProcess
            ' Location fails with error 534 when there are no processes, but DefaultBin returns 0
            ' when there is no current process. Both read the current process.
            If Processes.Count = 0 Then
                RaiseError(534, "WorkOrder:Location_Get", "You must have at least one process.")
            End If
            WOP = Processes.CurrentProcess
            Location = WOP.LocationID
        End Get
    End Property

    Public ReadOnly Property DefaultBin() As Integer 'Moved to WOProcess class
        Get
            Dim WOP As WOProcess
            WOP = Processes.CurrentProcess
            If Not WOP Is Nothing Then DefaultBin = WOP.DefaultBin
        End Get
    End Property

    Public ReadOnly Property HasBins() As Boolean
        Get
            HasBins = True
        End Get
    End Property

    Public ReadOnly Property FillInfo() As FillLineItem
        Get
            'exposes fill info
            FillInfo = m_FI
        End Get
    End Property

    Public ReadOnly Property ReadOnly_Renamed() As Boolean
        Get
            ' Also refreshes m_ReadOnly as a side effect. The object is read-only without full WO
            ' permission, or once the current status is above 6.
            m_ReadOnly = Not objUser.HasPermission(NC_TranType.NC_TranType_WO, AccessLevel.FULL) Or (status > 6)
            ReadOnly_Renamed = m_ReadOnly
        End Get
    End Property

    Public ReadOnly Property CustomFieldTable() As String
        Get
            CustomFieldTable = "tblWorkOrder"
        End Get
    End Property

    Public Property CustomField(ByVal FieldName As String) As Object
        Get
            ' Custom field values live in colCF and are looked up against the fixed table name
            ' from CustomFieldTable.
            CustomField = mobjFlds.GetValue(colCF, FieldName, CustomFieldTable)
        End Get
        Set(ByVal Value As Object)
            ' Only counts as a change when SetValue returns True.
            If mobjFlds.SetValue(colCF, FieldName, CustomFieldTable, Value) Then m_HasChanged = True
        End Set
    End Property

    Public Property OrderDate() As Date
        Get
            OrderDate = m_DocDate
        End Get
        Set(ByVal Value As Date)
            m_DocDate = ChangeVal(m_IsLoaded, m_DocDate, Value, m_HasChanged, m_ReadOnly, "DocDate_Let")
        End Set
    End Property

    Public Property DueDate() As Date
        Get
            DueDate = m_DueDate
        End Get
        Set(ByVal Value As Date)
            Dim bChanged As Boolean
            ' Compared before ChangeVal runs, because after the assignment the old and new values
            ' would always be equal.
            bChanged = (m_DueDate <> Value)
            m_DueDate = ChangeVal(m_IsLoaded, m_DueDate, Value, m_HasChanged, m_ReadOnly, "ShipDate_Let")
            ' Available quantities are reloaded only for a real date change on a loaded order, and
            ' only when both the DateWithAvailable and WOFinishOnShipDate preferences are on.
            If IsLoaded And CBool(mobjPrefs("DateWithAvailable", False)) And CBool(mobjPrefs("WOFinishOnShipDate", False)) And bChanged Then
                ReloadAvailable(0)
            End If
        End Set
    End Property
    Public Property TranType() As NC_TranType
        Get
            TranType = m_TranType
        End Get
        Set(ByVal Value As NC_TranType)
            Select Case Value
                Case NC_TranType.NC_TranType_WO, NC_TranType.NC_TranType_Disassembly
                    m_TranType = Value
                    ' The factor must be kept in step with the type, so it is set here rather than
                    ' separately.
                    If Value = NC_TranType.NC_TranType_Disassembly Then m_Factor = -1 Else m_Factor = 1
                Case Else
                    ' Any other transaction type goes to error 521, and m_TranType is not
                    ' assigned.
                    RaiseError(521, "WorkOrder:TranType")
            End Select
        End Set
    End Property


    Public Property DocNo() As Integer
        Get
            DocNo = m_DocNo
        End Get
        Set(ByVal Value As Integer)
            ' Zero asks the data layer for the next number for the current TranType. That number
            ' is stored directly, without going through ChangeVal or the read-only check.
            If Value = 0 Then
                m_DocNo = cDAL.GetNextDocNo(m_TranType, Nothing, Nothing)
            ElseIf IsUniqueDocNo(m_TranType, Value, False, Nothing, Nothing) Then
                m_DocNo = ChangeVal(m_IsLoaded, m_DocNo, Value, m_HasChanged, m_ReadOnly, "DocNo_Let")
            Else
                RaiseError(537, "WorkOrderDocNo_Let")
            End If
        End Set
    End Property

    Public Property ItemID() As Integer
        Get
            ItemID = m_ItemID
        End Get
        Set(ByVal Value As Integer)
            ' Error 527 is raised unless the order is new (WOID 0) or still loading.
            If IsNew OrElse (Not m_IsLoaded) Then
            Else : RaiseError(527, "WorkOrderItemID_Let", "Item can only be changed on new work orders")
            End If

            ' Replacing an existing item discards the current routing. A fresh WOProcesses is
            ' built from TicketField and the shared preferences and fields, even when the same ID
            ' is assigned again.
            If m_ItemID <> 0 Then
                m_Processes = Nothing
                m_Processes = New WOProcesses(Me.TicketField, mobjPrefs, mobjFlds)
            End If
            m_ItemID = ChangeVal(m_IsLoaded, m_ItemID, Value, m_HasChanged)

            ' LoadItem runs only after loading, so assignments during a load do not rebuild the
            ' processes.
            If m_IsLoaded Then LoadItem(m_ItemID)
        End Set
    End Property

    Public Property ByProductItemID() As Integer
        Get
            ByProductItemID = m_ByProductItemID
        End Get
        Set(ByVal Value As Integer)
            m_ByProductItemID = ChangeVal(m_IsLoaded, m_ByProductItemID, Value, m_HasChanged)
        End Set
    End Property

    Public Property ByProductQty() As Double
        Get
            ByProductQty = m_ByProductQty
        End Get
        Set(ByVal Value As Double)
            m_ByProductQty = ChangeVal(m_IsLoaded, m_ByProductQty, Value, m_HasChanged)
        End Set
    End Property

    Public ReadOnly Property RequiredCost() As Double
        Get
            Dim WOP As WOProcess
            Dim dRet As Double
            ' Sums the required cost of every process, then passes the total through
            ' ToString("C2").
            For Each WOP In Processes
                dRet = dRet + WOP.RequiredCost
            Next
            dRet = dRet.ToString("C2")
            RequiredCost = dRet
        End Get
    End Property

    Public ReadOnly Property Cost() As Double
        Get
            Dim WOP As WOProcess
            Dim dRet As Double
            Dim i As Integer
            ' Processes is indexed from 1 to Count. With no processes the cost is 0.
            For i = 1 To Processes.Count
                WOP = Processes.Item(i)
                dRet = dRet + WOP.Cost
            Next
            Cost = dRet
        End Get
    End Property

    Public ReadOnly Property Processes() As WOProcesses
        Get
            Processes = m_Processes
        End Get
    End Property
    Public ReadOnly Property HasChanged() As Boolean
        Get
            ' Any one of the three change flags is enough. If none is set, the property keeps its
            ' default of False.
            If m_HasChanged OrElse (m_FI IsNot Nothing AndAlso m_FI.HasChanged) Then
                HasChanged = True
                Exit Property
            End If

            If m_Processes IsNot Nothing AndAlso m_Processes.HasChanged Then
                HasChanged = True
                Exit Property
            End If

            Exit Property

        End Get
    End Property
    Public ReadOnly Property IsNew() As Boolean
        Get
            IsNew = (m_WOID = 0)
        End Get
    End Property
    Public Property IsLoaded() As Boolean
        Get
            IsLoaded = m_IsLoaded
        End Get
        Set(ByVal Value As Boolean)
            m_IsLoaded = Value
        End Set
    End Property
    Public Property QtyOrdered() As Double
        Get
            QtyOrdered = m_QtyOrdered
        End Get
        Set(ByVal Value As Double)
            Dim thisLI As FillLineItem
            Dim Proc As WOProcess
            ' Validation and rescaling happen only once loaded. During a load the raw value is
            ' stored on the else branch.
            If m_IsLoaded Then
                If Not bgDontCalc Then
                    ' The ordered quantity may not drop below the quantity already reserved in
                    ' m_FI.Dependency. This check is skipped when bgDontCalc is set.
                    If Value < m_FI.Dependency.Quantity Then
                        RaiseError(551, "WorkOrder:QtyOrdered_Let", "Reserved quantity cannot be greater than quantity ordered.")
                    End If
                End If
                If Value <= 0 Then RaiseError(531, "WorkOrder:QuantityOrder_Let") : Exit Property

                ' Once the status is above 5 the quantity is frozen, but setting the same value
                ' again is still allowed.
                If status > 5 And m_QtyOrdered <> Value Then
                    RaiseError(531, "WorkOrder:QuantityOrder_Let", "Quantity ordered cannot be changed once the work order goes into production.")
                    Exit Property
                End If

                If m_QtyOrdered <> Value Then
                    If m_ItemID = 0 Then
                        RaiseError(526, "WorkOrder:QuantityOrder_Let", "Please select an item before entering a quantity.")
                    End If

                    ' True is passed because this branch only runs once the object is loaded.
                    m_QtyOrdered = ChangeVal(True, m_QtyOrdered, Value, m_HasChanged)
                    For i As Integer = 1 To Processes.Count
                        Proc = Processes(i)
                        ' Each process time scales linearly with the quantity, for example TimePer
                        ' 0.5 and quantity 10 gives 5.
                        Proc.TimeToComplete = Proc.TimePer * m_QtyOrdered

                        For Each thisLI In Proc.Components
                            'for onetime usage items
                            If thisLI.IsOneTime Then
                                ' One-time items ignore the order quantity: QuantityPer 2 stays 2,
                                ' while a normal item with QuantityPer 2 on a quantity of 10
                                ' becomes 20.
                                thisLI.QtyOrdered = thisLI.QuantityPer * 1 '(1 wo qty is set as default)
                            Else
                                thisLI.QtyOrdered = thisLI.QuantityPer * m_QtyOrdered
                            End If
                        Next
                    Next
                End If
                Exit Property
            Else
                m_QtyOrdered = Value
            End If
        End Set
    End Property

    Public Property QtyProduced() As Double
        Get
            ' The produced quantity is stored on the fill line item, so m_FI must be set before
            ' this is read or written.
            QtyProduced = m_FI.Quantity
        End Get
        Set(ByVal Value As Double)
            ' Zero can be recorded with no processes, but any other quantity needs at least one
            ' process.
            If Not Value = 0 Then
                If Processes.Count = 0 Then
                    RaiseError(534, "WorkOrder:QtyProduced_Let", "You must have at least one process.")
                End If
            End If
            m_FI.Quantity = ChangeVal(True, m_FI.Quantity, Value, m_HasChanged)
        End Set
    End Property

    Public Property Instructions() As String
        Get
            Instructions = m_Instructions
        End Get
        Set(ByVal Value As String)
            ' The value is stored only when CheckFieldLen accepts it, with a limit of 4000
            ' characters. Memo uses the same limit and EnteredBy uses 30.
            If CheckFieldLen("Instructions", Value, 4000, MODNAME) Then
                m_Instructions = ChangeVal(m_IsLoaded, m_Instructions, Value, m_HasChanged)
            End If
        End Set
    End Property
    Public Property Memo() As String
        Get
            Memo = m_Memo
        End Get
        Set(ByVal Value As String)
            If CheckFieldLen("Memo", Value, 4000, MODNAME) Then
                m_Memo = ChangeVal(m_IsLoaded, m_Memo, Value, m_HasChanged)
            End If
        End Set
    End Property
    Public Property EnteredBy() As String
        Get
            EnteredBy = m_EnteredBy
        End Get
        Set(ByVal Value As String)
            If CheckFieldLen("Entered By", Value, 30, MODNAME) Then
                m_EnteredBy = ChangeVal(m_IsLoaded, m_EnteredBy, Value, m_HasChanged)
            End If
        End Set
    End Property
    Public ReadOnly Property Version() As Short
        Get
            Version = m_Version
        End Get
    End Property
    Public ReadOnly Property ToActive() As Boolean
        Get
            ToActive = False
        End Get
    End Property

    Public ReadOnly Property status() As NC_Status
        Get
            Dim WOP As WOProcess
            ' Status follows the current process, and an order with no current process reports
            ' Ready.
            WOP = Processes.CurrentProcess
            If Not WOP Is Nothing Then
                status = WOP.Status
            Else
                status = NC_Status.NC_Status_Ready
            End If
            Exit Property
        End Get
    End Property

    Public ReadOnly Property PriorStatus() As NC_Status
        Get
            Dim WOP As WOProcess
            WOP = Processes.CurrentProcess
            If Not WOP Is Nothing Then
                ' Follows the same rule as status: it is taken from the current process, or Ready
                ' when there is none.
                PriorStatus = WOP.PriorStatus
            Else
                PriorStatus = NC_Status.NC_Status_Ready
            End If
            Exit Property
        End Get
    End Property

    Public ReadOnly Property LastProcessEndDate() As Date
        Get
            Dim WOP As WOProcess
            Dim Tally As Integer
            Dim MaxCnt As Integer
            ' Only the last process in index order is used, because the loop stops when the tally
            ' reaches Count. With no processes the default Date is returned.
            MaxCnt = Processes.Count
            Tally = 0
            For i As Integer = 1 To Processes.Count
                WOP = Processes(i)
                Tally += 1
                If MaxCnt = Tally Then
                    LastProcessEndDate = WOP.DateEnded
                    Exit For
                End If
            Next
        End Get
    End Property

    Public ReadOnly Property QBInfo() As QBRef
        Get
            QBInfo = m_QB
        End Get
    End Property

    Private Sub Class_Terminate_Renamed()
        m_Processes = Nothing
        colCF = Nothing
        m_FI = Nothing
    End Sub

    ''' <summary>
    ''' Pushes the same flag into the order, its fill info and its processes, so HasChanged then
    ''' reports bValue. m_FI and Processes must already exist.
    ''' </summary>
    Friend Sub ResetHasChanged(ByRef bValue As Boolean)
        m_HasChanged = bValue
        m_FI.HasChanged = bValue
        Processes.HasChanged = bValue
    End Sub

End Class
