' Holds one lot or serial number record for an item (lot number, expiry, description and custom
' fields) and builds the stored-procedure call that saves it. Each setter routes through ChangeVal
' with m_IsLoaded and m_HasChanged, and custom fields set m_HasChanged when SetValue reports a
' change. GetSaveSQL passes both the current and the originally loaded lot number. Save runs that
' call in the caller's transaction and then resets the old number and the change flag.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal

Imports Microsoft.VisualBasic.ControlChars

<Serializable, ProgIdAttribute("cItemLot_NET.cItemLot")> _
Public Class cItemLot

    Private m_ItemID As Integer
    Private m_LotSer As String
    ''' <summary>
    ''' Holds the lot number as it was when loaded. LotSer writes it only while IsLoaded is false.
    ''' </summary>
    Private m_OldLotSer As String
    ''' <summary>
    ''' Defaults to the moment of construction, so a lot whose expiry is never set is saved with
    ''' that time.
    ''' </summary>
    Private m_Expiry As Date = Now
    Private m_Descrip As String

    Private m_HasChanged As Boolean
    Private m_IsLoaded As Boolean
    Public IsLotEntry As Boolean
    Public ItemName As String

    ''' <summary>
    ''' Custom field values, created in the constructor and read through CustomFieldTable by
    ''' CustomField, CustomFieldS and GetSaveSQL.
    ''' </summary>
    Private colCF As Collection

    Private Const MODNAME As String = "cLots"

    Public Property ItemID() As Integer
        Get
            Return m_ItemID
        End Get
        Set(ByVal Value As Integer)
            m_ItemID = Value
        End Set
    End Property

    Public Property Expiry() As Date
        Get
            Return m_Expiry
        End Get
        Set(ByVal Value As Date)
            m_Expiry = ChangeVal(m_IsLoaded, m_Expiry, Value, m_HasChanged, False, "")
        End Set
    End Property

    Public Property LotSer() As String
        Get
            Return m_LotSer
        End Get
        Set(ByVal Value As String)
            ' Values that fail the 50-character check are dropped and the current lot number
            ' stays.
            If Not CheckFieldLen("LotSer", Value, 50, "cLots:LotSer_Let") Then Exit Property

            ' Once loading ends, the old number stays put. For example, if "A1" is loaded and then
            ' set to "B2", the save sends B2 as the new number and A1 as the old one.
            If Not m_IsLoaded Then m_OldLotSer = Value
            m_LotSer = ChangeVal(m_IsLoaded, m_LotSer, Value, m_HasChanged, False, "")
        End Set
    End Property

    Public Property Descrip() As String
        Get
            Return m_Descrip
        End Get
        Set(ByVal Value As String)
            If Not CheckFieldLen("Descrip", Value, 50, "cLots:Descrip_Let") Then Exit Property

            m_Descrip = ChangeVal(m_IsLoaded, m_Descrip, Value, m_HasChanged, False, "")
        End Set
    End Property

    Public Property IsLoaded() As Boolean
        Get
            Return m_IsLoaded
        End Get
        Set(ByVal Value As Boolean)
            m_IsLoaded = Value
        End Set
    End Property

    Public Property HasChanged() As Boolean
        Get
            Return m_HasChanged
        End Get
        Set(ByVal Value As Boolean)
            m_HasChanged = Value
        End Set
    End Property

    ''' <summary>
    ''' As the default property, item("Name") reads or writes a custom field of tblItem_LotSer.
    ''' </summary>
    Default Public Property CustomField(ByVal FieldName As String) As Object
        Get
            CustomField = App.CustomFields.GetValue(colCF, FieldName, CustomFieldTable)
        End Get
        Set(ByVal Value As Object)
            If App.CustomFields.SetValue(colCF, FieldName, CustomFieldTable, Value) Then
                m_HasChanged = True
            End If
        End Set
    End Property

    Public ReadOnly Property CustomFieldTable() As String
        Get
            CustomFieldTable = "tblItem_LotSer"
        End Get
    End Property

    Public ReadOnly Property CustomFieldS() As Collection
        Get
            CustomFieldS = colCF
        End Get
    End Property

    Private Sub Class_Initialize_Renamed()
        colCF = New Collection
    End Sub

    Friend Function GetSaveSQL() As String
        ' Arguments go in this order: item ID, new lot, old lot, expiry, description, then custom
        ' field values. Description goes through FixValue, not FixField.
        GetSaveSQL = "exec sp_UpdateItem_LotSer " & m_ItemID & "," & _
                      FixField(m_LotSer, NCDataTypes.NCFieldType.ncString) & "," & _
                      FixField(m_OldLotSer, NCDataTypes.NCFieldType.ncString) & "," & _
                      FixField(m_Expiry, NCDataTypes.NCFieldType.ncDate) & "," & _
                      FixValue(m_Descrip, "String", 0) & "," & App.CustomFields.GetSaveValuesOrFields(CustomFieldTable, Me, True)
    End Function

    ''' <summary>
    ''' Being Friend, instances are created only inside this assembly, with colCF ready before any
    ''' custom field access.
    ''' </summary>
    Friend Sub New()
        Class_Initialize_Renamed()
    End Sub

    ''' <summary>
    ''' Writes the lot through GetSaveSQL in the caller's transaction, named TranName there, and
    ''' leaves it unchanged under its saved number.
    ''' </summary>
    Friend Sub Save(ByVal TranName As String, ByVal Conn As SqlClient.SqlConnection, ByVal Tran As SqlClient.SqlTransaction)
        Call New SQLHelper(False).ExecNonQuery(GetSaveSQL(), Conn, Tran)
        ' The next save then sends this number as the old one.
        m_OldLotSer = m_LotSer
        m_HasChanged = False
    End Sub

End Class
