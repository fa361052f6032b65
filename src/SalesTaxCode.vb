' Holds one sales tax code record: its name, description, type, active and taxable flags, a list
' ID and edit sequence, and federal and state rates and exemptions. Assigning a nonzero ID that
' differs from the current one reads that row from the SalesTaxCode table. Assigning zero resets
' every field through Clear. Load fills the basic fields straight from caller values without a
' query. HasChanges exposes the dirty flag that the ID, ListID and SalesTaxTypeID setters and
' Clear raise.
Option Explicit On
Imports CDBNETSQL.CDBNETSQL

<Serializable> _
<System.Runtime.InteropServices.ProgId("SalesTaxCode_NET.SalesTaxCode")> _
Public Class SalesTaxCode
    Private Const MODNAME As String = "SalesTaxCode"

    ''' <summary>
    ''' Zero means no record is loaded; Clear sets it back to zero.
    ''' </summary>
    Private mID As Integer
    Private mName As String
    Private mType As NCDataTypes.SalesTaxType
    Private mIsTaxable As Boolean
    Private mDesc As String
    ''' <summary>
    ''' Dirty flag read and written through HasChanges. It is set on a load, by Clear and when
    ''' ListID or SalesTaxTypeID actually change, but not by the rate, exemption or IsTaxable
    ''' setters or by Load.
    ''' </summary>
    Private mIsDirty As Boolean
    Private mListID As String
    Private mEditSequence As String
    Private mIsActive As Boolean
    Private mFedTaxRate As Double
    Private mStateTaxRate As Double
    Private mFedIsExempt As Boolean
    Private mStateIsExempt As Boolean
    Private mIsPiggyback As Boolean

    ''' <summary>
    ''' Sets the ID directly, without querying the database or touching the dirty flag, unlike the
    ''' ID property. The Object argument is converted to Integer on assignment, so a value that
    ''' cannot convert throws here.
    ''' </summary>
    Friend Sub SetID(ByVal value As Object)
        mID = value
    End Sub

#Region "Scripting Interface"
    Public Property FedTaxRate As Double
        Get
            Return mFedTaxRate
        End Get
        Set(ByVal Value As Double)
            mFedTaxRate = Value
        End Set
    End Property

    Public Property StateTaxRate As Double
        Get
            Return mStateTaxRate
        End Get
        Set(ByVal Value As Double)
            mStateTaxRate = Value
        End Set
    End Property

    Public Property FedIsExempt As Boolean
        Get
            Return mFedIsExempt
        End Get
        Set(ByVal Value As Boolean)
            mFedIsExempt = Value
        End Set
    End Property

    Public Property StateIsExempt As Boolean
        Get
            Return mStateIsExempt
        End Get
        Set(ByVal Value As Boolean)
            mStateIsExempt = Value
        End Set
    End Property

    Public Property IsPiggyback As Boolean
        Get
            Return mIsPiggyback
        End Get
        Set(ByVal Value As Boolean)
            mIsPiggyback = Value
        End Set
    End Property
#End Region 'Scripting Interface

    Public Property IsTaxable() As Boolean
        Get
            Return Me.mIsTaxable
        End Get
        Set(ByVal Value As Boolean)
            Me.mIsTaxable = Value
        End Set
    End Property

    Friend ReadOnly Property EditSequence() As String
        Get
            Return mEditSequence
        End Get
    End Property

    ReadOnly Property IsActive() As Boolean
        Get
            Return mIsActive
        End Get
    End Property

    Friend Property ListID() As String
        Get
            Return Me.mListID
        End Get
        Set(ByVal Value As String)
            ' VB string comparison treats Nothing and "" as equal, so replacing Nothing with ""
            ' leaves the record clean.
            If mListID <> Value Then
                Me.mListID = Value
                mIsDirty = True
            End If
        End Set
    End Property

    'V-86
    ReadOnly Property IsInQuickBooks() As Boolean
        Get
            ' The = comparison also matches Nothing, so a code never given a list ID reports
            ' False; any non-empty ID, such as "A1", reports True.
            If mListID = "" Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public Property ID() As Integer
        Get
            Return Me.mID
        End Get
        Set(ByVal Value As Integer)
            Dim lconn As New SQLHelper
            Dim lsql As String
            Dim lds As DataSet

            Try
                ' Assigning the current ID again does nothing, so the record is neither reloaded
                ' nor re-marked dirty; assigning 0 when already 0 likewise skips Clear.
                If Me.mID <> Value Then
                    If Value = 0 Then
                        Me.Clear()
                    Else
                        ' The integer is concatenated into the WHERE clause. The Tax1 columns feed
                        ' the federal fields and the Tax2 columns feed the state fields.
                        lsql = " SELECT Name, [Desc], SalesTaxTypeID, IsActive, ListID, EditSequence,IsTaxable, " & _
                               " Tax1Rate, Tax2Rate, IsTax1Exempt, IsTax2Exempt, IsPiggybackRate " & _
                               " FROM SalesTaxCode " & _
                               " WHERE NCSalesTaxCodeID = " & Value
                        lds = lconn.GetDataSet(lsql, Nothing, Nothing, Nothing, True)

                        ' Leaving here still runs the Finally block, so the connection is closed
                        ' and the object keeps its previous values.
                        If lds Is Nothing Then
                            Exit Property
                        End If
                        ' When no row matches, mID and every other field stay as they were, so
                        ' reading ID afterwards still returns the old value.
                        If lds.Tables(0).Rows.Count > 0 Then
                            mID = Value
                            Me.mName = lds.Tables(0).Rows(0)("Name")
                            mDesc = Nlz(lds.Tables(0).Rows(0)("Desc"), "")
                            Me.mIsActive = lds.Tables(0).Rows(0)("IsActive")
                            mListID = Nlz(lds.Tables(0).Rows(0)("ListID"), "") 'V-86
                            mEditSequence = Nlz(lds.Tables(0).Rows(0)("EditSequence"), "")
                            ' A null type column falls back to StateAndFed, the same default that
                            ' Clear and Load use.
                            If IsDBNull(lds.Tables(0).Rows(0)("SalesTaxTypeID")) Then
                                mType = NCDataTypes.SalesTaxType.StateAndFed
                            Else
                                mType = lds.Tables(0).Rows(0)("SalesTaxTypeID")
                            End If
                            mIsTaxable = lds.Tables(0).Rows(0)("IsTaxable")
                            Me.mFedTaxRate = Nlz(lds.Tables(0).Rows(0)("Tax1Rate"), 0)
                            Me.mStateTaxRate = Nlz(lds.Tables(0).Rows(0)("Tax2Rate"), 0)
                            Me.mFedIsExempt = Nlz(lds.Tables(0).Rows(0)("IsTax1Exempt"), False)
                            Me.mStateIsExempt = Nlz(lds.Tables(0).Rows(0)("IsTax2Exempt"), False)
                            Me.mIsPiggyback = Nlz(lds.Tables(0).Rows(0)("IsPiggybackRate"), False)

                            ' A successful load marks the object dirty even though its values
                            ' match the database row.
                            mIsDirty = True
                        End If
                    End If
                End If
            Catch ex As Exception
                Throw ex
            Finally
                ' Runs on every path, including the early exit and a rethrown exception.
                lconn.CloseConnection()
            End Try
        End Set
    End Property

    Public ReadOnly Property Description() As String
        Get
            Return mDesc
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return Me.mName
        End Get
    End Property

    Public Property SalesTaxTypeID() As NCDataTypes.SalesTaxType
        Get
            Return Me.mType
        End Get
        Set(ByVal Value As NCDataTypes.SalesTaxType)
            If Me.mType <> Value Then
                Me.mType = Value
                mIsDirty = True
            End If
        End Set
    End Property

    Public Property HasChanges() As Boolean
        Get
            Return mIsDirty
        End Get
        Set(ByVal Value As Boolean)
            mIsDirty = Value
        End Set
    End Property

    ''' <summary>
    ''' Resets to an empty, active, non-taxable StateAndFed code with zero rates, and leaves it
    ''' marked dirty.
    ''' </summary>
    Private Sub Clear()
        Me.mID = 0
        Me.mName = ""
        Me.mType = NCDataTypes.SalesTaxType.StateAndFed
        Me.mDesc = ""
        Me.mIsDirty = True
        Me.mIsActive = True
        Me.mIsTaxable = False
        mListID = "" 'V-86
        mEditSequence = ""
        Me.mFedTaxRate = 0
        Me.mStateTaxRate = 0
        Me.mFedIsExempt = False
        Me.mStateIsExempt = False
        Me.mIsPiggyback = False
    End Sub

    ''' <summary>
    ''' Copies the given values into the fields without a query; the ByRef arguments are only read.
    ''' ListID, EditSequence, IsTaxable, the rates, the exemptions and the dirty flag keep their
    ''' current values.
    ''' </summary>
    Public Sub Load(ByRef ID As Integer, ByRef Name As String, ByRef Active As Boolean, Optional ByRef Desc As String = "", _
                    Optional ByRef STTypeID As NCDataTypes.SalesTaxType = NCDataTypes.SalesTaxType.StateAndFed)

        mID = ID
        mName = Name
        mDesc = Desc
        mType = STTypeID
        mIsActive = Active

    End Sub

    ''' <summary>
    ''' Only code in the same assembly can create instances. Fields start at their type defaults, so
    ''' IsActive reads False until Load or an ID lookup sets it.
    ''' </summary>
    Friend Sub New()

    End Sub

End Class
