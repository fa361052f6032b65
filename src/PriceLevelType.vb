' Describes one kind of price level, filled by Load from the refPriceLevelType row for a given ID
' and exposed through read-only properties. Load clears first, so an ID with no matching row
' leaves ID at 0 and both strings empty. PriceLevel calls Load while loading a level.
Imports PriteNex.modDalFuncs
Imports System.Data.SqlClient
Imports System.Data


''' <summary>PriceLevelType describes a kind of price level read from the reference table.</summary>
<Serializable()> <System.Runtime.InteropServices.ProgId("PriceLevelType_NET.PriceLevelType")> _
Public Class PriceLevelType
    Inherits Object

    Private Const MODNAME As String = "PriceLevelType"

    Private mID As NCDataTypes.PriceLevelTypeID
    Private mName As String
    Private mDescrip As String
    Private mIsItem As Boolean
    Private mIsCust As Boolean

#Region "- Properties -"
  
    Public ReadOnly Property Name() As String
        Get
            Name = mName
        End Get
    End Property

    Public ReadOnly Property ID() As NCDataTypes.PriceLevelTypeID
        Get
            ID = mID
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            Description = mDescrip
        End Get
    End Property

    Public ReadOnly Property IsCustomerType() As Boolean
        Get
            IsCustomerType = mIsCust
        End Get
    End Property

    Public ReadOnly Property IsItemID() As Boolean
        Get
            IsItemID = mIsItem
        End Get
    End Property

   
#End Region

    Public Sub Load(ByRef ID As NCDataTypes.PriceLevelTypeID)

        Clear()

        Dim lSQLHelper As New SQLHelper
        Dim lsql As String
        Dim lRs As System.Data.DataSet

        ' CStr turns the enum value into its number text for the WHERE clause.
        lsql = " SELECT * FROM refPriceLevelType WHERE PriceLevelTypeID = " & CStr(ID)
        lRs = lSQLHelper.GetDataSet(lsql, Nothing, Nothing, Nothing, True)
        If lRs.Tables.Count = 0 Then

        Else
            If lRs.Tables(0).Rows.Count = 0 Then
                Exit Sub
            Else
                mID = ID
                ' These columns are read without null handling, so each must hold a value for the
                ' load to succeed.
                mName = lRs.Tables(0).Rows(0)("PriceLevelTypeName")
                mDescrip = lRs.Tables(0).Rows(0)("Description")
                mIsItem = lRs.Tables(0).Rows(0)("IsItemPrice")
                mIsCust = lRs.Tables(0).Rows(0)("IsCustomerPrice")
                lRs = Nothing
                lSQLHelper.CloseConnection()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Resets all five fields to zero, empty or False.
    ''' </summary>
    Friend Sub Clear()

        mID = 0
        mName = ""
        mDescrip = ""
        mIsItem = False
        mIsCust = False

    End Sub

    ''' <summary>
    ''' Friend, so only this assembly can create a type; PriceLevel does so in its constructor and
    ''' in Clear.
    ''' </summary>
    Friend Sub New()
        MyBase.New()
    End Sub

End Class
