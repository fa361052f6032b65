' Holds one purchase order or request for price, loads it from the database, tracks edits and
' writes it back. Load reads a flat result set where each row is one ship-to quantity, nested
' under a ship date, nested under a line, and rebuilds that tree in LineItems. Save writes the
' header, line, ship-date, ship-to and dependency rows inside one SQL transaction. The usual order
' is New, then AddNew or Load, then edits through the property setters, then Save. Clear creates
' the currency object and the line collection, so AddNew or Load must run before FX or line items
' are used. The thread-static SaveConn and SaveTran fields carry Save's transaction into the
' shared row-updated handler.
Imports System.Web
Imports NCDataTypes
Imports System.Data.SqlClient

''' <summary>
''' Serializable, and exposed to COM under the ProgId given in the attribute.
''' </summary>
<Serializable(), System.Runtime.InteropServices.ProgId("PurchaseOrder_NET.PurchaseOrder")> Public Class PurchaseOrder

    ''' <summary>
    ''' Used as the caller name in the CustomerPO length check.
    ''' </summary>
    Private Const MODNAME As String = "PurchaseOrder"
    Private m_ShipDate As Date
    ''' <summary>
    ''' Sequence number of the customer's shipping address, set from the customer's default address
    ''' when the customer changes; zero when there is no customer.
    ''' </summary>
    Private m_ShipTo As Integer
    ''' <summary>
    ''' Replaced in Clear by a fresh Vendor; the Vendor setter loads a record into it and Load fills
    ''' it straight from the header row.
    ''' </summary>
    Private m_Vendor As Vendor
    ''' <summary>
    ''' Sequence number of the vendor billing address; the Vendor setter resets it to the vendor's
    ''' default, and Validate rejects zero.
    ''' </summary>
    Private m_PayTo As Long
    Private m_DocDate As Date
    Private m_Memo As String
    Private m_PreparedBy As String
    Private m_ShipMethod As Integer
    Private m_Location As Integer
    Private m_FOB As String
    Private m_DocNo As Integer
    ''' <summary>
    ''' Only PO and RFP values pass the TranType setter; AddNew and Load both end up setting it.
    ''' </summary>
    Private m_TranType As NC_TranType
    Private m_Items As OrderLineItems
    ''' <summary>
    ''' Passed as the first argument to ChangeVal in every setter that uses it; Load and AddNew set
    ''' it True only after the data is in place.
    ''' </summary>
    Private m_IsLoaded As Boolean
    ''' <summary>
    ''' Covers header fields only; the HasChanged property also asks the line items.
    ''' </summary>
    Private m_HasChanged As Boolean
    ''' <summary>
    ''' Only the ReadOnly_Renamed getter recomputes this, so setters get the value from the last
    ''' time that property was read.
    ''' </summary>
    Private m_ReadOnly As Boolean
    Private m_Factor As Short
    Private m_Customer As Customer
    Private m_Sent As Boolean
    Private m_Class As Integer
    Private m_POFromRFPID As Integer
    Private m_CustomerPO As String
    ''' <summary>
    ''' Session ticket, used to find this user's SessionObjects in App.Sessions and passed to each
    ''' child object created here.
    ''' </summary>
    Friend TicketField As String
    Private m_objPrefs As CompanyPreference
    Private m_objFlds As CustomFields
    Private m_objUser As User

    ''' <summary>
    ''' A non-empty ID makes the document read-only in ReadOnly_Renamed.
    ''' </summary>
    Private m_QB As QBRef
    Private m_SyncQB As Boolean

    ''' <summary>
    ''' Custom field values for the header; Load and AddNew replace it with a new Collection.
    ''' </summary>
    Private colCF As Collection

    ''' <summary>
    ''' Created only in Clear with an exchange rate of 1; Load replaces its values from the header
    ''' row when a currency is stored.
    ''' </summary>
    Private mFX As aoCurrency

    Private m_VerifyNCID As Boolean
    Private m_IsNew As Boolean

    ''' <summary>
    ''' Audit fields; ModifiedDate is also the basis of the concurrency check in Save.
    ''' </summary>
    Private mRecInfo As RecordInfo
    ''' <summary>
    ''' Kept in step with TranType and DocNo so that Save can ask it for the stored last-modified
    ''' time of this document.
    ''' </summary>
    Private Nav As New Scroll

    ''' <summary>
    ''' ThreadStatic gives each thread its own copy, so concurrent saves on different threads do not
    ''' read each other's connection.
    ''' </summary>
    <ThreadStatic()> Private Shared SaveConn As SqlConnection
    <ThreadStatic()> Private Shared SaveTran As SqlTransaction

    Public ReadOnly Property RecordInfo() As RecordInfo
        Get
            RecordInfo = mRecInfo
        End Get
    End Property

    Public ReadOnly Property FX() As aoCurrency
        Get
            FX = mFX
        End Get
    End Property

    ''' <summary>
    ''' Always returns False.
    ''' </summary>
    Public ReadOnly Property ProcessTried() As Boolean
        Get
            ProcessTried = False
        End Get
    End Property

    Public ReadOnly Property POFromRFPID() As Integer
        Get
            POFromRFPID = m_POFromRFPID
        End Get
    End Property

    Public ReadOnly Property QBInfo() As QBRef
        Get
            QBInfo = m_QB
        End Get
    End Property

    Public Property SyncQB() As Boolean
        Get
            SyncQB = m_SyncQB
        End Get
        Set(ByVal Value As Boolean)
            ' Stored as-is and written to POSyncQB on Save.
            m_SyncQB = Value
        End Set
    End Property

    Public Property Sent() As Boolean
        Get
            Sent = m_Sent
        End Get
        Set(ByVal Value As Boolean)
            ' Without the approval preference, any assignment marks the order sent, even False.
            ' With approval on, only users with POCanApprove may change it; the order is saved
            ' first and then POSent is updated directly.
            Dim sSQL As String
            Dim objSQL As New SQLHelper
            Dim objSess As SessionObjects

            Try
                ' A missing preference is read as False, so approval is off unless it is set.
                If m_objPrefs("PORequireApproval", False) = False Then
                    m_Sent = True
                Else
                    'must have special permissions to approve PO
                    If Nlz(m_objUser("POCanApprove"), False) = True Then
                        ' The change is applied only while the session's shared object is loaded;
                        ' otherwise the assignment is ignored.
                        objSess = App.Sessions(TicketField)
                        If Value <> m_Sent And objSess.objShare.IsLoaded Then
                            ' Save returns True straight away when nothing changed, so an
                            ' unchanged order still goes on to the direct update.
                            If Save() Then
                                mRecInfo.ModifiedDate = Now
                                mRecInfo.ModifiedBy = Nlz(m_objUser("UserName"), "")

                                ' CInt(True) is -1 in VB, so Abs turns True into 1 and False into
                                ' 0 for the POSent column.
                                sSQL = " UPDATE tblPO SET POSent = " & Abs(CInt(Value)) & _
                                    ", POLastModifiedBy=" & FixString(mRecInfo.ModifiedBy) & _
                                    ", POLastModified=" & FixField(mRecInfo.ModifiedDate, NCFieldType.ncDatetime) & _
                                    " WHERE POID = " & m_DocNo & " AND POTranID=" & m_TranType
                                objSQL.ExecNonQuery(sSQL)

                                ' Set only after the database update succeeds, so a failed update
                                ' leaves the in-memory flag as it was.
                                m_Sent = Value

                            End If
                        End If
                    Else
                        ' Assigning the current value without permission is allowed; only a real
                        ' change is logged and rejected.
                        If Value <> m_Sent Then
                            Logging.WriteToEventLog("PO:Sent", "aoweb", EventLogEntryType.Error)

                            Throw New Exception(GetErrorTextFromResource(524))
                        End If
                    End If
                End If
            Catch ex As Exception
                Throw ex
            Finally
                ' Runs on success and failure alike, releasing the helper's connection.
                objSQL.CloseConnection()
            End Try

        End Set
    End Property

    Public Property Customer() As Integer
        Get
            Customer = m_Customer.ID
        End Get
        Set(ByVal Value As Integer)
            ' Assigning the same ID does nothing, so the line-item check and the ship-to reset
            ' only happen on a real change.
            If Value <> m_Customer.ID Then
                ' A customer cannot be changed while lines are split across several locations.
                If LineItems.HasMultipleLocations = True Then
                    RaiseError(544, "Customer_Set")
                End If

                If Value = 0 Then
                    ' Zero swaps in a blank Customer rather than Nothing, so Customer and
                    ' DirectShip can still read ID afterwards.
                    m_Customer = Nothing
                    m_Customer = New Customer(TicketField, m_objPrefs, m_objFlds)
                    m_ShipTo = 0
                Else
                    m_Customer.Load(Value, True)
                    'This must be a true get in case this underlying SR does not 
                    'contain an address record.
                    m_ShipTo = m_Customer.ShippingAddresses.DefaultAddress.SeqNum
                End If
                ' Sets the flag directly rather than through ChangeVal, so neither m_IsLoaded nor
                ' m_ReadOnly is consulted here.
                m_HasChanged = True
            End If
        End Set
    End Property

    Public ReadOnly Property IsNewRecord() As Boolean
        Get
            IsNewRecord = m_IsNew
        End Get
    End Property

    Public ReadOnly Property LineItems() As OrderLineItems
        Get
            LineItems = m_Items
        End Get
    End Property

    Public Property TranType() As NC_TranType
        Get
            TranType = m_TranType
        End Get
        Set(ByVal Value As NC_TranType)

            ' Purchase orders and requests for price are accepted here. Other types raise error 521.
            Select Case Value
                Case NC_TranType.NC_TranType_PO, NC_TranType.NC_TranType_RFP
                    m_TranType = Value
                    ' Nav follows the type so its last-modified lookup in Save targets the right
                    ' document kind.
                    Nav.TranType = Value
                    m_Factor = 1
                Case Else
                    RaiseError(521, "PurchaseOrder:TranType", "Only purchase orders and requests for price are supported")
            End Select

        End Set
    End Property

    Public Property ShipDate() As Date

        Get
            ShipDate = m_ShipDate

        End Get
        Set(ByVal Value As Date)
            ' The old date and changed flag are kept so both can be restored if the change has to
            ' be refused.
            Dim oDate As Date = m_ShipDate
            Dim bChanged As Boolean = m_HasChanged
            Dim bOrderHasMultipleShipDate As Boolean

            m_ShipDate = ChangeVal(m_IsLoaded, m_ShipDate, Value, m_HasChanged, m_ReadOnly, "ShipDate_Set")

            ' Only a loaded order is checked; if any line has more than one ship date, a single
            ' header date cannot move them all.
            If m_IsLoaded And Value <> oDate Then

                For Each item As OrderLineItem In m_Items
                    If item.ShipDates.Count > 1 Then
                        bOrderHasMultipleShipDate = True
                        Exit For
                    End If
                Next
            End If

            If bOrderHasMultipleShipDate Then
                ' Restores the previous date and changed flag before raising, so the order is left
                ' as it was.
                m_ShipDate = oDate
                m_HasChanged = bChanged
                RaiseError(544, "PurchaseOrder:ShipDate_Set", "One or more items have multiple ship dates which must be edited individually.")
            ElseIf Value <> oDate Then
                ' Each line ship date that matched the old header date is re-added under the new
                ' one; with old date D1 and new D2, a line scheduled only on D1 moves to D2, while
                ' a line already on some other date stays put.
                For Each i As OrderLineItem In m_Items
                    For Each isd As ItemShipDate In i.ShipDates
                        If isd.ShipDate = oDate Then
                            'Line has to be reAdded under the new date
                            i.ShipDates.ReAdd(m_ShipDate, isd, isd.ShipToAddr, True, Nothing)
                        End If
                    Next
                Next
            End If
        End Set
    End Property

    Public Property DirectShip() As Boolean
        Get
            ' True whenever a customer is attached.
            DirectShip = Customer <> 0
        End Get
        Set(ByVal Value As Boolean)
            ' Setting True does nothing by itself; a customer must be assigned through Customer.
            If Not Value Then
                Customer() = 0
                m_ShipTo = 0
            End If
        End Set
    End Property

    Public Property ShipTo() As Integer
        Get
            ShipTo = m_ShipTo
        End Get
        Set(ByVal Value As Integer)
            m_ShipTo = ChangeVal(m_IsLoaded, m_ShipTo, Value, m_HasChanged, m_ReadOnly, "ShipTo_Set")
        End Set
    End Property

    Public ReadOnly Property VendorObject() As Vendor
        Get
            VendorObject = m_Vendor
        End Get
    End Property

    Public Property Vendor() As Integer
        Get
            Vendor = m_Vendor.ID
        End Get
        Set(ByVal Value As Integer)
            Dim m_OldVendor As Long
            ' Assigning the current vendor does nothing, so costs, currency and custom fields are
            ' only refreshed on a real change.
            If m_Vendor.ID <> Value Then
                ' Captures the outgoing vendor ID before Load replaces it; zero means no vendor
                ' was set before.
                m_OldVendor = Vendor
                m_Vendor.Load(Value, False, False, True)
                m_HasChanged = True
                ' The pay-to address always follows the newly loaded vendor's default billing
                ' address.
                m_PayTo = m_Vendor.BillingAddresses.DefaultAddress().SeqNum

                'not in the object initializer to allow for
                'flex billing entry.

                'on new, only update the exchangr if the customer
                'chaged.
                If IsLoaded And Vendor <> 0 Then
                    ' Parent is detached while the vendor's currency loads and reattached
                    ' afterwards.
                    mFX.Parent = Nothing
                    mFX.LoadByNameID(NC_AddressType.NC_AddType_Vendor, m_Vendor.ID)
                    mFX.Parent = Me

                    'We have to copy the custom fields from the master item
                    m_objFlds.CopyCustomFields(m_Vendor.CustomFieldTable, m_Vendor, CustomFieldTable, Me)

                    ' On a new order the first vendor choice keeps the entered costs; choosing a
                    ' second vendor, or any change on a saved order, reprices every line from the
                    ' new vendor.
                    If (IsNewRecord And m_OldVendor <> 0) Or Not IsNewRecord Then
                        RecostItems()
                    End If
                End If

            End If

        End Set
    End Property

    Public Property PayTo() As Long
        Get
            PayTo = m_PayTo
        End Get
        Set(ByVal Value As Long)
            m_PayTo = ChangeVal(m_IsLoaded, m_PayTo, Value, m_HasChanged, m_ReadOnly, "PayTo_Set")
        End Set
    End Property

    Public Property DocDate() As Date
        Get
            DocDate = m_DocDate
        End Get
        Set(ByVal Value As Date)
            m_DocDate = ChangeVal(m_IsLoaded, m_DocDate, Value, m_HasChanged, m_ReadOnly, "DocDate_Set")
        End Set
    End Property

    Public Property Memo() As String
        Get
            Memo = m_Memo
        End Get
        Set(ByVal Value As String)
            ' Values over 4000 characters fail the length check and are not stored.
            If CheckFieldLen("Memo", Value, 4000, "Memo_Set") Then
                m_Memo = ChangeVal(m_IsLoaded, m_Memo, Value, m_HasChanged, m_ReadOnly, "Memo_Set")
            End If
        End Set
    End Property

    Public Property PreparedBy() As String
        Get
            PreparedBy = m_PreparedBy
        End Get
        Set(ByVal Value As String)
            ' Values over 30 characters fail the length check and are not stored.
            If CheckFieldLen("Prepared By", Value, 30, "PreparedBy_Set") Then
                m_PreparedBy = ChangeVal(m_IsLoaded, m_PreparedBy, Value, m_HasChanged, m_ReadOnly, "PreparedBy_Set")
            End If
        End Set
    End Property

    Public Property ShipMethod() As Integer
        Get
            ShipMethod = m_ShipMethod
        End Get
        Set(ByVal Value As Integer)
            m_ShipMethod = ChangeVal(m_IsLoaded, m_ShipMethod, Value, m_HasChanged, m_ReadOnly, "ShipMethod_Set")
        End Set
    End Property

    Public Property Location() As Integer
        Get
            Location = m_Location
        End Get
        Set(ByVal Value As Integer)
            m_Location = ChangeVal(m_IsLoaded, m_Location, Value, m_HasChanged, m_ReadOnly, "Location_Set")
        End Set
    End Property

    Public Property DocNo() As Integer
        Get
            DocNo = m_DocNo
        End Get
        Set(ByVal Value As Integer)

            ' Zero on an unnumbered order draws the next number from cDAL. Zero on a numbered
            ' order, or any negative, raises 554. A new positive number must not already exist for
            ' this TranType: for example, changing 15 to 16 raises 537 if a document 16 already
            ' exists.
            If Value = 0 And m_DocNo = 0 Then
                m_DocNo = cDAL.GetNextDocNo(m_TranType)
            ElseIf Value <= 0 Then
                RaiseError(554, "PurchaseOrderDocNo_Set")
            ElseIf Value <> m_DocNo Then
                If IsUniqueDocNo(m_TranType, Value) = True Then
                    m_DocNo = ChangeVal(m_IsLoaded, m_DocNo, Value, m_HasChanged, m_ReadOnly, "DocNo_Set")
                Else
                    RaiseError(537, "PurchaseOrderDocNo_Set")
                End If
            End If
            ' Runs on every path, so Nav tracks the current number even when nothing changed.
            Nav.LastDocNo = m_DocNo
        End Set
    End Property

    Public WriteOnly Property ExchangeRate() As Double
        Set(ByVal Value As Double)
            ' Goes through ChangeVal like the other header fields, so changing the rate marks the
            ' order changed.
            mFX.ExchangeRate = ChangeVal(m_IsLoaded, mFX.ExchangeRate, Value, m_HasChanged, m_ReadOnly, "ExchangeRate_Set")
        End Set
    End Property

    Public Property FOB() As String
        Get
            FOB = m_FOB
        End Get
        Set(ByVal Value As String)
            ' Values over 50 characters fail the length check and are not stored.
            If CheckFieldLen("FOB", Value, 50, "FOB_Set") Then
                m_FOB = ChangeVal(m_IsLoaded, m_FOB, Value, m_HasChanged, m_ReadOnly, "FOB_Set")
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

    ''' <summary>
    ''' Also caches the result in m_ReadOnly, which the setters pass to ChangeVal.
    ''' </summary>
    Public ReadOnly Property ReadOnly_Renamed() As Boolean
        Get
            If TranType = NC_TranType.NC_TranType_PO Then
                ' VB evaluates And before Or, so this reads as: no full rights, or a QB link, or
                ' (approval required and already sent). A user with full rights, no QB ID and
                ' approval switched off is never read-only here, even once sent.
                m_ReadOnly = Not m_objUser.HasPermission(NC_TranType.NC_TranType_PO, AccessLevel.FULL) Or m_QB.ID <> "" Or CBool(m_objPrefs("PORequireApproval", False)) And m_Sent
            Else
                ' Same rule as for POs, checked against RFP permissions.
                m_ReadOnly = Not m_objUser.HasPermission(NC_TranType.NC_TranType_RFP, AccessLevel.FULL) Or m_QB.ID <> "" Or CBool(m_objPrefs("PORequireApproval", False)) And m_Sent
            End If
            ReadOnly_Renamed = m_ReadOnly
        End Get
    End Property

    Public Property HasChanged() As Boolean
        Get
            ' True if the header or any line item reports a change; otherwise the default False is
            ' returned.
            If m_HasChanged Then
                HasChanged = True
            ElseIf LineItems.HasChanged Then
                HasChanged = True
            End If
        End Get
        Set(ByVal Value As Boolean)
            ' True marks only the header; False clears both header and line flags through
            ' ResetHasChanged.
            If Value Then
                m_HasChanged = True
            Else
                ResetHasChanged(Value)
            End If

        End Set
    End Property

    Public ReadOnly Property Amount() As Double
        Get
            ' Sums quantity times cost per line in the document currency; for example 3 at 2.50
            ' plus 1 at 4 gives 11.5. The total is computed on each read and never stored.
            For Each o As OrderLineItem In LineItems
                Amount += (o.QtyOrdered * o.Cost)
            Next

        End Get
    End Property

    Public ReadOnly Property HasOrderShipDates() As Boolean
        Get
            HasOrderShipDates = GetHasOrderShipDates(Me)
        End Get
    End Property

    Public ReadOnly Property OrderShipDates() As ItemShipDates
        Get
            OrderShipDates = GetItemShipDatesSummary(Me, TicketField, m_objPrefs, m_objFlds)
        End Get
    End Property

    Public Property CustomerPO() As String
        Get
            CustomerPO = m_CustomerPO
        End Get
        Set(ByVal Value As String)
            ' Values over 50 characters fail the length check and are not stored.
            If CheckFieldLen("CustomerPO", Value, 50, MODNAME) Then
                m_CustomerPO = ChangeVal(m_IsLoaded, m_CustomerPO, Value, m_HasChanged, m_ReadOnly, "CustomerPO_Set")
            End If
        End Set
    End Property

    Public Property Class_Renamed() As Integer
        Get
            Class_Renamed = m_Class
        End Get
        Set(ByVal Value As Integer)
            m_Class = ChangeVal(m_IsLoaded, m_Class, Value, m_HasChanged, m_ReadOnly, "Class_Set")
        End Set
    End Property

    Public ReadOnly Property CustomFieldTable() As String
        Get
            ' Used as the custom-field key and matches the header table Save writes to.
            Return "tblPO"
        End Get
    End Property

    Default Public Property CustomField(ByVal FieldName As String) As Object
        Get
            ' The value comes from colCF, so Load or AddNew must have created the collection.
            Return m_objFlds.GetValue(colCF, FieldName, CustomFieldTable)
        End Get
        Set(ByVal Val As Object)
            ' The order is marked changed only when SetValue reports that it accepted the value.
            If m_objFlds.SetValue(colCF, FieldName, CustomFieldTable, Val) Then
                m_HasChanged = True
            End If
        End Set
    End Property

    Private Sub Class_Initialize_Renamed()
        ' Runs from New, after the constructor has stored the session user and custom field
        ' objects, because the code below reads the user's LocID.
        m_Items = New OrderLineItems(TicketField, m_objPrefs, m_objFlds)
        If Nlz(m_objUser("LocID"), 0) = 0 Then
            ' Users without a location ID get location 10.
            m_Location = 10
        Else
            m_Location = Nlz(m_objUser("LocID"), 0)
        End If
        m_ShipDate = Today
        m_DocDate = Today
        m_Vendor = New Vendor(TicketField, m_objPrefs, m_objFlds)
        m_Customer = New Customer(TicketField, m_objPrefs, m_objFlds)
    End Sub

    Public Sub New(ByVal Ticket As String, ByVal CoPrefs As CompanyPreference, ByVal CustFlds As CustomFields)
        MyBase.New()

        ' An unknown ticket means the session is gone, so construction fails before any field is
        ' set.
        If Not App.Sessions.Contains(Ticket) Then
            Throw New Exception("Session expired.")
        End If

        TicketField = Ticket

        Dim objSess As SessionObjects = App.Sessions(TicketField)

        ' Needed before Class_Initialize_Renamed, which reads LocID from this user.
        m_objUser = objSess.objUser

        m_objPrefs = CoPrefs
        m_objFlds = CustFlds
        Class_Initialize_Renamed()

    End Sub

    Private Sub Class_Terminate_Renamed()

        m_Items = Nothing
        colCF = Nothing
        m_Vendor = Nothing
        m_Customer = Nothing

    End Sub

    ''' <summary>
    ''' Each check below calls RaiseError with its own code; when all checks pass the function
    ''' returns True. Save calls it only after confirming something changed.
    ''' </summary>
    Friend Function Validate() As Boolean

        ' The rights check is against PO permissions whatever TranType holds.
        If Not m_objUser.HasPermission(NC_TranType.NC_TranType_PO, AccessLevel.FULL) Then
            Logging.WriteToEventLog("PO:Validate", "aoweb", EventLogEntryType.Error)

            RaiseError(524, "PurchaseOrder:Validate")
        End If

        If Vendor = 0 Then
            RaiseError(526, "PurchaseOrder:Validate_Vendor", "Vendor cannot be blank.")
        End If
        If m_PayTo = 0 Then
            RaiseError(526, "PurchaseOrder:Validate_PayToMethod", "Payment Address cannot be blank.")
        End If
        If m_Location = 0 Then
            RaiseError(526, "PurchaseOrder:Validate_ShipMethod", "Location cannot be blank.")
        End If
        ' An approved order cannot be saved again.
        If m_Sent And CBool(m_objPrefs("PORequireApproval", False)) Then
            RaiseError(527, "PurchaseOrder:Save", "No changes can be made once the purchase order is approved.")
        End If
        If ReadOnly_Renamed Then
            RaiseError(527, "PurchaseOrder:Validate")
        End If
        ' An order with no lines cannot be saved.
        If LineItems.Count < 1 Then
            RaiseError(534, "PurchaseOrder:Validate")
        End If

        Return True
    End Function

    Public Function Load(ByVal TranType As NC_TranType, ByVal DocNo As Integer, Optional ByRef IsNewObject As Boolean = True) As PurchaseOrder

        Dim oRS As DataSet
        Dim oRSD As DataSet
        Dim oRow As DataRow
        Dim sSQL As String
        Dim lVend As Integer
        Dim iLineCntr As Integer
        Dim dDateCntr As Date
        Dim dOrderQty As Double
        Dim iDispOrd As Integer
        Dim oLI As OrderLineItem
        Dim iSDate As ItemShipDate
        Dim iShipTo As ItemShipTo
        Dim dBalQty As Double
        Dim sSDateCntr As String
        Dim sSTo As String
        Dim bHeaderLoaded As Boolean
        Dim objHelper As New SQLHelper

        Try
            ' Without view rights the Try is left at once and Load returns Nothing, leaving the
            ' object as it was.
            If Not App.UserHasRights(Me.m_objUser, TranType, AccessLevel.View) Then Exit Try

            ' Clear resets every field and creates a fresh currency object and line collection
            ' before rows are read.
            Me.Clear()

            sSQL = " exec sp_LoadPO " & DocNo & "," & TranType

            oRS = objHelper.GetDataSet(sSQL)

            colCF = Nothing
            colCF = New Collection

            ' A missing document throws, so callers never get a half-filled object.
            If Not DsTableHasRows(oRS) Then Throw New Exception("PurchaseOrder:Load - DocNo " & DocNo & " cannot be found.")

            For Each oRow In oRS.Tables(0).Rows

                ' Every row repeats the header columns; only the first row is used for them.
                If Not bHeaderLoaded Then

                    'header info is the same for every line item, process it once only
                    Me.TranType = TranType
                    m_DocNo = DocNo

                    ' The vendor is loaded directly rather than through the Vendor setter, so
                    ' loading does not reprice lines or reload currency.
                    m_Vendor.Load(oRow("POVendorID"), False, True, True)
                    m_PayTo = oRow("POPayToID")
                    m_Location = oRow("POLocationID")
                    m_FOB = Nlz(oRow("POFOB"), "")
                    m_DocDate = oRow("POOrderDate")
                    m_ShipDate = oRow("POShipDate")
                    m_ShipMethod = Nlz(oRow("POShipMethodID"), 0)
                    m_Memo = Nlz(oRow("PODescription"), "")

                    m_PreparedBy = Nlz(oRow("POCreatedBy"), "")

                    'the underlying SR may not have a size LTE to the POCust size
                    If Nlz(oRow("POCustomerID"), 0) <> 0 Then
                        m_Customer.Load(Nlz(oRow("POCustomerID"), 0), True)
                    End If

                    m_ShipTo = Nlz(oRow("POCustomerShipToID"), 0)
                    'if customer = 0, then this may not be false
                    m_Sent = oRow("POSent")
                    m_SyncQB = Nlz(oRow("POSyncQB"), 0)
                    m_Class = Nlz(oRow("POClassID"), 0)
                    m_POFromRFPID = Nlz(oRow("POFromRFPID"), 0)
                    mRecInfo.ModifiedDate = Nlz(oRow("POLastModified"), Now)
                    mRecInfo.CreatedDate = Nlz(oRow("POCreatedDate"), Now)
                    mRecInfo.ModifiedBy = Nlz(oRow("POLastModifiedBy"), "N/A")
                    mRecInfo.CreatedBy = Nlz(oRow("POCreatedByUser"), "N/A")

                    If Not IsDBNull(oRow("POCurrencyID")) Then
                        ' The currency is loaded from the header before any line rows, because
                        ' each line's cost below is converted with this exchange rate.
                        mFX.LoadByValues(CInt(oRow("POCurrencyID")), CStr(oRow("RateName")), CDbl(oRow("POFXRate")), CStr(Nlz(oRow("Symbol"), "")), CStr(Nlz(oRow("Code"), "")))
                    End If
                    mFX.Parent = Me

                    m_QB.ID = Nlz(oRow("POQBTXNID"), "")
                    m_QB.Number = Nlz(oRow("POQBTxnRef"), "")
                    m_CustomerPO = Nlz(oRow("POCustomerPO"), "")

                    m_objFlds.LoadValues(oRow, CustomFieldTable, Me)

                    bHeaderLoaded = True
                End If

                'Only look at line number once
                If iLineCntr <> oRow("POISeqNo") Then
                    'Line number and shipdate are the only counters which exist in
                    'the detail level table

                    'If the date cntr is not set, then this is the first line, otherwise get the current date for
                    'subsequently retreived rows.
                    dDateCntr = Date.FromOADate(0)
                    oLI = Me.LineItems.AddLine()
                    oLI.ItemID = oRow("POIItemID")
                    oLI.ItemType = oRow("NCItemTypeID")
                    oLI.NameNumber = CStr(oRow("FullName"))
                    oLI.Comment = Nlz(oRow("POIComment"), "")
                    oLI.Description = Nlz(oRow("POIDescription"), "")
                    ' The stored cost per unit is converted through the line's conversion rate,
                    ' then into the document currency with the header's exchange rate.
                    oLI.Cost = GetDisplayFX(GetDisplayAmount(oRow("POIConversionRate"), oRow("POICostPer")), mFX.ExchangeRate())
                    oLI.UOM = CInt(oRow("POIUOMID"))
                    oLI.ConversionRate = oRow("POIConversionRate")
                    oLI.IsCleared = CBool(oRow("POIIsCleared"))
                    ' A nonzero Index marks the line as an existing tblPOItem row when Save runs.
                    oLI.Index = CInt(oRow("POICntr"))
                    oLI.IsSerialized = CBool(oRow("HasLotSer"))

                    oLI.PopulateItemVendorInfo(Nlz(oRow("OrderIncrement"), 0), Nlz(oRow("MinOrder"), 0))

                    oLI.StyleMatrixID = Nlz(oRow("POIMatrixID"), 0)

                    Dim ii As ItemInfo = oLI.SDItemInfo

                    'set the account, set the first fiund as default
                    With ii.DftAccounts
                        .AssetAccount = Nlz(oRow("AssetAccountRef"), 0)
                        .COGSAccount = Nlz(oRow("COGSAccountRef"), 0)
                        .IncomeAccount = Nlz(oRow("SalesAccountRef"), 0)
                        .ExpenseAccount = Nlz(oRow("ExpenseAccountRef"), 0)

                    End With

                    oLI.SDItemInfo = ii
                    oLI.IsSerialized = CBool(oRow("HasLotSer"))
                    ' The sequence number it was loaded under; SaveItem compares it with the new
                    ' display order.
                    oLI.PrevLineNo = CInt(oRow("POISeqNo"))

                    m_objFlds.LoadValues(oRow, oLI.CustomFieldTable, oLI)

                    iLineCntr = oRow("POISeqNo")
                End If

                If dDateCntr <> oRow("SOIDShipDate") Then
                    'If the date cntr is not set, then this is the first line, otherwise get
                    'the current date for subsequently retreived rows.
                    iSDate = oLI.ShipDates.Add(oRow("SOIDShipDate"), 1)
                    iSDate.ShipDate = oRow("SOIDShipDate")
                    iSDate.Index = CInt(oRow("SOIDCntr"))

                    dDateCntr = oRow("SOIDShipDate")

                End If

                ' Every row adds one ship-to under the current ship date, with quantities
                ' converted through the line's conversion rate.
                iShipTo = iSDate.ShipToAddr.Add(1, 0)
                iShipTo.QtyOrdered = GetDisplayQty(oLI.ConversionRate, oRow("SOILQuantity"))
                iShipTo.QtyShipped = GetDisplayQty(oLI.ConversionRate, oRow("SOILShipped"))
                iShipTo.Index = CInt(oRow("SOILCntr"))

            Next

            sSQL = " exec sp_LoadDep " & DocNo & "," & TranType

            oRSD = objHelper.GetDataSet(sSQL)

            If DsTableHasRows(oRSD) Then
                For Each oRow In oRSD.Tables(0).Rows
                    ' Remaining balance is ordered minus shipped, floored at zero: 10 ordered and
                    ' 12 shipped gives 0, not -2.
                    dBalQty = oRow("Ordered") - oRow("Shipped")

                    If dBalQty < 0 Then dBalQty = 0

                    ' Each dependency is attached to the ship date found by its source line number
                    ' and source date, so those must match a loaded line and date.
                    LineItems.Item(oRow("SourceLineNo")).ShipDates.Item(oRow("SourceDate")).Dependency.Add(LoadDep(True, oRow("DepID"), oRow("SourceID"), oRow("SourceTranType"), oRow("SourceDate"), _
                                    oRow("SourceLineNo"), oRow("DepItemID"), oRow("TargetID"), oRow("TargetTranType"), oRow("TargetDate"), oRow("TargetLineNo"), _
                                    GetDisplayQty(LineItems.Item(oRow("SourceLineNo")).ConversionRate(), oRow("Quantity")), oRow("Locked"), GetDisplayQty(LineItems.Item(oRow("SourceLineNo")).conversionRate, dBalQty)))

                Next
            End If

            ' Set only after all rows are in, so the direct field loads above do not go through
            ' change tracking.
            m_IsLoaded = True

            ResetConvRate()
            ' Clears the change flags raised while building the lines, so a fresh load reports no
            ' changes.
            ResetHasChanged(False)
            m_IsNew = False

            ' Makes this order the session's shared object.
            UpdateHeaderInfo()

            Return Me

        Catch ex As System.Exception
            Throw ex
        Finally
            oRS = Nothing
            oRSD = Nothing
            oLI = Nothing
            iShipTo = Nothing
            objHelper.CloseConnection()
            iSDate = Nothing
        End Try
    End Function

    Public Function Save() As Boolean

        Dim sSQL As String
        Dim dA As SqlDataAdapter
        Dim oRSAdapt As SqlDataAdapter
        Dim bSaveTried As Boolean
        Dim oConn As SqlConnection = Nothing
        Dim iChild As Dep
        Dim objSQL As New SQLHelper
        Dim myRow As DataRow
        Dim myDataSet As New DataSet
        Dim myItemDataSet As New DataSet
        Dim oLI As OrderLineItem

        Dim iCurrLine As Integer
        Dim iTotItems As Integer
        Dim iLineCntr As Integer
        Dim dDate As ItemShipDate
        Dim iShipTo As ItemShipTo
        Dim bEmail As Boolean
        Dim oTran As SqlTransaction = Nothing

        Save = False

        ' Returns True before validation when nothing changed, so an unchanged order always saves
        ' successfully.
        If Not HasChanged() Then Return True
        If Not Validate() Then Exit Function

        oConn = objSQL.Connection
        oTran = objSQL.BeginTrans("SAVE_PO", oConn)
        ' Marks that a transaction is open, so the catch block knows a rollback is needed.
        bSaveTried = True

        ' These are Shared per thread, so they hold the connection and transaction of the most
        ' recent Save on this thread. OnRowUpdatedSaveItem reads them to fetch the new POICntr inside the same
        ' transaction.
        SaveConn = oConn
        SaveTran = oTran

        Try
            If m_IsNew Then
                ' A new order without a number, or whose number is already taken, gets the next
                ' number inside the transaction; SetNextDocNo then records the chosen number for
                ' this TranType.
                If m_DocNo = 0 Then
                    m_DocNo = cDAL.GetNextDocNo(m_TranType, oConn, oTran)
                Else
                    If IsUniqueDocNo(m_TranType, m_DocNo, False, oConn, oTran) = False Then
                        m_DocNo = cDAL.GetNextDocNo(m_TranType, oConn, oTran)
                    End If
                End If

                SetNextDocNo(m_TranType, m_DocNo, oConn, oTran)
            Else
                Nav.LastDocNo = m_DocNo
                ' Concurrency check: if the stored last-modified time is later than the one read
                ' at Load, someone else saved in between and the save is refused.
                If mRecInfo.ModifiedDate < Nav.LastModified(oConn, oTran) Then
                    Throw New Exception(GetErrorTextFromResource(546))
                End If
            End If


            sSQL = " SELECT * FROM tblPO WHERE POID = " & m_DocNo & " AND POTranID = " & m_TranType
            dA = objSQL.Execute_Command_Adapter(sSQL, oConn, oTran)
            dA.Fill(myDataSet)

            Dim iHeaderRow As Integer = 0
            If m_IsNew Then
                ' For a new order the appended row's index equals the row count before adding,
                ' which is 0 when no header row exists yet.
                iHeaderRow = myDataSet.Tables(0).Rows.Count
                myRow = myDataSet.Tables(0).NewRow()
                myDataSet.Tables(0).Rows.Add(myRow)
            Else
                ' An existing order writes to the last header row returned.
                iHeaderRow = myDataSet.Tables(0).Rows.Count - 1
            End If

            ' For an existing order an empty result means the header row is gone, so the save
            ' stops with error 532.
            If Not DsTableHasRows(myDataSet) Then Throw New Exception(GetErrorTextFromResource(532))

            sSQL = " SELECT * FROM tblPOItem WHERE POIPOID = " & m_DocNo & " AND POITranID = " & m_TranType
            oRSAdapt = objSQL.Execute_Command_Adapter(sSQL, oConn, oTran)
            oRSAdapt.Fill(myItemDataSet)
            If Not m_IsNew Then
                ' An existing order must still have item rows; an empty item table stops the save.
                If Not DsTableHasRows(myItemDataSet) Then Throw New Exception(GetErrorTextFromResource(532))
            End If

            myDataSet.Tables(0).Rows(iHeaderRow).Item("POID") = m_DocNo
            myDataSet.Tables(0).Rows(iHeaderRow).Item("POTranID") = m_TranType
            myDataSet.Tables(0).Rows(iHeaderRow).Item("POVendorID") = m_Vendor.ID
            myDataSet.Tables(0).Rows(iHeaderRow).Item("POPayToID") = m_PayTo
            myDataSet.Tables(0).Rows(iHeaderRow).Item("POCustomerID") = Ztn(Me.Customer)
            myDataSet.Tables(0).Rows(iHeaderRow).Item("POFOB") = Ztn(m_FOB)
            myDataSet.Tables(0).Rows(iHeaderRow).Item("POLocationID") = m_Location
            myDataSet.Tables(0).Rows(iHeaderRow).Item("POCustomerShipToID") = Ztn(m_ShipTo)
            myDataSet.Tables(0).Rows(iHeaderRow).Item("POOrderDate") = m_DocDate
            myDataSet.Tables(0).Rows(iHeaderRow).Item("POShipDate") = m_ShipDate
            myDataSet.Tables(0).Rows(iHeaderRow).Item("POShipMethodID") = Ztn(m_ShipMethod)
            myDataSet.Tables(0).Rows(iHeaderRow).Item("PODescription") = Ztn(m_Memo)
            myDataSet.Tables(0).Rows(iHeaderRow).Item("POCreatedBy") = Ztn(m_PreparedBy)
            myDataSet.Tables(0).Rows(iHeaderRow).Item("POCustomerShipToID") = Ztn(m_ShipTo)
            myDataSet.Tables(0).Rows(iHeaderRow).Item("POSent") = m_Sent
            myDataSet.Tables(0).Rows(iHeaderRow).Item("POSyncQB") = m_SyncQB
            myDataSet.Tables(0).Rows(iHeaderRow).Item("POCustomerPO") = Ztn(m_CustomerPO)
            myDataSet.Tables(0).Rows(iHeaderRow).Item("POClassID") = Ztn(m_Class)
            myDataSet.Tables(0).Rows(iHeaderRow).Item("POFromRFPID") = Ztn(POFromRFPID)

            myDataSet.Tables(0).Rows(iHeaderRow).Item("POFXRate") = mFX.ExchangeRate
            myDataSet.Tables(0).Rows(iHeaderRow).Item("POCurrencyID") = Ztn(mFX.ID)

            ' This time is written to the row and becomes the basis of the next concurrency check.
            mRecInfo.ModifiedDate = Now
            mRecInfo.ModifiedBy = Nlz(m_objUser("UserName"), "")

            myDataSet.Tables(0).Rows(iHeaderRow).Item("POLastModified") = mRecInfo.ModifiedDate
            myDataSet.Tables(0).Rows(iHeaderRow).Item("POLastModifiedBy") = mRecInfo.ModifiedBy

            If m_IsNew Then
                ' A new order's creation stamp is the same as its first modification stamp.
                mRecInfo.CreatedDate = mRecInfo.ModifiedDate
                mRecInfo.CreatedBy = mRecInfo.ModifiedBy

                myDataSet.Tables(0).Rows(iHeaderRow).Item("POCreatedDate") = mRecInfo.CreatedDate
                myDataSet.Tables(0).Rows(iHeaderRow).Item("POCreatedByUser") = mRecInfo.CreatedBy
            End If

            m_objFlds.SaveValues(myDataSet, 0, iHeaderRow, CustomFieldTable, Me)

            ' Writes the header row before any line rows.
            If Not objSQL.Update_Adapter(dA, myDataSet.Tables(0)) Then
                Throw New Exception("Error Saving PurchaseOrder. Module Save")
            End If

            ' Dependency bookkeeping is reset inside the same transaction before lines are
            ' rewritten.
            LineItems.ResetDeps(False, oConn, oTran)

            'delete the items that were deleted from the user interface.
            For Each oDelItem As OrderLineItem In LineItems.DeletedItems
                ' After each delete the item table is read again, so the data set used by SaveItem
                ' holds only the rows that remain.
                sSQL = " DELETE FROM tblPOItem  WHERE POIPOID = " & m_DocNo & _
                   " AND POITranID = " & m_TranType & " AND POICntr = " & oDelItem.Index
                objSQL.ExecNonQuery(sSQL, oConn, oTran)
                sSQL = " SELECT * FROM tblPOItem WHERE POIPOID = " & m_DocNo & " AND POITranID = " & m_TranType
                oRSAdapt = objSQL.Execute_Command_Adapter(sSQL, oConn, oTran)
                myItemDataSet = Nothing
                myItemDataSet = New DataSet
                oRSAdapt.Fill(myItemDataSet)
            Next

            iTotItems = LineItems.Count

            ' Existing lines (nonzero Index) are saved first in position order; the loop below
            ' then inserts the new lines, numbered by their position.
            SaveCurrentItems(1, myItemDataSet, oRSAdapt, oConn, oTran)

            'save the remaining items.
            For iLineCntr = 1 To iTotItems
                'In case a group item was added to the item reprinting the items
                'will make sure all items are saved to the table
                oLI = LineItems.Item(iLineCntr)
                If oLI.Index = 0 Then
                    SaveItem(oRSAdapt, myItemDataSet, oLI, iLineCntr, oConn, oTran)
                End If
            Next

            ' Commits header and lines together; everything after this point runs outside the
            ' transaction.
            objSQL.CommitTrans(oTran)

            'at this point the save po was successful, we only need to update the write off qty.

            UpdatePrevDepQty()
            ' Cleared right after the commit, so a failure in the sales order updates below is
            ' still rethrown but causes no rollback.
            bSaveTried = False
            m_IsNew = False
            ' Goes through the HasChanged setter, which clears both the header and line flags.
            HasChanged = False
            Save = True

            'Update the associated SO:
            '
            ' Only when 
            ' 1) SO is create from the same PO - must tie to a specific PO
            ' 2) update the dep
            ' 
            Dim so As SalesOrder
            ' For each sales-order dependency whose collection is flagged UpdateSO, the linked
            ' sales order is loaded, its matching line and ship date get the dependency's Required
            ' quantity, and it is saved.
            For Each oLI In LineItems
                For Each dDate In oLI.ShipDates
                    For Each iChild In dDate.Dependency
                        If dDate.Dependency.UpdateSO = True _
                            And iChild.TranType = NC_TranType.NC_TranType_SalesOrder Then 'For now
                            'update SO
                            'you need to update this class directly. Update SO will not work
                            ' Because Load() will blow away all the current PO information
                            ' i.e. the one that you would have call Save() on the parent
                            ' class to save.

                            so = SalesOrderEdit(NC_TranType.NC_TranType_SalesOrder, iChild.DocNo, m_objUser, TicketField, m_objPrefs, m_objFlds)
                            so.Activate()
                            'iChild.Required is the amount has been changed. So update this Dep and save the so
                            so.LineItems.Item(iChild.LineNo).ShipDates.Item(iChild.ShipDate).QtyOrdered = iChild.Required
                            so.Save()
                        End If
                    Next
                Next
            Next

            ' Makes this order the session's shared object again after the sales order work.
            Activate()

        Catch ex As Exception
            If bSaveTried Then
                ' Rolls back only if the transaction was opened and not yet committed.
                objSQL.RollBack("SAVE_PO", oTran)
                bSaveTried = False
            End If
            ' The message is prefixed with the module name before being rethrown.
            Throw New Exception("PurchaseOrder:Save-" & ex.Message)
        Finally
            oLI = Nothing
            dDate = Nothing
            iShipTo = Nothing
            myDataSet = Nothing
            myItemDataSet = Nothing
            If Not oConn Is Nothing Then
                oConn.Close()
            End If
            oConn = Nothing
            oTran = Nothing
            objSQL.CloseConnection()
            ' Runs on every exit, so the session points at this order even after a failure.
            Activate()
        End Try
    End Function

    ''' <summary>
    ''' Saves lines that already have a row (nonzero Index) from currLine on, in position order.
    ''' When a line's previous sequence number is lower than its current position and more lines
    ''' follow, the later lines are saved first by recursion. For example, with three lines and the
    ''' line at position 2 previously numbered 1, position 3 is saved before position 2.
    ''' </summary>
    Private Sub SaveCurrentItems(ByRef currLine As Integer, ByRef dsItems As DataSet, Optional ByRef adpPOI As SqlDataAdapter = Nothing, Optional ByRef Conn As SqlConnection = Nothing, Optional ByRef Tran As SqlTransaction = Nothing)
        Dim iCnt1 As Integer
        Dim oLI As OrderLineItem
        Dim iTotItems As Integer

        iTotItems = LineItems.Count

        For iCnt1 = currLine To iTotItems
            'In case a group item was added to the item reprinting the items
            'will make sure all items are saved to the table
            oLI = LineItems.Item(iCnt1)
            If oLI.Index <> 0 Then
                If oLI.PrevLineNo < iCnt1 And LineItems.Count > iCnt1 Then
                    SaveCurrentItems(iCnt1 + 1, dsItems, adpPOI, Conn, Tran)
                End If
                SaveItem(adpPOI, dsItems, oLI, iCnt1, Conn, Tran)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes one line to tblPOItem, then its ship dates, dependencies and ship-to allocations. It
    ''' uses the caller's connection and transaction when both are given.
    ''' </summary>
    Private Sub SaveItem(ByRef adPOI As SqlDataAdapter, ByRef dsPOI As DataSet, ByRef i As OrderLineItem, ByRef DispOrd As Integer, Optional ByRef Conn As SqlConnection = Nothing, Optional ByRef Tran As SqlTransaction = Nothing)
        Dim iChild As Dep
        Dim objSQL As SQLHelper
        Dim dsDep As DataSet
        Dim rowArr() As DataRow
        Dim myRowI As DataRow
        Dim viewI As DataView = Nothing
        Dim bIsNew As Boolean = False
        Dim sSQL2 As String
        Dim dDate As ItemShipDate
        Dim shp As ItemShipTo

        ' Whether a caller connection and transaction were passed decides how the helper is built
        ' and which row-updated handler is attached.
        If Not IsNothing(Conn) And Not IsNothing(Tran) Then
            objSQL = New SQLHelper(False)
        Else
            objSQL = New SQLHelper(True)
        End If

        Try
            If dsPOI.Tables.Count <> 0 Then
                viewI = dsPOI.Tables(0).DefaultView
            End If

            ' Index 0 means the line has no row yet, so a new row is built; otherwise the loaded
            ' row with that POICntr is reused.
            If i.Index = 0 Then
                'Line is New
                myRowI = viewI.Table.NewRow()
                bIsNew = True
            Else
                rowArr = viewI.Table.Select("POICntr=" & i.Index)
                If rowArr.Length = 0 Then
                    'this should never happen
                    myRowI = viewI.Table.NewRow()
                    bIsNew = True
                Else
                    myRowI = rowArr(0)
                End If
            End If

            myRowI("POIPOID") = m_DocNo
            myRowI("POITranID") = m_TranType
            myRowI("POIItemID") = i.ItemID 'ID
            myRowI("POISeqNo") = DispOrd
            myRowI("POIDescription") = Ztn(i.Description)
            myRowI("POIUOMID") = i.UOM
            myRowI("POIConversionRate") = i.ConversionRate
            ' The cost is converted back through the conversion rate and exchange rate into the
            ' stored per-unit amount, the reverse of what Load does.
            myRowI("POICostPer") = GetSaveFX(GetSaveAmount(i.ConversionRate, i.Cost), mFX.ExchangeRate)
            myRowI("POIComment") = Ztn(i.Comment)
            myRowI("POIIsCleared") = i.IsCleared
            ' The line's display order follows its position in this save.
            i.DisplayOrder = DispOrd
            myRowI("POIMatrixID") = Ztn(i.StyleMatrixID)

            m_objFlds.SaveValues(myRowI, i.CustomFieldTable, i)

            If bIsNew Then
                viewI.Table.Rows.Add(myRowI)
            End If

            If Not IsNothing(Conn) And Not IsNothing(Tran) Then
                ' The handler writes the inserted row's identity into POICntr, so the new key is
                ' read back into i.Index below.
                AddHandler adPOI.RowUpdated, AddressOf OnRowUpdatedSaveItem
            Else
                AddHandler adPOI.RowUpdated, AddressOf OnRowUpdated_SaveItem
            End If

            ' Update_Adapter writes every pending row in the item table, not only this line.
            If Not objSQL.Update_Adapter(adPOI, dsPOI.Tables(0)) Then
                Throw New Exception("Error in PurchaseOrder:SaveItem")
            End If

            If i.PrevLineNo <> (DispOrd & i.Index) And i.QtyShipped <> 0 Then
                ' Bill lines that point at this PO line by its previous sequence number are moved
                ' to DispOrd, matched by PO, TranType and item.
                sSQL2 = " UPDATE tblBillItem SET BItemPOSeqNo = " & DispOrd & " WHERE BItemPOID=" & m_DocNo & " AND BItemPOTranID=" & m_TranType & " AND BitemItemID=" & i.ItemID & " AND BItemPOSeqNo=" & i.PrevLineNo
                If Not IsNothing(Conn) And Not IsNothing(Tran) Then
                    objSQL.ExecNonQuery(sSQL2, Conn, Tran)
                Else
                    objSQL.ExecNonQuery(sSQL2)
                End If
            End If

            ' After an insert this is the key the row-updated handler filled in; later rows for
            ' this line refer to it.
            i.Index = myRowI("POICntr")

            ' Ship dates removed in the UI are deleted by row counter before the remaining dates
            ' are written.
            For Each dDate In i.ShipDates.DeletedItems
                sSQL2 = "DELETE FROM tblSalesOrderShipDate WHERE SOIDCntr=" & dDate.Index
                If Not IsNothing(Conn) And Not IsNothing(Tran) Then
                    objSQL.ExecNonQuery(sSQL2, Conn, Tran)
                Else
                    objSQL.ExecNonQuery(sSQL2)
                End If
            Next

            For Each dDate In i.ShipDates

                ' The stored procedure gets the date's current Index, which is 0 for a new date,
                ' and returns the row identity in Ident.
                sSQL2 = "exec sp_SaveShipDate " & dDate.Index & "," & m_DocNo & "," & m_TranType & "," & i.ItemID & "," & DispOrd & "," & FixField(dDate.ShipDate, NCFieldType.ncDate)

                If Not IsNothing(Conn) And Not IsNothing(Tran) Then
                    dsDep = objSQL.GetDataSet(sSQL2, Conn, Tran)
                Else
                    dsDep = objSQL.GetDataSet(sSQL2)
                End If

                ' Stores the identity so later saves update the same row.
                dDate.Index = dsDep.Tables(0).Rows(0)("Ident")

                For Each iChild In dDate.Dependency
                    ' Each dependency is saved with the ship date it belongs to and the line's
                    ' conversion rate.
                    SaveDep(True, iChild.Index, m_DocNo, m_TranType, dDate.ShipDate, DispOrd, iChild, i.ConversionRate, Conn, Tran)
                Next

                For Each shp In dDate.ShipToAddr.DeletedItems
                    If Not IsNothing(Conn) And Not IsNothing(Tran) Then
                        objSQL.ExecNonQuery(" DELETE FROM tblSalesOrderItemLoc WHERE SOILCntr = " & shp.Index, Conn, Tran)
                    Else
                        objSQL.ExecNonQuery(" DELETE FROM tblSalesOrderItemLoc WHERE SOILCntr = " & shp.Index)
                    End If
                Next

                For Each shp In dDate.ShipToAddr
                    ' Quantities are converted back through the line's conversion rate before
                    ' being passed to the stored procedure.
                    sSQL2 = "exec sp_SaveShipTo " & shp.Index & "," & m_DocNo & "," & m_TranType & "," & i.ItemID & "," & DispOrd & "," & FixField(dDate.ShipDate, NCFieldType.ncDate) & ",0," & GetSaveQty(i.ConversionRate, shp.QtyOrdered) & "," & GetSaveQty(i.conversionRate, shp.QtyShipped) & ",0"
                    dsDep = objSQL.GetDataSet(sSQL2, Conn, Tran)
                    If DsTableHasRows(dsDep) Then
                        ' The returned identity is stored back when present, so the next save
                        ' updates this ship-to row.
                        shp.Index = dsDep.Tables(0).Rows(0)("Ident").ToString()
                    End If
                Next

            Next

            ' The next save compares against the order saved now.
            i.PrevLineNo = i.DisplayOrder()
        Catch ex As System.Exception
            Throw ex
        Finally
            ' A helper is closed here only when the caller did not supply a connection; a
            ' caller-owned connection stays open for the rest of its transaction.
            If Conn Is Nothing Then
                objSQL.CloseConnection()
            End If
        End Try

    End Sub


    ''' <summary>
    ''' Sets the header flag and the line-item flag to the same value.
    ''' </summary>
    Friend Sub ResetHasChanged(ByRef bValue As Boolean)
        m_HasChanged = bValue
        LineItems.HasChanged = (bValue)
    End Sub

    Private Sub ResetConvRate()
        Dim iLine As OrderLineItem

        For Each iLine In LineItems
            ' Reassigning the value runs each line's ConversionRate setter again after lines are
            ' built.
            iLine.ConversionRate = iLine.ConversionRate
        Next
    End Sub

    ''' <summary>
    ''' Resets every field to new-document defaults and marks the object new. It is called at the
    ''' start of Load and AddNew, and ends by making this object the session's shared object.
    ''' </summary>
    Friend Sub Clear()
        mFX = Nothing
        ' A new currency object at rate 1 replaces the old one, so Load or the Vendor setter has
        ' to supply any other currency.
        mFX = New aoCurrency
        mFX.ExchangeRate = 1

        m_DocNo = 0
        m_ShipDate = Today
        m_DocDate = Today
        m_ShipTo = 0
        m_Customer = New Customer(TicketField, m_objPrefs, m_objFlds)
        m_Memo = ""
        m_PreparedBy = ""
        If Nlz(m_objUser("LocID"), 0) = 0 Then
            m_Location = 10
        Else
            m_Location = Nlz(m_objUser("LocID"), 0)
        End If

        m_FOB = ""
        m_IsLoaded = False
        m_HasChanged = False
        ' Without the approval preference a new order starts as sent; with it, a new order starts
        ' unsent until approved.
        m_Sent = Not CBool(m_objPrefs("PORequireApproval", False))
        m_Vendor = Nothing
        m_Vendor = New Vendor(TicketField, m_objPrefs, m_objFlds)
        m_PayTo = 0
        m_ShipMethod = 0
        m_POFromRFPID = 0
        m_SyncQB = False
        m_QB.ID = ""
        m_QB.EditSeq = ""
        m_QB.Number = ""
        m_Items = Nothing
        m_Items = New OrderLineItems(TicketField, m_objPrefs, m_objFlds)
        ' Lines are given this order as their parent.
        m_Items.Parent = Me

        mRecInfo.ModifiedBy = Nlz(m_objUser("UserName"), "")
        mRecInfo.CreatedBy = mRecInfo.ModifiedBy
        mRecInfo.ModifiedDate = Now
        mRecInfo.CreatedDate = Now

        ' Load and AddNew both start from here; Load sets it back to False once rows are in.
        m_IsNew = True

        m_Factor = 1

        UpdateHeaderInfo()
    End Sub

    Public Sub Activate()

        UpdateHeaderInfo()

    End Sub

    ''' <summary>
    ''' Other code reaches the active document through the session's objShare, and the Sent setter
    ''' checks that object's IsLoaded.
    ''' </summary>
    Friend Sub UpdateHeaderInfo()
        Dim objSess As SessionObjects = App.Sessions(TicketField)

        objSess.objShare = Me
    End Sub

    Public Function AddNew(ByRef TranType As NC_TranType) As PurchaseOrder
        ' RFP and any non-PO type are checked against RFP rights; PO against PO rights.
        If TranType = NC_TranType.NC_TranType_PO Then
            If Not m_objUser.HasPermission(NC_TranType.NC_TranType_PO, AccessLevel.FULL) Then
                Logging.WriteToEventLog("PO:AddNew1", "aoweb", EventLogEntryType.Error)

                RaiseError(524, "PurchaseOrder:AddNew")
            End If
        Else
            If Not m_objUser.HasPermission(NC_TranType.NC_TranType_RFP, AccessLevel.FULL) Then
                Logging.WriteToEventLog("PO:AddNew2", "aoweb", EventLogEntryType.Error)

                RaiseError(524, "PurchaseOrder:AddNew")
            End If
        End If

        Clear()

        ' Set directly, so the TranType setter's PO/RFP check and its Nav update do not run here.
        m_TranType = TranType

        ' With m_DocNo at zero after Clear, the DocNo setter draws the next number; Save checks it
        ' again for uniqueness.
        DocNo = 0

        ' Marked loaded before the change flags are reset, so edits after AddNew are tracked.
        m_IsLoaded = True

        ResetConvRate()
        ResetHasChanged(False)
        UpdateHeaderInfo()

        colCF = New Collection

        Return Me
    End Function

    'Preps an item list for receiving of Returns
    Public Function Receive(Optional ByRef Action As String = "Receive", Optional ByRef ForShipDate As ItemShipDates = Nothing) As ReceiveItems
        ' Only the "Receive" action is accepted here, so this path always builds a bill.
        If Action <> "Receive" Then
            Throw New Exception(GetErrorTextFromResource(521) & " - PurchaseOrder:Receive")
        End If

        Return PrepareReceiveItems(Action, ForShipDate)

    End Function

    ''' <summary>
    ''' Builds a receipt from this order's open lines: header values are copied, then each uncleared
    ''' line and ship date becomes a fill line holding the remaining quantity.
    ''' </summary>
    Private Function PrepareReceiveItems(Optional ByVal sAction As String = "Receive", Optional ByVal ForShipDate As ItemShipDates = Nothing) As ReceiveItems

        Dim bIsFirst As Boolean
        Dim iShpTo As ItemShipTo
        Dim rec As ReceiveItems
        Dim rli As FillLineItem
        Dim lLnCntr As Long
        Dim took As Boolean
        Dim olItm As OrderLineItem
        Dim q As Double

        Dim iNewType As NCDataTypes.NC_TranType
        Dim d As ItemShipDate

        Dim oRD As New DependencyInfo

        rec = New ReceiveItems(TicketField, m_objPrefs, m_objFlds)

        ' An RFP cannot be received against.
        If m_TranType = NC_TranType.NC_TranType_RFP Then
            Throw New Exception(GetErrorTextFromResource(521) & " - PurchaseOrder:Receive" & " - You cannout Receive/Return against an RFP")
        End If

        ' 4/21/05 - Make sure the transaction has been sent before receiving against it
        If m_Sent = False Then
            Throw New Exception(GetErrorTextFromResource(555) & " - PurchaseOrder:PrepareReceiveItems")
        End If


        If sAction = "Receive" Then
            ' "Receive" gives a bill; any other action gives a credit memo.
            iNewType = NC_TranType.NC_TranType_Bill
        Else
            iNewType = NC_TranType.NC_TranType_CreditMemo
        End If

        rec.AddNew(iNewType)
        ' rec.IsLoaded is held False while its header values are copied, set True only around the
        ' Quantity assignment below, and True again at the end.
        rec.IsLoaded = False

        ' With a stored currency only its ID is copied; otherwise the receipt is given this
        ' order's own currency object.
        If Not mFX.ID = 0 Then
            rec.FX.ID = mFX.ID
        Else
            rec.FX = mFX
        End If

        rec.TranType = iNewType
        rec.Vendor = Vendor()
        rec.PayTo = PayTo()
        rec.ReceiveDate = Date.Now
        rec.Location = m_Location
        rec.FromPurchaseOrder = True
        rec.ShipMethod = m_ShipMethod
        rec.PayTo = PayTo
        m_objFlds.CopyCustomFields(CustomFieldTable, Me, rec.CustomFieldTable, rec)
        lLnCntr = 1
        ' The line counter goes up for every line, cleared or not, so LineNo matches the line's
        ' position in LineItems.
        For Each olItm In LineItems
            'stop auto fill on everyline.
            took = True
            If Not olItm.IsCleared() Then
                For Each d In olItm.ShipDates
                    took = True
                    ' When ForShipDate is given, only ship dates listed in it are taken.
                    If Not (ForShipDate Is Nothing) Then
                        With d
                            If ForShipDate.Exists(.ShipDate()) = False Then
                                took = False
                            End If
                        End With
                    End If

                    If took Then

                        rli = Nothing
                        rli = New FillLineItem(rec.LineItems)
                        rli.SOItemInfo = olItm.SDItemInfo
                        rli.Description = olItm.Description
                        rli.Cost = olItm.Cost
                        rli.ItemID = olItm.ItemID

                        ' Comments are copied unless the CopyPOComment preference is False.
                        If m_objPrefs("CopyPOComment", True) = True Then
                            rli.Comment = olItm.Comment
                        End If

                        With olItm
                            ' Counted items get the item's default bin for the receipt's location.
                            If IsItemCounted(.ItemType) Then
                                'go to bin.  load the default bin and change the default
                                With rli.FillBins
                                    .DefaultBin = GetDefaultBin(rli.ItemID, rec.Location)
                                    rli.FillBins.Add(rli.FillBins.DefaultBin)
                                End With
                            End If
                        End With

                        m_objFlds.CopyCustomFields(olItm.CustomFieldTable, olItm, rli.CustomFieldTable, rli)

                        oRD.DocNo = m_DocNo
                        oRD.LineNo = lLnCntr

                        ' Only the first ship-to of each date is used.
                        For Each iShpTo In d.ShipToAddr
                            oRD.ShiptoID = iShpTo.ShipToAddr

                            'When making a bill based on a credit memo, a bill line cannot have the same lotordnr, as such, the full qty will be parked in a new line
                            q = iShpTo.QtyOrdered - iShpTo.QtyShipped
                            If iNewType = NC_TranType.NC_TranType_CreditMemo Then
                                q = q
                            End If

                            rec.IsLoaded = True
                            ' The receipt quantity is pre-filled unless the POAutoFillOnReceive
                            ' preference is off or the item is serialized.
                            If m_objPrefs("POAutoFillOnReceive", True) = True And olItm.IsSerialized = False Then
                                rli.Quantity = q
                            End If
                            rec.IsLoaded = False

                            rli.QtyOrdered = iShpTo.QtyOrdered
                            rli.ShippedPrev = iShpTo.QtyShipped
                            oRD.ShipDate = d.ShipDate()
                            Exit For
                        Next

                        oRD.TranType = m_TranType
                        rli.OrderRef = oRD
                        rli.IsSerialized = olItm.IsSerialized
                        rli.StyleMatrixID = olItm.StyleMatrixID

                        ' Lines with nothing left to receive are not added: 10 ordered and 10
                        ' shipped gives 0 and is skipped.
                        If q <> 0 Then
                            rec.LineItems.Add(rli)
                        End If
                    End If
                Next
            End If
            lLnCntr = lLnCntr + 1

        Next

        rec.IsLoaded = True
        ' Marked changed so the receipt can be saved as new.
        rec.HasChanged = True

        Return rec

    End Function

    ''' <summary>
    ''' Turns this RFP into a new purchase order. A PO number is reserved, saved on the RFP row as
    ''' POFromRFPID, and then this same object is reset to become the PO.
    ''' </summary>
    Public Function GetPOFromRFP() As PurchaseOrder

        GetPOFromRFP = New PurchaseOrder(TicketField, m_objPrefs, m_objFlds)
        Dim iDocNo As Integer

        If m_TranType <> NC_TranType.NC_TranType_RFP Then
            RaiseError(521, "GetPOFromRFP")
        End If

        ' The number is reserved before the RFP save so the RFP row records it.
        iDocNo = cDAL.GetNextDocNo(6)

        m_POFromRFPID = iDocNo
        ' Forces Save to run even when nothing else changed.
        HasChanged = True
        Save()
        m_POFromRFPID = 0
        m_IsNew = True
        ' Clears the row keys on ship dates and ship-tos so they are inserted as new rows under
        ' the new PO.
        CloneHelper(m_Items)

        ' The returned object is this instance, so any reference the caller held to the RFP now
        ' describes the PO.
        GetPOFromRFP = Me

        With GetPOFromRFP
            .TranType = NC_TranType.NC_TranType_PO
            ' Goes through the DocNo setter, which checks the reserved number is unique for the PO
            ' type.
            .DocNo = iDocNo
            .HasChanged = True
            ' Goes through the Sent setter, so the approval preference and the user's approval
            ' permission apply.
            .Sent = True
        End With

    End Function


    Friend Sub CloneHelper(ByRef oi As OrderLineItems)
        Dim iLine As OrderLineItem
        Dim d As ItemShipDate
        Dim s As ItemShipTo

        ' Takes over the given collection and makes this order its parent.
        m_Items = oi
        m_Items.Parent = Me

        For Each iLine In m_Items
            ' Each line starts uncleared; shipped quantities, row indexes and dependencies are
            ' reset below.
            iLine.IsCleared = False

            For Each d In iLine.ShipDates
                For Each s In d.ShipToAddr
                    s.Index = 0
                    s.QtyShipped = 0
                Next
                d.Index = 0
                ' A fresh collection drops every dependency carried over from the source document.
                d.Dependency.Coltn = New Collection
            Next
        Next

    End Sub

    ''' <summary>
    ''' Runs after the commit: dependencies whose quantity reached zero are dropped, and the rest
    ''' record their quantity as PrevQuantity for the next save to compare against.
    ''' </summary>
    Private Function UpdatePrevDepQty() As Boolean
        Dim iDate As ItemShipDate
        Dim iChild As Dep
        Dim iLine As OrderLineItem

        For Each iLine In LineItems
            For Each iDate In iLine.ShipDates
                For Each iChild In iDate.Dependency
                    If iChild.Quantity = 0 Then
                        'We removed the entire dep on the original po
                        iDate.Dependency.Coltn.Remove(iChild.Key)
                    Else
                        iChild.PrevQuantity = iChild.Quantity
                    End If
                Next
            Next
        Next
    End Function

    Public Sub UpdateReceived()
        Dim objSQL As New SQLHelper
        Try
            ' Recalculates shipped quantities for this document in the stored procedure, on its
            ' own connection outside any save transaction.
            objSQL.ExecNonQuery("exec sp_UpdatePOShipped " & Me.DocNo & "," & Me.TranType)
        Finally
            objSQL.CloseConnection()
        End Try
    End Sub

    Public Function WarnCascadeShipDate(ByRef NewDate As Date) As Boolean
        'iterate through all items
        Return LineItems.WarnCascadeShipDate(NewDate)
    End Function

    Public Sub CascadeShipDate(ByRef NewShipDate As Object)
        LineItems.CascadeShipDate(NewShipDate)
    End Sub

    ''' <summary>
    ''' Handler attached by SaveItem when Save's transaction is in use; it reads the thread's
    ''' SaveConn and SaveTran.
    ''' </summary>
    Private Shared Sub OnRowUpdatedSaveItem(ByVal sender As Object, ByVal args As SqlRowUpdatedEventArgs)
        Dim objSQL As SQLHelper
        Dim iKey As Integer = 0
        Dim oDS As DataSet

        If Not IsNothing(SaveConn) And Not IsNothing(SaveTran) Then
            objSQL = New SQLHelper(False)
        Else
            objSQL = New SQLHelper(True)
        End If

        ' @@IDENTITY must run on the same connection, and inside the same transaction, that
        ' performed the insert to return that row's key.
        If args.StatementType = StatementType.Insert Then
            If Not IsNothing(SaveConn) And Not IsNothing(SaveTran) Then
                oDS = objSQL.GetDataSet("SELECT @@IDENTITY", SaveConn, SaveTran)
            Else
                oDS = objSQL.GetDataSet("SELECT scope_Identity()")
            End If

            ' Any failure converting the returned identity leaves the key at 0.
            If Not oDS Is Nothing And oDS.Tables.Count() > 0 And oDS.Tables(0).Rows.Count() > 0 Then
                Try
                    iKey = oDS.Tables(0).Rows(0)(0).ToString()
                Catch ex As Exception
                    iKey = 0
                End Try
            End If

            ' Only inserts write POICntr; updated rows keep their existing key.
            args.Row("POICntr") = iKey
        End If

    End Sub


    ''' <summary>
    ''' Handler used when SaveItem runs without a caller transaction; it writes the identity into
    ''' POICntr for inserted rows only.
    ''' </summary>
    Private Shared Sub OnRowUpdated_SaveItem(ByVal sender As Object, ByVal args As SqlRowUpdatedEventArgs)
        Dim objSQL As SQLHelper
        Dim iKey As Integer = 0
        Dim oDS As DataSet

        objSQL = New SQLHelper(False)

        If args.StatementType = StatementType.Insert Then
            oDS = objSQL.GetDataSet("SELECT scope_Identity()")

            If Not oDS Is Nothing And oDS.Tables.Count() > 0 And oDS.Tables(0).Rows.Count() > 0 Then
                Try
                    iKey = oDS.Tables(0).Rows(0)(0).ToString()
                Catch ex As Exception
                    iKey = 0
                End Try
            End If

            args.Row("POICntr") = iKey
            objSQL.CloseConnection()
        End If

    End Sub

    Public Function GetCustomerName() As String
        ' After Customer is set to 0 the object is a blank Customer, not Nothing, so its Name is
        ' returned.
        If Not m_Customer Is Nothing Then
            Return m_Customer.Name
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Reprices every line for the current vendor: a vendor-specific cost wins, otherwise the
    ''' item's purchase cost is used.
    ''' </summary>
    Private Function RecostItems() As Boolean
        Dim objHelper As New SQLHelper
        Dim oRS As DataSet
        Dim oRow As DataRow
        Dim item As OrderLineItem
        Dim sSQL As String
        Dim strItems As String = ""

        ' With no lines, no query runs and the function still returns True.
        If LineItems.Count <> 0 Then

            For Each item In Me.LineItems
                strItems += "," & item.ItemID
            Next

            ' Drops the leading comma: item IDs 5 and 7 build ",5,7", which becomes "5,7" for the
            ' IN lists.
            strItems = Mid(strItems, 2)

            ' The right outer join keeps every listed inventory item; NCVendorID is null in a row
            ' when the item has no cost for this vendor.
            sSQL = " SELECT I.NCItemInventoryID, I.PurchaseCost, V.NCVendorID, V.Cost " & _
              " FROM       (SELECT   NCVendorID, Cost, NCItemInventoryID " & _
              " From ItemVendor WHERE (NCVendorID = " & Me.Vendor & " OR  NCVendorID IS NULL) " & _
              " AND (NCItemInventoryID IN (" & strItems & "))) V " & _
              " RIGHT OUTER JOIN  ItemInventory I ON I.NCItemInventoryID=V.NCItemInventoryID " & _
              " WHERE  (I.NCItemInventoryID IN (" & strItems & "))"

            Try
            oRS = objHelper.GetDataSet(sSQL)

            If DsTableHasRows(oRS) Then
                For Each oRow In oRS.Tables(0).Rows
                    For Each item In Me.LineItems
                        ' Rows are matched to lines by item ID, so every line with that item gets
                        ' the same cost.
                        If oRow(0) = item.ItemID Then
                            'use the purchase cost
                            If IsDBNull(oRow(2)) Then
                                'this item is not cross referenced in the item vendor table
                                'use the purchase cost
                                item.Cost = GetDisplayAmount(item.ConversionRate, oRow(1), Me.mFX.ExchangeRate)
                            Else
                                'in this case, the vendor is cross referenced in the item vendor table.
                                'use the vednor's cost
                                item.Cost = GetDisplayAmount(item.ConversionRate, oRow(3), 1)
                            End If
                        End If
                    Next
                Next
            End If

            Finally
                objHelper.CloseConnection()
            End Try
        End If

        oRS = Nothing
        oRow = Nothing

        Return True

    End Function

    Public Function GetRelatedReceivers() As DataTable

        Dim objSQL As SQLHelper = Nothing
        Dim sSQL As String
        Try
            objSQL = New SQLHelper
            ' Each bill with a line pointing at this document number appears once, because of the
            ' GROUP BY.
            sSQL = "SELECT tblBill.BillID, tblBill.BillReceivedDate, tblBill.BillVendorRef, tblLocations.LocLocation, tblBill.BillAmount, tblBill.BillVendorID AS VendorId " & _
                    " FROM         tblBill INNER JOIN " & _
                    " tblBillItem ON tblBill.BillID = tblBillItem.BItemBillID AND tblBill.BillTranID = tblBillItem.BItemBillTranID INNER JOIN " & _
                    " tblLocations ON tblBill.BillLocationID = tblLocations.LocID" & _
                    " WHERE tblBillItem.BItemPOID = " & m_DocNo & _
                    " AND tblBillItem.BItemPOTranID =" & 6 & _
                    " GROUP BY tblBill.BillID, tblBill.BillReceivedDate, tblBill.BillVendorRef, tblLocations.LocLocation, tblBill.BillAmount, tblBill.BillVendorID "

            Return objSQL.GetDataSet(sSQL).Tables(0)
        Catch ex As Exception
            ' Rethrows with the original stack trace; the Finally still closes the helper.
            Throw
        Finally
            If Not objSQL Is Nothing Then
                objSQL.CloseConnection()
            End If
        End Try

    End Function

End Class
