Namespace NCFunctions

    ''' <summary>
    ''' What kind of business object a session is working on (its objShare).
    ''' </summary>
    Public Class SessionObject
        Public Enum SessionKey
            None
            WorkOrder
        End Enum

        Public ReadOnly Key As SessionKey

        Public Sub New(ByVal Ticket As String)
            If TypeOf CType(App.Sessions.Item(Ticket), SessionObjects).objShare Is PriteNex.WorkOrder Then Key = SessionKey.WorkOrder
        End Sub
    End Class

    ''' <summary>
    ''' Picks the components of the work order that a session holds.
    ''' </summary>
    Public Class WorkOrderManager
        Private ReadOnly mTicket As String

        Public Sub New(ByVal Ticket As String)
            mTicket = Ticket
        End Sub

        ''' <summary>
        ''' Picks every step of the session's work order (WorkOrder.PickAll), or of the work order of
        ''' the session's step, which then becomes the session's object; False when the session holds
        ''' neither, so there is nothing to pick.
        ''' </summary>
        Public Function Pick() As Boolean
            Dim share As Object = CType(App.Sessions.Item(mTicket), SessionObjects).objShare
            Dim wo As PriteNex.WorkOrder = TryCast(share, PriteNex.WorkOrder)
            If TypeOf share Is PriteNex.WOProcess Then wo = CType(share, PriteNex.WOProcess).WorkOrder
            If wo Is Nothing Then Return False
            wo.Activate()
            wo.PickAll()
            Return True
        End Function
    End Class

End Namespace
