' Holds one row of the Term table in memory. Setting ID loads the name, account, payment type,
' active flag, list identifier and modification time through SQLHelper, while Clear resets the
' fields. The ListID, Account and TermPayment setters raise the dirty flag only when the value
' actually changes, and HasChanges reports that flag. IsNew and IsInQuickBooks are derived from an
' ID of 0 and an empty ListID. Only code inside the assembly can create instances, and AddNew
' clears and returns the same instance instead of a new one.
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Data.SqlClient

<Serializable()>
<System.Runtime.InteropServices.ProgId("Term_NET.Term")> _
Public Class Term

    Const MODNAME As String = "Term"

    Dim mID As Integer
    Dim mName As String
    Dim mType As NCDataTypes.TermType 'The payment type of this predefined term
    Dim mAccount As Integer
    ''' <summary>
    ''' Raised by the ListID, Account and TermPayment setters, and cleared by Clear and by a
    ''' successful load.
    ''' </summary>
    Dim mIsDirty As Boolean
    Dim mListID As String
    Dim mEditSequence As String
    Dim mIsActive As Boolean

    ''' <summary>
    ''' Copy of the name as loaded, set only when a row is read.
    ''' </summary>
    Dim mOrigName As String
    ''' <summary>
    ''' Set from TimeModified only when that column is not NULL.
    ''' </summary>
    Dim m_DateLastModified As Date

    Public Function AddNew() As Term

        Clear()
        Return Me

    End Function

    ''' <summary>
    ''' Set only by loading through ID.
    ''' </summary>
    Public ReadOnly Property IsActive() As Boolean
        Get
            '==================================================================
            IsActive = mIsActive
            '==================================================================
        End Get
    End Property

    Public Property ListID() As String
        Get
            ListID = mListID
        End Get
        Set(ByVal Value As String)
            If Not mListID = Value Then
                mListID = Value
                mIsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' True for any non-empty ListID. Clear empties ListID, so a cleared term reports False.
    ''' </summary>
    Public ReadOnly Property IsInQuickBooks() As Boolean
        Get
            If mListID = "" Then
                IsInQuickBooks = False
            Else
                IsInQuickBooks = True
            End If
        End Get
    End Property

    Public Property ID() As Integer
        Get
            '==================================================================
            ID = mID
            '==================================================================
        End Get
        Set(ByVal Value As Integer)
            ' Zero clears the term instead of querying.
            If Value = 0 Then
                Clear()
                Exit Property
            End If
            ' Reassigning the loaded ID returns early, so no reload happens and unsaved changes
            ' remain.
            If Value = ID Then Exit Property

            Dim db = New SQLHelper()
            Dim oDALRs As cDAL
            Dim sSQL As String

            Try
                ' Cleared before the query so that, when no row matches, the term is left empty
                ' with ID 0 and IsNew is True.
                Clear()
                sSQL = " SELECT Name, AccountID, TermType, IsActive, TimeModified, ListID " & _
                       " FROM Term " & _
                       " WHERE NCTermID = " & CStr(Value)
                ' Get the record for the specified NCTermID.
                Dim dsTerm = db.GetDataSet(sSQL)

                oDALRs = New cDAL

                If dsTerm Is Nothing Then Exit Property

                ' Only the first row of the first table is read.
                If dsTerm.Tables(0).Rows.Count > 0 Then
                    mID = Value
                    ' Name and IsActive are cast without a NULL check, so a NULL in either column
                    ' throws InvalidCastException.
                    mName = CType(dsTerm.Tables(0).Rows(0).Item("Name"), String)
                    mOrigName = mName
                    mAccount = Nlz(dsTerm.Tables(0).Rows(0).Item("AccountID"), 0)
                    mType = CType(Nlz(dsTerm.Tables(0).Rows(0).Item("TermType"), NCDataTypes.TermType.NC_TermTypeAR), NCDataTypes.TermType)
                    mListID = CStr(Nlz(dsTerm.Tables(0).Rows(0).Item("ListID"), ""))
                    mIsActive = CType(dsTerm.Tables(0).Rows(0).Item("IsActive"), Boolean)
                    ' A freshly loaded term reports HasChanges as False.
                    mIsDirty = False

                    If Not IsDBNull(dsTerm.Tables(0).Rows(0).Item("TimeModified")) Then
                        m_DateLastModified = CType(dsTerm.Tables(0).Rows(0).Item("TimeModified"), Date)
                    End If
                End If

            Catch ex As Exception
                Throw (ex)
            Finally
                ' Runs on success, early exit and failure alike, closing the helper's connection.
                db.CloseConnection()
            End Try
        End Set
    End Property

    Public Property Account() As Integer
        Get
            '==================================================================
            Account = mAccount
            '==================================================================
        End Get
        Set(ByVal Value As Integer)
            If mAccount = Value Then Exit Property
            mAccount = Value
            mIsDirty = True
        End Set
    End Property

    Public Property Name() As String
        Get
            '==================================================================
            Name = mName
            '==================================================================
        End Get
        Set(ByVal Value As String)
            ' Unlike the other setters, this one does not mark the term dirty.
            mName = Value
        End Set
    End Property
    Public Property TermPayment() As NCDataTypes.TermType
        Get
            '==================================================================
            TermPayment = mType
            '==================================================================
        End Get
        Set(ByVal Value As NCDataTypes.TermType)
            If Not mType = Value Then
                mType = Value
                mIsDirty = True
            End If
        End Set
    End Property

    Public Property HasChanges() As Boolean
        Get
            '==================================================================
            HasChanges = mIsDirty
            '==================================================================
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

#Region "Methods Available in Immediate Window"
    ''' <summary>
    ''' Reports problems through RaiseError instead of returning False: code 527 for a term that was
    ''' never loaded (ID 0), and 556 for a name that contains a colon. InStr is 1-based, so "Net:30"
    ''' gives 4, which is above 0. The method returns True once both checks pass.
    ''' </summary>
    Friend Function Validate() As Boolean
        Dim lErrNum As Integer
        Dim sFunc As String
        Dim sSource As String


        If IsNew Then
            lErrNum = 527
            sFunc = "Term:Validate_Term"
            sSource = "cannot add a term."
            RaiseError(lErrNum, sFunc, sSource)
        End If

        If InStr(mName, ":") > 0 And Not IsDBNull(InStr(mName, ":")) Then
            lErrNum = 556
            sFunc = "Term:Validate_Currency"
            sSource = "mName cannot contain the character "":"" "
            RaiseError(lErrNum, sFunc, sSource)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Leaves mIsActive, mOrigName and the modification date as they were.
    ''' </summary>
    Friend Sub Clear()
        mID = 0
        mName = ""
        mType = NCDataTypes.TermType.NC_TermTypeCash
        mAccount = 0
        mIsDirty = False
        mListID = ""
        mEditSequence = ""
        ' mType ends as NC_TermTypeAR, the later of the two assignments.
        mType = NCDataTypes.TermType.NC_TermTypeAR

    End Sub


    ''' <summary>
    ''' Sets only the name on a cleared term. ID stays 0, so IsNew is True, and because the Name
    ''' setter does not mark the term dirty, HasChanges is False.
    ''' </summary>
    Friend Sub Load(ByRef Name As String)
        Clear()
        Me.Name = Name
    End Sub

#End Region

    ''' <summary>
    ''' Friend, so no code outside the assembly can construct a Term directly.
    ''' </summary>
    Friend Sub New()
    End Sub

End Class
