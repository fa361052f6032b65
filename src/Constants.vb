''' <summary>
''' Names preference keys, a country abbreviation and delimiter characters; QuantityDecimal and
''' PriceDecimal match keys that CompanyPreference reads when building its formats.
''' </summary>
Public Module Constants
    Public Const QuickBooksVersion As String = "QBVer"
    Public Const UnitedStatesAbbreviation As String = "US"
    Public Const AllOrdersWebVersion As String = "AOWVersion"
    Public Const AllOrdersMobileVersion As String = "AOMVersion"
    Public Const AllOrdersVersion As String = "Version"
    Public Const PriceDecimal As String = "PriceDecimal"
    Public Const QuantityDecimal As String = "QtyDecimal"
    Public Const Delimiters As String = ",;:"
    Public Const MarkupOrMargin As String = "MarkupOrMargin"
End Module
