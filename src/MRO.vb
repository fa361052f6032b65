' Represents one MRO document: header fields such as customer, vendor, ship-to, dates and terms,
' plus its line items. It loads the document through the sp_LoadMRO procedure and writes it back
' to tblMRO and tblMROItem in one SQL transaction. The constructor binds the object to a session
' user through the ticket. AddNew or Load then reset the state through Clear and fill it. Property
' setters mark m_HasChanged, and Save checks HasChanged and Validate before writing the header,
' removing deleted lines and then updating or inserting the remaining lines. UpdateHeaderInfo
' publishes the object as the session's objShare and keeps the Nav scroller's TranType in step.
Imports System.Data.SqlClient

<System.Runtime.InteropServices.ProgId("MRO_NET.MRO")> _
Public Class MRO

''' <summary>
''' Passed to CheckFieldLen as the source name by the FactoryOrderNum and CustomerPO setters; the
''' other length-checked setters pass their own setter name instead.
''' </summary>
Private Const MODNAME As String = "MRO"

Private m_ShipDate As Date
Private m_ShipTo As Integer
Private m_SalesRep As Integer
Private m_Class As Integer
Private m_Terms As Integer
Private m_CustomerPO As String
Private m_Customer As Integer
Private m_DocDate As Date
Private m_Memo As String
Private m_PreparedBy As String
Private m_ShipMethod As Integer
Private m_Location As Integer
Private m_FOB As String
Private m_DocNo As Integer
Private m_TranType As NC_TranType
Private m_Items As MROLineItems
Private m_IsLoaded As Boolean
Private m_HasChanged As Boolean
Private m_PriceLevel As Short
Private m_ReadOnly As Boolean
Private m_Factor As Short
Private m_IsApproved As Boolean
Private m_FactoryOrderNum As String
''' <summary>
''' Load fills it from the audit columns, Clear resets it to the current user and time, and Save
''' stamps it; Save also compares its ModifiedDate with Nav.LastModified.
''' </summary>
Private mRecInfo As RecordInfo      'Record Modified/Create Date/By
''' <summary>
''' Replaced by a new Collection in both Load and AddNew, and read and written only through the
''' default CustomField property.
''' </summary>
Private colCF As Collection 'Custom Fields, contains the actual values entered

Private m_VerifyNCID As Boolean
''' <summary>
''' True after Clear, False after Load or a committed Save. It decides whether Save inserts or
''' updates the header row and whether deleted lines are removed.
''' </summary>
Private m_IsNew As Boolean
''' <summary>
''' TranType and LastDocNo are kept in step with this object, and Save compares its LastModified
''' with the in-memory modified date.
''' </summary>
Private Nav As New Scroll

Private m_Vendor As Integer

Private objUser As PriteNex.User

Private mTicketField As String
Private mobjPrefs As CompanyPreference
Private mobjFlds As CustomFields

