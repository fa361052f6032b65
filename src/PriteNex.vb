' Three COM-visible classes that hold data for an ordering workflow. ReqItem carries one stocked
' item: vendor details, cost and stock quantities, plus growable arrays of vendor IDs and order
' numbers and a Deps object that points back to the item. ReqItems stores ReqItem objects in a
' Visual Basic Collection keyed by ItemID, and rejects duplicates by calling RaiseError.
' ResponseMessage gathers Message objects keyed by ID and transaction type, looks up each type's
' name in the refTranType table, and can join all messages into one text block.
Option Strict Off
Option Explicit On
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices

''' <summary>
''' The ProgId lets COM clients create this class under that name.
''' </summary>
<ProgId("ReqItem_NET.ReqItem")>  _
Public Class ReqItem
    Private Const MODNAME As String = "OrderLineItem"
    Dim m_ItemID As Integer
    Dim m_ItemType As NCDataTypes.NC_ItemType
    Dim m_ItemName As String
    Dim m_VendorName As String
    Dim m_VendorPhone As String
    Dim m_VendorContact As String
    Dim m_Desc As String
    Dim m_UOM As Integer
    Dim m_ConvRate As Double
    Dim m_Dep As Deps
    Dim m_Cost As Double
    Dim m_Available As Double
    Dim m_OnOrder As Double
    Dim m_ReorderPoint As Double
    Dim m_ReorderAmount As Double
    Dim m_Required As Double
    Dim m_Reserved As Double
    Dim m_MaxQty As Double
    Dim m_Quantity As Double
    Dim m_Include As Boolean
    Dim m_Vendor As Integer
    Dim m_Leadtime As Short
    Dim m_Done As Boolean
    Dim m_OrderNo As Integer
    ''' <summary>
    ''' Stays Nothing until AddVendor or a caller-sized array fills it; only AddVendor grows it.
    ''' </summary>
    Dim m_Vendors() As Integer
    ''' <summary>
    ''' Class_Initialize_Renamed gives this one slot, so AddOrder with lDim 0 can write without
    ''' resizing.
    ''' </summary>
    Dim m_OrderNos() As Integer
    Dim m_ManufacturerName As String
    ''' <summary>
    ''' Only the constructor that checks the session sets this ticket; the parameterless constructor
    ''' leaves it Nothing.
    ''' </summary>
    Friend TicketField As String
    Private mobjPrefs As CompanyPreference
    Private mobjFlds As CustomFields

    Public Property ManufacturerName() As String
        Get
            ManufacturerName = m_ManufacturerName
        End Get
        Set(ByVal Value As String)
            m_ManufacturerName = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the item's own array, so changes a caller makes to its elements change
    ''' this item.
    ''' </summary>
    Public Property Vendors() As Integer()
        Get
            Vendors = m_Vendors
        End Get
        Set(ByVal Value() As Integer)
            ' Copies into the existing array instead of replacing it, so m_Vendors must already
            ' exist with at least Value.Length elements; Array.Copy throws if it is Nothing or too
            ' short.
            Array.Copy(Value, m_Vendors, Value.Length)
        End Set
    End Property
    Public Property OrderNos() As Integer()
        Get

            ' Returns the live internal array, not a copy.
            OrderNos = m_OrderNos

        End Get
        Set(ByVal Value() As Integer)

            ' After construction m_OrderNos has one element, so assigning a two-element array
            ' throws unless AddOrder has already grown it.
            Array.Copy(Value, m_OrderNos, Value.Length)
        End Set
    End Property


    Public Property ItemName() As String
        Get
            ItemName = m_ItemName
        End Get
        Set(ByVal Value As String)
            m_ItemName = Value
        End Set
    End Property
    Public Property VendorName() As String
        Get
            VendorName = m_VendorName
        End Get
        Set(ByVal Value As String)
            m_VendorName = Value
        End Set
    End Property
    Public Property VendorPhone() As String
        Get
            VendorPhone = m_VendorPhone
        End Get
        Set(ByVal Value As String)
            m_VendorPhone = Value
        End Set
    End Property
    Public Property VendorContact() As String
        Get
            VendorContact = m_VendorContact
        End Get
        Set(ByVal Value As String)
            m_VendorContact = Value
        End Set
    End Property

    Public Property Dependency() As Deps

        Get
            Return m_Dep
        End Get
        Set(ByVal value As Deps)
            m_Dep = value

        End Set
    End Property


    Public Property ItemID() As Integer
        Get
            ItemID = m_ItemID
        End Get
        Set(ByVal Value As Integer)
            m_ItemID = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Description = m_Desc
        End Get
        Set(ByVal Value As String)

            ' Keeps at most 255 characters; a 300-character description is cut to its first 255.
            m_Desc = Left(Value, 255)
        End Set
    End Property
    Public Property ConversionRate() As Double
        Get
            ConversionRate = m_ConvRate
        End Get
        Set(ByVal Value As Double)
            m_ConvRate = Value
        End Set
    End Property
    Public Property UOM() As Integer
        Get
            UOM = m_UOM
        End Get
        Set(ByVal Value As Integer)
            m_UOM = Value
        End Set
    End Property

    Public Property ItemType() As NCDataTypes.NC_ItemType
        Get
            ItemType = m_ItemType
        End Get
        Set(ByVal Value As NCDataTypes.NC_ItemType)
            m_ItemType = Value
        End Set
    End Property

    Public Property Cost() As Double
        Get
            Cost = m_Cost
        End Get
        Set(ByVal Value As Double)
            m_Cost = Value
        End Set
    End Property

    Public Property Available() As Double
        Get
            Available = m_Available
        End Get
        Set(ByVal Value As Double)
            m_Available = Value
        End Set
    End Property
    Public Property OnOrder() As Double
        Get
            OnOrder = m_OnOrder
        End Get
        Set(ByVal Value As Double)
            m_OnOrder = Value
        End Set
    End Property

    Public Property ReorderPoint() As Double
        Get
            ReorderPoint = m_ReorderPoint
        End Get
        Set(ByVal Value As Double)
            m_ReorderPoint = Value
        End Set
    End Property

    Public Property ReorderAmount() As Double
        Get
            ReorderAmount = m_ReorderAmount
        End Get
        Set(ByVal Value As Double)
            m_ReorderAmount = Value
        End Set
    End Property
    Public Property Reserved() As Double
        Get
            Reserved = m_Reserved
        End Get
        Set(ByVal Value As Double)
            m_Reserved = Value
        End Set
    End Property

    Public Property MaxQty() As Double
        Get
            MaxQty = m_MaxQty
        End Get
        Set(ByVal Value As Double)
            m_MaxQty = Value
        End Set
    End Property

    Public Property Required() As Double
        Get
            Required = m_Required
        End Get
        Set(ByVal Value As Double)
            m_Required = Value
        End Set
    End Property

    Public Property Quantity() As Double
        Get
            Quantity = m_Quantity
        End Get
        Set(ByVal Value As Double)
            m_Quantity = Value
        End Set
    End Property

    Public Property Include() As Boolean
        Get
            Include = m_Include
        End Get
        Set(ByVal Value As Boolean)
            m_Include = Value
        End Set
    End Property

    Public Property VendorID() As Integer
        Get
            VendorID = m_Vendor
        End Get
        Set(ByVal Value As Integer)
            m_Vendor = Value
        End Set
    End Property

    Public Property Leadtime() As Short
        Get
            Leadtime = m_Leadtime
        End Get
        Set(ByVal Value As Short)
            m_Leadtime = Value
        End Set
    End Property

    Public Property Done() As Boolean
        Get
            Done = m_Done
        End Get
        Set(ByVal Value As Boolean)
            ' Done latches: once True, later assignments are ignored, so setting False after True
            ' leaves it True.
            If m_Done = True Then
            Else
                m_Done = Value
            End If
        End Set
    End Property

    Public Property OrderNo() As Integer
        Get
            OrderNo = m_OrderNo
        End Get
        Set(ByVal Value As Integer)
            m_OrderNo = Value
        End Set
    End Property

    ''' <summary>
    ''' Appends a vendor ID only if it is not already present. The first add creates a one-element
    ''' array; each later add grows it by one with Preserve. Example: [5, 9] plus 7 gives [5, 9, 7],
    ''' while adding 9 again changes nothing.
    ''' </summary>
    Friend Sub AddVendor(ByRef value As Integer)
        If Not VendorExists(value) Then
            If m_Vendors Is Nothing OrElse m_Vendors.Length = 0 Then
                ReDim m_Vendors(0)
            Else
                ReDim Preserve m_Vendors(UBound(m_Vendors) + 1)
            End If
            m_Vendors(UBound(m_Vendors)) = value
        End If
    End Sub

    ''' <summary>
    ''' lDim is an index the caller tracks. For 0 it overwrites slot 0, which always exists after
    ''' initialization. For any other value it resizes to upper bound lDim + 1 and writes there.
    ''' Example: with slot 0 filled, lDim = 1 gives elements 0..2 with the value at index 2, and
    ''' index 1 stays 0.
    ''' </summary>
    Friend Sub AddOrder(ByRef value As Integer, ByRef lDim As Integer)

        If lDim = 0 Then

            m_OrderNos(lDim) = value
        Else
            ReDim Preserve m_OrderNos(lDim + 1)
            m_OrderNos(lDim + 1) = value
        End If

    End Sub
    ''' <summary>
    ''' Both constructors call this. It marks the dependency as a source, links it back to this item
    ''' through Parent, turns Include on by default and makes the one-slot order array that AddOrder
    ''' relies on.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        m_Dep = New Deps
        m_Dep.IsSource = True
        m_Include = True
        m_Dep.Parent = Me
        ReDim m_OrderNos(0)
    End Sub
    ''' <summary>
    ''' Leaves TicketField, preferences and custom fields unset, so members that need them only work
    ''' with the other constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    ''' <summary>
    ''' Throws before storing anything when the ticket is not in App.Sessions, so no object is built
    ''' for a missing session.
    ''' </summary>
    Public Sub New(Ticket As String, CoPrefs As CompanyPreference, _
          CustFlds As CustomFields)
        'check for valid session
        If App.Sessions.Contains(Ticket) = False Then _
            Throw New Exception("Session expired.")

        TicketField = Ticket
        mobjPrefs = CoPrefs
        mobjFlds = CustFlds
        Class_Initialize_Renamed()
    End Sub
    Private Sub Class_Terminate_Renamed()
        m_Dep = Nothing
    End Sub
    ''' <summary>
    ''' Linear scan that stops at the first match. It returns False for a Nothing or empty array and
    ''' when no element matches. The Long argument is compared with the Integer elements by value.
    ''' </summary>
    Private Function VendorExists(ByVal Value As Long) As Boolean
        Dim lValue As Integer
        If m_Vendors Is Nothing OrElse m_Vendors.Length = 0 Then
            VendorExists = False
        Else
            For lValue = 0 To UBound(m_Vendors)
                If m_Vendors(lValue) = Value Then
                    VendorExists = True
                    Exit For
                End If
            Next
        End If
    End Function

