' Represents one line of an order-type document, such as a sales order, quote, purchase order, RFP
' or RMA. The line's quantities are held in a tree of ship dates and ship-to locations, not on the
' line itself. Ordered, shipped, backorder, kit and dependency totals are recomputed on each read
' by walking ShipDates and each ShipToAddr collection, and the quantity setter writes one new
' value back down into that tree. Item data such as price, cost, tax code and vendor ordering
' rules sit in m_Item, and the ItemID setter refreshes them while also resetting ship dates,
' custom fields, BOM configurations and sales tax. Most setters check Parent.Parent.IsLoaded:
' values assigned while the document loads are stored directly, and later edits mark the line as
' changed.
Option Explicit On
Imports System.Data.SqlClient
Imports NCDataTypes


''' <summary>
''' The line keeps its own change flag in m_HasChanged and cascades it to ship dates and BOM
''' configurations. It reaches the document header through Parent.Parent for the transaction type,
''' customer or vendor, currency and load state.
''' </summary>
<System.Serializable(), System.Runtime.InteropServices.ProgId("OrderLineItem_NET.OrderLineItem")> Public Class OrderLineItem
    Inherits LineItem

    Private Const MODNAME As String = "OrderLineItem"

    'local variable(s) to hold property value(s)
    Private m_Comment As String
    Private m_Dep As DependencyInfo
    ''' <summary>
    ''' Cleared flag read by BackOrder, which reports zero while it is True.
    ''' </summary>
    Private m_IsCleared As Boolean
    ''' <summary>
    ''' Holds the last summed ordered quantity and is overwritten on every QtyOrdered read and
    ''' write.
    ''' </summary>
    Private m_QtyOriginal As Double
    ''' <summary>
    ''' Running total rewritten by QtyShipped on every read.
    ''' </summary>
    Private m_QtyShip As Double

    Private mSalesTaxCode As SalesTaxCode
    Private m_HasChanged As Boolean
    Private m_DisplayOrder As Short
    ''' <summary>
    ''' Ship date collection that owns all per-date and per-location quantities; it is created in
    ''' Class_Initialize_Renamed, and the ShipDates setter refuses to replace it with an empty
    ''' collection.
    ''' </summary>
    Private m_Dates As ItemShipDates
    Private m_Index As Integer
    Private m_PrevLineNo As Integer
    ''' <summary>
    ''' Records whether the cleared flag came through IsCleared; while True, BackOrder does not
    ''' reset m_IsCleared after dependency changes.
    ''' </summary>
    Private m_ClrdSetByUser As Boolean
    Private m_KitGroupID As Integer
    Private m_KitID As Integer
    Private m_KitComponentID As Integer
    Private m_KitSelectionID As Integer
    Private m_StyleMatrixID As Integer
    Private m_IsTaxable As Boolean
    Private mParent As OrderLineItems
    ''' <summary>
    ''' Custom field values for this line, always passed to mobjFlds together with CustomFieldTable.
    ''' </summary>
    Private colCF As Collection
    ''' <summary>
    ''' BOM configurations: a new Collection when ItemID loads a configurable BOM item, Nothing when
    ''' it loads any other item.
    ''' </summary>
    Private colBOMConfigs As Collection
    ''' <summary>
    ''' Set by the WOLoc setter when a loaded line receives a different work order location.
    ''' </summary>
    Public WOLocChanged As Boolean

    'Added for workorder required fields. The desktop application expects these
    'Fields to be set automatically based on the record we are working with.
    Private m_WOStatus As NC_Status
    Private m_WOLocation As Long
    Private m_Class As Long

    ''' <summary>
    ''' Session ticket, checked in the constructor and passed on to the ship dates, NCItem and
    ''' WorkOrderEdit.
    ''' </summary>
    Friend TicketField As String
    Private mobjPrefs As CompanyPreference
    Private mobjFlds As CustomFields
    Private objUser As User

    Public Property Class_Renamed() As Long
        Get
            Return Me.m_Class
        End Get
        Set(ByVal Value As Long)
            ' Passes True as the load flag to ChangeVal rather than the header's IsLoaded, unlike
            ' the other tracked setters in this class.
            Me.m_Class = ChangeVal(True, m_Class, Value, m_HasChanged)

        End Set
    End Property

    Public Property WOStatus() As NC_Status
        Get
            Return Me.m_WOStatus
        End Get
        Set(ByVal Value As NC_Status)
            ' A zero status is stored as NC_Status_NA, the same default that
            ' Class_Initialize_Renamed sets.
            If Value = 0.0 Then
                Me.m_WOStatus = NC_Status.NC_Status_NA
            Else
                Me.m_WOStatus = Value
            End If
        End Set
    End Property
    Public Property KitQuantity() As Integer
        Get
            ' Sums KitQty over every ship-to location of every ship date; for example, two dates
            ' with locations of 2 and 3 kits give 5.
            Dim sdate As ItemShipDate
            Dim sloc As ItemShipTo
            Dim qty As Integer
            For Each sdate In ShipDates
                For Each sloc In sdate.ShipToAddr
                    qty = CInt(qty + sloc.KitQty)
                Next
            Next
            Return qty

        End Get
        Set(ByVal Value As Integer)
            ' An unchanged value does nothing; otherwise the new kit quantity is written to the
            ' first location of the first ship date.
            If Value <> Me.KitQuantity Then
                'Change of kit quantity is allowed only if there is only one ship date present
                If (Me.ShipDates.Count > 1) Or (Me.ShipDates.ItemByIndex(1).ShipToAddr.Count > 1) Then
                    RaiseError(527, "OrderLineItem:KitQuantity", "The quantity for lines with multiple ship dates/ship to locations must be edited through the ship dates ot ship to locations forms.")
                Else
                    Me.ShipDates.ItemByIndex(1).ShipToAddr.Item2(1).KitQty = CInt(Value)
                End If
            End If
        End Set
    End Property

    Public Property KitGroupID() As Integer
        'Returns the kitgroup ID of the kit to which this item belongs
        Get
            Return m_KitGroupID
        End Get
        Set(ByVal Value As Integer)
            m_KitGroupID = Value
        End Set
    End Property
    Public Property KitID() As Integer
        'Returns the kit id of the kit to which this line belongs.
        Get
            Return m_KitID
        End Get
        Set(ByVal Value As Integer)
            m_KitID = Value
        End Set
    End Property
    Public Property KitComponentID() As Integer
        'Returns the component ID of the kit to which this item belongs
        Get
            Return m_KitComponentID
        End Get
        Set(ByVal Value As Integer)
            m_KitComponentID = Value
        End Set
    End Property
    Public Property KitSelectionID() As Integer
        Get
            Return m_KitSelectionID
        End Get
        Set(ByVal Value As Integer)
            m_KitSelectionID = Value
        End Set
    End Property
    Public Property IsTaxable() As Boolean
        Get
            Return m_IsTaxable
        End Get
        Set(ByVal Value As Boolean)
            m_IsTaxable = Value
        End Set
    End Property
    Public ReadOnly Property SalesTaxCodeName() As String
        Get
            Return Me.mSalesTaxCode.Name
        End Get
    End Property
    Public Property SalesTaxCode() As Integer
        Get
            ' The tax code ID lives in m_Item, while mSalesTaxCode is the loaded tax code object
            ' that supplies the name and the taxable flag.
            Return Me.m_Item.SalesTaxCodeID
        End Get
        Set(ByVal Value As Integer)
            ' While loading, only the ID is stored, so IsTaxable and mSalesTaxCode are not
            ' refreshed; after load, a different ID also reloads the tax code object, copies its
            ' taxable flag and marks the line changed.
            If Me.Parent.Parent.IsLoaded Then
                If Not Value = Me.m_Item.SalesTaxCodeID Then
                    Me.m_Item.SalesTaxCodeID = CInt(ChangeVal(Me.Parent.Parent.IsLoaded, Me.m_Item.SalesTaxCodeID, Value, Me.m_HasChanged))
                    ' IsTaxable is taken from the tax code object, loaded here for the ID just set.
                    Me.mSalesTaxCode.ID = Value
                    Me.IsTaxable = (Me.mSalesTaxCode.IsTaxable)
                    Me.m_HasChanged = True
                End If
            Else
                Me.m_Item.SalesTaxCodeID = Value

            End If
        End Set
    End Property
    Friend Property SalesTaxCodeObject() As SalesTaxCode
        Get
            'User cannot change this directly.
            Return mSalesTaxCode
        End Get
        Set(ByVal Value As SalesTaxCode)
            mSalesTaxCode = Value
        End Set
    End Property
    Public ReadOnly Property CustomFieldTable() As String
        Get
            ' Maps the header transaction type to a custom field table: sales orders and quotes
            ' share one table, purchase orders use another, and any other type gets an empty name.
            If Parent.Parent.TranType = NC_TranType.NC_TranType_SalesOrder Or _
            Parent.Parent.TranType = NC_TranType.NC_TranType_Quote Then
                Return "tblSalesOrderItem"
            ElseIf Parent.Parent.TranType = NC_TranType.NC_TranType_PO Then
                Return "tblPOItem"
            Else
                Return ""
            End If
        End Get
    End Property

    Default Public Property CustomField(ByVal FieldName As String) As Object
        Get
            ' Reads from this line's colCF through mobjFlds, scoped by the table that
            ' CustomFieldTable picks for the header type.
            CustomField = mobjFlds.GetValue(colCF, FieldName, CustomFieldTable)
        End Get

        Set(ByVal Value As Object)
            ' The line is marked changed only when SetValue reports True.
            If mobjFlds.SetValue(colCF, FieldName, CustomFieldTable, Value) Then m_HasChanged = True

        End Set
    End Property

    ''' <summary>
    ''' The owning line collection; its Parent is the document header that nearly every setter
    ''' consults, so it must be set before those setters run.
    ''' </summary>
    Public Property Parent() As OrderLineItems
        Get
            Return Me.mParent
        End Get
        Set(ByVal value As OrderLineItems)
            mParent = value
        End Set
    End Property

    Public Property DisplayOrder() As Short
        Get
            Return m_DisplayOrder
        End Get
        Set(ByVal Value As Short)
            m_DisplayOrder = Value
        End Set
    End Property
    Friend Property PrevLineNo() As Integer
        Get
            Return Me.m_PrevLineNo
        End Get
        Set(ByVal Value As Integer)
            m_PrevLineNo = Value
        End Set
    End Property

    Public Property NameNumber() As String
        Get
            Return Me.m_Item.NameNumber
        End Get
        Set(ByVal Value As String)
            Me.m_Item.NameNumber = Value
        End Set
    End Property

    Public Property Index() As Integer
        Get
            Return m_Index
        End Get
        Set(ByVal Value As Integer)
            m_Index = Value
        End Set
    End Property

    Public Property ShipDates() As ItemShipDates
        Get
            Return m_Dates
        End Get
        Set(ByVal Value As ItemShipDates)
            ' Rejects an empty collection with an error, so code that reads ItemByIndex(1), such
            ' as the KitQuantity setter, can count on a first ship date.
            If Value.Count = 0 Then
                RaiseError(534, "OrderLineItem:ShipDates_Set")
            Else
                m_Dates = Value
            End If
        End Set
    End Property

    Public Property ItemID() As Integer
        Get
            Return Me.m_Item.ItemID
        End Get
        Set(ByVal value As Integer)
            Dim i As Integer
            Dim iItemReturn As Integer
            Dim idShipDate As ItemShipDate
            Dim objc As New NCItem(TicketField, mobjPrefs, mobjFlds)
            Dim s As SalesOrder
            Dim dConvRate As Double

            Dim ID As Integer
            ' The party passed to the item lookup is the vendor for non-customer transaction types
            ' and the customer otherwise.
            If Not modShared.IsCustomerTranType(Me.Parent.Parent.TranType) Then
                ID = Me.Parent.Parent.Vendor
            Else
                ID = Me.Parent.Parent.Customer
            End If

            ' Only a purchase order header supplies its exchange rate; every other type uses a
            ' rate of 1.
            If TypeName(Me.Parent.Parent) = "PurchaseOrder" Then
                dConvRate = Me.Parent.Parent.FX.ExchangeRate
            Else
                dConvRate = 1
            End If
            ' While the header loads, only the ID is stored; the item lookup and reset below run
            ' only for a loaded header and a different ID.
            If Me.Parent.Parent.IsLoaded Then
                'Delete the dependency from the lo and clear the Warehouse locs
                'Then call original item
                If Not Me.m_Item.ItemID = value Then
                    'Don't delete the dependencies if this is a new item
                    If Not Me.m_Item.ItemID = 0 Then
                        ' Ship dates are deleted from last to first so that removing one does not
                        ' shift the positions still to be visited; a line whose previous item ID
                        ' was 0 keeps its dates.
                        For i = Me.ShipDates.Count To 1 Step -1
                            idShipDate = Me.ShipDates.ItemByIndex(i)
                            Me.ShipDates.DeleteLine(idShipDate.ShipDate)
                        Next
                    End If
                    ' Replaces m_Item with the result of the NCItem lookup, so price, cost, tax
                    ' code, class, vendor ordering rules and BOM flags all come from the new item.
                    Me.m_Item = objc.GetItemInfo1(value, Me.Parent.Parent.TranType, ID, iItemReturn, _
                                              IIf(Me.Parent.Parent.TranType = NC_TranType.NC_TranType_SalesOrder, False, False), 0, _
                                              False, dConvRate, Me.Parent.AddingConfigBOM, Me.Parent.Parent.FX, False, CInt(Me.AliasPartNoID))

                    ' Only customer transaction types take the item's class.
                    If modShared.IsCustomerTranType(Me.Parent.Parent.TranType) Then Me.Class_Renamed = m_Item.ClassId

                    ' Copies the item's custom fields into this line's custom field table through
                    ' mobjFlds.
                    mobjFlds.CopyCustomFields(objc.CustomFieldTable, objc, CustomFieldTable, Me)

                    If Me.m_Item.IsConfigurableBOM Then
                        'Initialize the BOM configurations if this is a configurable BOM
                        colBOMConfigs = New Collection
                    Else
                        colBOMConfigs = Nothing
                    End If
                    ' With sales tax enabled on a quote or sales order, the tax code object is set
                    ' to 0 and then to the item's code, and its taxable flag is taken; SetTaxCode
                    ' then decides IsTaxable using the customer from the SalesOrder header.
                    If CBool(mobjPrefs("EnableSalesTax", False)) And (Parent.Parent.TranType = NC_TranType.NC_TranType_Quote OrElse Parent.Parent.TranType = NC_TranType.NC_TranType_SalesOrder) Then
                        s = CType(Me.Parent.Parent, SalesOrder)
                        Me.SalesTaxCodeObject.ID = 0
                        Me.SalesTaxCodeObject.ID = Me.m_Item.SalesTaxCodeID
                        Me.IsTaxable = Me.SalesTaxCodeObject.IsTaxable
                        Me.IsTaxable = modShared.SetTaxCode(Me.SalesTaxCodeObject, s.CustomerObject, Me.IsTaxable, mobjPrefs)
                        s = Nothing
                    End If

                    'Set this string to assign the first ship date
                    If m_Dates.Count < 1 Then
                        ' A line left without ship dates, for example after the deletion above,
                        ' gets one added from the header's ship date.
                        Me.m_Dates.Add(Me.Parent.Parent.ShipDate, 1)
                    End If

                    ' Purchase orders and RFPs round the existing quantity to the new item's
                    ' vendor minimum and increment.
                    If Me.Parent.Parent.TranType = NC_TranType.NC_TranType_PO Or _
                        Me.Parent.Parent.TranType = NC_TranType.NC_TranType_RFP Then
                        Me.QtyOrdered = Me.GetVendorQuantity(Me.QtyOrdered)
                    End If
                    Me.m_HasChanged = True
                End If
            Else
                Me.m_Item.ItemID = value
            End If
        End Set
    End Property

    Public Property Description() As String
        Get
            Return Me.m_Item.Desc
        End Get
        Set(ByVal value As String)
            ' The description is set only when CheckFieldLen returns True for the 4000-character
            ' limit.
            If CheckFieldLen("Description", value, 4000, "Description_Let") Then Me.m_Item.Desc = CStr(ChangeVal(Me.Parent.Parent.IsLoaded, Me.m_Item.Desc, value, Me.m_HasChanged))
        End Set
    End Property
    Public Property Comment() As String
        Get
            Return Me.m_Comment
        End Get
        Set(ByVal value As String)
            Me.m_Comment = CStr(ChangeVal(Me.Parent.Parent.IsLoaded, Me.m_Comment, value, Me.m_HasChanged))
        End Set
    End Property

    Public Property Price() As Double
        Get
            ' Reads are rounded to the decimals from GetDecimalPrice, while the setter stores the
            ' unrounded value.
            Return Math.Round(m_Item.Price, modShared.GetDecimalPrice(mobjPrefs))
        End Get
        Set(ByVal Value As Double)
            Dim oldPrice As Double
            oldPrice = Me.m_Item.Price
            Me.m_Item.Price = CDbl(ChangeVal(Me.Parent.Parent.IsLoaded, Me.m_Item.Price, Value, Me.m_HasChanged))
        End Set
    End Property
    Public Property ConversionRate() As Double

        Get
            Return Me.m_Item.ConvRate
        End Get
        Set(ByVal Value As Double)

            Me.m_Item.ConvRate = Value
        End Set
    End Property
    Public Property ItemType() As NC_ItemType
        Get
            Return Me.m_Item.ItemType_Renamed
        End Get
        Set(ByVal Value As NC_ItemType)
            Me.m_Item.ItemType_Renamed = Value
        End Set
    End Property
    Friend Property HasChanged() As Boolean
        Get
            Dim b1 As Short
            ' Checked in order: the line's own flag, then the ship dates, then each BOM
            ' configuration, stopping at the first change; if none has changed the result is
            ' False.
            If m_HasChanged Then
                HasChanged = True
            ElseIf Me.ShipDates.HasChanged Then
                HasChanged = True
            ElseIf Me.IsConfigurableBOM Then
                'Check the configs for changes too
                For b1 = 1 To Me.BOMConfigCount
                    If Me.BOMConfig(b1).HasChanged Then
                        HasChanged = True
                        Exit For
                    End If
                Next b1
            End If

        End Get
        Set(ByVal value As Boolean)
            Dim b As Short
            ' Pushes the same value down to the ship dates and to every BOM configuration, so
            ' clearing the flag on the line clears it on those entities too.
            m_HasChanged = value
            'If the line has changed, all entities on this line should assume a changed state. If it doesn't, their individual state is good enough.
            Me.ShipDates.HasChanged = value
            'Check the BOM Configs sales for changes too
            If Me.IsConfigurableBOM Then
                For b = 1 To CShort(Me.BOMConfigCount)
                    Me.BOMConfig(b).HasChanged = value
                Next b

            End If

        End Set
    End Property
    Private ReadOnly Property DepHasChanged(Optional ByVal CheckAll As Boolean = False) As Boolean
        Get
            Dim i1 As Short
            Dim i2 As Short
            ' With CheckAll, scans each ship date and its ship-to locations and latches
            ' m_HasChanged to True on a change, so the change stays recorded after this read;
            ' without CheckAll it returns the line's own flag.
            If CheckAll And Not m_HasChanged Then
                For i1 = 1 To Me.ShipDates.Count
                    If Me.ShipDates.ItemByIndex(i1).HasChanged Then
                        m_HasChanged = True
                        Exit For
                    End If
                    For i2 = 1 To Me.ShipDates.ItemByIndex(i1).ShipToAddr.Count
                        If Me.ShipDates.ItemByIndex(i1).ShipToAddr.Item2(i2).HasChanged Then
                            m_HasChanged = True
                            Exit For
                        End If
                    Next i2
                    If m_HasChanged Then Exit For
                Next i1
            End If
            Return m_HasChanged
        End Get
    End Property

    Public ReadOnly Property DepedencyCount() As Integer
        Get
            Dim i As ItemShipDate
            Dim iCount As Integer
            ' Total number of dependencies across all ship dates.
            For Each i In Me.ShipDates
                iCount = CInt(i.Dependency.Count + iCount)
            Next i
            Return iCount

        End Get
    End Property
    Public ReadOnly Property DependencyQuantity() As Double
        Get
            Dim i As ItemShipDate
            Dim dQty As Double
            ' Total dependency quantity across all ship dates.
            For Each i In Me.ShipDates
                dQty += i.Dependency.Quantity
            Next i
            Return dQty

        End Get
    End Property

    Public ReadOnly Property SingleDepTran() As DependencyInfo
        Get
            Dim i As ItemShipDate
            Dim depInfo As DependencyInfo
            ' Fills the result from the first dependency of the first ship date and returns at
            ' once, so later ship dates are never read.
            For Each i In Me.ShipDates
                'This property is exposed to the serial no entry form.
                'If a sno is to be associated with a dependency
                'The serial no entry form checks whether the dependency count>1
                'If it is, then the question is asked
                'If it is not, then this property is exposed
                depInfo.TranType = i.Dependency.Coltn(1).TranType
                depInfo.DocNo = i.Dependency.Coltn(1).DocNo
                Return depInfo
            Next
        End Get

    End Property
    Public Property Cost() As Double
        Get
            Return m_Item.Cost
        End Get
        Set(ByVal value As Double)
            Me.m_Item.Cost = CDbl(ChangeVal(Me.Parent.Parent.IsLoaded, Me.m_Item.Cost, value, Me.m_HasChanged))
        End Set
    End Property

    ''' <summary>
    ''' Rounds by formatting with the quantity format from company preferences and parsing the
    ''' result back; sales orders and quotes use DECIMAL_SOQty, and other types use DECIMAL_Qty.
    ''' </summary>
    Private Function FormattedQty(ByVal dQty As Double) As Double
        'Round to the configured quantity decimals
        If Me.Parent.Parent.TranType = NC_TranType.NC_TranType_SalesOrder Or Me.Parent.Parent.TranType = NC_TranType.NC_TranType_Quote Then
            Return CDbl(Format(dQty, Me.mobjPrefs.DECIMAL_SOQty))
        Else
            Return CDbl(Format(dQty, Me.mobjPrefs.DECIMAL_Qty))
        End If
    End Function
    Public Property QtyOrdered() As Double
        Get

            Dim idShipDate As ItemShipDate
            Dim itsLoc As ItemShipTo
            Dim j As Integer
            Dim k As Integer
            'we should get the total Qty Ordered by summing up the values for Qty Ordered from the Shipping object collection
            'Should get sum from the date object
            m_QtyOriginal = 0
            ' Sums QtyOrdered over every ship-to location of every ship date, then formats it; for
            ' example, one date with locations of 4 and 6 gives 10.
            For j = 1 To Me.ShipDates.Count

                idShipDate = Me.ShipDates.ItemByIndex(j)
                For k = 1 To idShipDate.ShipToAddr.Count
                    itsLoc = idShipDate.ShipToAddr.Item2(k)
                    m_QtyOriginal += itsLoc.QtyOrdered
                Next k

            Next j

            Return Me.FormattedQty(m_QtyOriginal)

        End Get
        Set(ByVal Value As Double)
            Dim qty As Double
            Dim idshipDate As ItemShipDate
            Dim i As Integer
            qty = Value
            ' The new value is compared with the formatted total; an equal value skips the
            ' quantity update but still reaches the price lookup below.
            If Not Value = Me.QtyOrdered Then
                'Can only change qty if there is only one ship date
                If m_Dates.Count > 1 Then
                    RaiseError(544, "OrderLineItem:QtyOrdered")
                    Exit Property
                End If
                If Value < 0 Then
                    RaiseError(531, "OrderLineItem:QtyOrdered")
                    Exit Property
                End If

                ' Purchase orders and RFPs round up to the vendor rules first; for example, a
                ' minimum order of 10 and an increment of 4 turn 15 into 18.
                If Me.Parent.Parent.TranType = NC_TranType.NC_TranType_PO Or _
                    Me.Parent.Parent.TranType = NC_TranType.NC_TranType_RFP Then
                    Value = Me.GetVendorQuantity(Value)
                End If

                m_QtyOriginal = Value
                'Change qty ordered for whole object type. Sync the qty with the actual dates.
                For i = 1 To Me.m_Dates.Count
                    idshipDate = Me.m_Dates.ItemByIndex(i)
                    idshipDate.QtyOrdered = Value
                Next
            End If
            ' Volume pricing refreshes the price only for RMAs, sales orders and quotes on a
            ' loaded header, and only for items that are not configurable BOMs.
            If (Me.Parent.Parent.TranType = NC_TranType.NC_TranType_RMA Or Me.Parent.Parent.TranType = NC_TranType.NC_TranType_SalesOrder _
                Or Me.Parent.Parent.TranType = NC_TranType.NC_TranType_Quote) _
            And Me.Parent.Parent.IsLoaded And Not Me.IsConfigurableBOM Then
                If Me.LineItemInfo.HasVolumePrice Then
                    Dim oSQLHelper As New SQLHelper
                    Dim dPrice As Double
                    Dim qty2 As Object
                    Dim qty3 As Object
                    Dim oParams() As SqlParameter = {New SqlParameter("@ItemID", Me.ItemID), _
                                                     New SqlParameter("@Qty", Value), _
                                                     New SqlParameter("@CustomerID", Me.Parent.Parent.Customer), _
                                                     New SqlParameter("@FXID", Me.Parent.Parent.FX.ID), _
                                                     New SqlParameter("@ExchangeRate", Me.Parent.Parent.FX.ExchangeRate)}
                    ' The stored procedure receives the item, the new quantity, the customer and
                    ' the currency; the scalar and a fallback of 0 go through Nlz, and the price
                    ' is then converted through GetDisplayAmount with the line's conversion rate.
                    qty2 = oSQLHelper.ExecScalar("exec sp_GetPrice @ItemID,@Qty,@CustomerID,@FXID,@ExchangeRate", Nothing, Nothing, oParams)
                    qty3 = 0
                    dPrice = CDbl(Nlz(qty2, qty3))
                    oSQLHelper.CloseConnection()
                    Me.m_Item.Price = modShared.GetDisplayAmount(Me.ConversionRate, dPrice, 1, 1)
                End If
            End If
        End Set
    End Property
    Public ReadOnly Property QtyOrderedPerKit() As Double
        Get
            Dim nQty As Double
            Dim nSaveGrpId As Integer
            ' Raises an error for lines outside a kit; otherwise the kit group ID is cleared while
            ' QtyOrdered is read, then restored.
            If Me.KitGroupID = 0 Then
                RaiseError(548, "OrderLineItem:QtyOrderedPerKit", "The Qty Ordered Per Kit is only available on line items belonging to kits.")
            Else
                nSaveGrpId = m_KitGroupID
                m_KitGroupID = 0
                nQty = Me.QtyOrdered
                m_KitGroupID = nSaveGrpId
            End If
            Return nQty
        End Get
    End Property

    Public ReadOnly Property QtyShipped() As Double
        Get

            Dim idShipDate As ItemShipDate
            Dim itsLoc As ItemShipTo
            Dim j As Integer
            Dim k As Integer
            'we should get the total Qty Shipped by summing up the values for Qty Shipped from the Shipping object collection
            'Should get sum from the date object
            m_QtyShip = 0

            ' Sums QtyShipped over every ship-to location of every ship date, with no quantity
            ' formatting.
            For j = 1 To Me.ShipDates.Count
                idShipDate = Me.ShipDates.ItemByIndex(j)
                For k = 1 To idShipDate.ShipToAddr.Count
                    itsLoc = idShipDate.ShipToAddr.Item2(k)
                    m_QtyShip += itsLoc.QtyShipped
                Next k

            Next j
            QtyShipped = m_QtyShip


        End Get

    End Property
    Public Property IsCleared() As Boolean
        Get
            Return Me.m_IsCleared
        End Get
        Set(ByVal Value As Boolean)
            ' Copies the value just set into m_ClrdSetByUser, so a True set here survives
            ' dependency changes in BackOrder.
            Me.m_IsCleared = CBool(ChangeVal(Me.Parent.Parent.IsLoaded, Me.m_IsCleared, Value, Me.m_HasChanged))
            Me.m_ClrdSetByUser = Me.m_IsCleared

        End Set
    End Property
    Public Property CustomerPartNo() As String
        Get
            Return Me.m_Item.CustomerPartNo
        End Get
        Set(ByVal Value As String)
            Me.m_Item.CustomerPartNo = Value
        End Set
    End Property
    Public Property Depedency() As DependencyInfo
        Get
            Return Me.m_Dep
        End Get
        Set(ByVal Value As DependencyInfo)
            Me.m_Dep = Value
        End Set
    End Property
    Public Property Available() As Double
        Get
            Return Me.m_Item.Available
        End Get
        Set(ByVal Value As Double)
            Me.m_Item.Available = Value
        End Set
    End Property

    Public ReadOnly Property BackOrder() As Double
        Get
            'We merely take the total dep qty from the dep info object and enter it into the main order
            Dim cBackOrder As Double
            Dim dQtyShipped As Double
            Dim j As Integer
            Dim idshipDate As ItemShipDate

            ' Reading BackOrder can change state: DepHasChanged(True) may set m_HasChanged, and if
            ' anything changed while the user has not cleared the line, the cleared flag is reset.
            If Me.DepHasChanged(True) And Not m_ClrdSetByUser Then
                'A dep change will reset the clear bit unless the user set it.
                Me.m_IsCleared = False
            End If
            If Me.m_IsCleared Then
                Return 0
            Else

                'for every ship date
                'Sum qty ordered - qty shipped
                With Me
                    ' Each ship date contributes ordered minus shipped, floored at 0. Future dates
                    ' contribute 0, and so does a date equal to Date.Now with nothing shipped
                    ' while the header's ProcessTried is False. For example, a past date with 10
                    ' ordered and 4 shipped plus a future date with 5 ordered gives 6.
                    For j = 1 To Me.ShipDates.Count
                        idshipDate = Me.ShipDates.ItemByIndex(j)
                        cBackOrder = idshipDate.QtyOrdered - idshipDate.QtyShipped

                        If cBackOrder < 0 Then cBackOrder = 0 'for case when shipped more than ordered.

                        'If the date if ahead of NOW, backorder is zero (already shipped and paid)
                        If idshipDate.ShipDate > Date.Now Then
                            cBackOrder = 0
                        ElseIf idshipDate.QtyShipped = 0 And Not Me.Parent.Parent.ProcessTried And idshipDate.ShipDate = Date.Now Then
                            cBackOrder = 0
                        End If
                        BackOrder += cBackOrder

                        'If the order is fully shipped, the backorder num is 0 for all lines
                        If (BackOrder <= 0) Then
                            BackOrder = 0
                        End If

                    Next
                End With
            End If
        End Get
    End Property
    ''' <summary>
    ''' Replacing m_Item here swaps all item data at once without marking the line changed.
    ''' </summary>
    Friend Property SDItemInfo() As ItemInfo
        Get
            Return m_Item
        End Get
        Set(ByVal Value As ItemInfo)
            m_Item = Value
        End Set
    End Property
    Public Property IsSerialized() As Boolean
        Get
            Return m_Item.HasLotSer
        End Get
        Set(ByVal Value As Boolean)
            Me.m_Item.HasLotSer = Value
        End Set
    End Property

    Friend ReadOnly Property LineItemInfo() As ItemInfo
        Get
            Return m_Item
        End Get
    End Property
    Friend WriteOnly Property HasLots() As Boolean
        Set(ByVal Value As Boolean)
            Me.m_Item.HasLotSer = Value
        End Set
    End Property
    Public ReadOnly Property BOMConfigCount() As Integer
        Get
            ' Non-configurable items report 0 without touching colBOMConfigs, which may be
            ' Nothing.
            If Not Me.IsConfigurableBOM Then
                Return 0
            Else
                Return Me.colBOMConfigs.Count
            End If
        End Get
    End Property
    Public ReadOnly Property BOMConfig(ByVal IndexKey As Object) As OrderLineItemBomConfig
        Get
            If Not Me.IsConfigurableBOM Then Stop
            ' IndexKey goes straight to the Collection, so it may be a 1-based position or a key.
            Return CType(colBOMConfigs(IndexKey), OrderLineItemBomConfig)
        End Get
    End Property
    Public Property IsConfigurableBOM() As Boolean
        Get
            Return m_Item.IsConfigurableBOM
        End Get
        Set(ByVal value As Boolean)
            ' Setting True creates the configuration collection if it is missing; setting False
            ' keeps any existing one.
            Me.m_Item.IsConfigurableBOM = value
            If value Then
                If colBOMConfigs Is Nothing Then colBOMConfigs = New Collection

            End If
        End Set
    End Property
    Public Property StandardPrice() As Double
        ' A warehouse worker will not be able to change this. Nor will this field be displayed on the
        'Review or set header status form in the warehouse mod
        Get
            Return Me.m_Item.StandardPrice
        End Get
        Set(ByVal Value As Double)
            Me.m_Item.StandardPrice = Value
        End Set
    End Property

    Private Sub Class_Initialize_Renamed()
        ' Creates the ship dates with the session ticket, preferences and custom field helper, so
        ' those fields must already be set; the ship dates get this line as their parent.
        m_Dates = New ItemShipDates(TicketField, mobjPrefs, mobjFlds)
        m_Dates.Parent = Me
        colCF = New Collection
        mSalesTaxCode = New SalesTaxCode()
        m_WOStatus = NC_Status.NC_Status_NA

    End Sub


    ''' <summary>
    ''' Runs only the base constructor, leaving the ship dates, the custom field collection and the
    ''' tax code object as Nothing.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal Ticket As String, ByVal CoPrefs As CompanyPreference, ByVal CustFlds As CustomFields)
        MyBase.New()
        ' An unknown ticket throws "Session expired."; otherwise the user, preferences and custom
        ' field helper are stored before Class_Initialize_Renamed uses them.
        If Not App.Sessions.Contains(Ticket) Then
            Throw New Exception("Session expired.")
        Else
            TicketField = Ticket
            Dim objSessionObjects As SessionObjects = CType(App.Sessions.Item(TicketField), SessionObjects)
            objUser = objSessionObjects.objUser
            mobjPrefs = CoPrefs
            mobjFlds = CustFlds
            Class_Initialize_Renamed()
        End If
    End Sub
    ''' <summary>
    ''' Rounds a quantity to the vendor rules in m_Item. Zero returns 0, a quantity below MinOrder
    ''' returns MinOrder, and a zero increment returns the quantity unchanged. Otherwise the
    ''' quantity rounds up to MinOrder plus a whole number of increments, or to a multiple of the
    ''' increment when MinOrder is not positive.
    ''' </summary>
    Friend Function GetVendorQuantity(ByRef NewQuantity As Double) As Double
        Dim dRem As Double
        Dim dFinal As Double
        Dim dVendor As Double
        If NewQuantity = 0 Then
            'do nothing
        ElseIf NewQuantity < m_Item.MinOrder Then
            dVendor = m_Item.MinOrder
        ElseIf m_Item.OrderIncrement = 0 Then
            dVendor = NewQuantity
        ElseIf m_Item.MinOrder > 0 Then
            ' Example: MinOrder 10, increment 4 and quantity 15 leave a remainder of 1, so two
            ' steps are needed: 10 + 2 × 4 = 18.
            dRem = (NewQuantity - m_Item.MinOrder) Mod m_Item.OrderIncrement
            dFinal = (NewQuantity - dRem - m_Item.MinOrder) / m_Item.OrderIncrement + IIf(dRem > 0, 1, 0)
            dVendor = m_Item.MinOrder + dFinal * m_Item.OrderIncrement
        Else
            ' Example: no minimum, increment 4 and quantity 10 leave a remainder of 2, so three
            ' steps are needed: 3 × 4 = 12.
            dRem = NewQuantity Mod m_Item.OrderIncrement
            dFinal = (NewQuantity - dRem) / m_Item.OrderIncrement + IIf(dRem > 0, 1, 0)
            dVendor = dFinal * m_Item.OrderIncrement
        End If
        Return dVendor
    End Function


    ''' <summary>
    ''' Stores the vendor's minimum order and increment that GetVendorQuantity reads.
    ''' </summary>
    Friend Sub PopulateItemVendorInfo(ByRef oi As Double, ByRef MO As Double)
        Me.m_Item.MinOrder = MO
        Me.m_Item.OrderIncrement = oi
    End Sub
    Public Sub DeleteBOMConfig(ByRef IndexKey As Object)
        'Delete a BOMConfig from the line object
        If Not Me.IsConfigurableBOM Then Stop
        ' Removing a configuration marks the line as changed.
        Me.colBOMConfigs.Remove(IndexKey)
        Me.m_HasChanged = True
    End Sub
    Friend Sub AddBOMConfig(ByRef objBOMConfig As OrderLineItemBomConfig)
        ' Appends without a key and does not set m_HasChanged itself.
        Me.colBOMConfigs.Add(objBOMConfig)
    End Sub

    Public Property Discount() As Single
        Get
            ' Percentage below StandardPrice; for example, a standard price of 50 and a PriceSave
            ' of 40 give 20. A zero standard price returns 0.
            If Not Me.StandardPrice = CDbl(0) Then
                Return CSng((((Me.StandardPrice - Me.PriceSave) / Me.StandardPrice) * 100))
            End If
        End Get
        Set(ByVal value As Single)
            ' Values over 100 raise an error, and zero with no standard price leaves the price
            ' alone. Otherwise Price is derived from the standard price, so 20 on a standard of 50
            ' gives 40.
            If value > 100 Then
                RaiseError(531, "OrderLineItem.Discount_Set", "Discount cannot be greater than 100%")
            ElseIf value = 0 And Me.StandardPrice = CDbl(0) Then
                Exit Property
            End If
            Me.Price = (1 - value / 100) * Me.StandardPrice
        End Set
    End Property
    Public ReadOnly Property HasBOM() As Boolean
        Get
            ' Both BOM and Job item types count as having a BOM, which the WOLoc setter requires.
            Return Me.m_Item.ItemType_Renamed = NC_ItemType.NC_ItemType_BOM Or Me.m_Item.ItemType_Renamed = NC_ItemType.NC_ItemType_Job
        End Get

    End Property
    Public ReadOnly Property PriceList() As Object
        'Does not take into account the global setting for fx rates
        Get
            ' Only sales orders and quotes have a price list; other types raise an error.
            If (Me.Parent.Parent.TranType <> NC_TranType.NC_TranType_SalesOrder) And (Me.Parent.Parent.TranType <> NC_TranType.NC_TranType_Quote) Then
                RaiseError(521, "OrderLineItem:PriceList_Get")
                Exit Property
            End If

            ' Prices are fetched once and cached in m_Item.Prices; a new item loaded through
            ' ItemID replaces m_Item and with it the cache.
            If IsNothing(Me.m_Item.Prices) Then
                Dim Str As String
                Str = "exec sp_GetItemPrices " & Me.ItemID & ",1,"
                Dim strSQL As String
                ' The query text carries the item ID, the FX ID passed through cDAL.Ztn and the
                ' header's exchange rate, and the rows come back as an array.
                strSQL = Str & cDAL.Ztn(Me.Parent.Parent.FX.ID, True, Nothing) & "," & Me.Parent.Parent.FX.ExchangeRate
                Me.m_Item.Prices = cDAL.OpenRS1(strSQL, ncOutputMode.ncOutArray)
            End If
            Return Me.m_Item.Prices
        End Get
    End Property

    Public Property StandardCost() As Double
        ' A warehouse worker will not be able to change this. Nor will this field be displayed on the
        'Review or set header status form in the warehouse mod
        Get
            Return Me.m_Item.StandardCost
        End Get
        Set(ByVal Value As Double)
            Me.m_Item.StandardCost = Value
        End Set
    End Property
    Public Property StyleMatrixID() As Integer
        Get
            Return m_StyleMatrixID
        End Get
        Set(ByVal Value As Integer)
            m_StyleMatrixID = Value
        End Set
    End Property

    Public ReadOnly Property TotalPrice() As Double
        Get
            ' Ordered quantity times PriceSave.
            Return Me.QtyOrdered * Me.PriceSave
        End Get
    End Property
    Public Property UOM() As Integer
        Get
            Return Me.m_Item.UOMID

        End Get
        Set(ByVal Value As Integer)
            Me.m_Item.UOMID = CInt(ChangeVal(Me.Parent.Parent.IsLoaded, Me.m_Item.UOMID, Value, Me.m_HasChanged))
        End Set
    End Property
    Public Property WOLoc() As Integer
        Get
            Return CInt(Me.m_Item.WOLoc)
        End Get
        Set(ByVal value As Integer)
            Dim qty As Short
            Dim idepInfo As Dep
            Dim iShipDate As ItemShipDate
            Dim ls_qty As Short
            Dim objWorkOrder As WorkOrder
            Dim objProcess As WOProcess

            ' Only a loaded header validates and propagates the change; while loading, the value
            ' is stored directly.
            If Me.Parent.Parent.IsLoaded Then
                'If the WO LOc. has not changed return. Can't change the location if there is no dependency or if the
                'Dep qty is greater than one.
                If value = Me.m_Item.WOLoc Then Exit Property
                ' Zero raises an error, as do items that are not BOM or Job types and lines with
                ' more than one dependency.
                If value = 0 Then
                    RaiseError(526, "OrderLineItem.WOLoc_Let")
                ElseIf Not Me.HasBOM Then
                    RaiseError(548, "OrderLineItem.WOLoc_Let")
                Else
                    qty = CShort(Me.DepedencyCount)
                    If qty > 1 Then
                        RaiseError(523, "OrderLineItem.WOLoc_Let", "Work Order location can only be changed if there is one work order dependency.")

                    ElseIf qty = 1 Then
                        'Right now we can only do it for one level
                        'Note that the only deps for a new wo or a sales order will be new wo's
                        '   If they are wo line items only then, the wo object can be used to change the location
                        For Each iShipDate In Me.ShipDates

                            ' With exactly one dependency, a work order dependency is opened
                            ' through WorkOrderEdit, each of its processes gets the new location,
                            ' and the work order is saved.
                            For Each idepInfo In iShipDate.Dependency
                                If idepInfo.TranType = NC_TranType.NC_TranType_WO Then
                                    objWorkOrder = modShared.WorkOrderEdit(idepInfo.TranType, idepInfo.DocNo, objUser, TicketField)
                                    'Update the line level wowloc
                                    qty = CShort(objWorkOrder.Processes.Count)
                                    For Each objProcess In objWorkOrder.Processes
                                        ls_qty = CShort(1 + ls_qty)
                                        objProcess.LocationID = value
                                    Next
                                    'Update the wo for values in the processes.
                                    objWorkOrder.Save()

                                End If
                                Exit For
                            Next
                            Exit For
                        Next
                    End If
                End If
                ' Callers see the location change through WOLocChanged.
                If Not Me.m_Item.WOLoc = value Then
                    Me.WOLocChanged = True
                End If
            End If
            Me.m_Item.WOLoc = value
            objWorkOrder = Nothing
            iShipDate = Nothing
            objProcess = Nothing
            idepInfo = Nothing


        End Set
    End Property
    Public Property Markup() As Single
        Get
            Dim objPref As CompanyPreference
            objPref = CType(Me.Parent.Parent.objPrefs, CompanyPreference)
            ' MarkupOrMargin 0 means markup on standard cost; any other value means margin on
            ' price, and both are rounded to 5 decimals. A cost of 80 and a PriceSave of 100 give
            ' 25 as markup or 20 as margin, and a zero standard cost in markup mode returns 0.
            If objPref.GetIntegerValue("MarkupOrMargin", 0) = 0 Then
                'Cost is permitted to be 0
                If Not Me.m_Item.StandardCost = CDbl(0) Then
                    Return CSng(Math.Round(((Me.PriceSave - Me.m_Item.StandardCost) / Me.m_Item.StandardCost) * 100, 5))
                End If
            Else
                If Not Me.Price = CDbl(0) Then
                    Return CSng(Math.Round(((Me.PriceSave - Me.m_Item.StandardCost) / Me.PriceSave) * 100, 5))
                End If
            End If


        End Get
        Set(ByVal value As Single)
            Dim objPref As CompanyPreference
            objPref = CType(Me.Parent.Parent.objPrefs, CompanyPreference)
            ' Markup mode sets Price to cost × (1 + value/100) and skips a negative price or a
            ' cost that is not positive. Margin mode sets cost / (1 − value/100), so 20 on a cost
            ' of 80 gives 100, and it skips a value of 100, which would divide by zero.
            If objPref.GetIntegerValue("MarkupOrMargin", 0) = 0 Then
                If Me.Price < CDbl(0) Or Me.m_Item.StandardCost <= CDbl(0) Then
                    Exit Property
                Else
                    Me.Price = (1 + value / 100) * Me.m_Item.StandardCost
                End If
            Else
                If value = 100 Then
                    Exit Property
                Else
                    Me.Price = Me.m_Item.StandardCost / (1 - value / 100)
                End If
            End If
        End Set
    End Property
    Public Property AliasPartNoID() As Long
        Get
            Return Me.m_Item.AliasPartNoID
        End Get
        Set(ByVal Value As Long)
            Me.m_Item.AliasPartNoID = Value
        End Set
    End Property
End Class
