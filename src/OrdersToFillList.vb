''' <summary>
''' Keeps a set of sales-order shipments waiting to be filled, keyed by order ID, ship date and
''' ship-to sequence, and turns the included ones into shipping documents. LoadOrders runs the
''' stored procedure that GetOrderSQL builds from the filter and allocation order. It groups the
''' returned rows into OrderToFill objects with their ItemToFill lines, loads availability for
''' counted items into the shared AvailableItems, then calls AllocateAll, which drops orders that
''' cannot ship in full and forbid back orders. ProcessOrders walks the included orders, finds or
''' prepares a ship doc per order and location, allocates quantities and saves. It either returns
''' the doc number or records each outcome as a batch line. It clears the list at the end, so
''' LoadOrders must run again before the next ProcessOrders.
''' </summary>
Public Class OrdersToFillList
    Implements IEnumerable


    Const MODNAME As String = "OrdersToFillList"
    ''' <summary>
    ''' Holds OrderToFill objects keyed by ID &amp; ShipDate &amp; ShiptoID. Clear replaces it with
    ''' an empty collection rather than removing items.
    ''' </summary>
    Private mOrders As Collection
    ''' <summary>
    ''' Filter criteria read by GetOrderSQL, AllocateOrder, GetLocID and LoadOrders. A zero DocNo,
    ''' LocationID or CustomerID, or a False date flag, means no restriction on that field.
    ''' </summary>
    Private orderFilter As NCDataTypes.BatchShipFilter

#Region " Property Variables "
    ''' <summary>
    ''' Chooses the ORDER BY clause GetOrderSQL passes to the stored procedure: 0 passes NULL, 1
    ''' sorts by ship date and 2 by order date. It must be set through AllocationType before
    ''' LoadOrders runs.
    ''' </summary>
    Private orderAllocation As NCDataTypes.BatchShipAllocation
    ''' <summary>
    ''' Availability shared by the whole list. LoadOrders fills it, Available reads it, and
    ''' ProcessOrders passes it to serialized and per-location line allocation.
    ''' </summary>
    Private AIS As AvailableItems
#End Region

#Region " Security "
    ''' <summary>
    ''' Session ticket checked in New and handed to every object this class creates, so they work
    ''' under the same session.
    ''' </summary>
    Private m_Ticket As String
    Private m_objPrefs As CompanyPreference
    Private m_objFlds As CustomFields
    ''' <summary>
    ''' Session user, whose UserName becomes CreatedBy on a batch.
    ''' </summary>
    Private objUser As User
    ''' <summary>
    ''' Called explicitly from New, and only after the ticket, preferences and custom fields are
    ''' stored. AvailableItems is built from those three values, so calling this earlier would pass
    ''' it empty ones.
    ''' </summary>
    Private Sub Class_Initialize()
        Clear()
        AIS = New AvailableItems(TicketField, m_objFlds, m_objPrefs)
    End Sub
    Public ReadOnly Property TicketField() As String
        Get
            TicketField = m_Ticket
        End Get
    End Property
    ''' <summary>
    ''' Throws "Session expired." before storing anything if the ticket is not in App.Sessions.
    ''' Otherwise it pulls the user from that session's objects, stores preferences and fields, and
    ''' then initializes.
    ''' </summary>
    Public Sub New(ByVal Ticket As String, ByVal CoPrefs As CompanyPreference, ByVal CustFlds As CustomFields)
        If Not App.Sessions.Contains(Ticket) Then Throw New Exception("Session expired.")
        m_Ticket = Ticket
        'New session object----------------------
        Dim o As SessionObjects = CType(App.Sessions(m_Ticket), SessionObjects)
        objUser = o.objUser
        'Store User in this object----------------------
        m_objPrefs = CoPrefs
        m_objFlds = CustFlds
        Class_Initialize()
    End Sub
    ''' <summary>
    ''' Replaces the collection with a new empty one, which discards every loaded order. It runs on
    ''' construction and at the end of ProcessOrders.
    ''' </summary>
    Private Sub Clear()
        mOrders = Nothing
        mOrders = New Collection
    End Sub
    Private Sub Class_Terminate()
        mOrders = Nothing
        AIS = Nothing
    End Sub
    Public ReadOnly Property Orders() As Collection
        Get
            Orders = mOrders
        End Get
    End Property
    Public ReadOnly Property Availability() As AvailableItems
        Get
            Availability = AIS
        End Get
    End Property
    ''' <summary>
    ''' Lets For Each over this list yield the OrderToFill objects in the order they were added.
    ''' ProcessOrders and IncludeItem rely on this.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = mOrders.GetEnumerator
    End Function
    ''' <summary>
    ''' The count is narrowed to Short, so the conversion throws if the list holds more than 32767
    ''' orders.
    ''' </summary>
    ReadOnly Property Count() As Short
        Get
            Count = CType(mOrders.Count, Short)
        End Get
    End Property

    ''' <summary>
    ''' Converts Index to a string and tests it as a key. The caller must build it as ID &amp;
    ''' ShipDate &amp; ShiptoID, as LoadOrders does.
    ''' </summary>
    Public Function Contains(ByRef Index As Object) As Boolean
        Contains = mOrders.Contains(CType(Index, String))
    End Function

    ''' <summary>
    ''' Collection.Item takes either a string key or a 1-based position. A key that is not present
    ''' throws instead of returning Nothing.
    ''' </summary>
    Default Public ReadOnly Property Order(ByVal Index As Object) As OrderToFill
        Get
            'Index is a string
            Order = CType(mOrders.Item(Index), OrderToFill)
        End Get
    End Property

    'we can only get these values...the sub LoadOrders will create the OrdersToShip Collection
    Public Property Filter_Renamed() As NCDataTypes.BatchShipFilter
        Get
            Filter_Renamed = orderFilter
        End Get
        Set(ByVal Value As NCDataTypes.BatchShipFilter)
            orderFilter = Value
        End Set
    End Property
    ''' <summary>
    ''' Write-only, and read only by GetOrderSQL, so setting it after LoadOrders has no effect until
    ''' the next load.
    ''' </summary>
    Public WriteOnly Property AllocationType() As NCDataTypes.BatchShipAllocation
        Set(ByVal Value As NCDataTypes.BatchShipAllocation)
            orderAllocation = Value
        End Set
    End Property
