' Represents one customer type row from the CustomerType table, loaded by assigning its ID, with a
' FullName whose hierarchy levels are separated by colons. Parent and Name are derived from
' FullName and kept in step with it. Both may be changed only while the record has no ListID, that
' is while IsNew is true; otherwise error 527 is raised. Editing setters set mHasChanged, which
' loading and Clear reset. The price level is held as a PriceLevel object but exposed as its
' integer ID.
Option Explicit On

''' <summary>
''' This class represents a Customer Type.  Customer Typees are used to allow customers to be categorized
''' and so that pricing may be allocated by customer type at the item level.  When a price level is
''' assigned to a CustomerType, all Customers assigned to that CustomerType will also be assigned to that
''' price level.
''' </summary>
<System.Runtime.InteropServices.ProgId("CustomerType_NET.CustomerType")> _
<Serializable()> Public Class CustomerType

    Public Const MODNAME As String = "CustomerType"

#Region "member variables"
    Public Const FullNameString As String = "FullName"
    Private mID As Integer
    Private mName As String
    Private mFullName As String
    Private mListID As String
    Private mEditSequence As String
    Private mIsActive As Boolean
    ''' <summary>
    ''' Always a live instance, created in Class_Initialize_Renamed and replaced again by Clear, so
    ''' PriceLevel can read its ID without a null check.
    ''' </summary>
    Private mPriceLevel As PriceLevel
    Private mHasChanged As Boolean
    Private m_DateLastModified As Date
#End Region

