Imports PriteNex.cDAL
Imports System.Data.SqlClient

<Serializable(), _
System.Runtime.InteropServices.ProgID("ItemInfoList_NET.ItemInfoList")> Public Class ItemInfoList

    'current status of the item

    Const MODNAME As String = "ItemInfoList"

    Private mItemID As Integer                                  '++
    Private mStatus As Object                                   '++
    Private mLots As Object                                     '++
    Private mVendors As Object                                  '++
    Private mOnOrder As Object                                  '++
    Private mRelations As Object                                '++
    Private mRequired As Object                                 '++
    Private mTransactions As Object                             '++
    Private mOrdered As Double                                  '++
    Private mTotAvailable As Double                             '++
    Private mYTDSales As Double                                 '++
    Private mYTDPurchases As Double                             '++
    Private mYTDSoldUnits As Double                             '++
    Private mYTDPurchasedUnits As Double                        '++
    Private mETA As String                                      '++
    Private mFullName As String
    Private mSalesDesc As String                                '++
    Private mUOM As String
    Private mPrice As Double

    Public ReadOnly Property Price() As Double
        Get
            Price = mPrice
        End Get
    End Property

    Public ReadOnly Property UOM() As String
        Get
            UOM = mUOM
        End Get
    End Property

    Public ReadOnly Property SalesDesc() As String              '++
        Get
            SalesDesc = mSalesDesc
        End Get
    End Property

    Public ReadOnly Property FullName() As String               '++
        Get
            FullName = mFullName
        End Get
    End Property

    Public ReadOnly Property ETA() As String                    '++
        Get
            ETA = mETA
        End Get
    End Property

    Public ReadOnly Property ItemID() As Integer                '++
        Get
            ItemID = mItemID
        End Get
    End Property

    Public ReadOnly Property SoldUnits() As Double              '++
        Get
            SoldUnits = mYTDSoldUnits
        End Get
    End Property

    Public ReadOnly Property PurchasedUnits() As Double         '++
        Get
            PurchasedUnits = mYTDPurchasedUnits
        End Get
    End Property

    Public ReadOnly Property OnOrder() As Double                '++
        Get
            OnOrder = mOrdered
        End Get
    End Property

    Public ReadOnly Property Available() As Double              '++
        Get
            Available = mTotAvailable
        End Get
    End Property

    Public ReadOnly Property YTDSales() As Double               '++
        Get
            YTDSales = mYTDSales
        End Get
    End Property

    Public ReadOnly Property YTDPurchases() As Double           '++
        Get
            YTDPurchases = mYTDPurchases
        End Get
    End Property

    Public ReadOnly Property StatusList() As Object
        Get
            StatusList = mStatus
        End Get
    End Property

    ''' <summary>
    ''' Loads status rows and year-to-date figures for one item, counted from the start of the
    ''' company's fiscal year.
    ''' </summary>
    Public Sub load(ByRef NewItemID As Integer)             '++

        'sets the item that we are to use
        Dim conn As SQLHelper
        conn = New SQLHelper        'open the connect for all my queries
        Dim dsEnum As DataSet
        Dim strDate As String
        Dim MEDate As Date
        Dim sngMonthEnd As Single

        mItemID = NewItemID             'set the prop

        MEDate = #1/1/1970#             'start with a base date

        ' MonthEndYear defaults to 12. Adding that many months to 1 January gives the first day of
        ' the fiscal year: 6 gives 1 July, and 12 leaves 1 January.
        sngMonthEnd = GetCompanyProperty("MonthEndYear", 12, Nothing, Nothing)

        'add timespan off the MonthEndYear for the Company
        If sngMonthEnd <> 12 Then
            MEDate = DateAdd(DateInterval.Month, sngMonthEnd, MEDate)
        End If

        'first- will need to adjust the year to the current year
        If Month(Now) > Month(MEDate) Or _
            (Month(Now) = Month(MEDate) And Day(Now) >= 1) Then
            'now we need to increase the year until we are in the last year
            MEDate = DateAdd(DateInterval.Year, Year(Now) - Year(MEDate), MEDate)
        Else
            'adjust date back to the last year
            MEDate = DateAdd(DateInterval.Year, Year(Now) - Year(MEDate) - 1, MEDate)
        End If

        ' The date is turned into text in the culture-independent yyyyMMdd format before it is sent as
        ' @MEDate.
        strDate = MEDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)

        'get the enumerations into the object
        dsEnum = conn.GetDataSet("exec sp_LoadItemInfo @ItemID, @MEDate", Nothing, Nothing, _
            New SqlParameter() {New SqlParameter("@ItemID", NewItemID), New SqlParameter("@MEDate", strDate)}, True)

        If dsEnum.Tables(0).Rows.Count > 0 Then                        'if we have status rows
            ' StatusList hands out these DataRows directly, not a copy.
            mStatus = dsEnum.Tables(0).Rows   'set the Status colleciton
        Else
            mStatus = Nothing      'should already be, but just in case something gets changed
        End If

        'now pick up the other statistics
        If dsEnum.Tables(1).Rows.Count > 0 Then
            mOrdered = Nlz(dsEnum.Tables(1).Rows(0).Item("OnOrder"), 0)
            mTotAvailable = Nlz(dsEnum.Tables(1).Rows(0).Item("Available"), 0)
            mYTDSales = Nlz(dsEnum.Tables(1).Rows(0).Item("YTDSales"), 0)
            mYTDPurchases = Nlz(dsEnum.Tables(1).Rows(0).Item("YTDPurchases"), 0)
            mYTDSoldUnits = Nlz(dsEnum.Tables(1).Rows(0).Item("YTDSalesUnits"), 0)
            mYTDPurchasedUnits = Nlz(dsEnum.Tables(1).Rows(0).Item("YTDPurchasesunits"), 0)
            mETA = Nlz(dsEnum.Tables(1).Rows(0).Item("ETA"), "")
            mFullName = Nlz(dsEnum.Tables(1).Rows(0).Item("FullName"), "")
            mSalesDesc = Nlz(dsEnum.Tables(1).Rows(0).Item("SalesDesc"), "")
            mUOM = Nlz(dsEnum.Tables(1).Rows(0).Item("UOMShort"), "")
            mPrice = Nlz(dsEnum.Tables(1).Rows(0).Item("Price"), 0)
        End If

        dsEnum = Nothing            'just in case something does something it was not supposed to
        conn.CloseConnection        'close any connections that might be open

    End Sub

End Class
