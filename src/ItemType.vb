' Describes one item type whose details are loaded from the ItemType table joined to QBXMLInfo
' when ID is assigned. Setting ID clears every field first and then fills them from the single
' matching row. A zero or unmatched ID therefore leaves the object in its cleared state with ID 0.
' A change is refused with error 548 when the type belongs to a top-level parent group whose ID is
' already used as MakeUseTypeID in ItemInventory.
Option Explicit On



<Serializable()> Public Class ItemType
    Const MODNAME As String = "ItemType"
    Private mName As String
    Private mQBName As String
    Private mShort As String
    Private mID As NCDataTypes.NC_ItemType
    Private mQBReqTag As String
    Private mIsNCItem As Boolean
    Private mHasQty As Boolean
    Private mParent As ItemGroup

    Public Property Parent() As ItemGroup
        Get
            Parent = mParent
        End Get
        Set(ByVal Value As ItemGroup)
            mParent = Value
        End Set
    End Property
    Friend ReadOnly Property QBReqTag() As String
        Get
            QBReqTag = mQBReqTag
        End Get
    End Property
    ''' <summary>
    ''' Drops the last seven characters of the request tag; for ItemInventoryQueryRq this gives
    ''' ItemInventory.
    ''' </summary>
    Friend ReadOnly Property QBType() As String
        Get
            QBType = Left(mQBReqTag, Len(mQBReqTag) - 7)
        End Get
    End Property
    Public ReadOnly Property QBName() As String
        Get
            QBName = mQBName
        End Get
    End Property
    Public ReadOnly Property IsNCItem() As Boolean
        Get
            IsNCItem = mIsNCItem
        End Get
    End Property
    Public ReadOnly Property Short_Renamed() As String
        Get
            Short_Renamed = mShort
        End Get
    End Property
    Public ReadOnly Property HasQty() As Boolean
        Get
            HasQty = mHasQty
        End Get
    End Property

    Public Property ID() As NCDataTypes.NC_ItemType
        Get
            ID = mID
        End Get
        Set(ByVal Value As NCDataTypes.NC_ItemType)
            Dim db As SQLHelper
            Dim ds As DataSet
            Dim sSql As String
            Dim lErrNum As Integer
            Dim sMod As String
            Dim sMsg As String
            Dim dr As DataRow

            ' Returning early when the value is unchanged also skips the in-use check and the
            ' database round trip.
            If mID = Value Then Exit Property 'already set.

            db = New SQLHelper

            If Parent IsNot Nothing Then
                ' The in-use check runs only for a parent group that has no parent of its own, and
                ' only when a nonzero type is being replaced. The connection is closed before
                ' RaiseError so it is not left open.
                If Parent.Parent Is Nothing Then
                    If mID <> 0 Then
                        sSql = " SELECT COUNT(MakeUseTypeID) AS Cnt From ItemInventory Where MakeUseTypeID = " & Parent.ID
                        ds = db.GetDataSet(sSql, Nothing, Nothing, Nothing, True)
                        If ds.Tables(0).Rows(0)("Cnt") > 0 Then
                            lErrNum = 548
                            sMod = MODNAME & ":ID_Let"
                            sMsg = "An Item Type cannot be changed on groups already in use. Please refer to the help for more information."
                            db.CloseConnection()
                            RaiseError(lErrNum, sMod, sMsg)
                        End If
                        ds = Nothing
                    End If

                End If
            End If
            Me.Clear()
            If Value = 0 Then
                'Clear.
                db.CloseConnection()
                Exit Property
            End If

            sSql = "SELECT ItemType.ItemType, ItemType.NCItemTypeID, ItemType.ItemTypeShort, QBXMLInfo.RequestTag, ItemType.QBType, ItemType.IsNCItem, ItemType.HasQty " & _
            " From ItemType INNER JOIN  QBXMLInfo ON ItemType.RequestTag = QBXMLInfo.QBXMLInfoID WHERE ItemType.IsNCItem <> 0 AND ItemType.NCItemTypeID= " & Value


            ds = db.GetDataSet(sSql, Nothing, Nothing, Nothing, True)
            If ds.Tables(0).Rows.Count = 0 Then
                'Invalid Item Type.
                db.CloseConnection()
                Exit Property
            End If

            mQBName = CStr(ds.Tables(0).Rows(0)("QBType"))
            ' The column name comes from MODNAME, which is ItemType, so renaming the constant
            ' would break this lookup.
            mName = CStr(ds.Tables(0).Rows(0)(MODNAME))
            mID = Value
            mShort = CStr(ds.Tables(0).Rows(0)("ItemTypeShort"))
            mIsNCItem = CBool(ds.Tables(0).Rows(0)("IsNCItem"))
            dr = ds.Tables(0).Rows(0)

            mQBReqTag = Nlz(dr("RequestTag"), "ItemInventoryQueryRq")

            mHasQty = CBool(ds.Tables(0).Rows(0)("HasQty"))
            ds = Nothing
            db.CloseConnection()

        End Set
    End Property
    Public ReadOnly Property Name() As String
        Get
            Name = mName
        End Get
    End Property
    ''' <summary>
    ''' Sets only the name after clearing, so ID stays 0 and the other fields stay empty.
    ''' </summary>
    Friend Sub Load(ByRef Name As String)
        Clear()
        mName = Name

    End Sub
    Friend Sub Clear()
        mQBName = ""
        mName = ""
        mID = 0
        mShort = ""
        mIsNCItem = False
        ' The request tag is reset to the string 0, not to an empty string.
        mQBReqTag = CStr(0)
        mHasQty = False
    End Sub
    Private Sub Class_Initialize_Renamed()
        Me.Clear()
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

End Class
