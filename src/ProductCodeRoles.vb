Option Strict On
Imports System.Collections.ObjectModel
<Serializable()> Public Class ProductCodeRoles
    Inherits KeyedCollection(Of String, String)

    ''' <summary>
    ''' Each role name is its own key, so adding a duplicate name throws.
    ''' </summary>
    Protected Overrides Function GetKeyForItem(ByVal obj As String) As String

        Return obj

    End Function
End Class
