' Holds one receive-items or credit-memo document in memory: a header with vendor, location,
' currency and charge amounts, plus line items that carry bins and lots. Load or AddNew must run
' first, since both go through Clear, which builds the currency object and a fresh line
' collection; after that, property setters record edits through ChangeVal and the m_HasChanged
' flag. Save runs Validate and then, inside one SQL transaction, writes the header, deleted lines,
' existing and new lines with their bin and lot statements, purchase-order shipped totals and the
' transaction record. Item availability is recalculated after commit. Quantities change sign
' through m_Factor between stored and shown values, and costs pass through conversion-rate,
' exchange-rate and charges-spread conversions in both directions.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient

<Serializable()> _
<System.Runtime.InteropServices.ProgId("ReceiveItems_NET.ReceiveItems")> _
Public Class ReceiveItems

    Private Const MODNAME As String = "ReceiveItems"
    Private m_ReceiveDate As DateTime
    Private m_ShipDocRef As String
    Private m_Vendor As Vendor
    Private m_PayTo As Integer
    Private m_FromPO As Boolean
    Private m_Memo As String
    Private m_PreparedBy As String
    Private m_ShipMethod As Integer
    Private m_Location As Integer
    Private m_DocNo As Integer
    Private m_Class As Integer
    ''' <summary>
    ''' Stays False from Clear until Load or AddNew finishes. While it is False, the Location and
    ''' Vendor setters take a plain-assignment branch, so loading does not trigger their change side
    ''' effects (lot removal, PO check, currency reload).
    ''' </summary>
    Private m_IsLoaded As Boolean
    Private m_HasChanged As Boolean
    ''' <summary>
    ''' Holds the value from the last ReadOnly_Renamed read. Most setters pass this field straight
    ''' to ChangeVal, so it reflects permission and QuickBooks state only as of that read. NCOnly
    ''' and Validate read the property, which refreshes the field.
    ''' </summary>
    Private m_ReadOnly As Boolean
    Private m_VerifyNCID As Boolean
    ''' <summary>
    ''' True after Clear and AddNew, False after a successful Load or Save. Save uses it to pick
    ''' between allocating a number plus inserting a header row, and the concurrency check plus
    ''' updating the existing row.
    ''' </summary>
    Private m_IsNew As Boolean
    ''' <summary>
    ''' Sign applied between stored and shown quantities: 1 for bills and -1 for credit memos, set
    ''' by the TranType setter. Example: a credit-memo line stored as -5 loads as 5 and is written
    ''' back as -5.
    ''' </summary>
    Private m_Factor As Short
    Private m_VendorRef As String
    Private m_ReceiveUOM As Integer
    Private m_Packages As Integer
    Private m_Weight As Double
    Private m_Amount As Double
    Private m_Charges As Double
    Private m_VerifyQty As Boolean
    Private m_TranType As NC_TranType
    ''' <summary>
    ''' A non-empty ID here makes the document read-only, blocks setting NC Only and makes Save skip
    ''' average-cost updates.
    ''' </summary>
    Private m_QB As QBRef
    Private m_Items As FillLineItems
    ''' <summary>
    ''' Navigator kept in step with this document's DocNo and TranType. Save sets its LastDocNo and
    ''' compares its LastModified with the loaded modified date to detect another user's save.
    ''' </summary>
    Private Nav As New Scroll()
    Private m_HasBins As Boolean
    ''' <summary>
    ''' Stored as 0 or a positive value, because the setter and Load both apply Math.Abs. Saved to
    ''' BillSyncQB.
    ''' </summary>
    Private m_NCOnly As Short
    Private m_OtherShipping As Double
    Private m_OtherInsurance As Double
    Private m_OtherDuty As Double
    Private m_OtherOther As Double
    Private m_OtherCharges As Double
    Private m_IsShipped As Short
    Private mRecInfo As RecordInfo
    ''' <summary>
    ''' Custom field values for this document. It is Nothing until Load or AddNew creates it, so
    ''' CustomField should not be used before one of them has run.
    ''' </summary>
    Private colCF As Collection
    ''' <summary>
    ''' Created by Clear with an exchange rate of 1 and replaced by the stored currency in Load. The
    ''' ExchangeRate setter and every amount conversion read it, so it must exist before they run.
    ''' </summary>
    Private mFX As aoCurrency
    Private m_Ticket As String
    Private m_objPrefs As PriteNex.CompanyPreference
    Private m_objFlds As PriteNex.CustomFields
    ''' <summary>
    ''' Taken from the session named by the ticket in the constructor. Used for every permission
    ''' check and for the created-by and modified-by names.
    ''' </summary>
    Private objUser As User

    Public Event AutoAllocated()

    Public ReadOnly Property TicketField() As String
        Get
            Return m_Ticket
        End Get
    End Property
    Public ReadOnly Property objprefs() As PriteNex.CompanyPreference
        Get
            Return m_objPrefs
        End Get
    End Property
    Public ReadOnly Property objflds() As PriteNex.CustomFields
        Get
            Return m_objFlds
        End Get
    End Property
    Public Property PayTo() As Integer
        Get
            PayTo = m_PayTo
        End Get
        Set(ByVal iVal As Integer)
            ' As in the other simple setters, the stored value is whatever ChangeVal returns when
            ' given the loaded, changed and read-only flags plus a label.
            m_PayTo = ChangeVal(m_IsLoaded, m_PayTo, iVal, m_HasChanged, m_ReadOnly, "PayTo_Let")
        End Set
    End Property
    Public Property OtherShipping() As Double
        Get
            Return m_OtherShipping
        End Get

        Set(ByVal nVal As Double)
            m_OtherShipping = ChangeVal(m_IsLoaded, m_OtherShipping, nVal, m_HasChanged, m_ReadOnly, "OtherShipping")
        End Set
    End Property
    Public Property OtherInsurance() As Double
        Get
            Return m_OtherInsurance
        End Get

        Set(ByVal nVal As Double)
            m_OtherInsurance = ChangeVal(m_IsLoaded, m_OtherInsurance, nVal, m_HasChanged, m_ReadOnly, "OtherInsurance")
        End Set
    End Property
    Public Property OtherDuty() As Double
        Get
            Return m_OtherDuty
        End Get

        Set(ByVal nVal As Double)
            m_OtherDuty = ChangeVal(m_IsLoaded, m_OtherDuty, nVal, m_HasChanged, m_ReadOnly, "OtherDuty")
        End Set
    End Property
    Public Property OtherOther() As Double
        Get
            Return m_OtherOther
        End Get

        Set(ByVal nVal As Double)
            m_OtherOther = ChangeVal(m_IsLoaded, m_OtherOther, nVal, m_HasChanged, m_ReadOnly, "OtherOther")
        End Set
    End Property
    Public WriteOnly Property ExchangeRate() As Double
        Set(ByVal iVal As Double)
            With mFX
                ' Writes straight through to the currency object, so Load or AddNew must have
                ' created mFX first.
                .ExchangeRate = ChangeVal(m_IsLoaded, .ExchangeRate, iVal, m_HasChanged, m_ReadOnly, "ExchangeRate_Let")
            End With
        End Set
    End Property
    Public ReadOnly Property RecordInfo() As RecordInfo
        Get
            Return mRecInfo
        End Get
    End Property
    Public Property FX() As aoCurrency
        Get
            Return mFX
        End Get
        Set(ByVal NewVal As aoCurrency)
            mFX = NewVal
        End Set
    End Property
    Public ReadOnly Property QBInfo() As QBRef
        Get
            Return m_QB
        End Get
    End Property
    ''' <summary>
    ''' True as soon as any line's OrderRef has a non-zero DocNo, whatever that reference's
    ''' transaction type. It is False for an empty line list.
    ''' </summary>
    Public ReadOnly Property HasPurchaseOrders() As Boolean
        Get
            Dim sd As FillLineItem
            For Each sd In LineItems
                If sd.OrderRef.DocNo <> 0 Then
                    HasPurchaseOrders = True
                    Exit For
                End If
            Next
        End Get
    End Property
    Public Property FromPurchaseOrder() As Boolean
        Get
            Return m_FromPO
        End Get
        Set(ByVal Value As Boolean)
            m_FromPO = Value
        End Set
    End Property
    Public Property ReceiveUOM() As Integer
        Get
            ReceiveUOM = m_ReceiveUOM
        End Get
        Set(ByVal iVal As Integer)
            m_ReceiveUOM = ChangeVal(m_IsLoaded, m_ReceiveUOM, iVal, m_HasChanged, m_ReadOnly, "ReceiveUOM_Let")
        End Set
    End Property
    Public Property Weight() As Double
        Get
            Weight = m_Weight
        End Get
        Set(ByVal iVal As Double)
            m_Weight = ChangeVal(m_IsLoaded, m_Weight, iVal, m_HasChanged, m_ReadOnly, "Weight_Let")
        End Set
    End Property
    Public Property Packages() As Integer
        Get
            Packages = m_Packages
        End Get
        Set(ByVal iVal As Integer)
            m_Packages = ChangeVal(m_IsLoaded, m_Packages, iVal, m_HasChanged, m_ReadOnly, "Packages_Let")
        End Set
    End Property
    Public Property VendorRef() As String
        Get
            Return m_VendorRef
        End Get
        Set(ByVal NewVal As String)
            ' The value reaches ChangeVal only when CheckFieldLen returns True for the
            ' 50-character limit. Otherwise the stored value stays as it was.
            If CheckFieldLen("Vendor Ref", NewVal, 50, "VendorRef_Let") Then
                m_VendorRef = ChangeVal(m_IsLoaded, m_VendorRef, NewVal, m_HasChanged, m_ReadOnly, "VendorRef_Let")
            End If
        End Set
    End Property
    Public Property HasChanged() As Boolean
        Get
            ' Combines the header flag with the line collection's own flag, so an edit to any line
            ' counts as a change to the document. The setter clears or sets both through
            ' ResetHasChanged.
            If m_HasChanged = True Then
                HasChanged = True
            Else
                If LineItems.HasChanged = True Then
                    HasChanged = True
                End If
            End If
        End Get
        Set(ByVal Value As Boolean)
            Me.ResetHasChanged(Value)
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
    Public ReadOnly Property ReadOnly_Renamed() As Boolean
        Get
            ' Recomputed on every read: read-only when the user lacks full Bill permission or the
            ' document already has a QuickBooks ID. The result is also cached in m_ReadOnly for
            ' the other setters.
            m_ReadOnly = Not objUser.HasPermission(NC_TranType.NC_TranType_Bill, AccessLevel.FULL) Or m_QB.ID <> ""
            ReadOnly_Renamed = m_ReadOnly
        End Get
    End Property
    Public Property DocNo() As Integer
        Get
            DocNo = m_DocNo
        End Get
        Set(ByVal iVal As Integer)
            Dim errDesc As String
            Dim errNum As Integer

            ' 0 asks for a fresh number from cDAL outside any transaction. A non-zero value is
            ' kept only if IsUniqueDocNo accepts it; otherwise error 537 is raised. Save re-checks
            ' uniqueness inside its transaction for new documents.
            If iVal = 0 Then
                m_DocNo = cDAL.GetNextDocNo(m_TranType, Nothing, Nothing)
            ElseIf IsUniqueDocNo(m_TranType, iVal, False, Nothing, Nothing) Then
                m_DocNo = ChangeVal(m_IsLoaded, m_DocNo, iVal, m_HasChanged, m_ReadOnly, "DocNo_Let")
            Else
                errNum = 537
                errDesc = "ReceiveItemsDocNo_Let"

                RaiseError(errNum, errDesc, "")
            End If
            ' Keeps the navigator on the current number, including after the zero case allocated a
            ' new one.
            Nav.LastDocNo = m_DocNo
        End Set
    End Property
    Public Property ShipMethod() As Integer
        Get
            ShipMethod = m_ShipMethod
        End Get
        Set(ByVal iVal As Integer)
            m_ShipMethod = ChangeVal(m_IsLoaded, m_ShipMethod, iVal, m_HasChanged, m_ReadOnly, "ShipMethod_Let")
        End Set
    End Property
    Public Property ClassID() As Integer
        Get
            ClassID = m_Class
        End Get
        Set(ByVal iVal As Integer)
            m_Class = ChangeVal(m_IsLoaded, m_Class, iVal, m_HasChanged, m_ReadOnly, "Class_Let")
        End Set
    End Property
    Public Property Location() As Integer
        Get
            Location = m_Location
        End Get
        Set(ByVal iVal As Integer)
            Dim HasChanged As Boolean
            ' On a loaded document a new location goes through ChangeVal, and then RemoveLots
            ' clears lot data tied to the old location from the lines. Before loading completes
            ' the value is simply assigned. The local HasChanged hides the property of the same
            ' name and only records that the location moved.
            If m_Location <> iVal And m_IsLoaded = True Then
                m_Location = ChangeVal(m_IsLoaded, m_Location, iVal, m_HasChanged, m_ReadOnly, "Location_Let")
                RemoveLots(LineItems, m_Location)
                HasChanged = True
            ElseIf m_Location <> iVal Then
                m_Location = iVal
                HasChanged = True
            End If

            If HasChanged = True Then
                ' Bin availability is looked up again only when the location actually changed, so
                ' HasBins follows the last location set.
                m_HasBins = LocHasBins(m_Location)
            End If
        End Set
    End Property
    Public Property PreparedBy() As String
        Get
            PreparedBy = m_PreparedBy
        End Get
        Set(ByVal NewVal As String)
            If CheckFieldLen("Prepared By", NewVal, 30, "CreatedBy_Let") Then
                m_PreparedBy = ChangeVal(m_IsLoaded, m_PreparedBy, NewVal, m_HasChanged, m_ReadOnly, "CreatedBy_Let")
            End If
        End Set
    End Property
    Public Property Memo() As String
        Get
            Memo = m_Memo
        End Get
        Set(ByVal NewVal As String)
            If CheckFieldLen("Memo", NewVal, 4000, "Memo_Let") Then
                m_Memo = ChangeVal(m_IsLoaded, m_Memo, NewVal, m_HasChanged, m_ReadOnly, "Memo_Let")
            End If
        End Set
    End Property
    Public Property Vendor() As Integer
        Get
            Vendor = m_Vendor.ID
        End Get
        Set(ByVal iVal As Integer)
            ' A vendor change on a loaded document is refused with error 556 when any line already
            ' refers to an order, since those lines belong to the old vendor.
            If m_IsLoaded = True And Vendor <> iVal Then
                'this is a change 
                If HasPurchaseOrders Then
                    'you have purchase orders printed from from this return and you're changing the vendor.
                    Dim lErrNumber As Integer = 556
                    RaiseError(lErrNumber, "ReceiveItemsVendor_Let", "")
                End If
                'this is a change
                'not should we be using the type? this is a pain but if we don't, then what if we have a OM vendor and a company vendor with the same id???
                m_Vendor.Load(iVal, False, False, True)
                'make sure we clear out the parent
                mFX.Parent = Nothing
                ' The currency is reloaded from the new vendor's defaults while its Parent link is
                ' cleared, and the link is restored afterwards.
                mFX.LoadByNameID(NC_AddressType.NC_AddType_Vendor, m_Vendor.ID)
                mFX.Parent = Me
                'load custom field objs
                m_objFlds.CopyCustomFields(m_Vendor.CustomFieldTable, m_Vendor, Me.CustomFieldTable, Me)
                m_HasChanged = True
                ' Pay-to follows the new vendor's default billing address and bypasses ChangeVal.
                ' m_HasChanged is set directly just above.
                m_PayTo = m_Vendor.BillingAddresses.DefaultAddress.SeqNum
            ElseIf Vendor <> iVal Then
                ' Before loading completes (the Load path sets the vendor directly), only the
                ' vendor record is loaded. There is no PO check, currency reload, custom-field
                ' copy or pay-to reset.
                m_Vendor.Load(iVal, False, False, True)
            End If
        End Set
    End Property
    Public Property ShipDocRef() As String
        Get
            ShipDocRef = m_ShipDocRef
        End Get
        Set(ByVal NewVal As String)
            If CheckFieldLen("ShipDocRef", NewVal, 50, MODNAME) = True Then
                m_ShipDocRef = ChangeVal(m_IsLoaded, m_ShipDocRef, NewVal, m_HasChanged, m_ReadOnly, "ShipDocRef_Let")
            End If
        End Set
    End Property
    Public Property ReceiveDate() As Date
        Get
            ReceiveDate = m_ReceiveDate
        End Get
        Set(ByVal nVal As Date)
            m_ReceiveDate = ChangeVal(m_IsLoaded, m_ReceiveDate, nVal, m_HasChanged, m_ReadOnly, "ReceiveDate_Let")
        End Set
    End Property

    Public Property TranType() As NCDataTypes.NC_TranType
        Get
            TranType = m_TranType
        End Get
        Set(ByVal NewVal As NCDataTypes.NC_TranType)
            Dim errDesc As String
            Dim errNum As Integer
            ' Only bills and credit memos are accepted; any other type raises error 521 and leaves
            ' the current type and factor untouched.
            Select Case NewVal
                Case NCDataTypes.NC_TranType.NC_TranType_Bill, NCDataTypes.NC_TranType.NC_TranType_CreditMemo
                    m_TranType = NewVal
                    Nav.TranType = NewVal

                    If NewVal = NCDataTypes.NC_TranType.NC_TranType_Bill Then
                        m_Factor = 1
                    Else 'NC_CreditMemo or NC_Return
                        m_Factor = -1
                    End If
                Case Else
                    errNum = 521
                    errDesc = "ReceiveItems:TranType"

                    RaiseError(errNum, errDesc, "")
            End Select
        End Set
    End Property
    Public ReadOnly Property LineItems() As FillLineItems
        Get
            LineItems = m_Items
        End Get
    End Property
    Public ReadOnly Property Amount() As Double
        Get
            Amount = m_Amount
        End Get
    End Property
    Public Property Charges() As Double
        Get
            Charges = m_Charges
        End Get
        Set(ByVal nVal As Double)
            m_Charges = ChangeVal(m_IsLoaded, m_Charges, nVal, m_HasChanged, m_ReadOnly, "Charges_Let")
        End Set
    End Property
    Public ReadOnly Property IsNewRecord() As Boolean
        Get
            IsNewRecord = m_IsNew
        End Get
    End Property
    Public ReadOnly Property ToActive() As Boolean
        Get
            ToActive = False
        End Get
    End Property
    Public ReadOnly Property HasBins() As Boolean
        Get
            HasBins = m_HasBins
        End Get
    End Property
    Public ReadOnly Property CustomFieldTable() As String
        Get
            Return "tblBill"
        End Get
    End Property
    Public Property CustomField(ByVal FieldName As String) As Object
        Get
            ' Values live in colCF, keyed by field name and the tblBill custom field table.
            Return Me.m_objFlds.GetValue(colCF, FieldName, Me.CustomFieldTable)
        End Get
        Set(ByVal Value As Object)
            Dim Dirty As Boolean
            Dirty = Me.m_objFlds.SetValue(colCF, FieldName, Me.CustomFieldTable, Value)
            ' Only a SetValue result of True marks the document changed, so writing an unchanged
            ' value leaves HasChanged alone.
            If Dirty = True Then m_HasChanged = True
        End Set
    End Property
    Public ReadOnly Property InQB() As Boolean
        Get
            InQB = m_QB.ID <> ""
        End Get
    End Property
    Public Property NCOnly() As Short
        Get
            NCOnly = m_NCOnly
        End Get
        Set(ByVal iVal As Short)
            Dim errDesc As String, errNum As Integer
            ' Returns early when the new and current values are both zero or both non-zero.
            ' Example: setting -1 when 1 is stored changes nothing.
            If (iVal <> 0) = (m_NCOnly <> 0) Then Exit Property
            If ((m_QB.ID <> "") And (iVal <> 0)) Then
                errNum = 549
                errDesc = "ReceiveItems:NCOnly"
                RaiseError(errNum, errDesc, "This transaction is already recorded in QuickBooks.")
            ElseIf m_objPrefs.GetValue("NCOnly", EnableFeature.Enable) = EnableFeature.Disable And iVal <> 0 Then
                errNum = 549
                errDesc = "ReceiveItems:NCOnly"

                RaiseError(errNum, errDesc, "The current company preference does not allow 'NC Only' transactions to be created.")
            ElseIf m_objPrefs.GetValue("NCOnly", EnableFeature.Enable) = EnableFeature.Force And iVal = 0 Then
                errNum = 549
                errDesc = "ReceiveItems:NCOnly"

                RaiseError(errNum, errDesc, "The current company preference does not allow non 'NC Only' transactions to be created.")
            Else
                ' Stored as an absolute value and checked against the freshly read
                ' ReadOnly_Renamed rather than the cached field.
                m_NCOnly = ChangeVal(m_IsLoaded, m_NCOnly, Math.Abs(iVal), m_HasChanged, ReadOnly_Renamed, "NCOnly_Let")
            End If

        End Set
    End Property
    Public Property IsShipped() As Short
        Get
            IsShipped = m_IsShipped
        End Get
        Set(ByVal Value As Short)
            ' Kept for the next Save, which records the return when it is not 0.
            m_IsShipped = ChangeVal(m_IsLoaded, m_IsShipped, Value, m_HasChanged)
        End Set
    End Property
    ''' <summary>
    ''' Builds a de-duplicated, comma-separated list of non-zero PO numbers from the lines. Example:
    ''' lines with PO 12, 15 and 12 build ",12,15,", and Mid from character 2 with length 7-2 gives
    ''' "12,15". An empty result gives "".
    ''' </summary>
    Public Function PurchaseOrderNumbers() As String
        Dim sd As FillLineItem
        Dim sNum As String = ""
        Dim PerCount As Integer
        For Each sd In LineItems
            If sd.OrderRef.TranType = NC_TranType.NC_TranType_PO Then
                If InStr(1, sNum, "," & sd.OrderRef.DocNo & ",") = 0 And sd.OrderRef.DocNo <> 0 Then
                    If sNum = "" Then
                        sNum = sNum & ","
                    End If
                    sNum = sNum & sd.OrderRef.DocNo & ","
                End If
            End If
        Next
        If sNum <> "" Then
            PurchaseOrderNumbers = Mid$(sNum, 2, Len(sNum) - 2)
        Else
            PurchaseOrderNumbers = ""
        End If
    End Function
    ''' <summary>
    ''' Same list-building as PurchaseOrderNumbers, but for order references of type Bill, and
    ''' without skipping DocNo 0, so a 0 can appear in the result.
    ''' </summary>
    Public Function ReceiveItemsNumbers() As String
        Dim sd As FillLineItem
        Dim sNum As String = ""
        Dim PerCount As Integer
        For Each sd In LineItems
            If sd.OrderRef.TranType = NC_TranType.NC_TranType_Bill Then
                If InStr(1, sNum, "," & sd.OrderRef.DocNo & ",") = 0 Then
                    If sNum = "" Then
                        sNum = sNum & ","
                    End If
                    sNum = sNum & sd.OrderRef.DocNo & ","
                End If
            End If
        Next
        If sNum <> "" Then
            ReceiveItemsNumbers = Mid$(sNum, 2, Len(sNum) - 2)
        Else
            ReceiveItemsNumbers = ""
        End If
    End Function

    Private Sub Class_Initialize_Renamed()
        ' The line collection gets a back-reference to this document. The currency object is not
        ' created here; Clear does that.
        m_Items = New FillLineItems(Me.TicketField, Me.objprefs, Me.objflds)
        m_Items.Parent = Me
        m_ReceiveDate = DateAndTime.Today
        m_Vendor = New Vendor(Me.TicketField, Me.objprefs, Me.objflds)
    End Sub
    Public Sub New(ByVal Ticket As String, ByVal CoPrefs As PriteNex.CompanyPreference, ByVal CustFlds As PriteNex.CustomFields)
        ' The ticket must name a live session, and the user comes from that session. Preferences
        ' and custom fields are stored before Class_Initialize_Renamed runs because it hands them
        ' to the new line collection and vendor.
        If Not App.Sessions.Contains(Ticket) Then
            Throw New Exception("Session expired.")
        Else
            m_Ticket = Ticket
            With CType(App.Sessions(Me.TicketField), SessionObjects)
                objUser = .objUser
            End With
            m_objPrefs = CoPrefs
            m_objFlds = CustFlds
            Class_Initialize_Renamed()
        End If
    End Sub
    Private Sub Class_Terminate_Renamed()
        m_Items = Nothing
        colCF = Nothing
        m_Vendor = Nothing
    End Sub
    Friend Function Validate() As Boolean
        ' Folds line-level changes into the header flag before the checks run. Every failed check
        ' goes through RaiseError, and the function returns True only when it gets to the end.
        m_HasChanged = HasChanged

        If m_VerifyNCID = True Then
        End If

        If Not objUser.HasPermission(NC_TranType.NC_TranType_Bill, AccessLevel.FULL) Then
            Logging.WriteToEventLog("ReceiveItems:validate", "aoweb", EventLogEntryType.Error, "Application")
            RaiseError(524, "ReceiveItems:Validate", "")
        End If

        'quick sanity checks
        If Vendor = 0 Then
            RaiseError(526, "ReceiveItems:Validate_Vendor", "")
        End If

        If m_Location = 0 Then
            RaiseError(526, "ReceiveItems:Validate_Location", "")
        End If
        If ReadOnly_Renamed = True Then
            'this object is set to readonly
            RaiseError(527, "ReceiveItems:Save", "")
        End If
        If Not objUser.HasPermission(NC_TranType.NC_TranType_Bill, AccessLevel.FULL) Then
            Logging.WriteToEventLog("ReceiveItems:Validate", "aoweb", EventLogEntryType.Error, "Application")
            RaiseError(524, "ReceiveItems:Validate", "")
        End If

        'clear out empty rows
        Dim sd As FillLineItem
        'clean up, get rid of empty bins, if any.
        For Each sd In LineItems
            ' Empty bins are dropped first so that CheckHasLots and the quantity checks below only
            ' see bins that carry stock.
            sd.RemoveUnusedBins()
        Next
        'now clean up lots. each bin should have the same number of lots.
        CheckHasLots(LineItems)

        ' Unless back orders are shown, zero-quantity lines are deleted. iterator tracks the
        ' 1-based position of the current line and steps back after a deletion, so the next line
        ' is read at the same index.
        If Not CBool(objprefs.GetValue("POShowBackOrder", False)) Then
            Dim iterator As Integer
            For Each sd In LineItems
                iterator = iterator + 1
                If sd.Quantity = 0 Then
                    LineItems.DeleteLine(iterator)
                    iterator -= 1
                End If
            Next
        End If
        ' At least one line must remain after zero-quantity lines are removed, and each remaining
        ' line must name an item.
        If LineItems.Count < 1 Then
            RaiseError(534, "ReceiveItems:Validate", "")
        End If

        'foreach item in the bill check to see if you have the minimum stuff
        For Each sd In LineItems
            If sd.ItemID = 0 Then
                RaiseError(526, "ReceiveItems:Validate", "")
            End If
        Next sd

        'check negative inventory unless overriden in the company preferences.
        If Not CBool(m_objPrefs.GetValue("AllowNegInv", False)) And ((Not m_IsNew And m_TranType = NC_TranType.NC_TranType_Bill) Or m_TranType = NC_TranType.NC_TranType_CreditMemo) Then
            ' Runs unless negative inventory is allowed, and only for existing bills or any credit
            ' memo. Bills are checked against owned quantity and credit memos against quantity
            ' available to ship, at the header location with m_Factor applied.
            LineItems.VerifyQuantity(Location, m_Factor, IIf(m_TranType = NC_TranType.NC_TranType_Bill, NC_CheckQtyType.NC_Owned, NC_CheckQtyType.NC_AvailableToShip), False, True, False, "")
        End If
        ' Amount is always rebuilt from the lines here, as quantity times cost plus charges. It is
        ' never taken from what the caller entered, and a negative total raises error 531.
        m_Amount = Me.ReCalcAmount() + m_Charges

        If m_Amount < 0 Then
            RaiseError(531, "ReceiveItems:Validate", "")
        End If

        Validate = True
    End Function
    ''' <summary>
    ''' Returns Nothing rather than raising when the user lacks View rights. Any other failure,
    ''' including a missing document, is rethrown after the connection is closed. Nav here is a
    ''' local SQLHelper that hides the Scroll field of the same name.
    ''' </summary>
    Public Function Load(ByVal TranType As NC_TranType, ByVal DocNo As Integer, Optional ByRef IsNewObject As Boolean = True) As ReceiveItems

        Dim Nav As New SQLHelper
        Dim sSQL As String
        Dim ds As DataSet

        Dim dr As DataRow
        Dim sd As FillLineItem = Nothing
        Dim it As ItemInfo
        Dim lo As Lot = Nothing
        Dim f As FillBin = Nothing
        Dim dep As DependencyInfo
        Dim bHeaderLoaded As Boolean
        Dim iDocBillItemID As Integer
        Dim iOldID As Integer
        Dim iDocBillItemInit As Integer
        Dim dProdQty As Double
        Dim iQty As Double
        Dim iCost As Double
        Dim iShippedBase As Double

        Try
            If PriteNex.App.UserHasRights(objUser, TranType, AccessLevel.View, True) = False Then
                Load = Nothing
                Exit Function
            End If

            Clear()

            ' DocNo and the transaction type are integers concatenated into the procedure call,
            ' and the first table of the result holds every row.
            sSQL = " sp_LoadReceiveItems " & DocNo & "," & CInt(TranType)
            ds = Nav.GetDataSet(sSQL, Nothing, Nothing, Nothing, True)
            colCF = Nothing
            colCF = New Collection()
            If DsTableHasRows(ds, 0) = False Then
                Throw New Exception("ReceiveItems:Load : DocNo " & DocNo & " cannot be found.")
            End If
            ' The result is flat: one row per line, bin and lot combination, ordered so that each
            ' line's rows are together. The header is read from the first row only. A new line
            ' starts when BItemSeqNo changes, a new bin when ItemLotID changes, and a lot is added
            ' on every row that has a lot number. Example: one line with two bins of two lots each
            ' arrives as 4 rows, creating the line on row 1, bins on rows 1 and 3, and a lot on
            ' each row.
            For Each dr In ds.Tables(0).Rows
                If bHeaderLoaded = False Then
                    ' Setting the type first fixes m_Factor before any quantity is read below.
                    Me.TranType = TranType
                    m_DocNo = DocNo

                    'address stuff
                    m_Vendor.Load(CInt(dr.Item("BillVendorID")), False, True, True)
                    m_PayTo = dr.Item("BillPayTo")

                    ' Goes through the property on purpose: because m_IsLoaded is False after
                    ' Clear, this assigns directly, refreshes m_HasBins and removes no lots.
                    Location = dr.Item("BillLocationID")
                    m_ShipDocRef = Nlz(dr.Item("BillShipDocRef"), "")
                    m_ReceiveDate = dr.Item("BillReceivedDate")
                    m_ShipMethod = Nlz(dr.Item("BillShipMethodID"), 0)
                    m_Class = Nlz(dr.Item("BillClass"), 0)
                    m_Memo = Nlz(dr.Item("BillDescription"), "")
                    m_VendorRef = Nlz(dr.Item("BillVendorRef"), "")
                    m_ReceiveUOM = Nlz(dr.Item("BillUOMID"), 0)
                    m_Packages = Nlz(dr.Item("BillNumOfPackages"), 0)
                    m_Weight = Nlz(dr.Item("BillTotalWeight"), 0)
                    m_PreparedBy = Nlz(dr.Item("BillReceivedBy"), "")
                    mRecInfo.ModifiedDate = Nlz(dr.Item("BillLastModified"), Now())
                    mRecInfo.CreatedDate = Nlz(dr.Item("BillDateCreated"), Now())
                    mRecInfo.ModifiedBy = Nlz(dr.Item("BillModifiedBy"), "N/A")
                    mRecInfo.CreatedBy = Nlz(dr.Item("BillCreatedBy"), "N/A")
                    m_QB.ID = Nlz(dr.Item("BillQBTxnID"), "")

                    m_NCOnly = CShort(Math.Abs(CInt(Nlz(dr.Item("BillSyncQB"), 0))))
                    m_IsShipped = CShort(Math.Abs(CInt(Nlz(dr.Item("BillIsShipped"), 1))))

                    ' Without a stored currency, the rate-1 currency object built by Clear stays
                    ' in place.
                    If Not IsDBNull(dr.Item("BillCurrencyID")) Then
                        mFX.LoadByValues(dr.Item("BillCurrencyID"), dr.Item("RateName"), dr.Item("BillFXRate"), _
                                         Nlz(dr.Item("Symbol"), ""), Nlz(dr.Item("Code"), ""))
                    End If
                    mFX.Parent = Me
                    ' Stored amounts are converted to display currency with the document's own
                    ' rate and rounded to 2 decimals. Charges and Amount must be set here before
                    ' the lines, because CalcCost uses them when converting line costs.
                    m_OtherShipping = Math.Round(GetDisplayFX(Nlz(dr.Item("BillOtherShipping"), 0), mFX.ExchangeRate), 2)
                    m_OtherInsurance = Math.Round(GetDisplayFX(Nlz(dr.Item("BillOtherInsurance"), 0), mFX.ExchangeRate), 2)
                    m_OtherDuty = Math.Round(GetDisplayFX(Nlz(dr.Item("BillOtherDuty"), 0), mFX.ExchangeRate), 2)
                    m_OtherOther = Math.Round(GetDisplayFX(Nlz(dr.Item("BillOtherOther"), 0), mFX.ExchangeRate), 2)
                    m_Amount = Math.Round(GetDisplayFX(Nlz(dr.Item("BillAmount"), 0), mFX.ExchangeRate), 2)
                    m_Charges = Math.Round(GetDisplayFX(Nlz(dr.Item("BillCharges"), 0), mFX.ExchangeRate), 2)

                    'Load custom fields and custom field flags
                    m_objFlds.LoadValues(ds, Me.CustomFieldTable, Me)

                    bHeaderLoaded = True
                End If
                ' Starts at 0, so the first row always starts a line as long as its sequence
                ' number is non-zero.
                If iDocBillItemInit <> CDbl(dr.Item("BItemSeqNo")) Then
                    'get the first record - 0 is for the first table returned by stored proc
                    sd = LineItems.AddLine(dr.Item("BitemItemID"), Nlz(dr.Item("BItemDescription"), ""), dr.Item("BItemQuantity"), 0, 0, 0, False, 0)
                    sd.ItemType = dr.Item("NCItemTypeID")
                    sd.UOM = dr.Item("BItemUOMID")
                    sd.ConversionRate = dr.Item("BItemConversionRate")
                    sd.QBTxnLineID = Nlz(dr.Item("BItemQBTxnLineID"), "")

                    ' The sign is flipped by m_Factor before the display conversion, so
                    ' credit-memo quantities show as positive.
                    iQty = GetDisplayQty(sd.ConversionRate, m_Factor * CDbl(dr.Item("BItemQuantity")), 1)
                    ' The stored unit cost is converted to display currency and then passed
                    ' through CalcCost in load mode, which takes the charges spread back out.
                    ' GetDisplayAmount then converts it by the line's conversion rate. The
                    ' quantity only matters for CalcCost's zero guard.
                    iCost = CalcCost(GetDisplayFX(CDbl(dr.Item("BItemCostPer")), mFX.ExchangeRate), m_Factor * CDbl(dr.Item("BItemQuantity")), 1)
                    sd.Cost = GetDisplayAmount(sd.ConversionRate, iCost, -1, 1)
                    sd.Index = dr.Item("BItemID")
                    sd.PrevLineNo = dr.Item("BItemSeqNo")

                    'Item comment field
                    it = sd.SOItemInfo
                    sd.Comment = Nlz(dr.Item("BItemComment"), "")

                    sd.StyleMatrixID = Nlz(dr.Item("BItemMatrixID"), 0)
                    it.Weight = Nlz(dr.Item("Weight"), 0)

                    sd.FillBins.DefaultBin = Nlz(dr.Item("DefaultBin"), 0)
                    it.DftAccounts.AssetAccount = Nlz(dr.Item("AssetAccountRef"), 0)
                    it.DftAccounts.COGSAccount = Nlz(dr.Item("COGSAccountRef"), 0)
                    it.DftAccounts.IncomeAccount = Nlz(dr.Item("SalesAccountRef"), 0)
                    it.DftAccounts.ExpenseAccount = Nlz(dr.Item("ExpenseAccountRef"), 0)
                    sd.SOItemInfo = it

                    ' The order reference comes straight from the row. ShipDate keeps its default
                    ' when the column is null.
                    dep.DocNo = dr.Item("BItemPOID")
                    dep.TranType = dr.Item("BItemPOTranID")
                    If Not IsDBNull(dr.Item("BItemShipDate")) Then dep.ShipDate = dr.Item("BItemShipDate")
                    dep.LineNo = dr.Item("BItemPOSeqNo")
                    sd.OrderRef = dep

                    sd.ItemID = dr.Item("BitemItemID")
                    sd.OriginalItemID = sd.ItemID
                    sd.IsSerialized = dr.Item("HasLotSer")

                    ' Ordered and previously shipped quantities come from the order line and go
                    ' through the same conversion-rate display step. The previously shipped
                    ' quantity also gets the factor sign.
                    sd.QtyOrdered = GetDisplayQty(sd.ConversionRate, Nlz(dr.Item("SOILQuantity"), 0), 1)

                    sd.NameNumber = dr.Item("FullName")
                    'customer info.
                    sd.IsSerialized = dr.Item("HasLotSer")
                    sd.Quantity = iQty
                    sd.ShippedPrev = GetDisplayQty(sd.ConversionRate, Nlz(dr.Item("SOILShipped"), 0) * m_Factor, 1)
                    m_objFlds.LoadValues(ds, sd.CustomFieldTable, sd)
                    iDocBillItemInit = dr.Item("BItemSeqNo")
                End If
                ' A bin is added only when the lot row ID differs from the previous row's, so
                ' repeated rows for several lots in one bin reuse the same FillBin.
                If Not IsDBNull(dr.Item("ItemLotID")) Then
                    If iOldID <> CDbl(dr.Item("ItemLotID")) Then
                        f = sd.FillBins.Add(dr.Item("ItemLotbinID"))
                        f.Quantity = GetDisplayQty(sd.ConversionRate, CDbl(dr.Item("ItemLotQty")) * m_Factor, 1)

                        f.Index = dr.Item("ItemLotID")

                        iOldID = dr.Item("ItemLotID")
                    End If
                End If
                ' Lots attach to f, the bin most recently added for this line.
                If Not IsDBNull(dr.Item("ILNoNumber")) Then
                    Dim dExp As DateTime
                    If IsDBNull(dr.Item("Expiry")) Then
                        ' A null expiry becomes 1 January 3000 so every lot has a date.
                        dExp = #1/1/3000#
                    Else
                        dExp = dr.Item("Expiry")
                    End If
                    ' The lot comment falls back to the row's Description when ILNoComment is
                    ' null. The lot quantity gets the same factor and conversion treatment as the
                    ' line quantity.
                    lo = f.Lots.AddLot(dr.Item("ILNoNumber"), IIf(IsDBNull(dr.Item("ILNoComment")), Nlz(dr.Item("Description"), ""), Nlz(dr.Item("ILNoComment"), "")), dExp, GetDisplayQty(sd.ConversionRate, CDbl(dr.Item("ILNoQuantity")) * m_Factor, 1), Nlz(dr.Item("ILNoPartOf"), ""), "", "", "", "", "", False, True, Nothing, Nothing)
                    m_objFlds.LoadValues(ds, lo.ItemLot.CustomFieldTable, lo.ItemLot)
                    lo.Index = dr.Item("ILNoID")
                End If
            Next

            ' Line quantities and costs are recorded as the previous ones (the average cost takes
            ' them out on the next save), and the load-time change flags are cleared after the load.
            LineItems.UpdatePrevQty(True)

            ' Runs before m_IsLoaded is set, so whatever the ConversionRate setters do happens
            ' while the document still counts as not loaded.
            ResetConvRate()

            m_IsLoaded = True

            ' Clears the change flags set while building lines, so a freshly loaded document
            ' reports no changes.
            ResetHasChanged(False)

            m_IsNew = False

            UpdateHeaderInfo()

            Load = Me

        Catch ex As Exception
            Throw ex
        Finally
            Nav.CloseConnection()
        End Try
        ds = Nothing
        sd = Nothing
        lo = Nothing
    End Function
    ''' <summary>
    ''' Sets the header and line change flags together. Both are needed, because the HasChanged
    ''' getter consults both.
    ''' </summary>
    Friend Sub ResetHasChanged(ByRef bValue As Boolean)
        m_HasChanged = bValue
        LineItems.HasChanged = bValue
    End Sub
    Private Sub ResetConvRate()
        Dim sd As FillLineItem
        For Each sd In LineItems
            ' Assigns each line's ConversionRate to itself so that the line's own setter runs for
            ' the current value.
            sd.ConversionRate = sd.ConversionRate
        Next sd
    End Sub
    ''' <summary>
    ''' Resets header fields, vendor, line collection, QuickBooks reference, record info and
    ''' currency to defaults for a new document. It leaves the location, transaction type, the four
    ''' Other amounts, m_HasBins and colCF as they were; Load and AddNew set the ones they need.
    ''' </summary>
    Friend Sub Clear()
        m_DocNo = 0
        m_ReceiveDate = DateAndTime.Today
        m_ShipDocRef = ""

        'reset the vendor object
        m_Vendor = Nothing
        m_Vendor = New Vendor(Me.TicketField, Me.objprefs, Me.objflds)

        m_Memo = ""
        m_PreparedBy = ""
        m_NCOnly = 0
        m_ShipMethod = 0
        m_Class = 0
        m_Charges = 0
        m_Amount = 0
        m_PayTo = 0

        ' Both blocks read m_TranType as it stands before AddNew or Load sets the new type. The
        ' later block decides the final value: 1 for bills, 2 otherwise.
        If m_TranType = NC_TranType.NC_TranType_Bill Then
            m_IsShipped = 1
        Else
            m_IsShipped = 0
        End If

        m_IsLoaded = False
        m_HasChanged = False
        m_Items = Nothing
        m_Items = New FillLineItems(Me.TicketField, Me.objprefs, Me.objflds)
        m_Items.Parent = Me
        m_VendorRef = ""
        m_ReceiveUOM = 0
        m_Packages = 0
        m_Weight = 0
        m_IsNew = True

        m_QB.EditSeq = ""
        m_QB.ID = ""
        m_QB.Number = ""

        m_FromPO = False

        ' The factor is reset to 1 here, and the TranType setter puts the right sign back.
        m_Factor = 1

        mRecInfo.ModifiedBy = Nlz(objUser("UserName"), "")
        mRecInfo.CreatedBy = mRecInfo.ModifiedBy

        mRecInfo.ModifiedDate = Now()
        mRecInfo.CreatedDate = Now()

        ' A new currency object at rate 1 replaces the old one, so conversions on a new document
        ' leave amounts unchanged until a vendor or stored currency is loaded.
        mFX = Nothing
        mFX = New aoCurrency
        mFX.ExchangeRate = 1
        If m_TranType = NC_TranType.NC_TranType_Bill Then
            m_IsShipped = 1
        Else
            m_IsShipped = 2
        End If
        UpdateHeaderInfo()

    End Sub
    Friend Sub UpdateHeaderInfo()
        ' Registers this document as the session's shared object and keeps the navigator's
        ' transaction type in step. Load, Clear, AddNew, Save and Activate all call this.
        CType(App.Sessions(Me.TicketField), SessionObjects).objShare = Me
        Nav.TranType = m_TranType
    End Sub
    ''' <summary>
    ''' Requires full Bill permission, then prepares an empty document of the given type. The order
    ''' matters: Clear first, then the type (which sets m_Factor), then DocNo 0, which draws the
    ''' next number for that type.
    ''' </summary>
    Public Function AddNew(ByRef TranType As NC_TranType) As ReceiveItems

        If Not objUser.HasPermission(NC_TranType.NC_TranType_Bill, AccessLevel.FULL) Then
            Logging.WriteToEventLog("ReceiveItems:AddNew", "aoweb", EventLogEntryType.Error, "Application")
            RaiseError(524, "ReceiveItems:AddNew", "")
        End If

        Clear()

        Me.TranType = TranType

        DocNo = 0

        ' The location is set while m_IsLoaded is still False, so it is assigned directly and only
        ' the bin flag is refreshed.
        Location = 10
        m_IsLoaded = True
        m_IsNew = True

        ResetConvRate()

        ' Under a Force preference, NC Only is switched on through the property. This runs after
        ' m_IsLoaded is set, and ResetHasChanged then clears any change it recorded.
        If m_objPrefs.GetValue("NCOnly", EnableFeature.Enable) = EnableFeature.Force Then
            NCOnly = 1
        End If

        ResetHasChanged(False)


        UpdateHeaderInfo()
        colCF = New Collection()
        Return Me

    End Function

    Public Sub Activate()
        UpdateHeaderInfo()
    End Sub
    ''' <summary>
    ''' SaveOrLoad 0 (used by SaveItem) spreads charges into the unit cost by multiplying it by 1 +
    ''' Charges / (Amount - Charges); any other value (Load passes 1) divides by the same factor.
    ''' Example: items 100 and charges 10 make Amount 110 and the factor 1.1, so a cost of 5 is
    ''' saved as 5.5 and a stored 5.5 loads as 5. Quantity cancels out. Zero charges, zero quantity
    ''' or Amount equal to Charges return the cost unchanged.
    ''' </summary>
    Private Function CalcCost(ByRef Cost As Double, ByRef Qty As Double, ByRef SaveOrLoad As Short) As Double
        If SaveOrLoad = 0 Then
            'ensure we don't divide by zero
            If m_Charges = 0 Or m_Amount = m_Charges Or Qty = 0 Then
                Return Cost
            Else
                Return ((Cost * Qty * (1 + (m_Charges / (m_Amount - m_Charges)))) / Qty)
            End If
        Else
            If m_Charges = 0 Or m_Amount = m_Charges Or Qty = 0 Then
                Return Cost
            Else
                'This was unintentional but should yield same results when used to calc...
                Return ((Cost * Qty) / (1 + (m_Charges / (m_Amount - m_Charges))) / Qty)
            End If
        End If
    End Function
    ''' <summary>
    ''' Adds each incoming line that is not already present and marks the document changed for each
    ''' one added. Lines that match an existing item and order reference are skipped silently.
    ''' </summary>
    Public Sub AddDocs(ByRef NewItems As FillLineItems)
        Dim sd As FillLineItem
        Dim strAdd As String
        Dim lErrNum As Integer
        Dim strError As String
        For Each sd In NewItems

            If Not Me.IsOnList(sd) Then
                LineItems.Add(sd, "", "", True)
                m_HasChanged = True
            End If
        Next
    End Sub
    ''' <summary>
    ''' A line counts as present only when item ID, order number, order line, ship date and order
    ''' type all match. With no match the function falls through to its default of False.
    ''' </summary>
    Private Function IsOnList(ByRef i As FillLineItem) As Boolean
        Dim sd As FillLineItem
        Dim dbs As DependencyInfo

        Dim dbsi As DependencyInfo
        For Each sd In LineItems

            dbsi = i.OrderRef
            dbs = sd.OrderRef

            If sd.ItemID = i.ItemID And dbsi.DocNo = dbs.DocNo And dbsi.LineNo = dbs.LineNo And dbsi.ShipDate = dbs.ShipDate And dbsi.TranType = dbs.TranType Then
                'make sure that it's for the correct SO.
                Return True
            End If
        Next
    End Function

    'Used to recalc header amount. Not used all the time. since header is readonly you need to call this b4 saving

    Private Function ReCalcAmount() As Double
        ' Sum of quantity times cost over all lines, before charges. Validate adds m_Charges to
        ' this to form m_Amount.
        Dim sd As FillLineItem
        For Each sd In LineItems
            ReCalcAmount = ReCalcAmount + sd.Quantity * sd.Cost
        Next
    End Function

    Public Function HasLots() As Boolean
        ' Delegates to GetHasLots on the current line collection.
        HasLots = GetHasLots(LineItems)
    End Function

    ''' <summary>
    ''' Gives the same quantity-times-cost sum as ReCalcAmount, but is public.
    ''' </summary>
    Public Function ItemsTotalCost() As Double
        Dim sd As FillLineItem
        For Each sd In LineItems
            ItemsTotalCost = ItemsTotalCost + sd.Cost * sd.Quantity
        Next
    End Function
    'Function to get the customer name against the purchase order.

    Private Function getCustInfo(ByVal ID As Integer, ByRef TranID As Integer, ByRef ShipDate As Date, ByRef SeqNO As Integer, ByRef ItemID As Integer) As String
        Dim oNav As New SQLHelper()
        Dim dr As DataRow
        Dim ds As DataSet
        Try

            ' Follows a bill line's order reference through tblDependency to the sales order it
            ' feeds and returns that order's customer name. All key values are passed as SQL
            ' parameters.
            Dim Sql As String = _
          " SELECT     Customer.FullName " _
        & " FROM       tblSalesOrder INNER JOIN " _
        & " Customer ON tblSalesOrder.SOCustomerID = Customer.NCCustomerID INNER JOIN " _
        & " tblBillItem INNER JOIN " _
        & " tblDependency ON tblBillItem.BItemPOID = tblDependency.SourceID AND tblBillItem.BItemPOTranID = tblDependency.SourceTranType AND " _
        & " tblBillItem.BItemShipDate = tblDependency.SourceDate AND tblBillItem.BItemPOSeqNo = tblDependency.SourceLineNo AND " _
        & " tblBillItem.BitemItemID = tblDependency.DepItemID ON tblSalesOrder.SOID = tblDependency.TargetID AND " _
        & " tblSalesOrder.SOTranTypeID = tblDependency.TargetTranType " _
        & " WHERE        tblBillItem.BItemPOID = @ID AND tblBillItem.BItemPOTranID = @TranID" _
        & " AND tblBillItem.BItemShipDate = @ShipDate" _
        & " AND tblBillItem.BItemPOSeqNo = @SeqNo AND tblBillItem.BitemItemID = @ItemID"

            Dim params() As SqlParameter = { _
                New SqlParameter("@ID", SqlDbType.Int) With {.Value = ID}, _
                New SqlParameter("@TranID", SqlDbType.Int) With {.Value = TranID}, _
                New SqlParameter("@ShipDate", SqlDbType.DateTime) With {.Value = ShipDate}, _
                New SqlParameter("@SeqNo", SqlDbType.Int) With {.Value = SeqNO}, _
                New SqlParameter("@ItemID", SqlDbType.Int) With {.Value = ItemID}}

            ds = oNav.GetDataSet(Sql, Nothing, Nothing, params, True)
            Dim iCount As Short = 1
            If DsTableHasRows(ds, 0) = False Then
                Return ""
            End If

            ' A name is returned only when exactly one row matches. No rows or more than one row
            ' both give "", and a null FullName also gives "".
            For Each dr In ds.Tables(0).Rows
                If iCount > 1 Then
                    Return ""
                End If
                getCustInfo = IIf(IsDBNull(dr("FullName")), "", dr("FullName"))
                iCount += 1
            Next

            Return getCustInfo
        Catch ex As Exception
            Throw ex
        Finally
            ds = Nothing
            dr = Nothing
            oNav.CloseConnection()

        End Try
    End Function
    ''' <summary>
    ''' Returns the availability recalculation statement for the items on this document, or "" when
    ''' GetItemString finds none. iStatus is not read.
    ''' </summary>
    Friend Function UpdateItemAvailSQL(ByRef iStatus As Short) As String
        Dim sd As FillLineItem
        Dim sItemList As String
        ' if statement = 0 then return,otherwise we are in the middle of a transaction
        sItemList = GetItemString(LineItems, True)
        'If where we are calling from has to get the clean items i.e. for the PO afterShip then False is not passed
        If sItemList <> "" Then
            ' An item list longer than 4000 characters falls back to the parameterless procedure
            ' rather than passing the list.
            If sItemList.Length > 4000 Then
                Return "exec sp_RecalcAvail "
            Else
                Return "exec sp_RecalcAvailWithParam " & FixField(sItemList, NCDataTypes.NCFieldType.ncString)
            End If
        Else
            Return ""
        End If
    End Function
    Public ReadOnly Property VendorObject() As Vendor
        Get
            Return m_Vendor
        End Get
    End Property
    ''' <summary>
    ''' Returns True at once when nothing changed. Otherwise it validates and writes everything in
    ''' one transaction, recalculates availability after commit, then runs the optional allocation
    ''' and purchase-cost steps. Any exception rolls back an open transaction and is rethrown.
    ''' </summary>
    Public Function Save() As Boolean
        Dim adpBill As SqlDataAdapter
        Dim adpBillI As SqlDataAdapter
        Dim bInTrans As Boolean
        Dim Conn As SqlConnection
        Dim oNav As SQLHelper
        Dim dr As DataRow
        Dim dsBill As New DataSet
        Dim dsBillI As New DataSet
        oNav = Nothing
        Conn = Nothing
        Dim sd As FillLineItem
        Dim iRow As Integer
        Dim iLine As Long
        Dim iCount As Long
        Dim lo As Lot
        Dim lTranType As NC_TranType
        Dim sPO As String
        Dim sSQL As String
        Dim Tran As SqlTransaction = Nothing
        sPO = ""
        Dim oAvail As SQLHelper

        Try
            If Not HasChanged Then
                Save = True
            Else
                ' Validate raises on any failed check, so the write path below only runs for a
                ' document that passed.
                If Validate() Then
                    oNav = New SQLHelper()
                    Conn = oNav.Connection
                    Tran = Conn.BeginTransaction()
                    bInTrans = True
                    If m_IsNew Then
                        ' For new documents the number is allocated or re-checked on the same
                        ' connection and transaction, so a number taken by someone since AddNew is
                        ' replaced, and SetNextDocNo records it.
                        If m_DocNo = 0 Then
                            m_DocNo = cDAL.GetNextDocNo(m_TranType, Conn, Tran)
                        ElseIf Not IsUniqueDocNo(m_TranType, m_DocNo, False, Conn, Tran) Then
                            m_DocNo = cDAL.GetNextDocNo(m_TranType, Conn, Tran)
                        End If
                        SetNextDocNo(m_TranType, m_DocNo, Conn, Tran)
                    Else
                        Nav.LastDocNo = m_DocNo
                        ' Concurrency check: if the stored record was modified after this copy was
                        ' loaded, the save aborts. Example: loaded at 10:00 and saved by another
                        ' user at 10:05, so 10:00 < 10:05 stops the save.
                        If mRecInfo.ModifiedDate < Nav.LastModified(Conn, Tran) Then
                            Throw New Exception("Save aborted. This record is currently being updated by another user!")
                        End If
                    End If

                    sSQL = " SELECT * FROM tblBill WHERE BillID = " & m_DocNo & " AND BillTranID = " & CInt(m_TranType)
                    adpBill = oNav.Execute_Command_Adapter(sSQL, Conn, Tran)
                    adpBill.Fill(dsBill)
                    ' iRow ends up as the last row's index: the existing row for an update, or the
                    ' appended new row for an insert, which is index 0 when the select found
                    ' nothing.
                    iRow = dsBill.Tables(0).Rows.Count - 1
                    If m_IsNew Then
                        iRow = iRow + 1
                        dr = dsBill.Tables(0).NewRow()
                        dsBill.Tables(0).Rows.Add(dr)
                    End If
                    If Not m_IsNew Then
                        If Not DsTableHasRows(dsBill, 0) Then
                            Throw New Exception("Receive/Return Item not found.")
                        End If
                    End If

                    dr = dsBill.Tables(0).Rows(iRow)
                    dr("BillID") = m_DocNo
                    dr("BillTranID") = m_TranType
                    dr("BillVendorID") = Vendor
                    dr("BillPayTo") = m_PayTo
                    dr("BillLocationID") = m_Location
                    dr("BillReceivedDate") = m_ReceiveDate
                    dr("BillVendorRef") = cDAL.Ztn(m_VendorRef, False, Nothing)
                    dr("BillShipMethodID") = cDAL.Ztn(m_ShipMethod, False, Nothing)
                    dr("BillClass") = cDAL.Ztn(m_Class, False, Nothing)
                    dr("BillTotalWeight") = cDAL.Ztn(m_Weight, False, Nothing)
                    dr("BillUOMID") = cDAL.Ztn(m_ReceiveUOM, False, Nothing)
                    dr("BillNumOfPackages") = cDAL.Ztn(m_Packages, False, Nothing)
                    dr("BillDescription") = cDAL.Ztn(m_Memo, False, Nothing)
                    dr("BillReceivedBy") = cDAL.Ztn(m_PreparedBy, False, Nothing)
                    dr("BillQBTxnID") = cDAL.Ztn(m_QB.ID, False, Nothing)
                    dr("BillShipDocRef") = cDAL.Ztn(m_ShipDocRef, False, Nothing)
                    dr("BillFXRate") = mFX.ExchangeRate
                    dr("BillCurrencyID") = cDAL.Ztn(mFX.ID, False, Nothing)
                    ' Display amounts go back to stored currency and are rounded to 2 decimals,
                    ' the reverse of Load's conversion.
                    dr("BillAmount") = modErrorHandler.Round(GetSaveFX(m_Amount, mFX.ExchangeRate), 2, False)
                    dr("BillCharges") = modErrorHandler.Round(GetSaveFX(m_Charges, mFX.ExchangeRate), 2, False)
                    dr("BillSyncQB") = NCOnly
                    dr("BillIsShipped") = m_IsShipped

                    mRecInfo.ModifiedDate = Now()
                    mRecInfo.ModifiedBy = Nlz(objUser("UserName"), "")
                    dr("BillLastModified") = mRecInfo.ModifiedDate
                    dr("BillModifiedBy") = mRecInfo.ModifiedBy
                    ' Created fields are written only on insert, so an update keeps the original
                    ' creator and date.
                    If m_IsNew Then
                        mRecInfo.CreatedDate = mRecInfo.ModifiedDate
                        mRecInfo.CreatedBy = mRecInfo.ModifiedBy
                        dr("BillDateCreated") = mRecInfo.CreatedDate
                        dr("BillCreatedBy") = mRecInfo.CreatedBy
                    End If
                    dr("BillOtherInsurance") = modErrorHandler.Round(GetSaveFX(m_OtherInsurance, mFX.ExchangeRate), 2, False)
                    dr("BillOtherShipping") = modErrorHandler.Round(GetSaveFX(m_OtherShipping, mFX.ExchangeRate), 2, False)
                    dr("BillOtherDuty") = modErrorHandler.Round(GetSaveFX(m_OtherDuty, mFX.ExchangeRate), 2, False)
                    dr("BillOtherOther") = modErrorHandler.Round(GetSaveFX(m_OtherOther, mFX.ExchangeRate), 2, False)

                    oNav.Update_Adapter(adpBill, dsBill.Tables(0), Nothing, Nothing)

                    ' Deleted lines are removed by their BItemID, and their order numbers are
                    ' still collected so that those orders' shipped totals are recalculated.
                    For Each sd In LineItems.DeletedItems
                        sSQL = "DELETE FROM tblBillItem  WHERE(BItemBillID = " & m_DocNo & ")  AND BItemBillTranID = " & CInt(m_TranType) & " AND BItemID=" & sd.Index
                        oNav.ExecNonQuery(sSQL, Conn, Tran, Nothing)
                        If sd.OrderRef.DocNo <> 0 Then
                            If sPO = "" Then
                                sPO = sPO & "," & sd.OrderRef.DocNo & ","
                            ElseIf InStr(1, sPO, "," & sd.OrderRef.DocNo & ",") = 0 Then
                                sPO = sPO & sd.OrderRef.DocNo & ","
                            End If
                        End If
                    Next

                    sSQL = " SELECT * FROM tblBillItem WHERE BItemBillID = " & m_DocNo & " AND BItemBillTranID = " & CInt(m_TranType)
                    adpBillI = oNav.Execute_Command_Adapter(sSQL, Conn, Tran)
                    iCount = LineItems.Count
                    ' Existing lines are written first, in the order SaveCurrentItems chooses, and
                    ' only then are new lines (Index 0) inserted. SaveItem fills lTranType from
                    ' the first line with an order reference.
                    SaveCurrentItems(1, adpBillI, sPO, lTranType, Conn, Tran)
                    For iLine = 1 To iCount
                        sd = LineItems(iLine)
                        If sd.Index = 0 Then
                            SaveItem(adpBillI, sd, iLine, sPO, lTranType, Conn, Tran)
                        End If
                    Next

                    ' sPO holds ",a,b,", trimmed to "a,b" for the shipped-total update. The type
                    ' sent is the one captured from the lines, or 0 if only deleted lines had
                    ' orders.
                    If sPO <> "" Then
                        sPO = Mid(sPO, 2, Len(sPO) - 2)
                        oNav.ExecNonQuery("exec sp_UpdatePOShipped " & FixString(sPO, 0) & "," & CInt(lTranType), Conn, Tran, Nothing)
                    End If

                    ' Average costs are updated only for documents not yet in QuickBooks.
                    If Not InQB Then UpdateAvgCosts(LineItems, TicketField, Conn, Tran)

                    ' Bills are always recorded. Credit memos are recorded only when IsShipped is
                    ' non-zero.
                    If TranType = NC_TranType.NC_TranType_Bill Then
                        oNav.ExecNonQuery("exec sp_RecordTransaction " & DocNo & "," & CInt(TranType), Conn, Tran, Nothing)
                    ElseIf IsShipped <> 0 Then
                        oNav.ExecNonQuery("exec sp_RecordTransaction " & DocNo & "," & CInt(TranType), Conn, Tran, Nothing)
                    End If

                    If bInTrans Then
                        Tran.Commit()
                        bInTrans = False
                    End If

                    ' Availability is recalculated after commit on its own connection. A failure
                    ' there is only logged, so the save still returns True.
                    oAvail = Nothing
                    Try
                        oAvail = New SQLHelper()
                        sSQL = UpdateItemAvailSQL((IsShipped))
                        If sSQL <> "" Then oAvail.ExecNonQuery(sSQL)
                    Catch exAvail As Exception
                        Logging.WriteToEventLog(exAvail.Message, "aoweb", EventLogEntryType.Information, "Application")
                    Finally
                        If Not IsNothing(oAvail) Then oAvail.CloseConnection()
                        oAvail = Nothing
                    End Try

                    ' After a successful write, current quantities become the previous ones, and
                    ' the change flags on the header and all lines are cleared.
                    LineItems.UpdatePrevQty(True)
                    Save = True
                    m_IsNew = False
                    HasChanged = False

                    ' Both optional steps run only for bills and after commit. An error from them
                    ' reaches the caller even though the document is already saved.
                    If CBool(objprefs.GetValue("AutoAllocateDep", False)) And TranType = NC_TranType.NC_TranType_Bill Then AllocateDeps(TicketField)
                    If CBool(objprefs.GetValue("UpdatePurchaseCost", False)) And TranType = NC_TranType.NC_TranType_Bill Then UpdatePurchaseCost(Me, TicketField)
                End If
            End If
        Catch ex As Exception
            ' Rollback happens only while the transaction is still open. An error after commit is
            ' rethrown without undoing the saved data.
            If bInTrans Then
                Tran.Rollback()
                bInTrans = False
            End If
            Throw ex
        Finally
            sd = Nothing
            lo = Nothing
            dsBill = Nothing
            dsBillI = Nothing
            adpBill = Nothing
            adpBillI = Nothing
            dr = Nothing
            ' The document is registered as the session object again whether the save succeeded or
            ' not.
            UpdateHeaderInfo()
            If Not IsNothing(oNav) Then oNav.CloseConnection()
        End Try
    End Function
    ''' <summary>
    ''' Writes existing lines (Index not 0) from currLine onward. When a line now sits lower than
    ''' where it was loaded (PrevLineNo &lt; iLine) and lines follow it, the lines after it are
    ''' written first by recursion. Example: an insert at the top moves A from 1 to 2 and B from 2
    ''' to 3. At A, recursion writes B to sequence 3, then A takes 2. The outer loop writes B again,
    ''' now with PrevLineNo 3.
    ''' </summary>
    Private Sub SaveCurrentItems(ByVal currLine As Long, ByRef adpBillI As SqlDataAdapter, ByRef sPO As String, ByRef lTranType As Long, Optional ByRef Conn As SqlConnection = Nothing, Optional ByRef Tran As SqlTransaction = Nothing)
        Dim iLine As Long
        Dim sd As FillLineItem
        For iLine = currLine To LineItems.Count
            sd = LineItems(iLine)
            If sd.Index <> 0 Then
                If sd.PrevLineNo < iLine And LineItems.Count > iLine Then SaveCurrentItems(iLine + 1, adpBillI, sPO, lTranType, Conn, Tran)
                SaveItem(adpBillI, sd, iLine, sPO, lTranType, Conn, Tran)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Inserts or updates one tblBillItem row, then writes its bin and lot changes as a batch of
    ''' procedure calls. It uses the caller's connection and transaction when one is given, and
    ''' opens its own helper otherwise.
    ''' </summary>
    Private Sub SaveItem(ByVal adpBillI As SqlDataAdapter, ByVal i As FillLineItem, ByVal iLine As Long, ByRef sPO As String, ByRef lTranType As Long, Optional ByRef Conn As SqlConnection = Nothing, Optional ByRef Tran As SqlTransaction = Nothing)
        Dim oNav As SQLHelper
        Dim dCost As Double
        Dim dQty As Double
        Dim dr As DataRow
        Dim dsBillI As New DataSet
        oNav = Nothing
        Dim lo As Lot
        Dim fb As FillBin
        Dim sSQL As String
        Dim drs() As DataRow
        Dim bNewRow As Boolean
        Try
            If IsNothing(Conn) Then
                oNav = New SQLHelper()
            Else
                oNav = New SQLHelper(False)
            End If
            ' The adapter is refilled for every line, so each call works on a fresh copy of the
            ' document's item rows, including rows written by earlier calls.
            adpBillI.Fill(dsBillI)
            bNewRow = False
            If i.Index = 0 Then
                dr = dsBillI.Tables(0).NewRow()
                bNewRow = True
            Else
                ' A line with an Index whose row is no longer found is inserted as a new row.
                drs = dsBillI.Tables(0).DefaultView.Table.Select("BItemID=" & i.Index)
                If drs.Length = 0 Then
                    dr = dsBillI.Tables(0).DefaultView.Table.NewRow()
                    bNewRow = True
                Else
                    dr = drs(0)
                End If
            End If

            ' Cost is spread with charges by CalcCost in save mode, converted by the line's
            ' conversion rate, and then converted to stored currency.
            dCost = GetSaveAmount(i.ConversionRate, CalcCost(i.Cost, i.Quantity, 0), -1, 1)
            dr("BItemBillID") = m_DocNo
            dr("BItemBillTranID") = m_TranType
            dr("BItemPOID") = i.OrderRef.DocNo
            dr("BItemPOTranID") = i.OrderRef.TranType
            dr("BitemItemID") = i.ItemID
            dr("BItemPOSeqNo") = i.OrderRef.LineNo
            dr("BItemMatrixID") = cDAL.Ztn(i.StyleMatrixID, False, Nothing)
            ' Order ship dates in 1950 or earlier, such as an unset date, are replaced by the
            ' current time.
            dr("BItemShipDate") = IIf(Year(i.OrderRef.ShipDate) > 1950, i.OrderRef.ShipDate, Date.Now)
            dr("BItemSeqNo") = iLine
            dr("BItemDescription") = cDAL.Ztn(i.Description, False, Nothing)
            dQty = GetSaveQty(i.ConversionRate, i.Quantity, 1)
            dr("BItemQuantity") = dQty * m_Factor
            ' ShippedPrev grows by the saved quantity before m_Factor is applied.
            i.ShippedPrev = i.ShippedPrev + dQty
            dr("BItemCostPer") = GetSaveFX(dCost, mFX.ExchangeRate)
            dr("BItemUOMID") = i.UOM
            dr("BItemConversionRate") = i.ConversionRate
            ' The QuickBooks line ID is written back from the row's own value, so this save never
            ' changes it.
            dr("BItemQBTxnLineID") = cDAL.Ztn(dr("BItemQBTxnLineID"), False, Nothing)
            dr("BItemComment") = cDAL.Ztn(i.Comment, False, Nothing)
            objflds.SaveValues(dr, i.CustomFieldTable, i)
            If bNewRow Then dsBillI.Tables(0).DefaultView.Table.Rows.Add(dr)
            oNav.Update_Adapter(adpBillI, dsBillI.Tables(0), Nothing, Nothing)

            sSQL = " SELECT BItemID FROM tblBillItem WHERE BItemBillID = " & m_DocNo & " AND BItemBillTranID = " & CInt(m_TranType) & " AND BItemSeqNo = " & iLine
            ' The new row's ID is read back by document, type and sequence number, which is why
            ' sequence numbers must be settled before new lines are saved.
            If bNewRow Then i.Index = CInt(oNav.ExecScalar(sSQL, Conn, Tran, Nothing))

            If i.OrderRef.DocNo <> 0 Then
                If sPO = "" Then
                    sPO = sPO & "," & i.OrderRef.DocNo & ","
                ElseIf InStr(1, sPO, "," & i.OrderRef.DocNo & ",") = 0 Then
                    sPO = sPO & i.OrderRef.DocNo & ","
                End If
                ' Only the first order reference's type is kept for the shipped-total update in
                ' Save.
                If lTranType = 0 Then
                    lTranType = i.OrderRef.TranType
                End If
            End If

            sSQL = ""
            ' Deletions use OriginalItemID and PrevLineNo, the keys as stored before this save,
            ' while updates use the current ItemID and iLine and still pass PrevLineNo.
            For Each fb In i.FillBins.DeletedItems
                sSQL = sSQL & ";exec sp_DeleteItemLot " & m_DocNo & "," & CInt(m_TranType) & "," & i.OriginalItemID & "," & fb.BinID & "," & i.OrderRef.DocNo & "," & CInt(i.OrderRef.TranType) & "," & i.PrevLineNo
            Next

            For Each fb In i.FillBins
                For Each lo In fb.Lots.DeletedItems
                    sSQL = sSQL & ";exec sp_DeleteItemLotNumbers " & m_DocNo & "," & CInt(m_TranType) & "," & i.OriginalItemID & "," & fb.BinID & "," & i.OrderRef.DocNo & "," & CInt(i.OrderRef.TranType) & "," & i.PrevLineNo & "," & FixField(lo.ItemLot.LotSer, NCDataTypes.NCFieldType.ncString)
                Next
                ' Every bin is updated with its signed, converted quantity and the receive date.
                ' Each lot then writes its own item-lot SQL followed by its lot-number update.
                sSQL = sSQL & ";EXEC sp_UpdateItemLot " & m_DocNo & "," & CInt(m_TranType) & "," & i.ItemID & "," & fb.BinID & "," & i.OrderRef.DocNo & " ," & CInt(i.OrderRef.TranType) & " ," & iLine & "," & FixField(m_ReceiveDate, NCDataTypes.NCFieldType.ncDate) & ",NULL," & GetSaveQty(i.ConversionRate, fb.Quantity * m_Factor, 1) & "," & i.PrevLineNo
                fb.Index = 1
                For Each lo In fb.Lots
                    sSQL = sSQL & "; " & lo.ItemLot.GetSaveSQL()
                    sSQL = sSQL & ";EXEC sp_UpdateItemLotNumbers " & m_DocNo & "," & CInt(m_TranType) & "," & i.ItemID & "," & fb.BinID & "," & i.OrderRef.DocNo & "," & CInt(i.OrderRef.TranType) & "," & iLine & "," & FixValue(lo.ItemLot.LotSer, "String", 0) & "," & FixField(lo.Comment, NCDataTypes.NCFieldType.ncString) & "," & GetSaveQty(i.ConversionRate, lo.Quantity * m_Factor, 1) & "," & FixField(Now(), NCDataTypes.NCFieldType.ncDatetime) & "," & FixField(Now(), NCDataTypes.NCFieldType.ncDatetime) & "," & FixField(lo.PartOf, NCDataTypes.NCFieldType.ncString) & "," & i.PrevLineNo
                    lo.Index = 1
                Next
            Next

            If sSQL <> "" Then
                ' Each statement was prefixed with a semicolon, so the first character is dropped
                ' before the batch runs.
                sSQL = Mid(sSQL, 2)
                oNav.ExecNonQuery(sSQL, Conn, Tran, Nothing)
            End If
            ' The stored keys now match this save, so a later save deletes and updates against
            ' them.
            i.OriginalItemID = i.ItemID
            i.PrevLineNo = CInt(iLine)
        Catch ex As Exception
            Throw ex
        Finally
            ' Only a helper opened by this method is closed. A shared connection stays with Save.
            If IsNothing(Conn) AndAlso Not oNav Is Nothing Then oNav.CloseConnection()
        End Try
    End Sub
    Public Sub AllocateDeps(ByVal Ticket As String)
        Dim bPartOf As Boolean
        ' AutoAllocateDeps reports problems as a returned string and sets bPartOf through its
        ' ByRef argument. A non-empty string is turned into an exception that says the receiver
        ' was already saved.
        Dim sErr As String = AutoAllocateDeps(DocNo, TranType, Location, bPartOf, TicketField)
        If sErr <> "" Then
            On Error GoTo 0
            Throw New Exception("The receiver was saved but one or more errors occured while trying to auto-allocate the quantity received to sales order or work orders - ReceiveItem:AllocateDeps")
        End If
        ' Part-of allocation runs only when AutoAllocateDeps flagged it and the PartOfOnImport
        ' preference is on.
        If bPartOf Then
            If CBool(objprefs.GetValue("PartOfOnImport", False)) Then
                AllocatePartOf(DocNo, TranType, Ticket)
            End If
        End If
    End Sub
End Class
