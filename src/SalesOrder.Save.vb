Option Strict Off
Option Explicit On

Imports PriteNex.NCDataTypes
Imports System.Data.SqlClient
Partial Public Class SalesOrder


#Region " Variable Declaration "

#End Region

#Region "Methods"



#Region "Logic"
    ''' <summary>
    ''' Writes the whole order to the database inside one SQL transaction: the header row in
    ''' tblSalesOrder, then the line items in tblSalesOrderItem, then, for some sales orders, the
    ''' payment details and kit groups. It returns True at once when nothing has changed and False
    ''' when Validate fails; every other failure rolls back the transaction and rethrows. A new
    ''' order first gets a unique document number. An existing one is checked for a newer save by
    ''' someone else. The header is written before the lines, and the item adapter is flushed last,
    ''' just before the commit.
    ''' </summary>
    Public Function Save() As Boolean
        ' HasChanged also counts changes in line items, discount, ship method and payment, so a
        ' change in any of them reaches the database.
        If Not HasChanged Then Return True
        Dim j As Integer
        Dim OI As OrderLineItem
        Dim adap As SqlClient.SqlDataAdapter
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim I As Integer
        Dim ItemAdapter As SqlClient.SqlDataAdapter
        Dim tn As SqlClient.SqlTransaction = Nothing
        Dim SQL As String
        Dim Q As SQLHelper

        ' A failed Validate returns False before any connection is opened.
        If Not Validate() Then Return False

        Q = New SQLHelper

        Dim UsingTran As Boolean

        Try

            cn = Q.Connection
            tn = cn.BeginTransaction()

            UsingTran = True

            ' The open connection and transaction are also exposed on the instance as SaveConn and
            ' SaveTran for the length of the save.
            SaveConn = cn
            SaveTran = tn

            'Check for duplicate:
            If mIsNew Then
                ' A new order with number 0 takes the next number. A number that is already taken
                ' is quietly replaced by the next free one, unlike the DocNo setter, which raises
                ' 537.
                If mDocNo = 0 Then
                    mDocNo = cDAL.GetNextDocNo(mTranType, cn, tn)
                Else
                    If Not IsUniqueDocNo(mTranType, mDocNo, False, cn, tn) Then
                        mDocNo = cDAL.GetNextDocNo(mTranType, cn, tn) 'not unique generate new dociId
                    End If
                End If
                ' Records the number that was used, inside the same transaction, so a rollback
                ' also undoes it.
                SetNextDocNo(mTranType, mDocNo, cn, tn)
            Else ''check if someone changed this document,while it was open
                ' Only existing orders update Nav.LastDocNo here, because a new order may still
                ' have number 0 at this point.
                Nav.LastDocNo = mDocNo 'mdocno is 0 for new ;so checking here(only for existing records

                Dim AllowDateSkip As String = "Select PreferenceValue From CompanyPreference Where PreferenceName = 'AllowDateSkip'"
                Dim allowDS As String = CStr(Q.ExecScalar(AllowDateSkip, cn, tn))
                ' Unless the AllowDateSkip preference is 1, a stored modification time later than
                ' this object's ModifiedDate aborts the save. The exception goes to the Catch,
                ' which rolls back.
                If CDbl(allowDS) <> 1 Then
                    If mRecInfo.ModifiedDate < Nav.LastModified(cn, tn) Then
                        Dim MessageNumber As Integer = 546
                        Dim ExtraInfo As String = ""
                        Throw New Exception("This record has been updated at the same time by another user. This save has aborted.")
                    End If

                End If

            End If


            ' This adapter is fed the edited row and pushed back by Update_Adapter, so the header
            ' is inserted or updated through the DataSet rather than by a hand-written statement.
            SQL = " SELECT * FROM tblSalesOrder WHERE SOID = " & mDocNo & " AND SOTranTypeID = " & CInt(mTranType)

            adap = Q.Execute_Command_Adapter(SQL, cn, tn)

            Dim ds, dsi As DataSet
            ds = New DataSet
            adap.Fill(ds)
            Dim ndx As Integer = 0
            ' ndx points at the last fetched row. For a new order the query returns 0 rows, so ndx
            ' goes from -1 to 0 and addresses the blank row added next.
            ndx = ds.Tables(0).Rows.Count - 1

            If mIsNew Then
                ndx += 1
                Dim dr As DataRow = ds.Tables(0).NewRow()
                ds.Tables(0).Rows.Add(dr)
            Else
                ' An existing order with no header row is treated as missing and the whole save is
                ' rolled back.
                If ds.Tables(0).Rows.Count = 0 Then
                    Dim MessageNumber As Integer = 532
                    Dim ExtraInfo As String = ""
                    Throw New Exception("Sales order cound not be found.")
                End If

            End If

            SQL = " SELECT * FROM tblSalesOrderItem WHERE SOISOID = " & mDocNo & " AND SOISOTranTypeID = " & CInt(mTranType)
            ItemAdapter = Q.Execute_Command_Adapter(SQL, cn, tn)
            dsi = New DataSet
            ItemAdapter.Fill(dsi)

            If Not mIsNew Then
                ' An existing order with no item rows also raises "could not be found", so saving
                ' an existing order requires at least one stored line.
                If dsi.Tables(0).Rows.Count = 0 Then
                    Dim MessageNumber As Integer = 532
                    Dim ExtraInfo As String = ""
                    Throw New Exception("Sales order cound not be found.")
                End If
            End If

            With ds.Tables(0).Rows(ndx)
                .Item("SOID") = mDocNo
                .Item("SOTranTypeID") = mTranType
                .Item("SOCustomerID") = mCustomer.ID
                .Item("SOClassID") = Ztn(mClass)
                .Item("SOFOB") = mFOB
                .Item("SOShipFromID") = Ztn(mLocation)
                .Item("SOShipToID") = mShipTo
                ' The ship-to address is looked up from the customer by the ShipTo sequence number
                ' and written into the columns prefixed SOShip. The billing address goes into the
                ' SOBill columns.
                Me.CustomerObject.LoadCustomerAddress(Me.ShipTo).SaveToDataRow(.Table.Rows(ndx), "SOShip", True)
                CustomerObject.BillingAddress.SaveToDataRow(.Table.Rows(ndx), "SOBill", False) 'Don't save the datafields as they're updated from qb SDK
                .Item("DiscountIsByAmount") = IIf(mDiscountIsByAmount, 1, 0)
                .Item("SOCustomerPO") = mCustomerPO
                ' Dates are stored as short-date strings, formatted by the current culture.
                .Item("SOOrderDate") = mDocDate.ToString("d")
                .Item("SODueDate") = mShipDate.ToString("d")
                .Item("SOTermID") = Ztn(mTerms.ID)
                .Item("SOSalesRepID") = Ztn(mSalesRep)
                .Item("SOShipMethodID") = Ztn(mShipMethod.ID)
                .Item("SOFXRate") = mFX.ExchangeRate
                .Item("SOCurrencyID") = Ztn(mFX.ID)
                .Item("SODescription") = mMemo
                .Item("SOCreatedBy") = mPreparedBy

                ' The new modification time is taken here, so the next concurrency check for this
                ' object compares against this save. A new order copies the same time and user
                ' into its creation fields.
                mRecInfo.ModifiedDate = Now
                .Item("SOLastModified") = mRecInfo.ModifiedDate
                .Item("SOUserLastModified") = mRecInfo.ModifiedBy

                If mIsNew Then
                    mRecInfo.CreatedDate = mRecInfo.ModifiedDate
                    mRecInfo.CreatedBy = mRecInfo.ModifiedBy

                    .Item("SODateCreated") = mRecInfo.CreatedDate
                    .Item("SOUserCreated") = mRecInfo.CreatedBy
                End If

                .Item("SOApproved") = mIsApproved
                .Item("SOIsCreditHold") = mIsCreditHold
                .Item("SOItemDiscountID") = Ztn(mDiscount.ID)
                ' Money columns pass through GetSaveFX with the order's exchange rate.
                .Item("SODiscountAmount") = GetSaveFX(mDiscountAmount, FX.ExchangeRate)
                .Item("DiscountIsByAmount") = IIf(mDiscountIsByAmount, 1, 0)
                ' Reading ShipAmount can recompute the price from the ship method's tiers and
                ' clears the method's HasChanges flag.
                .Item("SOShipPrice") = GetSaveFX(ShipAmount, Me.FX.ExchangeRate)
                .Item("SOProcessTried") = mProcessTried
                ' A VB True converts to -1 as a Short, so Abs stores 1 for True and 0 for False.
                .Item("SOAllowBackOrder") = System.Math.Abs(CShort(mAllowBackOrder))
                .Item("SOIsEDIOrder") = System.Math.Abs(CShort(mIsEDIOrder))

                ' When a sales order comes from a source document, the source is recorded on the
                ' header and every item row of that source is marked cleared.
                If TranType = NC_TranType.NC_TranType_SalesOrder And mSourceRef.DocNo > 0 Then
                    .Item("SOSourceID") = Ztn(mSourceRef.DocNo)
                    .Item("SOSourceTranTypeID") = Ztn(mSourceRef.TranType)
                    SQL = "UPDATE tblSalesOrderItem Set SOIIsCleared = 1 " & " Where SOISOID = " & mSourceRef.DocNo & " And SOISOTranTypeID = " & CInt(mSourceRef.TranType)
                    Q.ExecNonQuery(SQL, cn, tn)
                End If

                .Item("SOPaymentMethodID") = Ztn(mPayment.PaymentMethodID)
                .Item("SOPaymentAmount") = GetSaveFX(mPayment.PaymentAmount, FX.ExchangeRate)
                .Item("SOPaymentTypeID") = Ztn(mPayment.PaymentTypeID)
                .Item("SOQBPmtTxnID") = mPayment.QBTxnID
                .Item("PaymentTranType") = Ztn(mPayment.PaymentTranType)
                If mPayment.PaymentTypeID = NC_PaymentType.NC_PaymentTypeCC Then
                    ' Only a CCXXXX preference of "0" stores the full card number. Any other value
                    ' stores a mask followed by the last four digits.
                    If objPrefs.GetValue("CCXXXX", "1") = "0" Then
                        .Item("SOPaymentRef") = Me.mPayment.Customer.CreditCardNo
                    Else
                        .Item("SOPaymentRef") = "xxxxxxxxxxxx" & Right(Me.mPayment.Customer.CreditCardNo, 4)
                    End If
                Else
                    .Item("SOPaymentRef") = mPayment.CheckNo
                End If

                .Item("SOTaxID") = Ztn(mItemSalesTax.ID)
                .Item("SOStateTaxRate") = Ztn(mItemSalesTax.TaxRate)
                .Item("SOStateTaxAmount") = GetSaveFX(Me.StateTaxAmount, Me.FX.ExchangeRate)
                .Item("SOStateTaxableAmount") = GetSaveFX(mStateTaxableAmount, Me.FX.ExchangeRate)
                .Item("SOFedTaxAmount") = GetSaveFX(Me.FederalTaxAmount, Me.FX.ExchangeRate)
                .Item("SOFedTaxableAmount") = GetSaveFX(mFedTaxableAmount, FX.ExchangeRate)
                .Item("SOShipIsTaxable") = Me.ShipIsTaxable
                .Item("SOShipStateTaxRate") = Ztn(Me.mShipMethod.SalesTaxCodeObject.StateTaxRate)
                .Item("SOShipFedTaxRate") = Ztn(Me.mShipMethod.SalesTaxCodeObject.FedTaxRate)
                .Item("SOShipStateIsExempt") = BooleanToOneOrZero(Me.mShipMethod.SalesTaxCodeObject.StateIsExempt)
                .Item("SOShipFedTaxIsExempt") = BooleanToOneOrZero(Me.mShipMethod.SalesTaxCodeObject.FedIsExempt)
                .Item("SOShipTaxIsPiggybackRate") = BooleanToOneOrZero(Me.mShipMethod.SalesTaxCodeObject.IsPiggyback)
                .Item("SOShipSalesTaxCode") = Ztn(Me.mShipMethod.SalesTaxCodeObject.ID)
                .Item("SODiscountIsTaxable") = Me.DiscountIsTaxable
                .Item("SODiscountStateTaxRate") = Ztn(Me.mDiscount.SalesTaxCodeObject.StateTaxRate)
                .Item("SODiscountFedTaxRate") = Ztn(Me.mDiscount.SalesTaxCodeObject.FedTaxRate)
                .Item("SODiscountStateIsExempt") = BooleanToOneOrZero(Me.mDiscount.SalesTaxCodeObject.StateIsExempt)
                .Item("SODiscountFedTaxIsExempt") = BooleanToOneOrZero(Me.mDiscount.SalesTaxCodeObject.FedIsExempt)
                .Item("SODiscountTaxIsPiggybackRate") = BooleanToOneOrZero(Me.mDiscount.SalesTaxCodeObject.IsPiggyback)
                .Item("SODiscountSalesTaxCode") = Ztn(Me.mDiscount.SalesTaxCodeObject.ID)

                ' SOAmount is the line total less the discount, plus shipping and tax, converted
                ' for the stored currency.
                .Item("SOAmount") = GetSaveFX(TotalAmount, FX.ExchangeRate)

                'CustomFields
                objFlds.SaveValues(ds, 0, ndx, CustomFieldTable, Me)

            End With 'the row that was changed(not for update but to generate update command

            ' The header row is written before any line items.
            Q.Update_Adapter(adap, ds.Tables(0))

            If Me.mIsNew = False Then
                ' Deleted lines are removed by their SOICntr, which is held in Index. Index is
                ' then reset to 0.
                For I = 1 To LineItems.DeletedItems.Count
                    OI = LineItems.DeletedItems.Item(I)
                    SQL = " delete FROM tblSalesOrderItem WHERE SOISOID = " & mDocNo & " AND SOISOTranTypeID = " & CInt(mTranType) & " AND SOICntr = " & OI.Index
                    Q.ExecNonQuery(SQL, cn, tn)
                    OI.Index = 0
                Next I
                dsi = Nothing
                ' The item rows are read again so that the DataSet handed to the line-saving
                ' methods no longer holds the rows just deleted.
                SQL = " SELECT * FROM tblSalesOrderItem WHERE SOISOID = " & mDocNo & " AND SOISOTranTypeID = " & CInt(mTranType)
                ItemAdapter = Q.Execute_Command_Adapter(SQL, cn, tn)
                dsi = New DataSet
                ItemAdapter.Fill(dsi)
            End If

            Me.SaveCurrentItems(1, dsi, ItemAdapter, cn, tn)

            ' Lines whose Index is still 0 after SaveCurrentItems are passed to SaveItem along
            ' with their position j.
            For j = 1 To LineItems.Count
                OI = LineItems.Item(j)
                If OI.Index = 0 Then
                    SaveItem(ItemAdapter, dsi, OI, j, cn, tn)
                End If
            Next

            If TranType = NC_TranType.NC_TranType_SalesOrder Then
                ' The payment block runs only for sales orders whose terms are not of the AR type.
                If Not mTerms.TermPayment = TermType.NC_TermTypeAR Then
                    If mPayment.PaymentTypeID = NC_PaymentType.NC_PaymentTypeCC Then
                        ' A card payment is processed when processing on save is requested and it
                        ' has not run yet, or when the transaction type is Void.
                        If (Me.ProcessPaymentOnSave AndAlso Not Me.mPayment.Processed) OrElse mPayment.PaymentTranType = CCTranType.Void Then
                            Dim VoidTran As Boolean
                            VoidTran = mPayment.PaymentTranType = CCTranType.Void
                            Me.Payment.ProcessCreditCard()
                            ' After a void, the amount is zeroed and the transaction type is reset
                            ' to the ProcessorTranType preference, with Auth_only as the default.
                            ' Otherwise, the type just processed is kept as OriginalPaymentType.
                            If VoidTran Then 'You don't want to process the payment amount on save as that has already been done.
                                mPayment.PaymentAmount = 0
                                mPayment.PaymentTranType = objPrefs.GetValue("ProcessorTranType", CCTranType.Auth_only)
                            Else
                                mPayment.OriginalPaymentType = mPayment.PaymentTranType
                            End If
                        End If
                    End If
                    ' SQL is reused here to hold an XML payload, not a query. Card number and CID
                    ' go through EncryptString and the free-text fields through FixXML. The
                    ' payload is built for every payment type that reaches this branch, not only
                    ' cards.
                    SQL = "<PaymentInfo><CreditCardNo>" & EncryptString(mPayment.Customer.CreditCardNo) & "</CreditCardNo>" & vbCrLf & _
                                  "<ExpMonth>" & CStr(mPayment.Customer.ExpMonth) & "</ExpMonth>" & vbCrLf & _
                                  "<ExpYear>" & CStr(mPayment.Customer.ExpYear) & "</ExpYear>" & vbCrLf & _
                                  "<CreditCardName>" & FixXML(mPayment.Customer.CreditCardName) & "</CreditCardName>" & vbCrLf & _
                                  "<CID>" & EncryptString(mPayment.Customer.CID) & "</CID>" & vbCrLf & _
                                  "<CreditCardAddress>" & FixXML(mPayment.Customer.CreditCardAddr) & "</CreditCardAddress>" & vbCrLf & _
                                  "<CreditCardZip>" & FixXML(mPayment.Customer.CreditCardZip) & "</CreditCardZip>" & vbCrLf & _
                                  "<Memo>" & FixXML(mPayment.Memo) & "</Memo>" & vbCrLf & _
                                  "<RefNumber>" & FixXML(mPayment.CheckNo) & "</RefNumber>" & vbCrLf & _
                                  "<AuthCode>" & mPayment.PaymentAuthCode & "</AuthCode>" & vbCrLf & _
                                  "<TransID>" & mPayment.PaymentTranID & "</TransID>" & vbCrLf & _
                                  "<ClientTransID>" & mPayment.ClientTransID & "</ClientTransID>" & vbCrLf & _
                                  "<ReconBatchID>" & mPayment.ReconBatchID & "</ReconBatchID>" & vbCrLf & _
                                  "<MerchantAccountNumber>" & mPayment.MerchantAccountNumber & "</MerchantAccountNumber>" & vbCrLf & _
                                  "<AVSStreet>" & mPayment.AVSStreet & "</AVSStreet>" & vbCrLf & _
                                  "<AVSZip>" & mPayment.AVSZip & "</AVSZip>" & vbCrLf & _
                                  "<CardSecurityCodeMatch>" & mPayment.CardSecurityCodeMatch & "</CardSecurityCodeMatch>" & vbCrLf & _
                                  "<PaymentGroupingCode>" & mPayment.PaymentGroupingCode & "</PaymentGroupingCode>" & vbCrLf & _
                                  "<PaymentStatus>" & mPayment.PaymentStatus & "</PaymentStatus>" & vbCrLf & _
                                  "<TxnAuthorizationTime>" & mPayment.TxnAuthorizationTime & "</TxnAuthorizationTime>" & vbCrLf & _
                                  "<TxnAuthorizationStamp>" & mPayment.TxnAuthorizationStamp & "</TxnAuthorizationStamp>" & vbCrLf & "</PaymentInfo>"

                    ' Writes the amount and transaction type as they stand after processing,
                    ' together with the XML payload, over the values that went into the header row
                    ' earlier.
                    Q.ExecNonQuery("UPDATE tblSalesOrder SET SOPaymentAmount=" & GetSaveFX(mPayment.PaymentAmount, FX.ExchangeRate) & _
                        ",PaymentTranType = " & Ztn(mPayment.PaymentTranType) & ",SOPaymentInfo =" & cDAL.FixString(SQL) & _
                       " WHERE SOID = " & Me.DocNo & " AND SOTranTypeID = " & Me.TranType, cn, tn)
                    Q.ExecNonQuery("exec sp_UpdateSOKitGroups " & Me.DocNo & "," & Me.TranType, cn, tn)
                End If
            End If
            ' Item rows prepared by SaveCurrentItems and SaveItem reach the database only here, as
            ' the last write before the commit.
            Q.Update_Adapter(ItemAdapter, dsi.Tables(0))
            If UsingTran Then
                tn.Commit()
                ' Clearing UsingTran after the commit keeps the Catch from calling Rollback on a
                ' transaction that is already committed.
                UsingTran = False
            End If

            mPayment.OriginalAmount = mPayment.PaymentAmount
            ' From now on the object takes the update path, including the concurrency check on the
            ' next save.
            mIsNew = False
            ' When a payment attempt was recorded, the order stays marked as changed. Otherwise,
            ' ResetHasChanged clears the flags.
            If Not mProcessTried Then
                ResetHasChanged(False)
            Else
                mHasChanged = True

            End If
            Return True
        Catch ex As System.Exception
            If UsingTran Then
                ' The transaction is rolled back and the original exception is rethrown. The
                ' Finally block closes the connection on every path.
                tn.Rollback()
                UsingTran = False
            End If

            Throw
        Finally
            OI = Nothing

            Q.CloseConnection()
            cn = Nothing
            tn = Nothing
        End Try
    End Function

#End Region
#End Region

End Class
