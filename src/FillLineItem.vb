Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

<Serializable(), ProgId("FillLineItem_NET.FillLineItem")> _
Public Class FillLineItem
    Inherits LineItem
    Private Const MODNAME As String = "FillLineItem"
    ''' <summary>
    ''' Source-order link for this line. A DocNo of 0 means the line fills no order, which makes
    ''' BackOrder and OpenQuantity return 0, ShowOrderRef return "N/A", and makes
    ''' CheckDenyShippedGreatedThanOrdered and the return price check skip their work.
    ''' </summary>
    Private m_Dep As DependencyInfo 'Dependency Info
    Private m_HasChanged As Boolean
    ''' <summary>
    ''' Source bins. They are always created, and they are the bins FillBins returns unless the
    ''' shared document's ToActive flag is set.
    ''' </summary>
    Private m_Locs As FillBins
    ''' <summary>
    ''' Destination bins, created only when the document is a transfer at construction. Code that
    ''' touches m_BinTo outside transfer paths checks it for Nothing first.
    ''' </summary>
    Private m_BinTo As FillBins
    Private m_Index As Integer
    ''' <summary>
    ''' m_QtyOrdered, m_QtyShipOrig and m_QtyPrevShipped, together with the live Quantity, give the
    ''' open amount: ordered + originally shipped on this line − current quantity − shipped earlier.
    ''' </summary>
    Private m_QtyOrdered As Double
    Private m_Quantity As Double 'Quanity shipped
    Private m_QtyShipOrig As Double 'Original qty
    Private m_QtyPrevShipped As Double 'Previously Shipped
    Private m_QuantityPer As Double
    ''' <summary>
    ''' Starts at -1 (VB True) in Class_Initialize_Renamed, so a new line counts as costed until
    ''' told otherwise.
    ''' </summary>
    Private m_IsCosted As Short
    Private mParent As FillLineItems
    ''' <summary>
    ''' Custom field values for this line, read and written through App.CustomFields against the
    ''' table that CustomFieldTable picks.
    ''' </summary>
    Private colCF As Collection
    ''' <summary>
    ''' Dependency records for this line. HasDeps reports True when this collection has any entries,
    ''' even if mHasDeps was never set.
    ''' </summary>
    Private mDEP As Deps
    Private m_QBTxnLineID As String
    Dim mSalesTaxCode As SalesTaxCode
    Private mHasDeps As Boolean
    Private m_PrevLineNo As Integer
    Private m_OriginalItemID As Integer
    Private m_Class As Integer
    ''' <summary>
    ''' Shared document captured once at construction. IsCosted, FillBins, Quantity and several
    ''' other members fetch a fresh one from App.Sessions instead.
    ''' </summary>
    Dim objShare As Object
    Private mIsOneTime As Boolean
    Private m_IsTaxable As Boolean
    Private m_StyleMatrixID As Long
    Private m_Comment As String
    Dim m_Ticket As String

    ''' <summary>
    ''' Session key. It is copied from the parent collection in New and used to find the shared
    ''' document and to build item and availability objects.
    ''' </summary>
    Property TicketField() As String
        Get
            Return m_Ticket
        End Get
        Set(ByVal Value As String)
            m_Ticket = Value
        End Set
    End Property

    Property StandardPrice() As Double
        Get
            Return m_Item.StandardPrice
        End Get
        Set(ByVal Value As Double)
            m_Item.StandardPrice = Value
        End Set
    End Property

    ''' <summary>
    ''' Unrounded extended price, current Quantity times PriceSave. When bins exist, Quantity is the
    ''' bin total.
    ''' </summary>
    ReadOnly Property TotalPrice() As Double
        Get
            Return Me.Quantity * PriceSave()
        End Get
    End Property

    ''' <summary>
    ''' Ordered amount rounded to the company's price decimals. It reads Parent.objprefs, so it
    ''' needs a Parent. For example, 3 × 1.23456 with 2 decimals gives 3.70.
    ''' </summary>
    Public ReadOnly Property TotalOrderedPrice() As Double
        Get
            Return Math.Round(QtyOrdered * PriceSave, GetDecimalPrice(Me.Parent.objprefs))
        End Get
    End Property

    ''' <summary>
    ''' Same product as TotalOrderedPrice without rounding, for internal totals.
    ''' </summary>
    Friend ReadOnly Property TotalOrderedPriceSave() As Double
        Get
            Return QtyOrdered * PriceSave()
        End Get
    End Property

    '''<summary>The Standard Cost of the Item</summary>
    '''
    ''' <returns>
    ''' The Standard Cost of the Item
    ''' </returns>
    ''' 
    Property StandardCost() As Double
        Get
            Return m_Item.StandardCost
        End Get
        Set(ByVal Value As Double)
            m_Item.StandardCost = Value
        End Set
    End Property

    '''<summary>Comment to show on screen through Attachable Comment article</summary>
    Property Comment() As String
        Get
            Return m_Comment
        End Get
        Set(ByVal Value As String)
            ' The changed flag is passed as True whatever the load state, unlike most other
            ' setters here.
            m_Comment = ChangeVal(True, m_Comment, Value, m_HasChanged)
        End Set
    End Property

    Property StyleMatrixID() As Long
        Get
            Return m_StyleMatrixID
        End Get
        Set(ByVal Value As Long)
            m_StyleMatrixID = Value
        End Set
    End Property

    Property IsOneTime() As Boolean
        Get
            Return mIsOneTime
        End Get
        Set(ByVal Value As Boolean)
            mIsOneTime = Value
        End Set
    End Property

    Property Class_Renamed() As Integer
        Get
            Return m_Class
        End Get
        Set(ByVal Value As Integer)
            ' When the document is loaded, a read-only line raises error 527 before anything
            ' changes. During load the value is stored without marking the line changed. IsCosted
            ' follows the same pattern.
            If objShare.IsLoaded Then
                If FillLineIsReadOnly(objShare, Me) Then
                    RaiseError(527, "FillLineItem:Class")
                End If
                m_Class = ChangeVal(True, m_Class, Value, m_HasChanged)
            Else
                m_Class = Value
            End If
        End Set
    End Property

    Friend Property PrevLineNo() As Integer
        Get
            Return m_PrevLineNo
        End Get
        Set(ByVal Value As Integer)
            m_PrevLineNo = Value
        End Set
    End Property

    Property HasDeps() As Boolean
        Get
            ' True either when set explicitly or when the Dependency collection has at least one
            ' entry.
            Return (mHasDeps Or (mDEP.Count > 0))
        End Get
        Set(ByVal Value As Boolean)
            mHasDeps = Value
        End Set
    End Property

    Property IsTaxable() As Boolean
        Get
            Return m_IsTaxable
        End Get
        Set(ByVal Value As Boolean)
            m_IsTaxable = Value
        End Set
    End Property

    ReadOnly Property SalesTaxCodeName() As String
        Get
            Return mSalesTaxCode.Name
        End Get
    End Property

    Public Property SalesTaxCode() As Integer
        Get
            Return mSalesTaxCode.ID
        End Get
        Set(ByVal Value As Integer)
            ' Only a loaded document with a different ID triggers the tax logic. The taxable flag
            ' is then re-read from the code object after its ID changes, and the line is marked
            ' changed.
            If objShare.IsLoaded Then
                If Not Value = mSalesTaxCode.ID Then
                    mSalesTaxCode.ID = ChangeVal(objShare.IsLoaded, mSalesTaxCode.ID, Value, m_HasChanged)
                    IsTaxable = mSalesTaxCode.IsTaxable
                    m_HasChanged = True
                End If
            Else
                mSalesTaxCode.ID = Value
            End If
        End Set
    End Property

    Friend Property SalesTaxCodeObject() As SalesTaxCode
        Get
            Return mSalesTaxCode
        End Get
        Set(ByVal value As SalesTaxCode)
            mSalesTaxCode = value
        End Set
    End Property

    Friend Property QBTxnLineID() As String
        Get
            Return m_QBTxnLineID
        End Get
        Set(ByVal Value As String)
            m_QBTxnLineID = Value
        End Set
    End Property

    ReadOnly Property Accounts() As DefaultAccounts
        Get
            Return m_Item.DftAccounts
        End Get
    End Property

    Property Dependency() As Deps
        Get
            Return mDEP
        End Get
        Set(ByVal Value As Deps)
            mDEP = Value
        End Set
    End Property

    Property IsCosted() As Short
        Get
            Return m_IsCosted
        End Get
        Set(ByVal Value As Short)
            ' Uses a freshly looked-up shared document rather than the field captured at
            ' construction.
            Dim objShare As Object = App.Sessions.Item(m_Ticket).ObjShare
            If objShare.IsLoaded Then
                If FillLineIsReadOnly(objShare, Me) Then
                    RaiseError(527, "FillLineItem:IsCosted")
                End If
                m_IsCosted = ChangeVal(True, m_IsCosted, Value, m_HasChanged)
            Else
                m_IsCosted = Value
            End If
        End Set
    End Property

    Property Parent() As FillLineItems
        Get
            Return mParent
        End Get
        Set(ByVal Value As FillLineItems)
            mParent = Value
            ' Re-parents the source bins to this line whenever the collection parent changes.
            ' Destination bins are left as they are.
            m_Locs.Parent = Me
        End Set
    End Property

    ReadOnly Property NewOnHand() As Double
        Get
            ' Only adjustments report a projected on-hand figure. For other types the property
            ' exits and returns the Double default of 0.
            If objShare.TranType <> NC_TranType.NC_TranType_Adjustment Then Exit Property
            ' Adds this line's net change to the known on-hand quantity at the document's
            ' location. For example, 10 on hand with original quantity 2 and current quantity 5
            ' gives 10 + (5 − 2) = 13. Without a known figure, only the net change, 3, is
            ' returned.
            If objAvItems.Contains(ItemID) Then
                If objAvItems.Item(ItemID).Locations.Contains(objShare.Location) Then
                    Return objAvItems.Item(ItemID).Locations.Location(objShare.Location).Qty + (Quantity - OriginalQty)
                Else
                    Return Quantity - OriginalQty
                End If
            Else
                Return Quantity - OriginalQty
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same value as Index.
    ''' </summary>
    ReadOnly Property LineNumber() As Integer
        Get
            Return m_Index
        End Get
    End Property

    Property NameNumber() As String
        Get
            Return m_Item.NameNumber
        End Get
        Set(ByVal Value As String)
            m_Item.NameNumber = Value
        End Set
    End Property

    Friend Property OriginalQty() As Double
        Get
            Return m_QtyShipOrig
        End Get
        Set(ByVal Value As Double)
            m_QtyShipOrig = Value
        End Set
    End Property

    Property ShippedPrev() As Double
        Get
            Return m_QtyPrevShipped
        End Get
        Set(ByVal Value As Double)
            m_QtyPrevShipped = Value
        End Set
    End Property

    Property Index() As Integer
        Get
            Return m_Index
        End Get
        Set(ByVal Value As Integer)
            m_Index = Value
        End Set
    End Property

    Property IsSerialized() As Boolean
        Get
            Return m_Item.HasLotSer
        End Get
        Set(ByVal Value As Boolean)
            m_Item.HasLotSer = Value
        End Set
    End Property

    Friend Property OriginalItemID() As Integer
        Get
            Return m_OriginalItemID
        End Get
        Set(ByVal Value As Integer)
            m_OriginalItemID = Value
        End Set
    End Property

    Property FillBins() As FillBins
        Get
            ' A transfer edits either side through this one property. ToActive on the shared
            ' document decides whether the destination or the source bins are returned.
            Dim objShare As Object = App.Sessions.Item(m_Ticket).ObjShare
            If objShare.ToActive Then Return m_BinTo
            Return m_Locs
        End Get
        Set(ByVal Value As FillBins)
            Dim objShare As Object = App.Sessions.Item(m_Ticket).ObjShare
            If objShare.ToActive Then
                m_BinTo = Value
            Else
                m_Locs = Value
            End If
            ' Reads back through the getter, so the collection just stored is the one re-parented.
            Me.FillBins.Parent = Me
        End Set
    End Property

    Property ItemID() As Integer
        Get
            Return m_Item.ItemID
        End Get
        Set(ByVal Value As Integer)
            Dim exchRate As Double
            Dim Loc As Integer
            Dim Cust As Integer
            Dim vend As Integer

            ' The item setter does a full item reload only for a loaded document. While loading it
            ' just records the ID and re-parents the bins.
            Dim lSession As SessionObjects = App.Sessions.Item(m_Ticket)
            Dim lObjShare As Object = lSession.objShare
            Dim lPrefs As CompanyPreference
            Dim lCustomFields As CustomFields
            ' Work order lines take preferences and custom field definitions from the shared
            ' document. All other lines use the application-wide ones.
            If Me.ParentType = "WorkOrder" Then
                lPrefs = lObjShare.objprefs
                lCustomFields = lObjShare.objflds
            Else
                lPrefs = App.CompanyPrefs
                lCustomFields = App.CustomFields
            End If

            Dim _IsComp As Boolean
            Dim objItem As New NCItem(m_Ticket, lPrefs, lCustomFields)
            _IsComp = Me.IsComp(Me.ParentType)
            ' Lines under "OrderLineAddList" take the same short path as a document that is still
            ' loading.
            If lObjShare.IsLoaded And Not Me.ParentType = "OrderLineAddList" Then

                ' Chooses the trading partner passed to GetItemInfo1. Customer document types use
                ' the customer. Other types, unless FillLineTranTypeException excludes them, use
                ' the vendor only when the line has no Parent.
                If IsCustomerTranType(lObjShare.TranType) Then
                    Cust = lObjShare.Customer
                Else
                    If Not FillLineTranTypeException(lObjShare.TranType) Then
                        If Parent Is Nothing Then ' we do not need the vendor going back for allocating batch lots
                            Cust = lObjShare.Vendor
                        End If
                    End If
                End If
                ' Only bills and credit memos load item data at the document's exchange rate.
                ' Every other type uses 1.
                If lObjShare.TranType = NC_TranType.NC_TranType_Bill Or lObjShare.TranType = NC_TranType.NC_TranType_CreditMemo Then
                    exchRate = lObjShare.FX.ExchangeRate
                Else
                    exchRate = 1
                End If

                ' Location priority: a transfer's source location, then the work order process's
                ' LocationID, then the grandparent's Location, and last the shared document's
                ' location.
                If lObjShare.TranType = NC_TranType.NC_TranType_Transfer Then
                    Loc = lObjShare.LocationFrom
                Else
                    If Me.ParentType = "WOProcess" Then
                        Loc = Me.Parent.Parent.LocationID
                    Else
                        If Not IsNothing(Parent) AndAlso Not IsNothing(Parent.Parent) Then
                            Loc = Parent.Parent.Location
                        Else
                            Loc = lObjShare.location
                        End If
                    End If

                End If

                ' Nothing below runs when the same item is assigned again, so existing bins and
                ' prices survive.
                If Not m_Item.ItemID = Value Then
                    ' For excepted document types the whole line is replaced through the
                    ' document's LineItems, deleting the old item and adding the new one, and the
                    ' setter exits. This is skipped when bAddingLine is set and the line has no
                    ' item yet.
                    If FillLineTranTypeException(lObjShare.TranType) Then
                        If Not (bAddingLine And ItemID = 0) Then
                            lObjShare.LineItems.DeleteLine(m_Item.ItemID) 'delete line so we do not get invoices with two identical items
                            lObjShare.LineItems.AddLine(Value)
                            m_HasChanged = True
                            Exit Property
                        End If
                    Else
                        'delete line so we do not get invoices with two identical items but with two same item lines
                        Me.FillBins.DeleteAll()
                    End If
                    If IsNothing(Loc) And Not lObjShare.location Is Nothing Then
                        Loc = lObjShare.location
                    End If
                    ' Reloads all item data for the new ID, then copies taxable status and custom
                    ' field values from the fresh item onto this line.
                    m_Item = objItem.GetItemInfo1(Value, lObjShare.TranType, Cust, vend, False, Loc, _IsComp, exchRate, False, , , Me.AliasPartNoID)
                    Me.IsTaxable = m_Item.IsTaxable
                    lCustomFields.CopyCustomFields(objItem.CustomFieldTable, objItem, Me.CustomFieldTable, Me)
                    ' Customer documents take the item's class. The ShipClass block below can
                    ' still fill a zero class from the shipment.
                    If IsCustomerTranType(lObjShare.TranType) Then
                        Class_Renamed = m_Item.ClassId
                    End If
                    ' With sales tax enabled on shipments and returns, the tax code is cleared and
                    ' then set to the item's code. SetTaxCode, given the customer, then decides
                    ' the final taxable flag.
                    If (CBool(lPrefs.GetValue("EnableSalesTax", False)) And ((lObjShare.TranType = NC_TranType.NC_TranType_CustReturn) Or (lObjShare.TranType = NC_TranType.NC_TranType_Shipping))) Then
                        Dim lCustomer As Customer = lObjShare.CustomerObject
                        Me.SalesTaxCodeObject.ID = 0
                        Me.SalesTaxCodeObject.ID = Me.m_Item.SalesTaxCodeID
                        Me.IsTaxable = Me.SalesTaxCodeObject.IsTaxable
                        Me.IsTaxable = SetTaxCode(Me.SalesTaxCodeObject, lCustomer, Me.IsTaxable, lPrefs)
                    End If
                    ' With the ShipClass preference on, a line that still has no class takes the
                    ' shipping document's class.
                    If CBool(lPrefs.GetValue("ShipClass", False)) And ((lObjShare.TranType = NC_TranType.NC_TranType_CustReturn) Or (lObjShare.TranType = NC_TranType.NC_TranType_Shipping)) Then
                        Dim lShipDoc As ShipDoc = lObjShare
                        If Class_Renamed = 0 Then Class_Renamed = lShipDoc.Class_Renamed
                        lShipDoc = Nothing
                    End If
                    m_HasChanged = True
                    ' Counted items restart with exactly one empty default bin. For transfers, the
                    ' destination side restarts with the item's default bin at the destination
                    ' location.
                    m_Locs.DefaultBin = m_Item.DefaultBin
                    If IsItemCounted(m_Item.ItemType_Renamed) Then
                        m_Locs.Parent = Me
                        m_Locs.DeleteAll()
                        m_Locs.Add(m_Locs.DefaultBin)
                        If lObjShare.TranType = NC_TranType.NC_TranType_Transfer Then
                            m_BinTo.Parent = Me
                            m_BinTo.DefaultBin = GetDefaultBin(m_Item.ItemID, lObjShare.LocationTo)
                            m_BinTo.DeleteAll()
                            m_BinTo.Add(m_BinTo.DefaultBin)
                        End If
                    End If
                End If
            Else
                m_Item.ItemID = Value
                m_Locs.Parent = Me
                If lObjShare.TranType = NC_TranType.NC_TranType_Transfer Then
                    m_BinTo.Parent = Me
                End If
            End If

            objItem = Nothing

        End Set
    End Property

    Property Description() As String
        Get
            Return m_Item.Desc
        End Get
        Set(ByVal Value As String)
            Dim objShare As Object = App.Sessions.Item(m_Ticket).ObjShare
            ' The new text is stored only when CheckFieldLen accepts it against a 4000-character
            ' limit.
            If CheckFieldLen("Description", Value, 4000, "Description_Let") Then
                m_Item.Desc = ChangeVal(objShare.IsLoaded, m_Item.Desc, Value, m_HasChanged)
            End If
        End Set
    End Property

    Property Price() As Double
        Get
            ' Rounded to the company's price decimals from Parent.objprefs, so a Parent must be
            ' set before this is read.
            Return Math.Round(m_Item.Price, GetDecimalPrice(Parent.objprefs))
        End Get
        Set(ByVal Value As Double)
            Dim bFailed As Boolean
            Dim db As New SQLHelper
            Dim decprice As Double
            Dim objShare As Object = App.Sessions.Item(m_Ticket).ObjShare
            ' Credit memos and customer returns linked to an order may not raise the price above
            ' what the original order line recorded. The check runs only on a loaded document and
            ' only when the value differs.
            If (objShare.TranType = NC_TranType.NC_TranType_CreditMemo Or objShare.TranType = NC_TranType.NC_TranType_CustReturn) And objShare.IsLoaded And (OrderRef.DocNo <> 0) And (Not Value = m_Item.Price) Then
                Dim SQL As String
                Dim field As String
                If objShare.TranType = NC_TranType.NC_TranType_CustReturn Then
                    ' Returns compare against shipment line price times conversion rate. Credit
                    ' memos compare against bill line cost times conversion rate. Both match on
                    ' order number, order type, line number and item.
                    SQL = " SELECT  SDIPrice * SDIConversionRate AS OldPrice " & _
                            " From tblShipDocItem " & _
                            " Where SDISOILSOID = " & OrderRef.DocNo & _
                            " And SDISOILSOTranTypeID = " & CStr(OrderRef.TranType) & _
                            " And SDISOILDisplayOrder =" & OrderRef.LineNo & _
                            " And SDISOILItemID =" & ItemID
                    field = "price"
                Else
                    SQL = " SELECT  BItemCostPer * BItemConversionRate AS OldPrice " & _
                            " From tblBillItem " & _
                            " Where BItemPOID = " & OrderRef.DocNo & _
                            " And BItemPOTranID = " & CStr(OrderRef.TranType) & _
                            " And BItemPOSeqNo =" & OrderRef.LineNo & _
                            " And BitemItemID =" & ItemID
                    field = "cost"
                End If
                Dim ds As DataSet = db.GetDataSet(SQL)
                If ds.Tables.Count > 0 And ds.Tables(0).Rows.Count > 0 Then
                    ' The stored price is rounded to 5 decimals before comparing. For example, an
                    ' old price of 10.123456 becomes 10.12346, so setting 11 raises error 527 and
                    ' setting 10.12 passes.
                    decprice = Math.Round(ds.Tables(0).Rows.Item(0)(0), 5)
                    If Value > decprice Then
                        bFailed = True
                    End If
                End If
                If bFailed Then
                    RaiseError(527, "FillLineItem:Price_Let", "Return " & field & " cannot exceed " & FormatCurrency(decprice, 5) & ".")
                End If
            End If
            ' The helper connection is closed whether or not the lookup ran, before the price is
            ' stored.
            db.CloseConnection()
            m_Item.Price = ChangeVal(objShare.IsLoaded, m_Item.Price, Value, m_HasChanged)
        End Set
    End Property

    Property ConversionRate() As Double
        Get
            Return m_Item.ConvRate
        End Get
        Set(ByVal Value As Double)
            m_Item.ConvRate = Value
        End Set
    End Property

    Property UOM() As Integer
        Get
            Return m_Item.UOMID
        End Get
        Set(ByVal Value As Integer)
            Dim objShare As Object = App.Sessions.Item(m_Ticket).ObjShare
            m_Item.UOMID = ChangeVal(objShare.IsLoaded, m_Item.UOMID, Value, m_HasChanged)
        End Set
    End Property

    Property ItemType() As NC_ItemType
        Get
            Return m_Item.ItemType_Renamed
        End Get
        Set(ByVal Value As NC_ItemType)
            m_Item.ItemType_Renamed = Value
        End Set
    End Property

    Friend Property HasChanged() As Boolean
        Get
            ' Reports a change in the line, its dependencies, the currently active bins or the
            ' destination bins. Otherwise it falls through to the Boolean default of False.
            If m_HasChanged Or Dependency.HasChanged Then Return True
            If FillBins.HasChanged Then Return True
            If Not m_BinTo Is Nothing Then
                If m_BinTo.HasChanged Then Return True
            End If
        End Get
        Set(ByVal Value As Boolean)
            ' Setting the flag clears or sets it on the line, dependencies, active bins and
            ' destination bins together, so a save can reset everything with one assignment.
            m_HasChanged = Value
            FillBins.HasChanged = Value
            mDEP.HasChanged = Value
            If Not m_BinTo Is Nothing Then
                m_BinTo.HasChanged = Value
            End If
        End Set
    End Property

    Property Cost() As Double
        Get
            Return m_Item.Cost
        End Get
        Set(ByVal Value As Double)
            Dim objShare As Object = App.Sessions.Item(m_Ticket).ObjShare
            ' Setting an equal cost does nothing. On a loaded document, an adjustment with
            ' negative quantity refuses any cost change, and a read-only line raises error 527.
            If m_Item.Cost <> Value Then
                If objShare.IsLoaded Then
                    If objShare.TranType = NC_TranType.NC_TranType_Adjustment And Quantity < 0 Then
                        RaiseError(527, "FillLineItem:Cost_Let", "You can only modify the cost if the quantity is positive.")
                    Else
                        If FillLineIsReadOnly(objShare, Me) And objShare.IsLoaded Then
                            RaiseError(527, "FillLineItem:Cost_Let")
                        End If
                    End If
                End If
                If objShare.IsLoaded Then m_HasChanged = True
                m_Item.Cost = Value
            End If
        End Set
    End Property

    Property QtyOrdered() As Double
        Get
            Return m_QtyOrdered
        End Get
        Set(ByVal Value As Double)
            If Not (Value = QtyOrdered) Then
                Dim objShare As Object = App.Sessions.Item(m_Ticket).ObjShare
                Dim _IsComp As Boolean = IsComp(ParentType)
                ' In a work order, ordered quantity drives the per-unit usage: QuantityPer = line
                ' ordered / document ordered. For example, 20 ordered against a document quantity
                ' of 4 gives 5. A document quantity of 0 leaves QuantityPer unchanged.
                m_QtyOrdered = ChangeVal(objShare.IsLoaded, m_QtyOrdered, Value, m_HasChanged)
                If objShare.IsLoaded And ParentType = "WorkOrder" Then
                    If objShare.QtyOrdered <> 0 Then
                        QuantityPer = m_QtyOrdered / objShare.QtyOrdered
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sets ordered quantity without the work order QuantityPer recalculation.
    ''' </summary>
    Public WriteOnly Property FrQtyOrdered() As Double
        Set(ByVal Value As Double)
            Dim objShare As Object = App.Sessions.Item(m_Ticket).ObjShare
            m_QtyOrdered = ChangeVal(objShare.IsLoaded, m_QtyOrdered, Value, m_HasChanged)
        End Set
    End Property

    ''' <summary>
    ''' Sets the stored quantity directly and always flags the change. It bypasses bin updates and
    ''' every check in the Quantity setter.
    ''' </summary>
    Public WriteOnly Property FrQuantity() As Double
        Set(ByVal Value As Double)
            m_Quantity = ChangeVal(True, m_Quantity, Value, m_HasChanged)
        End Set
    End Property

    Property Quantity() As Double
        Get
            ' When the active side has bins, the line quantity is their total, and m_Quantity is
            ' ignored. For example, bins holding 3 and 2 give 5.
            If FillBins.Count > 0 Then
                Dim t As Double
                Dim Bin As FillBin
                Dim LoopIndex As Integer

                For LoopIndex = 1 To FillBins.Count
                    Bin = FillBins(LoopIndex)
                    t = t + Bin.Quantity
                Next
                Return t

            Else
                Return m_Quantity
            End If
        End Get
        Set(ByVal Value As Double)


            ' Assigning the current total is a no-op, so none of the checks below fire.
            If Value = Me.Quantity Then
                Exit Property
            End If


            'add check so else block does not try to run
            'this code when allocating head items

            Dim isWorkorder As Boolean
            ' Reading Parent.Parent can fail when Parent is Nothing, so errors are suppressed
            ' around this probe only.
            On Error Resume Next
            isWorkorder = IsReference(Parent.Parent)
            On Error GoTo 0

            Dim objShare As Object = App.Sessions.Item(m_Ticket).ObjShare
            If objShare.IsLoaded Then
                ' Checks run in this order: more than one bin needs lot or serial entry (error
                ' 544), negative quantities are allowed only on adjustments (error 531), and
                ' read-only lines raise error 527. CheckDenyShippedGreatedThanOrdered then raises
                ' if the quantity exceeds the open amount and otherwise returns True.
                If Me.FillBins.Count > 1 Then
                    RaiseError(544, "FillLineItem:Quantity_Let") 'Lot/Serial #s need to be added before you can change the quantity.
                ElseIf Value < 0 And objShare.TranType <> NC_TranType.NC_TranType_Adjustment Then
                    RaiseError(531, "FillLineItem:Quantity_Let") 'Cannot modify the quantity.
                ElseIf FillLineIsReadOnly(objShare, Me) And Not Value = Me.Quantity Then
                    RaiseError(527, "FillLineItem:Quantity_Let")
                ElseIf CheckDenyShippedGreatedThanOrdered(Value) Then
                    ' For counted items the whole quantity goes into the first bin, adding the
                    ' default bin if there is none. That way the Quantity getter, which sums bins,
                    ' returns the new value.
                    If IsItemCounted(ItemType) Then
                        If FillBins.Count = 0 Then
                            With Me.FillBins
                                Dim DefaultBin As Integer = Me.FillBins.DefaultBin
                                .Add(DefaultBin)
                                .DefaultBin = DefaultBin
                            End With
                        End If
                        FillBins.FinBinsCol(1).Quantity = Value

                        ' On shipments, preference flags recompute package count and total weight
                        ' from all document lines after this line changes.
                        If CBool(Parent.Parent.objPrefs.GetValue("CountPckgOnShip", True)) And objShare.TranType = NC_TranType.NC_TranType_Shipping Then
                            objShare.Packages = objShare.LineItems.TotalQuantity
                        End If
                        If CBool(Parent.Parent.objPrefs.GetValue("TotalWeight", False)) And objShare.TranType = NC_TranType.NC_TranType_Shipping Then
                            objShare.Weight = objShare.LineItems.TotalWeight
                        End If
                        If (objShare.TranType = NC_TranType.NC_TranType_Shipping) Or (objShare.TranType = NC_TranType.NC_TranType_CustReturn) Then
                            ' Shipments and returns with no source order, for items with volume
                            ' pricing, re-price from sp_GetPrice. Quantity here already reads the
                            ' new bin total, and the result is converted to the line's unit with
                            ' ConversionRate.
                            If OrderRef.DocNo = 0 And SOItemInfo.HasVolumePrice Then
                                Dim db As New SQLHelper
                                Dim ds As DataSet
                                ds = db.GetDataSet("exec sp_GetPrice " & ItemID & "," & FixFX(Quantity, NCDataTypes.NC_FX.NC_ConvertToUS) & "," & objShare.Customer & "," & objShare.FX.ID & "," & FixFX(objShare.FX.ExchangeRate, NCDataTypes.NC_FX.NC_ConvertToUS))
                                Me.Price = GetDisplayAmount(ConversionRate, ds.Tables(0).Rows(0)("Price"))
                                db.CloseConnection()
                                ds = Nothing
                            End If
                        End If
                        m_HasChanged = True
                    Else
                        Dim parentTypeName As String
                        On Error Resume Next
                        ' TypeName is taken with errors suppressed because mParent.Parent may be
                        ' missing.
                        parentTypeName = TypeName(mParent.Parent)
                        Err.Clear()
                        On Error GoTo 0
                        ' In a work order process, an item that has assigned employee time refuses
                        ' manual quantity changes with error 600.
                        If parentTypeName = "WOProcess" Then
                            If mParent.Parent.AssignedTime.Times.Count > 0 Then
                                Dim item As AssignProcessTime
                                For Each item In mParent.Parent.AssignedTime.Times
                                    If item.CostingItemID = ItemID Then
                                        RaiseError(600, "FillLineItem:Quantity_Let") 'Qty Maint not available for tracked employee. quantites by process items need to be entered in the labor suspend and resume statements located in the employee manager.
                                    End If
                                Next
                            End If
                        End If

                        ' Non-counted items keep their quantity in m_Quantity, because they have
                        ' no bins.
                        m_Quantity = ChangeVal(True, m_Quantity, Value, m_HasChanged)
                    End If
                End If
            Else
                ' While the document loads, the quantity is stored without checks or change
                ' tracking.
                m_Quantity = Value
            End If
        End Set
    End Property

    ReadOnly Property BackOrder() As Double
        Get
            ' With no source order there is no backorder. Otherwise, for example, ordered 10,
            ' originally shipped 0, current 4 and previously shipped 3 give 10 + 0 − 4 − 3 = 3. A
            ' result of 0 or less is reported as 0.
            If m_Dep.DocNo = 0 Then
                Return 0
            Else
                BackOrder = m_QtyOrdered + m_QtyShipOrig - Quantity - m_QtyPrevShipped
                If BackOrder <= 0 Then
                    BackOrder = 0
                End If
            End If
        End Get
    End Property

    Property OrderRef() As DependencyInfo
        Get
            Return m_Dep
        End Get
        Set(ByVal dep As DependencyInfo)
            m_Dep = dep
        End Set
    End Property

    Property SOItemInfo() As ItemInfo
        Get
            Return m_Item
        End Get
        Set(ByVal Value As ItemInfo)
            m_Item = Value
        End Set
    End Property

    Friend WriteOnly Property BOMCompID() As Integer
        Set(ByVal Value As Integer)
            m_Item.BOMCompID = Value
        End Set
    End Property

    ReadOnly Property HasLots() As Boolean
        Get
            Return FillBins.ContainsLots()
        End Get
    End Property

    ReadOnly Property OpenQuantity(Optional ByVal IgnoreClrd As Boolean = False) As Double
        Get
            ' Unlike BackOrder, the result is not clamped and can be negative. A cleared
            ' dependency reports 0 unless IgnoreClrd is True.
            If m_Dep.DocNo = 0 Or (m_Dep.IsClrd And Not IgnoreClrd) Then
                Return 0
            End If
            Return m_QtyOrdered + m_QtyShipOrig - Quantity - m_QtyPrevShipped
        End Get
    End Property

    Property QuantityPer() As Double
        Get
            Return m_QuantityPer
        End Get
        Set(ByVal Value As Double)
            m_QuantityPer = Value
        End Set
    End Property

    ReadOnly Property CustomFieldTable() As String
        Get
            Dim objShare As Object = App.Sessions.Item(m_Ticket).ObjShare
            ' Maps the document type to the table holding its line custom fields. Bills and credit
            ' memos share one table, as do shipments and returns, and work orders share with
            ' disassemblies. Unknown types give "".
            Select Case objShare.TranType

                Case NC_TranType.NC_TranType_Bill
                    Return "tblBillItem"

                Case NC_TranType.NC_TranType_CreditMemo
                    Return "tblBillItem"

                Case NC_TranType.NC_TranType_Shipping, NC_TranType.NC_TranType_CustReturn
                    Return "tblShipDocItem"

                Case NC_TranType.NC_TranType_Adjustment
                    Return "tblAdjItem"

                Case NC_TranType.NC_TranType_WO, NC_TranType.NC_TranType_Disassembly
                    Return "tblWOComponent"

                Case NC_TranType.NC_TranType_Transfer
                    Return "tblTransferItem"
                Case Else
                    Return ""
            End Select
        End Get
    End Property

    Property CustomField(ByVal FieldName As String) As Object
        Get
            ' Values come from this line's colCF collection, scoped to the table that
            ' CustomFieldTable chooses.
            Return App.CustomFields.GetValue(colCF, FieldName, CustomFieldTable)
        End Get
        Set(ByVal Value As Object)
            Dim objShare As Object = App.Sessions.Item(m_Ticket).ObjShare
            ' A read-only line on a loaded document rejects custom field edits. The line is marked
            ' changed only when SetValue reports success.
            If FillLineIsReadOnly(objShare, Me) And objShare.IsLoaded Then
                RaiseError(527, "FillLineItem:CustomField_Let")
            End If
            Dim ret As Boolean
            ret = App.CustomFields.SetValue(colCF, FieldName, CustomFieldTable, Value)
            If ret Then m_HasChanged = True
        End Set
    End Property

    ReadOnly Property SingleDepTran() As DependencyInfo
        Get
            ' Builds the result from the first dependency record only.
            SingleDepTran.TranType = Dependency.Coltn.Item(1).TranType
            SingleDepTran.DocNo = Dependency.Coltn.Item(1).DocNo
        End Get
    End Property

    ''' <summary>
    ''' Only a "WOProcess" parent type counts as a component. When no type is passed, the line's own
    ''' ParentType is used.
    ''' </summary>
    ReadOnly Property IsComp(Optional ByVal sType As Object = "") As Boolean
        Get
            Dim Type_Renamed As String
            If sType = "" Then
                Type_Renamed = Me.ParentType
            Else
                Type_Renamed = sType
            End If
            If Type_Renamed = "WOProcess" Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Friend ReadOnly Property ParentType() As String
        Get
            ' Errors are suppressed, so a missing parent or grandparent falls through to the next
            ' check. The grandparent's type name wins over the parent's, and "" means neither is
            ' set.
            On Error Resume Next
            If IsReference(Parent.Parent) Then Return TypeName(Parent.Parent)
            If IsReference(Parent) Then Return TypeName(Parent)
            Return ""
        End Get
    End Property

    ReadOnly Property IsCounted() As Boolean
        Get
            Return IsItemCounted(Me.ItemType)
        End Get
    End Property

    Property IsCleared() As Boolean


    Private Sub Class_Initialize_Renamed()
        ' Needs m_Ticket to be set already, because it reads the session's shared document, whose
        ' transfer type decides whether destination bins exist. ConvRate starts at 1 so quantity
        ' conversions are identity until an item is loaded.
        m_Locs = New FillBins
        objShare = App.Sessions.Item(m_Ticket).ObjShare
        If objShare.TranType = NC_TranType.NC_TranType_Transfer Then
            m_BinTo = New FillBins
            m_BinTo.Parent = Me
        End If
        mDEP = New Deps
        colCF = New Collection
        m_Item.ConvRate = 1
        m_Item.IsCosted = True
        mDEP.Parent = Me
        m_Locs.Parent = Me
        m_IsCosted = -1
        mSalesTaxCode = New SalesTaxCode
    End Sub

    Friend Sub New(ByRef parentItems As FillLineItems)
        ' The ticket is copied from the parent collection before initialization, which depends on
        ' it.
        mParent = parentItems
        m_Ticket = mParent.TicketField
        Call Class_Initialize_Renamed()
    End Sub

    ''' <summary>
    ''' Stores ordered quantity without change tracking and without the work order QuantityPer
    ''' update.
    ''' </summary>
    Public Sub ResetQtyOrdered(ByRef Value As Double)
        'make sure we don't calculate qty per again when we set qty ordered
        m_QtyOrdered = Value
    End Sub

    ''' <summary>
    ''' Stores the quantity and flags the change, but skips bin handling and all validation of the
    ''' Quantity setter.
    ''' </summary>
    Public Sub SetQtyWithoutVerify(ByRef Value As Double)
        m_Quantity = ChangeVal(True, m_Quantity, Value, m_HasChanged)
    End Sub

    Public Function ShowOrderRef() As String
        ' Gives a display label for the source order. Purchase orders return the bare number, and
        ' unknown types or no order give "N/A".
        If m_Dep.DocNo = 0 Then
            Return "N/A"
        ElseIf m_Dep.TranType = NC_TranType.NC_TranType_RMA Then
            Return "RMA-" & m_Dep.DocNo
        ElseIf m_Dep.TranType = NC_TranType.NC_TranType_SalesOrder Then
            Return "SO-" & m_Dep.DocNo
        ElseIf m_Dep.TranType = NC_TranType.NC_TranType_PO Then
            Return m_Dep.DocNo
        Else
            Return "N/A"
        End If
    End Function

    ''' <summary>
    ''' Drops bins that hold no quantity and no lots. A counted item never ends up with zero bins,
    ''' because the default bin is added back.
    ''' </summary>
    Public Sub RemoveUnusedBins()
        Dim Bin As FillBin
        For Each Bin In FillBins
            If Bin.Quantity = 0 And Bin.Lots.Count = 0 Then
                FillBins.Delete(Bin.BinID)
            End If
        Next
        If FillBins.Count = 0 And IsItemCounted(Me.ItemType) Then
            With Me.FillBins
                Dim DefaultBin As Integer = Me.FillBins.DefaultBin
                .Add(DefaultBin)
                .DefaultBin = DefaultBin
            End With
        End If
    End Sub

    ''' <summary>
    ''' Returns quantities from removed bins and lots to the availability figures. Each original
    ''' quantity is converted with GetSaveQty and added with the sign flipped by LineFactor. For
    ''' example, with LineFactor -1, a deleted bin that originally held 4 adds 4 back.
    ''' </summary>
    Public Sub AddDeletedBins(ByRef AL As AvailableLocation, ByRef LineFactor As Short)
        Dim ALBin As AvailableBin

        Dim ALLot As AvailableLot
        Dim Bin As FillBin
        Dim Lot As Lot
        Dim bin_index As Integer
        Dim lot_index As Integer
        Dim iLotToDeleteCount As Integer
        Dim iBinToDelete As Integer
        For iBinToDelete = 1 To Me.FillBins.DeletedItems.Count
            Bin = Me.FillBins.DeletedItems(iBinToDelete)
            If Not AL.Bins.Contains(Bin.BinID) Then
                ALBin = AL.Bins.AddBin(Bin.BinID)
            Else
                ALBin = AL.Bins.Bin(Bin.BinID)
            End If

            ' A deleted bin with lots is returned lot by lot. A bin without lots is returned as a
            ' single bin quantity.
            If Bin.Lots.Count > 0 Then
                For iLotToDeleteCount = 1 To Bin.Lots.Count
                    Lot = Bin.Lots(iLotToDeleteCount)
                    If Not ALBin.Lots.Contains(Lot.ItemLot.LotSer) Then
                        ALLot = ALBin.Lots.AddLot(Lot.ItemLot.LotSer)
                    Else
                        ALLot = ALBin.Lots.Lot(Lot.ItemLot.LotSer)
                    End If
                    ALLot.Qty = ALLot.Qty + (-1 * LineFactor * GetSaveQty(ConversionRate, Lot.OriginalQty))
                Next
            Else
                ALBin.Qty = ALBin.Qty + (-1 * LineFactor * GetSaveQty(ConversionRate, Bin.OriginalQty))
            End If
        Next
        ' Lots removed from bins that still exist are returned too, so they are not lost from
        ' availability.
        For iBinToDelete = 1 To Me.FillBins.Count
            Bin = Me.FillBins.Item(iBinToDelete)
            If Not AL.Bins.Contains(Bin.BinID) Then
                ALBin = AL.Bins.AddBin(Bin.BinID)
            Else
                ALBin = AL.Bins.Bin(Bin.BinID)
            End If
            For iLotToDeleteCount = 1 To Bin.Lots.DeletedItems.Count
                Lot = Bin.Lots.DeletedItems(iLotToDeleteCount)
                If Not ALBin.Lots.Contains(Lot.ItemLot.LotSer) Then
                    ALLot = ALBin.Lots.AddLot(Lot.ItemLot.LotSer)
                Else
                    ALLot = ALBin.Lots.Lot(Lot.ItemLot.LotSer)
                End If
                ALLot.Qty = ALLot.Qty + (-1 * LineFactor * GetSaveQty(ConversionRate, Lot.OriginalQty))
            Next iLotToDeleteCount
        Next iBinToDelete

        ALBin = Nothing
        ALLot = Nothing
        Bin = Nothing
        Lot = Nothing
    End Sub

    ''' <summary>
    ''' Returns "" when quantities fit, or a message with one line per problem. Each bin's or lot's
    ''' change, LineFactor × saved (current − original), is merged into AL, which the caller owns
    ''' and which accumulates across lines.
    ''' </summary>
    Friend Function VerifyQuantity(ByRef AL As AvailableLocation, ByRef Loc_Renamed As Location, Optional ByRef LineFactor As Short = 1, Optional ByRef CheckWhat As NCDataTypes.NC_CheckQtyType = NC_CheckQtyType.NC_SumBinLot, Optional ByRef CheckLocOrBinIsAvailable As Boolean = True, Optional ByRef CheckHasChanged As Boolean = True) As String
        Dim ALBin As AvailableBin
        Dim Bin As FillBin
        Dim ALLot As AvailableLot
        Dim Lot As Lot
        Dim Str As String = ""
        Dim BinsChecked As New Collection
        Dim QtyInLot As Double
        Str = ""
        BinsChecked = New Collection

        ' When only changed lines are checked and nothing moved, the check is skipped and "" is
        ' returned.
        If CheckHasChanged Then
            If QtyHasChanged() = False Then
                VerifyQuantity = ""
                Exit Function 'there are no changes, no need to verify
            End If
        End If


        'Remove Any bins deleted after the last LotForm.Unload call
        Call AddDeletedBins(AL, LineFactor)

        Dim bin_index As Integer
        Dim lot_index As Integer
        For bin_index = 1 To Me.FillBins.Count
            Bin = Me.FillBins.Item(bin_index)
            ' A bin first seen here takes its availability flag from the location's bin list.
            If Not AL.Bins.Contains(Bin.BinID) Then
                ALBin = AL.Bins.AddBin(Bin.BinID)
                ALBin.IsAvailable = Loc_Renamed.Bins.BinByID(Bin.BinID).IsAvailable
            Else
                ALBin = AL.Bins.Bin(Bin.BinID)
            End If

            If Bin.Lots.Count > 0 Then
                'get the lots up top so we don't get duplicates
                Dim light_lot_index As Integer
                For light_lot_index = 1 To Bin.Lots.Count
                    Lot = Bin.Lots.Lot(light_lot_index)
                    If Not ALBin.Lots.Contains(Lot.ItemLot.LotSer) Then
                        ALLot = ALBin.Lots.AddLot(Lot.ItemLot.LotSer)
                    Else
                        ALLot = ALBin.Lots.Lot(Lot.ItemLot.LotSer)
                    End If
                    ' The lot's change is computed in save units. Increases under CheckHasChanged
                    ' and lots now at zero are applied without checks. Otherwise an unavailable
                    ' bin is reported once through BinsChecked, a shortfall is reported, or the
                    ' change is applied.
                    QtyInLot = LineFactor * GetSaveQty(ConversionRate, Lot.Quantity - Lot.OriginalQty)
                    If QtyInLot >= 0 And CheckHasChanged Then
                        ALLot.Qty = ALLot.Qty + QtyInLot ' negative qty can not be added to inventory 
                    ElseIf Lot.Quantity = 0 Then
                        ALLot.Qty = ALLot.Qty + QtyInLot
                    ElseIf Not ALBin.IsAvailable And CheckLocOrBinIsAvailable Then
                        If Not BinsChecked.Contains(Bin.BinID.ToString) Then
                            If Not ALBin.IsAvailable Then
                                Str = Str & "Bin: " & Loc_Renamed.Bins.BinByID(Bin.BinID).Name & " is marked as not available." & vbNewLine
                            Else
                                Str = Str & "Bin: " & Loc_Renamed.Bins.BinByID(Bin.BinID).Name & " does not have quantity." & vbNewLine
                            End If
                            BinsChecked.Add(CStr(Bin.BinID), CStr(Bin.BinID))
                        End If
                    ElseIf ALLot.Qty + QtyInLot < 0 Then 'Changes
                        ' For example, with 5 available in the lot, LineFactor -1 and a lot that
                        ' went from 0 to 8, the change is -8, 5 − 8 < 0, and a message reports the
                        ' lot's quantity.
                        Str = Str & "The quantity of " & NameNumber & " lot/serial # " & ALLot.LotNum & IIf(CheckWhat = NC_CheckQtyType.NC_AvailableToShip, " available to ship", "") & " in bin# " & Loc_Renamed.Bins.BinByID(Bin.BinID).Name & " is " & GetDisplayQty(ConversionRate, ALLot.Qty) - (LineFactor * Lot.OriginalQty) & vbNewLine
                    Else
                        ALLot.Qty = ALLot.Qty + QtyInLot
                    End If
                Next
            Else
                ' Bins without lots follow the same rules on the bin quantity. The message also
                ' gives the location total from AL.Qty.
                QtyInLot = LineFactor * GetSaveQty(ConversionRate, Bin.Quantity - Bin.OriginalQty)
                If QtyInLot >= 0 And CheckHasChanged Then
                    ALBin.Qty = ALBin.Qty + QtyInLot
                ElseIf Bin.Quantity = 0 Then
                    ALBin.Qty = ALBin.Qty + QtyInLot
                ElseIf Not Loc_Renamed.Bins.BinByID(Bin.BinID).IsAvailable And CheckLocOrBinIsAvailable Then
                    If Not BinsChecked.Contains(Bin.BinID.ToString) Then
                        If Not ALBin.IsAvailable Then
                            Str = Str & "Bin: " & Loc_Renamed.Bins.BinByID(Bin.BinID).Name & " is marked as not available." & vbNewLine
                        Else
                            Str = Str & "Bin: " & Loc_Renamed.Bins.BinByID(Bin.BinID).Name & " does not have quantity." & vbNewLine
                        End If
                        BinsChecked.Add(CStr(Bin.BinID), CStr(Bin.BinID))
                    End If
                ElseIf ALBin.Qty + QtyInLot < 0 Then 'Changes
                    Str = Str & "The quantity of " & NameNumber & IIf(CheckWhat = NC_CheckQtyType.NC_AvailableToShip, " available to ship", "") & " in bin# " & Loc_Renamed.Bins.BinByID(Bin.BinID).Name & " is " & GetDisplayQty(ConversionRate, ALBin.Qty) - (LineFactor * Bin.OriginalQty) & " and " & GetDisplayQty(ConversionRate, AL.Qty) - (LineFactor * Bin.OriginalQty) & " total in location " & Loc_Renamed.Name & "." & vbNewLine
                Else
                    ALBin.Qty = ALBin.Qty + QtyInLot
                End If
            End If
        Next

        VerifyQuantity = Str

        ALBin = Nothing
        ALLot = Nothing
        Bin = Nothing
        Lot = Nothing
    End Function

    ''' <summary>
    ''' Returns True as soon as the line total, any lot, or any bin without lots differs from its
    ''' original quantity. Otherwise it falls through to False.
    ''' </summary>
    Friend Function QtyHasChanged() As Boolean
        Dim Bin As FillBin
        Dim Lot As Lot
        Dim bin_index As Integer
        Dim lot_index As Integer
        If Not Me.OriginalQty = Me.Quantity Then QtyHasChanged = True : Exit Function
        For bin_index = 1 To Me.FillBins.Count
            Bin = Me.FillBins.Item(bin_index)
            If Bin.Lots.Count > 0 Then
                Dim light_lot_index As Integer
                For light_lot_index = 1 To Bin.Lots.Count
                    Lot = Bin.Lots.Lot(light_lot_index)
                    If Not Lot.OriginalQty = Lot.Quantity Then
                        QtyHasChanged = True
                        Exit Function
                    End If
                Next
            Else
                If Not Bin.Quantity = Bin.OriginalQty Then QtyHasChanged = True : Exit Function
            End If
        Next
        Bin = Nothing
        Lot = Nothing
    End Function

    ''' <summary>
    ''' Fills this line from available stock. It returns True when the whole needed quantity was
    ''' placed. AIS is shared and updated, so lines allocated later see what this one took.
    ''' </summary>
    Public Function Allocate(ByRef AIS As AvailableItems, ByRef Loc_Renamed As PriteNex.Location, Optional ByRef LineFactor As Short = 1, Optional ByRef CheckWhat As NCDataTypes.NC_CheckQtyType = NC_CheckQtyType.NC_SumBinLot, Optional ByRef CheckLocOrBinIsAvailable As Boolean = True, Optional ByRef UseAlternateQty As Boolean = False, Optional ByRef AlternateQty As Double = 0, Optional ByRef LotNo As String = "") As Boolean 'True/False if Quantities are correctly allocated
        Dim AI As AvailableItem = Nothing
        Dim AL As AvailableLocation = Nothing
        Dim ALBin As AvailableBin = Nothing
        Dim ALLot As AvailableLot = Nothing
        Dim Bin As FillBin = Nothing
        Dim QtyToAllocate, QtyToShip As Double
        Dim Lot As Lot = Nothing
        Dim lObjShare As Object
        Dim tran_type As NCDataTypes.NC_TranType
        Dim AvailLotQty As Double
        Dim AvailBinQty As Double
        Dim IsCounted As Boolean
        Dim ForceByItem As Boolean
        Dim DepBin As AvailableBin = Nothing
        ' Need: for work orders, ordered minus current quantity; for other documents,
        ' OpenQuantity; or the caller's AlternateQty. A need of 0 succeeds at once.
        If UseAlternateQty = False Then
            If TypeName(Me.objShare) = "WorkOrder" Then
                QtyToAllocate = QtyOrdered - Quantity
            Else
                QtyToAllocate = OpenQuantity
            End If
        Else
            QtyToAllocate = AlternateQty
        End If
        If QtyToAllocate = 0 Then Allocate = True : Exit Function 'Nothing to allocate


        IsCounted = IsItemCounted(Me.ItemType)
        ' Counted items allocate into bins and lots. Non-counted items just add to Quantity in the
        ' Else branch.
        If IsCounted Then
            If Not AIS.Contains(ItemID) Then
                AI = AIS.AddItem(ItemID)
            Else
                AI = AIS.Item(ItemID)
            End If
            If Not AI.Locations.Contains(Loc_Renamed.ID) Then
                AL = AI.Locations.AddLocation(Loc_Renamed.ID)
            Else
                AL = AI.Locations.Location(Loc_Renamed.ID)
            End If
            ' Before allocating, deleted bins are credited back and this line's current holdings
            ' are merged in, so stock the line already has is counted.
            Call AddDeletedBins(AL, LineFactor)
            For Each Bin In Me.FillBins
                If Not AL.Bins.Contains(Bin.BinID) Then
                    ALBin = AL.Bins.AddBin(Bin.BinID)
                    ALBin.IsAvailable = Loc_Renamed.Bins.BinByID(Bin.BinID).IsAvailable
                Else
                    ALBin = AL.Bins.Bin(Bin.BinID)
                End If

                If Bin.Lots.Count > 0 Then
                    For Each Lot In Bin.Lots
                        If Not ALBin.Lots.Contains(Lot.ItemLot.LotSer) Then
                            ALLot = ALBin.Lots.AddLot(Lot.ItemLot.LotSer)
                        Else
                            ALLot = ALBin.Lots.Lot(Lot.ItemLot.LotSer)
                        End If
                        'Find Out How much to allocate

                        ALLot.Qty = ALLot.Qty + (LineFactor * GetSaveQty(ConversionRate, (Lot.Quantity - Lot.OriginalQty)))
                    Next
                Else
                    ALBin.Qty = ALBin.Qty + (LineFactor * GetSaveQty(ConversionRate, (Bin.Quantity - Bin.OriginalQty)))
                End If
            Next

            lObjShare = App.Sessions.Item(m_Ticket).ObjShare
            tran_type = lObjShare.TranType
            ' Forced allocation applies to work order components and shipments when the
            ' ForceAllocation preference is on. It limits each bin and lot to what the line's
            ' dependencies allow.
            ForceByItem = ((tran_type = NC_TranType.NC_TranType_WO And IsComp) Or tran_type = NC_TranType.NC_TranType_Shipping) And CBool(Parent.Parent.objPrefs.GetValue("ForceAllocation", False))
            If ForceByItem Then
                DepBin = Me.GetDepQty(AIS, False)
            End If
            ' The need is capped at the location's total availability. For example, needing 10
            ' with 6 available at the location plans only 6, which leaves Allocate False.
            If AL.Qty < GetSaveQty(ConversionRate, QtyToAllocate) Then
                QtyToAllocate = GetDisplayQty(ConversionRate, AL.Qty)
            End If

            For Each ALBin In AL.Bins
                If QtyToAllocate > 0 Then
                    ' Only bins with positive stock are used, and, when availability is checked,
                    ' only bins marked available. Bins are taken in the order they appear in AL.
                    If ALBin.Qty > 0 And (Not CheckLocOrBinIsAvailable Or (CheckLocOrBinIsAvailable And ALBin.IsAvailable)) Then
                        If Me.FillBins.Exists(ALBin.BinID) Then
                            Bin = Me.FillBins.Item(ALBin.BinID)
                        Else
                            Bin = Me.FillBins.Add(ALBin.BinID)
                        End If
                        If ALBin.Lots.Count > 0 Then
                            For Each ALLot In ALBin.Lots
                                ' An empty LotNo allows any lot. Otherwise only that lot number is
                                ' drawn.
                                If LotNo = "" Or (LotNo <> "" And ALLot.LotNum = LotNo) Then
                                    If ALLot.Qty > 0 Then
                                        If Bin.Lots.Exists(ALLot.LotNum) Then
                                            Lot = Bin.Lots.Lot(ALLot.LotNum)
                                        Else
                                            Lot = Bin.Lots.AddLot(ALLot.LotNum, ALLot.Descrip, ALLot.Expiry)
                                        End If
                                        AvailLotQty = GetDisplayQty(ConversionRate, ALLot.Qty)
                                        If ForceByItem Then
                                            'to load up available
                                            AvailLotQty = ValidateDep(DepBin, AvailLotQty, LineFactor * (Lot.Quantity - Lot.OriginalQty), HasDeps, ALLot.LotNum)
                                        End If
                                        ' Under forced allocation, a lot the dependencies give no
                                        ' room for, and that holds nothing on this line, is
                                        ' removed instead of left empty.
                                        If AvailLotQty = 0 And ForceByItem And Lot.Quantity = 0 Then 'prevent adding lot numbers when there is no dependency for the lot number
                                            Bin.Lots.Remove(Lot.ItemLot.LotSer)
                                        ElseIf AvailLotQty >= QtyToAllocate Then
                                            Lot.Quantity = Lot.Quantity + QtyToAllocate
                                            ALLot.Qty = ALLot.Qty - GetSaveQty(ConversionRate, QtyToAllocate)
                                            QtyToAllocate = 0
                                        Else
                                            Lot.Quantity = Lot.Quantity + AvailLotQty
                                            ALLot.Qty = ALLot.Qty - GetSaveQty(ConversionRate, AvailLotQty)
                                            QtyToAllocate = QtyToAllocate - AvailLotQty
                                        End If
                                    End If
                                End If
                                If QtyToAllocate <= 0 Then
                                    Exit For
                                End If
                            Next
                        Else
                            AvailBinQty = GetDisplayQty(ConversionRate, ALBin.Qty)
                            If ForceByItem Then
                                AvailBinQty = ValidateDep(DepBin, AvailBinQty, LineFactor * (Bin.Quantity - Bin.OriginalQty), HasDeps, "")
                            End If
                            If AvailBinQty >= QtyToAllocate Then
                                Bin.Quantity = Bin.Quantity + QtyToAllocate
                                ALBin.Qty = ALBin.Qty - GetSaveQty(ConversionRate, QtyToAllocate)
                                QtyToAllocate = 0
                            Else
                                Bin.Quantity = Bin.Quantity + AvailBinQty
                                ALBin.Qty = ALBin.Qty - GetSaveQty(ConversionRate, AvailBinQty)
                                ' Availability is not allowed to go below zero after a partial
                                ' take.
                                If ALBin.Qty < 0 Then ALBin.Qty = 0
                                'here I know that AvailBinQty is less than what is need so
                                'so ALBin.Qty is identical to AvailBinQty, though it is calculated differently
                                QtyToAllocate = QtyToAllocate - AvailBinQty
                            End If

                            ' With forced allocation and a remaining need, a second pass reloads
                            ' dependency figures with ForceByItem True and treats the line as
                            ' having no dependencies. That lets any room left in the bin be used.
                            If ForceByItem And QtyToAllocate > 0 Then
                                AvailBinQty = GetDisplayQty(ConversionRate, ALBin.Qty)
                                DepBin = GetDepQty(AIS, True)
                                AvailBinQty = ValidateDep(DepBin, AvailBinQty, LineFactor * (Bin.Quantity - Bin.OriginalQty), False, "")
                                If AvailBinQty > QtyToAllocate Then
                                    Bin.Quantity = Bin.Quantity + QtyToAllocate
                                    ALBin.Qty = ALBin.Qty - GetSaveQty(ConversionRate, QtyToAllocate)
                                    QtyToAllocate = 0
                                Else
                                    Bin.Quantity = Bin.Quantity + AvailBinQty
                                    ALBin.Qty = 0
                                    QtyToAllocate = QtyToAllocate - AvailBinQty
                                End If
                            End If
                        End If
                    End If
                End If

            Next
            ' Success means the remaining need reached zero or less.
            Allocate = (QtyToAllocate <= 0)
        Else
            lObjShare = App.Sessions.Item(m_Ticket).ObjShare
            tran_type = lObjShare.TranType
            ' Non-counted items are forced only when dependencies exist. Room is then the
            ' dependency quantity less what the line holds. For example, room 7 and need 5 add 5;
            ' room 4 and need 5 add 4 and return False; room 0 adds nothing and returns False.
            ForceByItem = ((tran_type = NC_TranType.NC_TranType_WO And IsComp) Or tran_type = NC_TranType.NC_TranType_Shipping) And CBool(Parent.Parent.objPrefs.GetValue("ForceAllocation", False)) And HasDeps
            If ForceByItem Then
                AvailBinQty = GetDepNonInv()
                If AvailBinQty > QtyToAllocate Then
                    Quantity = Quantity + QtyToAllocate
                    Allocate = True
                ElseIf AvailBinQty > 0 Then
                    Quantity = Quantity + AvailBinQty
                    Allocate = (AvailBinQty = QtyToAllocate)
                End If
            Else
                Quantity = Quantity + QtyToAllocate
                Allocate = True
            End If
        End If

        AI = Nothing
        AL = Nothing
        ALBin = Nothing
        ALLot = Nothing
        Bin = Nothing
        Lot = Nothing
        DepBin = Nothing
    End Function

    ''' <summary>
    ''' What the dependencies still allow a line without bins: their quantity in the line's units less
    ''' what the line already holds.
    ''' </summary>
    Private Function GetDepNonInv() As Double
        ' For example, dependencies of 10 in the line's units and a current quantity of 3 leave 7.
        Return GetDisplayQty(ConversionRate, Dependency.Quantity) - Quantity
    End Function

    ''' <summary>
    ''' Components are looked up by the shared work order (type, number, due date) and the parent
    ''' process. Other lines are looked up by their source order, with its line number in the
    ''' process slot. The last argument is True when forced, or else when the line has no
    ''' dependencies.
    ''' </summary>
    Private Function GetDepQty(ByRef AIS As AvailableItems, Optional ByRef ForceByItem As Boolean = False) As AvailableBin
        Dim isComponent As Boolean = IsComp()
        Dim TranType As NCDataTypes.NC_TranType
        Dim DocNo As Integer
        Dim ProcessID As Short
        Dim DueDate As DateTime
        Dim lObjShare As Object
        If isComponent Then
            lObjShare = App.Sessions.Item(m_Ticket).ObjShare
            TranType = lObjShare.TranType
            DocNo = lObjShare.DocNo
            ProcessID = Me.Parent.Parent.ProcessID
            DueDate = lObjShare.DueDate
        Else
            TranType = OrderRef.TranType
            DocNo = OrderRef.DocNo
            ProcessID = OrderRef.LineNo
            DueDate = OrderRef.ShipDate
        End If
        If ForceByItem Then
            isComponent = True
        Else
            isComponent = Not HasDeps
        End If
        GetDepQty = AIS.Load_DepQty(DocNo, TranType, ProcessID, DueDate, ItemID, isComponent)
    End Function

    ''' <summary>
    ''' Works out how much of Avail may be used, where q is the dependency's displayed quantity plus
    ''' PrevQty (the line's signed change). With dependencies, q is clamped to between 0 and Avail,
    ''' and for bins also to DepQty. Without dependencies, the room left is Avail − q, or Avail when
    ''' q &lt; 0, or 0 when q ≥ Avail.
    ''' </summary>
    Private Function ValidateDep(ByVal B As AvailableBin, ByVal Avail As Double, ByVal PrevQty As Double, ByVal HasDeps As Boolean, Optional ByVal LotSer As String = "") As Double
        Dim q As Double
        If Not LotSer = "" Then
            If B.Lots.Contains(LotSer) Then
                q = GetDisplayQty(ConversionRate, B.Lots.Lot(LotSer).Qty) + PrevQty
                If HasDeps Then
                    ' For example, bin dependency 3, DepQty 5 and Avail 4 give 3. Without
                    ' dependencies the same numbers give 4 − 3 = 1.
                    If q > Avail Then
                        Return Avail
                    ElseIf q < 0 Then
                        Return 0
                    Else
                        Return q
                    End If
                Else
                    If q < 0 Then
                        Return Avail
                    ElseIf q < Avail Then
                        Return Avail - q
                    Else
                        Return 0
                    End If
                End If
            Else
                ' A lot missing from the dependency bin gives 0 when dependencies exist. Otherwise
                ' q is still 0, so the full Avail is returned.
                If HasDeps Then
                    Return 0
                Else
                    If q < 0 Then
                        Return Avail
                    ElseIf q < Avail Then
                        Return Avail - q
                    Else
                        Return 0
                    End If
                End If
            End If
        Else
            q = GetDisplayQty(ConversionRate, B.Qty) + PrevQty
            If HasDeps Then
                If q > B.DepQty Then q = B.DepQty
                If q > Avail Then
                    Return Avail
                ElseIf q < 0 Then
                    Return 0
                Else
                    Return q
                End If
            Else
                If q < 0 Then
                    Return Avail
                ElseIf q < Avail Then
                    Return Avail - q
                Else
                    Return 0
                End If
            End If
        End If
    End Function

    Property Available() As Double
        Get
            ' Only counted items report availability: stored available + original − current. For
            ' example, 10 + 2 − 5 = 7. Non-counted items get the Double default of 0.
            If IsItemCounted(Me.ItemType) Then Return m_Item.Available + OriginalQty - Quantity
        End Get
        Friend Set(ByVal Value As Double)
            m_Item.Available = Value
        End Set
    End Property

    Friend Function CheckDenyShippedGreatedThanOrdered(ByVal Value As Double) As Boolean
        Dim DocType As String = ""
        Dim Deny As Boolean
        ' The mDontFireShipGreaterThanOrdered flag turns the check off entirely. It only applies
        ' to lines tied to an order, on shipments or bills whose preference denies over-filling.
        If Not mDontFireShipGreaterThanOrdered Then

            If Not OrderRef.DocNo = 0 Then
                If objShare.TranType = NC_TranType.NC_TranType_Shipping Then
                    DocType = "shipped"
                    Deny = CBool(Parent.objprefs.GetValue("DenyMoreThanOrdered", False))
                ElseIf objShare.TranType = NC_TranType.NC_TranType_Bill Then
                    DocType = "received"
                    Deny = CBool(Parent.objprefs.GetValue("DenyReceivingMoreThanOrdered", False))
                Else
                    Deny = False
                End If
                If Deny Then
                    ' The limit is the open quantity, ignoring the cleared state, plus what the
                    ' line holds now. For example, ordered 10, previously shipped 4 and current 2
                    ' give open 4 and a limit of 6, so asking for 7 raises error 527.
                    If Value > Me.OpenQuantity(True) + Quantity Then '(The extra Qty shipped)
                        RaiseError(527, "FillLineItem:Quantity_Let", "Quantity " & DocType & " exceeds open quantity ordered.")
                    End If
                End If
            End If
        End If
        ' The method always returns True. A quantity over the limit is refused by the raised
        ' error, not by the return value.
        Return True
    End Function

    Public Property OrderRefArray() As Object
        Get
            ' Slot order, which the setter reads back the same way: 0 DocNo, 1 IsClrd, 2 ItemID, 3
            ' LineNo, 4 ShipDate, 5 ShiptoID, 6 TranType.
            Dim OrderRef(6)
            OrderRef(0) = m_Dep.DocNo
            OrderRef(1) = m_Dep.IsClrd
            OrderRef(2) = m_Dep.ItemID
            OrderRef(3) = m_Dep.LineNo
            OrderRef(4) = m_Dep.ShipDate
            OrderRef(5) = m_Dep.ShiptoID
            OrderRef(6) = m_Dep.TranType
            Return OrderRef
        End Get
        Set(ByVal value As Object)
            m_Dep.DocNo = value(0)
            m_Dep.IsClrd = value(1)
            m_Dep.ItemID = value(2)
            m_Dep.LineNo = value(3)
            m_Dep.ShipDate = value(4)
            m_Dep.ShiptoID = value(5)
            m_Dep.TranType = value(6)
        End Set
    End Property

    Friend Function CompareFromTo() As Boolean
        Dim LFrom As Double
        Dim LTo As Double
        ' Switches the shared document's ToActive flag to tidy and total each side of a transfer.
        ' The original flag is restored before every raised error and before returning.
        Dim BinToActive As Boolean = objShare.ToActive
        objShare.ToActive = False
        RemoveUnusedBins()
        LFrom = Quantity
        objShare.ToActive = True
        RemoveUnusedBins()
        LTo = Quantity
        ' Both sides empty is an error. If one side is empty, it is filled from the other. Equal
        ' totals with lots also need matching lots, and unequal non-zero totals raise error 551.
        If LTo = 0 And LFrom = 0 Then
            objShare.ToActive = BinToActive
            RaiseError(551, "FillLineItem:CompareFromTo", Me.NameNumber & " has a quantity of zero.")
        ElseIf LTo = 0 Then
            Call MakeToFromEqual()
        ElseIf LFrom = 0 Then
            Call MakeToFromEqual(False)
        ElseIf LTo = LFrom Then 'Items Need Lot Serials
            If m_Locs.ContainsLots Then
                If Not CompareLots() Then
                    objShare.ToActive = BinToActive
                    RaiseError(551, "FillLineItem:CompareFromTo", "For " & NameNumber & " the 'To' and 'From' Lot/Serial#s or their quantities do not match.")
                End If
            End If
        Else
            objShare.ToActive = BinToActive
            RaiseError(551, "FillLineItem:CompareFromTo", "For " & NameNumber & " the 'To' and 'From' quantities on the Bin or Lot/Serial# screen do not match.")
        End If
        objShare.ToActive = BinToActive
        Return True
    End Function

    Friend Sub MakeToFromEqual(Optional ByVal FromIsMaster As Boolean = True)
        Dim BinTo As FillBin
        Dim BinFrom As FillBin
        Dim Bin As FillBin
        Dim Bins As FillBins
        Dim TempBins As FillBins
        Dim Lot As Lot
        Dim ToLot As Lot
        ' The master side's contents are copied into the first bin of the other side, or into its
        ' default bin if it has none. ToActive is switched to the target side and is not restored
        ' here.
        If FromIsMaster Then
            Bins = m_Locs
            TempBins = m_BinTo
            objShare.ToActive = True
        Else
            Bins = m_BinTo
            TempBins = m_Locs
            objShare.ToActive = False
        End If
        If TempBins.Count = 0 Then
            BinTo = TempBins.Add(TempBins.DefaultBin)
        Else
            BinTo = TempBins.colItems(1)
        End If
        ' Lots merge by lot or serial number. For example, master lots A:2 in one bin and A:3 in
        ' another add A:5 to the target bin. Without lots, the bin quantities add up, so 3 and 4
        ' add 7.
        If Bins.ContainsLots Then
            For Each Bin In Bins
                For Each Lot In Bin.Lots
                    If BinTo.Lots.Exists(Lot.ItemLot.LotSer) Then
                        BinTo.Lots.Lot(Lot.ItemLot.LotSer).Quantity = BinTo.Lots.Lot(Lot.ItemLot.LotSer).Quantity + Lot.Quantity
                    Else
                        BinTo.Lots.AddLot(Lot.ItemLot.LotSer, Lot.Comment, Lot.ItemLot.Expiry, Lot.Quantity, Lot.PartOf)
                    End If
                Next
            Next
        Else
            For Each Bin In Bins
                BinTo.Quantity = Bin.Quantity + BinTo.Quantity
            Next
        End If
    End Sub

    Friend Function CompareLots() As Boolean
        Dim Bins As FillBins
        Dim Bin As FillBin
        Dim BinTo As FillBins
        Dim BinFrom As FillBins
        Dim CurLots As Lots
        Dim OtherLots As Lots
        Dim Lots_From As New Lots
        Dim Lots_To As New Lots
        Dim Lot As Lot
        Dim Lot_To As Lot
        Dim Lot_From As Lot
        Dim index As String
        Dim Ind As Integer
        BinFrom = New FillBins
        BinTo = New FillBins
        BinFrom.Parent = Me
        BinTo.Parent = Me
        ' Each side's lots are first summed across bins by lot or serial number into temporary
        ' collections. Lot A with 2 and 3 in two source bins becomes A:5.
        For Ind = 0 To 1
            'Me is the parent
            If Ind = 0 Then
                Bins = m_Locs
                CurLots = Lots_From
            Else
                Bins = m_BinTo
                CurLots = Lots_To
            End If
            For Each Bin In Bins
                CurLots.Parent = Bin
                For Each Lot In Bin.Lots
                    If CurLots.Exists(Lot.ItemLot.LotSer) Then
                        Lot_To = CurLots.Lot(Lot.ItemLot.LotSer)
                        Lot_To.Quantity = Lot_To.Quantity + Lot.Quantity
                    Else
                        Lot_To = CurLots.AddLot(Lot.ItemLot.LotSer, , , Lot.Quantity, , , , , , , False)
                    End If

                Next
            Next
        Next
        ' Lot numbers with equal totals on both sides are removed from both. Anything left over is
        ' a mismatch, so the result is True only when both collections end empty.
        For Ind = 0 To 1
            If Ind = 0 Then
                CurLots = Lots_From
                OtherLots = Lots_To
            Else
                CurLots = Lots_To
                OtherLots = Lots_From
            End If
            For Each Lot In CurLots
                index = Lot.ItemLot.LotSer
                If OtherLots.Exists(index) Then
                    Lot_To = OtherLots.Lot(index)
                    If Lot_To.Quantity = Lot.Quantity Then
                        OtherLots.Remove(index)
                        CurLots.Remove(index)
                    End If
                End If
            Next
        Next Ind
        Return (Lots_To.Count = 0 And Lots_From.Count = 0)
    End Function

    Public Function GetAvailable() As AvailableItem
        Dim AB As AvailableBin
        Dim AIs As AvailableItems
        Dim AL As AvailableLocation
        Dim ALLot As AvailableLot
        Dim AI As AvailableItem
        Dim PutToMin As Boolean
        Dim bin As FillBin
        Dim forWoMaint As Boolean
        Dim CheckWhat As NCDataTypes.NC_CheckQtyType
        Dim TranSensitiveDate As DateTime
        Dim iLineFactor As Integer
        Dim locationID As Long
        Dim fillLot As Lot
        ' Builds a fresh availability snapshot for this item at the active location. It then adds
        ' this line's own changes back, and returns Nothing when the item does not load.
        AIs = New AvailableItems(m_Ticket, Parent.objflds, Parent.objprefs)
        AI = Nothing
        On Error Resume Next
        forWoMaint = Not IsNothing(Parent.Parent)
        On Error GoTo 0
        ' Raises error 521 when the document type does not support availability checks.
        If Not IsCheckAvailableTranType(-1, objShare, forWoMaint) Then
            RaiseError(521, "FillLineItem:GetAvailable")
        End If
        iLineFactor = LineFactor(objShare, forWoMaint)
        ' Work order lines check available-to-sell, using the CheckAvailableOnWOPick preference.
        ' Adjustments check owned stock as of the adjustment date. Transfers check on-hand stock,
        ' and all others check available-to-ship.
        If forWoMaint Then
            PutToMin = CBool(Parent.objprefs("CheckAvailableOnWOPick", False))

            locationID = ActiveLocation(objShare, Parent)
            TranSensitiveDate = GetTranSensitiveDate(objShare, Parent.objprefs)

            CheckWhat = NC_CheckQtyType.NC_AvailableToSell
        Else
            locationID = ActiveLocation(objShare)
            If TypeName(objShare) = "Adjustment" Then
                TranSensitiveDate = objShare.AdjDate
                CheckWhat = NC_CheckQtyType.NC_Owned
                PutToMin = False
            Else
                TranSensitiveDate = GetTranSensitiveDate(objShare, Parent.objprefs)
                If TypeName(objShare) = "Transfer" Then
                    CheckWhat = NC_CheckQtyType.NC_OnHand
                    PutToMin = False
                Else
                    CheckWhat = NC_CheckQtyType.NC_AvailableToShip
                    PutToMin = True
                End If
            End If
        End If

        'Put the Item back in to inventory.

        Call AIs.Load_CheckQty(ItemID, locationID, CheckWhat, TranSensitiveDate, True, ConversionRate, , , , PutToMin, OrderRef.TranType = NC_TranType.NC_TranType_SalesOrder)
        ' A line's change (current − original) is added back, scaled by the line factor, so
        ' quantity this line already holds shows as available to it.
        If AIs.Contains(ItemID) Then
            'get the number of item alloted
            AI = AIs.Item(ItemID)
            'get the location of this iteration
            If AI.Locations.Contains(locationID) Then
                AL = AI.Locations.Location(locationID)
            Else
                AL = AI.Locations.AddLocation(locationID)
            End If

            'Remove Any bins deleted after the last LotForm.Unload call
            Call AddDeletedBins(AL, iLineFactor)

            'put back all the lots
            For Each bin In Me.FillBins
                'get the Bin this iteration
                If AL.Bins.Contains(bin.BinID) Then
                    AB = AL.Bins.Bin(bin.BinID)
                Else
                    AB = AL.Bins.AddBin(bin.BinID)
                End If

                If bin.Lots.Count = 0 Then
                    AB.Qty = AB.Qty + iLineFactor * (bin.Quantity - bin.OriginalQty)
                Else
                    For Each fillLot In bin.Lots
                        If AB.Lots.Contains(fillLot.ItemLot.LotSer) Then
                            ALLot = AB.Lots.Lot(fillLot.ItemLot.LotSer)
                        Else
                            ALLot = AB.Lots.AddLot(fillLot.ItemLot.LotSer)
                            ALLot.Descrip = fillLot.ItemLot.Descrip
                            ALLot.Expiry = fillLot.ItemLot.Expiry
                        End If
                        ALLot.Qty = ALLot.Qty + iLineFactor * (fillLot.Quantity - fillLot.OriginalQty)
                    Next 'End of Lot loop
                End If
            Next 'End of the Bin Loop
            ' Lots and bins that end at zero or below are dropped, so the result lists only places
            ' with stock.
            For Each AB In AL.Bins
                For Each ALLot In AB.Lots
                    If ALLot.Qty <= 0 Then AB.Lots.Delete(ALLot.LotNum)
                Next
                If AB.Qty <= 0 Then AL.Bins.Delete(AB.BinID)
            Next
        End If

        GetAvailable = AI


        AI = Nothing
        AIs = Nothing
        AL = Nothing
        AB = Nothing
        ALLot = Nothing
        bin = Nothing
        fillLot = Nothing
    End Function

    Public Property CustomerPartNo() As String
        Get
            Return m_Item.CustomerPartNo
        End Get
        Set(ByVal Value As String)
            m_Item.CustomerPartNo = Value
        End Set
    End Property

    ''' <summary>
    ''' Passed to GetItemInfo1 when the item changes, so set it before ItemID to have it take
    ''' effect.
    ''' </summary>
    Public Property AliasPartNoID() As Long
        Get
            Return m_Item.AliasPartNoID
        End Get
        Set(ByVal Value As Long)
            m_Item.AliasPartNoID = Value
        End Set
    End Property

End Class
