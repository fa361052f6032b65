' Loads one sales tax item from the ItemSalesTax table and exposes its fields as properties.
' Assigning ID is the only loading path: it clears every field, then runs a two-statement batch,
' and a rate from the second result set, when one is returned, replaces the table's TaxRate. IsNew
' and IsInQuickBooks are derived from mID and mListID rather than stored. The change flag is
' cleared after a load, set by Clear and by a differing ListID, but left untouched by the Name,
' Description and TaxRate setters.
Imports System.Runtime.InteropServices
Imports NCDataTypes
<ProgId("ItemSalesTax_NET.ItemSalesTax")> <Serializable()> Public Class ItemSalesTax
Private Const MODNAME As String = "ItemSalesTax"
Private colCF As Collection
Private mQB As QBRef
Private mProxyID As Integer
Private mSubLevel As Short
Private mIsLoaded As Boolean
Private mIsNew As Boolean
Private mQBHasChanged As Boolean, mQBCCInfoHasChanged As Boolean
Private mID As Integer
Private mName As String
Private mVendor As Integer
Private mRate As Double
Private mItemType As NC_ItemType
Private mDesc As String
Private mListID As String
Private mEditSequence As String
Private mIsActive As Boolean
Private mHasChanged As Boolean
Private m_DateCreated As Date, m_DateLastModified As Date
    Public Event ActivityMessage(ByRef Message As String)

Public ReadOnly Property IsActive() As Boolean
Get
IsActive = mIsActive
End Get
End Property

Public ReadOnly Property IsInActive() As Boolean
Get
IsInActive = Not mIsActive
End Get
End Property

    Friend Property ListID() As String
        Get
            ListID = mListID
        End Get
        Set(ByVal Value As String)
            ' Only a different value marks the item as changed, so re-assigning the same ListID
            ' keeps a freshly loaded item clean.
            If mListID <> Value Then
                mListID = Value
                mHasChanged = True
            End If
        End Set
    End Property

    Friend ReadOnly Property EditSequence() As String
        Get
            EditSequence = mEditSequence
        End Get
    End Property

    Public ReadOnly Property IsInQuickBooks() As Boolean
        Get
            ' An empty ListID is the only state that reports false.
            If mListID = "" Then
                IsInQuickBooks = False
            Else
                IsInQuickBooks = True
            End If
        End Get
    End Property

Public Property ID() As Integer
Get
ID = mID
End Get
Set(ByVal Value As Integer)
Dim objSQL As New SQLHelper
            Dim SQL As String
            Dim objRS As DataSet

            Dim objRow As DataRow

            ' Re-assigning the current ID skips the query entirely; assigning 0 ends after Clear,
            ' leaving a blank item whose IsNew is true.
            If mID = Value Then Exit Property
            Clear()
            If Value = 0 Then Exit Property
            ' The batch returns up to two tables: the item row first, then whatever sp_GetTaxRate
            ' yields for the same ID.
            SQL = " SELECT ListID, Name, IsActive, EditSequence, ItemDesc, TaxRate, TaxVendorRef, NCItemTypeID " & _
                  " FROM ItemSalesTax" & _
                  " WHERE NCItemSalesTaxID = " & Value & "; exec sp_GetTaxRate " & Value
            Try
            objRS = objSQL.GetDataSet(SQL, , , , True)
            ' Exiting here still runs Finally, and mID stays 0 from Clear, so asking for a missing
            ' ID such as 42 leaves ID at 0 rather than 42.
            If objRS.Tables(0).Rows.Count = 0 Then Exit Property
            mID = Value
            objRow = objRS.Tables(0).Rows(0)
            mName = Nlz(objRow!Name, "")
            mDesc = Nlz(objRow!ItemDesc, "")
            mItemType = Nlz(objRow!NCItemTypeID, 0)
            mVendor = Nlz(objRow!TaxVendorRef, 0)
            mListID = Nlz(objRow!ListID, "")
            mEditSequence = Nlz(objRow!EditSequence, "")
            mIsActive = objRS.Tables(0).Rows(0).Item("IsActive")
            ' Clear set the flag to True, so it must be reset after the fields are filled or every
            ' loaded item would look edited.
            mHasChanged = False
            mRate = Nlz(objRow!TaxRate, 0)
            ' The first column of the second table's first row overrides the rate read from the
            ' ItemSalesTax row.
            If objRS.Tables.Count = 2 Then mRate = Nlz(objRS.Tables(1).Rows(0)(0), 0)

            Finally
            objSQL.CloseConnection()
            End Try
        End Set
    End Property

Public Property Name() As String
Get
Name = mName
End Get
Set(ByVal Value As String)
mName = Value
End Set
End Property

Public Property Description() As String
Get
Description = mDesc
End Get
Set(ByVal Value As String)
mDesc = Value
End Set
End Property

Public Property HasChanges() As Boolean
Get
HasChanges = mHasChanged
End Get
Set(ByVal Value As Boolean)
mHasChanged = Value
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


''' <summary>
''' New items start active; Clear restores the same default.
''' </summary>
Private Sub Class_Initialize_Renamed()

mIsActive = True
End Sub


Private Sub Class_Terminate_Renamed()

End Sub
Public Sub New()
MyBase.New()
Class_Initialize_Renamed()
End Sub
Public Property TaxRate() As Double
Get
TaxRate = mRate
End Get
Set(ByVal Value As Double)
mRate = Value
End Set
End Property

Public ReadOnly Property Vendor() As Integer
Get
Vendor = mVendor
End Get
End Property

Public ReadOnly Property ItemType() As NC_ItemType
Get
ItemType = mItemType
End Get
End Property

''' <summary>
''' Resets all loaded fields to blank values and marks the object as changed; ID's setter depends on
''' this so a failed or zero load leaves no stale data behind.
''' </summary>
Private Sub Clear()

mID = 0
mName = ""
mVendor = 0
mRate = 0
mItemType = 0
mDesc = ""
mListID = ""
mEditSequence = ""
mIsActive = True
mHasChanged = True
End Sub

    ''' <summary>
    ''' Returns the MODNAME constant, so custom fields for this class are keyed by "ItemSalesTax".
    ''' </summary>
    Public ReadOnly Property CustomFieldTable() As String
        Get
            CustomFieldTable = MODNAME
        End Get
    End Property

End Class
