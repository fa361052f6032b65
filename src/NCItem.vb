' Loads one inventory item for a transaction line, checks that the item may be used on that
' transaction type, and exposes the item's custom fields. The Friend constructor ties the instance
' to a session ticket. It takes the shared commerce object from that session and receives the
' preference and custom-field helpers. GetItemInfo1 relies on those three fields, and only the
' Friend constructor sets them. GetItemInfo1 runs sp_GetItemInfo, copies the first row into an
' ItemInfo, then applies the unit, cost and price rules chosen by transaction type. For selling,
' shipping and work order types it also fills in the available quantity. Custom field values live
' in colCF, which objFlds fills and reads.
Option Strict Off
Option Explicit On
Imports PriteNex.NCDataTypes

<Serializable()> Public Class NCItem
    ''' <summary>
    ''' Prefix for error sources, giving strings such as "NCItem:GetItemInfo".
    ''' </summary>
    Const MODNAME As String = "NCItem"
    ''' <summary>
    ''' Holds this item's custom field values; it is created only in the Friend constructor and is
    ''' handed to objFlds on every get and set.
    ''' </summary>
    Private colCF As Collection
    ''' <summary>
    ''' Late-bound session object; GetItemInfo1 reads its runtime type name, TranType, AdjDate and
    ''' FX.
    ''' </summary>
    Private objShare As Object 'SharedCommerce
    ''' <summary>
    ''' Session key checked against App.Sessions when the instance is built.
    ''' </summary>
    Private TicketField As String
    Friend objPrefs As CompanyPreference
    Friend objFlds As CustomFields

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Table name passed to CustomFields so that values load and save against item inventory
    ''' fields.
    ''' </summary>
    Public ReadOnly Property CustomFieldTable() As String
        Get
            Return "ItemInventory"
        End Get
    End Property
    '*****************************************************************
    'Procedure:			GetItemInfo1
    'Description:		Gets item info from db based on itemid
    'Called By:			NCTran
    'Calls:             modShared.GetDisplayQty
    'Parameters:        ItemID
    '                   TranType
    'Returns:           ItemInfo
    '*****************************************************************
    Public Function GetItemInfo1(ByVal ItemID As Integer, _
                                ByVal TranType As NCDataTypes.NC_TranType, _
                                Optional ByVal CustomerOrVendorID As Integer = 0, _
                                Optional ByVal CustomerPriceLevel As Integer = 0, _
                                Optional ByVal GetAvailable As Boolean = False, _
                                Optional ByRef LocID As Integer = 0, _
                                Optional ByRef IsComponent As Boolean = False, _
                                Optional ByRef FX As Double = 1, _
                                Optional ByRef AddingConfigurableBom As Boolean = False, _
                                Optional ByVal currency As aoCurrency = Nothing, _
                                Optional ByVal AddingKit As Boolean = False, _
                                Optional ByVal AliasPartNoID As Integer = 0) As NCDataTypes.ItemInfo

        Dim sIVA As String
        Dim sICA As String

        Dim objInfo As NCDataTypes.ItemInfo
        Dim sSQL As String

        Dim SQLHelper As New SQLHelper

        Dim DSInventroy As System.Data.DataSet
        Dim DS As System.Data.DataSet

        Dim LDT As Date
        Dim objSO As SalesOrder
        Dim objSD As ShipDoc


        Try
            objInfo = New NCDataTypes.ItemInfo

            ' Only purchase orders and RFPs send the vendor ID; every other type puts the literal
            ' NULL into the SQL text.
            If TranType = NC_TranType.NC_TranType_PO Or TranType = NC_TranType.NC_TranType_RFP Then
                sIVA = CustomerOrVendorID
            Else
                sIVA = "NULL"
            End If

            ' A LocID of 0 becomes location 10 for the procedure call, so LocID 0 gives "10" and
            ' LocID 3 gives "3".
            Dim sILC As String = CStr(If(LocID = 0, 10, LocID))

            If TranType = NC_TranType.NC_TranType_SalesOrder Or _
            TranType = NC_TranType.NC_TranType_Quote Or _
            TranType = NC_TranType.NC_TranType_Shipping Or _
            TranType = NC_TranType.NC_TranType_CustReturn Then
                sICA = CustomerOrVendorID
            Else
                sICA = "NULL"
            End If

            ' Example: ItemID 42, SalesOrder, customer 7, LocID 0 gives "exec sp_GetItemInfo 42,
            ' NULL, 10, 7"; the values are joined straight into the text.
            sSQL = String.Format("exec sp_GetItemInfo {0}, {1}, {2}, {3}", ItemID, sIVA, sILC, sICA)

            DSInventroy = SQLHelper.GetDataSet(sSQL, Nothing, Nothing, Nothing, True)
            ' An empty result raises error 526 before any column is read; the Finally block still
            ' closes the connection.
            If (DSInventroy.Tables(0).Rows.Count = 0) Then RaiseError(526, MODNAME & ":" & "GetItemInfo", "")

            objInfo.ItemID = ItemID
            Dim classId As Long
            ' TryParse leaves ClassId at its default when DefaultClassId is null or blank.
            If Long.TryParse(DSInventroy.Tables(0).Rows(0)("DefaultClassId").ToString, classId) Then
                objInfo.ClassId = classId
            End If
            objInfo.IsActive = DSInventroy.Tables(0).Rows(0)("IsActive")
            objInfo.HasLotSer = DSInventroy.Tables(0).Rows(0)("HasLotSer")
            objInfo.ItemType_Renamed = CType(DSInventroy.Tables(0).Rows(0)("NCItemTypeID"), NCDataTypes.NC_ItemType)
            objInfo.MakeUseType = CType(DSInventroy.Tables(0).Rows(0)("MakeUseTypeID"), NCDataTypes.NC_MakeUseType)
            objInfo.NameNumber = DSInventroy.Tables(0).Rows(0)("FullName").ToString
            objInfo.SalesDesc = DSInventroy.Tables(0).Rows(0)("SODesc").ToString

            objInfo.DefaultBin = CInt(Nlz(DSInventroy.Tables(0).Rows(0)("DefaultBin"), 0))
            objInfo.Weight = CDbl(Nlz(DSInventroy.Tables(0).Rows(0)("Weight"), 0))
            objInfo.WOLoc = CInt(Nlz(DSInventroy.Tables(0).Rows(0)("WOLoc"), 0))
            objInfo.Cost = CDbl(Nlz(DSInventroy.Tables(0).Rows(0)("AvgCost"), 0))

            objInfo.QBName = DSInventroy.Tables(0).Rows(0)("QBName").ToString
            objInfo.Volume = GetDoubleValue(DSInventroy.Tables(0).Rows(0), "Volume", 0)
            objInfo.VendorPartNo = DSInventroy.Tables(0).Rows(0)("VendorPartNo").ToString

            objInfo.CustomerPartNo = DSInventroy.Tables(0).Rows(0)("CustomerNo").ToString

            If IsDBNull(DSInventroy.Tables(0).Rows(0)("SalesTaxTypeID")) Then
                objInfo.SalesTaxTypeID = NCDataTypes.SalesTaxType.none
            Else
                objInfo.SalesTaxTypeID = CType(DSInventroy.Tables(0).Rows(0)("SalesTaxTypeID"), NCDataTypes.SalesTaxType)
            End If
            objInfo.IsTaxable = Nlz(DSInventroy.Tables(0).Rows(0)("IsTaxable"), False)

            objInfo.SalesTaxCodeID = CInt(Nlz(DSInventroy.Tables(0).Rows(0)("NCSalesTaxCodeID"), 0))
            objInfo.DftAccounts.AssetAccount = CInt(Nlz(DSInventroy.Tables(0).Rows(0)("AssetAccountRef"), 0))
            objInfo.DftAccounts.COGSAccount = CInt(Nlz(DSInventroy.Tables(0).Rows(0)("COGSAccountRef"), 0))
            objInfo.DftAccounts.IncomeAccount = CInt(Nlz(DSInventroy.Tables(0).Rows(0)("SalesAccountRef"), 0))
            objInfo.DftAccounts.ExpenseAccount = CInt(Nlz(DSInventroy.Tables(0).Rows(0)("ExpenseAccountRef"), 0))
            ' Starts at rate 1 with the base unit; the type-specific branches below may replace
            ' both.
            objInfo.ConvRate = 1
            objInfo.UOMID = DSInventroy.Tables(0).Rows(0)("NCUnitOfMeasureID")
            objInfo.Desc = CStr(Nlz(DSInventroy.Tables(0).Rows(0)("PODesc"), ""))
            ' The item counts as a configurable BOM only when HasKit is set and the type is BOM or
            ' Job.
            objInfo.IsConfigurableBOM = DSInventroy.Tables(0).Rows(0)("HasKit") And (objInfo.ItemType_Renamed = NC_ItemType.NC_ItemType_BOM Or objInfo.ItemType_Renamed = NC_ItemType.NC_ItemType_Job)
            ' True whenever the row carries a nonzero PriceLevelID.
            objInfo.HasVolumePrice = IIf(Nlz(DSInventroy.Tables(0).Rows(0)("PriceLevelID"), 0) = 0, False, True)

            ' Custom field values come from the same dataset and are stored against this instance.
            objFlds.LoadValues(DSInventroy, CustomFieldTable, Me)

            ' A work order context is detected from objShare's runtime type, not from TranType. It
            ' rejects items whose group is not "Is Used" and rejects groups and jobs. It then uses
            ' the usage unit and factor, with cost taken from PurchaseCost.
            If TypeName(objShare) = "WorkOrder" Then
                If Not Nlz(DSInventroy.Tables(0).Rows(0)("IsUsed"), False) Then
                    RaiseError(548, MODNAME & ":" & "GetItemInfo", "The group this item belongs to is not marked as 'Is Used'")
                End If
                'Prevent Groups and Jobs from being added
                If objInfo.ItemType_Renamed = NC_ItemType.NC_ItemType_Group Or objInfo.ItemType_Renamed = NC_ItemType.NC_ItemType_Job Then
                    'Job is debatable
                    RaiseError(548, MODNAME & ":" & "GetItemInfo", "")
                End If
                objInfo.UOMID = GetUOM(DSInventroy.Tables(0).Rows(0)("NCUnitOfMeasureID"), DSInventroy.Tables(0).Rows(0)("UseUOMID"))
                objInfo.ConvRate = GetConvRate(DSInventroy.Tables(0).Rows(0)("UseFactor"))
                objInfo.Cost = GetDisplayAmount(objInfo.ConvRate, DSInventroy.Tables(0).Rows(0)("PurchaseCost"), -1, 1)
            Else
                ' The first Select only limits which item types are allowed; the second Select
                ' sets units, descriptions and prices.
                Select Case TranType
                    Case NC_TranType.NC_TranType_SalesOrder, NC_TranType.NC_TranType_Quote
                        'Only Bills of Materials and inventory parts are allowed
                        If Not objInfo.ItemType_Renamed = NC_ItemType.NC_ItemType_BOM And Not objInfo.ItemType_Renamed = NC_ItemType.NC_ItemType_InventoryPart Then
                            RaiseError(548, MODNAME & ":" & "GetItemInfo", "")
                        End If
                    Case NC_TranType.NC_TranType_CustReturn, NC_TranType.NC_TranType_MRO
                        'Only Bills of Materials and inventory parts are allowed
                        If Not objInfo.ItemType_Renamed = NC_ItemType.NC_ItemType_BOM And Not objInfo.ItemType_Renamed = NC_ItemType.NC_ItemType_InventoryPart Then
                            RaiseError(548, MODNAME & ":" & "GetItemInfo", "")
                        End If
                        objInfo.StandardCost = CDbl(Nlz(DSInventroy.Tables(0).Rows(0)("AvgCost"), 0))
                End Select

                Select Case TranType
                    ' Select Case takes the first matching case, so a WO transaction follows this
                    ' sales path even though WO is also listed in the purchase case.
                    Case NC_TranType.NC_TranType_SalesOrder, NC_TranType.NC_TranType_CustReturn, _
                        NC_TranType.NC_TranType_Quote, NC_TranType.NC_TranType_Shipping, NC_TranType.NC_TranType_WO, NC_TranType.NC_TranType_MRO, NC_TranType.NC_TranType_MRS
                        If Not Nlz(DSInventroy.Tables(0).Rows(0)("IsSold"), False) Then
                            RaiseError(548, MODNAME & ":" & "GetItemInfo", "The group this item belongs to is not marked as 'Is Sold'")
                        End If
                        ' On sales orders and quotes, a kit item is rejected unless the caller
                        ' passes AddingConfigurableBom.
                        If DSInventroy.Tables(0).Rows(0)("HasKit") And Not AddingConfigurableBom And (TranType = NC_TranType.NC_TranType_SalesOrder Or TranType = NC_TranType.NC_TranType_Quote) Then
                            RaiseError(548, MODNAME & ":" & "GetItemInfo", "A kit must be added through the AddKit method")
                        End If
                        ' Returns and shipments reject group and job items, matching the work
                        ' order and purchase rules.
                        If (TranType = NC_TranType.NC_TranType_CustReturn Or TranType = NC_TranType.NC_TranType_Shipping) And _
                        (objInfo.ItemType_Renamed = NC_ItemType.NC_ItemType_Group Or objInfo.ItemType_Renamed = NC_ItemType.NC_ItemType_Job) Then
                            RaiseError(548, MODNAME & ":" & "GetItemInfo", "")
                        End If
                        ' Sales unit and conversion rate; cost, standard price and standard cost
                        ' below are all scaled by this rate.
                        objInfo.ConvRate = GetConvRate(DSInventroy.Tables(0).Rows(0)("SOConvRate"))
                        objInfo.UOMID = GetUOM(DSInventroy.Tables(0).Rows(0)("NCUnitOfMeasureID"), DSInventroy.Tables(0).Rows(0)("SOUOM"))
                        objInfo.Cost = GetDisplayAmount(objInfo.ConvRate, DSInventroy.Tables(0).Rows(0)("AvgCost"), FX, 1)
                        objInfo.Desc = CStr(Nlz(DSInventroy.Tables(0).Rows(0)("SODesc"), ""))
                        ' MRO and MRS lines skip the customer alias lookup.
                        If TranType <> NC_TranType.NC_TranType_MRO And TranType <> NC_TranType.NC_TranType_MRS Then
                            'ICID -not for Kit components
                            sSQL = "select top 1 customerdescription, icid from itemcustomer where customerid=" & CustomerOrVendorID & " and itemid=" & ItemID
                            ' A given AliasPartNoID pins the lookup to that alias. Otherwise "top
                            ' 1 ... order by icid desc" picks the customer's highest icid for the
                            ' item.
                            If AliasPartNoID > 0 Then
                                sSQL = sSQL & " and icid=" & AliasPartNoID
                            End If
                            sSQL = sSQL & " order by icid desc "
                            Dim DSAlias As DataSet = SQLHelper.GetDataSet(sSQL, Nothing, Nothing, Nothing, True)
                            If DSAlias.Tables(0).Rows.Count > 0 Then
                                'ItemDescription
                                If objPrefs.GetValue("EnableSampleTracking", False) Then
                                    objInfo.Desc = CStr(Nlz(DSAlias.Tables(0).Rows(0)("customerdescription"), ""))
                                End If
                                objInfo.AliasPartNoID = DSAlias.Tables(0).Rows(0)("icid")
                            End If
                        End If
                        objInfo.StandardPrice = GetDisplayAmount(objInfo.ConvRate, DSInventroy.Tables(0).Rows(0)("Price"), FX, 1)
                        objInfo.StandardCost = GetDisplayAmount(objInfo.ConvRate, DSInventroy.Tables(0).Rows(0)("PurchaseCost"), FX, 1)
                        ' MRO and MRS lines are priced at the standard price; all other sales
                        ' types get a customer- and currency-specific price from sp_GetPrice.
                        If TranType = NC_TranType.NC_TranType_MRO Or TranType = NC_TranType.NC_TranType_MRS Then
                            objInfo.Price = objInfo.StandardPrice
                        Else
                            ' With no currency passed in, the session's FX currency is used; its
                            ' rate goes through FixFX before it is placed in the call.
                            If currency Is Nothing Then
                                currency = objShare.FX
                            End If
                            DS = SQLHelper.GetDataSet("exec sp_GetPrice " & objInfo.ItemID & ",1," & CustomerOrVendorID & "," & currency.ID & "," & FixFX(currency.ExchangeRate, NCDataTypes.NC_FX.NC_ConvertToUS), Nothing, Nothing, Nothing, True)
                            ' Reads the first row of sp_GetPrice's result and scales it by the
                            ' sales conversion rate and FX.
                            objInfo.Price = GetDisplayAmount(objInfo.ConvRate, DS.Tables(0).Rows(0)("Price"), FX, 1)
                        End If

                    ' Purchase-side types reject items whose group is not "Is Purchased", as well
                    ' as groups and jobs.
                    Case NC_TranType.NC_TranType_PO, NC_TranType.NC_TranType_WO, NC_TranType.NC_TranType_RFP, NC_TranType.NC_TranType_CreditMemo
                        If Not Nlz(DSInventroy.Tables(0).Rows(0)("IsPurchased"), False) Then
                            RaiseError(548, MODNAME & ":" & "GetItemInfo", "The group this item belongs to is not marked as 'Is Purchased'")
                        End If
                        If objInfo.ItemType_Renamed = NC_ItemType.NC_ItemType_Group Or objInfo.ItemType_Renamed = NC_ItemType.NC_ItemType_Job Then
                            RaiseError(548, MODNAME & ":" & "GetItemInfo", "")
                        End If
                        objInfo.ConvRate = GetConvRate(DSInventroy.Tables(0).Rows(0)("POConvRate"))
                        objInfo.UOMID = GetUOM(DSInventroy.Tables(0).Rows(0)("NCUnitOfMeasureID"), DSInventroy.Tables(0).Rows(0)("POUOM"))
                        ' Default cost is PurchaseCost scaled by the purchase rate and then run
                        ' through GetDisplayFX with FX.
                        objInfo.Cost = GetDisplayFX(GetDisplayAmount(objInfo.ConvRate, DSInventroy.Tables(0).Rows(0)("PurchaseCost"), -1, 1), FX)
                        ' A non-null VendorID means the procedure found a vendor record. Its Cost,
                        ' OrderIncrement and MinOrder then replace the defaults.
                        If Not IsDBNull(DSInventroy.Tables(0).Rows(0)("VendorID")) Then
                            objInfo.Cost = GetDisplayAmount(objInfo.ConvRate, DSInventroy.Tables(0).Rows(0)("Cost"), -1, 1)
                            objInfo.OrderIncrement = DSInventroy.Tables(0).Rows(0)("OrderIncrement")
                            objInfo.MinOrder = DSInventroy.Tables(0).Rows(0)("MinOrder")
                        Else
                            ' With no vendor record, LimitItemsByVendor blocks the item only on
                            ' purchase orders; RFP, WO and credit memo still pass.
                            If CBool(objPrefs.GetValue("LimitItemsByVendor", False)) And TranType = NC_TranType.NC_TranType_PO Then
                                RaiseError(548, MODNAME & ":" & "GetItemInfo", "Item " & objInfo.NameNumber & " does not have the current vendor listed as one of its preferred vendors.")
                            End If
                        End If
                End Select
            End If
            If Not objShare Is Nothing Then
                If objShare.TranType = NC_TranType.NC_TranType_Adjustment Then
                    sILC = LocID
                    LDT = objShare.AdjDate
                End If
            End If

            ' Available quantity is filled only for sales orders, quotes, work orders and
            ' shipments; other types leave it unset.
            If TranType = NC_TranType.NC_TranType_SalesOrder Or _
            TranType = NC_TranType.NC_TranType_Quote Or _
            TranType = NC_TranType.NC_TranType_WO Or _
            TranType = NC_TranType.NC_TranType_Shipping Then

                ' Shipments check quantity available to ship; the other three types check quantity
                ' available to sell.
                Dim [cType] As NC_CheckQtyType = NC_CheckQtyType.NC_AvailableToSell
                If TranType = NC_TranType.NC_TranType_Shipping Then
                    [cType] = NC_CheckQtyType.NC_AvailableToShip
                End If

                ' For work orders, the CheckAvailableOnWOPick preference decides the availability
                ' flag; the other types always pass True.
                Dim bCheckAvailOnWoPick As Boolean = IIf(TranType = NC_TranType.NC_TranType_WO, CBool(objPrefs.GetValue("CheckAvailableOnWOPick", False)), True)

                ' The raw available quantity is converted into the line's unit through ConvRate,
                ' so it matches the unit chosen above.
                objInfo.Available = GetDisplayQty(objInfo.ConvRate, GetAvailForObject(ItemID, [cType], Nothing, objPrefs, LocID, Nothing, bCheckAvailOnWoPick), 1)
            End If

            Return objInfo
        Catch ex As Exception
            ' Rethrows with the original stack, so callers see error 526 or 548 unchanged after
            ' Finally closes the connection.
            Throw
        Finally
            SQLHelper.CloseConnection()
        End Try
    End Function

    ''' <summary>
    ''' Throws "Session expired." when the ticket is not a live session; colCF is created before
    ''' that check.
    ''' </summary>
    Friend Sub New(ByVal Ticket As String, CoPrefs As CompanyPreference, CustFlds As CustomFields)
        colCF = New Collection
        If Not App.Sessions.Contains(Ticket) Then Throw New Exception("Session expired.")
        TicketField = Ticket
        objPrefs = CoPrefs
        objFlds = CustFlds
        ' The session entry is cast to SessionObjects; objShare is the only value taken from it.
        Dim so As SessionObjects = CType(App.Sessions(TicketField), SessionObjects)

        objShare = so.objShare
    End Sub


    ''' <summary>
    ''' Default property, so item("Name") reads or writes a custom field through objFlds, using
    ''' colCF and the item inventory table.
    ''' </summary>
    Default Public Property CustomField(ByVal FieldName As String) As Object
        Get
            Return objFlds.GetValue(colCF, FieldName, CustomFieldTable)
        End Get
        Set(ByVal Value As Object)
            objFlds.SetValue(colCF, FieldName, CustomFieldTable, Value)
        End Set

    End Property

    ''' <summary>
    ''' Returns the same collection that the default property updates, so changes made through
    ''' either path are visible in both.
    ''' </summary>
    Friend ReadOnly Property CustomFieldCollection() As Collection
        Get
            Return colCF
        End Get
    End Property
End Class
