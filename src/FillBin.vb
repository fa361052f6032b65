' Holds one bin's share of a fill line item: a bin ID, a shipped quantity, a Lots collection, a
' change flag and an original quantity kept for variance checks. Quantity reads as the sum of the
' lot quantities whenever lots exist, and otherwise as the stored quantity. Setting Quantity while
' the session's shared object is loaded runs a chain of checks. On shipping and customer-return
' tickets it can then refresh the package count, the weight and the line price. When the object is
' not loaded, the value is simply stored. Parent must be set before BinID or Quantity, because
' both reach the session through Parent.Parent.TicketField.
Option Explicit On

Imports System.Runtime.InteropServices

<Serializable(), ProgIdAttribute("FillBin_NET.FillBin")> _
Public Class FillBin
    Private Const MODNAME As String = "FillBin"

    Private m_BinID As Integer
    Private m_HasChanged As Boolean
    Private m_Lots As Lots
    Private m_Index As Integer
    Private m_QtyShipped As Double
	
	Private m_QtyShipOrig As Double 'Original Qty for variance check
	
    Friend Property OriginalQty() As Double
        Get
            OriginalQty = m_QtyShipOrig
        End Get
        Set(ByVal value As Double)
            m_QtyShipOrig = value
        End Set
    End Property
	
    Private mParent As FillBins
    Public Property Parent() As FillBins
        Get
            Parent = mParent
        End Get
        Set(ByVal value As FillBins)
            mParent = value
            ' Gives the lots collection this bin as its parent; m_Lots always exists here, because
            ' the constructor creates it.
            m_Lots.Parent = Me
        End Set
    End Property
	
    Friend Property Index() As Integer
        Get
            Index = m_Index
        End Get
        Set(ByVal value As Integer)
            m_Index = value
        End Set
    End Property
	
    Public Property Lots() As Lots
        Get
            Lots = m_Lots
        End Get
        Set(ByVal value As Lots)
            m_Lots = value
            ' A newly assigned lots collection starts with its change flag cleared, so attaching
            ' it does not by itself make the bin report a change.
            Me.Lots.HasChanged = False
        End Set
    End Property
	
    Public Property BinID() As Integer
        Get
            BinID = m_BinID
        End Get
        Set(ByVal Value As Integer)
            
            ' The assignment goes through ChangeVal, which receives the session's loaded flag, the
            ' old and new IDs and this bin's change flag; Parent must already be set for the
            ' session lookup to work.
            m_BinID = ChangeVal(App.Sessions.Item(Parent.Parent.TicketField).ObjShare.IsLoaded, m_BinID, Value, m_HasChanged)

        End Set
    End Property

    Friend Property HasChanged() As Boolean
        Get
            
            ' The bin counts as changed if either its own flag or its lots report a change;
            ' otherwise the getter returns the default False.
            If m_HasChanged = True Then
                HasChanged = True
            ElseIf Me.Lots.HasChanged = True Then
                HasChanged = True
            End If
        End Get
        Set(ByVal Value As Boolean)
            ' Setting the flag also sets it on the lots, so a single False clears the whole bin.
            m_HasChanged = Value
            Me.Lots.HasChanged = Value
        End Set
    End Property
	
    Public Property Quantity() As Double
        Get
            ' With lots present the quantity is derived, e.g. lots of 3 and 2.5 give 5.5, and
            ' m_QtyShipped is ignored.
            If Me.Lots.Count > 0 Then
                Dim tmpLot As Lot
                Dim tL As Integer
                For tL = 1 To Me.Lots.Count
                    tmpLot = Me.Lots.Lot(tL)
                    Quantity = Quantity + tmpLot.Quantity
                Next
            Else
                Quantity = m_QtyShipped
            End If
        End Get
        Set(ByVal Value As Double)
            Dim Params As DataSet
            With App.Sessions.Item(Parent.Parent.TicketField).ObjShare
                ' Checks apply only to a loaded ticket; otherwise the Else branch stores the value
                ' directly.
                If .IsLoaded Then
                    ' The checks run in order and the first match raises: quote tickets, bins that
                    ' carry lots, negative values outside adjustments, read-only lines, and then
                    ' items that are not counted.
                    If .TranType = NCDataTypes.NC_TranType.NC_TranType_Quote Then
                        RaiseError(521, "FillBin:Quantity_Let")
                    ElseIf Lots.Count > 0 Then
                        RaiseError(544, "FillBin:Quantity_Let")
                    ElseIf Value < 0 And .TranType <> NCDataTypes.NC_TranType.NC_TranType_Adjustment Then
                        RaiseError(531, "FillBin:Quantity_Let")
                    ElseIf FillLineIsReadOnly(App.Sessions.Item(Parent.Parent.TicketField).ObjShare, Parent.Parent) And .IsLoaded Then
                        RaiseError(527, "FillBin:Quantity_Let")
                    ElseIf IsItemCounted(Parent.Parent.ItemType) = False Then
                        RaiseError(548, "FillBin:Quantity")
                    Else
                        ' Serialized items accept only zero; this check runs only after the chain
                        ' above has passed.
                        If Parent.Parent.IsSerialized = True And Value <> 0 Then
                            RaiseError(539, "FillBin:Quantity")
                        End If
                        ' An unchanged value skips every side effect below, including the price
                        ' lookup.
                        If m_QtyShipped <> Value Then
                            m_QtyShipped = ChangeVal(.IsLoaded, m_QtyShipped, Value, m_HasChanged)
                            If .TranType = NCDataTypes.NC_TranType.NC_TranType_Shipping Then
                                ' Package count and total weight are recomputed from all line
                                ' items, each only when its preference is on.
                                If Parent.Parent.Parent.Parent.objPrefs.GetValue("CountPckgOnShip", True) Then
                                    .Packages = .LineItems.TotalQuantity
                                End If
                                If Parent.Parent.Parent.Parent.objPrefs.GetValue("TotalWeight", False) Then
                                    .Weight = .LineItems.TotalWeight
                                End If
                            End If

                            If .TranType = NCDataTypes.NC_TranType.NC_TranType_Shipping _
                                Or .TranType = NCDataTypes.NC_TranType.NC_TranType_CustReturn Then
                                ' The price is fetched again only for lines with DocNo 0 whose
                                ' item has volume pricing, since the price then depends on the new
                                ' quantity.
                                If Parent.Parent.OrderRef.DocNo = 0 And Parent.Parent.SOItemInfo.HasVolumePrice Then
                                    Dim cmd As SQLHelper = New SQLHelper
                                    Try
                                        ' Me.Quantity here is the value just stored, because a bin
                                        ' with lots never reaches this point; both it and the
                                        ' exchange rate pass through FixFX before being joined
                                        ' into the stored procedure call.
                                        Params = cmd.GetDataSet("exec sp_GetPrice " & Parent.Parent.ItemID & "," _
                                                         & FixFX(Me.Quantity, NCDataTypes.NC_FX.NC_ConvertToUS) _
                                                         & "," & .Customer _
                                                         & "," & .FX.ID _
                                                         & "," & FixFX(.FX.ExchangeRate, NCDataTypes.NC_FX.NC_ConvertToUS))
                                        ' Takes the Price column of the first returned row and
                                        ' converts it for display with the line's conversion rate.
                                        Parent.Parent.Price = GetDisplayAmount(Parent.Parent.ConversionRate, Params.Tables(0).Rows(0).Item("Price"), 1, 1)
                                    Catch x As Exception
                                        Throw x
                                    Finally
                                        Params = Nothing
                                        ' The connection is closed whether or not the lookup
                                        ' succeeded.
                                        cmd.CloseConnection()
                                    End Try
                                End If
                            End If

                        End If
                    End If
                Else
                    m_QtyShipped = Value
                End If
            End With
        End Set
		
	End Property

    ''' <summary>
    ''' Stores the value directly, with no checks, no side effects and no ChangeVal call.
    ''' </summary>
    Friend WriteOnly Property QuantitySave() As Double
        Set(ByVal value As Double)
            m_QtyShipped = value
        End Set
    End Property
	
	Private Sub Class_Initialize_Renamed()
		' Lots must exist from construction, because Parent, HasChanged and Quantity all
		' dereference it.
		m_Lots = New Lots
	End Sub
	Friend Sub New()
		MyBase.New()
		Class_Initialize_Renamed()
	End Sub
	
    Friend Sub SetQtyWithoutVerify(ByRef value As Double)
        ' Skips every check and side effect of the Quantity setter, but still goes through
        ' ChangeVal as if the ticket were loaded, passing the change flag.
        m_QtyShipped = ChangeVal(True, m_QtyShipped, value, m_HasChanged)
    End Sub
End Class
