' Holds one stock transfer document that moves items from a source location to a destination
' location, with header fields, line items, and per-line bins and lots, and persists it to
' tblTransfer and tblTransferItem. Construction needs a live session ticket; AddNew or Clear
' prepares a blank document, and setters route header edits through ChangeVal together with the
' loaded, changed and read-only flags. Save validates, then writes the header, lines and bin/lot
' stored-procedure calls in one SQL transaction, then recalculates item availability on a separate
' connection after commit. The m_ToIsActive flag is shared state that selects the source or
' destination side; Save, Validate and the location setters switch it for a step and then restore
' the caller's value.
Option Strict Off
Option Explicit On
Public Class Transfer
    Private Const MODNAME As String = "Transfer"

    Private m_Date As Date
    Private m_ShipMethod As Integer
    Private m_Memo As String
    Private m_PreparedBy As String
    Private m_LocationFrom As Integer 'ConstantID Location
    Private m_LocationTo As Integer 'ConstantID Location
    Private m_DocNo As Integer
    ''' <summary>
    ''' Set to the transfer type in Class_Initialize_Renamed; used for document-number allocation
    ''' and passed to the bin/lot stored procedures.
    ''' </summary>
    Private m_TranType As NC_TranType
    ''' <summary>
    ''' Rebuilt by Clear, with Parent pointed back at this instance.
    ''' </summary>
    Private m_Items As FillLineItems
    Private m_ShipDocRef As String
    Private m_Weight As Double
    Private m_NumOfPackages As Integer
    Private m_UOM As Integer
    ''' <summary>
    ''' The two location setters ignore assignments while this is False; for the other fields it is
    ''' handed to ChangeVal.
    ''' </summary>
    Private m_IsLoaded As Boolean
    Private m_HasChanged As Boolean
    Private m_IsNew As Boolean
    Private m_HasBins As Boolean
    Private m_HasBinsTo As Boolean 'to support transfer destination bin
    ''' <summary>
    ''' False selects the source side and True the destination side; HasBins reads it, and Save sets
    ''' it per pass while writing bins and lots.
    ''' </summary>
    Private m_ToIsActive As Boolean
    ''' <summary>
    ''' Used as a flag: non-zero means shipped. Clear starts new documents at 1.
    ''' </summary>
    Private m_IsShipped As Short

    Private m_RecInfo As RecordInfo
    Private colCF As Collection
    Private Nav As Scroll
    Private objUser As User
    ''' <summary>
    ''' Late-bound (Option Strict Off); UpdateHeaderInfo points it at this instance, and the
    ''' IsShipped setter reads its IsLoaded.
    ''' </summary>
    Private objShare As Object
    Private m_Ticket As String
    Private m_objPrefs As CompanyPreference
    Private m_objFlds As CustomFields
    ReadOnly Property objFlds() As CustomFields
        Get
            objFlds = m_objFlds
        End Get
    End Property

    ReadOnly Property objPrefs() As CompanyPreference
        Get
            objPrefs = m_objPrefs
        End Get
    End Property

    ReadOnly Property TicketField() As String
        Get
            TicketField = m_Ticket
        End Get
    End Property
    ReadOnly Property Location() As Integer
        Get
            Location = m_LocationFrom
        End Get
    End Property
    ReadOnly Property RecordInfo() As RecordInfo
        Get
            RecordInfo = m_RecInfo
        End Get
    End Property
    ReadOnly Property IsNew() As Boolean
        Get
            IsNew = m_IsNew
        End Get
    End Property
    Property DocNo() As Integer
        Get
            DocNo = m_DocNo
        End Get
        Set(ByVal Value As Integer)
            ' Zero requests a freshly allocated number for this transaction type. Any other value
            ' must be unique for the type, otherwise error 537 is raised.
            If Value = 0 Then
                m_DocNo = GetNextDocNo(m_TranType)
            Else
                If IsUniqueDocNo(m_TranType, Value) Then
                    m_DocNo = ChangeVal(m_IsLoaded, m_DocNo, Value, m_HasChanged, ReadOnly_Renamed, "DocNo_Let")
                Else
                    RaiseError(537, "TransferDocNo_Let")
                End If
            End If
            ' The navigator's last document number follows every assignment, including the
            ' auto-allocated one.
            Nav.LastDocNo = m_DocNo
        End Set
    End Property
    ReadOnly Property ReadOnly_Renamed() As Boolean
        Get
            ' Every ChangeVal-based setter receives this flag. It is True when the user lacks full
            ' access on the item transaction type.
            ReadOnly_Renamed = Not objUser.HasPermission(NC_TranType.NC_TranType_Item, AccessLevel.FULL)
        End Get
    End Property
    ReadOnly Property TranType() As NC_TranType
        Get
            ' Returns the transfer constant directly rather than m_TranType.
            TranType = NC_TranType.NC_TranType_Transfer
        End Get
    End Property
    Property LocationTo() As Integer
        Get
            LocationTo = m_LocationTo
        End Get
        Set(ByVal Value As Integer)
            ' The value is applied only when it differs and the document is loaded, so assignments
            ' made before loading are dropped.
            If m_LocationTo <> Value And m_IsLoaded = True Then
                If Value = m_LocationFrom Then
                    RaiseError(526, "Transfer:Let_LocationTo", "'From' location cannot be the same as 'To' location.")
                End If
                m_LocationTo = Value
                m_HasChanged = True
                ' The active side is switched to the destination only around the LocHasBins call,
                ' then restored, so the caller's side selection survives.
                Dim bActive As Boolean = m_ToIsActive
                m_ToIsActive = True
                m_HasBinsTo = LocHasBins(m_LocationTo)
                m_ToIsActive = bActive
            End If
        End Set
    End Property
    Property LocationFrom() As Integer
        Get
            LocationFrom = m_LocationFrom
        End Get
        Set(ByVal Value As Integer)
            If m_LocationFrom <> Value And m_IsLoaded = True Then
                If Value = m_LocationTo Then
                    RaiseError(526, "Transfer:Let_LocationFrom", "'From' location cannot be the same as 'To' location.")
                Else
                    ' A user tied to a location (LocID non-zero) may transfer only from that
                    ' location unless IsCustomerLoc accepts the new one. For example, LocID 3 and
                    ' Value 5, where 5 is not a customer location, raises error 524.
                    If Nlz(objUser("LocID"), 0) <> 0 Then
                        If CInt(Nlz(objUser("LocID"), 0)) <> Value Then
                            If Not (IsCustomerLoc(Value)) Then
                                RaiseError(524, "Transfer:Let_LocationFrom", "You user account cannot tranfer 'FROM' this location.")
                            End If
                        End If
                    End If
                End If
                m_LocationFrom = Value
                m_HasChanged = True
                Dim bActive As Boolean = m_ToIsActive
                ' Same pattern as LocationTo, but the source side is active while m_HasBins is
                ' computed.
                m_ToIsActive = False
                m_HasBins = LocHasBins(m_LocationFrom)
                m_ToIsActive = bActive
            End If
        End Set
    End Property
    Property TfrDate() As Date
        Get
            TfrDate = m_Date
        End Get
        Set(ByVal Value As Date)
            ' Each simple header setter follows this form: ChangeVal receives the loaded flag,
            ' current value, new value, change flag, read-only flag and a name for its error
            ' messages, and its result becomes the stored value.
            m_Date = ChangeVal(m_IsLoaded, m_Date, Value, m_HasChanged, ReadOnly_Renamed, "TfrDate_Let")
        End Set
    End Property
    Property ShipMethod() As Integer
        Get
            ShipMethod = m_ShipMethod
        End Get
        Set(ByVal Value As Integer)
            m_ShipMethod = ChangeVal(m_IsLoaded, m_ShipMethod, Value, m_HasChanged, ReadOnly_Renamed, "ShipMethod_Let")
        End Set
    End Property
    Property Memo() As String
        Get
            Memo = m_Memo
        End Get
        Set(ByVal Value As String)
            m_Memo = ChangeVal(m_IsLoaded, m_Memo, Value, m_HasChanged, ReadOnly_Renamed, "Memo_Let")
        End Set
    End Property
    Property CreatedBy() As String
        Get
            CreatedBy = m_PreparedBy
        End Get
        Set(ByVal Value As String)
            m_PreparedBy = ChangeVal(m_IsLoaded, m_PreparedBy, Value, m_HasChanged, ReadOnly_Renamed, "CreatedBy_Let")
        End Set
    End Property

    Property ShipDocRef() As String
        Get
            ShipDocRef = m_ShipDocRef
        End Get
        Set(ByVal Value As String)
            m_ShipDocRef = ChangeVal(m_IsLoaded, m_ShipDocRef, Value, m_HasChanged, ReadOnly_Renamed, "ShipDocRef_Let")
        End Set
    End Property
    Property NumOfPackages() As Integer
        Get
            NumOfPackages = m_NumOfPackages
        End Get
        Set(ByVal Value As Integer)
            m_NumOfPackages = ChangeVal(m_IsLoaded, m_NumOfPackages, Value, m_HasChanged, ReadOnly_Renamed, "NumOfPackages_Let")
        End Set
    End Property
    Property UOM() As Integer
        Get
            UOM = m_UOM
        End Get
        Set(ByVal Value As Integer)
            m_UOM = ChangeVal(m_IsLoaded, m_UOM, Value, m_HasChanged, ReadOnly_Renamed, "UOM_Let")
        End Set
    End Property
    Property Weight() As Double
        Get
            Weight = m_Weight
        End Get
        Set(ByVal Value As Double)
            m_Weight = ChangeVal(m_IsLoaded, m_Weight, Value, m_HasChanged, ReadOnly_Renamed, "Weight_Let")
        End Set
    End Property
    Property IsLoaded() As Boolean
        Get
            IsLoaded = m_IsLoaded
        End Get
        Set(ByVal Value As Boolean)
            m_IsLoaded = Value
        End Set
    End Property
    ReadOnly Property LineItems() As FillLineItems
        Get
            LineItems = m_Items
        End Get
    End Property
    Property HasChanged() As Boolean
        Get
            ' True if either the header or the line-item collection reports a change. Otherwise
            ' the getter falls through to its default of False.
            If m_HasChanged = True Then
                HasChanged = True
            ElseIf LineItems.HasChanged = True Then
                HasChanged = True
            End If
        End Get
        Set(ByVal Value As Boolean)
            ' Setting True marks only the header. Setting False clears both the header and the
            ' line items through ResetHasChanged.
            If (Value = True) Then
                m_HasChanged = True
            Else
                ResetHasChanged(Value)
            End If
        End Set
    End Property
    ReadOnly Property Available() As AvailableItems
        Get
            Available = objAvItems
        End Get
    End Property
    ReadOnly Property HasBins(Optional ByVal Both As Boolean = False) As Boolean
        Get
            ' With Both, the result is True if either side has bins. Otherwise only the side
            ' chosen by m_ToIsActive is reported.
            Select Case Both
                Case True
                    HasBins = m_HasBins Or m_HasBinsTo
                Case Else
                    If m_ToIsActive = True Then
                        HasBins = m_HasBinsTo
                    Else
                        HasBins = m_HasBins
                    End If
            End Select
        End Get
    End Property
    Property ToActive() As Boolean
        Get
            ToActive = m_ToIsActive
        End Get
        Set(ByVal Value As Boolean)
            m_ToIsActive = Value
        End Set
    End Property
    Property IsShipped() As Short
        Get
            IsShipped = m_IsShipped
        End Get
        Set(ByVal Value As Short)
            Dim bStartedTrans As Boolean
            Dim adoconn As SqlClient.SqlConnection
            Dim cn As New SQLHelper
            Dim cn2 As SQLHelper = Nothing
            Dim lError As Integer
            Dim Description As String
            Dim sSQL As String
            Dim trans As SqlClient.SqlTransaction

            ' Acts only on a real change while the shared object is loaded. The whole document is
            ' saved first, and the shipped flag is written only if Save returns True.
            If m_IsShipped <> Value And objShare.IsLoaded Then
                If Save Then
                    On Error GoTo HandleError
                    adoconn = cn.Connection
                    ' A separate short transaction covers just the flag update and is committed
                    ' before the availability recalculation runs on its own connection.
                    trans = cn.BeginTrans("IsShipped", adoconn)
                    bStartedTrans = True
                    m_RecInfo.ModifiedDate = Now()
                    m_RecInfo.ModifiedBy = Nlz(objUser("UserName"), "")
                    sSQL = ""
                    ' Math.Abs stores a VB True of -1 as 1, so the column receives 0 or 1.
                    sSQL = sSQL & " UPDATE tblTransfer SET TfrIsShipped = " & Math.Abs(Value) & ", TfrModifiedBy=" & FixString(m_RecInfo.ModifiedBy) & ", TfrLastModified=" & FixField(m_RecInfo.ModifiedDate, NCFieldType.ncDatetime) & " WHERE TfrID = " & m_DocNo
                    cn.ExecNonQuery(sSQL, adoconn, trans)
                    cn.CommitTrans(trans)
                    bStartedTrans = False
                    cn2 = New SQLHelper
                    ' The recalculation runs after the commit so it sees the new shipped state. An
                    ' empty SQL string means there are no items and nothing runs.
                    sSQL = Me.UpdateItemAvailSQL(Value)
                    If sSQL <> "" Then
                        cn2.ExecNonQuery(sSQL)
                    End If
                    cn2.CloseConnection()
                    cn2 = Nothing
                    ' The cached flag changes only after both database steps have succeeded.
                    m_IsShipped = Value
                End If
            End If


