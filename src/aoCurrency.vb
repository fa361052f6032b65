Option Explicit On

Imports System.Data.SqlClient

<System.Runtime.InteropServices.ProgId("aoCurrency_NET.aoCurrency"), Serializable()> _
Public Class aoCurrency
    Private Const MODNAME As String = "aoCurrency"

    '#####VARIABLES for class fields #########################################
    Private mID As Integer
    Private mListID As String
    Private mDateCreated As Date
    Private mDateLastModified As Date
    Private mEditSequence As String
    Private mName As String
    Private mExchangeRate As Double
    Private mIsActive As Short
    Private mSymbol As String
    Private mCode As String
    Private mIsDirty As Boolean

    Private mOrigName As String

    Private mParent As Object = Nothing

    '#####CLASS_SPECIFIC CONSTANTS AND VARIABLES ##############################
    Public Shared cdal As New cDAL

    '#####CLASS EVENTS for user notification ##################################
    Public Event ActivityMessage(ByRef Message As String)

#Region "BASIC CLASS METHODS; NULLIFY() and AddNew()"
    Public Function AddNew() As aoCurrency
        Clear()
        Return Me
    End Function

    Friend Property Parent() As Object
        Get
            Return mParent
        End Get
        Set(ByVal value As Object)
            mParent = value
        End Set
    End Property


#End Region

