' Turns a saved sales order into downstream work. Fill loads the lines with quantity remaining
' through OrdersToFillList, can cut them down to the lines the caller checked, and hands them to
' ProcessOrders. BatchDirectShipPO groups checked lines by each item's default vendor into new
' purchase orders and links each PO line back to its order line with a dependency. Both methods
' call Save before loading lines or building POs. IsOpenStatus reports whether any line is still
' uncleared, and the two tax-code properties keep a taxable flag in step with the chosen code.
#If TARGET_DB <> "INTUIT" Then
Imports System.Data.OleDb
#End If
Partial Public Class SalesOrder

    ''' <summary>
    ''' Items, when given, is an array of line display orders to keep. When it is Nothing, every
    ''' line with quantity remaining is filled and the order needs a nonzero Location. If Save
    ''' fails, nothing is processed and the function returns 0.
    ''' </summary>
    Public Function Fill(Optional ByVal Items As Object = Nothing, Optional ByRef Btch As BatchShipment = Nothing) As Long
        'this function will create batched file for all items on order that have > 0 Qty Remaing to be shipped
        Const MODNAME As String = "SalesOrder:Fill"

        If Save() Then

            ' Either an explicit selection, or no selection on an order that has a location, is
            ' accepted, and HasDifferingDatesTos must be False; anything else raises error 584.
            If ((IsNothing(Items) And Me.Location <> 0) Or (Not IsNothing(Items))) And Not HasDifferingDatesTos Then
                'We are good to do the fill

                If Not CBool(mobjPrefs.GetValue("AutoFillBOShip", True)) Then
                    ' The AutoFillBOShip preference counts as True when unset.
                    Call RaiseError(585, MODNAME, "")
                End If

                'load object with items that have qty remaining
                Dim objOrders As New OrdersToFillList(TicketField, mobjPrefs, mobjFlds)
                If Not IsNothing(Items) Then
                    If IsArray(Items) Then
                        Dim lngUB As Integer = UBound(Items)
                        Dim blnFound As Boolean
                        Dim lngIDX As Integer
                        Dim objItmToFill As ItemToFill
                        Dim objOrdrToFill As OrderToFill

                        ' All lines with quantity remaining are loaded first and the unchecked
                        ' ones are then deleted, so a checked line with nothing remaining never
                        ' reaches ProcessOrders.
                        objOrders.LoadFromSalesOrders(Me, Me.ShipDate)
                        'get each order item that is to be filled then get the row object if the row was not checked then remove that item from the list.
                        For Each objOrdrToFill In objOrders
                            For Each objItmToFill In objOrdrToFill.OrderItemsToFill
                                blnFound = False
                                For lngIDX = 0 To lngUB
                                    If CStr(Items(lngIDX)) = objItmToFill.DisplayOrder Then
                                        blnFound = True
                                    End If
                                    If blnFound Then Exit For
                                Next
                                If blnFound = False Then
                                    objOrdrToFill.OrderItemsToFill.Delete(objItmToFill.DisplayOrder)
                                End If
                            Next
                        Next
                    Else
                        Call RaiseError(585, MODNAME, "You must check items to create a batch")
                    End If

                    ' Only the checked-items path passes True and the caller's ByRef Btch; the
                    ' other path passes False and Nothing.
                    Return objOrders.ProcessOrders(True, "", Btch)
                Else
                    objOrders.LoadFromSalesOrders(Me, Me.ShipDate)
                    Return objOrders.ProcessOrders(False, "", Nothing)
                End If

            Else
                Call RaiseError(584, MODNAME, "")
            End If
        End If
    End Function

    Public ReadOnly Property IsOpenStatus() As Boolean
        Get
            'does the order have any open lines

            IsOpenStatus = True
            ' With no lines the order counts as open; with lines it is open only while at least
            ' one is not cleared.
            If LineItems.Count > 0 Then
                IsOpenStatus = False
                For Each line As OrderLineItem In LineItems
                    If Not line.IsCleared Then
                        IsOpenStatus = True
                        Exit For
                    End If
                Next
            End If
        End Get
    End Property
    ''' <summary>
    ''' Approval, credit hold and payment problems are thrown as exceptions. Per-line problems come
    ''' back as messages with ID 0 and Completed False, and each line placed on a saved or failed PO
    ''' gets its own numbered message.
    ''' </summary>
    Public Function BatchDirectShipPO(ByVal Items As Object) As ResponseMessage
        Const MODNAME As String = "SalesOrder:CreateBatchPO"
        Dim AddOrderReturn As ResponseMessage
        Dim ItemsToAdd As Collection
        Dim objLine As OrderLineItem
        Dim ID As Long
        Dim msg As Message
        Dim objDep As Dep
        Dim objItem As Item
        Dim objPO As PurchaseOrder
        Dim objPOLine As OrderLineItem
        Dim qty As Double
        Dim bSaved_Renamed As Boolean
        Dim PaymentMsg As String
        Dim POIdx As Integer
        Dim MsgCount As Integer

        Dim GetOut As Boolean
        Dim objDateTime As ItemShipDate

        AddOrderReturn = New ResponseMessage
        ItemsToAdd = New Collection
        objPO = New PurchaseOrder(TicketField, mobjPrefs, mobjFlds)
        With Me
            Try
                'check to ensure can make payment
                GetOut = Not Me.mIsApproved
                If GetOut Then Throw New System.Exception("Batch orders cannot be created if the sales order is not approved.")
                GetOut = Me.mIsCreditHold
                If GetOut Then Throw New System.Exception("Batch orders cannot be created if the sales order is on hold.")
                PaymentMsg = PaymentIsValid()
                GetOut = (Not (PaymentMsg = vbNullString))
                If GetOut Then Throw New System.Exception(PaymentMsg)
                ' Only sales orders may spawn direct-ship POs, and the user needs full PO access.
                If Me.TranType <> NCDataTypes.NC_TranType.NC_TranType_SalesOrder Then Call RaiseError(521, MODNAME, "")
                If Not objUser.HasPermission(NCDataTypes.NC_TranType.NC_TranType_PO, NCDataTypes.AccessLevel.FULL) Then Call RaiseError(524, MODNAME, "")
                If Not IsArray(Items) Then
                    AddOrderReturn.AddMessage(0, NCDataTypes.NC_TranType.NC_TranType_PO, "You must check items to create a batch", False, -1)
                    Return AddOrderReturn
                End If

                'Save the object if there is a PO that is unposted on this object and it creates a weird lock
                If .Save Then
                    'have to load object to get properties we need.  - or this could come from a recordset

                    objItem = New Item(TicketField, mobjPrefs, mobjFlds)

                    ' Each entry of Items is a key into LineItems, and the same value, as a Long,
                    ' is later stored in the dependency as the order line reference.
                    For ID = 0 To UBound(Items)
                        GetOut = False
                        objLine = .LineItems(Items(ID))

                        ' objItem is reused across iterations and reloaded only when the line's
                        ' item differs from the last one loaded.
                        If objItem.ID <> objLine.ItemID Then
                            Call objItem.Load(objLine.ItemID, False, False)
                        End If
                        If objItem.Vendors Is Nothing Or Not objItem.IsPurchased Then
                            AddOrderReturn.AddMessage(0, NCDataTypes.NC_TranType.NC_TranType_PO, "Item " & objLine.NameNumber & " cannot be purchased through direct ship." & vbCrLf, False, -1)

                        ElseIf objItem.Vendors.Count < 1 Then
                            AddOrderReturn.AddMessage(0, NCDataTypes.NC_TranType.NC_TranType_PO, "Item " & objLine.NameNumber & " does not have any preferred vendors." & vbCrLf, False, -1)

                        Else
                            'get qty 
                            qty = 0
                            ' Quantity already tied elsewhere is the sum of every dependency on
                            ' every ship date of the line, converted with the line's conversion
                            ' rate.
                            If objLine.DepedencyCount > 0 Then
                                For Each objDateTime In objLine.ShipDates
                                    For Each objDep In objDateTime.Dependency
                                        qty = qty + objDep.Quantity
                                    Next
                                Next
                                qty = modShared.GetSaveQty(objLine.ConversionRate, qty, 1)
                            End If
                            ' Remaining is ordered minus shipped minus already dependent, all
                            ' through GetSaveQty; e.g. 10, 3 and 4 leave 3. A nonzero purchase
                            ' conversion rate then converts the result with GetDisplayQty.
                            If objItem.PurchConvRate = 0 Then
                                qty = modShared.GetSaveQty(objLine.ConversionRate, objLine.QtyOrdered, 1) - modShared.GetSaveQty(objLine.ConversionRate, objLine.QtyShipped, 1) - qty
                            Else
                                qty = modShared.GetDisplayQty(objItem.PurchConvRate, modShared.GetSaveQty(objLine.ConversionRate, objLine.QtyOrdered, 1) - modShared.GetSaveQty(objLine.ConversionRate, objLine.QtyShipped, 1) - qty, 1)
                            End If
                            If qty <= 0 Then
                                AddOrderReturn.AddMessage(0, NCDataTypes.NC_TranType.NC_TranType_PO, "Item " & objLine.NameNumber & "' entire quantity is either shipped or already dependent on another transaction." & vbCrLf, False, -1)
                            Else
                                ' GetOut now has the opposite sense: True means the line qualifies
                                ' for a PO.
                                GetOut = True
                            End If
                        End If
                        If GetOut Then

                            ' The collection is keyed by default vendor, so later lines for the
                            ' same vendor are appended to the PO built for the first one.
                            If ItemsToAdd.Contains(objItem.Vendors.DefaultVendor) Then
                                objPO = ItemsToAdd(CStr(objItem.Vendors.DefaultVendor))
                            Else

                                objPO = Nothing
                                objPO = New PurchaseOrder(TicketField, mobjPrefs, mobjFlds)
                                With objPO
                                    .AddNew(NCDataTypes.NC_TranType.NC_TranType_PO)
                                    .Vendor = objItem.Vendors.DefaultVendor
                                    .CustomerPO = Me.CustomerPO
                                    .Customer = Me.Customer
                                    .Class_Renamed = Me.Class_Renamed
                                    .ShipTo = Me.ShipTo
                                    .ShipDate = Me.ShipDate
                                    If Me.Location = 0 Then
                                        .Location = 10
                                    Else
                                        .Location = Me.Location
                                    End If
                                    mobjFlds.CopyCustomFields(CustomFieldTable, Me, .CustomFieldTable, objPO)
                                End With
                            End If

                            ' The PO line uses the item's purchased-as UOM, falling back to the
                            ' primary UOM when that is 0.
                            objPOLine = objPO.LineItems.AddLine(objLine.ItemID, objLine.Description, 0, 0, objLine.Comment, 0, 0, 0)
                            mobjFlds.CopyCustomFields(objLine.CustomFieldTable, objLine, objPOLine.CustomFieldTable, objPOLine)
                            If objItem.PurchasedAsUOM = 0 Then
                                objPOLine.UOM = objItem.PrimaryUOM
                            Else
                                objPOLine.UOM = objItem.PurchasedAsUOM
                            End If
                            objPOLine.QtyOrdered = qty
                            objPOLine.StyleMatrixID = objLine.StyleMatrixID
                            'add dep for qty to each item
                            objDep = modShared.LoadDep(True, 0, objPO.DocNo, objPO.TranType, objPOLine.ShipDates.ItemByIndex(1).ShipDate, objPO.LineItems.Count, objLine.ItemID, DocNo, Me.TranType, objLine.ShipDates.ItemByIndex(1).ShipDate, CLng(Items(ID)), 0, False, 0, True, Nothing)
                            objPOLine.ShipDates.ItemByIndex(1).Dependency.Add(objDep)
                            objDep.Required = objPOLine.QtyOrdered
                            objDep.Quantity = objPOLine.QtyOrdered
                            If Not ItemsToAdd.Contains(objItem.Vendors.DefaultVendor) Then
                                ItemsToAdd.Add(objPO, objPO.Vendor)
                            End If
                        End If
                    Next
                    ' MsgCount is incremented before each use and each ID is MsgCount + 1, so the
                    ' first line message gets ID 3, the next 4, continuing across all POs.
                    MsgCount = 1
                    For POIdx = 1 To ItemsToAdd.Count
                        objPO = ItemsToAdd(POIdx)
                        ' A failed save reports every line of that PO as not added, without
                        ' stopping the remaining POs.
                        If objPO.Save Then
                            bSaved_Renamed = True
                            For Each objLine In objPO.LineItems
                                msg = New Message
                                msg.Description = Round(objLine.QtyOrdered, 5, False) & " " & objLine.NameNumber & " was added to Purchase Order # " & objPO.DocNo & vbCrLf
                                msg.Completed = True
                                MsgCount = MsgCount + 1
                                msg.ID = MsgCount + 1
                                AddOrderReturn.AddMessage(msg.ID, NCDataTypes.NC_TranType.NC_TranType_PO, msg.Description, msg.Completed, -1)
                            Next
                        Else
                            For Each objLine In objPO.LineItems
                                msg = New Message
                                msg.Description = "There was an error adding Item " & objLine.NameNumber & " to a Purchase Order" & vbCrLf
                                msg.Completed = False
                                MsgCount = MsgCount + 1
                                msg.ID = MsgCount + 1
                                AddOrderReturn.AddMessage(msg.ID, NCDataTypes.NC_TranType.NC_TranType_PO, msg.Description, msg.Completed, -1)
                            Next
                        End If
                    Next
                Else
                    AddOrderReturn.AddMessage(0, NCDataTypes.NC_TranType.NC_TranType_PO, "Error saving the Sales Order", False, -1)
                    Return AddOrderReturn
                End If
                If bSaved_Renamed Then
                    Me.Load(Me.TranType, Me.DocNo, True)
                End If
                Return AddOrderReturn

            Catch ex As Exception
                Throw
            Finally
                'clean up

                objPO = Nothing
                objLine = Nothing
                objPOLine = Nothing

                ItemsToAdd = Nothing
                ' Return already evaluated its value before Finally runs, so clearing
                ' AddOrderReturn here does not change what the caller receives.
                AddOrderReturn = Nothing
                msg = Nothing
                objItem = Nothing
                objDateTime = Nothing
            End Try
        End With

    End Function
    Public Property ShippingSalesTaxCode() As Integer
        Get
            ShippingSalesTaxCode = mShipMethod.SalesTaxCodeObject.ID
        End Get
        Set(ByVal value As Integer)
            ' Reassigning the same code does nothing. A new code is written into the ship method's
            ' tax code object, its IsTaxable is copied into mShipIsTaxable, and the order is
            ' marked changed.
            If value <> mShipMethod.SalesTaxCodeObject.ID Then
                mShipMethod.SalesTaxCodeObject.ID = value
                mShipIsTaxable = mShipMethod.SalesTaxCodeObject.IsTaxable
                mHasChanged = True
            End If
        End Set
    End Property
    Public Property DiscountSalesTaxCode() As Integer
        Get
            DiscountSalesTaxCode = Me.mDiscount.SalesTaxCodeObject.ID
        End Get
        Set(ByVal value As Integer)
            ' The discount's cached taxable flag follows the newly assigned code in the same way.
            If value <> mDiscount.SalesTaxCodeObject.ID Then
                mDiscount.SalesTaxCodeObject.ID = value
                mDiscountIsTaxable = mDiscount.SalesTaxCodeObject.IsTaxable
                mHasChanged = True
            End If
        End Set
    End Property
End Class
