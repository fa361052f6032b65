' Turns open order lines for one name into fill lines for a shipping, customer return, bill or
' credit memo transaction. The ticketed constructor checks the session, keeps the preferences and
' custom fields, and creates an empty FillLineItems that points back to this list. Load runs one
' stored procedure that returns two result sets. The first maps source columns to custom fields;
' the second gives one row per order line, which becomes an item in m_Items, and that same
' collection is returned.
Option Strict Off
Option Explicit On
Imports NCDataTypes
Imports System.Data.SqlClient
Imports NCEncryptions
Imports System.Math
Public Class OrderLineAddList
    Implements System.Collections.IEnumerable
    Const MODNAME As String = "OrderLineAddList"
    Private m_Items As FillLineItems
    Private m_TranType As NC_TranType
    Private m_Ticket As String
    Private m_objPrefs As CompanyPreference
    Private m_objFlds As CustomFields
    Private objUser As User

    Public Sub New()
    End Sub

    Public ReadOnly Property TranType() As NC_TranType
        Get
            TranType = m_TranType
        End Get
    End Property

    Public ReadOnly Property Items() As FillLineItems
        Get
            Items = m_Items
        End Get
    End Property

    Private Sub Class_Initialize_Renamed()
        Clear()
    End Sub

    ''' <summary>
    ''' Throws if the ticket is not a live session. Preferences and fields must be stored before
    ''' Class_Initialize_Renamed, because Clear passes them to the new FillLineItems.
    ''' </summary>
    Public Sub New(ByVal Ticket As String, ByVal CoPrefs As CompanyPreference, ByVal CustFlds As CustomFields)
        If App.Sessions.Contains(Ticket) = False Then
            Throw New System.Exception("Session expired.")
        End If
        m_Ticket = Ticket
        Dim s As SessionObjects = App.Sessions.Item(m_Ticket)
        objUser = s.objUser

        m_objPrefs = CoPrefs
        m_objFlds = CustFlds
        Class_Initialize_Renamed()
    End Sub

    
    ''' <summary>
    ''' Swaps in a fresh collection that shares this list's ticket, preferences and custom fields,
    ''' then sets Parent so items can reach back to this list.
    ''' </summary>
    Private Sub Clear()
        m_Items = Nothing
        m_Items = New FillLineItems(m_Ticket, m_objPrefs, m_objFlds)
        m_Items.Parent = Me
    End Sub

    
    Private Sub Class_Terminate_Renamed()
        m_Items = Nothing
    End Sub

    

    ''' <summary>
    ''' Enumerating this list enumerates m_Items directly.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = m_Items.GetEnumerator
    End Function

    Public Function Contains(ByRef Index As Object) As Boolean
        Contains = m_Items.colItems.Contains(Index)
    End Function

    ''' <summary>
    ''' FX defaults to 1 and converts amounts on the sales side. LocID is sent to the procedure only
    ''' for bills and credit memos.
    ''' </summary>
    Public Function Load(ByVal TranType As NC_TranType, ByVal NameID As Long, Optional ByVal ShiptoID As Long = 0, Optional ByVal FX As Double = 1, Optional ByVal LocID As Long = 10) As FillLineItems
        Const PROCNAME As String = "Load"
        Dim colFrom As New Collection
        Dim colTo As New Collection
        m_TranType = TranType
        Dim SQL As String = GetSQL(TranType, NameID, ShiptoID, LocID)
        Dim oSQL As New SQLHelper
        Dim dr As SqlDataReader = oSQL.GetDataReader(SQL)
        Try

        Dim lineitem As FillLineItem
        Dim di As DependencyInfo
        Dim sFromField As String

        ' The first result set gives FromField/ToField pairs. Both collections are keyed by the
        ' field name, so a repeated name makes Add throw. colFrom and colTo stay aligned by
        ' position.
        While dr.Read
            sFromField = dr.Item("FromField").ToString
            colFrom.Add(sFromField, sFromField)
            sFromField = dr.Item("ToField").ToString
            colTo.Add(sFromField, sFromField)
        End While

        dr.NextResult()

        While dr.Read
            ' Shipping and customer returns read the sales-side columns, including price. Every
            ' other type reads the purchase-side columns and gets no price.
            If TranType = NC_TranType.NC_TranType_CustReturn Or _
                            TranType = NC_TranType.NC_TranType_Shipping Then
                lineitem = m_Items.AddLine(0, dr.Item("SOIDescription").ToString, 0, 0, 0, 0, , 0)
                lineitem.UOM = dr("SOIUOMID")
                lineitem.ConversionRate = dr("SOIConversionRate")
                lineitem.Price = GetDisplayAmount(lineitem.ConversionRate, dr("SOIPrice"), FX)
                di.ShiptoID = dr("SOILAddSeqNo")
            Else
                lineitem = m_Items.AddLine(0, dr.Item("POIDescription").ToString, 0, 0, 0, 0, , 0)
                lineitem.UOM = dr("POIUOMID")
                lineitem.ConversionRate = dr("POIConversionRate")
            End If
            lineitem.ItemType = dr("NCItemTypeID")
            ' Only counted item types get a bin. The row's DefaultBin is both added to FillBins
            ' and marked as its default.
            If IsItemCounted(lineitem.ItemType) Then
                lineitem.FillBins.Add(dr.Item("DefaultBin"))
                lineitem.FillBins.DefaultBin = dr("DefaultBin")
            End If
            If IsCustomerTranType(TranType) Then
                ' A null average cost becomes 0 and is converted with -1 in place of the FX rate.
                ' Standard cost and price use the caller's FX.
                lineitem.Cost = GetDisplayAmount(lineitem.ConversionRate, Nlz(dr("AverageCost"), 0), -1)
                lineitem.StandardCost = GetDisplayAmount(lineitem.ConversionRate, dr("SOIStdCost"), FX)
                lineitem.StandardPrice = GetDisplayAmount(lineitem.ConversionRate, dr("SOIStdPrice"), FX)
                lineitem.StyleMatrixID = Nlz(dr("SOIMatrixID"), 0)
                lineitem.IsTaxable = Nlz(dr("SOIIsTaxable"), False)
                lineitem.SalesTaxCode = Nlz(dr("SOISalesTaxCode"), 0)
            Else
                ' On this branch the row's own rate replaces FX, with null giving 1, so the FX the
                ' caller passed is not used for cost.
                FX = Nlz(dr("POFXRate"), 1)
                lineitem.Cost = GetDisplayAmount(lineitem.ConversionRate, dr("POICostPer"), FX)
            End If

            ' The order reference is filled from the same columns for every transaction type.
            ' ShiptoID here overwrites the value set earlier from the same column.
            di.DocNo = dr("SOILSOID")
            di.TranType = dr("SOILSOTranTypeID")
            di.LineNo = dr("SOILSOIDisplayOrder")
            di.ShipDate = dr("SOILSOIDShipDate")
            di.ShiptoID = dr("SOILAddSeqNo")
            lineitem.OrderRef = di
            lineitem.ItemID = dr("SOILSOIItemID")
            lineitem.IsSerialized = dr("HasLotSer")
            lineitem.QtyOrdered = GetDisplayQty(lineitem.ConversionRate, dr("SOILQuantity"))
            lineitem.NameNumber = dr("FullName")
            lineitem.ShippedPrev = GetDisplayQty(lineitem.ConversionRate, dr("SOILShipped"))
            lineitem.Available = GetDisplayQty(lineitem.ConversionRate, dr("Available"))

            Dim iField As Integer
            ' For mapping i, the row column named colFrom(i) is read, with null becoming an empty
            ' string, and written to custom field colTo(i). For example, with two mappings, column
            ' colFrom(2) fills field colTo(2).
            For iField = 1 To colFrom.Count
                Dim sValue As String = Nlz(dr.Item(colFrom.Item(iField)), "")
                lineitem.CustomField(colTo.Item(iField)) = sValue
            Next
        End While
        Finally
            ' Runs even if reading throws, so the reader and its connection are always released.
            dr.Close()
            oSQL.CloseConnection()
        End Try
        dr = Nothing

        colFrom = Nothing
        colTo = Nothing
        Return m_Items
    End Function

    Private Function GetSQL(ByVal TranType As NC_TranType, ByVal NameID As Long, ByVal ShiptoID As Long, ByVal LocID As Long) As String
        Select Case TranType
            Case NC_TranType.NC_TranType_Shipping, NC_TranType.NC_TranType_CustReturn
                ' Builds the call as text, with ShiptoID passed through mZTN. Any other
                ' transaction type gets an empty string.
                GetSQL = "exec sp_LoadOrderLineAddList " & TranType & "," & NameID & "," & mZTN(ShiptoID, True)
            Case NC_TranType.NC_TranType_Bill, NC_TranType.NC_TranType_CreditMemo
                GetSQL = "exec sp_LoadOrderLineAddList " & TranType & "," & NameID & "," & mZTN(ShiptoID, True) & "," & mZTN(LocID, True)
            Case Else
                GetSQL = ""
        End Select
    End Function
End Class
