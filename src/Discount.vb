' Holds one discount record and loads it from the ItemDiscount table, left-joined to SalesTaxCode,
' when ID is assigned. A single dirty flag tracks unsaved edits. Assigning ID is the load path: it
' clears every field, queries by the new ID and refills the fields, leaving HasChanges False. Most
' setters raise the dirty flag only when the value actually differs, so assigning the same value
' again keeps HasChanges False. Clear resets the record to the blank state that IsNew reports as
' new, and Validate checks permission and required fields.
Imports PriteNex.modErrorHandler
Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.Runtime.InteropServices
<Serializable(), ProgId("Discount_NET.Discount")> _
Public Class Discount
    Const MODNAME As String = "Discount"
    Dim mID As Integer
    Dim mFullName As String
    Dim mName As String
    Dim mPercentage As Double
    Dim mAccountID As Integer
    Dim mSalesTaxTypeID As NCDataTypes.SalesTaxType 'enum

    ''' <summary>
    ''' Dirty flag shared by every tracked setter; Clear, a successful load and the HasChanges
    ''' setter all reset it.
    ''' </summary>
    Dim mIsDirty As Boolean

    Dim mListID As String
    Dim mSalesTaxCodeRef As SalesTaxCode
    Dim mEditSequence As String
    Dim m_DateLastModified As DateTime
    Dim mIsActive As Boolean
    Public Event ActivityMessage(ByRef Message As String)
    Private U As User

    ''' <summary>
    ''' Resets this same instance rather than creating another, then returns it, so the caller gets
    ''' a blank record with ID 0 that IsNew reports as new.
    ''' </summary>
    Public Function AddNew() As Discount
        Clear()
        Return Me
    End Function


