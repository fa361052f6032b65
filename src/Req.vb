' Builds a reorder list of inventory items, either from a stored-procedure analysis or from the
' open components of a work order or the open lines of a sales order, and then turns that list
' into purchase orders or work orders. Load fills the keyed item collection, scaling quantities by
' a per-item conversion rate and choosing an order quantity from the ReorderAmount mode. In the
' required-amount mode it also attaches dependencies that tie each quantity to the demand it
' covers. LoadFromWorkOrder and LoadFromSalesOrder set the mode fields and an item-ID filter,
' remember the source document, and then call Load. Process sorts the eligible items by order
' number and vendor and hands them to ProcessPurchaseOrders or ProcessWorkOrders, which save
' orders as groups change and mark each item Done.
Imports System.Data.SqlClient

<System.Runtime.InteropServices.ProgId("Req_NET.Req")> _
Public Class Req

    Private Const MODNAME As String = "Req"

    Private m_TranType As NCDataTypes.NC_TranType
    ''' <summary>
    ''' Source document (a WorkOrder or SalesOrder) passed to LoadFromWorkOrder or
    ''' LoadFromSalesOrder. Its members are reached late-bound. While it is Nothing, FromTranType
    ''' returns 0 and Load runs as a plain reorder analysis.
    ''' </summary>
    Private m_CreatedFrom As Object
    Private m_DateFilter As Object
    Private m_LocationFilter As Object
    Private m_ROT As NCDataTypes.NC_ReorderType
    Private m_ROA As NCDataTypes.NC_ReorderAmountType
    ''' <summary>
    ''' Item collection keyed by the item ID as a string. Load replaces it with a new collection on
    ''' every call.
    ''' </summary>
    Private m_Items As ReqItems
    Public m_UseExistingOrders As Short
    Public MultiShipDatePref As NCDataTypes.NC_ReorderAnalysisMultiShipDatePref

    Private m_IsLoaded As Boolean
    Private m_ItemsFilter As String
    Private m_IgnoreCost As Boolean
    Private m_UseVendor As Integer
    Private m_VendorFilter As Object
    ''' <summary>
    ''' Array of 1-based sales-order line positions chosen in LoadFromSalesOrder. LoadDepsFromSO
    ''' reads it back to decide which lines get dependencies.
    ''' </summary>
    Private mDepItems As Object
    Public DoBoth As Boolean
    Public ProcessID As Integer
    Public ByPassWONoItems As Boolean
    Public DeficientOnlyRequired As Boolean
    ''' <summary>
    ''' Session key. The constructor checks that it is present in App.Sessions, and UpdateHeaderInfo
    ''' looks the session up again by this key.
    ''' </summary>
    Friend TicketField As String
    Private mobjPrefs As CompanyPreference
    Private mobjFlds As CustomFields
    Private objUser As User
    Public Property IsLoaded() As Boolean
        Get
            IsLoaded = m_IsLoaded
        End Get
        Set(ByVal Value As Boolean)
            m_IsLoaded = Value
        End Set
    End Property

    Public ReadOnly Property Items() As ReqItems
        Get
            Items = m_Items
        End Get
    End Property

    Public Property TranType() As NCDataTypes.NC_TranType
        Get
            TranType = m_TranType
        End Get
        Set(ByVal Value As NCDataTypes.NC_TranType)
            m_TranType = Value
        End Set
    End Property

    Public Property DateFilter() As Object
        Get
            DateFilter = m_DateFilter
        End Get
        Set(ByVal Value As Object)
            m_DateFilter = Value
        End Set
    End Property

    Public Property LocationFilter() As Object
        Get
            LocationFilter = m_LocationFilter
        End Get
        Set(ByVal Value As Object)
            m_LocationFilter = Value
        End Set
    End Property

    Public Property ReorderType() As NCDataTypes.NC_ReorderType
        Get
            ReorderType = m_ROT
        End Get
        Set(ByVal Value As NCDataTypes.NC_ReorderType)
            m_ROT = Value
        End Set
    End Property

    Public Property ReorderAmount() As NCDataTypes.NC_ReorderAmountType
        Get
            ReorderAmount = m_ROA
        End Get
        Set(ByVal Value As NCDataTypes.NC_ReorderAmountType)
            m_ROA = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns a 3 x N array of the items that pass CheckItem: row 0 holds ItemID, row 1 OrderNo
    ''' and row 2 VendorID. The array is sorted ascending by OrderNo, then by VendorID, so items
    ''' bound for the same existing order and vendor sit next to each other. It returns Nothing when
    ''' no item passes.
    ''' </summary>
    Private ReadOnly Property SortItems() As Integer(,)
        Get
            Dim I As ReqItem
            Dim Y As Integer = -1
            Dim Z(2, 0) As Integer
            Dim R(,) As Integer
            For Each I In Items
                If CheckItem(I) Then
                    Y = Y + 1
                    ' The first accepted item creates the array. Each later one grows the last
                    ' dimension with ReDim Preserve, which is the only dimension Preserve may
                    ' resize.
                    If Y = 0 Then
                        ReDim R(2, 0)
                    Else
                        ReDim Preserve R(2, Y)
                    End If
                    R(0, Y) = I.ItemID
                    R(1, Y) = I.OrderNo
                    R(2, Y) = I.VendorID
                End If
            Next I
            If Y > -1 Then
                Dim A, B, K As Integer

                'sort array
                For A = 0 To Y
                    ' Both loops run over the whole range and swap whenever A's key is below B's,
                    ' and this ends in ascending order. Example: keys (order, vendor) of (5,2),
                    ' (0,7), (5,1) come out as (0,7), (5,1), (5,2).
                    For B = 0 To Y
                        If (R(1, A) < R(1, B) Or (R(1, A) = R(1, B) And R(2, A) < R(2, B))) Then
                            For K = 0 To 2
                                Z(K, 0) = R(K, B)
                                R(K, B) = R(K, A)
                                R(K, A) = Z(K, 0)
                            Next K
                        End If
                    Next B
                Next A
                SortItems = R
            Else
                SortItems = Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Sets defaults: a reorder-point analysis with reorder-amount quantities for purchase orders,
    ''' no date, location or vendor filter, and IgnoreCost taken from the company preference. It
    ''' reads mobjPrefs, so it must run after the constructor has stored the preferences.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        m_Items = New ReqItems
        m_ROT = NCDataTypes.NC_ReorderType.NC_ReorderPoint
        m_ROA = NCDataTypes.NC_ReorderAmountType.NC_ReorderAmount
        m_TranType = NCDataTypes.NC_TranType.NC_TranType_PO
        MultiShipDatePref = NCDataTypes.NC_ReorderAnalysisMultiShipDatePref.NC_CreateOneForAllShipDate
        m_LocationFilter = DBNull.Value
        m_DateFilter = DBNull.Value
        m_VendorFilter = DBNull.Value
        m_IgnoreCost = mobjPrefs("IgnoreCostOnReorder", False)
        ByPassWONoItems = False
        m_ItemsFilter = ""
    End Sub
    ''' <summary>
    ''' Throws "Session expired." when the ticket is not a live session. The preferences and custom
    ''' fields are stored before the defaults are set because those defaults read the preferences.
    ''' </summary>
    Public Sub New(ByVal Ticket As String, ByVal CoPrefs As CompanyPreference, ByVal CustFlds As CustomFields)
        If Not App.Sessions.Contains(Ticket) Then
            Throw New System.Exception("Session expired.")
        End If
        Me.TicketField = Ticket
        Dim objSession As SessionObjects = CType(App.Sessions(Me.TicketField), SessionObjects)
        mobjPrefs = CoPrefs
        mobjFlds = CustFlds
        Class_Initialize_Renamed()
    End Sub
    Private Sub Class_Terminate_Renamed()
        m_Items = Nothing
    End Sub

    ''' <summary>
    ''' Runs the analysis procedure and rebuilds Items from its result sets. Table 0 gives one row
    ''' per item and table 1 gives extra vendors per item. Load can then add the last open orders
    ''' and, in the required-amount mode, dependencies. IsLoaded is False while this runs and True
    ''' only once it finishes without error. The connection is closed in every case.
    ''' </summary>
    Public Function Load() As Boolean
        Dim ssql As String
        Dim DS As DataSet
        Dim DR As DataRow
        Dim Itm As ReqItem
        Dim dblOH As Double
        Dim tmpTran As NCDataTypes.NC_TranType
        Dim iDec As Integer

        Dim SH As New SQLHelper

        Try
            tmpTran = FromTranType()

            ' A plain analysis passes the transaction type, reorder type, date filter and location
            ' filter. When the list comes from a source document, the procedure receives only the
            ' comma-separated item filter built by LoadFromWorkOrder or LoadFromSalesOrder.
            If tmpTran = 0 Then
                ssql = "exec sp_LoadReorderAnalysis " & m_TranType & "," & m_ROT & ",NULL," & IIf(IsDBNull(m_DateFilter), "NULL", PriteNex.modDalFuncs.FixValue(m_DateFilter, "Date", 0)) & "," & LocationFilterSql()
            Else
                ssql = "exec sp_LoadReorderAnalysis " & m_TranType & "," & m_ROT & ",NULL,NULL,NULL," & PriteNex.modShared.FixField(m_ItemsFilter, NCDataTypes.NCFieldType.ncString)
            End If

            ' Registers this object as the session's objShare before the query runs.
            Activate()
            m_IsLoaded = False
            iDec = Nlz(mobjPrefs("QtyDecimal", 0), 0)
            DS = SH.GetDataSet(ssql, Nothing, Nothing, Nothing, True)

            m_Items = Nothing
            m_Items = New ReqItems

            If PriteNex.modShared.DsTableHasRows(DS, 0) Then
                For Each DR In DS.Tables(0).Rows
                    Itm = Nothing
                    Itm = New ReqItem
                    ' Work orders keep quantities unscaled (rate 1). Purchase orders derive the
                    ' rate from the row's PurchaseFactor, and every quantity and the cost below
                    ' are converted with that rate.
                    If m_TranType = NCDataTypes.NC_TranType.NC_TranType_WO Then Itm.ConversionRate = 1 Else Itm.ConversionRate = PriteNex.modShared.GetConvRate(DR("PurchaseFactor"))
                    Itm.Available = PriteNex.modShared.GetDisplayQty(Itm.ConversionRate, Nlz(DR("Available"), 0), 1)
                    Itm.Cost = PriteNex.modShared.GetDisplayAmount(Itm.ConversionRate, Nlz(DR("Cost"), 0), -1, 1)
                    Itm.Description = Nlz(DR("PurchaseDesc"), "")
                    Itm.ItemID = DR("NCItemInventoryID")
                    Itm.ItemName = DR("FullName")
                    Itm.ItemType = DR("NCItemTypeID")
                    Itm.Leadtime = Nlz(DR("Leadtime"), 0)
                    Itm.OnOrder = PriteNex.modShared.GetDisplayQty(Itm.ConversionRate, Nlz(DR("OnOrder"), 0), 1)
                    Itm.ReorderAmount = PriteNex.modShared.GetDisplayQty(Itm.ConversionRate, Nlz(DR("ReorderAmount"), 0), 1)
                    Itm.ReorderPoint = PriteNex.modShared.GetDisplayQty(Itm.ConversionRate, Nlz(DR("ReorderPoint"), 0), 1)
                    Itm.Required = PriteNex.modShared.GetDisplayQty(Itm.ConversionRate, Nlz(DR("Required"), 0), 1)
                    Itm.Reserved = PriteNex.modShared.GetDisplayQty(Itm.ConversionRate, Nlz(DR("Reserved"), 0), 1)
                    Itm.MaxQty = PriteNex.modShared.GetDisplayQty(Itm.ConversionRate, Nlz(DR("MaxQty"), 0), 1)
                    Itm.ManufacturerName = Nlz(DR("Manufacturer"), 0)

                    ' With a MaxQty set, the order fills the room below MaxQty, capped by a
                    ' nonzero ReorderAmount. Example: MaxQty 100, Available 30, OnOrder 10 gives
                    ' room 60. A ReorderAmount of 25 orders 25, while a ReorderAmount of 0 orders
                    ' 60. When the room is 0 or less, Quantity is not set here.
                    If ReorderAmount = NCDataTypes.NC_ReorderAmountType.NC_ReorderAmount Then
                        If Itm.MaxQty = 0 Then
                            Itm.Quantity = Itm.ReorderAmount
                        Else
                            dblOH = Itm.MaxQty - Itm.Available - Itm.OnOrder
                            If dblOH > 0 Then
                                If dblOH > Itm.ReorderAmount And Itm.ReorderAmount <> 0 Then
                                    Itm.Quantity = Itm.ReorderAmount
                                Else
                                    Itm.Quantity = dblOH
                                End If
                            End If
                        End If
                    ElseIf ReorderAmount = NCDataTypes.NC_ReorderAmountType.NC_DeficiencyPlusReorderAmount Then
                        ' Example: Required 50, Available 10, OnOrder 5, ReorderAmount 20 gives
                        ' 55. With MaxQty 60, the room is 60 - 10 - 5 = 45, and the smaller value,
                        ' 45, is used. When the room is not above 0, Quantity is not set here.
                        dblOH = Itm.Required - Itm.Available - Itm.OnOrder + Itm.ReorderAmount
                        If dblOH > 0 And Itm.MaxQty = 0 Then
                            Itm.Quantity = dblOH
                        ElseIf dblOH > 0 And Itm.MaxQty <> 0 Then
                            Dim dblBuy As Double
                            dblBuy = Itm.MaxQty - Itm.Available - Itm.OnOrder
                            If dblBuy > dblOH Then
                                Itm.Quantity = dblOH
                            ElseIf dblBuy > 0 Then
                                Itm.Quantity = dblBuy
                            End If
                        End If
                    ElseIf ReorderAmount = NCDataTypes.NC_ReorderAmountType.NC_DeficiencyAmount Then
                        ' Orders only the shortfall. Example: Required 50, Available 10, OnOrder 5
                        ' gives 35. A shortfall of zero or less leaves Quantity unset.
                        dblOH = Itm.Required - Itm.Available - Itm.OnOrder
                        If dblOH > 0 Then Itm.Quantity = dblOH
                    Else
                        ' In the required-amount mode, a plain analysis takes Required directly.
                        ' For a source document, Quantity is built later from the dependencies
                        ' that LoadDepsFromWO or LoadDepsFromSO add.
                        If tmpTran = 0 Then Itm.Quantity = Itm.Required
                    End If
                    Itm.UOM = PriteNex.modShared.GetUOM(DR("NCUnitOfMeasureID"), DR("PurchasesUOMID"))

                    'Vendor used is set here
                    Itm.VendorID = Nlz(DR("NCVendorID"), 0)
                    Itm.VendorName = Nlz(DR("VendorName"), "")
                    Itm.VendorContact = Nlz(DR("Contact"), "")
                    Itm.VendorPhone = Nlz(DR("Phone"), "")

                    ' Every loaded item starts included. CheckItem skips items whose Include a
                    ' caller has cleared.
                    Itm.Include = True
                    Items.Add(Itm)
                Next DR
            End If

            DR = Nothing
            If PriteNex.modShared.DsTableHasRows(DS, 1) Then
                For Each DR In DS.Tables(1).Rows
                    ' Table 1 rows for items not already in the list from table 0 are ignored.
                    If Me.Items.Exists(DR("NCItemInventoryID")) Then Me.Items(DR("NCItemInventoryID")).AddVendor(DR("NCVendorID"))
                Next DR
            End If

            ssql = ""
            If Items.Count > 0 Then
                Dim lstItems As String

                lstItems = ItemInString()

                ' Looks up the last open order for each listed item so that Process can add to it
                ' instead of starting a new one. IsLoaded is True only during the LoadLastOrders
                ' call.
                If UseExistingOrders Then
                    If TranType = NCDataTypes.NC_TranType.NC_TranType_PO Then
                        ssql = "exec sp_GetLastOpenPOByItem " & PriteNex.modDalFuncs.FixValue(lstItems, "String", 0)
                    Else
                        ssql = "exec sp_GetLastOpenWOByItem " & PriteNex.modDalFuncs.FixValue(lstItems, "String", 0)
                    End If

                    DS = SH.GetDataSet(ssql, Nothing, Nothing, Nothing, True)
                    m_IsLoaded = True
                    LoadLastOrders(DS)
                    m_IsLoaded = False
                End If

                ' Dependencies are built only in the required-amount mode. They come from the
                ' source work order, the source sales order, or the required-net-reserved details
                ' for the listed items under the same location and date filters.
                If ReorderAmount = NCDataTypes.NC_ReorderAmountType.NC_RequiredAmount Then
                    If tmpTran = NCDataTypes.NC_TranType.NC_TranType_WO Then
                        LoadDepsFromWO()
                    ElseIf tmpTran = NCDataTypes.NC_TranType.NC_TranType_SalesOrder Then
                        LoadDepsFromSO()
                    Else
                        If ssql <> "" Then
                            ssql = ssql & ";"
                        End If
                        ssql = ""

                        ssql = ssql & " exec sp_GetRequiredNetReservedDetails " & PriteNex.modDalFuncs.FixValue(lstItems, "String", 0) & "," & LocationFilterSql() & "," & IIf(IsDBNull(m_DateFilter), "NULL", PriteNex.modDalFuncs.FixValue(m_DateFilter, "Date", 0))
                        DS = SH.GetDataSet(ssql, Nothing, Nothing, Nothing, True)
                        LoadDeps(DS)
                    End If
                End If
            End If
            m_IsLoaded = True
            DS = Nothing

        Catch ex As System.Exception
            Throw ex
        Finally
            SH.CloseConnection()
        End Try
    End Function

    ''' <summary>
    ''' Null and DBNull become SQL NULL. Any other value must convert to a 64-bit integer or Convert
    ''' throws, so only the integer's digits are spliced into the statement.
    ''' </summary>
    Private Function LocationFilterSql() As String
        If m_LocationFilter Is Nothing OrElse IsDBNull(m_LocationFilter) Then Return "NULL"
        Return Convert.ToInt64(m_LocationFilter, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Joins item IDs into a comma list for the stored procedures. Example: items 5 and 9 build
    ''' ",5,9", and Mid drops the leading comma to give "5,9". With no items the result is "".
    ''' </summary>
    Private Function ItemInString() As String
        Dim I As ReqItem
        Dim str As String = ""

        For Each I In Items
            str = str & "," & I.ItemID
        Next

        If str <> "" Then ItemInString = Mid(str, 2) Else ItemInString = ""
    End Function

    ''' <summary>
    ''' Adds one dependency per detail row to the item named by its ItemID, with the Required amount
    ''' converted by that item's rate. It then overwrites every item's Quantity with its dependency
    ''' total, so the quantity to buy is exactly the demand the details describe. A row whose ItemID
    ''' is not in Items has no target item.
    ''' </summary>
    Public Sub LoadDeps(ByRef ds As DataSet)
        Dim I As ReqItem
        Dim dep As Dep
        Dim row As DataRow

        If PriteNex.modShared.DsTableHasRows(ds, 0) Then
            Dim target As ReqItem

            For Each row In ds.Tables(0).Rows
                dep = Nothing
                target = Items.Items(CStr(row("ItemID")))
                dep = PriteNex.modShared.LoadDep(True, 0, 0, 0, Today, 1, row("ItemID"), row("TargetDocNo"), CType(row("TargetTranType"), NCDataTypes.NC_TranType), row("TargetShipDate"), row("TargetLineNo"), PriteNex.modShared.GetDisplayQty(target.ConversionRate, row("Required"), 1), True, PriteNex.modShared.GetDisplayQty(target.ConversionRate, row("Required"), 1), False, Nothing)
                target.Dependency.Add(dep)
            Next row
        End If

        For Each I In Items
            I.Quantity = I.Dependency.Quantity
        Next I

    End Sub

    ''' <summary>
    ''' For purchase orders, the row supplies both vendor and PO number, so a found PO also switches
    ''' the item to that PO's vendor. For work orders, only the order number is set, keyed by
    ''' WOItemID.
    ''' </summary>
    Private Sub LoadLastOrders(ByRef DS As DataSet)
        If PriteNex.modShared.DsTableHasRows(DS, 0) Then
            For Each DR As DataRow In DS.Tables(0).Rows
                If TranType = NCDataTypes.NC_TranType.NC_TranType_PO Then
                    Items.Items(CStr(DR("ItemID"))).VendorID = DR("VendorID")
                    Items.Items(CStr(DR("ItemID"))).OrderNo = DR("pONo")
                Else
                    Items.Items(CStr(DR("WOItemID"))).OrderNo = DR("wONo")
                End If
            Next DR
        End If
    End Sub

    Public Sub Activate()
        Me.UpdateHeaderInfo()
    End Sub

    ''' <summary>
    ''' Puts this Req into the session's objShare slot. The ticket must still be in App.Sessions at
    ''' that point.
    ''' </summary>
    Friend Sub UpdateHeaderInfo()
        Dim objSession As SessionObjects = CType(App.Sessions(Me.TicketField), SessionObjects)
        objSession.objShare = Me
    End Sub

    ''' <summary>
    ''' Does nothing for an empty list or when no item passes CheckItem. Otherwise it sends the
    ''' sorted items to the purchase-order or the work-order routine according to TranType.
    ''' </summary>
    Public Sub Process()
        Dim A(,) As Integer
        If Items.Count = 0 Then
            Return
        End If

        A = SortItems
        If Not (A Is Nothing) Then
            If TranType = NCDataTypes.NC_TranType.NC_TranType_PO Then
                ProcessPurchaseOrders(A)
            Else
                ProcessWorkOrders(A)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Walks the sorted array and fills purchase orders. A PO stays open while items keep its order
    ''' number (or have none) and share its vendor. It is saved when the group changes and after the
    ''' last item. Each item ends with OrderNo, VendorID and OnOrder updated and Done set, so a
    ''' second Process call skips it.
    ''' </summary>
    Private Sub ProcessPurchaseOrders(ByRef arrItems(,) As Integer)
        Dim iArrayCount, iCounter, lLastOrderID, lLastVendorID As Integer
        Dim iLoc As System.Int64
        Dim I As ReqItem
        Dim dep As Dep
        Dim iLineID As Int32
        Dim qty, buyQty, dQty As Double
        Dim lineItem As OrderLineItem
        Dim shipDate As ItemShipDate
        Dim x As Object
        Dim doLimit As Boolean
        Dim POOBJ As New PurchaseOrder(TicketField, mobjPrefs, mobjFlds)

        ' Both trackers start at -1, so the first item always opens or creates a PO.
        lLastOrderID = -1
        lLastVendorID = -1

        If IsArray(arrItems) Then
            iArrayCount = UBound(arrItems, 2)
            For iLineID = 0 To iArrayCount
                I = Items.Items(CStr(arrItems(0, iLineID)))
                qty = 0

                ' An item with no order number joins the current PO as long as its vendor matches.
                ' This is why SortItems puts OrderNo 0 items first within the ordering.
                If (lLastOrderID = I.OrderNo Or I.OrderNo = 0) And lLastVendorID = I.VendorID Then
                    'do nothing here continue show goes on
                Else
                    ' The previous group's PO is saved before POOBJ is pointed at another order.
                    If iLineID > 0 Then POOBJ.Save()
                    ' With UseExistingOrders set, an item without an order number may still be
                    ' placed on an open PO for its vendor, found by IsOnPO with location 0.
                    If I.OrderNo = 0 And UseExistingOrders Then I.OrderNo = PriteNex.modShared.IsOnPO(I.VendorID, mobjPrefs, 0)
                    If I.OrderNo = 0 Then
                        POOBJ = POOBJ.AddNew(NCDataTypes.NC_TranType.NC_TranType_PO)
                        POOBJ.Vendor = I.VendorID
                        ' doLimit is True only for a freshly created PO, whose location has not
                        ' been fixed yet. Loaded POs must be split when a dependency needs another
                        ' location.
                        doLimit = True
                    Else
                        POOBJ = POOBJ.Load(6, I.OrderNo, True)
                        doLimit = False
                    End If

                End If

                ' Pushes the ship date out to cover the item's lead time. Example: with Leadtime
                ' 7, a ship date earlier than DocDate plus 7 days becomes DocDate plus 7 days.
                If POOBJ.ShipDate < POOBJ.DocDate.AddDays(I.Leadtime) Then POOBJ.ShipDate = POOBJ.DocDate.AddDays(I.Leadtime)

                ' Contains gives the line's position, or 0 when the item is not yet on this PO. In
                ' that case a line is added at the item's cost with nothing ordered.
                iCounter = POOBJ.LineItems.Contains(I.ItemID)

                If iCounter = 0 Then
                    lineItem = POOBJ.LineItems.AddLine(I.ItemID, "", 0, I.Cost, "", 0, 0, 0)
                    lineItem.QtyOrdered = 0
                Else
                    lineItem = POOBJ.LineItems.Item(iCounter)
                End If

                If ReorderAmount = NCDataTypes.NC_ReorderAmountType.NC_RequiredAmount Then
                    ' The quantity to buy, kept while the dependencies below are moved onto the line.
                    buyQty = I.Quantity
                    For Each dep In I.Dependency
                        If dep.Quantity > 0 Then
                            ' With linked locations, the PO takes each dependency's transaction
                            ' location. For a PO that already has a location, a different location
                            ' closes it: a trailing line with nothing ordered is dropped, the PO
                            ' is saved, and another PO is loaded or created with a fresh line for
                            ' this item.
                            If mobjPrefs("UseLinkedLocation", False) Then
                                iLoc = PriteNex.modShared.GetTransactionLocation(dep.TranType, dep.DocNo)
                                If doLimit = False Then
                                    If POOBJ.Location <> iLoc Then
                                        If POOBJ.LineItems.Item(POOBJ.LineItems.Count).QtyOrdered = 0 Then
                                            POOBJ.LineItems.DeleteLine(POOBJ.LineItems.Count)
                                        End If
                                        POOBJ.Save()
                                        If UseExistingOrders Then I.OrderNo = PriteNex.modShared.IsOnPO(I.VendorID, mobjPrefs, iLoc)
                                        If I.OrderNo = 0 Then
                                            POOBJ = POOBJ.AddNew(NCDataTypes.NC_TranType.NC_TranType_PO)
                                            POOBJ.Vendor = I.VendorID
                                            doLimit = False
                                        Else
                                            POOBJ = POOBJ.Load(6, I.OrderNo, True)
                                            doLimit = False
                                        End If
                                        lineItem = POOBJ.LineItems.AddLine(I.ItemID, "", 0, I.Cost, "", 0, 0, 0)
                                        lineItem.QtyOrdered = 0
                                    End If
                                End If
                                POOBJ.Location = iLoc
                            End If
                            ' The amount moves to the last ship date's dependency and its ordered
                            ' quantity, and is zeroed here so it is not ordered twice. PrevQuantity
                            ' keeps what was moved.
                            dQty = dep.Quantity
                            dep.Quantity = 0
                            ' Quantities always land on the last ship date of the line. The loop
                            ' counts to ShipDates.Count and stops there.
                            x = lineItem.ShipDates.Count : iCounter = 0
                            For Each shipDate In lineItem.ShipDates
                                iCounter = iCounter + 1
                                If iCounter = x Then
                                    If Not shipDate.Dependency.Exists(dep.Key) Then shipDate.Dependency.Add(dep)
                                    shipDate.Dependency.Item(dep.Key).Quantity = shipDate.Dependency.Item(dep.Key).Quantity + dQty
                                    shipDate.QtyOrdered = shipDate.QtyOrdered + dQty
                                    qty = qty + dQty
                                    dep.PrevQuantity = dQty
                                    Exit For
                                End If
                            Next shipDate

                        End If

                        ' When an item has exactly one dependency from a sales order and no
                        ' existing orders are reused, the PO line copies the source line's custom
                        ' fields, StyleMatrixID and Description. The dependency's LineNo is used
                        ' as the source line index.
                        If I.Dependency.Count = 1 And FromTranType() = NCDataTypes.NC_TranType.NC_TranType_SalesOrder And UseExistingOrders = 0 Then
                            mobjFlds.CopyCustomFields(m_CreatedFrom.LineItems(dep.LineNo).CustomFieldTable, m_CreatedFrom.LineItems(dep.LineNo), lineItem.CustomFieldTable, lineItem)
                            lineItem.StyleMatrixID = m_CreatedFrom.LineItems(dep.LineNo).StyleMatrixID
                            lineItem.Description = m_CreatedFrom.LineItems(dep.LineNo).Description
                        End If
                    Next dep

                    ' Compares what was moved from the dependencies with the quantity to buy.
                    ' Example: buyQty 30 and 25 moved adds the remaining 5 to the last ship date,
                    ' and Quantity stays 25. If 35 were moved, nothing is added and Quantity is
                    ' set back to 30.
                    I.Quantity = qty
                    If buyQty > I.Quantity Then
                        x = lineItem.ShipDates.Count : iCounter = 0
                        For Each shipDate In lineItem.ShipDates
                            iCounter = iCounter + 1
                            If iCounter = x Then
                                shipDate.QtyOrdered = shipDate.QtyOrdered + buyQty - I.Quantity
                                Exit For
                            End If
                        Next shipDate
                    Else
                        I.Quantity = buyQty
                    End If
                Else
                    ' Outside the required-amount mode there are no dependencies, and the whole
                    ' Quantity goes onto the last ship date.
                    x = lineItem.ShipDates.Count : iCounter = 0
                    For Each shipDate In lineItem.ShipDates
                        iCounter = iCounter + 1
                        If iCounter = x Then
                            shipDate.QtyOrdered = shipDate.QtyOrdered + I.Quantity
                            Exit For
                        End If
                    Next shipDate

                End If

                I.OnOrder = I.OnOrder + I.Quantity
                I.OrderNo = POOBJ.DocNo
                I.VendorID = POOBJ.Vendor
                lLastOrderID = I.OrderNo
                lLastVendorID = I.VendorID
                I.Done = True
                If iLineID = iArrayCount Then POOBJ.Save()
            Next iLineID
        End If
    End Sub

    ''' <summary>
    ''' An item qualifies when its quantity is nonzero, it is not Done and it is included. For
    ''' purchase orders it also needs a vendor and either a nonzero cost or IgnoreCost. Example: a
    ''' PO item with cost 0 and IgnoreCost False is left out, while the same item on a work order
    ''' passes.
    ''' </summary>
    Private Function CheckItem(ByRef I As ReqItem) As Boolean
        Dim IsOK As Boolean
        If I.Cost = 0 And m_IgnoreCost = False Then IsOK = False Else IsOK = True

        CheckItem = IIf(TranType = NCDataTypes.NC_TranType.NC_TranType_PO, IsOK, True) And (I.Quantity <> 0) And IIf(TranType = NCDataTypes.NC_TranType.NC_TranType_PO, I.VendorID <> 0, True) And Not (I.Done) And I.Include
    End Function

    ''' <summary>
    ''' Gives each sorted item its own work order: a new one, or an open one when OrderNo is set or
    ''' IsOnWO finds one. The previous order is saved at the start of every item after the first,
    ''' and the last order is saved after the loop. The SQL helper's connection is closed in every
    ''' case.
    ''' </summary>
    Private Sub ProcessWorkOrders(ByRef arrItems(,) As Integer)
        Dim iArrayCount, lLastOrderID, lLastVendorID As Integer
        Dim I As ReqItem
        Dim SQLH As SQLHelper
        Dim dep As Dep
        Dim iLineID As Int32
        Dim qty, depQty, buyQty As Double
        Dim dr As DataRow
        Dim DS, secDs As DataSet
        Dim fiLine As FillLineItem
        Dim WO As New WorkOrder(TicketField, mobjPrefs, mobjFlds)
        Dim WOP As WOProcess
        Dim intProcessOrder As Integer
        Dim lineItem As OrderLineItem
        Dim shipDate As ItemShipDate
        Dim SO As SalesOrder

        lLastOrderID = -1
        lLastVendorID = -1

        SQLH = New SQLHelper
        Try
            If IsArray(arrItems) Then
                iArrayCount = UBound(arrItems, 2)
                For iLineID = 0 To iArrayCount
                    qty = 0
                    I = Items.Items(CStr(arrItems(0, iLineID)))

                    If iLineID > 0 Then WO.Save()
                    If I.OrderNo = 0 Then
                        If UseExistingOrders Then
                            I.OrderNo = IsOnWO(I.ItemID)
                        End If
                    End If

                    If I.OrderNo = 0 Then
                        WO = WO.AddNew(NCDataTypes.NC_TranType.NC_TranType_WO)
                        WO.ItemID = I.ItemID
                    Else
                        WO = WO.Load(3, I.OrderNo, True)
                    End If

                    intProcessOrder = 0

                    ' Outside the required-amount mode, a new order gets the item's Quantity, and
                    ' an existing order has it added to its QtyOrdered.
                    If Not (ReorderAmount = NCDataTypes.NC_ReorderAmountType.NC_RequiredAmount) Then
                        If WO.IsNew Then WO.QtyOrdered = I.Quantity Else WO.QtyOrdered = WO.QtyOrdered + I.Quantity
                    Else
                        buyQty = I.Quantity
                        For Each dep In I.Dependency
                            If dep.Quantity > 0 Then
                                depQty = dep.Quantity : qty = qty + depQty
                                dep.Quantity = 0
                                ' When existing orders are not reused, each positive dependency
                                ' after the first saves the current order and calls AddNew before
                                ' setting the item again.
                                If intProcessOrder > 0 And Not UseExistingOrders Then
                                    'create new line here.
                                    WO.Save()
                                    WO.AddNew(NCDataTypes.NC_TranType.NC_TranType_WO)
                                    WO.ItemID = I.ItemID
                                End If

                                ' The due date follows each dependency's ship date, so it ends at
                                ' the last dependency moved onto this order.
                                WO.DueDate = dep.ShipDate

                                If Not WO.FillInfo.Dependency.Exists(dep.Key) Then WO.FillInfo.Dependency.Add(dep)
                                WO.FillInfo.Dependency.Item(dep.Key).Quantity = WO.FillInfo.Dependency.Item(dep.Key).Quantity + depQty
                                ' The order makes at least what its dependencies reserve.
                                If WO.QtyOrdered < WO.FillInfo.Dependency.Quantity Then WO.QtyOrdered = WO.FillInfo.Dependency.Quantity
                                dep.PrevQuantity = depQty
                                ' Records the order number against the item with the 0-based
                                ' sequence of dependencies handled for it.
                                I.AddOrder(WO.DocNo, intProcessOrder)
                                intProcessOrder = intProcessOrder + 1

                                'only update the main item fiilines
                                'process lines of config items. See the config items fillines whether it needs to be recreated again
                                DS = SQLH.GetDataSet("exec sp_GetConfigBOM " & dep.DocNo & "," & dep.TranType & "," & WO.ItemID & "," & dep.LineNo, Nothing, Nothing, Nothing, True)
                                If DsTableHasRows(DS, 0) Then
                                    For Each dr In DS.Tables(0).Rows
                                        WO.Processes.Item(dr("ProcessID")).Components.DeleteLine(dr("CompItemID"))
                                    Next dr
                                End If

                                dr = Nothing
                                If DsTableHasRows(DS, 1) Then
                                    For Each dr In DS.Tables(1).Rows
                                        WO.Processes.Item(dr("ProcessID")).Components.Item(dr("CompItemID")).QtyOrdered = 0
                                    Next dr
                                End If

                                DS = Nothing : dr = Nothing

                                'add the config items and process them
                                DS = SQLH.GetDataSet("exec sp_GetConfigBOM " & dep.DocNo & "," & dep.TranType & "," & WO.ItemID & "," & dep.LineNo & ",1", Nothing, Nothing, Nothing, True)
                                If DsTableHasRows(DS, 0) Then
                                    For Each dr In DS.Tables(0).Rows
                                        If Not WO.Processes.Item(dr("ProcessID")).Components.Exists(dr("ItemID")) Then
                                            WO.Processes.Item(dr("ProcessID")).Components.AddLine(dr("ItemID"), "", 0, 0, 0, 0, False, 0)
                                        End If
                                        WO.Processes.Item(dr("ProcessID")).Components.Item(dr("ItemID")).QtyOrdered = dr("Qty")
                                    Next dr
                                End If

                                For Each WOP In WO.Processes
                                    For Each fiLine In WOP.Components
                                        If fiLine.QtyOrdered = 0 Then
                                            WOP.Components.DeleteLine(fiLine.ItemID)
                                        End If
                                    Next fiLine
                                Next WOP
                            End If

                            ' Sets process locations from the source sales order line. It returns
                            ' at once for any other source.
                            SetLastLoc(WO, dep)

                            ' When an item has exactly one dependency from a sales order and
                            ' existing orders are not reused: a changed work-order location on the
                            ' source line is applied to every process, and the line's and then the
                            ' header's custom fields are copied onto the order.
                            If I.Dependency.Count = 1 And FromTranType() = NCDataTypes.NC_TranType.NC_TranType_SalesOrder And UseExistingOrders = 0 Then
                                If m_CreatedFrom.LineItems(dep.LineNo).WOLocChanged Then
                                    For Each WOP In WO.Processes
                                        WOP.LocationID = m_CreatedFrom.LineItems(dep.LineNo).WOLoc
                                    Next
                                End If

                                mobjFlds.CopyCustomFields(m_CreatedFrom.LineItems(dep.LineNo).CustomFieldTable, m_CreatedFrom.LineItems(dep.LineNo), WO.CustomFieldTable, WO)
                                mobjFlds.CopyCustomFields(m_CreatedFrom.CustomFieldTable, m_CreatedFrom, WO.CustomFieldTable, WO)
                            End If
                        Next dep

                        ' Tops up the order when the dependencies moved less than the quantity to
                        ' buy. Example: buyQty 40 and 30 moved adds 10 to QtyOrdered. Quantity
                        ' ends at buyQty.
                        I.Quantity = qty
                        If buyQty > I.Quantity Then WO.QtyOrdered = WO.QtyOrdered + buyQty - I.Quantity
                        I.Quantity = buyQty
                    End If
                    I.OrderNo = WO.DocNo
                    lLastOrderID = I.OrderNo
                    I.Done = True

                    If iLineID = iArrayCount Then WO.Save()
                Next iLineID
            End If
        Catch ex As Exception
            Throw ex
        Finally
            secDs = Nothing
            DS = Nothing
            WO = Nothing
            I = Nothing
            lineItem = Nothing
            dep = Nothing
            shipDate = Nothing
            SO = Nothing
            SQLH.CloseConnection()
        End Try
    End Sub

    ''' <summary>
    ''' Builds the list from one work order's component lines in the required-amount mode, with no
    ''' reuse of existing orders, then calls Load. Inside this function, Items is the optional
    ''' parameter, not the item collection. It holds 1-based component positions within the process
    ''' whose ID equals the ProcessID field.
    ''' </summary>
    Public Function LoadFromWorkOrder(ByRef WO As WorkOrder, ByRef CreateType As NCDataTypes.NC_TranType, Optional ByVal Items As Object = Nothing) As Boolean
        Dim WOP As WOProcess
        Dim fiLine As FillLineItem
        Dim iCount As Integer
        Dim IsOK As Boolean
        Dim I As Integer
        Dim Qty As Double

        m_IsLoaded = False
        m_CreatedFrom = WO
        TranType = CreateType
        ReorderAmount = NCDataTypes.NC_ReorderAmountType.NC_RequiredAmount
        ReorderType = NCDataTypes.NC_ReorderType.NC_Required
        UseExistingOrders = 0
        m_ItemsFilter = ""

        For Each WOP In WO.Processes
            iCount = 0
            For Each fiLine In WOP.Components
                iCount = iCount + 1
                If DeficientOnlyRequired Then
                    ' Open need of a component. Example: QtyOrdered 10, Quantity 2, Dependency 3
                    ' gives 5, and with DeficientOnlyRequired and Available 4 it gives 1.
                    ' Components with no open need are never listed.
                    Qty = fiLine.QtyOrdered - fiLine.Quantity - fiLine.Dependency.Quantity - fiLine.Available
                Else
                    Qty = fiLine.QtyOrdered - fiLine.Quantity - fiLine.Dependency.Quantity
                End If

                If Qty > 0 Then
                    If Not IsNothing(Items) Then
                        ' With a selection, only components of the matching process are filtered.
                        ' Unselected ones are deleted from that process, and components of other
                        ' processes are neither listed nor deleted. iCount counts every component
                        ' of the process, including those with no open need.
                        If ProcessID = WOP.ProcessID Then
                            IsOK = False
                            For I = 0 To UBound(Items)
                                If CInt(Items(I)) = iCount Then
                                    IsOK = True
                                End If
                            Next
                            If IsOK Then
                                m_ItemsFilter = m_ItemsFilter & "," & fiLine.ItemID
                            Else
                                WOP.Components.DeleteLine(fiLine.ItemID)
                            End If
                        End If
                    Else
                        m_ItemsFilter = m_ItemsFilter & "," & fiLine.ItemID
                    End If
                End If
            Next fiLine
        Next WOP

        If m_ItemsFilter <> "" Then
            m_ItemsFilter = Mid(m_ItemsFilter, 2)
        Else
            ' An empty filter raises error 534, so Load runs only with at least one item ID.
            PriteNex.modErrorHandler.RaiseError(534, "Req:LoadFromSalesOrder", "The items are either allocated or already have dependencies.")
        End If

        Load()
    End Function

    ''' <summary>
    ''' Returns 0 for a plain analysis and otherwise the source document's TranType. Load and both
    ''' Process routines branch on this value.
    ''' </summary>
    Public Function FromTranType() As NCDataTypes.NC_TranType
        If m_CreatedFrom Is Nothing Then FromTranType = 0 Else FromTranType = m_CreatedFrom.TranType
    End Function

    ''' <summary>
    ''' Adds one dependency per component of the source work order whose item is listed and which
    ''' has open need, using the same need formula as LoadFromWorkOrder. The need is converted from
    ''' the component's unit with GetSaveQty and into the item's unit with GetDisplayQty. Each
    ''' item's Quantity grows by every dependency added for it. Activate at the end sets the
    ''' session's objShare back to this object.
    ''' </summary>
    Private Sub LoadDepsFromWO()
        Dim Qty As Double
        Dim dep As Dep
        Dim fiLine As FillLineItem
        Dim wop As WOProcess
        Dim I As ReqItem

        m_CreatedFrom.Activate()
        For Each wop In m_CreatedFrom.Processes
            For Each fiLine In wop.Components
                If DeficientOnlyRequired Then
                    Qty = fiLine.QtyOrdered - fiLine.Quantity - fiLine.Dependency.Quantity - fiLine.Available
                Else
                    Qty = fiLine.QtyOrdered - fiLine.Quantity - fiLine.Dependency.Quantity
                End If

                If Items.Exists(fiLine.ItemID) And Qty > 0 Then
                    I = Items.Items(CStr(fiLine.ItemID)) : dep = Nothing
                    dep = PriteNex.modShared.LoadDep(True, 0, 0, 0, Today, 1, fiLine.ItemID, m_CreatedFrom.DocNo, m_CreatedFrom.TranType, m_CreatedFrom.DueDate, wop.ProcessID, 0, True, PriteNex.modShared.GetDisplayQty(I.ConversionRate, PriteNex.modShared.GetSaveQty(fiLine.ConversionRate, Qty, 1), 1), False, Nothing)
                    I.Dependency.Add(dep)
                    dep.Quantity = PriteNex.modShared.GetDisplayQty(I.ConversionRate, PriteNex.modShared.GetSaveQty(fiLine.ConversionRate, Qty, 1), 1)
                    I.Quantity = I.Quantity + dep.Quantity
                End If
            Next fiLine
        Next wop

        Activate()
    End Sub

    ''' <summary>
    ''' Builds the list from a sales order's lines in the required-amount mode, with no reuse of
    ''' existing orders, then calls Load. A line's open quantity is QtyOrdered minus QtyShipped
    ''' minus DependencyQuantity. Example: 12, 4 and 3 leave 5. The optional Items array holds
    ''' 1-based line positions to keep and is also stored for LoadDepsFromSO.
    ''' </summary>
    Public Function LoadFromSalesOrder(ByRef SO As SalesOrder, ByRef CreateType As NCDataTypes.NC_TranType, Optional ByRef Items As Object = Nothing) As Boolean
        Dim lineItem As OrderLineItem
        Dim iCount As Integer
        Dim IsOK As Boolean
        Dim LoopIndex As Integer
        Dim HighIndex As Integer
        Dim Qty As Double

        m_IsLoaded = False
        m_CreatedFrom = SO
        TranType = CreateType
        ReorderAmount = NCDataTypes.NC_ReorderAmountType.NC_RequiredAmount
        ReorderType = NCDataTypes.NC_ReorderType.NC_Required
        UseExistingOrders = 0
        m_ItemsFilter = ""

        For Each lineItem In SO.LineItems
            iCount = iCount + 1
            Qty = lineItem.QtyOrdered - lineItem.QtyShipped - lineItem.DependencyQuantity

            If Qty > 0 Then
                If Not IsNothing(Items) Then
                    IsOK = False
                    mDepItems = Items
                    HighIndex = UBound(Items)
                    For LoopIndex = 0 To HighIndex
                        If CInt(Items(LoopIndex)) = iCount Then
                            IsOK = True
                        End If
                    Next
                    If IsOK Then m_ItemsFilter = m_ItemsFilter & "," & lineItem.ItemID
                Else
                    m_ItemsFilter = m_ItemsFilter & "," & lineItem.ItemID
                End If
            End If
        Next lineItem

        If m_ItemsFilter <> "" Then
            m_ItemsFilter = Mid(m_ItemsFilter, 2)
        Else
            ' An empty filter raises error 534 before Load is reached.
            PriteNex.modErrorHandler.RaiseError(534, "Req:LoadFromSalesOrder", "The items are either shipped or already have dependencies.")
        End If

        Load()
    End Function

    ''' <summary>
    ''' Adds a dependency for each ship date of each source line that has open quantity and whose
    ''' item is listed. When a position array was stored, only the lines at those 1-based positions
    ''' qualify. iCount, the line's position, is passed to LoadDep together with the ship date.
    ''' Quantities convert from the line's unit into the item's unit, and Quantity grows by each
    ''' dependency.
    ''' </summary>
    Private Sub LoadDepsFromSO()
        Dim dep As Dep
        Dim Line As OrderLineItem
        Dim ship As ItemShipDate
        Dim I As ReqItem
        Dim iCount As Integer
        Dim IsOK As Boolean
        Dim iVal As Integer
        Dim HighIndex As Integer
        Dim Qty As Double

        m_CreatedFrom.Activate()
        For Each Line In m_CreatedFrom.LineItems
            iCount = iCount + 1
            For Each ship In Line.ShipDates
                Qty = ship.QtyOrdered - ship.QtyShipped - ship.Dependency.Quantity
                If Items.Exists(Line.ItemID) And Qty > 0 Then
                    IsOK = False
                    If IsArray(mDepItems) Then
                        HighIndex = UBound(mDepItems)
                        For iVal = 0 To HighIndex
                            If CInt(mDepItems(iVal)) = iCount Then IsOK = True
                        Next
                    Else
                        IsOK = True
                    End If

                    If IsOK Then
                        I = Items.Items(CStr(Line.ItemID))
                        dep = Nothing
                        dep = PriteNex.modShared.LoadDep(True, 0, 0, 0, System.DateTime.Today, 1, Line.ItemID, m_CreatedFrom.DocNo, m_CreatedFrom.TranType, ship.ShipDate, iCount, 0, True, PriteNex.modShared.GetDisplayQty(I.ConversionRate, PriteNex.modShared.GetSaveQty(Line.ConversionRate, Qty, 1), 1), False, Nothing)
                        I.Dependency.Add(dep)
                        dep.Quantity = PriteNex.modShared.GetDisplayQty(I.ConversionRate, PriteNex.modShared.GetSaveQty(Line.ConversionRate, Qty, 1), 1)
                        I.Quantity = I.Quantity + dep.Quantity
                    End If
                End If
            Next ship
        Next Line

        Activate()
    End Sub

    ''' <summary>
    ''' A UseVendor of 0 leaves vendors alone. Any other value replaces the vendor on every item,
    ''' including those already Done.
    ''' </summary>
    Public Function ChangeUsedVendor() As Boolean
        Dim I As ReqItem

        If m_UseVendor = 0 Then
            Exit Function
        End If

        For Each I In Items
            I.VendorID = m_UseVendor
        Next I

    End Function

    Public Property IgnoreCost() As Boolean
        Get
            IgnoreCost = m_IgnoreCost
        End Get
        Set(ByVal Value As Boolean)
            m_IgnoreCost = Value
        End Set
    End Property

    ''' <summary>
    ''' Comma-separated item IDs that Load passes to the analysis procedure when the list comes from
    ''' a source document. LoadFromWorkOrder and LoadFromSalesOrder overwrite it.
    ''' </summary>
    Public WriteOnly Property ItemFilters() As String
        Set(ByVal Value As String)
            m_ItemsFilter = Value
        End Set
    End Property

    ''' <summary>
    ''' Gives the work order's last process the source sales line's WOLoc. When the
    ''' WOLocIsSOShipFrom preference is on, every process gets it. Orders not created from a sales
    ''' order are left unchanged.
    ''' </summary>
    Private Sub SetLastLoc(ByRef WO As WorkOrder, ByRef D As Dep)
        Dim iCount As Int16
        Dim iTotal As Int16
        Dim SO As OrderLineItem
        Dim woP As WOProcess

        If FromTranType() <> NCDataTypes.NC_TranType.NC_TranType_SalesOrder Then Exit Sub
        iTotal = WO.Processes.Count
        For Each woP In WO.Processes
            iCount = iCount + 1
            If iCount = iTotal Or CBool(mobjPrefs("WOLocIsSOShipFrom", False)) Then
                SO = m_CreatedFrom.LineItems(D.LineNo)
                If SO.WOLoc <> woP.LocationID Then woP.LocationID = SO.WOLoc
            End If
        Next

        woP = Nothing
        SO = Nothing
    End Sub

    ''' <summary>
    ''' Nonzero means reuse open orders. Load, ProcessPurchaseOrders and ProcessWorkOrders test it
    ''' as a Boolean, and both source loaders reset it to 0.
    ''' </summary>
    Public Property UseExistingOrders() As Short
        Get
            UseExistingOrders = m_UseExistingOrders
        End Get
        Set(ByVal Value As Short)
            m_UseExistingOrders = Value
        End Set
    End Property

    ''' <summary>
    ''' Vendor applied to every item by ChangeUsedVendor. 0 means keep each item's own vendor.
    ''' </summary>
    Public Property UseVendor() As Integer
        Get
            UseVendor = m_UseVendor
        End Get
        Set(ByVal Value As Integer)
            m_UseVendor = Value
        End Set
    End Property

    Public Property VendorFilter() As Object
        Get
            VendorFilter = m_VendorFilter
        End Get
        Set(ByVal Value As Object)
            m_VendorFilter = Value
        End Set
    End Property

End Class
