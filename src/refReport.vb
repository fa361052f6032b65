''' <summary>
''' Holds a report's group and text as two plain settable string properties.
''' </summary>
Public Class refReport
    Public Property ReportGroup As String
    Public Property ReportText As String
End Class