#Region "Public Properties"

    Public Property IsActive() As Boolean
        Get
            IsActive = mIsActive
        End Get
        Set(ByVal Value As Boolean)
            mIsActive = ChangeVal(True, mIsActive, Value, mIsDirty)
        End Set
    End Property
    ''' <summary>
    ''' Stores an ID without the database load that the ID setter performs, and without touching
    ''' other fields or the dirty flag.
    ''' </summary>
    Friend WriteOnly Property SetID() As Integer
        Set(ByVal Value As Integer)
            mID = Value
        End Set
    End Property
    Public Property SalesTaxTypeID() As NCDataTypes.SalesTaxType
        Get
            SalesTaxTypeID = mSalesTaxTypeID
        End Get
        Set(ByVal Value As NCDataTypes.SalesTaxType)
            mSalesTaxTypeID = Value
        End Set
    End Property
    Public Property ID() As Integer
        Get
            ID = mID
        End Get
        Set(ByVal Value As Integer)
            Dim lSQL As String
            Dim mySQLHelper As SQLHelper
            Dim myDS As DataSet
            Dim myROW As DataRow
            mySQLHelper = New SQLHelper
            ' Assigning the current ID does nothing, so assigning it again does not discard
            ' unsaved edits.
            If mID = Value Then
                Exit Property
            Else
                ' Clearing first means a zero value or a missing row leaves a blank record with ID
                ' 0, not a mix of old and new values.
                Clear()
                If Value = 0 Then
                    'blank it
                    Exit Property
                End If

                lSQL = " SELECT ItemDiscount.FullName, ItemDiscount.Name, ItemDiscount.DiscountRate, " & _
                        " SalesTaxCode.SalesTaxTypeID, ItemDiscount.SalesTaxCodeRef, ItemDiscount.AccountRef, ItemDiscount.ListID, " & _
                        " ItemDiscount.EditSequence, ItemDiscount.TimeModified, ItemDiscount.IsActive " & _
                        " FROM ItemDiscount LEFT OUTER JOIN " & _
                        " SalesTaxCode ON ItemDiscount.SalesTaxCodeRef = SalesTaxCode.NCSalesTaxCodeID " & _
                        " Where ItemDiscount.NCItemDiscountID = " & Value

                ' Any error while reading the row clears all fields and is passed on to the caller.
                Try
                    myDS = mySQLHelper.GetDataSet(lSQL)
                    ' With no matching row the record stays cleared and mID stays 0, so IsNew
                    ' reads True afterwards.
                    If Not DsTableHasRows(myDS, 0) Then Exit Property

                    myROW = myDS.Tables(0).Rows(0)
                    mID = Value
                    mName = CStr(myROW.Item("Name"))
                    ' The stored rate is a fraction and Percentage holds it times 100, e.g. a
                    ' DiscountRate of 0.15 becomes 15, and Rate divides it back to 0.15.
                    mPercentage = Nlz(myROW.Item("DiscountRate"), 0) * 100
                    mFullName = CStr(myROW.Item("FullName"))
                    mSalesTaxCodeRef.ID = Nlz(myROW.Item("SalesTaxCodeRef"), 0)
                    mAccountID = Nlz(myROW.Item("AccountRef"), 0)

                    mListID = GetStringValue(myROW, "ListID")
                    mEditSequence = myROW.Item("EditSequence").ToString
                    mIsActive = CBool((myROW.Item("IsActive")))

                    If Not IsDBNull(myROW.Item("TimeModified")) Then m_DateLastModified = myROW.Item("TimeModified")

                    ' A discount whose SalesTaxCodeRef matches no SalesTaxCode row gets a null
                    ' SalesTaxTypeID from the left join, which is mapped here to
                    ' SalesTaxType.none.
                    If IsDBNull(myROW.Item("SalesTaxTypeID")) Then
                        mSalesTaxTypeID = NCDataTypes.SalesTaxType.none
                    Else
                        mSalesTaxTypeID = myROW.Item("SalesTaxTypeID")
                    End If
                    ' HasChanges is False right after a successful load.
                    mIsDirty = False
                Catch ex As Exception
                    Clear()
                    Throw
                Finally
                    myROW = Nothing
                    myDS = Nothing
                    ' The connection is closed whether the load succeeded, found no row or threw.
                    mySQLHelper.CloseConnection()
                End Try

            End If
        End Set
    End Property

    Public Property SalesTaxCodeRef() As Integer
        Get
            SalesTaxCodeRef = mSalesTaxCodeRef.ID
        End Get
        Set(ByVal Value As Integer)
            ' Writes through to the ID of the held SalesTaxCode, the same object that
            ' SalesTaxCodeObject returns.
            If Not mSalesTaxCodeRef.ID = Value Then
                mSalesTaxCodeRef.ID = Value
                mIsDirty = True
            End If
        End Set
    End Property
    Public Property SalesTaxCodeObject() As SalesTaxCode
        Get
            SalesTaxCodeObject = mSalesTaxCodeRef
        End Get
        Friend Set(ByVal Value As SalesTaxCode)
            mSalesTaxCodeRef = Value
        End Set
    End Property
    Friend Property FullName() As String
        Get
            FullName = mFullName
        End Get
        Set(ByVal Value As String)
            If Not (mFullName = Value) Then
                mFullName = Value
                mIsDirty = True
            End If
        End Set
    End Property
    Public ReadOnly Property IsInQuickBooks() As Boolean
        Get
            ' True exactly when a ListID is held; after Clear, or after loading a row with an
            ' empty ListID, it reads False.
            If mListID = "" Then
                IsInQuickBooks = False
            Else
                IsInQuickBooks = True
            End If
        End Get
    End Property
    Public Property ListID() As String
        Get
            ListID = mListID
        End Get
        Set(ByVal Value As String)
            If Not (mListID = Value) Then
                mListID = Value
                mIsDirty = True
            End If
        End Set
    End Property
    Friend Property EditSequence() As String
        Get
            EditSequence = mEditSequence
        End Get
        Set(ByVal Value As String)
            If Not (mEditSequence = Value) Then
                mEditSequence = Value
                mIsDirty = True
            End If
        End Set
    End Property
    Public Property AccountID() As Integer
        Get
            AccountID = mAccountID
        End Get
        Set(ByVal Value As Integer)
            If Not (mAccountID = Value) Then
                mAccountID = Value
                mIsDirty = True
            End If
        End Set
    End Property

    Public Property Name() As String
        Get
            Name = mName
        End Get
        Set(ByVal Value As String)
            If Not (mName = Value) Then
                mName = Value
                mIsDirty = True
            End If
        End Set
    End Property


    Public Property Percentage() As Double
        Get
            Percentage = mPercentage
        End Get
        Set(ByVal Value As Double)
            If Not (mPercentage = Value) Then
                mPercentage = Value
                mIsDirty = True
            End If
        End Set
    End Property
    ''' <summary>
    ''' Same value as Rate but read straight from the field, e.g. a Percentage of 12.5 gives 0.125.
    ''' </summary>
    Public ReadOnly Property Rate_Renamed() As Double
        Get
            Return mPercentage / 100
        End Get
    End Property
    ''' <summary>
    ''' The setter lets a caller clear or raise the dirty flag directly, without a reload.
    ''' </summary>
    Public Property HasChanges() As Boolean
        Get
            HasChanges = mIsDirty
        End Get
        Set(ByVal Value As Boolean)
            mIsDirty = Value
        End Set
    End Property
    Public ReadOnly Property IsNew() As Boolean
        Get
            ' A record counts as new whenever mID is 0, which is also the state after Clear, a
            ' zero ID assignment or a lookup that found no row.
            If mID = 0 Then
                IsNew = True
            Else
                IsNew = False
            End If
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Restores the blank state: ID 0, empty strings, active, no tax type, a fresh SalesTaxCode and
    ''' HasChanges False.
    ''' </summary>
    Friend Sub Clear()
        mID = 0
        mFullName = ""
        mName = ""
        mPercentage = 0
        mAccountID = 0
        mSalesTaxTypeID = NCDataTypes.SalesTaxType.none
        mListID = ""
        mEditSequence = ""
        mSalesTaxCodeRef = New SalesTaxCode
        mIsActive = True
        mIsDirty = False

    End Sub

    Friend Function Validate() As Boolean
        ' The permission check through U runs first and is written to the event log before
        ' RaiseError, so the field checks below come after it.
        If Not U.HasPermission(NCDataTypes.NC_TranType.NC_TranType_ProfileList, NCDataTypes.AccessLevel.FULL) Then

            Logging.WriteToEventLog("Discount:Validate", "aoweb", EventLogEntryType.Error, "Application")
            RaiseError(524, "Discount:Validate_Discount")
        End If
        If mName = "" Then RaiseError(527, "Discount:Validate_Discount", "Cannot add a blank name.")
        ' A colon anywhere in the name fails, e.g. a name of Spring:Promo.
        If InStr(mName, ":") > 0 And Not IsDBNull(InStr(mName, ":")) Then RaiseError(556, "Discount:Validate_Discount", "mName cannot contain the character "":"" ")
        ' AccountID must be at least 1, so the 0 left by Clear fails until an account is assigned.
        If mAccountID < 1 Then RaiseError(531, "Discount:Validate_Discount", "Cannot add a blank account .")

        ' Set once control gets past every check above.
        Validate = True
    End Function
    Private Sub Class_Initialize_Renamed()
        mSalesTaxCodeRef = New SalesTaxCode
        mIsActive = True

    End Sub
    ''' <summary>
    ''' Friend, so code outside the assembly creates instances through the ticket constructor.
    ''' </summary>
    Friend Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Public Sub New(ByVal Ticket As String)
        Me.New()
        ' The session check runs after initialization, so an unknown ticket throws from the
        ' constructor and no instance reaches the caller.
        If Not App.Sessions.Contains(Ticket) Then
            Throw New Exception("Session expired.")

        End If
    End Sub

    ''' <summary>
    ''' Reads and writes the flag on the held SalesTaxCode object, not a field of this class.
    ''' </summary>
    Public Property IsTaxable() As Boolean
        Get
            IsTaxable = mSalesTaxCodeRef.IsTaxable
        End Get
        Set(ByVal Value As Boolean)
            mSalesTaxCodeRef.IsTaxable = Value
        End Set
    End Property
    ''' <summary>
    ''' Derived on each read from Percentage, e.g. 20 gives 0.2.
    ''' </summary>
    Public ReadOnly Property Rate() As Double
        Get
            Return Percentage / 100
        End Get
    End Property


End Class