#Region "properties"

    Public Property IsActive() As Boolean
        Get
            Return mIsActive
        End Get
        Set(ByVal value As Boolean)
            mIsActive = CBool(modDalFuncs.ChangeVal(True, mIsActive, value, mHasChanged))
        End Set
    End Property

    Public Property PriceLevel() As Integer
        Get
            Return mPriceLevel.ID
        End Get
        Set(ByVal value As Integer)
            ' Re-assigning the current ID is ignored and leaves mHasChanged untouched. Any other
            ' value, including 0, is written to mPriceLevel.ID and flags the type as changed.
            If value <> mPriceLevel.ID Then
                If value <> 0 Then
                    ' When assigning, don't reset the value...the ID.Setter does that.
                    ' Setting mCust.ID = 0 WILL cause a reset.
                    Dim lTest As Integer = mPriceLevel.ID
                    mPriceLevel.ID = value
                Else
                    mPriceLevel.ID = value
                End If
                mHasChanged = True
            End If
        End Set
    End Property

    Public Property Parent() As String
        Get
            ' InStr returns a position, so any colon counts as true. InStrRev finds the last
            ' colon, so only the final segment is stripped: FullName A:B:C has its last colon at
            ' position 4 and yields A:B. A name without a colon has no parent.
            If InStr(1, mFullName, ":") Then
                Return Left$(mFullName, InStrRev(mFullName, ":") - 1)
            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)

            If value <> Parent Then
                ' Only unsaved records may be re-parented; a blank parent makes FullName just the
                ' Name.
                If Me.IsNew Then
                    If value <> "" Then
                        mFullName = value & ":" & mName
                    Else
                        mFullName = mName
                    End If
                    mHasChanged = True
                Else
                    RaiseError(527, "CustomerType:Save", "Customer Type names cannot be modified outside of QuickBooks.")
                End If

            End If

        End Set
    End Property

    Friend ReadOnly Property EditSequence() As String
        Get
            Return mEditSequence
        End Get

    End Property

    Public ReadOnly Property IsInActive() As Boolean
        Get
            Return Not mIsActive
        End Get
    End Property

    Public ReadOnly Property IsNew() As Boolean
        Get
            ' ListID is loaded through Nlz with an empty fallback, so a row with a null ListID
            ' also counts as new.
            Return ListID = ""
        End Get
    End Property

    Public ReadOnly Property FullName() As String
        Get
            Return mFullName
        End Get
    End Property

    Public ReadOnly Property ListID() As String
        Get
            Return mListID
        End Get
    End Property

    Public Property ID() As Integer
        Get
            Return mID
        End Get
        Set(ByVal Value As Integer)

            Dim sSQL$
            Dim lSql As New SQLHelper
            Dim oDAL As cDAL
            Dim oCustName As Data.DataSet

            ' Clear runs first, so every assignment discards earlier state, including 0 or an ID
            ' with no matching row. IsActive is left False and mID 0 until a row is found.
            Try
                ' Start out by "Clearing" the object
                Me.Clear()

                ' Any non-zero ID converts to True and triggers a lookup, negative values
                ' included.
                If Value Then
                    ' Connect to DB...
                    sSQL = " SELECT FullName, ListID, Name, IsActive, EditSequence, TimeCreated, TimeModified, SyncQB, PriceLevel " &
                           " FROM CustomerType WHERE NCCustomerTypeID = " & Value
                    ' Because the ID is an Integer, the concatenated SQL can only gain digits and
                    ' a sign.
                    oCustName = lSql.GetDataSet(sSQL, Nothing, Nothing, Nothing, True)               '  Cursor=True,

                    oDAL = New cDAL

                    ' Leaving here still runs the Finally block, so the connection is closed on
                    ' every path.
                    If oCustName Is Nothing Then Exit Property
                    If oCustName.Tables(0).Rows.Count > 0 Then
                        ' Only the first row is read. FullName, Name and IsActive are converted
                        ' without a null fallback, unlike ListID, EditSequence, PriceLevel and
                        ' TimeModified.
                        mID = Value

                        ' Populate member variables
                        ' with their rightful values
                        mFullName = CStr(oCustName.Tables(0).Rows(0).Item(FullNameString))
                        mName = CStr(oCustName.Tables(0).Rows(0).Item("Name"))
                        mListID = CStr(Nlz(oCustName.Tables(0).Rows(0).Item("ListID"), ""))
                        mEditSequence = CStr(Nlz(oCustName.Tables(0).Rows(0).Item("EditSequence"), ""))
                        mIsActive = CBool(oCustName.Tables(0).Rows(0).Item("IsActive"))
                        mPriceLevel.ID = CInt(Nlz(oCustName.Tables(0).Rows(0).Item("PriceLevel"), 0))
                        m_DateLastModified = CDate(Nlz(oCustName.Tables(0).Rows(0).Item("TimeModified"),
                                                       DateSerial(1970, 1, 1)))
                        mHasChanged = False
                    End If
                End If

            Catch lException As Exception

                ' What error occurred??
                Throw lException

            Finally
                lSql.CloseConnection()
            End Try
        End Set
    End Property

    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            If mName <> value Then
                If Me.IsNew Then
                    mName = value
                    ' Parent is read before mFullName is rewritten, so the old prefix is kept:
                    ' renaming Old in Retail:Old to New reads Parent as Retail and produces
                    ' Retail:New.
                    If Parent = "" Then
                        mFullName = Name
                    Else
                        mFullName = Parent & ":" & Name
                    End If

                    mHasChanged = True
                Else
                    RaiseError(527, "CustomerType:Save", "Customer Type names cannot be modified outside of QuickBooks.")

                End If
            End If
        End Set
    End Property

    Public Property HasChanges() As Boolean
        Get
            Return mHasChanged
        End Get
        Set(ByVal value As Boolean)
            mHasChanged = value
        End Set
    End Property

#End Region

#Region "constructors"

    Private Sub Clear()
        mID = 0
        mName = ""
        mFullName = ""
        mListID = ""
        mEditSequence = ""
        mIsActive = False
        ' A new PriceLevel replaces the old one instead of assigning ID 0, so the previous object
        ' is left unchanged.
        mPriceLevel = New PriceLevel
        mHasChanged = False
    End Sub

    Private Sub Class_Initialize_Renamed()
        ' New objects start active, whereas Clear sets IsActive to False.
        mIsActive = True
        mPriceLevel = New PriceLevel
    End Sub

    Friend Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Public Sub New(ByVal Ticket As String)
        ' Defaults are set before the ticket check, and an unknown ticket stops construction with
        ' a Session expired exception.
        Me.New()
        If Not App.Sessions.Contains(Ticket) Then
            Throw New Exception("Session expired.")
        End If
    End Sub


#End Region


End Class