''' <summary>
''' Assigned by Save to the header SELECT, whose adapter later writes the header row back.
''' </summary>
Private sSqlMRO As String
Private sSqlMROI As String

Public ReadOnly Property Ticket() As String
    Get
        Ticket = mTicketField
    End Get
End Property

Public ReadOnly Property CompanyPrefs() As CompanyPreference
    Get
        CompanyPrefs = mobjPrefs
    End Get
End Property
Public ReadOnly Property CustomFields() As CustomFields
    Get
        CustomFields = mobjFlds
    End Get
End Property

Public ReadOnly Property RecordInfo() As RecordInfo
    Get
        RecordInfo = mRecInfo
    End Get
End Property

Public ReadOnly Property PriceLevel() As Short
    Get
        PriceLevel = m_PriceLevel
    End Get
End Property

Public Property FactoryOrderNum() As String
    Get
        FactoryOrderNum = m_FactoryOrderNum
    End Get
    Set(ByVal Value As String)
        If Not CheckFieldLen("FactoryOrderNum", Value, 255, MODNAME) Then
            Exit Property
        End If
        ' A False result from CheckFieldLen (limit 255) leaves the stored value untouched.
        m_FactoryOrderNum = ChangeVal(m_IsLoaded, m_FactoryOrderNum, Value, m_HasChanged, m_ReadOnly, "FactoryOrderNum_Let")

    End Set
End Property

Public Property IsApproved() As Boolean
    Get
        IsApproved = m_IsApproved
    End Get
    Set(ByVal Value As Boolean)

        ' When the preference does not require approval, any assignment forces the flag to True.
        ' It does so without a permission check, a Save or a database write.
        If Not CBool(mobjPrefs("SORequireApproval", False)) Then
            m_IsApproved = True
            Exit Property
        End If

        ' The preference is already known to be True at this point, so the second half of the Or
        ' is False and only the user's SOCanApprove value decides.
        If Not CBool(cDAL.Nlz(Me.objUser("SOCanApprove"), 0) Or Not CBool(mobjPrefs("SORequireApproval", False))) Then
            RaiseError(AOErrors.AO_PermissionDenied, "MRO:IsApproved")
            Exit Property
        End If

        ' Assigning the current value does nothing, which avoids an unneeded Save.
        If m_IsApproved = Value Then
            Exit Property
        End If

        ' Save runs while the old flag is still set, so Validate's approved-lock check does not
        ' block it, and a new header row exists before the UPDATE. A False result leaves the flag
        ' unchanged.
        If Not Save() Then
            Exit Property
        End If

        Dim objDB As SQLHelper = Nothing
        Try
            objDB = New SQLHelper
            Dim mSql As String = "UPDATE tblMRO" & _
                " SET MROIsApproved = " & Math.Abs(CInt(Value)) & _
                " WHERE MROID = " & m_DocNo
            objDB.ExecNonQuery(mSql)
            ' The in-memory flag changes only after the UPDATE has succeeded.
            m_IsApproved = Value
        Catch ex As Exception
            Throw ex
        Finally
            If Not objDB Is Nothing Then
                objDB.CloseConnection()
            End If
            objDB = Nothing
        End Try

    End Set
End Property

Public ReadOnly Property IsNewRecord() As Boolean
    Get
        IsNewRecord = m_IsNew
    End Get
End Property
Public ReadOnly Property LineItems() As MROLineItems
    Get
        LineItems = m_Items
    End Get
End Property

Public Property TranType() As NC_TranType
    Get
        TranType = m_TranType
    End Get
    Set(ByVal Value As NC_TranType)
        ' Only the MRO type is accepted. Accepting it also sets Nav.TranType and resets m_Factor
        ' to 1.
        Select Case Value
            Case NC_TranType.NC_TranType_MRO
                m_TranType = Value
                Nav.TranType = Value
                m_Factor = 1
            Case Else
                RaiseError(AOErrors.AO_Invalid_Tran_Type, "MRO:TranType")
        End Select

    End Set
End Property


Public Property ShipDate() As Date
    Get
        ShipDate = m_ShipDate
    End Get
    Set(ByVal Value As Date)
        m_ShipDate = ChangeVal(m_IsLoaded, m_ShipDate, Value, m_HasChanged, m_ReadOnly, "ShipDate_Let")
    End Set
End Property

Public Property ShipTo() As Integer
    Get
        ShipTo = m_ShipTo
    End Get
    Set(ByVal Value As Integer)
        m_ShipTo = ChangeVal(m_IsLoaded, m_ShipTo, Value, m_HasChanged, m_ReadOnly, "ShipTo_Let")
    End Set
End Property

Public Property SalesRep() As Integer
    Get
        SalesRep = m_SalesRep
    End Get
    Set(ByVal Value As Integer)
        m_SalesRep = ChangeVal(m_IsLoaded, m_SalesRep, Value, m_HasChanged, m_ReadOnly, "SalesRep_Let")
    End Set
End Property

Public Property Class_Renamed() As Integer
    Get
        Class_Renamed = m_Class
    End Get
    Set(ByVal Value As Integer)
        m_Class = ChangeVal(m_IsLoaded, m_Class, Value, m_HasChanged, m_ReadOnly, "Class_Let")
    End Set
End Property

Public Property Terms() As Integer
    Get
        Terms = m_Terms
    End Get
    Set(ByVal Value As Integer)
        m_Terms = ChangeVal(m_IsLoaded, m_Terms, Value, m_HasChanged, m_ReadOnly, "Terms_Let")
    End Set
End Property


Public Property CustomerPO() As String
    Get
        CustomerPO = m_CustomerPO
    End Get
    Set(ByVal Value As String)
        If Not CheckFieldLen("CustomerPO", Value, 50, MODNAME) Then
            Exit Property
        End If
        m_CustomerPO = ChangeVal(m_IsLoaded, m_CustomerPO, Value, m_HasChanged, m_ReadOnly, "CustomerPO_Let")
    End Set
End Property

Public Property Vendor() As Integer
    Get
        Vendor = m_Vendor
    End Get
    Set(ByVal Value As Integer)
        ' An unchanged value is ignored only once the object is loaded. Before that, the same
        ' value still goes through the checks below.
        If Value = m_Vendor And IsLoaded Then Exit Property
        If m_ReadOnly Then RaiseError(AOErrors.AO_Read_Only, "Vendor_Let")

        ' Zero clears the vendor without the shipped check and without marking the object changed.
        If Value = 0 Then
            m_Vendor = 0
            Exit Property
        End If
        ' Once any line reports HasShipped, a nonzero vendor change raises AO_CantChangeCust.
        If LineItems.HasShipped Then
            RaiseError(AOErrors.AO_CantChangeCust, "Vendor_Let")
        End If

        m_Vendor = Value
        m_HasChanged = True
    End Set
End Property

Public Property Customer() As Integer
    Get
        Customer = m_Customer
    End Get
    Set(ByVal Value As Integer)
        Dim ds As DataSet = Nothing
        ' The rules are the same as for Vendor: unchanged values are skipped when loaded, and 0
        ' clears without marking a change.
        If Value = m_Customer And IsLoaded Then Exit Property

        If m_ReadOnly Then RaiseError(AOErrors.AO_Read_Only, "Customer_Let")

        If Value = 0 Then
            m_Customer = 0
            Exit Property
        End If

        If LineItems.HasShipped Then
            RaiseError(AOErrors.AO_CantChangeCust, "Customer_Let")
        End If

        Dim ErrDescr As String
        ' The returned string is compared with "EOF" below. Only when it differs does the code
        ' read row 0 of ds.
        ErrDescr = GetCustomerSOData(ds, Value)

        ' A user with a nonzero SalesRepID may only pick customers whose SalesRep matches. For
        ' example, a user with rep 5 choosing a customer with rep 7 raises the error; users with
        ' SalesRepID 0 skip the check.
        If ErrDescr <> "EOF" AndAlso cDAL.Nlz(Me.objUser.Value("SalesRepID"), 0) <> 0 AndAlso cDAL.Nlz(Me.objUser.Value("SalesRepID"), 0) <> cDAL.Nlz(ds.Tables(0).Rows(0)("SalesRep"), 0) Then
            RaiseError(AOErrors.AO_INVALID_CUST_FOR_SALESREP, "Customer_Let", "Sales reps can only select their own customers. Please set the default Sales Rep in the Customer List.")
        End If

        ' With no customer data, only the price level resets to 0, and ship method, terms and
        ' sales rep keep their previous values. Otherwise those three are assigned through their
        ' setters, so they pass through ChangeVal like user edits.
        If ErrDescr = "EOF" Then
            m_PriceLevel = 0
        Else
            m_PriceLevel = cDAL.Nlz(ds.Tables(0).Rows(0)("PriceName"), 0)
            Me.ShipMethod = cDAL.Nlz(ds.Tables(0).Rows(0)("ShipMethod"), 0)
            Me.Terms = cDAL.Nlz(ds.Tables(0).Rows(0)("Terms"), 0)
            Me.SalesRep = cDAL.Nlz(ds.Tables(0).Rows(0)("SalesRep"), 0)
        End If

        'Set the ship to address
        Dim lDefShipTo As String
        ' A numeric result such as "3" becomes m_ShipTo. Any non-numeric text is passed on as the
        ' error message.
        lDefShipTo = GetDefaultAddress(NC_TableName.NC_Table_Customer, Value, NC_AddressType.NC_AddType_ShipTo, "AddSeqNo")
        If Not IsNumeric(lDefShipTo) Then
            RaiseError(AOErrors.AO_InvalidCustomer, "MRO:Customer_Let", lDefShipTo)
        Else
            m_ShipTo = lDefShipTo
        End If

        ' The customer is stored last, after its defaults and ship-to have been applied.
        m_Customer = Value
        m_HasChanged = True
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

Public Property Memo() As String
    Get
        Memo = m_Memo
    End Get
    Set(ByVal Value As String)
        If Not CheckFieldLen("Memo", Value, 255, "Memo_Let") Then
            Exit Property
        End If
        m_Memo = ChangeVal(m_IsLoaded, m_Memo, Value, m_HasChanged, m_ReadOnly, "Memo_Let")
    End Set
End Property

Public Property PreparedBy() As String
    Get
        PreparedBy = m_PreparedBy
    End Get
    Set(ByVal Value As String)
        If Not CheckFieldLen("Prepared By", Value, 30, "PreparedBy_Let") Then
            Exit Property
        End If
        m_PreparedBy = ChangeVal(m_IsLoaded, m_PreparedBy, Value, m_HasChanged, m_ReadOnly, "PreparedBy_Let")
    End Set
End Property

Public Property ShipMethod() As Integer
    Get
        ShipMethod = m_ShipMethod
    End Get
    Set(ByVal Value As Integer)
        m_ShipMethod = ChangeVal(m_IsLoaded, m_ShipMethod, Value, m_HasChanged, m_ReadOnly, "ShipMethod_Let")
    End Set
End Property
Public Property Location() As Integer
    Get
        Location = m_Location
    End Get
    Set(ByVal Value As Integer)
        m_Location = ChangeVal(m_IsLoaded, m_Location, Value, m_HasChanged, m_ReadOnly, "Location_Let")

    End Set
End Property


Public Property DocNo() As Integer
    Get
        DocNo = m_DocNo
    End Get
    Set(ByVal Value As Integer)
        ' Assigning 0 while no number is set asks GetNextDocNo for one, which is how AddNew
        ' numbers new documents. Assigning 0 when m_DocNo is already, say, 12 falls into the next
        ' branch and raises AO_DOCNO_LT_ZERO.
        If Value = 0 And m_DocNo = 0 Then
            'auto generate
            m_DocNo = GetNextDocNo(m_TranType, Nothing, Nothing)
        Else
            If Value <= 0 Then
                RaiseError(AOErrors.AO_DOCNO_LT_ZERO, "MRODocNo_Let")
            Else
                If Value = m_DocNo Then Exit Property

                ' Uniqueness is checked for the current TranType before ChangeVal accepts the
                ' value.
                If IsUniqueDocNo(m_TranType, Value, False) Then
                    m_DocNo = ChangeVal(m_IsLoaded, m_DocNo, Value, m_HasChanged, m_ReadOnly, "DocNo_Let")
                Else
                    RaiseError(AOErrors.AO_DUPLICATE_DOCNO, "MRODocNo_Let")
                End If
            End If
        End If

        'update obj nav
        Nav.LastDocNo = m_DocNo
    End Set
End Property


Public Property FOB() As String
    Get
        FOB = m_FOB
    End Get
    Set(ByVal Value As String)
        If Not CheckFieldLen("FOB", Value, 50, "FOB_Let") Then
            Exit Property
        End If
        m_FOB = ChangeVal(m_IsLoaded, m_FOB, Value, m_HasChanged, m_ReadOnly, "FOB_Let")
    End Set
End Property


''' <summary>
''' Load and AddNew set this after filling the object. Until then, the Vendor and Customer setters
''' do not skip unchanged values.
''' </summary>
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
        ' m_ReadOnly is assigned only here, from the user's full permission on sales orders. The
        ' setters' read-only checks therefore see the value from the last time this getter ran,
        ' which Validate also triggers.
        m_ReadOnly = Not objUser.HasPermission(NC_TranType.NC_TranType_SalesOrder, AccessLevel.FULL)
        ReadOnly_Renamed = m_ReadOnly
    End Get
End Property

Public Property HasChanged() As Boolean
    Get
        ' Reports True if the header flag or any line's HasChanged is set, and otherwise falls
        ' through to the default False. The setter pushes the value to the header and every line.
        If m_HasChanged Then
            HasChanged = True
            Exit Property
        End If

        For Each item As MROLineItem In LineItems
            If item.HasChanged Then
                HasChanged = True
                Exit Property
            End If
        Next
    End Get
    Set(ByVal Value As Boolean)
        ResetHasChanged(Value)
    End Set
End Property

Public ReadOnly Property Amount() As Decimal
    Get
        For Each li As MROLineItem In LineItems
            ' Sums QtyOrdered × Price over the lines; lines of 2 × 10 and 3 × 5 give 35. An empty
            ' list gives 0.
            Amount += li.QtyOrdered * li.Price
        Next
    End Get
End Property

Public ReadOnly Property OpenAmount() As Decimal
    Get
        For Each li As MROLineItem In LineItems
            ' Same sum as Amount but using each line's BackOrder quantity, so fully shipped lines
            ' contribute 0.
            OpenAmount += li.BackOrder * li.Price
        Next
    End Get
End Property

''' <summary>
''' Used as the key for header custom fields in Load, Save and the CustomField property.
''' </summary>
Public ReadOnly Property CustomFieldTable As String
    Get
        Return "tblMRO"
    End Get
