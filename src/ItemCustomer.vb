Imports System.Runtime.InteropServices

<Serializable(), _
 ProgId("ItemCustomer_NET.ItemCustomer")> _
Public Class ItemCustomer
    Const MODNAME As String = "ItemCustomer"
#Region " Private local variables to hold property values "
    Private m_Customer As Integer
    Private m_PartNo As String
    Private m_ICID As Integer
    Private m_HasChanged As Boolean
#End Region

#Region "Internal Properties"
    ''' <summary>
    ''' Gets or sets the Item Customer ID.
    ''' </summary>
    ''' <value>An <see cref="System.Int32"/> id value.</value>
    ''' <remarks></remarks>
    Friend Property ICID() As Integer
        Get
            Return m_ICID
        End Get
        Set(ByVal Value As Integer)
            ' This setter leaves m_HasChanged alone, so Save can write back the generated ICID
            ' without marking the entry as changed.
            m_ICID = Value
        End Set
    End Property
#End Region

#Region "Public Properties"
    ''' <summary>
    ''' Gets or sets the Item Customer Customer ID.
    ''' </summary>
    ''' <value>An <see cref="System.Int32"/> id value.</value>
    ''' <remarks></remarks>
    Public Property Customer() As Integer
        Get
            Customer = m_Customer
        End Get
        Set(ByVal Value As Integer)
            m_Customer = modDalFuncs.ChangeVal(True, m_Customer, Value, m_HasChanged, False, "")
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets the customer part number.
    ''' </summary>
    ''' <value>An <see cref="System.String"/> value.</value>
    ''' <remarks>It set, this value cannot be greater than 50 characters in length.</remarks>
    Public Property PartNo() As String
        Get
            PartNo = m_PartNo
        End Get
        Set(ByVal Value As String)
            ' Limit is 50 characters. If the check returns False, m_PartNo is not assigned and
            ' keeps its previous value.
            If modDalFuncs.CheckFieldLen("Part No", Value, 50, MODNAME) Then
                m_PartNo = modDalFuncs.ChangeVal(True, m_PartNo, Value, m_HasChanged, False, "")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets if the item customer has been changed or not since the last save.
    ''' </summary>
    ''' <value>A <see cref="System.Boolean"/> value.</value>
    Public Property HasChanged() As Boolean
        Get
            HasChanged = m_HasChanged
        End Get
        Set(ByVal Value As Boolean)
            ' Only this flag is set. ItemCustomers.HasChanged sets it on every entry to clear the
            ' flags after Load and Save.
            m_HasChanged = Value
        End Set
    End Property
#End Region

End Class
