''' <summary>
''' Holds one vendor's purchasing terms for an item, with its row counter IVCntr and a change flag.
''' The terms are vendor number, part number, cost, minimum order, order increment, lead time, UPC
''' and a default flag. The term setters pass the new value and m_HasChanged through ChangeVal,
''' while Name, Parent, IVCntr and HasChanged are stored directly. PartNo and VendorUPC are assigned
''' only when CheckFieldLen accepts them against a 50-character limit. Setting the default flag to
''' True walks the owning ItemVendors by index and sets each other entry to False, so Parent must be
''' assigned first; those False assignments do not loop again.
''' </summary>
<System.Runtime.InteropServices.ProgId("ItemVendor_NET.ItemVendor")> Public Class ItemVendor


    Private Const MODNAME As String = "ItemVendor"

    Private m_Vendor As Integer
    Private m_Name As String
    Private m_PartNo As String
    Private m_MinOrder As Double
    Private m_OrderIncrement As Double
    Private m_ConvRate As Double
    Private m_Default As Boolean
    Private m_HasChanged As Boolean
    Private m_Cost As Double
    Private m_Leadtime As Integer
    Private m_IVCntr As Integer
    Private m_VendorUPC As String
    Private m_Parent As ItemVendors

    Property Parent() As ItemVendors
        Get
            Parent = m_Parent
        End Get
        Set(value As ItemVendors)
            m_Parent = value
        End Set
    End Property
    Property Name() As String
        Get
            Name = m_Name
        End Get
        Set(ByVal rhs As String)
            m_Name = rhs
        End Set
    End Property

    Friend Property IVCntr() As Integer
        Get
            IVCntr = m_IVCntr
        End Get
        Set(value As Integer)
            m_IVCntr = value
        End Set
    End Property
    Property Leadtime() As Integer
        Get
            Leadtime = m_Leadtime
        End Get
        Set(ByVal rhs As Integer)
            m_Leadtime = ChangeVal(True, m_Leadtime, rhs, m_HasChanged)
        End Set
    End Property
    Property Cost() As Double
        Get
            Cost = m_Cost
        End Get
        Set(ByVal rhs As Double)
            If m_Cost <> rhs Then
                m_Cost = ChangeVal(True, m_Cost, rhs, m_HasChanged)
            End If
        End Set
    End Property
    Property Vendor() As Integer
        Get
            Vendor = m_Vendor
        End Get
        Set(ByVal rhs As Integer)
            m_Vendor = ChangeVal(True, m_Vendor, rhs, m_HasChanged)

        End Set
    End Property
    Property MinOrder() As Double
        Get
            MinOrder = m_MinOrder
        End Get
        Set(ByVal rhs As Double)

            m_MinOrder = ChangeVal(True, m_MinOrder, rhs, m_HasChanged)
        End Set
    End Property
    Property OrderIncrement() As Double
        Get
            OrderIncrement = m_OrderIncrement
        End Get
        Set(ByVal rhs As Double)
            m_OrderIncrement = ChangeVal(True, m_OrderIncrement, rhs, m_HasChanged)

        End Set
    End Property

    Property VendorUPC() As String
        Get
            VendorUPC = m_VendorUPC
        End Get
        Set(ByVal value As String)
            If CheckFieldLen("Vendor UPC", value, 50, MODNAME) Then
                m_VendorUPC = ChangeVal(True, m_VendorUPC, value, m_HasChanged)
            End If
        End Set
    End Property

    Property PartNo() As String
        Get
            PartNo = m_PartNo
        End Get
        Set(ByVal rhs As String)
            If CheckFieldLen("Part No", rhs, 50, MODNAME) Then
                m_PartNo = ChangeVal(True, m_PartNo, rhs, m_HasChanged)
            End If
        End Set
    End Property


    Property Default_Renamed() As Boolean
        Get
            Default_Renamed = m_Default
        End Get
        Set(ByVal rhs As Boolean)
            Dim i As Integer, iv As ItemVendor

            m_Default = ChangeVal(True, m_Default, rhs, m_HasChanged)
            If m_Default Then
                For i = 1 To Parent.Count
                    iv = Parent.Item2(i)
                    If iv IsNot Me Then
                        iv.Default_Renamed = False
                    End If
                Next
                iv = Nothing
            End If
        End Set
    End Property

    Property HasChanged() As Boolean
        Get
            HasChanged = m_HasChanged
        End Get
        Set(ByVal rhs As Boolean)
            m_HasChanged = rhs
        End Set
    End Property
End Class
