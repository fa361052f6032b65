' Models one inventory count document: a header (account, class, location, date, memo) plus one
' CountItem per item/bin/lot, with the current quantity on hand and an optional counted NewQty.
' AddNew or Load prepares the object, and changing Location or CntDate rebuilds the lines through
' LoadCurrentQty. Save validates and checks for concurrent edits, then writes the header and line
' rows in one SQL transaction. Finalize_Renamed saves, turns every counted difference into an
' Adjustment and stores its number in m_AdjID, which makes the count read-only until DeFinalize
' deletes that adjustment. The object is published as the session's shared object for its ticket.
Imports System.Data.SqlClient
Public Class Count
  Private Const MODNAME As String = "Count"
  Private m_Account As Integer
  Private m_Date As Date
  Private m_Class As Integer
  Private m_Memo As String
  Private m_CreatedBy As String
  Private m_Location As Integer
  Private m_DocNo As Integer
  ''' <summary>
  ''' Clear sets this to NC_Owned, and Save writes it to CntType; no other code here changes it.
  ''' </summary>
  Private m_QtyType As NCDataTypes.NC_CheckQtyType
  Private m_TranType As NCDataTypes.NC_TranType
  Private m_Items As CountItems
  Private m_QB As NCDataTypes.QBRef
  ''' <summary>
  ''' Kept as a Short: Load assigns a CBool result, which is -1 for True, and Save and the setter
  ''' write Math.Abs, so -1 is stored as 1.
  ''' </summary>
  Private m_NCOnly As Short
  ''' <summary>
  ''' False while Clear or LoadCurrentQty rebuilds the document; the Location and CntDate setters
  ''' only act when it is True, and it is handed to ChangeVal by the other setters.
  ''' </summary>
  Private m_IsLoaded As Boolean
  Private m_HasChanged As Boolean
  ''' <summary>
  ''' Tracks header edits apart from line edits; Save uses it only to decide whether a newer
  ''' LastModified on the database row aborts the save.
  ''' </summary>
  Private m_HeaderChanged As Boolean
  Private m_IsNew As Boolean
  ''' <summary>
  ''' Nonzero once the count has been finalized into an adjustment; it makes ReadOnly_Renamed True
  ''' and makes LoadCurrentQty refuse to run.
  ''' </summary>
  Private m_AdjID As Integer
  Private m_RecInfo As NCDataTypes.RecordInfo
  Private Nav As Scroll

  ''' <summary>
  ''' These three bin fields are filled by Load from the stored procedure, or by GetLocInfo when
  ''' Location changes; Clear does not reset them.
  ''' </summary>
  Private m_DefaultBin As Integer
  Private m_DefaultBinName As String
  Private m_HasBins As Boolean

  Public SuppressNewOnHand As Boolean


  Private mTicket As String, mObjPrefs As CompanyPreference, mObjFlds As CustomFields, mObjUser As User
  ''' <summary>
  ''' Starts as the session's shared object; UpdateHeaderInfo replaces it with this Count and writes
  ''' it back to the session.
  ''' </summary>
  Private mObjShare As Object

  Public ReadOnly Property objUser() As User
    Get
      Return mObjUser
    End Get
  End Property
  Public ReadOnly Property TicketField() As String
    Get
      Return mTicket
    End Get
  End Property
  Public ReadOnly Property objprefs() As CompanyPreference
    Get
      Return mObjPrefs
    End Get
  End Property
  Public ReadOnly Property objflds() As CustomFields
    Get
      Return mObjFlds
    End Get
  End Property


  Public Property Memo() As String
    Get
      Memo = m_Memo
    End Get
    Set(ByVal Value As String)
      ' The header flag is raised on any differing value, separately from the m_HasChanged flag
      ' passed to ChangeVal; Account, CreatedBy and Class_Renamed follow the same pattern.
      If m_Memo <> Value Then m_HeaderChanged = True
      m_Memo = ChangeVal(m_IsLoaded, m_Memo, Value, m_HasChanged, ReadOnly_Renamed, "Memo_Let")
    End Set
  End Property
  Public Property CreatedBy() As String
    Get
      CreatedBy = m_CreatedBy
    End Get
    Set(ByVal Value As String)
      If m_CreatedBy <> Value Then m_HeaderChanged = True
      m_CreatedBy = ChangeVal(m_IsLoaded, m_CreatedBy, Value, m_HasChanged, ReadOnly_Renamed, "CreatedBy_Let")
    End Set
  End Property
  Public ReadOnly Property DefaultBin() As Integer
    Get
      Return m_DefaultBin
    End Get
  End Property
  Public ReadOnly Property HasBins() As Boolean
    Get
      Return m_HasBins
    End Get
  End Property
  Public ReadOnly Property DefaultBinName() As String
    Get
      Return m_DefaultBinName
    End Get
  End Property
  Public Property NCOnly() As Short
    Get
      NCOnly = m_NCOnly
    End Get
    Set(ByVal Value As Short)
      ' Compares truthiness only, so setting 1 while the stored value is -1 exits here without
      ' checking preferences or marking a change.
      If (Value <> 0) = (m_NCOnly <> 0) Then Exit Property
      ' The NCOnly preference decides: Disable forbids switching the flag on, Force forbids
      ' switching it off, and any other setting accepts either value.
      If objprefs("NCOnly", NCDataTypes.EnableFeature.Enable) = NCDataTypes.EnableFeature.Disable And (Value <> 0) Then
        RaiseError(549, "Count:NCOnly", "The current company preference does not allow 'NC Only' transactions to be created.")
      ElseIf objprefs("NCOnly", NCDataTypes.EnableFeature.Enable) = NCDataTypes.EnableFeature.Force _
          And Not (Value <> 0) Then
        RaiseError(549, "Count:NCOnly", "The current company preference does not allow non 'NC Only' transactions to be created.")
      Else
        m_HeaderChanged = True
        m_NCOnly = ChangeVal(m_IsLoaded, m_NCOnly, Math.Abs(Value), m_HasChanged, ReadOnly_Renamed, "NCOnly_Let")
      End If
    End Set
  End Property
  Public Property DocNo() As Integer
    Get
      DocNo = m_DocNo
    End Get
    Set(ByVal Value As Integer)
      ' Zero means allocate the next number; that path assigns directly, bypassing ChangeVal and
      ' the header flag.
      If Value = 0 Then
        m_DocNo = cDAL.GetNextDocNo(m_TranType, Nothing, Nothing)
      ElseIf IsUniqueDocNo(m_TranType, Value, False, Nothing, Nothing) Then
        m_HeaderChanged = True
        m_DocNo = ChangeVal(m_IsLoaded, m_DocNo, Value, m_HasChanged, ReadOnly_Renamed, "DocNo_Let")
      Else
        RaiseError(537, "CountDocNo_Let", "")
      End If
      ' Keeps the navigator's current document number in step with whichever number was assigned.
      Nav.LastDocNo = m_DocNo
    End Set
  End Property
  Public Property Account() As Integer
    Get
      Account = m_Account
    End Get
    Set(ByVal Value As Integer)
      If m_Account <> Value Then m_HeaderChanged = True
      m_Account = ChangeVal(m_IsLoaded, m_Account, Value, m_HasChanged, ReadOnly_Renamed, "Account_Let")
    End Set
  End Property
  Public Property Location() As Integer
    Get
      Location = m_Location
    End Get
    Set(ByVal Value As Integer)
      ' Acts only on a real change after loading; while m_IsLoaded is False the assignment has no
      ' effect at all, so Load writes m_Location directly.
      If (Me.Location <> Value) And m_IsLoaded = True Then
        If ReadOnly_Renamed Then RaiseError(527, "Count:Location_Let", "")
        If Not IsNew Then
          RaiseError(527, "Count:Location_Let", "Location cannot be changed once the count is saved.")
        End If
        ' Refuses the location if another count there has no adjustment yet, reporting that
        ' count's number.
        Dim RetVal As Integer = GetAcitiveCount(Value)
        If RetVal <> 0 Then
          RaiseError(527, "Count:Location_Let", "The location you selected already has an open count #" & RetVal)
        End If
        ' Lines are rebuilt for the new location and the current count date before m_Location
        ' changes; if LoadCurrentQty throws, the old location is kept.
        LoadCurrentQty(Value, CntDate)
        m_Location = Value
        GetLocInfo(Value, m_HasBins, m_DefaultBin, m_DefaultBinName)
        m_HeaderChanged = True
        m_HasChanged = True
      End If
    End Set
  End Property
  Public Property IsLoaded() As Boolean
    Get
      IsLoaded = m_IsLoaded
    End Get
    Set(ByVal Value As Boolean)
      m_IsLoaded = Value
    End Set
  End Property
  Public ReadOnly Property LineItems() As CountItems
    Get
      LineItems = m_Items
    End Get
  End Property
  Public Property CntDate() As Date
    Get
      CntDate = m_Date
    End Get
    Set(ByVal Value As Date)
      ' Same rules as Location: only after loading, only for unsaved counts, and the lines are
      ' reloaded for the new date before it is stored.
      If (m_Date <> Value) And m_IsLoaded = True Then
        If ReadOnly_Renamed Then RaiseError(527, "Count:CntDate_Let", "")
        If Not IsNew Then
          RaiseError(527, "Count:CntDate_Let", "Count date cannot be changed once the count is saved.")
        End If
        LoadCurrentQty(Me.Location, Value)
        m_Date = Value
        m_HeaderChanged = True
        m_HasChanged = True
      End If
    End Set
  End Property
  Public ReadOnly Property AdjID() As Integer
    Get
      Return m_AdjID
    End Get
  End Property
  Public ReadOnly Property ReadOnly_Renamed() As Boolean
    Get
      ' True when the count is finalized, or when the user lacks FULL permission on items.
      Return (m_AdjID <> 0) Or _
      (Not (objUser.HasPermission(NCDataTypes.NC_TranType.NC_TranType_Item, NCDataTypes.AccessLevel.FULL)))
    End Get
  End Property
  Public Sub Activate()
    UpdateHeaderInfo()
  End Sub
  Public ReadOnly Property ToActive() As Boolean
    Get
      Return False
    End Get
  End Property
  Public ReadOnly Property ItemsCount() As Short
    Get
      Return m_Items.Count
    End Get
  End Property
  Public Property Class_Renamed() As Integer
    Get
      Class_Renamed = m_Class
    End Get
    Set(ByVal Value As Integer)
      If m_Class <> Value Then m_HeaderChanged = True
      m_Class = ChangeVal(m_IsLoaded, m_Class, Value, m_HasChanged, ReadOnly_Renamed, "Class_Let")
    End Set
  End Property
  Public Property HasChanged() As Boolean
    Get
      Dim bValue As Boolean
      ' The document counts as changed when either the header flag or the line collection's flag
      ' is set.
      If (m_HasChanged Or LineItems.HasChanged) Then bValue = True
      HasChanged = bValue
    End Get
    Set(ByVal Value As Boolean)
      ' Setting True marks only the header; setting False clears the flags on every line, the
      ' collection and the header through ResetHasChanged.
      If Value Then m_HasChanged = Value Else ResetHasChanged(Value)
    End Set
  End Property
  Public ReadOnly Property IsNew() As Boolean
    Get
      IsNew = m_IsNew
    End Get
  End Property
  Public ReadOnly Property TranType() As NCDataTypes.NC_TranType
    Get
      Return NCDataTypes.NC_TranType.NC_TranType_Count
    End Get
  End Property
  Public ReadOnly Property RecordInfo() As NCDataTypes.RecordInfo
    Get
      Return m_RecInfo
    End Get
  End Property
  ''' <summary>
  ''' Resets the header to a blank new count dated today, with a fresh line collection owned by this
  ''' object and record info stamped with the current user; m_DocNo and m_NCOnly keep their previous
  ''' values.
  ''' </summary>
  Friend Sub Clear()
    m_Account = Nothing
    m_Date = Today
    m_Class = Nothing
    m_Memo = ""
    m_CreatedBy = ""
    m_QtyType = NCDataTypes.NC_CheckQtyType.NC_Owned
    m_Location = Nothing
    m_Items = Nothing
    m_Items = New CountItems(TicketField)
    m_Items.Parent = Me
    m_IsLoaded = False
    m_HasChanged = False
    m_HeaderChanged = False
    m_AdjID = Nothing
    m_IsNew = True
    m_RecInfo.ModifiedBy = Nlz(objUser("UserName"), "")
    m_RecInfo.CreatedBy = m_RecInfo.ModifiedBy
    m_RecInfo.ModifiedDate = Now
    m_RecInfo.CreatedDate = Now
    Call UpdateHeaderInfo()
  End Sub
  ''' <summary>
  ''' m_IsLoaded is set last, so the Location and CntDate setters only start rebuilding lines once
  ''' the blank document is ready; DocNo = 0 takes the next document number.
  ''' </summary>
  Public Function AddNew() As Count
    If Not (objUser.HasPermission(NCDataTypes.NC_TranType.NC_TranType_Item, NCDataTypes.AccessLevel.FULL)) Then RaiseError(524, "Count:AddNew", "")
    Clear()
    DocNo = 0
    m_IsNew = True
    ResetHasChanged(False)
    UpdateHeaderInfo()
    m_IsLoaded = True
    Return Me
  End Function
  ''' <summary>
  ''' Returns True or raises: each failed rule raises, and CheckLastestModDates either returns True
  ''' or throws.
  ''' </summary>
  Friend Function Validate() As Boolean
    If LineItems.Count < 1 Then RaiseError(534, "Count:Validate", "")
    ' Folds line-level changes into the header flag before the checks run.
    m_HasChanged = HasChanged
    If Account = Nothing Then RaiseError(526, "Count:Validate_Adjustment", "Account cannot be blank.")
    If Me.Location = Nothing Then RaiseError(526, "Count:Validate_Adjustment", "Location cannot be blank.")
    If ReadOnly_Renamed Then RaiseError(527, "Count:Save", "")
    If Not objUser.HasPermission(NCDataTypes.NC_TranType.NC_TranType_Item, NCDataTypes.AccessLevel.FULL) Then
      RaiseError(524, "Count:AddNew", "")
    End If

    If CheckLastestModDates() Then Return True
  End Function
  ''' <summary>
  ''' Detects lines that another user saved after this copy was loaded; new counts have nothing
  ''' stored yet, so they pass at once.
  ''' </summary>
  Public Function CheckLastestModDates() As Boolean
    Dim oSQLHelper As SQLHelper = Nothing
    Dim dr As DataRow, ds As DataSet, objLine As CountItem
    Dim m_SQL As String, sMsg As String = ""
    Try
      If IsNew Then Return True
      oSQLHelper = New SQLHelper
      ' The inner joins only return stored lines whose item and bin still exist, and the key built
      ' below matches the item-bin-lot format that LineItems uses.
      m_SQL = " SELECT tblCountItem.CntIItemID, tblCountItem.CntIBinID, tblCountItem.CntILotSer, tblCountItem.CntModifiedDate, " & _
      "ItemInventory.FullName, tblBin.BinName,   tblCountItem.CntINewQty,tblCountItem.CntICurrentQty " & _
      "      FROM         tblCountItem INNER JOIN ItemInventory ON tblCountItem.CntIItemID = ItemInventory.NCItemInventoryID " & _
      "INNER JOIN  tblBin ON tblCountItem.CntIBinID = tblBin.BinID " & _
      "     Where CntICntID =" & DocNo
      ds = oSQLHelper.GetDataSet(m_SQL, Nothing, Nothing, Nothing, True)
      If DsTableHasRows(ds, 0) Then
        With ds.Tables(0)
          For Each dr In .Rows
            If LineItems.Exists(dr("CntIItemID") & "-" & dr("CntIBinID") & "-" & dr("CntILotSer")) Then
              objLine = LineItems.Item(dr("CntIItemID") & "-" & dr("CntIBinID") & "-" & dr("CntILotSer"))
              ' A conflict needs both an unsaved local edit (NewQty differs from OriginalQty) and
              ' an older local ModifiedDate than the stored row.
              If objLine.NewQty <> objLine.OriginalQty And objLine.ModifiedDate < dr("CntModifiedDate") Then
                ' The stored value replaces the local edit before the message is built, so for
                ' example a local 5 over a stored 7 reads "From: 5 To: 7". The line then holds 7
                ' and is marked unchanged.
                objLine.OriginalQty = dr("CntINewQty")
                sMsg = sMsg & "Item: " & dr("FullName") & " Bin: " & dr("BinName") & IIf(objLine.LotSer = "", "", " Lot: " & objLine.LotSer) & " From: " & _
                       IIf(IsDBNull(objLine.NewQty) Or IsNothing(objLine.NewQty), "Not counted", objLine.NewQty) & " To: " & IIf(IsDBNull(objLine.OriginalQty) Or IsNothing(objLine.OriginalQty), "Not counted", objLine.OriginalQty) & vbCrLf
                objLine.NewQty = objLine.OriginalQty
                objLine.HasChanged = False
              End If
            End If
          Next
        End With
      End If
      ' Every conflict is reconciled before the single exception is thrown, so the caller sees the
      ' full list, and a later Save writes the stored values back as they are.
      If sMsg = "" Then
        Return True
      Else
        Throw New Exception(" The count for the following items have been modified by another user after you have started editing the count:" & vbCrLf & sMsg & " - Count:CheckLatestModDate")
      End If
    Catch ex As Exception
      Throw ex
    Finally
      If Not oSQLHelper Is Nothing Then oSQLHelper.CloseConnection()
      ds = Nothing
      objLine = Nothing
    End Try
  End Function
  ''' <summary>
  ''' sp_LoadCount returns the header columns repeated on every line row, so the header comes from
  ''' row 0 and every row, row 0 included, becomes a line. If table 0 is empty, Rows(0) throws.
  ''' </summary>
  Public Function Load(ByRef NewDocNo As Integer) As Count
    Dim oSQLHelper As SQLHelper = Nothing
    Dim dr As DataRow
    Dim ds As DataSet
    Dim objCounItem As CountItem
    Dim strSQL As String
    Try
      Call Clear()
      oSQLHelper = New SQLHelper
      strSQL = "exec sp_LoadCount " & NewDocNo
      ds = oSQLHelper.GetDataSet(strSQL, Nothing, Nothing, Nothing, True)
      dr = ds.Tables(0).Rows(0)
      m_DocNo = NewDocNo
      m_Location = CInt(dr("LocID"))
      m_Account = CInt(dr("AccountID"))
      m_Class = Nlz(dr("ClassId"), 0)
      m_DefaultBin = CInt(dr("DefaultBin"))
      m_DefaultBinName = CStr(dr("DefaultBinName"))
      m_RecInfo.ModifiedDate = Nlz(dr("CntLastModified"), Now)
      m_RecInfo.CreatedDate = Nlz(dr("CntDateCreated"), Now)
      m_RecInfo.ModifiedBy = Nlz(dr("CntModifiedBy"), "N/A")
      m_RecInfo.CreatedBy = Nlz(dr("CntCreatedBy"), "N/A")
      m_Date = CDate(dr("CntDate"))
      ' CBool into a Short gives -1 for True, which the NCOnly setter and Save both treat as set.
      m_NCOnly = CBool(dr("CntNCOnly"))
      m_Memo = Nlz(dr("CntMemo"), "")
      m_CreatedBy = Nlz(dr("CntBy"), "")
      With ds.Tables(0)
        For Each dr In .Rows
          With LineItems.AddLine(dr("ItemID"), dr("BinID"), Nlz(dr("LotSer"), ""))
            .Index = dr("CIID")
            .Quantity = Nlz(dr("CurrentQty"), 0)
            .NewQty = Nlz(dr("NewQty"), Nothing)
            ' OriginalQty is the baseline that Save and CheckLastestModDates compare NewQty
            ' against to find edited lines.
            .OriginalQty = .NewQty
            .UOM = dr("NCUnitOfMeasureID")
            .Description = Nlz(dr("SalesDesc"), "")
            .ModifiedDate = Nlz(dr("CntModifiedDate"), Date.Today)
            .IsSerialized = CBool(dr("HasLotSer"))
            .NameNumber = Nlz(dr("FullName"), "")
            .Bin = Nlz(dr("BinName"), "")
          End With
        Next
      End With
      ' The first cell of table 1 is the linked adjustment number, and table 2 counts bins; the
      ' location has bins only when there are two or more.
      If DsTableHasRows(ds, 1) Then m_AdjID = ds.Tables(1).Rows(0).Item(0)
      If DsTableHasRows(ds, 2) Then m_HasBins = (ds.Tables(2).Rows(0).Item(0) > 1)
      m_IsLoaded = True
      m_IsNew = False
      UpdateHeaderInfo()
      ' Lines added during loading are cleared of their change flags, so a freshly loaded count
      ' reports no changes.
      ResetHasChanged(False)
      Return Me
    Catch ex As Exception
      Throw ex
    Finally
      If Not oSQLHelper Is Nothing Then oSQLHelper.CloseConnection()
      ds = Nothing
      objCounItem = Nothing
    End Try
  End Function
  ''' <summary>
  ''' Saves first, then rebuilds the lines from current stock, copying counted quantities from the
  ''' removed lines onto rebuilt lines with the same KeyString; it returns True even when Save
  ''' returns False.
  ''' </summary>
  Public Function ReloadCurrentQty(ByRef LocID As Integer, ByRef dt As Date)
    If Save() Then
      LoadCurrentQty(LocID, dt)
      Dim i As Integer, ItemCount As CountItem, objItems As CountItem
      For i = 1 To LineItems.DeletedItems.Count
        ItemCount = LineItems.DeletedItems.Item(i)
        If LineItems.Exists(ItemCount.KeyString) Then
          objItems = LineItems.Item(ItemCount.KeyString)
          If Not IsNothing(ItemCount.NewQty) Then
            objItems.NewQty = ItemCount.NewQty
          End If
          If Not IsNothing(ItemCount.OriginalQty) Then
            objItems.OriginalQty = objItems.NewQty
          End If
        End If
      Next
    End If
    Return True
  End Function
  ''' <summary>
  ''' Replaces every line with current on-hand quantities for LocID as of dt. The location must be
  ''' set, and the count must not be finalized.
  ''' </summary>
  Public Function LoadCurrentQty(ByRef LocID As Integer, ByRef dt As Date) As Boolean
    Dim oSQLHelper As SQLHelper = Nothing
    Dim dr As DataRow, ds As DataSet, objLot As CountItem
    Dim m_SQL As String
    Try
      If LocID = Nothing Then RaiseError(526, "Count:LoadCurrentQty", "Location must be selected before.")
      If m_AdjID <> 0 Then RaiseError(527, "Count:LoadCurrentQty", "This count has already been finalized.")
      m_IsLoaded = False
      ' If DeleteAll returns False, the method returns False without querying anything; an empty
      ' result set leaves the count with no lines.
      If LineItems.DeleteAll() Then
        oSQLHelper = New SQLHelper
        m_SQL = "exec sp_getitemcount " & CStr(LocID) & "," & FixField(dt, NCDataTypes.NCFieldType.ncDate)
        ds = oSQLHelper.GetDataSet(m_SQL, Nothing, Nothing, Nothing, True)
        If Not DsTableHasRows(ds, 0) Then

        Else
          For Each dr In ds.Tables(0).Rows
            With LineItems.AddLine(dr("ItemID"), dr("BinID"), Nlz(dr("LotSer"), ""))
              .Quantity = CDbl(dr("Quantity"))
              .UOM = CInt(dr("NCUnitOfMeasureID"))
              .Description = Nlz(dr("SalesDesc"), "")
              .IsSerialized = CBool(dr("HasLotSer"))
              .NameNumber = Nlz(dr("FullName"), "")
              .Bin = Nlz(dr("BinName"), "")
            End With
          Next
        End If
        m_IsLoaded = True
        UpdateHeaderInfo()
        ' Every rebuilt line is marked changed, and each has Index 0, so the next Save inserts all
        ' of them.
        ResetHasChanged(True)
        Return True
      Else
        Return False
      End If
    Catch ex As Exception
      LoadCurrentQty = False
      Throw ex
    Finally
      If Not oSQLHelper Is Nothing Then oSQLHelper.CloseConnection()
      ds = Nothing
      objLot = Nothing
    End Try

  End Function
  ''' <summary>
  ''' Called from the constructor after the session objects are set, because CountItems needs the
  ''' ticket.
  ''' </summary>
  Private Sub Class_Initialize_Renamed()
    m_Items = New CountItems(TicketField)
    m_Items.Parent = Me
    Nav = New Scroll
    m_TranType = NCDataTypes.NC_TranType.NC_TranType_Count
    Nav.TranType = m_TranType
  End Sub
  Public Function GetItemString(ByRef f As CountItems) As String
    Dim ReturnString As String = ""
    Dim x As CountItem
    For Each x In f
      ReturnString = ReturnString & "," & x.ItemID
    Next
    ' Drops the leading comma; an empty collection gives an empty string.
    Return Mid(ReturnString, 2)
  End Function
  ''' <summary>
  ''' Sets one change flag across every line, the collection and the header; m_HeaderChanged is left
  ''' as it is.
  ''' </summary>
  Friend Sub ResetHasChanged(ByRef bValue As Boolean)
    Dim lineitem As CountItem
    For Each lineitem In LineItems
      lineitem.HasChanged = bValue
    Next
    LineItems.HasChanged = bValue
    m_HasChanged = bValue
  End Sub
  ''' <summary>
  ''' Publishes this object as the shared object of the session named by the ticket.
  ''' </summary>
  Friend Sub UpdateHeaderInfo()
    mObjShare = Nothing
    mObjShare = Me
    Dim objTemp As SessionObjects
    objTemp = App.Sessions(TicketField)
    objTemp.objShare = mObjShare
    Nav.TranType = m_TranType
  End Sub
  Public Sub ClearCount(ByRef KeyStr As Object)
    Dim objLine As CountItem
    objLine = LineItems.Item(KeyStr)
    objLine.ClearNewQty()
    If Not objLine Is Nothing Then objLine = Nothing
  End Sub
  ''' <summary>
  ''' Passing hTable switches line saving to SaveNewQty, which updates only the CIID-to-quantity
  ''' pairs given instead of walking the lines.
  ''' </summary>
  Public Function Save(Optional ByVal hTable As Hashtable = Nothing) As Boolean
    Dim strSQL As String, strIDs As String = ""
    Dim m_Rows As DataRow, oRow As CountItem
    Dim iCntILast As Integer, m_Dataset As New DataSet, bStartedNewTrx As Boolean, bOriginal As NCDataTypes.RecordInfo
    Dim oSQLHelper As SQLHelper = Nothing, m_Conn As SqlConnection = Nothing
    Dim m_Trans As SqlTransaction = Nothing, ds As DataSet
    Dim oDA As SqlDataAdapter
    Try
      ' Nothing changed means success without touching the database.
      If Not HasChanged Then Return True
      ' Validate raises on any failure, so only the success path continues.
      If Validate() Then
        oSQLHelper = New SQLHelper
        m_Conn = oSQLHelper.Connection
        ' bStartedNewTrx stays True until commit, telling the Catch block that a rollback is still
        ' possible.
        m_Trans = m_Conn.BeginTransaction
        bStartedNewTrx = True

        ' Snapshot used to restore the record info if the save fails after it has been stamped.
        bOriginal = m_RecInfo

        If m_IsNew Then
          ' Inside the transaction, a chosen number is kept only if still unique; otherwise the
          ' next free number is used, and SetNextDocNo records the number taken.
          If m_DocNo = 0 Then
            m_DocNo = cDAL.GetNextDocNo(m_TranType, m_Conn, m_Trans)
          ElseIf IsUniqueDocNo(m_TranType, m_DocNo, False, m_Conn, m_Trans) = False Then
            m_DocNo = cDAL.GetNextDocNo(m_TranType, m_Conn, m_Trans)
          End If
          SetNextDocNo(m_TranType, m_DocNo, m_Conn, m_Trans)
        Else

          Nav.LastDocNo = m_DocNo
          ' Existing counts abort only when the header was edited and the stored row is newer;
          ' line-only edits are guarded by CheckLastestModDates.
          If m_RecInfo.ModifiedDate < Nav.LastModified(m_Conn, m_Trans) And m_HeaderChanged Then
            Throw New Exception("This record is being modified by another user. Save aborted - Count:Save")
          End If
        End If

        strSQL = " SELECT * FROM tblCount WHERE CntID = " & m_DocNo
        oDA = oSQLHelper.Execute_Command_Adapter(strSQL, m_Conn, m_Trans)
        oDA.Fill(m_Dataset)

        ' A new count gets an empty row appended to the filled table; an existing count whose row
        ' is missing ends in the exception below.
        If m_IsNew Then
          m_Rows = m_Dataset.Tables(0).NewRow
          m_Dataset.Tables(0).Rows.Add(m_Rows)
        End If

        If Not DsTableHasRows(m_Dataset, 0) Then
          Throw New Exception("No records to save. - Count:Save")
        Else

          m_Rows = m_Dataset.Tables(0).Rows(0)
          m_Rows("CntID") = m_DocNo
          m_Rows("CntAccountID") = Account
          m_Rows("CntClassID") = Ztn(Class_Renamed, False, Nothing)
          m_Rows("CntLocID") = Me.Location
          m_Rows("CntDate") = m_Date
          m_Rows("CntType") = m_QtyType
          m_Rows("CntMemo") = Ztn(m_Memo, False, Nothing)
          m_Rows("CntNCOnly") = Math.Abs(m_NCOnly)
          m_Rows("CntBy") = Ztn(m_CreatedBy, False, Nothing)

          m_RecInfo.ModifiedDate = Now
          m_RecInfo.ModifiedBy = Nlz(objUser("UserName"), "")
          m_Rows("CntModifiedBy") = m_RecInfo.ModifiedBy
          m_Rows("CntLastModified") = m_RecInfo.ModifiedDate
          If m_IsNew Then
            m_RecInfo.CreatedDate = m_RecInfo.ModifiedDate
            m_RecInfo.CreatedBy = m_RecInfo.ModifiedBy
            m_Rows("CntDateCreated") = m_RecInfo.CreatedDate
            m_Rows("CntCreatedBy") = m_RecInfo.CreatedBy
          End If
          ' The header row is written through the adapter inside the same transaction.
          oSQLHelper.Update_Adapter(oDA, m_Dataset.Tables(0), Nothing, Nothing)

          ' Lines removed from the collection are deleted by their CIID.
          For Each oRow In LineItems.DeletedItems
            strIDs = strIDs & "," & oRow.Index
          Next

          If strIDs <> "" Then
            strIDs = Mid(strIDs, 2)
            strSQL = " delete from tblCountItem where CIID IN (" & strIDs & ")"
            oSQLHelper.ExecNonQuery(strSQL, m_Conn, m_Trans, Nothing)
          End If
          ' strIDs is reused to collect lines that were flagged but are unchanged in value, so the
          ' read-back below can skip them.
          strIDs = ""
          If Not hTable Is Nothing Then
            SaveNewQty(hTable, m_Conn, m_Trans)
          Else
            ' For each flagged line, Index 0 means not yet stored and is inserted; a stored line
            ' is updated when a quantity was newly entered or differs from OriginalQty. A missing
            ' NewQty is written as NULL.
            For Each oRow In LineItems
              If Not oRow.HasChanged Then
              Else
                oRow.ModifiedDate = Now
                If oRow.Index = 0 Then
                  iCntILast = 1
                  strSQL = " INSERT INTO tblCountItem (CntICntID, CntIItemID, CntIBinID, CntILotSer, CntICurrentQty, CntINewQty, CntModifiedDate) " & _
                     " VALUES " & _
                    "    (" & CStr(DocNo) & "," & oRow.ItemID & "," & oRow.BinID & "," & IIf(oRow.LotSer = "", "''", FixField(oRow.LotSer, NCDataTypes.NCFieldType.ncString)) & "," & oRow.CurrentQty & "," & IIf((IsDBNull(oRow.NewQty) Or IsNothing(oRow.NewQty)), "NULL", oRow.NewQty) & "," & FixField(oRow.ModifiedDate, NCDataTypes.NCFieldType.ncDatetime) & ") "
                  oSQLHelper.ExecNonQuery(strSQL, m_Conn, m_Trans, Nothing)
                ElseIf (IsNothing(oRow.OriginalQty) And Not (IsNothing(oRow.NewQty))) Or oRow.NewQty <> oRow.OriginalQty Then
                  iCntILast = 1
                  strSQL = " UPDATE    tblCountItem " & _
                   " SET     CntINewQty =" & IIf((IsDBNull(oRow.NewQty) Or IsNothing(oRow.NewQty)), "NULL", oRow.NewQty) & "," & _
                   " CntModifiedDate =" & FixField(oRow.ModifiedDate, NCDataTypes.NCFieldType.ncDatetime) & " Where CIID = " & oRow.Index
                  oSQLHelper.ExecNonQuery(strSQL, m_Conn, m_Trans, Nothing)
                Else
                  strIDs = strIDs & "," & oRow.Index
                End If
              End If
            Next
          End If
        End If
        If bStartedNewTrx Then
          m_Trans.Commit()
          bStartedNewTrx = False
          bOriginal = m_RecInfo
        End If
        m_Dataset = Nothing

        ' iCntILast stays 0 on the hTable path and when no row was inserted or updated, so no
        ' read-back happens then.
        If iCntILast <> 0 Then
          'only to update the index number for newly added items
          strSQL = " select * from tblCountItem where CntICntID =" & m_DocNo
          If strIDs <> "" Then
            strIDs = Mid(strIDs, 2)
            strSQL = strSQL & " and CIID NOT IN (" & strIDs & ")"
          End If
          ds = oSQLHelper.GetDataSet(strSQL, m_Conn, m_Trans, Nothing, True)
          For Each m_Rows In ds.Tables(0).Rows
            ' Matches stored rows back to lines by item-bin-lot key, assigns the new CIID to
            ' inserted lines and resets each line's OriginalQty baseline.
            oRow = LineItems.Item(m_Rows("CntIItemID") & "-" & m_Rows("CntIBinID") & "-" & Nlz(m_Rows("CntILotSer"), ""))
            If oRow.Index = 0 Then oRow.Index = m_Rows("CIID")
            oRow.OriginalQty = oRow.NewQty
          Next
        End If
        Save = True
        m_IsNew = False
        ' Setting False clears every line, collection and header change flag through
        ' ResetHasChanged.
        HasChanged = False
        m_HeaderChanged = False
      End If
    Catch ex As Exception
      ' bOriginal restores the record info stamped above; after commit it equals the new stamp, so
      ' nothing is undone.
      If Not IsNothing(m_Trans) Then m_RecInfo = bOriginal
      ' Rollback happens only before commit; an error during the read-back leaves the committed
      ' save in place but is still rethrown.
      If bStartedNewTrx Then ' control variable to see if trans has not been committed yet
        m_Trans.Rollback() 'since the trans has not been committed yet, rolling back the save action.
        bStartedNewTrx = False
      End If
      Throw ex
    Finally
      oRow = Nothing
      m_Dataset = Nothing
      ds = Nothing
      If Not oSQLHelper Is Nothing Then oSQLHelper.CloseConnection()
    End Try
  End Function
  ''' <summary>
  ''' The result is True whenever the method returns normally, including when Save returns False,
  ''' because the Finally block assigns it.
  ''' </summary>
  Public Function Finalize_Renamed() As Boolean
    Dim oSQLHelper As New SQLHelper
    Dim m_BankDeposit As CountItem, m_SQL As String
    Try
      If Save() Then
        If m_AdjID <> 0 Then Throw New Exception("Count is already finalized.")
        ' ItemAdjustment sets m_AdjID, and the adjustment is then linked back to this count by an
        ' update that runs outside Save's transaction.
        If ItemAdjustment() Then
          m_SQL = "Update tblAdj set AdjCntID =" & DocNo & " where AdjID=" & m_AdjID
          oSQLHelper.ExecNonQuery(m_SQL)
        End If

      End If
    Catch ex As Exception
      Throw ex
    Finally
      m_BankDeposit = Nothing
      If oSQLHelper IsNot Nothing Then oSQLHelper.CloseConnection()
      Finalize_Renamed = True
    End Try
  End Function
  ''' <summary>
  ''' Builds one Adjustment that mirrors the header, holding one line per item and one bin entry per
  ''' bin, and a lot per lot for serialized items. Each entry is NewQty minus CurrentQty, so current
  ''' 10 and counted 7 gives -3.
  ''' </summary>
  Private Function ItemAdjustment() As Boolean
    Dim objAdjustment As Adjustment
    Dim objBin As FillBin
    Dim objLine As FillLineItem
    Dim objLot As Lot
    Dim objCountItem As CountItem

    If Not (objUser.HasPermission(NCDataTypes.NC_TranType.NC_TranType_Item, NCDataTypes.AccessLevel.View)) Then
      Throw New Exception("User Access Violation. - Count:AdjustmentAdd")
    End If
    objAdjustment = New Adjustment(TicketField, objprefs, objflds)
    objAdjustment = objAdjustment.AddNew()
    objAdjustment.SuppressNewOnHand = True
    objAdjustment.IsLoaded = True
    objAdjustment.Location = Me.Location
    objAdjustment.Account = Account
    objAdjustment.AdjDate = CntDate
    objAdjustment.NCOnly = NCOnly
    For Each objCountItem In LineItems
      ' Uncounted lines and lines that match stock are skipped.
      If Not (IsDBNull(objCountItem.NewQty) Or IsNothing(objCountItem.NewQty)) Then
        If objCountItem.DiffQty <> 0 Then
          If objAdjustment.LineItems.Exists(objCountItem.ItemID) Then
            objLine = objAdjustment.LineItems.Item(objCountItem.ItemID)
          Else
            objLine = objAdjustment.LineItems.AddLine(objCountItem.ItemID, "", 0, 0, 0, 0, False, 0)
          End If
          If objLine.FillBins.Exists(objCountItem.BinID) Then
            objBin = objLine.FillBins.Item(objCountItem.BinID)
          Else
            objBin = objLine.FillBins.Add(objCountItem.BinID)
          End If
          If Not objLine.IsSerialized Then
            objBin.Quantity = -objCountItem.CurrentQty + objCountItem.NewQty
          Else
            objLot = objBin.Lots.AddLot(objCountItem.LotSer, "", Nothing, 0, "", "", "", "", "", "", True, False, Nothing, Nothing)
            objLot.Quantity = -objCountItem.CurrentQty + objCountItem.NewQty
          End If
        End If
      End If
    Next
    ' The adjustment is saved only if it has lines; with no differences, m_AdjID stays 0 and the
    ' method still returns True.
    If objAdjustment.LineItems.Count > 0 Then
      Dim RetVal As Boolean = objAdjustment.Save()
      If Not RetVal Then Return False
      m_AdjID = objAdjustment.DocNo
    End If
    ItemAdjustment = True
    If Not objAdjustment Is Nothing Then objAdjustment = Nothing
    objLine = Nothing
    objBin = Nothing
    objLot = Nothing
    objCountItem = Nothing
  End Function
  ''' <summary>
  ''' Deletes the linked adjustment; only if its first result message reports completion is m_AdjID
  ''' cleared, which makes the count editable again. Otherwise error 554 is raised with that
  ''' message's description.
  ''' </summary>
  Public Function DeFinalize() As Boolean
    Dim retval As ResponseMessage, temp As Object
    If m_AdjID = 0 Then RaiseError(527, Err.Source, "Count is not finalized.")
    temp = New Object(0) {}
    temp(0) = m_AdjID
    retval = DeleteTrans(NCDataTypes.NC_TranType.NC_TranType_Adjustment, temp, TicketField, True)
    If retval.Messages(1).Completed = True Then
      m_AdjID = 0
      DeFinalize = True
    Else
      DeFinalize = False
      RaiseError(554, Err.Source, retval.Messages(1).Description)
    End If
    If Not retval Is Nothing Then retval = Nothing
  End Function
  ''' <summary>
  ''' The ticket must name a live session; the user and shared object come from that session, while
  ''' preferences and custom fields are kept as passed in.
  ''' </summary>
  Public Sub New(ByVal Ticket As String, ByRef CoPrefs As CompanyPreference, ByRef CustFlds As CustomFields)
    If Not App.Sessions.Contains(Ticket) Then Throw New Exception("Session expired.")
    mTicket = Ticket
    Dim objTemp As SessionObjects
    objTemp = App.Sessions(TicketField)
    mObjShare = objTemp.objShare
    mObjUser = objTemp.objUser
    mObjPrefs = CoPrefs
    mObjFlds = CustFlds
    Class_Initialize_Renamed()
    UpdateHeaderInfo()
  End Sub
  Private Sub Class_Terminate_Renamed()
    m_Items = Nothing
    Nav = Nothing
  End Sub
  ''' <summary>
  ''' Finds a count at LocID other than this one that has no linked adjustment, for example count 12
  ''' at location 3 with no tblAdj row gives 12; 0 means none was found.
  ''' </summary>
  Public Function GetAcitiveCount(ByRef LocID As Object) As Integer
    Dim oSQLHelper As New SQLHelper
    Dim ds As DataSet, strSQL As String
    Try
      strSQL = " SELECT tblCount.CntID FROM tblCount LEFT OUTER JOIN  tblAdj ON tblCount.CntID = tblAdj.AdjCntID " & _
               " Where CntID <> " & DocNo & " and tblAdj.AdjCntID Is Null And tblCount.CntLocID = @LocID"
      ds = oSQLHelper.GetDataSet(strSQL, Nothing, Nothing, New SqlParameter() {New SqlParameter("@LocID", LocID)}, True)
      If DsTableHasRows(ds, 0) Then
        Return ds.Tables(0).Rows(0).Item(0)
      End If
    Catch ex As Exception
      Throw ex
    Finally
      oSQLHelper.CloseConnection()
    End Try
  End Function
  ''' <summary>
  ''' Keys are line CIIDs and values are new quantities, each written with the current time as its
  ''' modified date. A caller's connection and transaction are used when given, and the helper
  ''' closes only a connection it opened itself.
  ''' </summary>
  Private Sub SaveNewQty(ByRef hTable As Hashtable, Optional ByRef Conn As SqlConnection = Nothing, Optional ByRef Tran As SqlTransaction = Nothing)
    Dim strSQL As String
    Dim IDEnum As IDictionaryEnumerator
    Dim oSQLHelper As SQLHelper = Nothing
    Dim Key As Integer
    Dim value As Double
    Try
      If Conn Is Nothing Then
        oSQLHelper = New SQLHelper
      Else
        oSQLHelper = New SQLHelper(False)
      End If
      IDEnum = hTable.GetEnumerator()
      While IDEnum.MoveNext()
        Key = CInt(IDEnum.Key())
        value = IDEnum.Value
        strSQL = " Update tblCountItem SET CntINewQty = " & IIf(IsDBNull(value) Or IsNothing(value), "NULL", value) & ", CntModifiedDate = " & FixField(Now, NCDataTypes.NCFieldType.ncDatetime) & " WHERE CIID = " & Key
        oSQLHelper.ExecNonQuery(strSQL, Conn, Tran, Nothing)
      End While
      ' The table is emptied only after every update has succeeded.
      hTable.Clear()
    Catch ex As Exception
      Throw ex
    Finally
      If oSQLHelper IsNot Nothing And Conn Is Nothing Then
        oSQLHelper.CloseConnection()
      End If
      IDEnum = Nothing
      oSQLHelper = Nothing
      strSQL = Nothing
    End Try
  End Sub
End Class