End Property

Default Public Property CustomField(ByVal FieldName As String) As Object
    Get
        Return mobjFlds.GetValue(colCF, FieldName, CustomFieldTable)
    End Get
    Set(ByVal Value As Object)
        ' Only a True result from SetValue marks the header as changed.
        If mobjFlds.SetValue(colCF, FieldName, CustomFieldTable, Value) Then m_HasChanged = True
    End Set
End Property

''' <summary>
''' Relies on objUser, so the constructor calls it only after the session user is set. The location
''' falls back to 10 when the user's LocID is null or 0, and both dates default to today.
''' </summary>
Private Sub Class_Initialize_Renamed()
    m_Items = New MROLineItems
    m_Items.Parent = Me


    If cDAL.Nlz(Me.objUser("LocID"), 0) = 0 Then
        m_Location = 10
    Else
        m_Location = cDAL.Nlz(Me.objUser("LocID"), 0)
    End If
    m_ShipDate = Today
    m_DocDate = Today
End Sub
Public Sub New(ByVal Ticket As String, ByRef objPrefss As CompanyPreference, ByRef CustFlds As PriteNex.CustomFields)
    MyBase.New()
    ' The ticket must be a live key in App.Sessions. The user taken from it drives permission
    ' checks, default location and audit names.
    If Not App.Sessions.Contains(Ticket) Then
        Throw New Exception("Session expired.")
    End If
    mTicketField = Ticket
    objUser = CType(App.Sessions(mTicketField), SessionObjects).objUser
    mobjPrefs = objPrefss
    mobjFlds = CustFlds
    Class_Initialize_Renamed()
