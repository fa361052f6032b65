' Holds one payment attached to a shared document object, tracking its amount, card transaction
' state and a change flag. The three-argument constructor needs a live session ticket. It takes
' the shared document and user from that session, then Class_Initialize_Renamed creates the
' PaymentMethod and defaults the card transaction type to Auth_only. Most setters pass through
' ChangeVal along with m_HasChanged, and HasChanged also reports changes in the loaded Customer.
' SetStatus derives m_Processed from the transaction IDs, and that flag then locks PaymentAmount
' and gates ProcessCreditCard.
Option Explicit On

Imports System.Xml
''' <summary>
''' The class is exposed to COM under the ProgId shown. The parameterless constructor does none of
''' the session setup or Class_Initialize_Renamed work, so m_PaymentMethodID stays Nothing until it
''' is assigned; PaymentMethodID and PaymentMethodName read through that object.
''' </summary>
<Serializable(), System.Runtime.InteropServices.ProgId("Payment_NET.Payment")> Public Class Payment

    'local variable(s) to hold property value(s)
    Private Const MODNAME As String = "Payment"
    ''' <summary>
    ''' Holds a PaymentMethod object rather than a plain number. Its ID backs PaymentMethodID, and
    ''' its PaymentType is copied into m_PaymentTypeID whenever the ID is set.
    ''' </summary>
    Private m_PaymentMethodID As PaymentMethod
    Private m_PaymentAmount As Double
    Private m_PaymentTranType As NCDataTypes.CCTranType
    Private m_PaymentAuthCode As String
    Private m_PaymentTranID As String
    Private m_PriorTranID As String
    Private m_PaymentTypeID As NCDataTypes.NC_PaymentType
    Private m_CheckNo As String
    Private m_QBTxnID As String
    ''' <summary>
    ''' Dirty flag that setters hand to ChangeVal alongside the old and new values; the HasChanged
    ''' setter writes it directly.
    ''' </summary>
    Private m_HasChanged As Boolean
    Private m_CustomerID As Integer
    Private m_SalesOrderRef As Integer
    Private m_SalesOrderCharges As Double
    Private m_Cust As Customer
    Private m_Processed As Boolean
    Private m_ApprovalStatus As String
    Private m_TranType As NCDataTypes.NC_TranType
    Private m_TermType As NCDataTypes.TermType
    Private m_OriginalAmount As Double
    Private m_Memo As String
    ''' <summary>
    ''' Running total that the PaymentAmount setter shifts for capture-type transactions. The
    ''' TotalPaid property computes its own value and does not read this field.
    ''' </summary>
    Private m_TotalPaid As Double
    ''' <summary>
    ''' Shifted by the PaymentAmount setter for Auth_only and voice_auth transactions, and also
    ''' writable directly through TotalAuthorized.
    ''' </summary>
    Private m_TotalAuthorized As Double
    Private m_CommercialCardCode As String
    Private m_CardSecurityCode As String
    Private m_IsQBCCInfo As Boolean
    Private m_CreditCardTxnInfo As String
    Private m_ClientTransID As String
    Private m_ApplyToTxn As String
    Private m_ApplyAmount As Double
    ''' <summary>
    ''' Upper bound used by the PaymentAmount getter when the payment is a customer return.
    ''' </summary>
    Public Property AvailableToRefund() As Double
        Get
            AvailableToRefund = m_AvailableToRefund
        End Get
        Set(ByVal Value As Double)
            m_AvailableToRefund = Value
        End Set
    End Property
    Private m_AvailableToRefund As Double
    Friend WriteOnly Property OriginalPaymentType() As NCDataTypes.CCTranType
        Set(ByVal Value As NCDataTypes.CCTranType)
            m_OriginalPaymentType = Value
        End Set
    End Property
    Private m_OriginalPaymentType As NCDataTypes.CCTranType
    Friend Property MerchantAccountNumber() As String
        Get
            MerchantAccountNumber = m_MerchantAccountNumber
        End Get
        Set(ByVal Value As String)
            m_MerchantAccountNumber = Value
        End Set
    End Property
    Private m_MerchantAccountNumber As String
    Friend Property AVSStreet() As String
        Get
            AVSStreet = m_AVSStreet
        End Get
        Set(ByVal Value As String)
            m_AVSStreet = Value
        End Set
    End Property
    Private m_AVSStreet As String
    Friend Property AVSZip() As String
        Get
            AVSZip = m_AVSZip
        End Get
        Set(ByVal Value As String)
            m_AVSZip = Value
        End Set
    End Property
    Private m_AVSZip As String
    Friend Property CardSecurityCodeMatch() As String
        Get
            CardSecurityCodeMatch = m_CardSecurityCodeMatch
        End Get
        Set(ByVal Value As String)
            m_CardSecurityCodeMatch = Value
        End Set
    End Property
    Private m_CardSecurityCodeMatch As String
    Friend Property PaymentGroupingCode() As String
        Get
            PaymentGroupingCode = m_PaymentGroupingCode
        End Get
        Set(ByVal Value As String)
            m_PaymentGroupingCode = Value
        End Set
    End Property
    Private m_PaymentGroupingCode As String
    Friend Property PaymentStatus() As String
        Get
            PaymentStatus = m_PaymentStatus
        End Get
        Set(ByVal Value As String)
            m_PaymentStatus = Value
        End Set
    End Property
    Private m_PaymentStatus As String
    Friend Property TxnAuthorizationTime() As String
        Get
            TxnAuthorizationTime = m_TxnAuthorizationTime
        End Get
        Set(ByVal Value As String)
            m_TxnAuthorizationTime = Value
        End Set
    End Property
    Private m_TxnAuthorizationTime As String
    Friend Property TxnAuthorizationStamp() As String
        Get
            TxnAuthorizationStamp = m_TxnAuthorizationStamp
        End Get
        Set(ByVal Value As String)
            m_TxnAuthorizationStamp = Value
        End Set
    End Property
    Private m_TxnAuthorizationStamp As String
    Friend Property ReconBatchID() As String
        Get
            ReconBatchID = m_ReconBatchID
        End Get
        Set(ByVal Value As String)
            m_ReconBatchID = Value
        End Set
    End Property
    Private m_ReconBatchID As String
    Friend Property ClientTransID() As String
        Get
            ClientTransID = m_ClientTransID
        End Get
        Set(ByVal Value As String)
            m_ClientTransID = Value
        End Set
    End Property
    Friend Property ApplyAmount() As Double
        Get
            ApplyAmount = m_ApplyAmount
        End Get
        Set(ByVal Value As Double)
            m_ApplyAmount = Value
        End Set
    End Property
    Friend Property ApplyToTxn() As String
        Get
            ApplyToTxn = m_ApplyToTxn
        End Get
        Set(ByVal Value As String)
            m_ApplyToTxn = Value
        End Set
    End Property
    Public Property CardSecurityCode() As String
        Get
            CardSecurityCode = m_CardSecurityCode
        End Get
        Set(ByVal Value As String)
            ' Keeps at most the first four characters, so "12345" is stored as "1234".
            m_CardSecurityCode = Left(Value, 4)
        End Set
    End Property
    Public ReadOnly Property InQB() As Boolean
        Get
            ' VB string comparison treats Nothing as equal to "", so a QBTxnID that was never set
            ' counts as not in QB.
            InQB = (Me.m_QBTxnID <> "")
        End Get
    End Property
    Public Property CommercialCardCode() As String
        Get
            CommercialCardCode = Me.m_CommercialCardCode
        End Get
        Set(ByVal Value As String)
            Me.m_CommercialCardCode = ChangeVal(True, Me.m_CommercialCardCode, Value, Me.m_HasChanged, False, "")
        End Set
    End Property
    Friend ReadOnly Property CreditCardTxnInfo() As String
        Get
            With Me
                ' Reads card details from Customer, so m_Cust must already be loaded through the
                ' CustomerID setter before this is read.
                Dim returnXML As String = "      <CreditCardTxnInfo>" & vbCrLf
                returnXML &= " <CreditCardTxnInputInfo>" & vbCrLf
                returnXML &= FixXML(.Customer.CreditCardNo, "CreditCardNumber", "", True) & vbCrLf
                ' A month of 0 is treated as not set and passed as an empty string, while a month
                ' of 7 is passed as 7; the year on the next line follows the same rule.
                returnXML &= FixXML(IIf(.Customer.ExpMonth = 0, "", .Customer.ExpMonth), "ExpirationMonth", "", True) & vbCrLf
                returnXML &= FixXML(IIf(.Customer.ExpYear = 0, "", .Customer.ExpYear), "ExpirationYear", "", True) & vbCrLf
                returnXML &= FixXML(.Customer.CreditCardName, "NameOnCard", "", True) & vbCrLf
                returnXML &= FixXML(.Customer.CreditCardAddr, "CreditCardAddress", "", False) & vbCrLf
                returnXML &= FixXML(.Customer.CreditCardZip, "CreditCardPostalCode", "", False) & vbCrLf
                ' This element takes the customer's CID, not this payment's CommercialCardCode
                ' property.
                returnXML &= FixXML(.Customer.CID, "CommercialCardCode", "", False) & vbCrLf
                returnXML &= "      </CreditCardTxnInputInfo>" & vbCrLf
                returnXML &= " <CreditCardTxnResultInfo>" & vbCrLf
                ' The result code and message are fixed text, whatever state the other result
                ' fields are in.
                returnXML &= FixXML("0", "ResultCode", "", True) & vbCrLf
                returnXML &= FixXML("Status OK", "ResultMessage", "", True) & vbCrLf
                returnXML &= FixXML(PaymentTranID, "CreditCardTransID", "", True) & vbCrLf
                returnXML &= FixXML(MerchantAccountNumber, "MerchantAccountNumber", "", True) & vbCrLf
                returnXML &= FixXML(PaymentAuthCode, "AuthorizationCode", "", False) & vbCrLf
                returnXML &= FixXML(AVSStreet, "AVSStreet", "", False) & vbCrLf
                returnXML &= FixXML(AVSZip, "AVSZip", "", False) & vbCrLf
                returnXML &= FixXML(CardSecurityCodeMatch, "CardSecurityCodeMatch", "", True) & vbCrLf
                returnXML &= FixXML(ReconBatchID, "ReconBatchID", "", True) & vbCrLf
                returnXML &= FixXML(PaymentGroupingCode, "PaymentGroupingCode", "", True) & vbCrLf
                returnXML &= FixXML(PaymentStatus, "PaymentStatus", "", True) & vbCrLf
                returnXML &= FixXML(TxnAuthorizationTime, "TxnAuthorizationTime", "", True) & vbCrLf
                returnXML &= FixXML(TxnAuthorizationStamp, "TxnAuthorizationStamp", "", True) & vbCrLf
                returnXML &= FixXML(ClientTransID, "ClientTransID", "", True) & vbCrLf
                returnXML &= "      </CreditCardTxnResultInfo>" & vbCrLf
                returnXML &= "</CreditCardTxnInfo>" & vbCrLf
                CreditCardTxnInfo = returnXML
            End With
        End Get
    End Property
    Public ReadOnly Property TotalPaid() As Double
        Get
            ' For a sales order this is just the current amount. For any other type the prior
            ' payments are added, so an amount of 40 with PriorPayments of 60 gives 100, or 40 on
            ' a sales order.
            TotalPaid = If(TranType = NCDataTypes.NC_TranType.NC_TranType_SalesOrder, PaymentAmount, PaymentAmount + PriorPayments)
        End Get
    End Property
    Public Property TotalAuthorized() As Double
        Get
            TotalAuthorized = m_TotalAuthorized
        End Get
        Set(ByVal Value As Double)
            m_TotalAuthorized = Value
        End Set
    End Property
    Public ReadOnly Property PaymentMethodName() As String
        Get
            PaymentMethodName = m_PaymentMethodID.name
        End Get
    End Property
    Public Property Memo() As String
        Get
            Memo = m_Memo
        End Get
        Set(ByVal Value As String)
            Me.m_Memo = ChangeVal(True, Me.m_Memo, Value, Me.m_HasChanged, False, "")
        End Set
    End Property
    Friend Property OriginalAmount() As Double
        Get
            OriginalAmount = Me.m_OriginalAmount
        End Get
        Set(ByVal Value As Double)
            Me.m_OriginalAmount = Value
        End Set
    End Property
    Public Property TranType() As NCDataTypes.NC_TranType
        Get
            TranType = Me.m_TranType
        End Get
        Set(ByVal Value As NCDataTypes.NC_TranType)
            Me.m_TranType = Value
        End Set
    End Property
    Public Property Processed() As Boolean
        Get
            ' The m_Processed flag that the PaymentAmount setter checks: SetStatus sets it from
            ' the transaction IDs, and the setter (an order's Locked) sets it directly.
            Processed = Me.m_Processed
        End Get
        Set(ByVal Value As Boolean)
            Me.m_Processed = Value
        End Set
    End Property
    Public ReadOnly Property Customer() As Customer
        Get
            Customer = m_Cust
        End Get
    End Property
    Public Property ApprovalStatus() As String
        Get
            ApprovalStatus = Me.m_ApprovalStatus
        End Get
        Set(ByVal Value As String)
            Me.m_ApprovalStatus = Value
        End Set
    End Property
    Public Property CustomerID() As Integer
        Get
            CustomerID = Me.m_CustomerID
        End Get
        Set(ByVal Value As Integer)
            ' The customer is reloaded only when the ID actually changes, which also replaces
            ' m_Cust and drops any pending changes on the old customer object.
            Dim OldID As Long
            OldID = m_CustomerID
            Me.m_CustomerID = ChangeVal(True, Me.m_CustomerID, Value, Me.m_HasChanged, False, "")
            If m_CustomerID <> OldID Then
                ' TicketField, mobjPrefs and mobjFlds come from the three-argument constructor and
                ' are passed on here.
                m_Cust = New Customer(TicketField, mobjPrefs, mobjFlds)
                m_Cust.Load(m_CustomerID, False)
                ' The customer's default payment method is used when it has one, or when the
                ' payment has none yet. A customer method of 5 replaces the current method, but a
                ' customer method of 0 leaves a current method of 3 in place.
                If (m_Cust.PaymentMethod <> 0 Or Me.PaymentMethodID = 0) Then
                    Me.PaymentMethodID = m_Cust.PaymentMethod
                End If
            End If
        End Set
    End Property
    Public Property SalesOrderRef() As Integer
        Get
            SalesOrderRef = Me.m_SalesOrderRef
        End Get
        Set(ByVal Value As Integer)
            Me.m_SalesOrderRef = Value
        End Set
    End Property
    Public Property HasChanged() As Boolean
        Get
            ' True when either this payment or its loaded customer has pending changes.
            If Me.m_HasChanged Then
                HasChanged = True
            ElseIf Not m_Cust Is Nothing Then
                If m_Cust.HasChanged Then HasChanged = True
            End If
        End Get
        Set(ByVal Value As Boolean)
            Me.m_HasChanged = Value
            ' Clearing the flag after a save also clears the customer's flag, so both read as
            ' unchanged together.
            If Not m_Cust Is Nothing Then m_Cust.ResetHasChanged(Value)
        End Set
    End Property
    Public Property PaymentMethodID() As Integer
        Get
            PaymentMethodID = m_PaymentMethodID.ID
        End Get
        Set(ByVal Value As Integer)
            ' The payment type follows the newly set method. It is written straight to the field,
            ' so the PaymentTypeID setter and its ProcessPaymentOnSave updates on the shared
            ' document do not run.
            m_PaymentMethodID.ID = ChangeVal(True, Me.m_PaymentMethodID.ID, Value, Me.m_HasChanged, False, "")
            m_PaymentTypeID = m_PaymentMethodID.PaymentType
        End Set
    End Property
    Public Property PaymentAmount() As Double
        Get
            ' For a customer return the stored amount is recomputed on each read from the shared
            ' document's TotalAmount and capped at AvailableToRefund. For example, a TotalAmount
            ' of 120 with 80 available gives 80. With no shared document the amount becomes 0.
            If TranType = NCDataTypes.NC_TranType.NC_TranType_CustReturn Then
                If objShare Is Nothing Then
                    m_PaymentAmount = 0
                Else
                    m_PaymentAmount = objShare.TotalAmount
                    If m_PaymentAmount > AvailableToRefund Then m_PaymentAmount = AvailableToRefund
                End If
            End If
            PaymentAmount = m_PaymentAmount
        End Get
        Set(ByVal Value As Double)
            ' Assigning the same value does nothing. A negative value raises error 531, and once
            ' m_Processed is set the new value is silently ignored.
            If Not m_PaymentAmount = Value Then
                If Value < 0 Then RaiseError(531, "Payment:PaymentAmount", "")
                If Not m_Processed Then
                    If PaymentTranType = NCDataTypes.CCTranType.auth_capture Or _
                        PaymentTranType = NCDataTypes.CCTranType.Capture_only Or _
                        PaymentTranType = NCDataTypes.CCTranType.PRIOR_AUTH_CAPTURE Then
                        ' Swaps the old amount for the new one in the running total. With
                        ' m_TotalPaid at 50, moving an auth_capture payment from 50 to 70 leaves
                        ' the total at 70. This happens before the field itself changes, because
                        ' it needs the old amount.
                        m_TotalPaid = m_TotalPaid - m_PaymentAmount + Value
                    ElseIf PaymentTranType = NCDataTypes.CCTranType.Auth_only Or _
                        PaymentTranType = NCDataTypes.CCTranType.voice_auth Then
                        m_TotalAuthorized = m_TotalAuthorized - m_PaymentAmount + Value
                    End If
                    m_PaymentAmount = ChangeVal(True, Me.m_PaymentAmount, Value, Me.m_HasChanged, False, "")
                Else

                End If
            End If
        End Set
    End Property
    Public Property PaymentTranType() As NCDataTypes.CCTranType
        Get
            PaymentTranType = Me.m_PaymentTranType
        End Get
        Set(ByVal Value As NCDataTypes.CCTranType)
            ' Set this before PaymentAmount, PaymentAuthCode and PaymentTypeID, because each of
            ' those setters branches on the current transaction type.
            Me.m_PaymentTranType = ChangeVal(True, Me.m_PaymentTranType, Value, Me.m_HasChanged, False, "")
        End Set
    End Property
    Public Property PaymentAuthCode() As String
        Get
            PaymentAuthCode = m_PaymentAuthCode
        End Get
        Set(ByVal Value As String)
            'Stops AuthCode changes in the Payment screen
            'can only be changed for Voice
            If PaymentTranType = NCDataTypes.CCTranType.voice_auth Then
                Me.m_PaymentAuthCode = ChangeVal(True, Me.m_PaymentAuthCode, Value, Me.m_HasChanged, False, "")
            Else
                ' SetAuthCode writes the field without this check and without touching the change
                ' flag.
                RaiseError(521, "Payment:PaymentAuthCode_Let", "Authorization codes can only be enetered manually for Voice Authorizations.")
            End If
        End Set
    End Property
    Public Property PaymentTranID() As String
        Get
            PaymentTranID = Me.m_PaymentTranID
        End Get
        Set(ByVal Value As String)
            Me.m_PaymentTranID = ChangeVal(True, Me.m_PaymentTranID, Value, Me.m_HasChanged, False, "")
        End Set
    End Property
    Public Property PriorTranID() As String
        Get
            PriorTranID = Me.m_PriorTranID
        End Get
        Set(ByVal Value As String)
            Me.m_PriorTranID = ChangeVal(True, Me.m_PriorTranID, Value, Me.m_HasChanged, False, "")
        End Set
    End Property
    Public Property PaymentTypeID() As NCDataTypes.NC_PaymentType
        Get
            PaymentTypeID = Me.m_PaymentTypeID
        End Get
        Set(ByVal Value As NCDataTypes.NC_PaymentType)
            Dim objSD As ShipDoc
            Dim objSO As SalesOrder
            Me.m_PaymentTypeID = ChangeVal(True, Me.m_PaymentTypeID, Value, Me.m_HasChanged, False, "")
            Dim objTypeName As String
            ' The branch is chosen by the runtime type name of the shared document. When no
            ' document is attached the name is "Nothing", and only the field assignment above
            ' takes effect.
            objTypeName = TypeName(objShare)
            If objTypeName = "SalesOrder" Then
                objSO = objShare
                ' On a sales order a card payment is processed on save, and it is received in QB
                ' on save only when it is not an authorization. A card payment with Auth_only is
                ' processed but not received.
                If Me.m_PaymentTypeID = NCDataTypes.NC_PaymentType.NC_PaymentTypeCC Then
                    objSO.ProcessPaymentOnSave = True
                    If PaymentTranType = NCDataTypes.CCTranType.Auth_only Or _
                       PaymentTranType = NCDataTypes.CCTranType.voice_auth Then
                        objSO.ReceivePaymentInQBOnSave = False
                    Else
                        objSO.ReceivePaymentInQBOnSave = True
                    End If
                Else
                    objSO.ProcessPaymentOnSave = False
                End If
            ElseIf objTypeName = "ShipDoc" Then
                objSD = objShare
                ' On a ShipDoc, ProcessPaymentOnSave ends up False whatever the payment type.
                If Me.m_PaymentTypeID = NCDataTypes.NC_PaymentType.NC_PaymentTypeCC Then
                    objSD.ProcessPaymentOnSave = False
                Else
                    objSD.ProcessPaymentOnSave = False
                End If
            End If
            objSD = Nothing
            objSO = Nothing
        End Set
    End Property
    Public Property CheckNo() As String
        Get
            CheckNo = Me.m_CheckNo
        End Get
        Set(ByVal Value As String)
            Me.m_CheckNo = ChangeVal(True, Me.m_CheckNo, Value, Me.m_HasChanged, False, "")
        End Set
    End Property
    Public Property QBTxnID() As String
        Get
            QBTxnID = Me.m_QBTxnID
        End Get
        Set(ByVal Value As String)
            Me.m_QBTxnID = ChangeVal(True, Me.m_QBTxnID, Value, Me.m_HasChanged, False, "")
        End Set
    End Property
    ''' <summary>
    ''' Added into TotalPaid for every transaction type except sales orders.
    ''' </summary>
    Public Property PriorPayments() As Double
        Get
            PriorPayments = Me.m_PriorPayments
        End Get
        Set(ByVal Value As Double)
            Me.m_PriorPayments = Value
        End Set
    End Property

    ''' <summary>
    ''' Sets the document this payment works against, which is read by the PaymentAmount getter and
    ''' the PaymentTypeID setter. The constructor fills it from the session.
    ''' </summary>
    Friend WriteOnly Property CurrentObj() As Object
        Set(ByVal Value As Object)
            objShare = Value
        End Set
    End Property
    Private m_PriorPayments As Double
    Private objShare As Object

    ''' <summary>
    ''' Session key checked by the constructor and passed on to each Customer that the CustomerID
    ''' setter creates.
    ''' </summary>
    Friend TicketField As String
    Private mobjPrefs As CompanyPreference
    Private mobjFlds As CustomFields
    Private objUser As User

    Friend Sub SetStatus()
        Dim keyString As String

        ' For a sales order, the payment counts as processed when PriorTranID or QBTxnID is
        ' non-empty. For any other type only PaymentTranID counts. A sales order with both IDs
        ' empty and a PaymentTranID set therefore still reads as unprocessed.
        keyString = IIf(m_TranType = NCDataTypes.NC_TranType.NC_TranType_SalesOrder, m_PriorTranID, m_PaymentTranID) & _
                    IIf(m_TranType = NCDataTypes.NC_TranType.NC_TranType_SalesOrder, m_QBTxnID, "")
        m_Processed = (keyString <> "")

    End Sub
    ''' <summary>
    ''' Writes the amount directly, skipping the negative check, the processed lock, the running
    ''' totals and the change flag that the PaymentAmount setter applies.
    ''' </summary>
    Friend Sub SetPaymentAmount(ByRef value As Double)
        Me.m_PaymentAmount = value

    End Sub
    Friend Sub SetAuthCode(ByRef value As String)
        Me.m_PaymentAuthCode = value
    End Sub

    ''' <summary>
    ''' Checks the stored field rather than the getter, so the return-amount recomputation in
    ''' PaymentAmount is not applied here. The amount check runs first, so only one error is raised
    ''' even if both conditions fail.
    ''' </summary>
    Public Function Validate() As Boolean
        'Negative payments are not allowed
        If m_PaymentAmount < 0 Then
            RaiseError(531, "Payment:Validate", "Payment amount must be greater than zero. Click 'Cancel' to clear the payment.")
        ElseIf PaymentMethodID = 0 Then
            RaiseError(526, "Payment:Validate", "Please select a payment method.")
        End If
        Return True
    End Function

    Friend Function ProcessCreditCard() As Boolean
        Dim CCResult As New XmlDocument
        Dim result As Boolean
        ' A processed payment may only be voided, and a void needs a processed payment. Any
        ' payment that is already received in QB is rejected outright.
        If Me.Processed And Me.PaymentTranType <> NCDataTypes.CCTranType.Void Then
            RaiseError(563, "Payment:ProcessCreditCard", "This payment has already been processed.")
        ElseIf Me.Processed = False And Me.PaymentTranType = NCDataTypes.CCTranType.Void Then
            RaiseError(563, "Payment:ProcessCreditCard", "This payment has not been processed.")
        ElseIf Me.InQB Then
            RaiseError(549, "Payment:Save", "Payments that have already been received in QuickBooks cannot be processed. Please undo the QuickBooks payment to process the transaction.")
        End If
        ' Recomputes m_Processed from the current transaction IDs after the guards.
        SetStatus()
        Return result

    End Function

    ''' <summary>
    ''' Goes through the PaymentTranType property, and so through ChangeVal with the change flag,
    ''' instead of writing the field.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        m_PaymentMethodID = New PaymentMethod
        Me.PaymentTranType = NCDataTypes.CCTranType.Auth_only
    End Sub
    Public Sub New()

    End Sub

    Public Sub New(ByVal Ticket As String, ByVal CoPrefs As CompanyPreference, ByVal CustFlds As CustomFields)
        MyBase.New()

        ' The constructor throws before any field is set when the ticket is not among the active
        ' sessions.
        If Not (App.Sessions.Contains(Ticket)) Then
            Throw New System.Exception("Session expired.")
        End If
        TicketField = Ticket
        Dim SessionObject As SessionObjects
        SessionObject = App.Sessions(TicketField)
        CurrentObj = SessionObject.objShare
        objUser = SessionObject.objUser
        mobjPrefs = CoPrefs
        mobjFlds = CustFlds
        ' Runs last, after the shared document, user and preference objects are already in place.
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()
        m_PaymentMethodID = Nothing
    End Sub

End Class
