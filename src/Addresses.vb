#Region " Imports  "

Imports System.Data.SqlClient

#End Region

<Serializable(), System.Runtime.InteropServices.ProgId("Addresses_NET.Addresses")> _
Public Class Addresses
	Implements System.Collections.IEnumerable
    '+---------------------------------------------------------------------------
    '|   Class :     Addresses
    '|   Purpose :   PROVIDES THE MECHANISM TO CONTAIN AND MANIPULATE MULTIPLE
    '|               Address OBJECTS BY COLLATING THEM IN A COLLECTION
    '|
    '+---------------------------------------------------------------------------

    '+--------------------------------------------------------------+
    '|   Module Level Variables
    '+--------------------------------------------------------------+
    Const MODNAME As String = "Addresses"

    'COLLECTION TO CONTAIN ADDRESSES
    Private m_Addresses As Collection
    ''' <summary>
    ''' Holds saved addresses that were removed from m_Addresses until they are written to the
    ''' database.
    ''' </summary>
    Private m_DeletedItems As Collection
    'FLAG STIPULATING WHETHER COLLECTION HAS OBJECTS CONTAINED WTHIN
    Private m_IsLoaded As Boolean
    'FLAG STIPULATING WHETHER OBJECTS COLLECTION HAS A CHANGE
    Private m_HasChanged As Boolean
    'PARENT OBJECT CONTAINING THIS COLLECTION
    Private m_Parent As Object

