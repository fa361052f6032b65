' Holds SalesOrder members for discount entry, custom field access, source-document lookup,
' child-object setup and pre-save validation. The DiscountAmount setter checks the new amount
' against the order's amounts and then derives the discount rate. Initialization creates the line
' items, payment, discount, ship method and terms objects that Validate later inspects. Validate
' drops blank lines, applies preference-driven rules and checks voice-authorized card payments
' before returning True.
Imports System.Data.SqlClient

Partial Public Class SalesOrder


#Region " Private Variable Declarations "

#End Region

#Region " Public Property Declarations "
    'name of field that NOTES righs come from

#End Region


    ''' <summary>
    ''' Delegates entirely to the line item collection; mShipDate on the order itself is not changed
    ''' here.
    ''' </summary>
    Public Sub CascadeShipDate(ByRef NewShipDate As Object)
        Me.LineItems.CascadeShipDate(NewShipDate)
    End Sub

    Public Property DiscountAmount() As Double
        Get
            ' The stored amount is read back rounded through the DECIMAL_Amt preference format, so
            ' the setter compares new values against this rounded figure rather than the raw
            ' field.
            Return CDbl(Format(mDiscountAmount, mobjPrefs.DECIMAL_Amt))
        End Get
        Set(ByVal Value As Double)
            ' Assignments are ignored before the order is loaded, and also when the value equals
            ' the current rounded amount.
            If mIsLoaded Then
                If Not DiscountAmount = Value Then
                    Dim dblAmount As Double
                    With mDiscount
                        Dim intErrNumber As Integer
                        Dim strErrSource As String


                        ' Checks run in order: a discount code must be chosen, then the amount
                        ' must be non-negative, then it may not exceed Amount(True). On the first
                        ' failure the Else branch is skipped, so nothing is stored.
                        If .ID = 0 Then
                            intErrNumber = 526
                            strErrSource = "SalesOrder:DiscountAmount_Let"
                            RaiseError(intErrNumber, strErrSource, "Please select a discount code first.")
                        ElseIf Value < 0 Then
                            intErrNumber = 531
                            strErrSource = "SalesOrder:DiscountAmount_Let"
                            RaiseError(intErrNumber, strErrSource, "")
                        ElseIf Value > Convert.ToDouble(Me.Amount(True)) Then
                            intErrNumber = 531
                            strErrSource = "SalesOrder:DiscountAmount_Let"
                            RaiseError(intErrNumber, strErrSource, "The discount would make the total negative.")
                        Else
                            mHasChanged = True
                            mDiscountAmount = Value
                            ' The rate follows from the amount: 10 off an Amount(False) of 200 gives
                            ' 0.05. When Amount(False) is 0 the previous rate is kept.
                            dblAmount = Convert.ToDouble(Me.Amount(False))
                            If dblAmount <> 0 Then
                                mDiscountRate = mDiscountAmount / dblAmount
                            End If
                            ' Records that the amount was the value set last, with the rate
                            ' derived from it.
                            mDiscountIsByAmount = True
                        End If
                    End With
                End If
            End If
        End Set
    End Property

    Public ReadOnly Property CustomFieldTable() As String
        Get
            Return "tblSalesOrder"
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes go through objFlds using colCF and the table name above. The order is
    ''' marked changed only when SetValue returns True.
    ''' </summary>
    Public Property CustomField(ByVal FieldName As String)
        Get
            Return Me.objFlds.GetValue(Me.colCF, FieldName, Me.CustomFieldTable)
        End Get
        Set(ByVal Value)
            If Me.objFlds.SetValue(Me.colCF, FieldName, Me.CustomFieldTable, Value) Then
                Me.mHasChanged = True
            End If
        End Set
    End Property


    ''' <summary>
    ''' Returns the SOID of the first sales order whose source ID and source transaction type match
    ''' this document, or an empty string when no row is found.
    ''' </summary>
    Private Function QuoteHasSalesOrder() As String
        '--------added to accommodate partial fufillment
        Dim objHelp As New SQLHelper
        Try
            Dim strSQL As String = " SELECT SOID  " & _
                                    " From tblSalesOrder " & _
                                     " Where SOSourceID = " & mDocNo & _
                                     " And SOSourceTranTypeID = " & mTranType


            Dim ds As DataSet = objHelp.GetDataSet(strSQL, Nothing, Nothing, Nothing, True)
            If Not ds Is Nothing And ds.Tables.Count > 0 And ds.Tables(0).Rows.Count > 0 Then
                Return ds.Tables(0).Rows(0).Item(0)
            End If
            Return ""
        Catch ex As Exception
            Throw

        Finally
            ' Closing in Finally releases the connection both on a normal return and when the
            ' exception is rethrown.
            objHelp.CloseConnection()
        End Try
    End Function