End Sub


Private Sub Class_Terminate_Renamed()
    m_Items = Nothing
    colCF = Nothing
End Sub

''' <summary>
''' Checks the required header fields, the approval lock, permissions, at least one line and an item
''' on every line, calling RaiseError for each failure. Save proceeds only when this returns True.
''' </summary>
Friend Function Validate() As Boolean
    If m_Customer = 0 Then
        RaiseError(AOErrors.AO_InvalidCustomer, "MRO:Validate", "Customer cannot be blank.")
    End If

    If m_Vendor = 0 Then
        RaiseError(AOErrors.AO_InvalidCustomer, "MRO:Validate", "Vendor cannot be blank.")
    End If

    If m_ShipTo = 0 Then
        RaiseError(AOErrors.AO_InvalidCustomer, "MRO:Validate", "Ship To cannot be blank.")
    End If

    If m_Location = 0 Then
        RaiseError(AOErrors.AO_InvalidCustomer, "MRO:Validate", "Ship from cannot be blank.")
    End If

    ' Once approved under an approval-required preference, any changed object fails here on Save.
    If m_IsApproved And CBool(mobjPrefs("SORequireApproval", False)) Then
        RaiseError(AOErrors.AO_Read_Only, "MRO:Validate", "No changes can be made once the sales order is approved.")
    End If

    ' Reading ReadOnly_Renamed also refreshes m_ReadOnly for later setter calls.
    If ReadOnly_Renamed Then RaiseError(AOErrors.AO_Read_Only, "MRO:Validate")

    If Not objUser.HasPermission(NC_TranType.NC_TranType_SalesOrder, AccessLevel.FULL) Then RaiseError(AOErrors.AO_PermissionDenied, "MRO:AddNew")

    If LineItems.Count < 1 Then RaiseError(AOErrors.AO_RECEIPT_NO_LINES, "MRO:Validate")

    For Each li As MROLineItem In LineItems
        If li.ItemID = 0 Then
            RaiseError(AOErrors.AO_InvalidCustomer, "MRO:Validate", "One of more lines do not have an item.")
        End If
    Next
    Return True