End Class
''' <summary>
''' Wraps a Visual Basic Collection. Add keys each item by its ItemID, converted to a string under
''' Option Strict Off.
''' </summary>
<ProgId("ReqItems_NET.ReqItems")>  _
Public Class ReqItems
    Implements System.Collections.IEnumerable
    Private Const MODNAME As String = "ReqItems"
    'local collection

    'local variable to hold collection
    Private m_Col As Collection
    ''' <summary>
    ''' A numeric Index is read as a 1-based position, not an ItemID, so a lookup by ItemID must
    ''' pass the ID as a string, such as "42".
    ''' </summary>
    Default Public ReadOnly Property Items(ByVal Index As Object) As ReqItem
        Get
            'used when referencing an element in the collection
            'Index contains either the Index or Key to the collection,
            'this is why it is declared as an Object
            Items = m_Col.Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' Declared as Short, so a collection of more than 32767 items cannot be converted and the
    ''' property fails.
    ''' </summary>
    Public ReadOnly Property Count() As Short
        Get
            'used when retrieving the number of elements in the
            'collection
            Count = m_Col.Count()
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        'this property allows you to enumerate
        'this collection with the For...Each syntax
        GetEnumerator = m_Col.GetEnumerator
    End Function
    Private Sub Class_Initialize_Renamed()
        'creates the collection when this class is created
        m_Col = New Collection
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    Private Sub Class_Terminate_Renamed()
        'destroys collection when this class is terminated
        m_Col = Nothing
    End Sub
    ''' <summary>
    ''' A duplicate ItemID makes Collection.Add fail. The error is caught here, RaiseError is called
    ''' with 530, and the function exits without setting its result. On success the same object is
    ''' returned for chaining.
    ''' </summary>
    Public Function Add(ByRef value As ReqItem) As ReqItem
        On Error Resume Next
        m_Col.Add(value, value.ItemID)
        If Err.Number Then
            RaiseError(530, "ReqItems:Add", "")
            Exit Function
        Else
            On Error GoTo 0
        End If
        Add = value
    End Function

    ''' <summary>
    ''' A string Index is checked as a key; this works with ItemID keys written as strings.
    ''' </summary>
    Public Function Exists(ByRef Index As Object) As Boolean
        Exists = m_Col.Contains(Index)
    End Function

    ''' <summary>
    ''' Converts to the same string form that Add uses as a key. A missing key makes
    ''' Collection.Remove throw, so the result is True only when the removal succeeded.
    ''' </summary>
    Public Function Remove(ByVal ItemID As Long) As Boolean
        m_Col.Remove(CStr(ItemID))
        Remove = True
    End Function
