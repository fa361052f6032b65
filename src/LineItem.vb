Option Strict On

Public Class LineItem

    Protected m_Item As NCDataTypes.ItemInfo

    ''' <summary>
    ''' Reads Price from m_Item and is visible only within this assembly.
    ''' </summary>
    Friend ReadOnly Property PriceSave() As Double
        Get
            Return m_Item.Price
        End Get
    End Property

End Class
