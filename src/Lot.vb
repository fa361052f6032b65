' Holds one lot entry of a line item: a quantity, a comment, a part-of text and the cItemLot it
' refers to, with change tracking that includes the lot. Each setter reaches the active
' transaction by walking four Parent steps up to the line item, taking its TicketField and looking
' up App.Sessions(ticket).ObjShare, so a Lot must be attached to its Lots before any setter runs.
' The Quantity setter enforces the transaction's rules and, on shipping documents, also refreshes
' packages, weight and the volume price.
Imports System.Runtime.InteropServices

<Serializable(),  _
ProgId("Lot_NET.Lot")>  _
Public Class Lot

#Region "Member and Property Accessors"
    Private Const MODNAME As String = "cLot"
    Private m_dblQtySave As Double
    Private m_Comment As String
    Private m_objItemLot As cItemLot
    Private m_PartOf As String
    Private m_HasChanged As Boolean
    Private m_QtyShipOrig As Double
    Private m_Index As Integer
    Private mParent As Lots

    Friend Property OriginalQty() As Double
        Get
            OriginalQty = m_QtyShipOrig
        End Get
        Set(ByVal Value As Double)
            m_QtyShipOrig = Value
        End Set
    End Property

    Public Property Parent() As Lots
        Get
            Parent = mParent
        End Get

        Set(ByVal Value As Lots)
            mParent = Value
        End Set
    End Property

    Public Property Quantity() As Double
        Get
            Quantity = m_dblQtySave
        End Get
        Set(ByVal Value As Double)
            Dim rs As DataSet
            Dim objParent As Object
            Dim objHelper As New SQLHelper

            Try
                ' While the transaction is not loaded, the value is stored with no checks and is
                ' not marked as a change; the checks below apply only once the transaction is
                ' loaded.
                objParent = App.Sessions(Parent.Parent.Parent.Parent.TicketField).ObjShare
                If objParent.IsLoaded Then
                    ' Negative quantities are allowed only on adjustments; for example, setting -5
                    ' on a shipping document raises 531.
                    If (objParent.TranType <> NCDataTypes.NC_TranType.NC_TranType_Adjustment And Value < 0) Then
                        RaiseError(531, "cLot:Quantity_Let", "")
                        Exit Property
                    ElseIf FillLineIsReadOnly(objParent, Parent.Parent.Parent.Parent) And objParent.IsLoaded Then 'locked, can't change--but if adding new, can be changed before the line has been written
                        RaiseError(527, "cLot:AddLot", "")
                        Exit Property
                    ElseIf Not Parent.Parent.Parent.Parent.IsSerialized Then
                        RaiseError(539, "cLot:Quantity", "This item is not serialized.")
                        Exit Property
                    ElseIf Not (IsItemCounted(Parent.Parent.Parent.Parent.ItemType)) Then
                        RaiseError(548, "cLot:Quantity", "")
                        Exit Property
                    End If
                Else
                    m_dblQtySave = Value
                    Exit Property
                End If

                ' Assigning the current quantity changes nothing and leaves HasChanged as it was.
                If m_dblQtySave <> Value Then
                    ' The value is stored first because the totals and the price lookup below read
                    ' the new quantity through LineItems and the Quantity getter.
                    m_dblQtySave = Value
                    ' When the preference is missing, CountPckgOnShip defaults to True and
                    ' TotalWeight to False, so on a shipping document packages follow the lines'
                    ' total quantity unless that is turned off.
                    If CBool(App.CompanyPrefs.GetValue("CountPckgOnShip", True)) And objParent.TranType = NCDataTypes.NC_TranType.NC_TranType_Shipping Then
                        objParent.Packages = objParent.LineItems.TotalQuantity
                    End If
                    If CBool(App.CompanyPrefs.GetValue("TotalWeight", False)) And objParent.TranType = NCDataTypes.NC_TranType.NC_TranType_Shipping Then
                        objParent.Weight = objParent.LineItems.TotalWeight
                    End If
                    'Price might be affected
                    If objParent.TranType = NCDataTypes.NC_TranType.NC_TranType_Shipping Or objParent.TranType = NCDataTypes.NC_TranType.NC_TranType_CustReturn Then
                        ' The line is repriced only for shipping and customer returns, and only
                        ' when it has no order reference (DocNo 0) and has a volume price, because
                        ' the price then depends on the quantity.
                        If Parent.Parent.Parent.Parent.OrderRef.DocNo = 0 And Parent.Parent.Parent.Parent.SOItemInfo.HasVolumePrice Then

                            ' sp_GetPrice receives the item, the converted new quantity, the
                            ' customer, the currency ID and the converted exchange rate; the Price
                            ' from the first row is passed through GetDisplayAmount with the
                            ' line's ConversionRate.
                            rs = objHelper.GetDataSet("exec sp_GetPrice " & Parent.Parent.Parent.Parent.ItemID & "," & FixFX(Quantity, NCDataTypes.NC_FX.NC_ConvertToUS) & "," & objParent.Customer & "," & objParent.FX.ID & "," & FixFX(objParent.FX.ExchangeRate, NCDataTypes.NC_FX.NC_ConvertToUS))
                            Parent.Parent.Parent.Parent.Price = GetDisplayAmount(Parent.Parent.Parent.Parent.ConversionRate, rs.Tables(0).Rows(0).Item("Price"), 1, 1)
                            rs = Nothing
                        End If
                    End If
                    m_HasChanged = True
                End If
            Catch ex As Exception
                Throw ex
            Finally
                ' The helper's connection is closed on every path, including the Exit Property
                ' returns above.
                objHelper.CloseConnection()
            End Try
        End Set
    End Property
    Public Property Comment() As String
        Get
            Comment = m_Comment
        End Get
        Set(ByVal Value As String)
            Dim objParent As Object

            objParent = App.Sessions(Parent.Parent.Parent.Parent.TicketField).ObjShare
            ' A comment over 50 characters is rejected by CheckFieldLen and the old value stays.
            If CheckFieldLen("Comment", Value, 50, MODNAME & ":Comment_Let") Then
                m_Comment = ChangeVal(objParent.IsLoaded, m_Comment, Value, m_HasChanged, False, "")
                ' The comment is copied into the lot's description only while that description is
                ' empty, so an existing description is kept.
                If Me.ItemLot.Descrip = "" Then Me.ItemLot.Descrip = m_Comment
            End If
        End Set
    End Property
    Public Property ItemLot() As cItemLot
        Get
            ItemLot = m_objItemLot
        End Get
        Set(ByVal Value As cItemLot)
            Dim objParent As Object

            objParent = App.Sessions(Parent.Parent.Parent.Parent.TicketField).ObjShare
            ' Replaces the lot reference through ChangeVal in the same way as the text fields,
            ' using the transaction's loaded flag.
            m_objItemLot = ChangeVal(objParent.IsLoaded, m_objItemLot, Value, m_HasChanged, False, "")
        End Set
    End Property
    Public Property PartOf() As String
        Get
            PartOf = m_PartOf
        End Get

        Set(ByVal Value As String)
            Dim objParent As Object

            objParent = App.Sessions(Parent.Parent.Parent.Parent.TicketField).ObjShare
            If CheckFieldLen("PartOf", Value, 50, MODNAME & ":PartOf_Let") Then
                m_PartOf = ChangeVal(objParent.IsLoaded, m_PartOf, Value, m_HasChanged, False, "")
            End If
        End Set
    End Property
    Public Property HasChanged() As Boolean
        Get
            ' True if either this entry or its cItemLot has changed; the setter writes both flags,
            ' so clearing it also clears the lot's own flag.
            HasChanged = m_HasChanged Or ItemLot.HasChanged
        End Get

        Set(ByVal Value As Boolean)
            m_HasChanged = Value
            ItemLot.HasChanged = Value
        End Set
    End Property


    Friend Property Index() As Integer
        Get
            Index = m_Index
        End Get
        Set(ByVal Value As Integer)
            m_Index = Value
        End Set
    End Property

#End Region
#Region "Constructors and Destructors"
    Private Sub Class_Initialize_Renamed()
        ' Creating the cItemLot up front means ItemLot, HasChanged and the Comment copy never meet
        ' Nothing on a new Lot.
        m_objItemLot = New cItemLot
    End Sub
    Public Sub New()
        Class_Initialize_Renamed()
    End Sub
    Private Sub Class_Terminate_Renamed()
        m_objItemLot = Nothing
    End Sub

#End Region
End Class
