<Serializable(), System.Runtime.InteropServices.ProgId("cField_NET.cField")> _
Public Class cField
    Private szmFieldName As String
    Private lmFieldType As String
    Private vmFieldValue As Object

    Public Property Value() As Object
        Get
            If IsReference(vmFieldValue) Then
                Value = vmFieldValue
            Else
                Value = vmFieldValue
            End If
        End Get
        Set(ByVal value As Object)
            If IsReference(value) And Not TypeOf (value) Is String Then
                vmFieldValue = value
            Else
                vmFieldValue = value
            End If
        End Set
    End Property

    Public Property Name() As String
        Get
            Name = szmFieldName
        End Get
        Set(ByVal value As String)
            szmFieldName = value
        End Set
    End Property

    Public Property DataType() As String
        Get
            DataType = lmFieldType
        End Get
        Set(ByVal value As String)
            lmFieldType = value
        End Set
    End Property

End Class

<Serializable(), System.Runtime.InteropServices.ProgId("cFields_NET.cFields")> _
Public Class cFields
    'local variable to hold collection
    Private mCol As Collection
    Public ReadOnly Property Items() As Collection
        Get
            Items = mCol
        End Get
    End Property
    Public Function Add(ByRef Name As String, ByRef DataType As Object, ByRef Value As Object) As cField
        'create a new object
        Dim objNewMember As cField

        objNewMember = New cField

        With objNewMember
            .Name = Name
            .DataType = CStr(DataType)
            If IsReference(Value) Then
                .Value = Value
            Else
                .Value = Value
            End If
        End With

        mCol.Add(objNewMember, Name)

        'return the object created
        Add = objNewMember
        objNewMember = Nothing
    End Function

    Default Public ReadOnly Property Item(ByVal vntIndexKey As Object) As cField
        Get
            'used when referencing an element in the collection
            'vntIndexKey contains either the Index or Key to the collection,
            'this is why it is declared as a Variant
            'Syntax: Set foo = x.Item(xyz) or Set foo = x.Item(5)
            Item = CType(mCol.Item(vntIndexKey), cField)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Count = mCol.Count()
        End Get
    End Property
    Public Sub Remove(ByRef vntIndexKey As Object)
        'used when removing an element from the collection
        'vntIndexKey contains either the Index or Key, which is why
        'it is declared as a Variant
        'Syntax: x.Remove(xyz)


        mCol.Remove(vntIndexKey)
    End Sub

    Private Sub Class_Initialize_Renamed()
        'creates the collection when this class is created
        mCol = New Collection
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()
        'destroys collection when this class is terminated
        mCol = Nothing
    End Sub

    Public Function Exists(ByRef sKey As Object) As Short
        For Each field As cField In mCol
            If field.Name = sKey Then
                Exists = -1
                Exit For
            End If
        Next

    End Function
End Class
