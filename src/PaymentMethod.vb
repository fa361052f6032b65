' Represents one payment method record, holding its name, payment type, ListID and active flag.
' Setting ID to a nonzero value clears the object and reloads it from the PaymentMethod table. The
' other setters mark the record dirty only when a value really changes. HasChanges exposes that
' dirty flag and lets callers reset it, IsNew reports whether an ID is loaded, and Validate checks
' the name and type.
Imports PriteNex.modDalFuncs

<Serializable()> <System.Runtime.InteropServices.ProgId("PaymentMethod_NET.PaymentMethod")> _
Public Class PaymentMethod
    Inherits Object

    Private Const MODNAME As String = "PaymentMethod"

    Public Event ActivityMessage(ByRef Message As String)

    ''' <summary>
    ''' Zero means no stored record; IsNew and the ID setter both rely on that.
    ''' </summary>
    Private mID As Integer
    Private mName As String
    Private mPaymentTypeID As NCDataTypes.NC_PaymentType
    Private mIsDirty As Boolean
    ''' <summary>
    ''' Empty until the record has a ListID; IsInQuickBooks tests only whether this is empty.
    ''' </summary>
    Private mListID As String
    Private mEditSequence As String
    Private mDateLastModified As Date
    ''' <summary>
    ''' Holds the name as it was loaded, kept apart from later edits to mName.
    ''' </summary>
    Private mOrigName As String
    Private mIsActive As Boolean
    Private objShare As Object

#Region "- Properties -"

    Public Function AddNew() As PaymentMethod

        Clear()


        AddNew = Me

    End Function

    Friend WriteOnly Property CurrentObj() As Object
        Set(ByVal Value As Object)
            objShare = Value
        End Set
    End Property

    Public Property IsActive() As Boolean
        Get
            IsActive = mIsActive
        End Get
        Set(ByVal Value As Boolean)
            ' The stored value is whatever ChangeVal returns, with mIsDirty passed in alongside
            ' the old and new values.
            mIsActive = ChangeVal(True, mIsActive, Value, mIsDirty, False, "")

        End Set

    End Property

    Public Property ListID() As String
        Get
            ListID = mListID
        End Get
        Set(ByVal Value As String)
            If mListID <> Value Then
                mIsDirty = True
                mListID = Value
            End If

        End Set
    End Property

    Public ReadOnly Property IsInQuickBooks() As Boolean

        Get
            If mListID = "" Then
                IsInQuickBooks = False
            Else
                IsInQuickBooks = True
            End If
        End Get

    End Property

    ''' <summary>The ID Number associated with this method</summary>
    ''' <remarks>Assign an ID Number to the payment method.</remarks>
    Public Property ID() As Integer
        Get
            ID = mID
        End Get
        Set(ByVal Value As Integer)
            ' Zero clears instead of loading, and setting the ID it already has (say 7 to 7) skips
            ' the query and keeps any unsaved edits.
            If Value = 0 Then
                Clear()
            ElseIf Value <> ID Then
                Dim lSQLHelper As New SQLHelper
                Dim lSQL As String
                Dim lRS As DataSet

                Dim lDal As cDAL
                Dim lRow As DataRow

                ' Clearing before the query means an ID with no row leaves mID at 0, so the object
                ' reads as new rather than keeping stale fields.
                Clear()

                lSQL = " SELECT NCPaymentMethodID, Name, ListID, PaymentTypeID, TimeModified, IsActive From PaymentMethod where NCPaymentMethodID = " & Value
                lRS = lSQLHelper.GetDataSet(lSQL, Nothing, Nothing, Nothing, True)
                If lRS.Tables(0).Rows.Count = 0 Then


                Else
                    lDal = New cDAL

                    mID = Value

                    lRow = lRS.Tables(0).Rows(0)
                    mName = Nlz(lRow("name"), "")
                    mOrigName = mName
                    mListID = Nlz(lRow("ListID"), "")
                    mPaymentTypeID = Nlz(lRow("PaymentTypeID"), 0)
                    ' The fields above are filled directly rather than through their setters, and
                    ' the flag is reset here, so a fresh load never counts as a change.
                    mIsDirty = False
                    mIsActive = lRS.Tables(0).Rows(0)("IsActive")

                    ' TimeModified is copied only when present; otherwise mDateLastModified keeps
                    ' its previous value, since Clear does not reset it.
                    If Not IsDBNull(lRS.Tables(0).Rows(0)("TimeModified")) Then
                        mDateLastModified = lRS.Tables(0).Rows(0)("TimeModified")
                    End If

                    lSQLHelper.CloseConnection()

                End If
            End If
        End Set
    End Property

    ''' <summary>names for payment method.</summary>
    ''' <remarks>Entries for cash, check or credit card</remarks>
    Public Property name() As String
        Get
            name = mName
        End Get
        Set(ByVal Value As String)
            If mName <> Value Then
                mIsDirty = True
                mName = Value
            End If
        End Set
    End Property

    ''' <summary>Mutually exclusive payment types for tendering, such as cash, check or credit card</summary>
    ''' <remarks>Entries for a payment type of cash or credit. Multiple payment types can share an account.</remarks>
    Public Property PaymentType() As NCDataTypes.NC_PaymentType
        Get
            PaymentType = mPaymentTypeID
        End Get
        Set(ByVal Value As NCDataTypes.NC_PaymentType)
            If mPaymentTypeID <> Value Then
                mIsDirty = True
                mPaymentTypeID = Value
            End If
        End Set
    End Property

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
            If mID = 0 Then
                IsNew = True
            Else
                IsNew = False
            End If
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Copies the three values straight into the fields without a query and without touching
    ''' mIsDirty, mListID or the active flag.
    ''' </summary>
    Public Sub Load(ByRef ID As Integer, ByRef name As String, ByRef PaymentTypeID As Short)

        mID = ID
        mName = name
        mPaymentTypeID = PaymentTypeID

    End Sub

    Friend Function Validate() As Boolean

        Dim lrng As Integer
        Dim lProc As String

        ' The checks run in order: blank name, a colon anywhere in the name, then a payment type
        ' of 0, each reporting through RaiseError with its own code and procedure label.
        If mName = "" Or IsDBNull(mName) = True Then
            lrng = 545
            lProc = "PaymentMethod:Validate_PaymentMethod"
            RaiseError(lrng, lProc, "mName cannot be blank.")
        End If

        ' InStr returns the 1-based position of the first colon, or 0 when there is none, so a
        ' name such as "Visa:Gold" gives 5 and is rejected.
        If InStr(mName, ":") > 0 And IsDBNull(InStr(mName, ":")) = False Then
            lrng = 556
            lProc = "PaymentMethod:Validate_PaymentMethod"
            RaiseError(lrng, lProc, "mName cannot contain the character "":"" ")
        End If

        If mPaymentTypeID = 0 Then
            lrng = 560
            lProc = "PaymentMethod:Save"
            RaiseError(lrng, lProc, "")
        End If

        Return True

    End Function

    ''' <summary>
    ''' Leaves mIsActive, mOrigName and mDateLastModified untouched and puts the payment type back
    ''' to cash.
    ''' </summary>
    Friend Overloads Sub Clear()

        mID = 0
        mName = ""
        mPaymentTypeID = NCDataTypes.NC_PaymentType.NC_PaymentTypeCash
        mIsDirty = False
        mListID = ""
        mEditSequence = ""

    End Sub

    ''' <summary>
    ''' Clears the object and hands the argument back unchanged; the name is not stored in mName.
    ''' </summary>
    Friend Function LoadName(ByRef name As String) As String

        Clear()
        Return name

    End Function

    Private Sub Class_Initialize_Renamed()

        mIsActive = True

        mPaymentTypeID = NCDataTypes.NC_PaymentType.NC_PaymentTypeCash

    End Sub

    ''' <summary>
    ''' Friend, so instances are created only inside this assembly, and construction puts the active
    ''' and cash defaults in place.
    ''' </summary>
    Friend Sub New()
        MyBase.New()

        Class_Initialize_Renamed()

    End Sub

End Class
