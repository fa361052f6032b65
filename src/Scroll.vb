Option Explicit On
Imports CDBNETSQL.CDBNETSQL

''' <summary>
''' Serialization carries the fields below, including the table and column names chosen by TranType,
''' so a restored instance queries the same table without TranType being set again.
''' </summary>
<Serializable> _
Public Class Scroll
    Private Const MODNAME As String = "Scroll"


    ''' <summary>
    ''' Serves twice: it picks the column mapping in the TranType setter, and LastModified
    ''' concatenates it into the WHERE clause as the tran type value.
    ''' </summary>
    Private m_TranType As NCDataTypes.NC_TranType
    ''' <summary>
    ''' Stays 0 until LastDocNo is set, so LastModified then looks for document number 0.
    ''' </summary>
    Private m_LastDocNo As Integer
    ''' <summary>
    ''' Holds the table and column names that LastModified splices directly into the SQL text. Only
    ''' the TranType setter writes them.
    ''' </summary>
    Private m_Data As NCDataTypes.TranHeaderData

    ''' <summary>
    ''' TranType decides which table and columns LastModified reads, so set it before calling
    ''' LastModified. An unlisted type leaves the previous mapping in place. A branch that skips
    ''' SalesRepIDField or LocationIDField keeps the earlier values.
    ''' </summary>
    Friend WriteOnly Property TranType() As NCDataTypes.NC_TranType
        Set(ByVal Value As NCDataTypes.NC_TranType)

            ' Stored before the mapping is chosen because LastModified also uses this value, not
            ' just the column names.
            m_TranType = Value

            Select Case m_TranType
                ' Sales orders, quotes and RMAs share one table. The SOTranTypeID filter in
                ' LastModified is what tells them apart.
                Case NCDataTypes.NC_TranType.NC_TranType_SalesOrder, NCDataTypes.NC_TranType.NC_TranType_Quote, NCDataTypes.NC_TranType.NC_TranType_RMA
                    m_Data.TableName = "tblSalesOrder"
                    m_Data.DocField = "SOID"
                    m_Data.TranTypeField = "SOTranTypeID"
                    m_Data.DateModifiedField = "SOLastModified"
                    m_Data.SalesRepIDField = "SOSalesRepID"
                    m_Data.LocationIDField = "SOShipFromID"
                ' Shipping documents and customer returns share tblShipDoc and are separated by
                ' SDTranType.
                Case NCDataTypes.NC_TranType.NC_TranType_Shipping, NCDataTypes.NC_TranType.NC_TranType_CustReturn
                    m_Data.TableName = "tblShipDoc"
                    m_Data.DocField = "SDID"
                    m_Data.TranTypeField = "SDTranType"
                    m_Data.DateModifiedField = "SDLastModified"
                    m_Data.SalesRepIDField = "SDSalesRepID"
                    m_Data.LocationIDField = "SDLocID"
                Case NCDataTypes.NC_TranType.NC_TranType_Bill, NCDataTypes.NC_TranType.NC_TranType_CreditMemo
                    m_Data.TableName = "tblBill"
                    m_Data.DocField = "BillID"
                    m_Data.TranTypeField = "BillTranID"
                    m_Data.DateModifiedField = "BillLastModified"
                    m_Data.LocationIDField = "BillLocationID"
                Case NCDataTypes.NC_TranType.NC_TranType_PO, NCDataTypes.NC_TranType.NC_TranType_RFP
                    m_Data.TableName = "tblPO"
                    m_Data.DocField = "POID"
                    m_Data.TranTypeField = "POTranID"
                    m_Data.DateModifiedField = "POLastModified"
                    m_Data.LocationIDField = "POLocationID"
                Case NCDataTypes.NC_TranType.NC_TranType_Adjustment
                    m_Data.TableName = "tblAdj"
                    m_Data.DocField = "AdjID"
                    m_Data.TranTypeField = "AdjTranID"
                    m_Data.LocationIDField = "AdjLocationID"
                    m_Data.DateModifiedField = "AdjLastModified"
                Case NCDataTypes.NC_TranType.NC_TranType_Transfer
                    m_Data.TableName = "tblTransfer"
                    m_Data.DocField = "TfrID"
                    ' An empty TranTypeField makes LastModified filter by document number alone.
                    m_Data.TranTypeField = ""
                    m_Data.DateModifiedField = "TfrLastModified"
                ' Work orders and disassemblies share tblWorkOrder, keyed by WODocNo rather than
                ' an ID column, and are separated by WOTranType.
                Case NCDataTypes.NC_TranType.NC_TranType_WO, NCDataTypes.NC_TranType.NC_TranType_Disassembly
                    m_Data.TableName = "tblWorkOrder"
                    m_Data.DocField = "WODocNo"
                    m_Data.TranTypeField = "WOTranType"
                    m_Data.DateModifiedField = "WOLastModified"
                Case NCDataTypes.NC_TranType.NC_TranType_MRO
                    m_Data.TableName = "tblMRO"
                    m_Data.DocField = "MROID"
                    m_Data.TranTypeField = "MROTranType"
                    m_Data.DateModifiedField = "MROLastModified"
                Case NCDataTypes.NC_TranType.NC_TranType_MRS
                    m_Data.TableName = "tblMRS"
                    m_Data.DocField = "MRSID"
                    m_Data.TranTypeField = "MRSTranType"
                    m_Data.DateModifiedField = "MRSLastModified"
                ' Like Transfer, this branch has an empty type field, so only ValAdjID selects the
                ' row.
                Case NCDataTypes.NC_TranType.NC_TranType_ValAdj
                    m_Data.TableName = "tblValAdj"
                    m_Data.DocField = "ValAdjID"
                    m_Data.TranTypeField = ""
                    m_Data.DateModifiedField = "ValAdjLastModified"
                ' Count also leaves TranTypeField empty. It is the only such branch that sets
                ' LocationIDField.
                Case NCDataTypes.NC_TranType.NC_TranType_Count
                    m_Data.TableName = "tblCount"
                    m_Data.DocField = "CntID"
                    m_Data.TranTypeField = ""
                    m_Data.DateModifiedField = "CntLastModified"
                    m_Data.LocationIDField = "CntLocID"
            End Select

        End Set
    End Property

    ''' <summary>
    ''' Used as the document key in the WHERE clause of LastModified.
    ''' </summary>
    Friend WriteOnly Property LastDocNo() As Integer
        Set(ByVal Value As Integer)
            m_LastDocNo = Value
        End Set
    End Property

    ''' <summary>
    ''' Each read builds a new query and a new SQLHelper, and nothing is cached. Repeated reads
    ''' therefore see later edits to the document.
    ''' </summary>
    ReadOnly Property LastModified(Optional ByVal Conn As SqlClient.SqlConnection = Nothing, Optional ByVal Tran As SqlClient.SqlTransaction = Nothing) As Date
        Get

            ' A fresh helper is created on each call and closed at the end of the getter.
            Dim lconn As New SQLHelper
            Dim lsql As String
            Dim lds As DataSet


            ' For example, a sales order with LastDocNo 1042 gives SELECT SOLastModified FROM
            ' tblSalesOrder, and the branch below adds WHERE SOTranTypeID=<tran type number> AND
            ' SOID=1042.
            lsql = " SELECT " & Me.m_Data.DateModifiedField & " FROM " & Me.m_Data.TableName

            ' Transfer, ValAdj and Count take this branch. A transfer with document 7 gives SELECT
            ' TfrLastModified FROM tblTransfer WHERE TfrID=7.
            If Me.m_Data.TranTypeField = "" Then
                lsql = lsql & " WHERE " & m_Data.DocField & "=" & m_LastDocNo
            Else
                ' The enum is concatenated as its numeric value, matching the tran type column.
                lsql = lsql & " WHERE " & Me.m_Data.TranTypeField & "=" & m_TranType & _
                      " AND " & Me.m_Data.DocField & "=" & m_LastDocNo

            End If
            ' Conn and Tran let the read run inside the caller's connection and transaction.
            lds = lconn.GetDataSet(lsql, Conn, Tran, Nothing, True)

            ' With no matching row, the current time is returned.
            If Not DsTableHasRows(lds, 0) Then
                LastModified = Now
            Else
                ' A NULL modified date becomes one day before now, because the OA date value minus
                ' 1 is exactly one day earlier.
                LastModified = Nlz(lds.Tables(0).Rows(0)(0), DateTime.FromOADate(Now.ToOADate - 1))
            End If
            lds = Nothing
            ' The property's result has already been assigned by this point, so closing the
            ' connection loses nothing the caller needs.
            lconn.CloseConnection()

        End Get
    End Property

    ''' <summary>
    ''' The constructor sets nothing. Code in the same assembly must set TranType and LastDocNo,
    ''' both Friend, before reading LastModified, or the query is built from unset names.
    ''' </summary>
    Friend Sub New()


    End Sub

End Class
