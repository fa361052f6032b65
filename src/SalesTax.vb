' Represents a sales tax entry that can own child taxes, kept in a Collection keyed by each
' child's Code and exposed through the default ChildTax indexer and For Each. Load fills every
' field at once without touching the dirty flag. Only the Rate, ShipMethod and IsChargeable
' setters mark the entry dirty, and only when the value actually changes. HasChanges reads and
' writes the whole tree, so a parent reports changes made in any descendant and setting it sets
' them all.
Imports System.Runtime.InteropServices

<ProgId("SalesTax_NET.SalesTax")> Public Class SalesTax
	'code and Name can be changed at any time
	'build app file will have information non deleted
	'deleted information will not be downloaded
	Implements System.Collections.IEnumerable
	Private Const MODNAME As String = "SalesTax"
	Public Enum Regions
		Country = 1
		State = 2
		Zip = 3
	End Enum
	Private mName As String
	Private mCode As String
	Private mParentID As String
	Private mParentName As String
	Private mRate As Double
	Private mRegionType As Regions
	Private mIsChargeable As Boolean
	Private mCity As String
	Private mCounty As String
	Private mChildTaxes As Collection
	Private mIsDirty As Boolean
	Private mIsNew As Boolean

	Private mShipMethod As Integer

    Public Property HasChanges As Boolean
        Get
            ' When this entry is already dirty or has no children, its own flag decides. Otherwise
            ' the children, numbered from 1 as in a Collection, are checked recursively, and the
            ' first changed one ends the scan.
            If mIsDirty Or ChildTaxCount < 1 Then
                HasChanges = mIsDirty
            Else
                For X As Short = 1 To ChildTaxCount
                    If Me.ChildTax(X).HasChanges Then
                        HasChanges = True
                        Exit Property
                    End If
                Next
                HasChanges = mIsDirty
            End If
        End Get
        Set(ByVal value As Boolean)
            mIsDirty = value
            ' Each child's own setter repeats this loop, so the value reaches every deeper level.
            For X As Short = 1 To ChildTaxCount
                Me.ChildTax(X).HasChanges = value
            Next X
        End Set
    End Property

    Public ReadOnly Property City As String
        Get
            Return mCity
        End Get
    End Property
    Public ReadOnly Property County As String
        Get
            Return mCounty
        End Get
    End Property

    Public ReadOnly Property ChildTaxes As Collection
        Get
            Return mChildTaxes
        End Get
    End Property
    ''' <summary>
    ''' Index may be a 1-based position or a child's Code, because AddTax uses Code as the key.
    ''' </summary>
    Default Public ReadOnly Property ChildTax(ByVal Index As Object) As SalesTax
        Get
            Return mChildTaxes.Item(Index)
        End Get
    End Property
    Public ReadOnly Property ChildTaxCount As Integer
        Get
            Return mChildTaxes.Count
        End Get
    End Property
    Public ReadOnly Property name() As String
        Get
            Return mName
        End Get
    End Property
    Public ReadOnly Property Code() As String
        Get
            Return mCode
        End Get
    End Property
    Public ReadOnly Property ParentID() As String
        Get
            Return mParentID
        End Get
    End Property

    Public ReadOnly Property ParentName() As String
        Get
            Return mParentName
        End Get
    End Property
    Public Property Rate_Renamed() As Double
        Get
            Return mRate
        End Get
        Set(ByVal Value As Double)
            If mRate <> Value Then
                mRate = Value
                mIsDirty = True
            End If
        End Set
    End Property

    Public Property ShipMethod() As Integer
        Get
            Return mShipMethod
        End Get
        Set(ByVal Value As Integer)
            If mShipMethod <> Value Then
                mShipMethod = Value
                mIsDirty = True
            End If
        End Set
    End Property
    Public ReadOnly Property Region() As Regions
        Get
            Return mRegionType
        End Get
    End Property
    Public Property IsChargeable() As Boolean
        Get
            Return mIsChargeable
        End Get
        Set(ByVal Value As Boolean)
            If mIsChargeable <> Value Then
                mIsChargeable = Value
                mIsDirty = True
            End If
        End Set
    End Property
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = mChildTaxes.GetEnumerator
    End Function
    Private Sub Class_Initialize_Renamed()
        ' Created in the constructor, so ChildTaxes and ChildTaxCount work, with a count of 0,
        ' before any AddTax.
        mChildTaxes = New Collection
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    Public Sub AddTax(ByRef obj As SalesTax)
        If Not mChildTaxes Is Nothing Then
            ' Code is the key, so adding a second child with the same Code makes Collection.Add
            ' throw an ArgumentException.
            mChildTaxes.Add(Item:=obj, Key:=obj.Code)
        End If
    End Sub


    ''' <summary>
    ''' All arguments are ByRef but none is written back. mIsDirty keeps its value, so loading a
    ''' fresh object leaves HasChanges False.
    ''' </summary>
    Public Sub Load(ByRef name As String, ByRef Code As String, ByRef Region As Regions, Optional ByRef Rate_Renamed As Double = 0, Optional ByRef IsChargeable As Boolean = True, Optional ByRef ParentID As String = "", Optional ByRef ParentName As String = "", Optional ByRef City As String = "", Optional ByRef County As String = "", Optional ByRef IsNew As Boolean = False, Optional ByRef ShipMethod As Integer = 0)
        mName = name
        mCode = Code
        mParentID = ParentID
        mParentName = ParentName
        mRate = Rate_Renamed
        mRegionType = Region
        mIsChargeable = IsChargeable
        mCity = City
        mCounty = County
        mIsNew = IsNew
        mShipMethod = ShipMethod
    End Sub
End Class
