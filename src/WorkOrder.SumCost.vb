' Adds two delegate types to WorkOrder, plus a private helper that totals costed component spend
' across all of the work order's processes.
Option Strict On

Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports PriteNex.Util

Partial Public Class WorkOrder


#Region " Delegates "

    Public Delegate Sub AutoAllocatedEventHandler()
    Public Delegate Sub ActivityMessageEventHandler(ByRef Message As String)

#End Region

#Region " Methods "

    ''' <summary>
    ''' Calculate all cost of components of this WO on the fly.
    ''' </summary>
    Private Function GetSumCost() As Double
        ' Starts at 0, so a work order with no processes or components yields 0.
        Dim sum As Double
        For Each Process As WOProcess In Me.Processes
            For Each comp As FillLineItem In Process.Components
                ' Components with IsCosted equal to zero are skipped; any nonzero value counts.
                If comp.IsCosted <> 0 Then
                    ' For example, quantity 3 at cost 2.5 adds 7.5.
                    sum = sum + comp.Quantity * comp.Cost
                End If
            Next
        Next
        Return sum
    End Function
#End Region

End Class
