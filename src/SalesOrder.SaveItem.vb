' Saves one sales order line item and its child records, and also holds the SalesOrder
' constructors, batch order creation and a customer credit check. SaveItem finds or creates the
' line's DataRow in the adapter's table and fills it from the OrderLineItem. It pushes the row
' through the adapter, then rewrites BOM config rows, ship-document display orders, ship dates,
' dependencies and ship-to locations with direct SQL on the given Conn and Tran. The two
' RowUpdated handlers copy the new identity into SOICntr after an insert, and which one is
' attached depends on whether both Conn and Tran were supplied. CheckCreditLimit takes the
' customer's limit and balance, subtracts open and uninvoiced amounts, and returns the credit
' still available.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports dbSQampBase
Imports AOSecurity
Imports AOSec_NET.clsExternalAuthenticator

Partial Public Class SalesOrder

    ''' <summary>
    ''' DispOrd is the line's new display order and i.PrevLineNo the one it was stored under before.
    ''' An i.Index of 0 means the line has no tblSalesOrderItem row yet.
    ''' </summary>
    Private Sub SaveItem(ByRef apdSOI As SqlDataAdapter, ByRef dsSOI As DataSet, ByRef i As OrderLineItem, ByRef DispOrd As Integer, Optional ByVal Conn As SqlClient.SqlConnection = Nothing, Optional ByVal Tran As SqlClient.SqlTransaction = Nothing)
        Dim PrevDispOrd As Integer = 0
        Dim BomConfig As OrderLineItemBomConfig
        Dim dbSQL As New SQLHandler.SQLHelper(False)
        Dim ShipDate As ItemShipDate
        Dim cmd As String
        Dim ShipTo As ItemShipTo
        Dim Dependents() As DataRow
        Dim NewRow As Boolean
        Dim dr As DataRow
        Dim objDep As Dep

        Dim shipToD As DataSet

        Dim x As Integer, y As Integer
        Dim ShipDateD As DataSet

        ' If the Line Item is a configurable BOM, we'll need to remove the old items from the BomConfig table before revising.
        If i.IsConfigurableBOM Then
            ' Don't make the call if this is not a revise from order.
            If i.PrevLineNo > 0 Then
                ' BOM config rows are keyed by display order, so the rows under the previous
                ' number are deleted here. They are reinserted under DispOrd only after the
                ' adapter update succeeds.
                cmd = " DELETE FROM tblSalesOrderItemBOMConfig WHERE SOISOID=" & _
                mDocNo & " AND SOISOTranTypeID=" & mTranType & _
                " AND SOIItemID=" & i.ItemID & " AND SOIDisplayOrder=" & i.PrevLineNo
                dbSQL.ExecNonQuery(cmd, Conn, Tran)
            End If
        End If

        ' An existing line is located by SOICntr within the adapter's loaded table. An Index of 0,
        ' or one not found there, gets a new row, which is added to the table only after every
        ' column is filled.
        Dim dsView As DataView = dsSOI.Tables(0).DefaultView
        NewRow = False
        If i.Index = 0 Then
            dr = dsView.Table.NewRow
            NewRow = True
        Else
            Dependents = dsView.Table.Select("SOICntr=" & i.Index)
            If Dependents.Length = 0 Then
                dr = dsView.Table.NewRow
                NewRow = True
            Else
                dr = Dependents(0)
            End If
        End If

        dr("SOISOID") = mDocNo
        dr("SOISOTranTypeID") = mTranType
        dr("SOIItemID") = i.ItemID
        dr("SOIDisplayOrder") = DispOrd
        dr("SOIDescription") = i.Description
        dr("SOIUOMID") = i.UOM
        dr("SOIConversionRate") = i.ConversionRate
        ' Price, standard price and standard cost all pass through GetSaveAmount with the same
        ' line conversion rate and order exchange rate, so they are stored on one basis.
        dr("SOIPrice") = GetSaveAmount(i.ConversionRate, i.Price, mFX.ExchangeRate, 1)
        dr("SOIComment") = i.Comment
        dr("SOITargetTranID") = cDAL.Ztn(i.Depedency.DocNo, False, Nothing)
        dr("SOITargetTranType") = cDAL.Ztn(i.Depedency.TranType, False, Nothing)
        dr("SOITargetTranSeqNo") = cDAL.Ztn(i.Depedency.LineNo, False, Nothing)
        dr("SOIIsCleared") = i.IsCleared
        dr("SOIMatrixID") = cDAL.Ztn(i.StyleMatrixID, False, Nothing)
        dr("SOIClassId") = cDAL.Ztn(i.Class_Renamed, False, Nothing)
        dr("AliasPartNoID") = cDAL.Ztn(i.AliasPartNoID, False, Nothing)
        ' The item's DisplayOrder takes the new number here, and PrevLineNo takes it at the end of
        ' a successful save, so the next save compares against it.
        i.DisplayOrder = DispOrd
        dr("SOISalesTaxCode") = cDAL.Ztn(i.SalesTaxCode, False, Nothing)
        dr("SOIIsTaxable") = i.IsTaxable
        dr("SOIStateTaxRate") = cDAL.Ztn(i.SalesTaxCodeObject.StateTaxRate, False, Nothing)
        dr("SOIFedTaxRate") = cDAL.Ztn(i.SalesTaxCodeObject.FedTaxRate, False, Nothing)
        dr("SOIStdPrice") = GetSaveAmount(i.ConversionRate, i.StandardPrice, mFX.ExchangeRate, 1)
        dr("SOIStdCost") = GetSaveAmount(i.ConversionRate, i.StandardCost, mFX.ExchangeRate, 1)
        dr("SOICustomerNum") = i.CustomerPartNo
        ' Kit columns are written only when KitID is nonzero. Component and selection IDs are
        ' skipped for configurable BOM lines, whose components go into tblSalesOrderItemBOMConfig
        ' with their KitCompID.
        If i.KitID <> 0 Then
            dr("KitItemID") = i.KitID
            dr("KitGroupID") = i.KitGroupID
            If Not i.IsConfigurableBOM Then
                dr("KitComponentID") = i.KitComponentID
                dr("KitSelectionID") = i.KitSelectionID
            End If
        End If
        objFlds.SaveValues(dr, i.CustomFieldTable, i)
        ' An existing row is already in the table and its edits mark it modified, so only a new
        ' row is added.
        If NewRow Then dsView.Table.Rows.Add(dr)

        ' With both Conn and Tran, OnRowUpdatedSaveItem reads the identity through SaveConn and
        ' SaveTran. Otherwise OnRowUpdated_SaveItem is used. Either one writes SOICntr on inserted
        ' rows, and that value is read back below.
        If Not Conn Is Nothing And Not Tran Is Nothing Then
            AddHandler apdSOI.RowUpdated, AddressOf OnRowUpdatedSaveItem
        Else
            AddHandler apdSOI.RowUpdated, AddressOf OnRowUpdated_SaveItem
        End If


        Try
        ' A False result from Update_Adapter aborts the save before any child rows are touched.
        If Not dbSQL.Update_Adapter(apdSOI, dsSOI.Tables(0), Nothing, Nothing) Then
            Throw New Exception("Error in SalesOrder:SaveItem2")
        Else
            ' Shipping document items link to the line by item and display order, not by SOICntr.
            ' When a saved line moves from 3 to 5, rows pointing at 3 are repointed to 5.
            If (i.PrevLineNo <> DispOrd) And (i.Index <> 0) Then
                cmd = " UPDATE tblShipDocItem SET SDISOILDisplayOrder = " & DispOrd & _
                    " WHERE SDISOILSOID=" & mDocNo & _
                    "    AND SDISOILSOTranTypeID=" & mTranType & _
                    "    AND SDISOILItemID=" & _
                    i.ItemID & "    AND SDISOILDisplayOrder=" & i.PrevLineNo
                dbSQL.ExecNonQuery(cmd, Conn, Tran)
            End If
            ' Insert modified BOM Items into BomConfig table.
            If i.IsConfigurableBOM Then
                ' The stored Qty is the per-unit BOM quantity times the line's QtyOrdered, so 2
                ' per unit on an order of 10 stores 20.
                For j As Short = 1 To i.BOMConfigCount
                    BomConfig = i.BOMConfig(j)
                    cmd = " INSERT INTO tblSalesOrderItemBOMConfig " & _
                    " (SOISOID, SOISOTranTypeID, SOIItemID, SOIDisplayOrder, BOMCompID, KitCompID, Qty, Price, ItemID, SOIStdPrice, SOIStdCost) " & _
                    " VALUES (" & DocNo & "," & TranType & "," & i.ItemID & "," & DispOrd & _
                    "," & BomConfig.BOMCompID & "," & BomConfig.KitCompID & "," & _
                    BomConfig.Quantity * i.QtyOrdered & "," & GetSaveFX(BomConfig.Price, mFX.ExchangeRate) & "," & _
                    BomConfig.ItemID & "," & GetSaveFX(BomConfig.StandardPrice, mFX.ExchangeRate) & _
                    "," & GetSaveFX(BomConfig.StandardCost, mFX.ExchangeRate) & ") "
                    dbSQL.ExecNonQuery(cmd, Conn, Tran)
                Next
            End If

            ' SOICntr now holds either the identity set by the RowUpdated handler or the existing
            ' key. It is stored back so the next save finds the row by Index.
            i.Index = dr.Item("SOICntr")



            ' Removed ship dates are deleted by key before the current ones are saved. Both
            ' collections are walked 1-based.
            For x = 1 To i.ShipDates.DeletedItems.Count
                ShipDate = i.ShipDates.DeletedItems(x)

                dbSQL.ExecNonQuery("DELETE FROM tblSalesOrderShipDate WHERE SOIDCntr=" & ShipDate.Index, Conn, Tran)

            Next

            For x = 1 To i.ShipDates.Count
                ShipDate = i.ShipDates.ItemByIndex(x)
                ' sp_SaveShipDate returns the row key in the Ident column of the first row. It is
                ' written back to ShipDate.Index so a later save targets the same row.
                ShipDateD = dbSQL.GetDataSet("exec sp_SaveShipDate " & ShipDate.Index & "," & mDocNo & "," & mTranType & "," & i.ItemID & "," & DispOrd & "," & FixField(ShipDate.ShipDate, NCDataTypes.NCFieldType.ncDate), Conn, Tran)
                ShipDate.Index = ShipDateD.Tables(0).Rows(0).Item("Ident")


                ' Dependencies are retargeted only for a line that was saved before and whose
                ' display order changed. Dependencies with an Index of 0 are skipped.
                If i.PrevLineNo > 0 And i.PrevLineNo <> DispOrd Then
                    For p As Integer = 1 To ShipDate.Dependency.Count
                        objDep = ShipDate.Dependency.Item(p)
                        If objDep.Index > 0 Then
                            cmd = "UPDATE tblDependency SET TargetLineNo = " & DispOrd & " Where DepID = " & objDep.Index
                            dbSQL.ExecNonQuery(cmd, Conn, Tran)
                        End If
                    Next
                End If


                ' Deleted ship-to rows under this ship date are removed by SOILCntr before the
                ' remaining ones are saved.
                For y = 1 To ShipDate.ShipToAddr.DeletedItems.Count

                    ShipTo = ShipDate.ShipToAddr.DeletedItems.Item(y)
                    dbSQL.ExecNonQuery("DELETE FROM tblSalesOrderItemLoc WHERE SOILCntr=" & ShipTo.Index, Conn, Tran)
                Next

                For y = 1 To ShipDate.ShipToAddr.Count
                    ShipTo = ShipDate.ShipToAddr.Item2(y)
                    ' Ordered and shipped quantities are converted with the line's conversion rate
                    ' through GetSaveQty. The returned Ident becomes ShipTo.Index.
                    shipToD = _
                        dbSQL.GetDataSet("exec sp_SaveShipTo " & ShipTo.Index & "," & mDocNo & "," & mTranType & "," & i.ItemID & "," & DispOrd & "," & FixField(ShipDate.ShipDate, NCDataTypes.NCFieldType.ncDate) & "," & ShipTo.ShipToAddr & "," & GetSaveQty(i.ConversionRate, (ShipTo.QtyOrdered), 1) & "," & GetSaveQty(i.ConversionRate, (ShipTo.QtyShipped), 1) & "," & mCustomer.ID & "," & ShipTo.KitQty, Conn, Tran)
                    ShipTo.Index = shipToD.Tables(0).Rows(0).Item("Ident")
                Next y

            Next x
            ' This step is reached only when the whole save succeeds. If anything throws,
            ' PrevLineNo keeps its old value and the next save again renumbers from it.
            i.PrevLineNo = i.DisplayOrder
        End If

        Finally
        ' The connection is closed only when the caller passed neither Conn nor Tran, so a
        ' caller-owned connection stays open.
        If IsNothing(Conn) And IsNothing(Tran) Then dbSQL.CloseConnection()
        End Try
    End Sub

    Private Shared Sub OnRowUpdatedSaveItem(ByVal sender As Object, ByVal args As SqlRowUpdatedEventArgs)
        Dim Int_Ident As Integer = 0, ds As DataSet, dbSQL As SQLHelper
        If args.StatementType = StatementType.Insert Then
            If Not IsNothing(SaveConn) Then
                dbSQL = New SQLHelper(False)
            Else
                dbSQL = New SQLHelper(True)
            End If
            If Not SaveConn Is Nothing And Not SaveTran Is Nothing Then
                ds = dbSQL.GetDataSet("SELECT @@IDENTITY", SaveConn, SaveTran, Nothing, True)
            Else
                ds = dbSQL.GetDataSet("SELECT scope_Identity()", Nothing, Nothing, Nothing, True)
                dbSQL.CloseConnection()
            End If

            If Not IsNothing(ds) AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                If Integer.TryParse(ds.Tables(0).Rows(0).Item(0).ToString(), Int_Ident) = False Then
                    Int_Ident = 0
                End If
            End If
            args.Row("SOICntr") = Int_Ident
        End If
    End Sub

    ''' <summary>
    ''' Always reads scope_Identity() through a new SQLHelper(False) with no connection passed, and
    ''' closes it after setting SOICntr. A failed conversion is caught and stores 0.
    ''' </summary>
    Private Shared Sub OnRowUpdated_SaveItem(ByVal sender As Object, ByVal args As SqlRowUpdatedEventArgs)
        Dim Int_Ident As Integer = 0, ds As DataSet, dbSQL As SQLHelper
        If args.StatementType = StatementType.Insert Then
            dbSQL = New SQLHelper(False)
            ds = dbSQL.GetDataSet("SELECT scope_Identity()", Nothing, Nothing, Nothing, True)
            If Not IsNothing(ds) AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                Try

                    Int_Ident = CType(ds.Tables(0).Rows(0).Item(0).ToString(), Integer)
                Catch ex As Exception
                    Int_Ident = 0
                End Try

            End If
            args.Row("SOICntr") = Int_Ident
            dbSQL.CloseConnection()

        End If
    End Sub

    ''' <summary>
    ''' Only the preferences are set here; no session is checked and Class_Initialize_Renamed is not
    ''' run.
    ''' </summary>
    Public Sub New(ByVal preferences As CompanyPreference)
        mobjPrefs = preferences
    End Sub

    ''' <summary>
    ''' Delegates to the session constructor, then sets the transaction type and marks the order
    ''' new.
    ''' </summary>
    Public Sub New(ByVal Ticket As String, ByVal CoPrefs As CompanyPreference, ByVal CustFlds As CustomFields, ByVal TransactionType As NCDataTypes.NC_TranType)
        Me.New(Ticket, CoPrefs, CustFlds)
        TranType = TransactionType
        mIsNew = True
    End Sub

    Public Sub New(ByVal Ticket As String, ByVal CoPrefs As CompanyPreference, ByVal CustFlds As CustomFields)

        Dim objSess As SessionObjects

        ' The ticket must be a key in App.Sessions. The user is then taken from that session
        ' object.
        If Not App.Sessions.Contains(Ticket) Then Throw New Exception("Session expired.")

        TicketField = Ticket

        objSess = CType(App.Sessions(TicketField), SessionObjects)

        objUser = objSess.objUser

        mobjPrefs = CoPrefs
        mobjFlds = CustFlds

        Class_Initialize_Renamed()
    End Sub

    ''' <summary>
    ''' The order is saved before approval and hold are checked, so it stays saved even when one of
    ''' those exceptions is thrown. A failed save returns Nothing.
    ''' </summary>
    Public Function BatchCreateOrders(ByRef OrderTranType As NCDataTypes.NC_TranType, Optional ByRef Items As Object = Nothing) As Req
        Dim objReq As Req
        If Not Save() Then
            BatchCreateOrders = Nothing
        Else
            If Not mIsApproved Then
                Throw New Exception("Batch orders cannot be created if the sales order is not approved.")
            End If
            If mIsCreditHold Then
                Throw New Exception("Batch orders cannot be created if the sales order is on hold.")
            End If

            objReq = New Req(TicketField, mobjPrefs, mobjFlds)
            objReq.LoadFromSalesOrder(Me, OrderTranType, Items)
            BatchCreateOrders = objReq

            objReq = Nothing
        End If
    End Function

    ''' <summary>
    ''' A customer ID of 0, or any transaction type other than a sales order, throws before any
    ''' query runs.
    ''' </summary>
    Public Function CheckCreditLimit(Optional ByRef ApproveOrder As Boolean = False) As NCDataTypes.CreditCheckResults
        Dim dbSql As New SQLHelper
        Dim ds As DataSet, strSQL As String
        Dim Result As NCDataTypes.CreditCheckResults
        Try
            If mCustomer.ID = 0 Then
                Throw New Exception("CheckCreditLimit :- No customer!")
            End If

            If Me.TranType <> NCDataTypes.NC_TranType.NC_TranType_SalesOrder Then
                Throw New Exception("CheckCreditLimit : Invalid Tran Type")
            End If

            strSQL = " SELECT ListID, FullName, CreditLimit, TimeModified, TotalBalance " & _
                "FROM CUstomer WHERE NCCustomerID = " & mCustomer.ID

            ds = dbSql.GetDataSet(strSQL)
            If DsTableHasRows(ds) Then
                ' If no customer row is found, the balance, limit and date keep their default zero
                ' values.
                Result.ARBalance = ds.Tables(0).Rows(0)("TotalBalance")
                Result.CreditLimit = Nlz(ds.Tables(0).Rows(0)("CreditLimit"), 0)
                Result.LastModDate = ds.Tables(0).Rows(0)("TimeModified")
            End If
            ' Sums unshipped quantity times price over uncleared lines of this customer's other
            ' orders, excluding this order. Item locations are joined to items on order, type,
            ' item and display order.
            strSQL = " SELECT Sum(([SOILQuantity]-[SOILShipped])*[SOIPrice]) AS OpenAmount " & _
                "FROM (tblSalesOrderItemLoc INNER JOIN tblSalesOrderItem ON (tblSalesOrderItemLoc.SOILSOIDisplayOrder = tblSalesOrderItem.SOIDisplayOrder) AND (tblSalesOrderItemLoc.SOILSOIItemID = tblSalesOrderItem.SOIItemID) AND (tblSalesOrderItemLoc.SOILSOTranTypeID = tblSalesOrderItem.SOISOTranTypeID) AND (tblSalesOrderItemLoc.SOILSOID = tblSalesOrderItem.SOISOID)) INNER JOIN tblSalesOrder ON (tblSalesOrderItem.SOISOTranTypeID = tblSalesOrder.SOTranTypeID) AND (tblSalesOrderItem.SOISOID = tblSalesOrder.SOID) " & _
                " Where NOT (tblSalesOrderItem.SOISOID = " & mDocNo & _
                " AND tblSalesOrderItem.SOISOTranTypeID = " & mTranType & _
                ") AND tblSalesOrderItem.SOIIsCleared= 0 " & _
                " GROUP BY tblSalesOrder.SOCustomerID HAVING tblSalesOrder.SOCustomerID=" & mCustomer.ID

            '--- Open Sales order -----

            ds = dbSql.GetDataSet(strSQL)
            If DsTableHasRows(ds) Then
                Result.OpenOrders = ds.Tables(0).Rows(0).Item(0)
            End If

            ' Counts shipping documents with no target transaction as shipped but not invoiced,
            ' summed as quantity times price for this customer.
            strSQL = " SELECT Sum([SDIQuantity]*[SDIPrice]) AS OpenAmount " & _
                " FROM tblShipDoc INNER JOIN tblShipDocItem ON (tblShipDoc.SDTranType = tblShipDocItem.SDISDTranTypeID) AND (tblShipDoc.SDID = tblShipDocItem.SDISDID) " & _
                " WHERE tblShipDoc.SDTargetTranID Is Null " & _
                " GROUP BY tblShipDoc.SDCustomerID HAVING tblShipDoc.SDCustomerID=" & mCustomer.ID

            ds = dbSql.GetDataSet(strSQL)
            If DsTableHasRows(ds) Then
                Result.SDNotInvoiced = ds.Tables(0).Rows(0).Item(0)
            End If

            ' The tran type was checked above, so the IIf always takes OpenAmount(True). For
            ' example, with limit 10000, OpenAmount(True) 1500, AR 3000, other orders 2000,
            ' uninvoiced 500 and OpenAmount(False) 200, the available credit is 2800.
            Result.CreditAvailable = Result.CreditLimit - IIf(Me.TranType = NCDataTypes.NC_TranType.NC_TranType_SalesOrder, Me.OpenAmount(True), 0) - Result.ARBalance - Result.OpenOrders - Result.SDNotInvoiced - Me.OpenAmount(False)

            Return Result

        Catch ex As Exception
            Throw
        Finally
            ' The helper's connection is closed on both success and rethrown failure.
            dbSql.CloseConnection()
        End Try
    End Function
End Class