End Function

''' <summary>
''' Header columns are read from the first row only. A row adds a line only when its
''' MROIDisplayOrder differs from the last accepted one, so consecutive rows with display orders 1,
''' 1, 2 produce two lines. Because i starts at 0, a first row with display order 0 adds no line.
''' </summary>
Public Function Load(ByVal TranType As NC_TranType, ByVal DocNo As Integer, Optional ByRef IsNewObject As Boolean = True) As MRO
    Dim i As Integer
    Dim bAddr As Boolean = False

    Dim db As SQLHelper = Nothing
    Dim rs As DataRow, ds As DataSet, li As MROLineItem, dteEmpty As Date
    Dim sSql As String

    Try
        ' Clear resets all fields, builds an empty line collection and sets m_IsNew, so a reload
        ' never keeps old lines.
        Clear()
        db = New SQLHelper

        sSql = "exec sp_LoadMRO " & DocNo

        ds = db.GetDataSet(sSql, Nothing, Nothing, Nothing, True)
        colCF = Nothing
        colCF = New Collection

        'get tran info first
        If Not DsTableHasRows(ds, 0) Then Throw New Exception("MRO:Load - DocNo " & DocNo & " cannot be found.")

        For Each rs In ds.Tables(0).Rows
            If Not bAddr Then
                ' Goes through the TranType setter, so any type other than MRO raises.
                Me.TranType = TranType
                m_DocNo = DocNo
                m_Customer = rs("MROCustomerID")
                m_Class = Nlz(rs("MROClassID"), 0)
                m_FOB = Nlz(rs("MROFOB"), "")
                m_Location = rs("MROShipFromID")
                m_ShipTo = rs("MROShipToID")
                m_CustomerPO = Nlz(rs("MROCustomerPO"), "")
                m_DocDate = rs("MROOrderDate")
                m_ShipDate = rs("MRODueDate")
                m_PriceLevel = Nlz(rs("PriceNameID"), 0)
                m_Terms = Nlz(rs("MROTermID"), 0)
                m_SalesRep = Nlz(rs("MROSalesRepID"), 0)
                m_ShipMethod = Nlz(rs("MROShipMethodID"), 0)
                m_Memo = Nlz(rs("MRODescription"), "")
                m_PreparedBy = Nlz(rs("MROCreatedBy"), "")
                m_IsApproved = rs("MROIsApproved")
                m_Vendor = rs("MROVendorID")
                m_FactoryOrderNum = Nlz(rs("MROFactoryOrderNum"), "")
                mRecInfo.ModifiedDate = Nlz(rs("MROLastModified"), Now)
                mRecInfo.CreatedDate = Nlz(rs("MRODateCreated"), Now)
                mRecInfo.ModifiedBy = Nlz(rs("MROUserLastModified"), "N/A")
                mRecInfo.CreatedBy = Nlz(rs("MROUserCreated"), "N/A")

                'custom fields
                mobjFlds.LoadValues(ds, CustomFieldTable, Me)

                bAddr = True
            End If

            If i <> rs("MROIDisplayOrder") Then
                dteEmpty = Date.FromOADate(0)
                li = LineItems.AddLine(0, "", 0, 0, "", 0)

                li.ItemType = rs("NCItemTypeID")
                li.Comment = Nlz(rs("MROIComment"), "")
                li.Description = Nlz(rs("MROIDescription"), "")
                ' Stored amounts go to the *Save properties, while SetStandards receives the
                ' current standard price, cost and price level.
                li.PriceSave = rs("MROIPrice")
                li.UOM = rs("MROIUOMID")
                li.CostSave = rs("AverageCost")
                li.SetStandards(rs("Price"), li.CostSave, Nlz(rs("PriceLevelID"), 0))
                li.ConversionRate = rs("MROIConversionRate")
                li.IsCleared = rs("MROIIsCleared")
                li.Index = rs("MROICntr")
                li.ItemID = rs("MROIItemID")
                li.NameNumber = rs("FullName")
                li.PrevLineNo = rs("MROIDisplayOrder")
                li.QtyOrderedSave = rs("MROIQuantity")
                li.QtyShippedSave = Nlz(rs("MROIShipped"), 0)
                li.CommissionPercent = rs("MROICommissionPercent")
                li.Margin = rs("MROIMargin")
                mobjFlds.LoadValues(rs, li.CustomFieldTable, li)

                i = rs("MROIDisplayOrder")
            End If

        Next rs
        ' Marks the object loaded, re-runs each line's ConversionRate setter, and clears all
        ' change flags so the loaded values are not treated as edits. It then marks the record as
        ' existing and publishes it to the session.
        m_IsLoaded = True
        ResetConvRate()
        ResetHasChanged(False)
        m_IsNew = False
        UpdateHeaderInfo()

        Return Me
    Catch ex As Exception
        ' The exception is rethrown unchanged; Finally closes the connection either way.
        Throw ex
    Finally
        If Not db Is Nothing Then
            db.CloseConnection()
        End If
        rs = Nothing
        ds = Nothing
        db = Nothing
        li = Nothing
    End Try
End Function

''' <summary>
''' Returns True without touching the database when nothing changed, and returns False when Validate
''' does not pass. All writes share one transaction that is rolled back on any exception.
''' </summary>
Public Function Save() As Boolean
    Dim tran As SqlClient.SqlTransaction = Nothing

    Dim row As DataRow
    Dim adp As SqlClient.SqlDataAdapter
    Dim ds As DataSet
    Dim adp2 As SqlClient.SqlDataAdapter
    Dim ds2 As DataSet
    Dim li As MROLineItem
    Dim lDispOrder As Integer
    Dim db As SQLHelper = Nothing
    Dim conn As SqlConnection = Nothing
    Dim bBeginTran As Boolean
    Dim i As Integer
    Dim hdHold As String

    If Not HasChanged Then
        Save = True
        Exit Function
    End If

    If Not Validate Then
        Exit Function
    End If

    Try
        db = New SQLHelper
        conn = db.Connection
        tran = conn.BeginTransaction
        bBeginTran = True

        ' A new record keeps its number only if it is nonzero and unique, and otherwise takes the
        ' next one; SetNextDocNo then records the number used.
        If m_IsNew Then
            If m_DocNo = 0 Then
                m_DocNo = GetNextDocNo(m_TranType, Nothing, Nothing)
            Else
                If Not IsUniqueDocNo(m_TranType, m_DocNo, False, , ) Then
                    m_DocNo = GetNextDocNo(m_TranType, Nothing, Nothing)
                End If
            End If
            SetNextDocNo(m_TranType, m_DocNo, Nothing, Nothing)
        Else
            Nav.LastDocNo = m_DocNo

            'compare UserLastModified
            If mRecInfo.ModifiedDate < Nav.LastModified Then
                Throw New Exception("Invalid modified date!")
            End If
        End If

        sSqlMRO = " SELECT * FROM tblMRO WHERE MROID = " & m_DocNo
        adp = db.Execute_Command_Adapter(sSqlMRO, conn, tran)
        ds = New DataSet
        adp.Fill(ds)

        ' A new record gets a blank row added to the empty result. An existing record uses the
        ' last row returned for its MROID.
        If m_IsNew Then
            row = ds.Tables(0).NewRow
            ds.Tables(0).Rows.Add(row)
        Else
            row = ds.Tables(0).Rows(ds.Tables(0).Rows.Count - 1)
        End If
        If Not DsTableHasRows(ds, 0) Then
            Throw New Exception("No records found!")
        End If

        sSqlMROI = " SELECT * FROM tblMROItem WHERE MROIMROID = " & m_DocNo
        adp2 = db.Execute_Command_Adapter(sSqlMROI, conn, tran)
        ds2 = New DataSet
        adp2.Fill(ds2)

        ' An existing document with no stored lines throws and rolls back.
        If Not m_IsNew Then
            If Not DsTableHasRows(ds2, 0) Then
                Throw New Exception("No items found!")
            End If
        End If

        'save MRO values
        row("MROID") = m_DocNo
        row("MROCustomerID") = m_Customer
        row("MROVendorID") = m_Vendor
        row("MROClassID") = Ztn(m_Class)
        row("MROFOB") = Ztn(m_FOB)
        row("MROShipFromID") = m_Location
        row("MROShipToID") = m_ShipTo
        row("MROCustomerPO") = Ztn(m_CustomerPO)
        row("MROFactoryOrderNum") = Ztn(m_FactoryOrderNum)
        row("MROOrderDate") = m_DocDate
        row("MRODueDate") = m_ShipDate
        row("MROTermID") = Ztn(m_Terms)
        row("MROSalesRepID") = Ztn(m_SalesRep)
        row("MROShipMethodID") = Ztn(m_ShipMethod)
        row("MRODescription") = Ztn(m_Memo)
        row("MROCreatedBy") = Ztn(m_PreparedBy)

        ' Modified stamps are written on every save, while created stamps are written only when
        ' the record is new.
        mRecInfo.ModifiedDate = Now
        mRecInfo.ModifiedBy = cDAL.Nlz(objUser("UserName"), "")
        row("MROLastModified") = mRecInfo.ModifiedDate
        row("MROUserLastModified") = mRecInfo.ModifiedBy
        If IsNewRecord Then
            mRecInfo.CreatedDate = mRecInfo.ModifiedDate
            mRecInfo.CreatedBy = mRecInfo.ModifiedBy
            row("MRODateCreated") = mRecInfo.CreatedDate
            row("MROUserCreated") = mRecInfo.CreatedBy
        End If

        row("MROIsApproved") = m_IsApproved
        row("MROTranType") = TranType

        'save custom fields
        mobjFlds.SaveValues(ds, CustomFieldTable, Me)

        ' The header is written inside the transaction before any line.
        db.Update_Adapter(adp, ds.Tables(0), conn, tran)

        'Only the lines that have been marked for deletion are deleted,
        'instead of deleting every line and adding them all back.

        If Not m_IsNew Then
            'Delete all line items that have been marked for deletion
            For i = 1 To LineItems.DeletedItems.Count
                ' Deleted items are indexed from 1, and each one is removed by its MROICntr.
                li = CType(LineItems.DeletedItems.Item(i), MROLineItem)

                hdHold = " DELETE FROM tblMROItem WHERE MROIMROID = " & (m_DocNo) & " AND MROIMROTranType = " & m_TranType & " AND MROICntr = " & li.Index
                db.ExecNonQuery(hdHold, conn, tran)

            Next i
            ' The lines are refetched after the deletes, so SaveItem no longer finds removed rows
            ' in the table.
            ds2 = Nothing
            hdHold = " SELECT * FROM tblMROItem WHERE MROIMROID = " & m_DocNo & " AND MROIMROTranType = " & m_TranType
            adp2 = db.Execute_Command_Adapter(hdHold, conn, tran)
            ds2 = New DataSet
            adp2.Fill(ds2)
        End If
        'Now save the current line items to the tblMROItem table
        SaveCurrentItems(1, ds2, adp2, conn, tran)

        ' Runs after SaveCurrentItems has handled saved lines; lines with Index 0 have never been
        ' saved and are inserted with their position as display order.
        For lDispOrder = 1 To LineItems.Count
            li = LineItems.Item(lDispOrder)
            If li.Index = 0 Then
                SaveItem(adp2, ds2, li, lDispOrder, conn, tran)
            End If
        Next

        ' bBeginTran is cleared after Commit so the Catch block never rolls back a committed
        ' transaction.
        If bBeginTran Then
            tran.Commit()
            bBeginTran = False
        End If
        bBeginTran = False

        m_IsNew = False
        ' The setter clears the header flag and every line's flag after the commit.
        HasChanged = False
        Save = True
        Exit Function

    Catch ex As Exception
        ' Any failure rolls back the header and all line writes, then rethrows.
        If bBeginTran Then
            tran.Rollback()
            bBeginTran = False
        End If
        Throw ex
    Finally
        li = Nothing
        ds = Nothing
        ds2 = Nothing
        row = Nothing
        adp = Nothing
        adp2 = Nothing
        conn = Nothing
        tran = Nothing
        If Not db Is Nothing Then db.CloseConnection()
        db = Nothing
    End Try

End Function
''' <summary>
''' Walks the lines from currLine to the end and saves each already-saved line (Index ≠ 0) with its
''' current position as display order. When a line sits at a later position than its PrevLineNo and
''' lines follow it, those lines are saved first by recursion, and the outer loop then visits them
''' again.
''' </summary>
Private Sub SaveCurrentItems(ByRef currLine As Integer, ByRef dsItems As DataSet, Optional ByRef adpMROI As SqlClient.SqlDataAdapter = Nothing, Optional ByVal Conn As SqlConnection = Nothing, Optional ByVal Tran As SqlTransaction = Nothing)

    Dim i As Integer
    Dim li As MROLineItem
    Dim Cnt As Integer

    i = currLine
    Cnt = LineItems.Count
    Do While i <= Cnt
        li = LineItems.Item(i)
        If li.Index <> 0 Then
            If li.PrevLineNo < i And LineItems.Count > i Then SaveCurrentItems(i + 1, dsItems, adpMROI, Conn, Tran)
            SaveItem(adpMROI, dsItems, li, i, Conn, Tran)
        End If
        i = i + 1
    Loop

End Sub
''' <summary>
''' Finds the table row by MROICntr or creates a new one, copies the line's values and custom fields
''' into it, and writes the table through adpMROI, which Save built on the transaction's connection.
''' </summary>
Private Sub SaveItem(ByRef adpMROI As SqlClient.SqlDataAdapter, ByRef dsMROI As DataSet, ByRef i As MROLineItem, ByRef DispOrd As Integer, Optional ByVal Conn As SqlConnection = Nothing, Optional ByVal Tran As SqlTransaction = Nothing)
    Dim rows() As DataRow
    Dim db As SQLHelper
    Dim row As DataRow
    Dim view As DataView

    Dim bNew As Boolean

    If Not IsNothing(Conn) And Not IsNothing(Tran) Then
        db = New SQLHelper(False)
    Else
        db = New SQLHelper(True)
    End If

    view = dsMROI.Tables(0).DefaultView
    bNew = False
    ' Index 0 means the line has never been saved. A nonzero Index with no matching row also
    ' becomes a new row.
    If i.Index = 0 Then
        row = view.Table.NewRow
        bNew = True
    Else
        rows = view.Table.Select("MROICntr=" & i.Index)
        If rows.Length = 0 Then
            row = view.Table.NewRow
            bNew = True
        Else
            row = rows(0)
        End If
    End If

    row("MROIMROID") = m_DocNo
    row("MROIMROTranType") = TranType
    row("MROIItemID") = i.ItemID
    row("MROIDisplayOrder") = DispOrd
    row("MROIDescription") = Ztn(i.Description)
    row("MROIQuantity") = i.QtyOrderedSave
    row("MROIShipped") = i.QtyShippedSave
    row("MROIUOMID") = i.UOM
    row("MROIConversionRate") = i.ConversionRate
    row("MROIPrice") = i.PriceSave
    row("MROIComment") = Ztn(i.Comment)
    row("MROIIsCleared") = i.IsCleared
    row("MROICommissionPercent") = i.CommissionPercent
    row("MROIMargin") = i.Margin

    'save custom fields
    mobjFlds.SaveValues(row, i.CustomFieldTable, i)

    If bNew Then view.Table.Rows.Add(row)

    db.Update_Adapter(adpMROI, dsMROI.Tables(0))
    ' A new line takes the identity its insert made, so the next save updates it.
    If bNew Then i.Index = CInt(db.ExecScalar("SELECT @@IDENTITY", Conn, Tran))

    ' After a save, PrevLineNo holds the row's Index rather than its display order, and
    ' SaveCurrentItems compares it with the position on the next save.
    i.PrevLineNo = i.Index

End Sub

''' <summary>
''' Sets the header flag and every line's flag, so HasChanged reads the same value afterwards.
''' </summary>
Friend Sub ResetHasChanged(ByRef bValue As Boolean)
    m_HasChanged = bValue
    For Each li As MROLineItem In LineItems
        li.HasChanged = bValue
    Next
