' Holds one selectable value of a custom field: a name, a default flag, an ID, a ReplaceWith value
' visible only within the assembly, and a reference back to the owning CustomFieldSelections.
' Every setter stores its value as given, with no checks or change tracking.
Imports PriteNex.modErrorHandler
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic

<Serializable()> _
Public Class CustomFieldSelection
    ' Dimension variables to hold property values.
    Private szmFieldName As String
    Private mIsDeafult As Boolean
    Private mReplaceWith As Object
    Private mParent As CustomFieldSelections
    Private m_ID As Long

    Public Property Parent() As CustomFieldSelections
        Get
            Return mParent
        End Get
        Set(ByVal Value As CustomFieldSelections)
            mParent = Value
        End Set
    End Property
    Friend Property ReplaceWith() As Object
        Get
            ReplaceWith = mReplaceWith
        End Get
        Set(ByVal Value As Object)
            mReplaceWith = Value
        End Set
    End Property

    Public Property Name() As String
        Get
            Name = szmFieldName
        End Get
        Set(ByVal Value As String)
            szmFieldName = Value
        End Set
    End Property

    Public Property IsDefault() As Boolean
        Get
            IsDefault = mIsDeafult
        End Get
        Set(ByVal Value As Boolean)
            mIsDeafult = Value
        End Set
    End Property
    Public Property ID() As Long
        Get
            ID = m_ID
        End Get
        Set(ByVal Value As Long)
            m_ID = Value
        End Set
    End Property

    ''' <summary>
    ''' Friend, so code outside the assembly gets instances from CustomFieldSelections.Add, which
    ''' sets Name and Parent and keys the item by Name.
    ''' </summary>
    Friend Sub New()
    End Sub
End Class
