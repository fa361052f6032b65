''' <summary>
''' Holds a user name that only code in the same assembly can set. WebUsers indexes users by that
''' name, case-sensitively, so adding a second user with an identical name throws.
''' </summary>
<Serializable()> _
Public Class WebUser
    Private mUserName As String

    Public Property UserName() As String
        Get
            Return mUserName
        End Get
        Friend Set(ByVal value As String)
            mUserName = value
        End Set
    End Property
End Class

<Serializable()> _
Public Class WebUsers
    Inherits System.Collections.ObjectModel.KeyedCollection(Of String, WebUser)

    Protected Overrides Function GetKeyForItem(ByVal item As WebUser) As String
        Return item.UserName
    End Function
End Class