End Sub

''' <summary>
''' Assigns each line's rate to itself so the ConversionRate setter runs on loaded values.
''' </summary>
Private Sub ResetConvRate()
    For Each li As MROLineItem In LineItems
        li.ConversionRate = li.ConversionRate
    Next
End Sub


''' <summary>
''' Approval defaults to True when the preference does not require it, and to False otherwise. The
''' location resets to 10 here rather than to the user's LocID, and the audit stamps take the
''' current user and time.
''' </summary>
Friend Sub Clear()
    m_DocNo = 0
    m_ShipDate = Today
    m_DocDate = Today
    m_ShipTo = 0
    m_Class = 0
    m_SalesRep = 0
    m_Terms = 0
    m_CustomerPO = ""
    m_FactoryOrderNum = ""
    m_Customer = 0
    m_Vendor = 0
    m_Memo = ""
    m_PreparedBy = ""
    m_Location = 10
    m_IsApproved = Not CBool(mobjPrefs("SORequireApproval", False))
    m_FOB = ""
    m_Factor = 1
    m_IsLoaded = False
    m_HasChanged = False
    m_PriceLevel = 0

    mRecInfo.ModifiedBy = cDAL.Nlz(objUser("UserName"), "")
    mRecInfo.CreatedBy = mRecInfo.ModifiedBy
    mRecInfo.ModifiedDate = Now
    mRecInfo.CreatedDate = Now


    m_Items = Nothing
    m_Items = New MROLineItems
    m_Items.Parent = Me
    m_IsNew = True
    UpdateHeaderInfo()