''' <summary>
''' Creates the child objects this order owns; the line items get Parent pointing back to this
''' order.
''' </summary>
Private Sub Class_Initialize_Renamed()

        mItems = New PriteNex.OrderLineItems(Me.TicketField, mobjPrefs, mobjFlds)
        mItems.Parent = Me
        mDiscount = New Discount
        mShipMethod = New ShipMethod
        mPayment = New Payment(Me.TicketField, mobjPrefs, mobjFlds)
        ' The sales tax item is created only when the QBVer preference reads "US", with "US"
        ' passed as the fallback.
        If mobjPrefs("QBVer", "US") = "US" Then
            mItemSalesTax = New PriteNex.ItemSalesTax
        End If
        mTerms = New Term
        ' A null or zero LocID on the user falls back to location 10.
        If Nlz(Me.objUser("LocID"), 0) = 0 Then
            mLocation = 10
        Else
            mLocation = Nlz(Me.objUser("LocID"), 0)
        End If
        mHasMultipleLocations = HasMultipleLocations()
        mOneLoc = HasOneLoc()
        mShipDate = System.DateTime.Now
        mDocDate = System.DateTime.Now
        mFX = New aoCurrency
    End Sub


    ''' <summary>
    ''' Returns True only when execution reaches the end. The voice-auth branch can exit early with
    ''' the function's default value, False.
    ''' </summary>
    Friend Function Validate() As Boolean
        ' The permission check runs only when a user object exists and its NCUserID is not null; a
        ' failure is logged before the error is raised.
        If Not Me.objUser Is Nothing AndAlso Not IsDBNull(Me.objUser("NCUserID")) Then
            If Not Me.objUser.HasPermission(NCDataTypes.NC_TranType.NC_TranType_SalesOrder, NCDataTypes.AccessLevel.FULL) Then
                Logging.WriteToEventLog("SO:Validate", "aoweb", System.Diagnostics.EventLogEntryType.Error, "Application")
                RaiseError(524, "SalesOrder:Validate", "")
            End If
        End If

        'customer
        If Me.mCustomer.ID = 0 Then
            RaiseError(526, "SalesOrder:Validate_ShipMethod", "Customer cannot be blank.")
        End If
        'ship to
        If Me.mShipTo = 0 Then
            RaiseError(526, "SalesOrder:Validate_ShipMethod", "Ship To cannot be blank.")
        End If
        ' Raises only when the order is approved and the SORequireApproval preference is on.
        If Not (Not Me.mIsApproved OrElse Not CBool(Me.objPrefs("SORequireApproval", False))) Then
            RaiseError(527, "SalesOrder:Save", "No changes can be made once the sales order is approved.")
        End If

        ' A ship method is enforced only when the ship method object exists with ID 0 and the
        ' EnforceShipMethod preference is on.
        If Not (Me.mShipMethod Is Nothing) AndAlso Not (Me.mShipMethod.ID <> 0) AndAlso Not (Me.objPrefs Is Nothing) AndAlso CBool(Me.objPrefs("EnforceShipMethod", False)) Then
            RaiseError(526, "SalesOrder:Save", "A ship method must be selected.")
        End If

        ' A customer PO is required only for sales orders, when UniqueCustPO is on and the PO is
        ' empty.
        If Not (Me.objPrefs Is Nothing) AndAlso CBool(Me.objPrefs("UniqueCustPO", False)) AndAlso Me.CustomerPO = "" AndAlso Me.TranType = NCDataTypes.NC_TranType.NC_TranType_SalesOrder Then
            RaiseError(527, "CustomerPO_Let", "The customer po is required to be unique for a given customer. Please enter a customer po")
        End If

        Dim lngCount As Long
        Dim objItem As OrderLineItem
        ' Lines with ItemID 0 are deleted. The counter then steps back so that the line shifting
        ' into that index is checked next.
        For Each objItem In LineItems


            lngCount = lngCount + 1

            If LineItems(lngCount).ItemID = 0 Then
                LineItems.DeleteLine(lngCount)
                lngCount = lngCount - 1
            End If

        Next


        ' This count runs after blank lines are removed, so an order holding only blank lines
        ' fails here.
        If Me.LineItems.Count < 1 Then RaiseError(534, "SalesOrder:Validate", "")
        'ticket 9700
        If Not mTerms.ID = 0 And TranType = NCDataTypes.NC_TranType.NC_TranType_SalesOrder Then
            If Me.mPayment.PaymentTypeID = NCDataTypes.NC_PaymentType.NC_PaymentTypeCC And Me.Payment.PaymentTranType = NCDataTypes.CCTranType.voice_auth And Me.Payment.PaymentAuthCode = "" And ProcessPaymentOnSave Then
                ' For a voice-auth card payment with no auth code, the first pass sets iTry to 1
                ' and returns False without raising. The next pass resets iTry and raises.
                Select Case Me.iTry
                    Case 0
                        Me.iTry = 1
                        Exit Function
                    Case 1
                        Me.iTry = Nothing
                        RaiseError(526, "SalesOrder:Validate", "Voice Authorizations cannot be saved without an Auth Code.")
                End Select
            End If
            If Not mTerms.TermPayment = NCDataTypes.TermType.NC_TermTypeAR Then
                If Not Me.mPayment.Processed Then
                    If Not Math.Round(mPayment.PaymentAmount, 2) = Math.Round(Me.TotalAmount, 2) And _
                                        mTerms.TermPayment = NCDataTypes.TermType.NC_TermTypeCash Then
                    End If
                    If Me.mPayment.PaymentAmount <= 0 And Me.TotalAmount > 0 And (mTerms.TermPayment = NCDataTypes.TermType.NC_TermTypePartialAR Or mTerms.TermPayment = NCDataTypes.TermType.NC_TermTypePartialCash) Then
                    End If
                End If
            End If
        End If
        Validate = True
    End Function

End Class
