' Represents a named storage bin with an index, a default flag and an availability flag. Name,
' IsAvailable and Default_Renamed pass their new values through ChangeVal with a fixed True and
' the shared mHasChanged flag. Name is first checked by CheckFieldLen against a 50-character
' limit. Index and HasChanged store values directly.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports NCDataTypes

<Serializable()> _
<System.Runtime.InteropServices.ProgId("Bin_NET.Bin")> _
Public Class Bin

    Private Const MODNAME As String = "Bin"

    Private mIndex As Integer
    Private mName As String
    Private mDefault As Short
    Private mAvailable As Boolean
    Private mHasChanged As Boolean

    Public Property IsAvailable() As Boolean
        Get
            IsAvailable = mAvailable
        End Get
        Set(ByVal Value As Boolean)
            mAvailable = ChangeVal(True, mAvailable, Value, mHasChanged)
        End Set
    End Property

    ''' <summary>
    ''' Index is assigned directly, so changing it does not set mHasChanged.
    ''' </summary>
    Public Property Index() As Integer
        Get
            Index = mIndex
        End Get
        Set(ByVal Value As Integer)
            mIndex = Value
        End Set
    End Property

    Public Property Name() As String
        Get
            Name = mName
        End Get
        Set(ByVal Value As String)
            ' A name that fails the 50-character check leaves mName and mHasChanged as they were.
            If CheckFieldLen("Bin Name", Value, 50, MODNAME) = True Then
                mName = ChangeVal(True, mName, Value, mHasChanged)
            End If
        End Set
    End Property

    Public Property HasChanged() As Boolean
        Get
            HasChanged = mHasChanged
        End Get
        Set(ByVal Value As Boolean)
            mHasChanged = Value
        End Set
    End Property

    Public Property Default_Renamed() As Short
        Get
            Default_Renamed = mDefault
        End Get
        Set(ByVal Value As Short)
            mDefault = ChangeVal(True, mDefault, Value, mHasChanged)
        End Set
    End Property

    ''' <summary>
    ''' The constructor is Friend, so only code in the same assembly can create a Bin.
    ''' </summary>
    Friend Sub New()
        MyBase.New()
    End Sub

End Class
