Imports System.Data.SqlClient
Partial Public Class aoReferenceTable
    Inherits DataClass

#Region "Data Class Methods"
    ''' <summary>
    ''' Runs inside the caller's transaction; nothing here commits or rolls it back.
    ''' </summary>
    Public Sub delete(ByVal conn As SqlConnection, ByVal trans As SqlTransaction)
        Dim sPos As String = sFP & ":delete"
        ' Create relationship object using Data Access Broker class
        ' and populate all required fields with Data Class data
        Dim dab As disconnDAB = getDatabaseBroker("aoMetaData")
        Dim t As refTable = dab.getRefTable(ReferenceTableID, gnAppID, gsHostname)

        ' try to delete the ref table
        dab.deleteRefTable(t, ReferenceTableID, gnAppID, gsHostname, conn, trans)

        ' Reached only if deleteRefTable does not throw.
        Me.Commit = False
    End Sub
#End Region
End Class