#End Region

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Purpose :  Process addtional orders.
    '
    ' Inputs  :  Optional Create batch entry flag
    '
    ' Outputs :
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Function ProcessOrders(Optional ByRef CreateBatchEntry As Boolean = False, Optional ByRef BatchMemo As String = "", Optional ByRef Btch As BatchShipment = Nothing) As Integer
        ' Each pass saves one ship doc. With CreateBatchEntry False, any failure throws and the
        ' return value is the doc number from the last successful save. With CreateBatchEntry
        ' True, each success or failure becomes a batch line, the batch is saved if it has lines,
        ' Btch receives it and the batch number is returned.
        Dim colItemLoc As Collection
        Dim rs As DataSet
        Dim ItemLine As FillLineItem ' object
        Dim sql As String
        Dim myShipDate As ItemShipDate
        Dim oFill As ItemToFill
        Dim QShipTo As ItemShipTo
        Dim invoicedate As Date
        Dim invoicetime As String
        Dim lnCnt As Short
        Dim lnErr As Integer
        Dim i As Integer
        Dim lItemID As Integer
        Dim lLocID As Integer
        Dim lPrevDoc, lExistingDoc As Integer
        Dim strZ As String
        Dim x As ItemLocationToFill
        Dim lSONum As Integer
        Dim strMsg, sErrSource As String
        Dim DisplayID As Boolean
        Dim strFlexDesc As String
        Dim oDep As NCDataTypes.DependencyInfo
        Dim bIsBlankLine As Boolean
        Dim obatch As BatchShipment
        ' One sales order object is reused for every pass. It is reloaded at the start of each
        ' location pass.
        Dim so As New SalesOrder(Me.TicketField, m_objPrefs, m_objFlds)
        Dim ship As ShipDoc = Nothing
        Dim strTempSource As String
        Dim eli As OrderLineItem
        Dim orderLoc As Location
        Dim cLineItem As OrderLineItem
        Dim cSoftAllocItemLCMList As Collection
        Dim prevOrd, currOrd As OrderToFill
        Dim hasSoftAllocate As Boolean

        obatch = Nothing

        Dim SQ As New SQLHelper
        ' Key of the ship doc currently held in ship. It is built in the same format as
        ' strTempSource, so a later line for the same order, ship date, ship-to, customer and
        ' location adds to that doc instead of preparing a new one.
        Dim strExistingDoc As String = ""


        '<- IF :  set comment for multiple ship doc but one customer - then in batch error will occur because of generating DIFFERENT comment for seperating the invoices. (ticket 76262)
        If CreateBatchEntry = True Then
            'ticket: 81467
            obatch = New BatchShipment()
            ' Batch header filled in up front. It is saved only after every order has been
            ' processed.
            obatch.BatchDate = Now
            obatch.Memo = BatchMemo
            obatch.CreatedBy = CStr(objUser("UserName"))
        End If

        orderLoc = New Location(Me.TicketField, m_objPrefs, m_objFlds)
        ' An empty list fails immediately, before any batch lines or documents are created.
        If (Count = 0) Then
            Throw New Exception("All items have already been shipped or they are out of stock.")
        End If

        For Each currOrd In Me

            ' Orders with Include False are skipped. AllocateAll and callers of IncludeItem change
            ' this flag.
            If (Not currOrd.Include) Then
                Continue For
            Else
                If (Not currOrd.IsApproved()) Then
                    If CreateBatchEntry Then
                        ' The failure message is read from the resource manager by name, and the
                        ' order's ShipFromID is recorded as the location.
                        obatch.BatchLines.AddNewBatchLine(CInt(currOrd.ID), currOrd.ShipDate, currOrd.ShiptoID, CInt(currOrd.ShipFromID), NCDataTypes.BatchLineStatusCode.FailureOther, 0, My.Resources.ResourceManager.GetString("str" & 555))
                    Else
                        Throw New Exception("This Salesorder is not approved")
                    End If
                Else
                    ' Status is kept for the success line later: "All" is recorded as Success and
                    ' any other value as SuccessBackOrder.
                    strZ = currOrd.Status
                    colItemLoc = currOrd.ItemLocations
                    ' With negative inventory disallowed, an order with no stocked locations
                    ' cannot ship. In batch mode it becomes a FailureBackOrder line and processing
                    ' moves on to the next order.
                    If colItemLoc.Count = 0 And CBool(m_objPrefs("AllowNegInv", False)) = False Then
                        If CreateBatchEntry Then
                            obatch.BatchLines.AddNewBatchLine(CInt(currOrd.ID), currOrd.ShipDate, currOrd.ShiptoID, CInt(currOrd.ShipFromID), NCDataTypes.BatchLineStatusCode.FailureBackOrder, 0, "No items could be shipped")
                        Else
                            Throw New Exception("There are no items to process")
                        End If
                    Else
                        ' When negative inventory is allowed and no location has stock, one pass
                        ' still runs, using the location chosen by GetLocID.
                        If colItemLoc.Count = 0 Then
                            lnCnt = 1
                        Else
                            lnCnt = CType(colItemLoc.Count, Short)
                        End If
                        ' One pass, and therefore one save, per stocked location. For example,
                        ' with locations 3 and 7 the order is processed and saved twice, once per
                        ' location.
                        For i = 1 To lnCnt
                            With so
                                .Load(NC_TranType.NC_TranType_SalesOrder, CInt(currOrd.ID), True)
                            End With
                            If colItemLoc.Count <> 0 Then
                                lLocID = CInt(colItemLoc.Item(i))
                            Else
                                ' The location comes from the sales order, then the filter, then
                                ' the fixed default in GetLocID.
                                lLocID = GetLocID(so.Location)
                            End If
                            ' orderLoc is the location handed to ItemLine.Allocate for this pass.
                            orderLoc.Load(lLocID, False, False) 'use orderloc not loc and don't call GetLocationCalenders


                            For Each oFill In currOrd.OrderItemsToFill
                                ' Composite key for this order line's ship doc. For example, order
                                ' 1001, ship-to 2, customer 55 and location 3 give "1001-<shipping
                                ' type>-<ship date>-2-55-3". It is compared with strExistingDoc to
                                ' decide whether the doc in memory can be reused.
                                strTempSource = CStr(currOrd.ID) & "-" & CLng(NC_TranType.NC_TranType_Shipping) & "-" & currOrd.ShipDate & "-" & currOrd.ShiptoID & "-" & CStr(so.Customer) & "-" & CStr(lLocID)
                                ' With negative inventory allowed, each fill item is placed on the
                                ' doc at its full open quantity without checking per-location
                                ' stock. The Else branch instead allocates only the quantity found
                                ' at this pass's location.
                                If CBool(m_objPrefs("AllowNegInv", False)) Then
                                    ' oDep identifies the sales-order line (order, line number,
                                    ' ship date, ship-to). It is used both for the lookup and to
                                    ' find the matching ship-doc line.
                                    oDep.DocNo = CInt(currOrd.ID)
                                    oDep.TranType = NCDataTypes.NC_TranType.NC_TranType_SalesOrder
                                    oDep.ItemID = CInt(oFill.ID)
                                    oDep.LineNo = CShort(oFill.DisplayOrder)
                                    oDep.ShipDate = currOrd.ShipDate
                                    oDep.ShiptoID = currOrd.ShiptoID

                                    ' Asks the database for a saved ship doc already holding this
                                    ' order line at this date, ship-to, customer and location. The
                                    ' first column of the first row is its number.
                                    sql = " exec sp_GetExistingShipDocNo " & currOrd.ID & "," & (NC_TranType.NC_TranType_Shipping) & "," & _
                                             FixField(currOrd.ShipDate, NCDataTypes.NCFieldType.ncDate) & "," & currOrd.ShiptoID & "," & so.Customer & "," & lLocID & "," & oDep.ItemID & "," & oDep.LineNo

                                    rs = SQ.GetDataSet(sql, Nothing, Nothing, Nothing, True)
                                    If DsTableHasRows(rs, 0) Then
                                        lExistingDoc = CType(rs.Tables(0).Rows(0).Item(0), Integer)
                                    End If
                                    rs = Nothing

                                    ' The connection is closed after each lookup rather than held
                                    ' across the loop.
                                    SQ.CloseConnection()
                                    cLineItem = so.LineItems(oDep.LineNo)
                                    ' QShipTo supplies the ordered and previously shipped
                                    ' quantities for this line at this ship-to.
                                    QShipTo = cLineItem.ShipDates.Item(oDep.ShipDate).ShipToAddr(oDep.ShiptoID)
                                    eli = so.LineItems(oDep.LineNo)
                                    myShipDate = so.LineItems(oDep.LineNo).ShipDates.Item(oDep.ShipDate)
                                    ' A nonzero number means a saved doc exists. It is opened for
                                    ' editing only when it differs from the doc used for the
                                    ' previous item, so consecutive lines on the same doc share
                                    ' one open instance.
                                    If lExistingDoc Then
                                        If lPrevDoc <> lExistingDoc Then
                                            ' A doc prepared earlier in this pass is saved before
                                            ' another doc is opened in its place.
                                            If strTempSource = strExistingDoc Then ship.Save(Not hasSoftAllocate)
                                            ship = ShipDocEdit(NC_TranType.NC_TranType_Shipping, lExistingDoc, Me.TicketField, m_objPrefs, m_objFlds)
                                        End If
                                        ship.Activate()
                                        ' An existing doc may lack this order line. In that case a
                                        ' zero-quantity line is added and linked back to the order
                                        ' through OrderRef, with ordered and already-shipped
                                        ' quantities and custom fields copied from the order line.
                                        ItemLine = ship.LineItems.GetLineItemByOrder(oDep)
                                        If ItemLine Is Nothing Then
                                            mDontFireShipGreaterThanOrdered = True
                                            ItemLine = ship.LineItems.AddLine(eli.ItemID, eli.Description, 0, eli.Price, 0, 0, True, 0)
                                            ItemLine.HasDeps = myShipDate.Dependency.Count > 0
                                            'vbls 2209 - copy over the custom fields from the order to the item in the shipdoc
                                            m_objFlds.CopyCustomFields(eli.CustomFieldTable, eli, ItemLine.CustomFieldTable, ItemLine)
                                            ItemLine.FrQtyOrdered = QShipTo.QtyOrdered
                                            ItemLine.ShippedPrev = QShipTo.QtyShipped
                                            ItemLine.OrderRef = oDep
                                        End If
                                    Else
                                        ' No saved doc exists. If the unsaved doc in memory was
                                        ' prepared for the same key, the line is added to it.
                                        ' Otherwise a new doc is prepared from the sales order.
                                        If strTempSource = strExistingDoc Then
                                            ship.Activate()
                                            ItemLine = ship.LineItems.GetLineItemByOrder(oDep)
                                            If ItemLine Is Nothing Then
                                                mDontFireShipGreaterThanOrdered = True
                                                ItemLine = ship.LineItems.AddLine(eli.ItemID, eli.Description, 0, eli.Price, 0, 0, True, 0)
                                                ItemLine.HasDeps = myShipDate.Dependency.Count > 0
                                                'vbls 2209 - copy over the custom fields from the order to the item in the shipdoc
                                                m_objFlds.CopyCustomFields(eli.CustomFieldTable, eli, ItemLine.CustomFieldTable, ItemLine)
                                                ItemLine.FrQtyOrdered = QShipTo.QtyOrdered
                                                ItemLine.ShippedPrev = QShipTo.QtyShipped
                                                ItemLine.OrderRef = oDep
                                            End If
                                        Else
                                            'make sure to reset the cached ship doc and start from scratch
                                            ship = Nothing
                                            ' A prepared doc comes from the sales order for this
                                            ' date, address and location. The line is then looked
                                            ' up in it, and if it is not there ItemLine is Nothing
                                            ' and no quantity is set.
                                            ship = so.PrepareShipDoc(myShipDate.ShipDate, QShipTo.ShipToAddr, lLocID)
                                            ' Records the key of the newly prepared doc so later
                                            ' lines with an equal strTempSource reuse it.
                                            strExistingDoc = CStr(currOrd.ID) & "-" & CLng(NC_TranType.NC_TranType_Shipping) & "-" & currOrd.ShipDate & "-" & currOrd.ShiptoID & "-" & CStr(so.Customer) & "-" & CStr(lLocID)
                                            ship.Activate()
                                            ItemLine = ship.LineItems.GetLineItemByOrder(oDep)

                                        End If
                                    End If

                                    ' This branch allocates by open quantity rather than per
                                    ' location, so the doc is saved with True.
                                    hasSoftAllocate = False
                                    If ItemLine IsNot Nothing Then
                                        ' Non-serialized lines simply take their open quantity.
                                        ' Serialized lines go through Allocate against the shared
                                        ' availability at orderLoc, which also selects serial
                                        ' numbers.
                                        If Not ItemLine.IsSerialized Then
                                            ItemLine.Quantity = ItemLine.OpenQuantity(False)
                                        Else
                                            ItemLine.Allocate(AIS, orderLoc, True, NCDataTypes.NC_CheckQtyType.NC_AvailableToSell, True, True, ItemLine.OpenQuantity(False), "")
                                        End If
                                    End If

                                Else
                                    ' Only the fill item's quantity at this pass's location is
                                    ' used. Its other locations are handled in their own passes.
                                    hasSoftAllocate = True
                                    For Each x In oFill.ItemLocations
                                        If x.LocationID = lLocID Then
                                            oDep.DocNo = CInt(currOrd.ID)
                                            oDep.TranType = NCDataTypes.NC_TranType.NC_TranType_SalesOrder
                                            oDep.ItemID = CInt(oFill.ID)
                                            oDep.LineNo = CShort(oFill.DisplayOrder)
                                            oDep.ShipDate = currOrd.ShipDate
                                            oDep.ShiptoID = currOrd.ShiptoID

                                            sql = " exec sp_GetExistingShipDocNo " & currOrd.ID & "," & (NC_TranType.NC_TranType_Shipping) & "," & _
                                                     FixField(currOrd.ShipDate, NCDataTypes.NCFieldType.ncDate) & "," & currOrd.ShiptoID & "," & so.Customer & "," & lLocID & "," & oDep.ItemID & "," & oDep.LineNo

                                            rs = SQ.GetDataSet(sql, Nothing, Nothing, Nothing, True)
                                            If DsTableHasRows(rs, 0) Then
                                                lExistingDoc = CType(rs.Tables(0).Rows(0).Item(0), Integer)
                                            End If
                                            rs = Nothing

                                            SQ.CloseConnection()
                                            cLineItem = so.LineItems(oDep.LineNo)
                                            QShipTo = cLineItem.ShipDates.Item(oDep.ShipDate).ShipToAddr(oDep.ShiptoID)
                                            eli = so.LineItems(oDep.LineNo)
                                            myShipDate = so.LineItems(oDep.LineNo).ShipDates.Item(oDep.ShipDate)
                                            If lExistingDoc Then
                                                If lPrevDoc <> lExistingDoc Then
                                                    If strTempSource = strExistingDoc Then ship.Save(Not hasSoftAllocate)
                                                    ship = ShipDocEdit(NC_TranType.NC_TranType_Shipping, lExistingDoc, Me.TicketField, m_objPrefs, m_objFlds)
                                                End If
                                                ship.Activate()
                                                ItemLine = ship.LineItems.GetLineItemByOrder(oDep)
                                                If ItemLine Is Nothing Then
                                                    mDontFireShipGreaterThanOrdered = True
                                                    ItemLine = ship.LineItems.AddLine(eli.ItemID, eli.Description, 0, eli.Price, 0, 0, True, 0)
                                                    ItemLine.HasDeps = myShipDate.Dependency.Count > 0
                                                    'vbls 2209 - copy over the custom fields from the order to the item in the shipdoc
                                                    m_objFlds.CopyCustomFields(eli.CustomFieldTable, eli, ItemLine.CustomFieldTable, ItemLine)
                                                    ItemLine.FrQtyOrdered = QShipTo.QtyOrdered
                                                    ItemLine.ShippedPrev = QShipTo.QtyShipped
                                                    ItemLine.OrderRef = oDep
                                                End If
                                            Else
                                                If strTempSource = strExistingDoc Then
                                                    ship.Activate()
                                                    ItemLine = ship.LineItems.GetLineItemByOrder(oDep)
                                                    If ItemLine Is Nothing Then
                                                        mDontFireShipGreaterThanOrdered = True
                                                        ItemLine = ship.LineItems.AddLine(eli.ItemID, eli.Description, 0, eli.Price, 0, 0, True, 0)
                                                        ItemLine.HasDeps = myShipDate.Dependency.Count > 0
                                                        'vbls 2209 - copy over the custom fields from the order to the item in the shipdoc
                                                        m_objFlds.CopyCustomFields(eli.CustomFieldTable, eli, ItemLine.CustomFieldTable, ItemLine)
                                                        ItemLine.FrQtyOrdered = QShipTo.QtyOrdered
                                                        ItemLine.ShippedPrev = QShipTo.QtyShipped
                                                        ItemLine.OrderRef = oDep
                                                    End If
                                                Else
                                                    'make sure to reset the cached ship doc and start from scratch
                                                    ship = Nothing
                                                    ship = so.PrepareShipDoc(myShipDate.ShipDate, QShipTo.ShipToAddr, lLocID)
                                                    strExistingDoc = CStr(currOrd.ID) & "-" & CLng(NC_TranType.NC_TranType_Shipping) & "-" & currOrd.ShipDate & "-" & currOrd.ShiptoID & "-" & CStr(so.Customer) & "-" & CStr(lLocID)
                                                    ship.Activate()
                                                    ItemLine = ship.LineItems.GetLineItemByOrder(oDep)

                                                End If
                                            End If

                                            If ItemLine IsNot Nothing Then
                                                ' The stocked quantity at this location is passed
                                                ' through GetDisplayQty with the line's conversion
                                                ' rate before it is allocated.
                                                ItemLine.Allocate(AIS, orderLoc, True, NCDataTypes.NC_CheckQtyType.NC_AvailableToSell, True, True, GetDisplayQty(ItemLine.ConversionRate, x.Qty, 1), "")
                                            End If

                                        End If
                                    Next

                                End If

                                ' Remembers the doc used for this item, so the next item with the
                                ' same existing doc number reuses the open instance instead of
                                ' reopening it.
                                If Not ship Is Nothing Then
                                    lPrevDoc = ship.DocNo
                                End If

                            Next

                            ' The save's error is captured into locals and then cleared. This lets
                            ' batch mode record the failure and carry on with the next location or
                            ' order.
                            On Error Resume Next 'let the error bubble up later
                            ' hasSoftAllocate still holds the value set for the last item in the
                            ' pass, and that value decides the argument passed to Save.
                            ship.Save(Not hasSoftAllocate)

                            lnErr = Err.Number
                            strMsg = Err.Description
                            sErrSource = Err.Source
                            On Error GoTo 0
                            If lnErr <> 0 Then
                                If CreateBatchEntry Then
                                    ' Error codes are taken relative to vbObjectError. In batch
                                    ' mode 534 is recorded as FailureBackOrder, 575 as
                                    ' FailurePayment and anything else as FailureOther, each with
                                    ' the error text.
                                    Select Case lnErr - vbObjectError
                                        Case 534
                                            obatch.BatchLines.AddNewBatchLine(CInt(currOrd.ID), currOrd.ShipDate, currOrd.ShiptoID, lLocID, NCDataTypes.BatchLineStatusCode.FailureBackOrder, 0, strMsg)
                                        Case Else
                                            obatch.BatchLines.AddNewBatchLine(CInt(currOrd.ID), currOrd.ShipDate, currOrd.ShiptoID, lLocID, CType(IIf(lnErr - vbObjectError = 575, NCDataTypes.BatchLineStatusCode.FailurePayment, NCDataTypes.BatchLineStatusCode.FailureOther), NCDataTypes.BatchLineStatusCode), 0, strMsg)
                                    End Select
                                Else
                                    ' Without a batch, the error is raised again with the
                                    ' vbObjectError offset removed. Code 575 gets an explanatory
                                    ' payment message in place of the original text.
                                    If lnErr - vbObjectError = 575 Then
                                        RaiseError(lnErr - vbObjectError, sErrSource, "There was an error with the payment. If you are using 'Partial Cash' terms the 'Auto Fill' preference must be turned off so that the payment can be made in full on the Ship Doc before it is saved.")
                                    Else
                                        RaiseError(lnErr - vbObjectError, sErrSource, "")
                                    End If
                                End If
                            Else
                                If CreateBatchEntry Then
                                    ' A success line carries the saved doc number, and its status
                                    ' depends on whether the order status was "All".
                                    obatch.BatchLines.AddNewBatchLine(CInt(currOrd.ID), currOrd.ShipDate, currOrd.ShiptoID, lLocID, CType(IIf(strZ = "All", _
                                        NCDataTypes.BatchLineStatusCode.Success, NCDataTypes.BatchLineStatusCode.SuccessBackOrder), NCDataTypes.BatchLineStatusCode), ship.DocNo, "")
                                Else
                                    ' With several location passes, each success overwrites the
                                    ' return value, so the caller gets the last saved doc number.
                                    ProcessOrders = ship.DocNo
                                End If
                            End If

                        Next
                    End If
                End If
            End If

        Next
        ' Btch is assigned and BatchNum returned even when the batch had no lines and was
        ' therefore not saved.
        If CreateBatchEntry Then
            If obatch.BatchLines.LineCount > 0 Then
                obatch.Save()
            End If
            Btch = obatch
            ProcessOrders = obatch.BatchNum
        End If
        SQ.CloseConnection()
        ' Empties the list after a full run. An exception thrown earlier skips this, so the loaded
        ' orders remain.
        Clear()

    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Purpose :   Loads all Open Items (excluding those already setup for AutoShip) within
    '             the given filter parameters.
    '
    '             Then, creates an ItemToFill object for each such item, and then intializes
    '             each object's DisplayOrder and QtyFilled properties
    '
    ' Inputs  :
    '
    ' Outputs :
    '
    ' Revisions:     06/01/06
    '                - Modified to insert OrderedToFill beforee OrderID + ShipDate + ShipTo (good)
    '                  vbls 10291 - sort order SO#, ship date, ship to, entered on date
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Sub LoadOrders()
        ' Rows from the stored procedure are one per order item location. Rows sharing order, ship
        ' date and ship-to collapse into one OrderToFill, and each row adds an ItemToFill to it.
        Dim i As Integer
        Dim itms As String = ""
        Dim [OF] As OrderToFill
        Dim it As ItemToFill
        Dim vk As Object
        Dim sql As String
        Dim obj As Object

        ' "0" asks the availability load for every location unless the filter names one.
        Dim sLocid As String = CStr(0)

        Dim sq As New SQLHelper
        Dim rs As DataSet
        Try
            Dim strSql As String
            strSql = GetOrderSQL()
            rs = sq.GetDataSet(strSql, Nothing, Nothing, Nothing, True)


            Dim dr As DataRow
            If DsTableHasRows(rs, 0) Then
                For Each dr In rs.Tables(0).Rows
                    ' The key joins the order ID, ship date text and ship-to sequence, for example
                    ' "1001" & date & "2". Two orders with different IDs therefore never merge.
                    ' The Add below and the lookup after it must build the same text from the same
                    ' values.
                    vk = CStr(dr.Item("SOID")) & CStr(dr.Item("SOILSOIDShipDate")) & CStr(dr.Item("SOILAddSeqNo")) 'straighten dept orders before independent orders
                    'Jira-12698:after item selection, total qty  auto fills but unit price doesn't (where two order are added as have same order id)
                    'Now in solution- two order has different order id but  same ship date and ship to is handled , if two order has same ship date and same ship to then it only considered as single orders.
                    If Not Contains(vk) Then
                        [OF] = New OrderToFill
                        [OF].Parent = Me
                        [OF].ID = CType(dr.Item("SOID"), String)
                        [OF].CustomerID = CType(dr.Item("SOCustomerID"), Integer)
                        [OF].Customer = CType(dr.Item("CustomerName"), String)
                        [OF].OrderDate = CType(dr.Item("SOOrderDate"), Date)
                        [OF].ShipDate = CType(dr.Item("SOILSOIDShipDate"), Date)
                        [OF].ShipFrom = CType(Nlz(dr.Item("LocLocation"), 0), String)
                        [OF].ShipFromID = CType(Nlz(dr.Item("SOShipFromID"), 0), String)
                        [OF].IsApproved = CType(dr.Item("SOApproved"), Boolean)
                        [OF].AllowBackOrder = CType(dr.Item("SOAllowBackOrder"), Boolean)
                        [OF].ShipTo = CType(dr.Item("ItemAddr"), String)
                        [OF].ShiptoID = CType(dr.Item("SOILAddSeqNo"), Integer)
                        'straighten independent orders by default
                        [OF].Include = True
                        mOrders.Add([OF], [OF].ID & [OF].ShipDate & [OF].ShiptoID) 'straighten dept orders before independent orders
                    End If

                    ' Reads back the order for this row, whether it was just created or already
                    ' existed, so every row's item lands under its order.
                    [OF] = CType(mOrders.Item(CStr(dr.Item("SOID")) & CStr(dr.Item("SOILSOIDShipDate")) & CStr(dr.Item("SOILAddSeqNo"))), OrderToFill)
                    ' Items are keyed by display order. That value becomes DisplayOrder, which
                    ' ProcessOrders uses as the sales-order line number.
                    it = [OF].OrderItemsToFill.AddItem(CStr(dr.Item("SOIDisplayOrder")))
                    it.ID = CStr(dr.Item("SOILSOIItemID"))
                    it.Name = CStr(dr.Item("ItemName"))
                    it.ConversionRate = CDbl(dr.Item("SOIConversionRate"))
                    ' Only counted item types are marked as parts, and only parts have their
                    ' availability loaded.
                    If IsItemCounted(CType(dr.Item("NCItemTypeID"), NCDataTypes.NC_ItemType)) Then
                        it.IsPart = True
                    Else
                        it.IsPart = False
                    End If

                    ' Quantity still to fill is ordered minus already shipped. For example, 10
                    ' ordered with 4 shipped leaves 6.
                    it.Qty = CType(dr.Item("SOILQuantity"), Double) - CType(dr.Item("SOILShipped"), Double)

                    ' Comma sentinels stop partial matches, so ID 1 is not found inside ",12,".
                    ' Example: items 12 and 34 build ",12,34,", which Mid later trims to "12,34".
                    If InStr(itms, "," & it.ID & ",") = 0 And it.IsPart Then
                        If itms = "" Then
                            itms = ","
                        End If
                        itms = itms & it.ID & ","
                    End If
                Next
            End If


            If orderFilter.LocationID Then
                sLocid = CStr(orderFilter.LocationID)
            End If
            If itms <> "" Then
                itms = Mid(itms, 2, Len(itms) - 2)
            End If
            ' Availability is loaded for the collected parts at the chosen location. Allocation
            ' runs only after that, so it can draw on the loaded quantities.
            AIS.Load_CheckQty(itms, sLocid, NCDataTypes.NC_CheckQtyType.NC_AvailableToSell, Nothing, False, 1, 0, "", True, True, True)
            Me.AllocateAll()
        Catch ex As Exception
            Throw ex
        Finally
            ' Runs on both success and failure, so the connection is closed even when the load
            ' throws.
            rs = Nothing
            sq.CloseConnection()
        End Try
    End Sub
    ''' <summary>
    ''' Loads the open lines of one sales order that ship on ShipDate from the order's location,
    ''' through LoadOrders.
    ''' </summary>
    Public Sub LoadFromSalesOrders(ByVal SO As SalesOrder, ByVal ShipDate As Date)
        ' Filter fields not set here, such as the order-date flag, keep the values the filter
        ' already had.
        orderFilter.DocNo = SO.DocNo
        orderFilter.CustomerID = SO.Customer
        orderFilter.LocationID = SO.Location
        orderFilter.FilterShipDate = True
        orderFilter.ShipDateFrom = ShipDate
        orderFilter.ShipDateTo = ShipDate
        LoadOrders()
    End Sub

    ''' <summary>
    ''' Builds positional arguments in this order: doc no, order date from/to, ship date from/to,
    ''' location, customer, sort clause. An unset value becomes NULL. Example: only LocationID 3
    ''' set, allocation 0 gives "exec sp_LoadOrdersToFill   NULL , NULL, NULL, NULL, NULL, 3, NULL,
    ''' NULL ".
    ''' </summary>
    Private Function GetOrderSQL() As String
        Dim sqs As String = "exec sp_LoadOrdersToFill  "

        'set the doc no filter
        If Me.orderFilter.DocNo Then
            sqs = sqs & CStr(orderFilter.DocNo) & ","
        Else
            sqs = sqs & " NULL , "
        End If

        'set the Order Date filter
        If Me.orderFilter.FilterOrderDate Then
            ' Both bounds are formatted by cDAL.FixDate with "JET" style, and are added only when
            ' FilterOrderDate is True.
            sqs = sqs & cDAL.FixDate(orderFilter.OrderDateFrom, "JET") & ", " & _
                         cDAL.FixDate(orderFilter.OrderDateTo, "JET") & ","
        Else
            sqs = sqs & "NULL, NULL, "
        End If

        'set the Ship Date filter
        If Me.orderFilter.FilterShipDate Then
            sqs = sqs & cDAL.FixDate(orderFilter.ShipDateFrom, "JET") & ", " & _
                         cDAL.FixDate(orderFilter.ShipDateTo, "JET") & ","
        Else
            sqs = sqs & "NULL, NULL, "
        End If


        If Me.orderFilter.LocationID Then
            sqs = sqs & CStr(orderFilter.LocationID) & ","
        Else
            sqs = sqs & " NULL, "
        End If

        If Me.orderFilter.CustomerID Then
            sqs = sqs & CStr(orderFilter.CustomerID) & ","
        Else
            sqs = sqs & " NULL, "
        End If

        Select Case Me.orderAllocation
            Case 0
                sqs = sqs & " NULL "
            Case 2
                ' The ORDER BY text is passed as a string literal argument through FixField rather
                ' than appended as SQL.
                sqs = sqs & FixField("    ORDER BY tblSalesOrder.SOOrderDate, tblSalesOrderItem.SOISOID, tblSalesOrderItem.SOIDisplayOrder, " & _
                " tblSalesOrderItemLoc.SOILAddSeqNo  ", NCDataTypes.NCFieldType.ncString)
            Case 1
                sqs = sqs & FixField(" ORDER BY tblSalesOrderShipDate.SOIDShipDate, tblSalesOrderItem.SOISOID, tblSalesOrderItem.SOIDisplayOrder, " & _
                " tblSalesOrderItemLoc.SOILAddSeqNo  ", NCDataTypes.NCFieldType.ncString)
        End Select

        GetOrderSQL = sqs

    End Function

    ''' <summary>
    ''' Allocates every order at its full quantity first. Orders that forbid back orders but still
    ''' have open quantity afterwards are re-allocated at zero, marked excluded and removed. That
    ''' zero allocation releases what they had claimed, leaving it for later orders.
    ''' </summary>
    Public Sub AllocateAll()
        Dim o As OrderToFill
        For Each o In mOrders
            'pass the value of 'include' to allocate
            AllocateOrder(o)
            If o.AllowBackOrder = False Then
                If o.HasOpenQty Then
                    o.Include = False
                    AllocateOrder(o, o.Include)
                    mOrders.Remove(o.ID & o.ShipDate & o.ShiptoID) 'straightened out orders for individual ship docs
                End If
            End If
        Next
        o = Nothing
    End Sub

    ''' <summary>
    ''' Each item's quantity is allocated from one location. ShipFromID wins when nonzero, then the
    ''' filter's location, then the order's open location, then location 10. With Include False,
    ''' zero is allocated, releasing the item's share.
    ''' </summary>
    Public Sub AllocateOrder(ByRef Ord As OrderToFill, Optional ByRef Include As Boolean = True)
        Dim it As ItemToFill
        Dim l As Integer
        For Each it In Ord.OrderItemsToFill
            If Ord.ShipFromID = 0 Then
                If Me.orderFilter.LocationID Then
                    'if there is a location in the filter, use it
                    l = Me.orderFilter.LocationID
                Else
                    'otherwise, if the order lines have open quantity, then use that
                    'as the source location
                    l = Ord.OpenLocation
                    ' When the order reports no open location, 10 is used, the same fallback as
                    ' GetLocID.
                    If l = 0 Then l = 10
                End If
            Else
                'if there is a source location store in the orderobject the set that loc
                l = CType(Ord.ShipFromID, Integer)
            End If
            'allocation of order to ship
            it.Allocate(CType(IIf(Include = True, it.Qty, 0), Double), l, False, False)
        Next
        it = Nothing
    End Sub

    ''' <summary>
    ''' Re-allocates every line of ItemID at LocID across all orders. A line keeps its quantity only
    ''' when both the Include argument and its order's Include flag are True; otherwise it is set to
    ''' zero.
    ''' </summary>
    Public Sub IncludeItem(ByRef ItemID As Integer, ByRef LocID As Integer, Optional ByRef Include As Boolean = True)
        Dim it As ItemToFill
        Dim o As OrderToFill

        For Each o In Me
            For Each it In o.OrderItemsToFill
                If it.ID = ItemID Then
                    it.AllocateByLocation(CDbl(IIf(Include And o.Include, it.Qty, 0)), LocID, True)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Reads the loaded quantity and allocated quantity for one item at one location. If either the
    ''' item or the location was not loaded, both ByRef outputs are left as the caller passed them.
    ''' </summary>
    Public Sub Available(ByVal ItemID As Integer, ByVal LocID As Integer, ByRef AvailableQty As Double, ByRef AllocatedQty As Double)
        Dim i As AvailableItem
        Dim l As AvailableLocation

        If AIS.Contains(CStr(ItemID)) Then
            i = AIS(CStr(ItemID))
            If i.Locations.Contains(CStr(LocID)) Then
                l = i.Locations(CStr(LocID))
                AvailableQty = l.Qty
                AllocatedQty = l.QtyAllocated
            End If
        End If
    End Sub

    ''' <summary>
    ''' A nonzero sales-order location wins, then a nonzero filter location, then 10. ProcessOrders
    ''' uses this only when an order has no stocked locations.
    ''' </summary>
    Private Function GetLocID(ByRef SOLocID As Integer) As Integer
        'SO specifies a location
        If SOLocID Then Return SOLocID

        'SO doesn't specify a location, filter does
        If Me.orderFilter.LocationID Then Return Me.orderFilter.LocationID

        'Neither specify a location use first location the
        Return 10
    End Function
End Class