#Region "Property Accessors (Friend and Public)"
#Region "READ-WRITE public properties that are persietently stored"
    Public Property ID() As Integer
        Get
            Return mID
        End Get
        Set(ByVal value As Integer)
            Dim SQL As String
            Dim SQLHelper As SQLHelper
            Dim DT As DataSet
            Dim cdal As cDAL

            ' Setting the ID already held does nothing, so the same record is not reloaded over
            ' unsaved edits.
            If value = ID Then Exit Property

            'user is trying to unload name or customer object
            If value = 0 Then
                Clear()
                Exit Property
            End If

            ' Clearing first means an ID with no matching row leaves the object empty with ID 0,
            ' so IsNew stays True.
            Clear()
            SQLHelper = New SQLHelper
            Try
                '#####ASSIGN VALUE TO MEMORY VARIABLE AND SQL STATEMENT TO PULL DATA
                SQL = " SELECT ListID, TimeCreated, TimeModified, EditSequence, Name, ExchangeRate, IsActive, Symbol, Code "
                SQL &= " FROM Currency WHERE NCCurrencyID = " & CStr(value)
                DT = SQLHelper.GetDataSet(SQL, Nothing, Nothing, Nothing, True)

                '======================================
                cdal = New cDAL
                ' The Finally block still closes the connection on this early exit.
                If DT Is Nothing Then Exit Property
                If DT.Tables(0).Rows.Count > 0 Then

                    mID = value

                    '#####ASSIGN TABLE VALUES TO MEMORY VARIABLES############################
                    mListID = (Nlz(DT.Tables(0).Rows(0)("ListID"), ""))
                    ' A NULL TimeCreated keeps the time Clear set.
                    mDateCreated = CDate(Nlz(DT.Tables(0).Rows(0)("TimeCreated"), mDateCreated))

                    If Not IsDBNull(DT.Tables(0).Rows(0)("TimeModified")) Then
                        mDateLastModified = CType(DT.Tables(0).Rows(0)("TimeModified"), Date)
                    End If

                    mEditSequence = (Nlz(DT.Tables(0).Rows(0)("EditSequence"), ""))
                    mName = (Nlz(DT.Tables(0).Rows(0)("Name"), ""))
                    ' This keeps the name as loaded, so later edits can be compared against it.
                    mOrigName = mName

                    mExchangeRate = (Nlz(DT.Tables(0).Rows(0)("ExchangeRate"), 0))
                    ' A NULL IsActive loads as 1, which still reads as True. Setting IsActive to
                    ' True on it compares against CShort(True), which is -1, so it still marks the
                    ' object dirty.
                    mIsActive = (Nlz(DT.Tables(0).Rows(0)("IsActive"), 1))
                    mSymbol = (Nlz(DT.Tables(0).Rows(0)("Symbol"), ""))
                    mCode = (Nlz(DT.Tables(0).Rows(0)("Code"), ""))

                    ' A freshly loaded record is marked dirty on purpose so that validation runs
                    ' on it.
                    mIsDirty = True 'set to dirty so it will run the validate function
                End If
                '======================================

            Catch ex As System.Exception
                Throw ex
            Finally
                SQLHelper.CloseConnection()
            End Try
        End Set
    End Property

    '#####"Property Let Name"#################################################

    Friend Property ListID() As String
        Get
            Return mListID
        End Get
        Set(ByVal value As String)
            If mListID = value Then Exit Property
            mListID = value
            mIsDirty = True
        End Set
    End Property

    '#####READ-ONLY properties that are persietently stored###################
    Public ReadOnly Property DateCreated() As Date
        Get
            Return mDateCreated
        End Get
    End Property
    Public ReadOnly Property DateLastModified() As Date
        Get
            Return mDateLastModified
        End Get
    End Property

    '#####READ-WRITE properties that are persietently stored##################
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            'user cannot directly set name if assigned to a sub object
            If mParent IsNot Nothing Then Exit Property
            If mName = value Then Exit Property
            mName = value
            mIsDirty = True 'name is a composit key and prferd key
        End Set
    End Property

    Public Property ExchangeRate() As Double
        Get
            Return mExchangeRate
        End Get
        Set(ByVal value As Double)
            'user cannot directly set name if assigned to a sub object
            If mParent IsNot Nothing Then Exit Property
            If mExchangeRate = value Then Exit Property
            mExchangeRate = value
            mIsDirty = True
        End Set
    End Property

    Public Property IsActive() As Boolean
        Get

            Return mIsActive
        End Get
        Set(ByVal value As Boolean)
            'user cannot directly set name if assigned to a sub object
            If mParent IsNot Nothing Then Exit Property
            If mIsActive = CShort(value) Then Exit Property
            mIsActive = CShort(value)
            mIsDirty = True
        End Set
    End Property

    Public Property Symbol() As String
        Get
            Return mSymbol
        End Get
        Set(ByVal value As String)
            'user cannot directly set name if assigned to a sub object
            If mParent IsNot Nothing Then Exit Property
            If mSymbol = value Then Exit Property
            mSymbol = value
            mIsDirty = True
        End Set
    End Property

    Public Property Code() As String
        Get
            Return mCode
        End Get
        Set(ByVal value As String)
            'user cannot directly set name if assigned to a sub object
            If mParent IsNot Nothing Then Exit Property
            If mCode = value Then Exit Property
            mCode = value
            mIsDirty = True
        End Set
    End Property

    '#####END OF READ-WRITE properties that are persietently stored##################

    Public Property HasChanges() As Boolean
        Get
            Return mIsDirty
        End Get
        Set(ByVal value As Boolean)
            'user cannot directly set name if assigned to a sub object

            If mParent IsNot Nothing Then Exit Property
            mIsDirty = value
        End Set
    End Property

    Public ReadOnly Property IsNew() As Boolean
        Get
            'if the ID property has never been set
            If mID = 0 Then
                Return True 'the NAME is never stored locally of the data base so if ID is zero it is NEW by definitoin
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' Only a non-empty ListID counts as linked, and ListID is loaded only through the ID setter.
    ''' </summary>
    Public ReadOnly Property IsInQB() As Boolean
        Get
            If mListID = "" Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

#End Region
#End Region

#Region "CLASS PUBLIC METHODS"
    ''' <summary>
    ''' Sets every field to its new-record default: ID 0, rate 1.0 and active -1 (True). It leaves
    ''' Parent and mOrigName as they are.
    ''' </summary>
    Friend Sub Clear()
        '#####INITIALIZE CLASS PROPERTY FIELDS####################################
        mID = 0
        mListID = ""
        mDateCreated = Now
        mDateLastModified = Now
        mEditSequence = ""
        mName = ""
        mExchangeRate = 1.0
        mIsActive = -1
        mSymbol = ""
        mCode = ""
        '#####END INITIALIZE PROPERTY FIELDS######################################

        'Flag to indicate this was updated but not  saved.
        mIsDirty = False
    End Sub

    ''' <summary>
    ''' This clears the object first and leaves HasChanges False. ListID, EditSequence, IsActive and
    ''' the dates keep their cleared defaults because the procedure result does not fill them.
    ''' </summary>
    Friend Sub LoadByNameID(ByRef NameTypeID As NCDataTypes.NC_AddressType, ByRef NameID As Integer)
        'Clear the modules copy of the NCACCount object fields
        Clear() 'resete the object back to ID=0; new and empty state

        'Now try to load the data from sql and populate the object
        Dim SQLHelper As New SQLHelper
        Try
            Dim DT As DataSet = SQLHelper.GetDataSet("exec sp_GetCurrencyInfo " & CStr(NameTypeID) & "," & CStr(NameID), Nothing, Nothing, Nothing, True)
            If DT.Tables(0).Rows.Count > 0 Then
                ' NCCurrencyID, Name and ExchangeRate are converted without Nlz, so a NULL in any
                ' of them raises an exception that is rethrown to the caller.
                mID = CInt(DT.Tables(0).Rows(0)("NCCurrencyID"))
                mName = CStr(DT.Tables(0).Rows(0)("Name"))
                mExchangeRate = CDbl(DT.Tables(0).Rows(0)("ExchangeRate"))
                mSymbol = CStr(Nlz(DT.Tables(0).Rows(0)("Symbol"), ""))
                mCode = CStr(Nlz(DT.Tables(0).Rows(0)("Code"), ""))
            Else
                ' When the owner has no currency, the object stays new with a neutral rate of 1.0.
                mExchangeRate = 1.0
            End If

        Catch ex As Exception
            'Raise an error
            Throw ex
        Finally
            SQLHelper.CloseConnection()
        End Try
    End Sub

    ''' <summary>
    ''' This assigns the given fields directly. It does not clear the object or change HasChanges,
    ''' so any other fields keep their earlier values.
    ''' </summary>
    Friend Sub LoadByValues(ByRef ID As Integer, ByRef Name As String, ByRef ExchangeRate As Double, ByRef Symbol As String, ByRef Code As String)
        mID = ID
        mName = Name
        mExchangeRate = ExchangeRate
        mSymbol = Symbol
        mCode = Code
    End Sub


    ''' <summary>
    ''' After Clear the ID is 0, so the object counts as new and the name setter marks it dirty. If
    ''' Parent is set, the name stays empty.
    ''' </summary>
    Friend Sub Load(ByRef Name As String)
        Clear()
        'make use of the property accessor
        Me.Name = Name
    End Sub
#End Region

#Region "CLASS OBJECT INITIALIZE and TERMINATE"

    Private Sub Class_Initialize_Renamed()
        Clear()
    End Sub

    Friend Sub New()
        MyBase.New()
        ' Clear sets the rate to 1.0 again, so the object starts with a rate of 1.0 either way.
        mExchangeRate = 1.0
        Class_Initialize_Renamed()
    End Sub

#End Region

End Class
