''' <summary>
''' Holds one inventory adjustment document: header fields, a collection of line items with their
''' bins and lots, and the logic to validate it and write it to the database in one transaction. The
''' constructor needs a live session ticket; AddNew then resets the object, turns on the loaded flag
''' and applies defaults, and most setters pass through ChangeVal so that edits respect
''' ReadOnly_Renamed and set the change flag. Changing Location or AdjDate rebuilds the availability
''' snapshot in objAvItems for the current lines. Save calls Validate, writes the header, removed
''' lines, the remaining lines and their bin and lot procedures inside one transaction, commits,
''' then recalculates availability on a separate connection and clears the change flags.
''' UpdateHeaderInfo stores this instance as the session's shared object.
''' </summary>
Public Class Adjustment
    ''' <summary>
    ''' Used as the error source tag when an opening adjustment is refused a switch away from 'NC
    ''' Only'.
    ''' </summary>
    Const MODNAME As String = "Adjustment"
    Private m_Account As Integer
    Private m_Date As Date
    Private m_Class As Integer
    Private m_Memo As String
    Private m_CreatedBy As String
    Private m_Location As Location
    Private m_DocNo As Integer
    ''' <summary>
    ''' Set to the Adjustment type at construction and used as the transaction key in
    ''' document-number lookups and in every SQL statement Save builds.
    ''' </summary>
    Private m_TranType As NCDataTypes.NC_TranType
    Private m_Items As FillLineItems
    ''' <summary>
    ''' A non-empty ID makes InQB true, which makes the whole document read-only and stops NCOnly
    ''' from being turned on.
    ''' </summary>
    Private m_QB As NCDataTypes.QBRef
    Private m_NCOnly As Short
    Private m_IsOpening As Boolean
    ''' <summary>
    ''' Gates every setter: ChangeVal receives it, and the Location and AdjDate setters do nothing
    ''' at all while it is False.
    ''' </summary>
    Private m_IsLoaded As Boolean
    Private m_HasChanged As Boolean
    Private m_IsNew As Boolean
    ''' <summary>
    ''' Keeps the last document number and the transaction type, and supplies the stored
    ''' last-modified time that Save compares against for concurrent edits.
    ''' </summary>
    Private Nav As Scroll
    Private m_HasBins As Boolean
    Private m_RecInfo As NCDataTypes.RecordInfo
    ''' <summary>
    ''' Custom field values for this header, read and written through m_objFlds; Clear replaces it
    ''' with an empty collection.
    ''' </summary>
    Private colCF As Collection
    ''' <summary>
    ''' A nonzero value makes the document read-only; Clear is the only place in this class that
    ''' sets it, always to zero.
    ''' </summary>
    Dim m_CountID As Integer
    Public SuppressNewOnHand As Boolean

    Public ReadOnly Property CountID() As Integer
        Get
            Return m_CountID
        End Get
    End Property

    Property IsOpening() As Boolean
        Get
            Return m_IsOpening
        End Get
        Set(ByVal Value As Boolean)
            ' When True, the NCOnly getter always reports 1 and the NCOnly setter refuses to clear
            ' it.
            m_IsOpening = Value
        End Set
    End Property

    Public ReadOnly Property RecordInfo() As NCDataTypes.RecordInfo
        Get
            Return m_RecInfo
        End Get
    End Property

    Public ReadOnly Property Available() As AvailableItems
        Get
            ' Returns the snapshot that Clear, the Location setter and the AdjDate setter rebuild.
            Return objAvItems
        End Get
    End Property

    Public ReadOnly Property IsNew() As Boolean
        Get
            Return m_IsNew
        End Get
    End Property

    Public Property DocNo() As Integer
        Get
            Return m_DocNo
        End Get
        Set(value As Integer)
            ' Zero asks for the next free number outside any transaction; a nonzero value must be
            ' unique or error 537 is raised, otherwise it passes through ChangeVal. Save checks
            ' the number again inside its transaction and may replace it.
            If value = 0 Then
                m_DocNo = cDAL.GetNextDocNo(m_TranType, Nothing, Nothing)
            ElseIf IsUniqueDocNo(m_TranType, value, False, Nothing, Nothing) Then
                m_DocNo = CInt(ChangeVal(m_IsLoaded, m_DocNo, value, m_HasChanged, ReadOnly_Renamed, "DocNo_Let"))
            Else
                RaiseError(537, "AdjustmentDocNo_Let", "")
            End If
            Nav.LastDocNo = m_DocNo
        End Set
    End Property

    Public ReadOnly Property ReadOnly_Renamed() As Boolean
        Get
            ' Read-only when the document is tied to a count, already carries a QB reference, or
            ' the user lacks full access to items.
            Return (m_CountID <> 0) Or InQB Or objUser.HasPermission(NCDataTypes.NC_TranType.NC_TranType_Item, NCDataTypes.AccessLevel.FULL) = False
        End Get
    End Property

    Public ReadOnly Property TranType() As NCDataTypes.NC_TranType
        Get
            ' Always the Adjustment constant, independent of m_TranType.
            Return NCDataTypes.NC_TranType.NC_TranType_Adjustment
        End Get
    End Property

    Public Property Account() As Integer
        Get
            Return m_Account
        End Get
        Set(ByVal value As Integer)
            ' ChangeVal receives the loaded flag, old and new values, the change flag and the
            ' read-only state; its result becomes the stored value.
            m_Account = CInt(ChangeVal(m_IsLoaded, m_Account, value, m_HasChanged, ReadOnly_Renamed, "Account_Let"))
        End Set
    End Property

    Public Property Location() As Integer
        Get
            Return m_Location.ID
        End Get
        Set(ByVal value As Integer)
            ' Acts only when loaded and the ID differs, so repeating the current location does not
            ' mark the document changed.
            If (Location <> value) And (m_IsLoaded) Then
                ' The load comes first, so the Location getter used by the calls below already
                ' returns the new ID.
                m_Location.Load(value, False, False)
                m_HasChanged = True
                RemoveLots(LineItems, Location)
                ' Availability is summed over bins and lots as of the document date for the new
                ' location, and only when there are lines to check.
                If LineItems.Count > 0 Then
                    objAvItems = Nothing
                    objAvItems = New AvailableItems(m_Ticket, m_objFlds, m_objPrefs)
                    objAvItems.Load_CheckQty(GetItemString(LineItems, False), CStr(value), NCDataTypes.NC_CheckQtyType.NC_SumBinLot, m_Date, False, 1, 0, "", True, False)
                End If
                ' Recomputed after the switch because bin handling depends on the location now in
                ' use.
                m_HasBins = LocHasBins((Location))
            End If
        End Set
    End Property

    Public Property AdjDate() As Date
        Get
            Return m_Date
        End Get
        Set(ByVal value As Date)
            ' Available quantities depend on the date, so a real change of date rebuilds the
            ' snapshot for the current location.
            If (m_Date <> value) And (m_IsLoaded) Then
                m_Date = value
                m_HasChanged = True
                If LineItems.Count > 0 Then
                    objAvItems = Nothing
                    objAvItems = New AvailableItems(m_Ticket, m_objFlds, m_objPrefs)
                    objAvItems.Load_CheckQty(GetItemString(LineItems, False), CStr(Location), NCDataTypes.NC_CheckQtyType.NC_SumBinLot, m_Date, False, 1, 0, "", True, False)
                End If
            End If
        End Set
    End Property

    Public Property Class_Renamed() As Integer
        Get
            Return m_Class
        End Get
        Set(ByVal value As Integer)
            m_Class = CInt(ChangeVal(m_IsLoaded, m_Class, value, m_HasChanged, ReadOnly_Renamed, "Class_Let"))
        End Set
    End Property

    Public Property Memo() As String
        Get
            Return m_Memo
        End Get
        Set(ByVal value As String)
            m_Memo = CStr(ChangeVal(m_IsLoaded, m_Memo, value, m_HasChanged, ReadOnly_Renamed, "Memo_Let"))
        End Set
    End Property

    Public Property IsLoaded() As Boolean
        Get
            Return m_IsLoaded
        End Get
        Set(ByVal value As Boolean)
            m_IsLoaded = value
        End Set
    End Property

    Public ReadOnly Property LineItems() As FillLineItems
        Get
            Return m_Items
        End Get
    End Property

    Public ReadOnly Property InQB() As Boolean
        Get
            ' Any non-empty QB ID counts as recorded there.
            Return m_QB.ID <> ""
        End Get
    End Property

    Public Property NCOnly() As Short
        Get
            ' Opening adjustments report 1 whatever is stored.
            If IsOpening Then Return 1
            Return m_NCOnly
        End Get
        Set(ByVal value As Short)
            ' Compares zero against nonzero only: setting 5 while the stored value is 1 leaves
            ' here, so only a real switch runs the checks below.
            If (value <> 0) = (m_NCOnly <> 0) Then Exit Property

            ' Checked in order: an opening adjustment cannot be cleared, a document already in QB
            ' cannot become 'NC Only', a Disable preference forbids turning it on, and a Force
            ' preference forbids turning it off. Enable is the default when the preference is
            ' absent.
            If IsOpening And value = 0 Then
                RaiseError(549, MODNAME, "This adjustment was used to create opening values in All Orders for items existing in QuickBooks. Opening adjustment are always 'NC Only'.")
            ElseIf m_QB.ID <> "" And value <> 0 Then
                RaiseError(549, "Adjustment:NCOnly", "This transaction is already recorded in QuickBooks.")
            ElseIf m_objPrefs("NCOnly", NCDataTypes.EnableFeature.Enable) = NCDataTypes.EnableFeature.Disable And value <> 0 Then
                RaiseError(549, "Adjustment:NCOnly", "The current company preference does not allow 'NC Only' transactions to be created.")
            ElseIf m_objPrefs("NCOnly", NCDataTypes.EnableFeature.Enable) = NCDataTypes.EnableFeature.Force And value = 0 Then
                RaiseError(549, "Adjustment:NCOnly", "The current company preference does not allow non 'NC Only' transactions to be created.")
            Else
                ' Math.Abs stores -1 as 1, so the stored value is never negative.
                m_NCOnly = CShort(ChangeVal(m_IsLoaded, m_NCOnly, Math.Abs(value), m_HasChanged, ReadOnly_Renamed, "NCOnly_Let"))
            End If
        End Set
    End Property

    Public Property HasChanged() As Boolean
        Get
            ' True if the header flag, the line collection flag, any line or any line's bin
            ' collection reports a change; the loop stops at the first hit.
            If m_HasChanged Or LineItems.HasChanged Then
                Return True
            Else
                For Each item As FillLineItem In LineItems
                    If item.HasChanged Or item.FillBins.HasChanged Then
                        Return True
                    End If
                Next
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            ' Setting True marks only the header; setting False goes through ResetHasChanged,
            ' which clears the lines, the collection and the header.
            If Value Then
                m_HasChanged = True
            Else
                ResetHasChanged(Value)
            End If
        End Set
    End Property

    Public ReadOnly Property TotalValue() As Double
        Get
            Dim item As FillLineItem
            Dim LineTotal As Double
            For Each item In LineItems
                ' Sums cost times quantity per line: lines of 2 at 5.00 and -1 at 3.00 give 10.00
                ' - 3.00 = 7.00.
                LineTotal += (item.Cost * item.Quantity)
            Next
            Return LineTotal
        End Get
    End Property

    Public Property CreatedBy() As String
        Get
            Return m_CreatedBy
        End Get
        Set(ByVal value As String)
            m_CreatedBy = CStr(ChangeVal(m_IsLoaded, m_CreatedBy, value, m_HasChanged, ReadOnly_Renamed, "CreatedBy_Let"))
        End Set
    End Property

    Public ReadOnly Property HasBins() As Boolean
        Get
            Return m_HasBins
        End Get
    End Property

    Public ReadOnly Property ToActive() As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property TicketField() As String
        Get
            Return m_Ticket
        End Get
    End Property

    Public ReadOnly Property CustomFieldTable As String
        Get
            ' Table name handed to the custom field helper for header fields.
            Return "tblAdj"
        End Get
    End Property

    ''' <summary>
    ''' As the default property, adj("FieldName") reads or writes a custom field directly.
    ''' </summary>
    Default Public Property CustomField(ByVal FieldName As String) As Object
        Get
            Return m_objFlds.GetValue(colCF, FieldName, CustomFieldTable)
        End Get
        Set(value As Object)
            ' Marks the document changed only when SetValue reports that the value was taken.
            If m_objFlds.SetValue(colCF, FieldName, CustomFieldTable, value) Then
                m_HasChanged = True
            End If
        End Set
    End Property

    Public ReadOnly Property QBInfo As NCDataTypes.QBRef
        Get
            Return m_QB
        End Get
    End Property

    Public Sub Activate()
        UpdateHeaderInfo()
    End Sub

    Friend Sub SetNCOnly(ByRef value As Short)
        ' Sets the flag directly, with none of the preference, QB or read-only checks and no
        ' change tracking.
        m_NCOnly = value
    End Sub

    Public Function Save() As Boolean
        Dim DBConnection As System.Data.SqlClient.SqlConnection = Nothing
        Dim DBCommand As String
        Dim dba As New SQLHelper
        Dim bStartedTran As Boolean
        Dim DBTran As SqlClient.SqlTransaction = Nothing
        Dim objItem As FillLineItem
        Dim objBin As FillBin
        Dim intCount As Integer
        Dim objLot As Lot


        Try
            ' An unchanged document returns True without validating or touching the database.
            If Not HasChanged Then Return True

            If Validate() Then
                DBConnection = dba.Connection
                ' Every write that follows, up to the commit, shares this one transaction so a
                ' failure leaves nothing half saved.
                DBTran = DBConnection.BeginTransaction
                bStartedTran = True
                If m_IsNew Then
                    ' A new document gets a number now if it has none, or if its number was taken
                    ' since it was chosen; SetNextDocNo records the final number in the same
                    ' transaction.
                    If m_DocNo = 0 Then
                        m_DocNo = cDAL.GetNextDocNo(m_TranType, DBConnection, DBTran)
                    ElseIf IsUniqueDocNo(m_TranType, m_DocNo, False, DBConnection, DBTran) = False Then
                        m_DocNo = cDAL.GetNextDocNo(m_TranType, DBConnection, DBTran)
                    End If
                    SetNextDocNo(m_TranType, m_DocNo, DBConnection, DBTran)
                Else
                    Nav.LastDocNo = m_DocNo
                    ' Optimistic concurrency: if the stored last-modified time is later than the
                    ' one this object loaded, another save happened in between and this one is
                    ' aborted.
                    If m_RecInfo.ModifiedDate < Nav.LastModified(DBConnection, DBTran) Then
                        Throw New System.Exception("This record has been updated at the same time by another user. This save is aborted.")
                    End If
                End If

                m_RecInfo.ModifiedDate = Now()
                m_RecInfo.ModifiedBy = Nlz(objUser("UserName"), "")


                'Insert header
                If m_IsNew Then
                    ' A new record gets the same user and time for creation as for modification.
                    m_RecInfo.CreatedDate = m_RecInfo.ModifiedDate
                    m_RecInfo.CreatedBy = m_RecInfo.ModifiedBy

                    DBCommand = "INSERT INTO [tblAdj]([AdjID],[AdjTranID],[AdjAccountID],[AdjLocationID],[AdjClassID]," & _
                        "[AdjDate],[AdjComment],[AdjSyncQB],[AdjCreatedBy],[AdjModifiedBy],[AdjDateCreated],[AdjLastModified],[AdjCreatedByUser],[AdjIsOpening],[AdjCust1],[AdjCust2]," & _
                        "[AdjCust3],[AdjCust4],[AdjCust5])"
                    ' The NCOnly value goes into AdjSyncQB as a yes/no field; the custom field
                    ' helper must yield one value for each of the five AdjCust columns named
                    ' above.
                    DBCommand &= " VALUES(" & m_DocNo & "," & m_TranType & "," & Account & "," & Location & "," & _
                        cDAL.Ztn(Class_Renamed, True, Nothing) & "," & _
                        FixField(m_Date, NCDataTypes.NCFieldType.ncDate) & "," & FixField(m_Memo, NCDataTypes.NCFieldType.ncString) & "," & FixField(NCOnly, NCDataTypes.NCFieldType.ncYesNo) & "," & FixField(m_CreatedBy, NCDataTypes.NCFieldType.ncString) & "," & FixField(m_RecInfo.ModifiedBy, NCDataTypes.NCFieldType.ncString) & "," & _
                       FixField(m_RecInfo.CreatedDate, NCDataTypes.NCFieldType.ncDatetime) & "," & FixField(m_RecInfo.ModifiedDate, NCDataTypes.NCFieldType.ncDatetime) & "," & FixField(m_RecInfo.CreatedBy, NCDataTypes.NCFieldType.ncString) & ",0" & "," & objFlds.GetSaveValuesOrFields("tblAdj", Me, True) & ")"

                Else
                    ' The update is keyed by document number and transaction type and leaves the
                    ' creation fields as they were.
                    DBCommand = "UPDATE [tblAdj]SET  [AdjAccountID] =" & Account & ",[AdjLocationID] =" & Location & ",[AdjClassID] =" & _
                                       cDAL.Ztn(Class_Renamed, True, Nothing) & ",[AdjDate] =" & _
                                       FixField(m_Date, NCDataTypes.NCFieldType.ncDate) & ",[AdjComment] =" & _
                                       FixField(m_Memo, NCDataTypes.NCFieldType.ncString) & ",[AdjSyncQB] =" & FixField(NCOnly, NCDataTypes.NCFieldType.ncYesNo) & ",[AdjCreatedBy] =" & _
                                       FixField(m_CreatedBy, NCDataTypes.NCFieldType.ncString) & ",[AdjModifiedBy] =" & FixField(m_RecInfo.ModifiedBy, NCDataTypes.NCFieldType.ncString) & ",[AdjLastModified] =" & _
                                       FixField(m_RecInfo.ModifiedDate, NCDataTypes.NCFieldType.ncDatetime)
                    DBCommand &= "," & objFlds.GetSaveSQL("tblAdj", Me, Nothing, Nothing, True)
                    DBCommand &= "  WHERE [AdjID] = " & m_DocNo & " AND [AdjTranID] = " & m_TranType
                End If

                dba.ExecNonQuery(DBCommand, DBConnection, DBTran, Nothing)

                ' Lines removed from the collection are deleted by their stored row ID.
                For Each objItem In LineItems.DeletedItems
                    DBCommand = "DELETE from tblAdjItem WHERE AdjItemID=" & objItem.Index
                    dba.ExecNonQuery(DBCommand, DBConnection, DBTran, Nothing)
                Next

                'Update Display Order so we can find the line items easier
                If Not m_IsNew Then
                    ' Resetting display order to 0 first keeps renumbered rows from clashing with
                    ' old orders, so the lookup by display order below finds only the row just
                    ' inserted.
                    DBCommand = " UPDATE tblAdjItem SET AdjItemDisplayOrder = 0 WHERE AdjItemAdjID=" & m_DocNo & " AND AdjItemAdjTranID=" & m_TranType
                    dba.ExecNonQuery(DBCommand, DBConnection, DBTran, Nothing)
                End If
                ' Walks from the last position to the first; each line's position becomes its
                ' display order, so with three lines the third is written with order 3 first.
                For intCount = LineItems.Count To 1 Step -1
                    objItem = CType(LineItems.colItems(intCount), FillLineItem)

                    ' Index 0 marks a line that has no row yet.
                    If objItem.Index = 0 Then
                        'Insert line item
                        DBCommand = " INSERT INTO [tblAdjItem] ([AdjItemAdjID] ,[AdjItemAdjTranID] ,[AdjItemItemID] ,[AdjItemDisplayOrder] ,[AdjItemQuantity] ,[AdjItemCostPer] ,[AdjItemCust1] ,[AdjItemCust2] ,[AdjItemCust3] ,[AdjItemCust4] ,[AdjItemCust5])"
                        DBCommand &= "  VALUES(" & m_DocNo & "," & m_TranType & "," & objItem.ItemID & "," & intCount & "," & objItem.Quantity & "," & objItem.Cost & "," & objFlds.GetSaveValuesOrFields("tblAdjItem", objItem, True) & ")"
                    Else
                        DBCommand = "UPDATE [tblAdjItem] SET  [AdjItemItemID] = " & objItem.ItemID & ",[AdjItemDisplayOrder] = " & intCount & " ,[AdjItemQuantity] = " & objItem.Quantity & " ,[AdjItemCostPer] =" & objItem.Cost
                        DBCommand &= "," & objFlds.GetSaveSQL("tblAdjItem", objItem, Nothing, Nothing, True)
                        DBCommand &= "  WHERE [AdjItemID] = " & objItem.Index
                    End If

                    dba.ExecNonQuery(DBCommand, DBConnection, DBTran, Nothing)

                    'Get the index if this is a new line Item
                    If objItem.Index = 0 Then
                        ' The new row is found by document, transaction type and its display
                        ' order, which is unique within the document at this point.
                        DBCommand = " SELECT AdjItemID FROM tblAdjItem WHERE " & " AdjItemAdjID = " & m_DocNo & " And AdjItemDisplayOrder = " & intCount & " AND AdjItemAdjTranID = " & m_TranType
                        objItem.Index = CInt(dba.ExecScalar(DBCommand, DBConnection, DBTran, Nothing))
                    End If

                    'Now insert the Bins and Lots for the item
                    DBCommand = ""
                    For Each objBin In objItem.FillBins.DeletedItems
                        ' Removed bins are deleted through the procedure, with zeros in the three
                        ' slots after the bin ID.
                        DBCommand &= ";exec sp_DeleteItemLot " & m_DocNo & "," & m_TranType & "," & objItem.ItemID & "," & objBin.BinID & "," & 0 & "," & 0 & "," & 0
                    Next

                    For Each objBin In objItem.FillBins
                        ' Lots removed from bins that remain are deleted by their lot or serial
                        ' number.
                        For Each objLot In objBin.Lots.DeletedItems
                            DBCommand &= ";exec sp_DeleteItemLotNumbers " & m_DocNo & "," & m_TranType & "," & objItem.ItemID & "," & objBin.BinID & "," & 0 & "," & 0 & "," & 0 & ","
                            DBCommand &= FixField(objLot.ItemLot.LotSer, NCDataTypes.NCFieldType.ncString)
                        Next

                        'Insert bin in tblADJItemBin
                        DBCommand &= ";EXEC sp_UpdateItemLot " & m_DocNo & "," & m_TranType & "," & objItem.ItemID & "," & objBin.BinID & "," & 0 & " ," & 0 & " ," & 0 & ","
                        DBCommand &= FixField(m_Date, NCDataTypes.NCFieldType.ncDate) & ",NULL," & objBin.Quantity
                        ' Index 1 marks the bin as stored.
                        objBin.Index = 1

                        'Insert lot #
                        For Each objLot In objBin.Lots
                            ' The lot's own save statement runs before the procedure that links it
                            ' to this item and bin with its quantity and comment.
                            DBCommand &= "; " & objLot.ItemLot.GetSaveSQL()
                            DBCommand &= ";EXEC sp_UpdateItemLotNumbers " & m_DocNo & "," & m_TranType & "," & objItem.ItemID & "," & objBin.BinID & "," & 0 & "," & 0 & "," & 0 & ","
                            DBCommand &= FixValue(objLot.ItemLot.LotSer, "String", 0) & ","
                            DBCommand &= FixField(objLot.Comment, NCDataTypes.NCFieldType.ncString) & "," & objLot.Quantity & "," & FixField(Now(), NCDataTypes.NCFieldType.ncDatetime) & "," & FixField(Now(), NCDataTypes.NCFieldType.ncDatetime) & "," & FixField(objLot.PartOf, NCDataTypes.NCFieldType.ncString)
                            objLot.Index = 1
                        Next
                    Next
                    If DBCommand <> "" Then
                        ' Drops the leading semicolon left by the first appended statement.
                        DBCommand = Mid(DBCommand, 2)
                        dba.ExecNonQuery(DBCommand, DBConnection, DBTran, Nothing)
                    End If

                Next

                ' Runs as the last step inside the transaction, after the header and every line
                ' are written.
                dba.ExecNonQuery(" exec sp_recordtransaction " & DocNo & "," & TranType, DBConnection, DBTran, Nothing)
                If bStartedTran Then
                    DBTran.Commit()
                    bStartedTran = False
                End If
                ' Availability is recalculated on a separate connection after the commit; errors
                ' are only written to the event log, so the saved document stands.
                Dim tmpDBA As SQLHelper = Nothing
                Try
                    tmpDBA = New SQLHelper

                    DBCommand = UpdateItemAvailSQL()
                    If DBCommand <> "" Then tmpDBA.ExecNonQuery(DBCommand)

                Catch ex As Exception
                    Logging.WriteToEventLog(ex.Message, "aoweb", EventLogEntryType.Information, "Application")

                Finally
                    tmpDBA.CloseConnection()
                    tmpDBA = Nothing
                End Try

                ' After a successful commit the lines record their current quantities as previous
                ' and the change flags are cleared.
                LineItems.UpdatePrevQty(False)
                Save = True
                m_IsNew = False
                HasChanged = False

            End If
        Catch ex As Exception
            ' Any failure rolls back the open transaction before the exception is passed on to the
            ' caller.
            If bStartedTran Then
                DBTran.Rollback()
                bStartedTran = False
            End If
            Throw ex
        Finally
            objItem = Nothing
            dba.CloseConnection()
            DBTran = Nothing
            DBConnection = Nothing
        End Try
        Return True

    End Function

    Friend Sub Clear()

        m_Account = 0
        ' A cleared document defaults to today, a fresh location and an empty line collection
        ' whose parent is this object.
        m_Date = Today
        m_Class = 0
        m_Memo = ""
        m_CreatedBy = ""
        m_Location = New Location(m_Ticket, m_objPrefs, m_objFlds)
        m_Items = Nothing
        m_Items = New FillLineItems(m_Ticket, m_objPrefs, m_objFlds)
        m_Items.Parent = Me
        m_NCOnly = 0
        m_QB.EditSeq = ""
        m_QB.ID = ""
        m_QB.Number = ""
        m_IsLoaded = False
        m_IsOpening = False
        m_HasChanged = False
        ' Creation and modification info start as the current user and time; Save sets them again
        ' when it writes.
        m_RecInfo.ModifiedBy = Nlz(objUser("UserName"), "")
        m_RecInfo.CreatedBy = m_RecInfo.ModifiedBy
        m_RecInfo.ModifiedDate = Now
        m_RecInfo.CreatedDate = Now
        colCF = Nothing
        colCF = New Collection
        m_IsNew = True
        m_CountID = 0
        ' Republishes this instance as the session's shared object, then starts a fresh
        ' availability snapshot.
        UpdateHeaderInfo()

        objAvItems = Nothing
        objAvItems = New AvailableItems(m_Ticket, m_objFlds, m_objPrefs)

    End Sub

    Friend Function Validate() As Boolean

        ' Folds line-level changes into the header flag.
        m_HasChanged = HasChanged

        Dim itm As FillLineItem

        ' Each failed check goes through RaiseError with its own code; reaching the end returns
        ' True.
        If Not objUser.HasPermission(NCDataTypes.NC_TranType.NC_TranType_Item, NCDataTypes.AccessLevel.FULL) Then
            RaiseError(524, "Adjustment:Validate", "")
        End If
        If Account = 0 Then
            RaiseError(526, "Adjustment:Validate_Adjustment", "Account cannot be blank.")
        End If
        If Location = 0 Then
            RaiseError(526, "Adjustment:Validate_Adjustment", "Location cannot be blank.")
        End If
        If ReadOnly_Renamed Then
            RaiseError(527, "Adjustment:Save", "")
        End If
        If Not objUser.HasPermission(NCDataTypes.NC_TranType.NC_TranType_Item, NCDataTypes.AccessLevel.FULL) Then
            RaiseError(524, "Adjustment:AddNew", "")
        End If
        If LineItems.Count < 1 Then
            RaiseError(534, "Adjustment:Validate", "")
        End If
        For Each itm In LineItems
            ' Unused bins are removed from each line before the check that every line has an item.
            itm.RemoveUnusedBins()
            If itm.ItemID = 0 Then RaiseError(526, "Adjustment:Validate", "One of more lines do not have an item.")
        Next

        ' Unless the company allows negative inventory, the quantities owned at this location are
        ' verified for the lines.
        If Not CBool(m_objPrefs("AllowNegInv", False)) Then LineItems.VerifyQuantity(Location, 1, NCDataTypes.NC_CheckQtyType.NC_Owned, False, True, False, "")

        Return True
    End Function

    Friend Sub UpdateHeaderInfo()
        objShare = Nothing
        ' Points the shared object at this instance and stores it in the session under this
        ' ticket, with Nav set to this transaction type.
        objShare = Me
        Nav.TranType = m_TranType
        CType(App.Sessions(TicketField), SessionObjects).objShare = objShare
    End Sub

    Public Function AddNew() As Adjustment
        ' Creating a document checks full access to adjustments, while ReadOnly_Renamed checks
        ' access to items.
        If objUser.HasPermission(NCDataTypes.NC_TranType.NC_TranType_Adjustment, NCDataTypes.AccessLevel.FULL) = False Then RaiseError(524, "Adjustment:AddNew", "")
        Clear()

        ' The DocNo setter's zero branch ignores the loaded flag, so a number is allocated even
        ' before loading is switched on.
        DocNo = 0
        m_IsLoaded = True
        m_IsNew = True
        ' Comes after the loaded flag is set because the Location setter ignores assignments while
        ' unloaded.
        Location = 10
        ' Under a Force preference, new documents start as 'NC Only'; the setter's checks allow
        ' turning it on then.
        If m_objPrefs("NCOnly", NCDataTypes.EnableFeature.Enable) = NCDataTypes.EnableFeature.Force Then NCOnly = 1
        ' Clears the flags so the defaults just applied do not count as user edits.
        ResetHasChanged(False)
        UpdateHeaderInfo()
        Return Me
    End Function

    ''' <summary>
    ''' Applies one value to every line, the line collection and the header flag.
    ''' </summary>
    Friend Sub ResetHasChanged(ByRef bValue As Boolean)
        Dim itm As FillLineItem
        For Each itm In LineItems
            itm.HasChanged = bValue
        Next
        LineItems.HasChanged = bValue
        m_HasChanged = bValue
    End Sub

    Private Sub Class_Initialize_Renamed()
        ' Runs after the constructor has stored the ticket, preferences and custom fields, so the
        ' line collection and location are built with them.
        m_Items = New FillLineItems(m_Ticket, m_objPrefs, m_objFlds)
        Nav = New Scroll()
        m_TranType = NCDataTypes.NC_TranType.NC_TranType_Adjustment
        Nav.TranType = m_TranType
        m_Location = New Location(m_Ticket, m_objPrefs, m_objFlds)
    End Sub

    Dim m_Ticket As String
    Private m_objPrefs As CompanyPreference
    Private m_objFlds As CustomFields
    Dim objUser As PriteNex.User
    Dim objShare As Object

    Public ReadOnly Property objFlds() As CustomFields
        Get
            Return m_objFlds
        End Get
    End Property

    Public ReadOnly Property objPrefs() As CompanyPreference
        Get
            Return m_objPrefs
        End Get
    End Property

    Public Sub New(ByVal Ticket As String, CoPrefs As CompanyPreference, CustFlds As CustomFields)
        ' Fails at once when the ticket has no session, before any state is set.
        If App.Sessions.Contains(Ticket) = False Then Throw New System.Exception("Session expired.")
        m_Ticket = Ticket
        ' TicketField returns m_Ticket, so the ticket must be stored before this lookup.
        objUser = CType(App.Sessions(TicketField), SessionObjects).objUser
        m_objPrefs = CoPrefs
        m_objFlds = CustFlds
        Class_Initialize_Renamed()
        UpdateHeaderInfo()
    End Sub

    Private Sub Class_Terminate_Renamed()
        ' Drops references to the line items, navigator, custom field collection and location.
        m_Items = Nothing
        Nav = Nothing
        colCF = Nothing
        m_Location = Nothing
    End Sub

    Friend Function UpdateItemAvailSQL() As String
        Dim strItems As String
        UpdateItemAvailSQL = ""
        ' Builds the item list for the availability recalculation from the current lines.
        strItems = GetItemString(LineItems, True)

        If strItems <> "" Then
            ' A list longer than 4000 characters is not passed; the procedure is then called
            ' without a parameter.
            If strItems.Length > 4000 Then
                UpdateItemAvailSQL = "exec sp_RecalcAvail "
            Else
                UpdateItemAvailSQL = "exec sp_RecalcAvailWithParam " & FixField(strItems, NCDataTypes.NCFieldType.ncString)
            End If
        End If
    End Function

    ''' <summary>
    ''' True as soon as any line has a nonzero quantity; falling off the end returns the Boolean
    ''' default, False.
    ''' </summary>
    Private Function IsNonZero() As Boolean
        Dim itm As FillLineItem
        For Each itm In LineItems
            If itm.Quantity <> 0 Then
                Return True
            End If
        Next

    End Function

End Class