End Sub
Public Sub Activate()
    UpdateHeaderInfo()
End Sub

''' <summary>
''' The ticket must still be in App.Sessions; this object becomes that session's objShare.
''' </summary>
Friend Sub UpdateHeaderInfo()
    Dim objUserx As SessionObjects
    objUserx = CType(App.Sessions(mTicketField), SessionObjects)
    objUserx.objShare = Me
    Nav.TranType = m_TranType
End Sub


''' <summary>
''' Permission is checked before anything is cleared. Setting DocNo to 0 after Clear triggers
''' auto-numbering. The object is marked loaded with all flags cleared, so Save writes nothing until
''' a field changes.
''' </summary>
Public Function AddNew(ByRef TranType As NC_TranType) As MRO

    If Not objUser.HasPermission(NC_TranType.NC_TranType_SalesOrder, AccessLevel.FULL) Then RaiseError(AOErrors.AO_PermissionDenied, "MRO:AddNew")

    Clear()
    Me.TranType = TranType
    Me.DocNo = 0
    m_IsLoaded = True

    ResetConvRate()
    ResetHasChanged(False)

    UpdateHeaderInfo()
    colCF = New Collection

    AddNew = Me
End Function

''' <summary>
''' Replaces the line collection as given, without setting its Parent.
''' </summary>
Friend Sub CloneHelper(ByRef LI As MROLineItems)
    m_Items = LI
End Sub

''' <summary>
''' Same sum as Amount but returned as a Double; an empty list gives 0.
''' </summary>
Public Function TotalPrice() As Double
    For Each li As MROLineItem In LineItems
        TotalPrice += li.Price * li.QtyOrdered
    Next

End Function

''' <summary>
''' Sums Cost × QtyOrdered per line; for example, lines of 2 × 4 and 1 × 6 give 14.
''' </summary>
Public Function TotalCost() As Double
    For Each li As MROLineItem In LineItems
        TotalCost += li.Cost * li.QtyOrdered
    Next

End Function

''' <summary>
''' Adds each line's TotalWithMargin value; an empty list gives 0.
''' </summary>
Public Function TotalWithMargin() As Double
    For Each li As MROLineItem In LineItems
        TotalWithMargin += li.TotalWithMargin
    Next

End Function


''' <summary>
''' Adds each line's Commission value; an empty list gives 0.
''' </summary>
Public Function TotalCommission() As Double
    For Each li As MROLineItem In LineItems
        TotalCommission += li.Commission
    Next
End Function
End Class
