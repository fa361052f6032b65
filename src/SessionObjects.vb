''' <summary>
''' Carries one session's shared object and user, plus a GUID string ID, a creation time and an
''' email that starts empty. Outside the assembly these can only be read, and instances can only be
''' created inside it.
''' </summary>
Public Class SessionObjects

    Public Property objShare
        Get
            Return mobjShare
        End Get
        Friend Set(value)
            mobjShare = value
        End Set
    End Property

    Public Property objUser As User
        Get
            Return mobjUser
        End Get
        Friend Set(value As User)
            mobjUser = value
        End Set
    End Property

    Private mobjShare As Object
    Private mobjUser As User

    Friend TimeCreated As Date
    Friend ID As String
    Friend email As String

    Friend Sub New()
        email = ""
        Me.TimeCreated = Now
        Me.ID = System.Guid.NewGuid().ToString()
    End Sub
End Class
