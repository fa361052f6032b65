' Models a price level with its type, rate, active flag, ListID, detail collection and currency.
' Setting ID reads the level's row from tblPriceLevel, joined to its detail rows, and fills the
' header fields, while SetID only confirms that the row exists and reads its ListID. The
' constructor must create the details, currency and type objects first, because CurrencyID,
' HasChanged, Rate and Clear all reach through them. HasChanged combines the level's own flag with
' the flag of its details, and the Rate setter checks a new value against limits chosen by the
' type.
Imports PriteNex.modDalFuncs
Imports System.Data.SqlClient
Imports System.Data


''' <summary>PriceLevel is used to encapsulate effective dated price updates for the inventory system.</summary>
<Serializable()> <System.Runtime.InteropServices.ProgId("PriceLevel_NET.PriceLevel")> _
Public Class PriceLevel
    Inherits Object

    Private Const MODNAME As String = "PriceLevel"

    Public Event ActivityMessage(ByRef Message As String)

    Private mID As Integer
    Private mName As String
    Private mType As PriceLevelType
    Private mRate As Double
    Private mHasChanged As Boolean
    ''' <summary>
    ''' Holds the ListID in .ID and the edit sequence in .EditSeq; IsInQB and ListID read only the
    ''' first.
    ''' </summary>
    Private mQB As NCDataTypes.QBRef 'ListID and EditSequence
    Private mIsActive As Boolean
    Private mDetails As PriceLevelDetails
    Private mDateLastModified As Date
    ' currently only used for foregin currency prices
    Private mCurrency As aoCurrency

#Region "- Properties -"

    Public Property CurrencyID() As Integer
        Get
            ' Only a ForeignPrice level reports its currency; every other type gives 0 even when a
            ' currency ID was loaded.
            If Me.PriceLevelType.ID = NCDataTypes.PriceLevelTypeID.ForeignPrice Then
                Return mCurrency.ID
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Integer)

        End Set
    End Property

    Public ReadOnly Property CurrencySymbol() As String
        Get
            Return mCurrency.Symbol
        End Get
    End Property

    Public ReadOnly Property CurrencyExchangeRate() As Double
        Get
            Return mCurrency.ExchangeRate
        End Get
    End Property

    Public Property Name() As String
        Get
            Name = mName
        End Get
        Set(ByVal Value As String)

        End Set
    End Property

    Public Property ID() As Integer
        Get
            ID = mID
        End Get
        Set(ByVal Value As Integer)
            Dim lSQLHelper As New SQLHelper
            Dim lsql As String
            Dim lRootDs As System.Data.DataSet
            Dim lDal As cDAL
            ' The LEFT OUTER JOIN returns one row per detail, or a single row with null detail
            ' columns when the level has none, so the header values can be read from row 0
            ' whenever the level exists.
            lsql = " SELECT tblPriceLevel.PriceLevelID, tblPriceLevel.Name, tblPriceLevel.PriceLevelTypeID, tblPriceLevel.Rate, tblPriceLevel.IsActive, " & _
              " tblPriceLevel.ListID, tblPriceLevel.CreatedDateTime, tblPriceLevel.ModifiedDateTime, " & _
              " tblPriceLevel.NCCurrencyID, tblPriceLevel.EditSequence,  " & _
              " tblPriceLevelDetail.PriceLevelDetailID, tblPriceLevelDetail.DetailID, tblPriceLevelDetail.Rate AS DetailRate " & _
             " FROM tblPriceLevel LEFT OUTER JOIN " & _
              " tblPriceLevelDetail ON tblPriceLevel.PriceLevelID = tblPriceLevelDetail.PriceLevelID Where tblPriceLevel.PriceLevelID = " & Value
            lRootDs = lSQLHelper.GetDataSet(lsql, Nothing, Nothing, Nothing, True)

            lDal = New cDAL
            ' Nothing is cleared before the query, so an ID with no matching row leaves the
            ' previous ID and values in place.
            If lRootDs Is Nothing Then

            Else
                Try
                If lRootDs.Tables(0).Rows.Count > 0 Then
                    mID = Value
                    mName = lRootDs.Tables(0).Rows(0)("Name")
                    ' Loading the type runs a second query against refPriceLevelType.
                    mType.Load(lRootDs.Tables(0).Rows(0)("PriceLevelTypeID"))
                    mIsActive = lRootDs.Tables(0).Rows(0)("IsActive")
                    mQB.ID = Nlz(lRootDs.Tables(0).Rows(0)("ListID"), "")
                    mQB.EditSeq = Nlz(lRootDs.Tables(0).Rows(0)("EditSequence"), "")
                    mRate = Nlz(lRootDs.Tables(0).Rows(0)("Rate"), 0)
                    mCurrency.ID = Nlz(lRootDs.Tables(0).Rows(0)("NCCurrencyID"), 0)
                    mDateLastModified = Nlz(lRootDs.Tables(0).Rows(0)("ModifiedDateTime"), Now)
                    ' Goes through the HasChanged setter, which resets both the level's flag and
                    ' the flag on Details.
                    HasChanged = False
                End If
                Finally
                    ' Finally closes the connection even when a column cast above throws.
                    lSQLHelper.CloseConnection()
                End Try
            End If

        End Set
    End Property

    Public Property IsActive() As Boolean
        Get
            IsActive = mIsActive
        End Get
        Set(ByVal Value As Boolean)
            mIsActive = ChangeVal(True, mIsActive, Value, mHasChanged, False, "")
        End Set
    End Property

    Public ReadOnly Property PriceLevelType() As PriceLevelType
        Get
            PriceLevelType = mType
        End Get
    End Property

    Public ReadOnly Property ListID() As String
        Get
            ListID = mQB.ID
        End Get
    End Property

    Public Property Rate_Renamed() As Double
        Get
            Rate_Renamed = mRate
        End Get
        Set(ByVal Value As Double)
            If Value <> mRate Then 'if they have changed the value then validate
                ' For CustomerCost only negatives are rejected; for CompanyWide and CustomerPrice
                ' the absolute value must not exceed 1, so 0.15 and -0.25 pass while 1.5 or -1.5
                ' raise error 527; other types are not range-checked.
                If Me.PriceLevelType.ID = NCDataTypes.PriceLevelTypeID.CustomerCost And Value < 0 Then
                    RaiseError(527, MODNAME & ":Rate_PriceLevel", "The Rate must be positive.")
                ElseIf (Me.PriceLevelType.ID = NCDataTypes.PriceLevelTypeID.CompanyWide Or Me.PriceLevelType.ID = NCDataTypes.PriceLevelTypeID.CustomerPrice) And System.Math.Abs(Value) > 1 Then
                    RaiseError(527, MODNAME & ":Rate_PriceLevel", "The Rate must be less than 100.")
                Else
                    mRate = ChangeVal(True, mRate, Value, mHasChanged, False, "")
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns True when either flag is set; otherwise no assignment happens and the Boolean
    ''' default of False is returned.
    ''' </summary>
    Public Property HasChanged() As Boolean
        Get
            If mHasChanged = True Then
                HasChanged = True
            ElseIf Details.HasChanged = True Then
                HasChanged = True
            End If
        End Get
        Set(ByVal Value As Boolean)
            ' Sets both flags to the same value; mDetails must already exist, which the
            ' constructor and Clear ensure.
            mHasChanged = Value
            Details.HasChanged = Value
        End Set
    End Property

    Public ReadOnly Property Details() As PriceLevelDetails
        Get
            Details = mDetails
        End Get
    End Property

    Public ReadOnly Property IsNew() As Boolean
        Get
            If mID = 0 Then
                IsNew = True
            Else
                IsNew = False
            End If
        End Get
    End Property

    Public ReadOnly Property IsInQB() As Boolean
        Get
            If mQB.ID = "" Then
                IsInQB = False
            Else
                IsInQB = True
            End If
        End Get
    End Property

    Public ReadOnly Property TranType() As NCDataTypes.NC_TranType
        Get
            TranType = NCDataTypes.NC_TranType.NC_TranType_PriceLevel
        End Get
    End Property

#End Region

    Private Sub Class_Initialize_Renamed()
        ' Each new details collection gets Parent set back to this level, and Clear repeats that
        ' link when it replaces the collection.
        mDetails = New PriceLevelDetails
        mDetails.Parent = Me
        mCurrency = New aoCurrency
        mType = New PriceLevelType
        mIsActive = True
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    'UPGRADE_NOTE: Class_Terminate was upgraded to Class_Terminate_Renamed. Click for more: 'ms-help://MS.VSCC.v95/dv_commoner/local/redirect.htm?keyword="A9E4979A-37FA-4718-9994-97DD76ED70A7"'
    Private Sub Class_Terminate_Renamed()
        mDetails = Nothing
        mCurrency = Nothing
        mType = Nothing
    End Sub

    'UPGRADE_NOTE: Terminate was upgraded to Class_Terminate_Renamed. Click for more: 'ms-help://MS.VSCC.v95/dv_commoner/local/redirect.htm?keyword="A9E4979A-37FA-4718-9994-97DD76ED70A7"'
    Protected Overloads Overrides Sub Finalize()
        ' Drops the references to details, currency and type before the base finalizer runs.
        Class_Terminate_Renamed()
        MyBase.Finalize()
    End Sub

    ''' <summary>
    ''' Replaces details and type with fresh empty objects and stamps mDateLastModified with Now,
    ''' but keeps mCurrency and mQB.EditSeq as they were.
    ''' </summary>
    Friend Sub Clear()
        mRate = 0
        mName = ""
        mID = 0
        mQB.ID = ""
        mIsActive = True
        mDetails = New PriceLevelDetails
        mDetails.Parent = Me
        mType = New PriceLevelType
        mDateLastModified = Now
        mHasChanged = False

    End Sub

    Friend Sub SetID(ByRef value As Integer)
        ' Clearing first means an ID with no row leaves mID at 0 and IsNew True.
        Clear()

        Dim lSQLHelper As New SQLHelper
        Dim lsql As String
        Dim lRs As System.Data.DataSet
        Dim lDal As cDAL

        ' This only checks that the row exists and reads its ListID. Name, rate, type and details
        ' stay at their cleared values, unlike the ID setter, which loads every field.
        lsql = " SELECT tblPriceLevel.ListID FROM tblPriceLevel Where tblPriceLevel.PriceLevelID = " & value
        lRs = lSQLHelper.GetDataSet(lsql, Nothing, Nothing, Nothing, True)
        lDal = New cDAL
        If lRs Is Nothing Then

        Else
            If lRs.Tables(0).Rows.Count > 0 Then
                mID = value
                mQB.ID = Nlz(lRs.Tables(0).Rows(0)("ListID"), "")
                ' As in the ID setter, this resets the details' change flag as well.
                HasChanged = False
            End If
            lSQLHelper.CloseConnection()
        End If
    End Sub

End Class