HandleExit:
            cn.CloseConnection()
            Exit Property
HandleError:
            ' Captures the error number, less vbObjectError, and the description first, because
            ' the rollback and close calls below can reset Err.
            If lError = 0 Then
                Description = Err.Description
                lError = Err.Number - vbObjectError
            End If
            ' Rolls back only if the flag update was not yet committed. A failure in the
            ' availability step leaves the committed flag in place.
            If bStartedTrans Then
                cn.RollBack("IsShipped", trans)
                bStartedTrans = False
            End If
            cn.CloseConnection()
            If cn2 IsNot Nothing Then cn2.CloseConnection()

            On Error GoTo 0
            RaiseError(lError, "Transfer:IsShipped", Description)
            GoTo HandleExit
        End Set
    End Property
    ReadOnly Property CustomFieldTable() As String
        Get
            CustomFieldTable = "tblTransfer"
        End Get
    End Property
    Property CustomField(ByVal FieldName As String)
        Get
            ' Custom field values live in colCF, keyed by field name, against the tblTransfer
            ' field definitions.
            CustomField = m_objFlds.GetValue(colCF, FieldName, CustomFieldTable)
        End Get
        Set(ByVal Value)
            Dim bHasChanged As Boolean = m_objFlds.SetValue(colCF, FieldName, CustomFieldTable, Value)
            ' Only a change reported by SetValue marks the document dirty.
            If bHasChanged Then m_HasChanged = True
        End Set
    End Property

    Public Sub Activate()
        ' Re-registers this instance as the session's shared object.
        UpdateHeaderInfo()
    End Sub
    Function Save() As Boolean
        ' Captures the caller's side selection so it can be restored at the end, after the bin/lot
        ' passes have changed it.
        Dim bActive As Boolean = m_ToIsActive
        Dim bHasStartedTrans As Boolean
        Dim adoconn As SqlClient.SqlConnection
        Dim cnSave As New SQLHelper
        Dim p As FillLineItem
        Dim str As String
        Dim currentTrans As SqlClient.SqlTransaction = Nothing
        Try
            ' With nothing changed, Save returns True without touching the database, but the
            ' previous quantities below are still refreshed. If Validate returns False, Save stays
            ' False and the dirty flags are kept.
            If Me.HasChanged = False Then
                Save = True
            ElseIf Me.Validate() = True Then
                bActive = m_ToIsActive
                adoconn = cnSave.Connection
                ' One transaction covers the header, deleted lines, line rows, bin/lot procedures
                ' and sp_RecordTransaction, so any failure rolls all of them back in the Catch.
                currentTrans = adoconn.BeginTransaction
                bHasStartedTrans = True

                ' A new document numbered 0, or one whose number is already taken, gets the next
                ' number inside the transaction. SetNextDocNo then advances the counter past the
                ' number used.
                If m_IsNew Then
                    If m_DocNo = 0 Then
                        Me.m_DocNo = GetNextDocNo(Me.m_TranType, adoconn, currentTrans)
                    Else
                        If Not (IsUniqueDocNo(Me.m_TranType, Me.m_DocNo, , adoconn, currentTrans)) Then
                            Me.m_DocNo = GetNextDocNo(Me.m_TranType, adoconn, currentTrans)
                        End If
                    End If
                    SetNextDocNo(Me.m_TranType, Me.m_DocNo, adoconn, currentTrans)
                Else
                    Nav.LastDocNo = m_DocNo
                    ' Optimistic concurrency check: if the stored last-modified time is later than
                    ' the one loaded into this object, the save aborts and rolls back.
                    If m_RecInfo.ModifiedDate < Nav.LastModified(adoconn, currentTrans) Then
                        Throw New Exception("This record has been updated at the same time by another user. This save has aborted.")
                    End If
                End If
                ' Stamped after the concurrency check, so the check compares against the time from
                ' the earlier load or save.
                m_RecInfo.ModifiedDate = Now()
                m_RecInfo.ModifiedBy = Nlz(objUser("UserName"), "")
                If m_IsNew Then
                    m_RecInfo.CreatedDate = m_RecInfo.ModifiedDate
                    m_RecInfo.CreatedBy = m_RecInfo.ModifiedBy
                    ' The column list and the VALUES list must stay in the same order. Custom
                    ' field values are appended last, matching the TfrCust columns.
                    str = "INSERT INTO [tblTransfer]([TfrID],[TfrDate],[TfrToLocationID],[TfrFromLocationID],[TfrShipMethodID],[TfrShipDocRef],[TfrTotalWeight],[TfrUOMID],[TfrNumOfPackages],[TfrMemo],[TfrPreparedBy] ,[TfrModifiedBy] ,[TfrDateCreated] ,[TfrLastModified] ,[TfrCreatedBy],[TfrIsShipped],[TfrCust1],[TfrCust2],[TfrCust3],[TfrCust4],[TfrCust5])"
                    str = str & "   VALUES(" & m_DocNo & "," & FixField(m_Date, NCFieldType.ncDate) & "," & m_LocationTo & "," & m_LocationFrom & "," & Ztn(m_ShipMethod, True) & "," & FixField(m_ShipDocRef, NCFieldType.ncString) & "," & Ztn(m_Weight, True) & "," & Ztn(m_UOM, True) & "," & Ztn(m_NumOfPackages, True) & "," & FixField(m_Memo, NCFieldType.ncString) & "," & FixField(m_RecInfo.CreatedBy, NCFieldType.ncString) & "," & FixField(m_RecInfo.ModifiedBy, NCFieldType.ncString) & "," & FixField(m_RecInfo.CreatedDate, NCFieldType.ncDatetime) & "," & FixField(m_RecInfo.ModifiedDate, NCFieldType.ncDatetime) & "," & FixField(m_RecInfo.CreatedBy, NCFieldType.ncString) & "," & FixField(m_IsShipped, NCFieldType.ncYesNo)
                    'Start Customfield
                    str = str & "," & objFlds.GetSaveValuesOrFields("tblTransfer", Me, True) & ")"
                    ' End Customfield 
                Else
                    ' An update never rewrites TfrID, TfrDateCreated or TfrCreatedBy.
                    str = "UPDATE [tblTransfer] SET  [TfrDate] = " & FixField(m_Date, NCFieldType.ncDate) & ",[TfrToLocationID] = " & m_LocationTo & ",[TfrFromLocationID] = " & m_LocationFrom & ",[TfrShipMethodID] = " & Ztn(m_ShipMethod, True) & ",[TfrShipDocRef] = " & FixField(m_ShipDocRef, NCFieldType.ncString) & ",[TfrTotalWeight] = " & Ztn(m_Weight, True) & ",[TfrUOMID] = " & Ztn(m_UOM, True) & ",[TfrNumOfPackages] = " & Ztn(m_NumOfPackages, True) & ",[TfrMemo] = " & FixField(m_Memo, NCFieldType.ncString) & ",[TfrPreparedBy] = " & FixField(m_RecInfo.CreatedBy, NCFieldType.ncString) & ",[TfrModifiedBy] = " & FixField(m_RecInfo.ModifiedBy, NCFieldType.ncString) & ",[TfrLastModified] = " & FixField(m_RecInfo.ModifiedDate, NCFieldType.ncDatetime) & ",[TfrIsShipped] = " & FixField(m_IsShipped, NCFieldType.ncYesNo)
                    'Start Customfield
                    str = str & "," & objFlds.GetSaveSQL("tblTransfer", Me, , , True)
                    'End CustomField
                    str = str & "  WHERE [TfrID] = " & m_DocNo
                End If
                Call cnSave.ExecNonQuery(str, adoconn, currentTrans)
                ' Lines removed in the UI are deleted by their database ID, held in Index.
                For Each p In Me.LineItems.DeletedItems
                    str = "DELETE FROM [tblTransferItem] WHERE TfrItemID=" & p.Index
                    Call cnSave.ExecNonQuery(str, adoconn, currentTrans)
                Next p

                If m_IsNew = False Then
                    ' Existing lines have their sequence number zeroed first. Each position is
                    ' then assigned to exactly one row below, so the SeqNo lookup after an insert
                    ' finds only the newly inserted row.
                    str = " UPDATE tblTransferItem SET TfrItemSeqNo = 0 WHERE TfrItemTfrID=" & m_DocNo
                    Call cnSave.ExecNonQuery(str, adoconn, currentTrans)
                End If
                Dim iCount As Integer = Me.LineItems.Count
                Dim bcntr As Integer
                ' Lines are walked from last to first, and the loop counter becomes the stored
                ' sequence number. With 3 lines, positions 3, 2 and 1 are written in that order.
                For bcntr = iCount To 1 Step -1
                    m_ToIsActive = False
                    p = Me.LineItems.colItems(bcntr)
                    ' Index 0 means the line is not in the database yet, so it is inserted and its
                    ' new TfrItemID is read back by document and sequence number.
                    If p.Index = 0 Then
                        str = " INSERT INTO [tblTransferItem] ([TfrItemTfrID] ,[TfrItemItemID] ,[TfrItemSeqNo] ,[TfrItemQuantity] ,[TfrItemDescription]," & objFlds.GetSaveValuesOrFields("tblTransferItem", p, False) & ")"
                        str = str & " VALUES(" & m_DocNo & "," & p.ItemID & "," & bcntr & "," & p.Quantity & "," & FixField(p.Description, NCFieldType.ncString) & "," & objFlds.GetSaveValuesOrFields("tblTransferItem", p, True) & ")"
                    Else
                        str = "UPDATE [tblTransferItem] SET[TfrItemItemID] = " & p.ItemID & ",[TfrItemSeqNo] = " & bcntr & ",[TfrItemQuantity] = " & p.Quantity & ",[TfrItemDescription] =" & FixField(p.Description, NCFieldType.ncString)
                        str = str & "," & objFlds.GetSaveSQL("tblTransferItem", p, , , True)
                        str = str & "  WHERE [TfrItemID] = " & p.Index
                    End If

                    Call cnSave.ExecNonQuery(str, adoconn, currentTrans)
                    If p.Index = 0 Then
                        str = " SELECT TfrItemID FROM tblTransferItem WHERE  TfrItemTfrID = " & Me.m_DocNo & " And TfrItemSeqNo = " & bcntr
                        p.Index = cnSave.ExecScalar(str, adoconn, currentTrans)
                    End If
                    ' Collects the bin and lot procedure calls for this line into one batch, each
                    ' prefixed with ';'.
                    str = ""
                    Dim iStatus As Short
                    ' Two passes: iStatus -1 sets m_ToIsActive to False (source), and iStatus 1
                    ' sets it to True (destination, since 2 converts to True). Quantities are
                    ' multiplied by iStatus, so a bin quantity of 5 is written as -5 at the source
                    ' and +5 at the destination.
                    For iStatus = -1 To 1 Step 2
                        m_ToIsActive = (iStatus + 1)
                        Dim pb As FillBin
                        For Each pb In p.FillBins.DeletedItems
                            str = str & ";exec sp_DeleteItemLot " & m_DocNo & "," & m_TranType & "," & p.ItemID & "," & pb.BinID & "," & iStatus & ",0,0"
                        Next
                        Dim l As Lot
                        For Each pb In p.FillBins
                            For Each l In pb.Lots.DeletedItems
                                str = str & ";exec sp_DeleteItemLotNumbers " & m_DocNo & "," & m_TranType & "," & p.ItemID & "," & pb.BinID & "," & iStatus & ",0,0," & FixField(l.ItemLot.LotSer, NCFieldType.ncString)
                            Next
                            str = str & ";EXEC sp_UpdateItemLot " & m_DocNo & "," & m_TranType & "," & p.ItemID & "," & pb.BinID & "," & iStatus & " ,0,0," & FixField(m_Date, NCFieldType.ncDate) & ",NULL," & pb.Quantity * iStatus
                            ' Set to 1 once the bin's SQL has been queued, as is each lot's Index
                            ' below.
                            pb.Index = 1

                            For Each l In pb.Lots
                                str = str & "; " & l.ItemLot.GetSaveSQL
                                str = str & ";EXEC sp_UpdateItemLotNumbers " & m_DocNo & "," & m_TranType & "," & p.ItemID & "," & pb.BinID & "," & iStatus & ",0,0," & FixValue(l.ItemLot.LotSer, "String", 0) & "," & FixField(l.Comment, NCFieldType.ncString) & "," & l.Quantity * iStatus & "," & FixField(Now(), NCFieldType.ncDatetime) & "," & FixField(Now(), NCFieldType.ncDatetime) & "," & FixField(l.PartOf, NCFieldType.ncString)
                                l.Index = 1
                            Next
                        Next
                    Next
                    If str <> "" Then
                        ' Removes the leading ';' before the batch runs within the same
                        ' transaction.
                        str = Mid(str, 2)
                        Call cnSave.ExecNonQuery(str, adoconn, currentTrans)
                    End If
                Next bcntr
                ' Runs last inside the transaction, after every header, line, bin and lot write.
                cnSave.ExecNonQuery("exec sp_RecordTransaction " & DocNo & "," & TranType, adoconn, currentTrans)
                If bHasStartedTrans Then
                    currentTrans.Commit()
                    bHasStartedTrans = False
                End If
                ' The availability recalculation runs after commit on a separate connection. A
                ' failure here is only written to the event log, and the save still counts as
                ' successful.
                Dim cn2 As New SQLHelper
                Try
                    cn2 = New SQLHelper
                    str = Me.UpdateItemAvailSQL((IsShipped))
                    If str <> "" Then
                        cn2.ExecNonQuery(str)
                    End If
                Catch ex As Exception
                    WriteToEventLog(ex.Message, "aoweb")
                Finally
                    cn2.CloseConnection()
                    cn2 = Nothing
                End Try
                m_IsNew = False
                Save = True
            End If
            Dim i2 As Short
            ' The same two-pass side switch lets each side refresh its previous quantities. This
            ' runs whether or not anything was written.
            For i2 = -1 To 1 Step 2
                m_ToIsActive = (i2 + 1)
                Call LineItems.UpdatePrevQty()
            Next i2
            m_ToIsActive = bActive
            ' Dirty flags are cleared only when the save succeeded.
            If Save Then ResetHasChanged(False)

        Catch ex As Exception
            ' Any exception rolls back an open transaction and is rethrown to the caller.
            If bHasStartedTrans Then
                currentTrans.Rollback()
                bHasStartedTrans = False
            End If
            Throw ex
        Finally
            p = Nothing
            cnSave.CloseConnection()
            adoconn = Nothing
            currentTrans = Nothing
        End Try
        Return Save
    End Function
    Friend Sub Clear()
        ' Resets to a blank new document: today's date, no locations, an empty line collection,
        ' shipped flag 1, and creation stamps for the current user. m_IsLoaded becomes False, so
        ' the location setters ignore input until AddNew sets it again.
        m_Date = Today
        m_ShipMethod = 0
        m_Memo = ""
        m_PreparedBy = ""
        m_LocationFrom = 0
        m_LocationTo = 0
        m_ShipDocRef = ""
        m_Weight = 0
        m_NumOfPackages = 0
        m_UOM = 0
        m_Items = Nothing
        m_Items = New FillLineItems(m_Ticket, m_objPrefs, m_objFlds)
        m_Items.Parent = Me
        m_IsLoaded = False
        m_HasChanged = False
        m_IsNew = True
        m_ToIsActive = False
        m_IsShipped = 1
        m_RecInfo.ModifiedBy = Nlz(objUser("UserName"), "")
        m_RecInfo.CreatedBy = m_RecInfo.ModifiedBy
        m_RecInfo.ModifiedDate = Now()
        m_RecInfo.CreatedDate = Now()
        UpdateHeaderInfo()
        'AvItems
        objAvItems = New AvailableItems(m_Ticket, m_objFlds, m_objPrefs)
    End Sub
    ''' <summary>
    ''' Header and line checks call RaiseError for missing locations, no lines, or a line without an
    ''' item. When negative inventory is not allowed, the source side is checked with direction -1
    ''' against on-hand stock if shipped, or available-to-ship otherwise. If psError comes back
    ''' non-empty, the function returns False. The destination check uses direction +1, and its
    ''' outcome is not examined.
    ''' </summary>
    Friend Function Validate(Optional ByRef pbDoError As Boolean = False, Optional ByRef psError As String = "") As Boolean
        ' Folds any line-item change into the header flag.
        m_HasChanged = Me.HasChanged
        If m_LocationFrom = 0 Then
            RaiseError(526, "Transfer:Validate_Transfer", "Location From cannot be blank.")
        End If
        If m_LocationTo = 0 Then
            RaiseError(526, "Transfer:Validate_Transfer", "Location To cannot be blank.")
        End If
        If Me.LineItems.Count < 1 Then
            RaiseError(534, "Transfer:Validate")
        End If
        Dim p As FillLineItem
        For Each p In LineItems
            p.CompareFromTo()
            If p.ItemID = 0 Then
                RaiseError(526, "Transfer:Validate", "One of more lines do not have an item.")
            End If
        Next
        If CBool(m_objPrefs("AllowNegInv", False)) = False Then
            ' The side flag is switched for each quantity check, then restored on the success
            ' path.
            Dim bToIsActive As Boolean = Me.ToActive
            Me.ToActive = False
            Me.LineItems.VerifyQuantity(Me.LocationFrom, -1, IIf(m_IsShipped <> 0, NC_CheckQtyType.NC_OnHand, NC_CheckQtyType.NC_AvailableToShip), False, True, pbDoError, psError)
            If psError <> Nothing Then
                Validate = False
                Exit Function
            End If
            Me.ToActive = True
            Me.LineItems.VerifyQuantity(Me.LocationTo, 1, IIf(m_IsShipped <> 0, NC_CheckQtyType.NC_OnHand, 0), False, True, False, "")
            Me.ToActive = bToIsActive
        End If
        Return True
    End Function
    Friend Sub UpdateHeaderInfo()
        ' Points both the local shared reference and the session's shared object at this instance,
        ' and keeps the navigator on the transfer type.
        objShare = Nothing
        objShare = Me
        Nav.TranType = m_TranType
        Dim objSess As SessionObjects = App.Sessions.Item(m_Ticket)
        objSess.objShare = Me
    End Sub

    ''' <summary>
    ''' Requires full access on the transfer type. Clear runs before DocNo = 0 so the blank document
    ''' receives a freshly allocated number. The dirty flags are then reset so that number does not
    ''' mark the new document as changed.
    ''' </summary>
    Function AddNew() As Transfer
        If Not objUser.HasPermission(NC_TranType.NC_TranType_Transfer, AccessLevel.FULL) Then
            RaiseError(524, "Transfer:AddNew")
        End If

        Clear()
        DocNo = 0
        m_IsLoaded = True
        m_IsNew = True
        ResetHasChanged(False)
        UpdateHeaderInfo()
        colCF = New Collection
        Return Me
    End Function
    ''' <summary>
    ''' Sets the header and line-item change flags to the same value.
    ''' </summary>
    Friend Sub ResetHasChanged(ByRef bValue As Boolean)
        LineItems.HasChanged = bValue
        m_HasChanged = bValue
    End Sub

    ''' <summary>
    ''' Called from New only after the ticket, preferences and custom fields are stored, because the
    ''' line-item collection is built from them here.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        m_TranType = NC_TranType.NC_TranType_Transfer
        m_Items = New FillLineItems(m_Ticket, m_objPrefs, m_objFlds)
        m_Items.Parent = Me
        Nav = New Scroll
        Nav.TranType = m_TranType
        m_Date = Today
        m_IsNew = True
    End Sub
    Public Sub New(ByVal Ticket As String, ByVal CoPrefs As CompanyPreference, ByVal CustFlds As CustomFields)

        ' An unknown ticket is rejected before any state is set.
        If App.Sessions.Contains(Ticket) = False Then
            Throw New Exception("Session expired.")
        End If
        m_Ticket = Ticket
        Dim objSess As SessionObjects = App.Sessions.Item(TicketField)
        objUser = objSess.objUser
        m_objPrefs = CoPrefs
        m_objFlds = CustFlds
        Class_Initialize_Renamed()

        UpdateHeaderInfo()
    End Sub

    Private Sub Class_Terminate_Renamed()
        m_Items = Nothing
        Nav = Nothing
        m_ToIsActive = False
        colCF = Nothing
    End Sub
    ''' <summary>
    ''' Builds the SQL that recalculates availability for this document's items. An empty item
    ''' string returns "", which callers skip. A string longer than 4000 characters falls back to
    ''' the parameterless procedure: 4001 characters gives "exec sp_RecalcAvail ", while 4000 or
    ''' fewer are passed as a quoted string parameter.
    ''' </summary>
    Friend Function UpdateItemAvailSQL(ByRef iStatus As Short) As String
        Dim sString As String
        sString = GetItemString(Me.LineItems, True)
        If sString <> "" Then
            If sString.Length > 4000 Then
                UpdateItemAvailSQL = "exec sp_RecalcAvail "
            Else
                UpdateItemAvailSQL = "exec sp_RecalcAvailWithParam " & FixField(sString, NCFieldType.ncString)
            End If
        Else
            UpdateItemAvailSQL = ""
        End If

    End Function

End Class
