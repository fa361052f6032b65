Imports System.Data.SqlClient
''' <summary>
''' Base of the data classes (aoReferenceTable): the broker for a named database and the application and
''' host that a record belongs to. Commit says whether the caller still has to commit its work.
''' </summary>
Public MustInherit Class DataClass
    Protected sFP As String = Me.GetType().Name
    Protected gnAppID As Integer
    Protected gsHostname As String = System.Net.Dns.GetHostName()
    Public Commit As Boolean = True

    Protected Function getDatabaseBroker(ByVal DatabaseName As String) As disconnDAB
        Return New disconnDAB(DatabaseName)
    End Function
End Class

''' <summary>
''' Data access broker for the report reference tables (table aoReferenceTable), working in the caller's
''' connection and transaction.
''' </summary>
Public Class disconnDAB
    Public ReadOnly DatabaseName As String

    Public Sub New(ByVal DatabaseName As String)
        Me.DatabaseName = DatabaseName
    End Sub

    Public Function getRefTable(ByVal ReferenceTableID As Integer, ByVal AppID As Integer, ByVal Hostname As String) As refTable
        Dim sh As New SQLHelper
        Dim dt As DataTable
        Try
            dt = sh.GetDataSet("SELECT * FROM aoReferenceTable WHERE ReferenceTableID = @ID", , , {New SqlParameter("@ID", ReferenceTableID)}).Tables(0)
        Finally
            sh.CloseConnection()
        End Try
        If dt.Rows.Count = 0 Then RaiseError(ERR_NO_RECORD, "disconnDAB.getRefTable", "No reference table " & ReferenceTableID)
        Return New refTable With {.ReferenceTableID = ReferenceTableID, .TableName = Nlz(dt.Rows(0)("TableName"), "")}
    End Function

    Public Sub deleteRefTable(ByVal t As refTable, ByVal ReferenceTableID As Integer, ByVal AppID As Integer, ByVal Hostname As String, _
                              ByVal conn As SqlConnection, ByVal trans As SqlTransaction)
        Dim cmd As New SqlCommand("DELETE FROM aoReferenceTable WHERE ReferenceTableID = @ID", conn, trans)
        cmd.Parameters.AddWithValue("@ID", ReferenceTableID)
        cmd.ExecuteNonQuery()
    End Sub
End Class

Public Class refTable
    Public ReferenceTableID As Integer
    Public TableName As String
End Class

Partial Public Class aoReferenceTable
    Public ReferenceTableID As Integer
End Class
