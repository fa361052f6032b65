' Keeps an ordered, keyed collection of Dep objects that can be walked with For Each, along with
' flags for whether quantities and sales orders are to be updated. Add links each Dep back to this
' collection and rejects duplicate keys. Change tracking is layered: HasChanged reads the
' collection's own flag and then each Dep's, and setting it pushes the same value down to every
' Dep.
Imports System.Collections
Imports System.Runtime.InteropServices
Imports PriteNex.modErrorHandler
Imports NCDataTypes.NC_TranType
<Serializable(), ProgId("Deps_NET.Deps")> _
Public Class Deps
    Implements IEnumerable
    Const MODNAME As String = "Deps"


    Private m_Col As Collection
    Private m_HasChanged As Boolean
    Private m_IsSource As Boolean
    Private m_DocNo As Boolean

    Private m_TranType As NCDataTypes.NC_TranType

    Private mParent As Object
    Private mUpdateQty As Boolean
    Private mUpdateSO As Boolean


#Region "Public Poarameters"


    Public Property UpdateSO() As Boolean
        Get
            UpdateSO = mUpdateSO
        End Get
        Set(ByVal Value As Boolean)
            ' Turning UpdateSO on also turns UpdateQty on, while turning it off leaves UpdateQty
            ' as it is, e.g. UpdateSO set True then False ends with UpdateQty still True.
            If Not mUpdateSO = Value Then
                mUpdateSO = Value
                If Value Then
                    mUpdateQty = Value
                End If
                m_HasChanged = True
            End If

        End Set
    End Property
    Public Property UpdateQty() As Boolean
        Get
            UpdateQty = mUpdateQty
        End Get
        Set(ByVal Value As Boolean)
            If Not mUpdateQty = Value Then
                mUpdateQty = Value
                m_HasChanged = True
            End If
        End Set
    End Property

    Public Property IsSource() As Boolean
        Get
            IsSource = m_IsSource
        End Get
        Set(ByVal Value As Boolean)
            m_IsSource = Value
        End Set
    End Property
    Public Property Parent() As Object
        Get
            Parent = mParent
        End Get
        Set(ByVal Value As Object)
            mParent = Value
        End Set
    End Property
    ''' <summary>
    ''' Sums Dep.Quantity over the items through GetEnumerator; an empty collection gives 0.
    ''' </summary>
    Public ReadOnly Property Quantity() As Double
        Get
            Dim i As Dep
            Dim d As Double

            For Each i In Me
                d += i.Quantity
            Next
            Quantity = d
        End Get
    End Property
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = m_Col.GetEnumerator
    End Function
    ''' <summary>
    ''' Index is a 1-based position or a string key, as with any VB Collection.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index) As Dep
        Get
            Item = m_Col(Index)
        End Get
    End Property
    Public ReadOnly Property Count() As Integer
        Get
            Count = m_Col.Count
        End Get
    End Property
    Public Property HasChanged() As Boolean
        Get
            Dim i As Integer
            Dim cDep As Dep
            ' The collection's own flag decides first; otherwise the first changed Dep ends the
            ' scan, and the result is False when no Dep has changed.
            If m_HasChanged Then
                HasChanged = True
            Else
                For i = 1 To m_Col.Count
                    cDep = m_Col.Item(i)
                    If cDep.HasChanged Then
                        HasChanged = True
                        Exit For
                    End If
                Next
            End If
        End Get
        Set(ByVal Value As Boolean)
            m_HasChanged = Value
            Dim i As Dep
            For Each i In m_Col
                i.HasChanged() = Value
            Next
        End Set
    End Property
    ''' <summary>
    ''' Replacing the underlying Collection does not set Parent on the items it holds, unlike Add.
    ''' </summary>
    Friend Property Coltn() As Collection
        Get
            Coltn = m_Col
        End Get
        Set(ByVal Value As Collection)
            m_Col = Value
        End Set
    End Property
#End Region
#Region "Constructor/Init"
    Private Sub Class_Initialize_Renamed()
        m_Col = New Collection
        ' Quantities update by default, while UpdateSO starts False.
        mUpdateQty = True
    End Sub
    Friend Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
#End Region
#Region "Public Methods"

    Public Function Add(ByRef value As Dep) As Dep

        value.Parent = Me
        ' A duplicate value.Key makes Collection.Add fail; the error is caught here and turned
        ' into RaiseError 530, with normal error handling restored on both branches.
        On Error Resume Next
        m_Col.Add(value, value.Key)

        If Err.Number Then
            On Error GoTo 0
            RaiseError(530, "Deps:Add")
        Else
            On Error GoTo 0
        End If

        Add = value
    End Function


    ''' <summary>
    ''' Tests by key only, against the same keys that Add used.
    ''' </summary>
    Public Function Exists(ByRef Index) As Boolean
        Exists = m_Col.Contains(Index)
    End Function
#End Region

End Class