End Class
''' <summary>
''' Gathers Message objects keyed "ID:TranType". Each entry stores the transaction name read from
''' the database at the time it is added.
''' </summary>
<ProgId("ResponseMessage_NET.ResponseMessage")>  _
Public Class ResponseMessage
    ' local variable(s) to hold property value(s)
    Private m_colMessages As Collection 'local copy
    ''' <summary>
    ''' Each message is added with a leading CRLF, and the first two characters are cut off
    ''' afterwards. Example: two messages give vbCrLf &amp; "A 1 x" &amp; vbCrLf &amp; "B 2 y",
    ''' which becomes "A 1 x" &amp; vbCrLf &amp; "B 2 y". An empty collection returns Nothing.
    ''' </summary>
    Public ReadOnly Property AllMessages() As String
        Get
            'returns a string that has all messages strung together in a string
            Dim objMsg As Message
            Dim strMsgs As String
            Dim strDelim As Object

            strDelim = vbCrLf
            strMsgs = Nothing

            For Each objMsg In m_colMessages
                strMsgs = strMsgs & strDelim & objMsg.TranText & " " & objMsg.ID & " " & objMsg.Description
            Next

            If Not strMsgs = Nothing Then strMsgs = Mid(strMsgs, 3)

            AllMessages = strMsgs

            objMsg = Nothing
        End Get
    End Property

    ''' <summary>
    ''' A non-default Index wins over Key and is a 1-based position. A Key must be in the
    ''' "ID:TranType" form that AddMessage builds. If neither is given, the result is Nothing.
    ''' </summary>
    Public ReadOnly Property Message(Optional ByVal Index As Integer = -1, Optional ByVal Key As String = "") As Message
        Get
            If Index = -1 Then
                If Key <> "" Then
                    Message = m_colMessages.Item(Key)
                Else
                    Message = Nothing
                End If
            Else
                Message = m_colMessages.Item(Index)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the live collection, so callers can add or remove entries directly.
    ''' </summary>
    Public ReadOnly Property Messages() As Collection
        Get
            Messages = m_colMessages
        End Get
    End Property

    ''' <summary>
    ''' Uses the same precedence as Message: a position first, then a key. If both are left at their
    ''' defaults, nothing is removed.
    ''' </summary>
    Public Sub RemoveMessage(Optional ByRef Index As Short = -1, Optional ByRef Key As String = "")
        If Index = -1 Then
            If Key <> "" Then
                'remove the item from the collection
                m_colMessages.Remove(Key)
            End If

        Else
            'remove the item from the collection
            m_colMessages.Remove(Index)
        End If
    End Sub
    ''' <summary>
    ''' Each call opens its own SQLHelper connection to look up the transaction name. If the lookup
    ''' fails, the text is left empty and the message is still added. Adding the same ID and
    ''' TranType twice makes Collection.Add throw, because no handler surrounds it.
    ''' </summary>
    Public Sub AddMessage(ByRef plID As Long, ByRef pTranType As NCDataTypes.NC_TranType, _
                          Optional ByRef psDesc As String = "", _
                          Optional ByRef pbCompleted As Boolean = True, _
                          Optional ByRef plCode As Long = -1)

        Dim objMessage As Message
        Dim objDb As SQLHelper = Nothing
        Dim sSQL As String = ""
        Dim sTranText As String = ""

        Try
            objDb = New SQLHelper
            ' CStr of the enum gives its numeric value, so the query filters on the integer ID.
            sSQL = "SELECT TxnTypeName FROM refTranType WHERE TxnTypeID = " & CStr(pTranType)
            ' A Nothing result becomes an empty string through CStr. Any exception, such as an
            ' unreachable database, falls into the Catch block below.
            sTranText = CStr(objDb.ExecScalar(sSQL))

        Catch ex As Exception
            'squash error for not in use database
            sTranText = ""
        Finally
            ' Finally closes the connection whether or not the query succeeded.
            If Not objDb Is Nothing Then
                objDb.CloseConnection()
                objDb = Nothing
            End If
        End Try

        objMessage = New Message
        objMessage.TranText = sTranText
        objMessage.ID = plID
        objMessage.Code = plCode
        objMessage.Completed = pbCompleted
        objMessage.Description = psDesc

        objMessage.TranType = pTranType

        'the add method takes a string so concatenate the keys into one string
        m_colMessages.Add(objMessage, objMessage.ID & ":" & objMessage.TranType)
        objMessage = Nothing

    End Sub
    Private Sub Class_Initialize_Renamed()
        'creates the collection when this class is created
        m_colMessages = New Collection
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    Private Sub Class_Terminate_Renamed()
        'destroys collection when this class is terminated
        m_colMessages = Nothing
    End Sub
End Class