#Region " Class Property Procedures  "

    Public Property Parent() As Object
        Get
            Return Me.m_Parent
        End Get
        Set(ByVal value As Object)
            Me.m_Parent = value
        End Set
    End Property

    '+--------------------------------------------------------------+
    '|   Property Name   : IsLoaded
    '|   Type            : GET
    '|   Parameters      : NONE
    '|   Returns         : SUCCESS OR FALURE (BOOLEAN)
    '|   Abstract        : READS THE IsLoaded FLAG
    '+--------------------------------------------------------------+
    Public ReadOnly Property IsLoaded() As Boolean
        Get
            IsLoaded = m_IsLoaded
        End Get
    End Property


    '+--------------------------------------------------------------+
    '|   Property Name : DeletedItems
    '|   Type            : GET
    '|   Parameters      : NONE
    '|   Returns         : Collection
    '|   Abstract        : READS THE DeletedItems 
    '+--------------------------------------------------------------+
    Friend ReadOnly Property DeletedItems() As Collection
        Get
            DeletedItems = m_DeletedItems
        End Get
    End Property

    '+--------------------------------------------------------------+
    '|   Property Name   : Item
    '|   Type            : GET
    '|   Parameters      : Index (VARIANT)
    '|   Returns         : Address (OBJECT)
    '|   Abstract        : READS THE COLLECTION AND RETURNS AN Address OBJECT
    '|                   : BY INDEX OR KEY (DEFAULT PROPERTY)
    '+--------------------------------------------------------------+
    Default Public ReadOnly Property Item(ByVal Index) As Address
        Get
            Item = m_Addresses.Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' Keys are the SeqNum values as strings, as set by the Add methods.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Key As String) As Address
        Get
            Item = m_Addresses.Item(Key)
        End Get
    End Property

    '+--------------------------------------------------------------+
    '|   Property Name   : Count
    '|   Type            : GET
    '|   Parameters      : NONE
    '|   Returns         : "The Number Of Objects" (SHORT)
    '|   Abstract        : READS THE NUMBER OF OBJECTS IN THE COLLECTION
    '+--------------------------------------------------------------+
    Public ReadOnly Property Count() As Short
        Get
            ' The count is returned as a Short.
            Count = m_Addresses.Count
        End Get
    End Property

    '+--------------------------------------------------------------+
    '|   Property Name   : HasChanged
    '|   Type            : GET/SET
    '|   Parameters      : hasChanged (BOOLEAN)
    '|   Returns         : SUCCESS OR FAILURE (BOOLEAN)
    '|   Abstract        : READS OR SETS THE HAS CHANGED FLAG OF CONTAINED OBJECTS 
    '|                   : IN THE COLLECTION
    '+--------------------------------------------------------------+
    Public Property HasChanged() As Boolean
        Get
            ' The collection's own flag records adds and deletes. The items are checked only when
            ' that flag is clear.
            If m_HasChanged Then HasChanged = True : Exit Property

            '+--------------------------------------------------------------+
            '|   LOOP THROUGH THE COLLECTION CHECKING THE ADDRESS HAS CHANGED
            '|   FLAG
            '+--------------------------------------------------------------+
            Dim Item As Address
            For Each Item In m_Addresses
                'CHECK FOR CHANGE
                If Item.HasChanged Then HasChanged = True : Exit Property
            Next

            HasChanged = False
        End Get
        Set(ByVal value As Boolean)

            '+--------------------------------------------------------------+
            '|   SET HAS CHANGED FLAG
            '+--------------------------------------------------------------+
            m_HasChanged = value

            '+--------------------------------------------------------------+
            '|   RECURSE THROUGH OBJECTS AND RESET HASCHANGED FLAG
            '+--------------------------------------------------------------+
            'IF NOT VALUE
            If Not value Then
                Dim Item As Address
                For Each Item In m_Addresses
                    Item.HasChanged = value
                Next
            End If

        End Set
    End Property


    ''' <summary>
    ''' Queued deletions are discarded by replacing the collection with a fresh, empty one.
    ''' </summary>
    Friend Sub ResetDeleted()
        'Create new instance in Collection
        m_DeletedItems = Nothing
        m_DeletedItems = New Collection
    End Sub

#End Region

#Region " Class Method Procedures   "
    '+--------------------------------------------------------------+
    '|   Method Name   : GetEnumerator
    '|   Parameters      : NONE
    '|   Returns         : Enumerator
    '|   Abstract        : RETURNS THE ENUMERATION OF CONTAINED OBJECTS WITHIN THE
    '|                   : COLLECTION
    '+--------------------------------------------------------------+
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = m_Addresses.GetEnumerator()
    End Function


    '+--------------------------------------------------------------+
    '|   Method Name   : Delete
    '|   Parameters      : Index (VARIANT)
    '|   Returns         : NONE
    '|   Abstract        : REMOVES AN Address OBJECT FROM THE COLLECTION AND SETS THE
    '|                   : HAS CHANGED FLAG SO THAT THE DELETION CAN BE SYNCHRONISED
    '|                   : WITH THE SERVER DATABASE AT THE APPROPRIATE TIME
    '+--------------------------------------------------------------+
    Public Sub Delete(ByRef Index)

        ' Index may be a 1-based position or a SeqNum key, as with the Item property.
        Dim objAddress As Address = CType(m_Addresses.Item(Index), Address)
        '+--------------------------------------------------------------+
        '|   CHECK IF ITEM IS Default
        '+--------------------------------------------------------------+
        If objAddress.IsDefault Then
            RaiseError(582, "Addresses:Addresses_Delete", _
                      "Cannot delete the default address.")
        End If

        '+--------------------------------------------------------------+
        '|   TEST IF THIS IS A DELETE OF AN EXISTING ADDRESS
        '+--------------------------------------------------------------+
        If objAddress.ID <> 0 Then
            m_DeletedItems.Add(objAddress)
            m_HasChanged = True
        End If
        'REMOVE FROM COLLECTION
        m_Addresses.Remove(Index)

    End Sub

    '+--------------------------------------------------------------+
    '|   Method Name   : Class_Initialize
    '|   Parameters      : NONE
    '|   Returns         : NOTHING
    '|   Abstract        : THIS SUBROUTINE IS CALLED WHEN THE CLASS IS CREATED AND
    '|                   : INITIALISES THE COLLECTION OBJECTS
    '+--------------------------------------------------------------+
    Private Sub Class_Initialize_Renamed()
        'CREATE NEW INSTANCE IN COLLECTION
        m_Addresses = New Collection
        m_DeletedItems = New Collection
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    'Overloaded for passing a fully formed Address Object
    Public Function Add(ByVal address As Address) As Address

        ' Parent is set before the address is stored, so the address can reach this collection.
        address.Parent = Me

        ' The key is the new SeqNum as a string: one past the highest held, so with 1 and 3 held
        ' (2 deleted) the new one gets SeqNum 4 and key "4".
        address.SeqNum = 1
        For Each objAddress As Address In m_Addresses
            If objAddress.SeqNum >= address.SeqNum Then address.SeqNum = objAddress.SeqNum + 1
        Next

        '+--------------------------------------------------------------+
        '|   ADD OBJECT TO COLLECTION
        '+--------------------------------------------------------------+
        m_Addresses.Add(address, CStr(address.SeqNum))

        Return address
    End Function

    '+--------------------------------------------------------------+
    '|   Method Name   : Add
    '|   Parameters      : AddSeqNo (INTEGER)
    '|   Returns         : Address OBJECT 
    '|   Abstract        : CREATES A Address OBJECT ADDS IT TO THE COLLECTION
    '|                   : THEN RETURNS A REFERENCE TO THE CREATED OBJECT
    '+--------------------------------------------------------------+
    Public Function Add(ByRef AddSeqNo As Integer, _
                        Optional ByRef RefTable As NC_AddressType = NC_AddressType.NC_AddType_Customer, _
                        Optional ByRef AddType As NC_AddressType = NC_AddressType.NC_AddType_ShipTo _
                        ) As Address

        ' The parent's type decides both values, so whatever the caller passes is ignored. Because
        ' the parameters are ByRef, the caller's variables are overwritten too. Any parent not
        ' named "Customer" is treated as a vendor.
        If TypeName(Parent) = "Customer" Then
            RefTable = NC_AddressType.NC_AddType_Customer
            AddType = NC_AddressType.NC_AddType_ShipTo
        Else
            RefTable = NC_AddressType.NC_AddType_Vendor
            AddType = NC_AddressType.NC_AddType_BillTo
        End If

        Dim objAddress As New Address
        objAddress.SeqNum = AddSeqNo


        '+--------------------------------------------------------------+
        '|   ADD OBJECT TO COLLECTION
        '+--------------------------------------------------------------+
        On Error Resume Next
        ' On Error Resume Next is in force here, so a failed Add, such as a key already used by
        ' another address, does not stop the method. The property assignments below still run, and
        ' the error return then gives Nothing and leaves the collection unchanged.
        m_Addresses.Add(objAddress, CStr(AddSeqNo))

        '+--------------------------------------------------------------+
        '|   PROPERTY ASSIGNMENTS
        '+--------------------------------------------------------------+
        objAddress.AddrRefTable = RefTable
        objAddress.AddrType = AddType
        '+--------------------------------------------------------------+
        '|   SET PARENT
        '+--------------------------------------------------------------+
        objAddress.Parent = Me

        'ERROR RETURN
        If Err.Number <> 0 Then Return Nothing

Cleanup:
        On Error GoTo 0

        m_HasChanged = True

        Return objAddress

    End Function

    '+--------------------------------------------------------------+
    '|   Method Name   : NameExists
    '|   Parameters      : AddressTitle (STRING)
    '|   Returns         : true or false (BOOLEAN)
    '|   Abstract        : CHECKS THE COLLECTION FOR A EXISTING NAME
    '+--------------------------------------------------------------+
    Public Function NameExists(ByRef AddressTitle As String) As Boolean

        Dim objAddress As Address

        '+--------------------------------------------------------------+
        '|   LOOP ROUND THE COLLECTION
        '+--------------------------------------------------------------+
        For Each objAddress In m_Addresses
            '+--------------------------------------------------------------+
            '|   CHECK FOR DUPLICATES
            '+--------------------------------------------------------------+
            If (objAddress.Title = AddressTitle) Then
                NameExists = True
                Exit Function
            End If
        Next

        NameExists = False

    End Function

    '+--------------------------------------------------------------+
    '|   Method Name   : IdExists
    '|   Parameters      : ID (INTEGER)
    '|   Returns         : true or false (BOOLEAN)
    '|   Abstract        : CHECKS THE COLLECTION FOR A EXISTING ID
    '+--------------------------------------------------------------+
    Public Function IDExists(ByRef ID As Integer) As Boolean

        Dim objAddress As Address

        '+--------------------------------------------------------------+
        '|   LOOP ROUND THE COLLECTION
        '+--------------------------------------------------------------+
        For Each objAddress In Me
            '+--------------------------------------------------------------+
            '|   CHECK FOR DUPLICATES
            '+--------------------------------------------------------------+
            If (objAddress.ID = ID) Then
                ' An ID of 0 matches any address that has not been saved yet.
                IDExists = True
                Exit Function
            End If
        Next

        IDExists = False

    End Function

    '+--------------------------------------------------------------+
    '|   Method Name   : UnloadAll
    '|   Parameters      : NONE
    '|   Returns         : NOTHING
    '|   Abstract        : REMOVES ALL OBJECTS FROM THE COLLECTION
    '+--------------------------------------------------------------+
    Public Sub UnloadAll()

        Dim objAddress As Address
        Dim I As Short

        ' The loop counts down from the end. Removing by index shifts the later items, so counting
        ' up would skip every other one.
        For I = m_Addresses.Count To 1 Step -1
            objAddress = m_Addresses.Item(I)
            objAddress = Nothing
            '+--------------------------------------------------------------+
            '|   REMOVE FROM COLLECTION
            '+--------------------------------------------------------------+
            m_Addresses.Remove(I)
        Next

    End Sub

    ''' <summary>
    ''' This only changes the objects in memory. The flag is cleared on every address that does not
    ''' match, so an unknown SeqNO leaves no default at all. SaveDefault writes the choice to the
    ''' database.
    ''' </summary>
    Public Sub MakeDefault(ByRef SeqNO As String)
        For Each item As Address In Me
            ' SeqNum is compared against a string, so VB converts between the two types to make
            ' the comparison.
            If item.SeqNum = SeqNO Then
                item.IsDefault = True
            Else
                item.IsDefault = False
            End If
        Next

    End Sub

    Public Function SaveDefault(ByRef SeqNO As String) As Boolean

        Dim db As New SQLHelper

        Dim sql As String
        ' A single UPDATE rewrites every address row of this owner and type. The matching sequence number
        ' gets 1 and every other row gets 0, so no earlier default survives.
        sql = " Update tblAddresses set AddDefault=case when AddSeqNo=@SeqNo then 1 else 0 end " & _
        " WHERE AddSourceID= @SourceID AND AddRefTable = @RefTable AND AddType = @AddType"

        ' Parent is late bound here. It must expose ID and Proxy, or this fails at run time.
        Dim params As SqlParameter() = {New SqlParameter("@SeqNo", SeqNO), New SqlParameter("@SourceID", Me.Parent.ID),
            New SqlParameter("@RefTable", CInt(IIf(TypeName(Parent) = "Customer", NC_AddressType.NC_AddType_Customer, NC_AddressType.NC_AddType_Vendor))),
            New SqlParameter("@AddType", CInt(IIf(TypeName(Parent) = "Customer", NC_AddressType.NC_AddType_ShipTo, NC_AddressType.NC_AddType_BillTo)))}

        db.ExecNonQuery(sql, Nothing, Nothing, params)
        db.CloseConnection()

        ' The change is queued for synchronisation only when the parent's Proxy is 0.
        If Me.Parent.Proxy = 0 Then
            SyncQ_Add(120, Me.Parent.ID, "", "", Nothing, Nothing)
        End If

    End Function

    Public Function DefaultAddress() As Address
        Dim item As Address = Nothing
        For Each item In Me.m_Addresses
            ' The first default found ends the search. An empty collection returns Nothing.
            If item.IsDefault Then
                Exit For
            End If

        Next
        Return item
    End Function

#End Region

End Class
