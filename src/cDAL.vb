Imports System.Data.SqlClient
Imports System.Reflection

<Serializable(), System.Runtime.InteropServices.ProgId("cDAL_NET.cDAL")> _
Public Class cDAL
    Private Const MODNAME As String = "cDAL."
    Private Shared ReadOnly Log As log4net.ILog = log4net.LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType)

    ''' <summary>
    ''' Returns the text before the last colon, so "A:B:C" gives "A:B"; with no colon, including an
    ''' empty string, InStrRev yields 0 and the whole name comes back unchanged.
    ''' </summary>
    Public Shared Function GetParentName(ByRef FullName As String) As String
        Dim i2 As Integer

        i2 = InStrRev(FullName, ":")
        If i2 > 0 Then
            GetParentName = Left(FullName, i2 - 1)
        Else
            GetParentName = FullName
        End If
    End Function

    Public Shared Function Ztn(ByRef vValue As Object, Optional ByRef bForSQL As Boolean = False, Optional ByRef vReturn As Object = Nothing) As Object
        ' Instead of IsNull functions, this will return either a blank string, a
        ' safe numeric value of "0", or a generic Null object

        Return mZTN(vValue, bForSQL, vReturn)
    End Function

    Public Shared Function NCIsNumber(ByVal value As Object) As Boolean
        Return IsNumeric(value)
    End Function

    ''' <summary>
    ''' Runs the query and returns the first table's Rows collection for ncOutArray or its Columns
    ''' collection for ncOutProperties; any other mode, including ncOutRecordset, and any query that
    ''' returns no rows all yield Nothing.
    ''' </summary>
    Public Shared Function OpenRS1(ByRef szSQL As String, _
        ByRef lOutputMode As NCDataTypes.ncOutputMode) As Object

        Dim dal As SQLHelper
        Dim vReturnVal As Object

        dal = New SQLHelper

        vReturnVal = Nothing

        Dim ds As DataSet = dal.GetDataSet(szSQL, Nothing, Nothing, Nothing, True)
        ' Only the first result table is inspected; when it is empty the mode is not looked at and
        ' the result stays Nothing.
        If ds.Tables(0).Rows.Count > 0 Then
            Select Case lOutputMode
                Case NCDataTypes.ncOutputMode.ncOutArray
                    vReturnVal = ds.Tables(0).Rows
                Case NCDataTypes.ncOutputMode.ncOutProperties
                    vReturnVal = ds.Tables(0).Columns
            End Select
        End If

        If lOutputMode = NCDataTypes.ncOutputMode.ncOutRecordset Then
            OpenRS1 = vReturnVal
        Else
            OpenRS1 = vReturnVal
        End If

        dal.CloseConnection()

    End Function

    ''' <summary>
    ''' Formatting of the date literal happens in FixField with the ncDate type.
    ''' </summary>
    Public Shared Function FixDate(ByVal dt As Object, Optional ByVal sDBType As String = "JET") As String
        Return FixField(dt, NCDataTypes.NCFieldType.ncDate)
    End Function

    Public Shared Function FixDateTime(ByVal dt As Object) As String
        Return FixField(dt, NCDataTypes.NCFieldType.ncDatetime)
    End Function

    ''' <summary>
    ''' Builds a quoted SQL string literal with embedded single quotes doubled, so O'Neil becomes
    ''' 'O''Neil'. DBNull, Nothing and "" give the bare word NULL when ConverNullToString is
    ''' nonzero, otherwise an empty string.
    ''' </summary>
    Public Shared Function FixString(ByRef str_Renamed As Object, Optional ByVal ConverNullToString As Short = 0) As String
        On Error GoTo L0

        Dim sReturn As String

        ' OrElse keeps the late-bound comparison with "" from running on a DBNull value; Nothing
        ' compares equal to "" here, so it takes the same path.
        If IsDBNull(str_Renamed) OrElse str_Renamed = "" Then
            If ConverNullToString Then
                FixString = "NULL"
            Else
                FixString = ""
            End If
        Else
            sReturn = Replace(str_Renamed, "'", "''")
            FixString = "'" & sReturn & "'"
        End If

        Exit Function

L0:
        ' Any runtime error is rethrown as a plain Exception carrying only Err.Description, so
        ' callers see neither the original exception type nor its stack.
        Throw New Exception(Err.Description)
    End Function
    ''' <summary>
    ''' Unlike FixString, the quoting here is done entirely by FixField with the ncString type.
    ''' </summary>
    Public Shared Function FixStringNew(ByRef str_Renamed As Object) As String
        Return FixField(str_Renamed, NCDataTypes.NCFieldType.ncString)
    End Function
    ''' <summary>
    ''' Inserts or updates one CompanyPreference row keyed by PreferenceName through a data adapter.
    ''' Conn and Tran are passed through, so the read and the write run on the caller's connection
    ''' and transaction when these are given.
    ''' </summary>
    Public Shared Sub SetCompanyProperty(ByVal PropertyName As String, ByVal Value As Object, Optional ByVal Conn As SqlConnection = Nothing, Optional ByVal Tran As SqlTransaction = Nothing)
        Dim dal As SQLHelper
        Dim dataAdapter As SqlDataAdapter
        Dim ds As DataSet
        Dim sSQL As String
        Dim dr As DataRow

        dal = New SQLHelper

        Try
            sSQL = " SELECT PreferenceName, PreferenceValue, NCPreferenceID " & _
                   " FROM   CompanyPreference" & _
                   " WHERE  PreferenceName = '" & Replace(PropertyName, "'", "''") & "'"
            dataAdapter = dal.Execute_Command_Adapter(sSQL, Conn, Tran)

            ds = New DataSet

            dataAdapter.Fill(ds)

            ' No match adds a new row; otherwise only the first matching row is changed, so if a
            ' name appears twice, later rows keep their old values.
            If ds.Tables(0).Rows.Count = 0 Then
                ' We need to create this property!
                dr = ds.Tables(0).NewRow
                dr("PreferenceName") = PropertyName
                dr("PreferenceValue") = Value
                ds.Tables(0).Rows.Add(dr)
            Else
                ' The preference exists... so simply update it based on value
                ds.Tables(0).Rows(0).Item("PreferenceValue") = Value
            End If

            ' The same adapter that filled the table writes the added or modified row back, under
            ' the same Conn and Tran.
            dal.Update_Adapter(dataAdapter, ds.Tables(0), Conn, Tran)
        Catch ex As Exception
            Log.Error(ex)
            Throw
        Finally
            ' A connection supplied by the caller stays open for the caller to manage; only when
            ' none was given is the helper's own connection closed.
            If Conn Is Nothing Then dal.CloseConnection()
        End Try

    End Sub

    ''' <summary>
    ''' Returns the first table of the Company query; the Finally block closes the connection even
    ''' if the query throws.
    ''' </summary>
    Public Shared Function GetCompanyInfo() As DataTable
        Dim DAL As SQLHelper
        Dim ds As DataSet

        DAL = New SQLHelper

        Try
            ds = DAL.GetDataSet("select * from Company")
        Finally
            DAL.CloseConnection()
        End Try

        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Reads a preference by name and creates it when it is missing. With no row and a default
    ''' whose string form is non-empty, the default is inserted and returned. With no row and a
    ''' DBNull default, "" is returned. Otherwise an existing numeric value comes back as a Double,
    ''' for example "5" becomes 5.0, and any other value goes through Nlz, so DBNull becomes "".
    ''' </summary>
    Public Shared Function GetCompanyProperty(ByVal PropertyName As String, ByVal Default_Renamed As Object, Optional ByVal Conn As SqlConnection = Nothing, Optional ByVal Tran As SqlTransaction = Nothing) As Object
        Dim dataAdapter As SqlDataAdapter
        Dim ds As New DataSet
        Dim dal As New SQLHelper
        Dim sSQL As String
        Dim dr As DataRow

        Try
            sSQL = " SELECT NCPreferenceID, PreferenceName, PreferenceValue  FROM CompanyPreference" _
                 & " WHERE PreferenceName = '" & Replace(PropertyName, "'", "''") & "'"

            dataAdapter = dal.Execute_Command_Adapter(sSQL, Conn, Tran)
            dataAdapter.Fill(ds)

            ' Returning default value if nothing in table
            If ds.Tables(0).Rows.Count = 0 And Convert.ToString(Default_Renamed) <> "" Then
                ' We need to create this property!
                dr = ds.Tables(0).NewRow
                dr("PreferenceName") = PropertyName
                dr("PreferenceValue") = Default_Renamed
                ds.Tables(0).Rows.Add(dr)
                dal.Update_Adapter(dataAdapter, ds.Tables(0))
                GetCompanyProperty = dr("PreferenceValue")
            ElseIf ds.Tables(0).Rows.Count = 0 And IsDBNull(Default_Renamed) Then
                GetCompanyProperty = ""
            Else
                If DsTableHasRows(ds, 0) Then
                    If IsNumeric(ds.Tables(0).Rows(0).Item("PreferenceValue")) Then
                        ' Returning a Double lets numeric callers such as SetNextDocNo and
                        ' GetNextDocNo assign the result to an Integer or add to it directly.
                        GetCompanyProperty = CDbl(ds.Tables(0).Rows(0).Item("PreferenceValue"))
                    Else
                        GetCompanyProperty = Nlz(ds.Tables(0).Rows(0).Item("PreferenceValue"))
                    End If
                Else
                    GetCompanyProperty = ""
                End If

            End If
        Catch ex As Exception
            Log.Error(ex)
            Throw
        Finally
            dataAdapter = Nothing
            ds = Nothing
            ' The caller's connection is left open; only a connection the helper opened for itself
            ' is closed.
            If Conn Is Nothing Then dal.CloseConnection()
        End Try
    End Function

    ''' <summary>
    ''' Returns the first column of the first matching row as a string. For example, TableName
    ''' "Item" with ItemID 7 builds "SELECT FullName FROM Item  WHERE NCItemID = 7"; a non-empty
    ''' sWhereField replaces the NC&lt;TableName&gt;ID column. A DBNull value becomes "" through
    ''' Convert.ToString, and "" is also returned when no row matches.
    ''' </summary>
    Public Shared Function GetItemFullName(ByVal TableName As String, ByVal ItemID As Long, Optional ByVal sField As String = "FullName", Optional ByVal sWhereField As String = "") As String
        Dim ds As DataSet
        Dim sSQL As String
        Dim dal As SQLHelper

        dal = New SQLHelper

        sSQL = "SELECT " & sField & " FROM " & TableName & " "
        If sWhereField = "" Then
            sSQL = sSQL & " WHERE NC" & TableName & "ID = " & ItemID
        Else
            sSQL = sSQL & " WHERE " & sWhereField & " = " & ItemID
        End If

        Try
            ds = dal.GetDataSet(sSQL)

            If ds.Tables(0).Rows.Count > 0 Then
                GetItemFullName = Convert.ToString(ds.Tables(0).Rows(0).Item(0))
            Else
                GetItemFullName = ""
            End If
        Finally
            dal.CloseConnection()
        End Try

    End Function

    ''' <summary>
    ''' Looks up the key of the first row whose sInField equals sSearchFor, returned under the alias
    ''' NCID, or 0 when nothing matches. The key column is NC&lt;TableName&gt;ID unless bUseNC is
    ''' False, in which case IDField is used.
    ''' </summary>
    Public Shared Function GetItemNCID(ByVal TableName As String, ByVal sSearchFor As String, ByVal sInField As String, Optional ByVal bActiveOnly As Boolean = False, Optional ByVal IDField As String = "", Optional ByVal bUseNC As Boolean = True) As Integer
        Dim ds As DataSet
        Dim sSQL As String
        Dim sNCIDField As String
        Dim dal As SQLHelper

        dal = New SQLHelper
        Try
            If bUseNC Then
                sNCIDField = "NC" & TableName & "ID"
            Else
                sNCIDField = IDField
            End If

            ' User is a reserved word in SQL Server, so the table name is bracketed. This runs
            ' after sNCIDField is built, so the column stays NCUserID rather than NC[User]ID.
            If TableName = "User" Then TableName = "[User]"

            ' For example, ("User", "ABC", "UserName", True) gives "SELECT NCUserID AS NCID FROM
            ' [User] WHERE UserName='ABC' AND IsActive<> 0".
            sSQL = "SELECT " & sNCIDField & " AS NCID FROM " & TableName & " WHERE " & sInField & "=" & FixString(sSearchFor)
            If bActiveOnly Then
                sSQL = sSQL & " AND IsActive<> 0"
            End If

            ds = dal.GetDataSet(sSQL)

            If ds.Tables(0).Rows.Count > 0 Then
                Return ds.Tables(0).Rows(0).Item("NCID")
            Else
                Return 0
            End If
        Finally
            If Not dal Is Nothing Then dal.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Stores the next document number for a transaction type. It maps the type to its preference
    ''' names, table, number column and optional type column. It then takes the larger of lLastDocNo
    ''' and the highest stored number and adds the configured increment. Several types share a table
    ''' and are told apart by the type column; any type not listed throws.
    ''' </summary>
    Public Shared Sub SetNextDocNo(ByVal lTranType As NCDataTypes.NC_TranType, ByVal lLastDocNo As Integer, Optional ByRef Conn As SqlConnection = Nothing, Optional ByRef Tran As SqlTransaction = Nothing)
        Dim sNextDocNoProp As String = ""
        Dim sNextDocNoIncProp As String = ""
        Dim sDocNoField As String = ""
        Dim sTran As String = ""
        Dim sTranTypeField As String = ""
        Dim sSQL As String = ""
        Dim ds As DataSet
        Dim dal As SQLHelper
        Dim lIncrement As Integer
        Dim lLastUsedDocNo As Integer

        dal = New SQLHelper

        Try

            Select Case lTranType
                Case NCDataTypes.NC_TranType.NC_TranType_WO
                    sNextDocNoProp = "NextWO"
                    sNextDocNoIncProp = "NextWOInc"
                    sTran = "tblWorkOrder"
                    sDocNoField = "WODocNo"
                    sTranTypeField = "WOTranType"
                Case NCDataTypes.NC_TranType.NC_TranType_PO
                    sNextDocNoProp = "NextPO"
                    sNextDocNoIncProp = "NextPOInc"
                    sTran = "tblPO"
                    sDocNoField = "POID"
                    sTranTypeField = "POTranID"
                Case NCDataTypes.NC_TranType.NC_TranType_Bill
                    sNextDocNoProp = "NextBill"
                    sNextDocNoIncProp = "NextBillInc"
                    sTran = "tblBill"
                    sDocNoField = "BillID"
                    sTranTypeField = "BillTranID"
                Case NCDataTypes.NC_TranType.NC_TranType_Adjustment
                    sNextDocNoProp = "NextAdj"
                    sNextDocNoIncProp = "NextAdjInc"
                    sTran = "tblAdj"
                    sDocNoField = "AdjID"
                    sTranTypeField = ""
                Case NCDataTypes.NC_TranType.NC_TranType_Disassembly
                    sNextDocNoProp = "NextDis"
                    sNextDocNoIncProp = "NextDisInc"
                    ' For now we'll use the work order table... in case we decide to 
                    ' delete the discontinued record and have the work order "back" as 
                    ' a job... we'll have the same NC_ID for both transactions
                    sTran = "tblWorkOrder"
                    sDocNoField = "WODocNo"
                    sTranTypeField = "WOTranType"
                Case NCDataTypes.NC_TranType.NC_TranType_RFP
                    sNextDocNoProp = "NextRFP"
                    sNextDocNoIncProp = "NextRFPInc"
                    sTran = "tblPO"
                    sDocNoField = "POID"
                    sTranTypeField = "POTranID"
                Case NCDataTypes.NC_TranType.NC_TranType_CreditMemo
                    sNextDocNoProp = "NextCM"
                    sNextDocNoIncProp = "NextCMInc"
                    sTran = "tblBill"
                    sDocNoField = "BillID"
                    sTranTypeField = "BillTranID"
                Case NCDataTypes.NC_TranType.NC_TranType_Transfer
                    sNextDocNoProp = "NextTxf"
                    sNextDocNoIncProp = "NextTxfInc"
                    sTran = "tblTransfer"
                    sDocNoField = "TfrID"
                    sTranTypeField = ""
                Case NCDataTypes.NC_TranType.NC_TranType_Quote
                    sNextDocNoProp = "NextQuote"
                    sNextDocNoIncProp = "NextQuoteInc"
                    sTran = "tblSalesOrder"
                    sDocNoField = "SOID"
                    sTranTypeField = "SOTranTypeID"
                Case NCDataTypes.NC_TranType.NC_TranType_SalesOrder
                    sNextDocNoProp = "NextSO"
                    sNextDocNoIncProp = "NextSOInc"
                    sTran = "tblSalesOrder"
                    sDocNoField = "SOID"
                    sTranTypeField = "SOTranTypeID"
                Case NCDataTypes.NC_TranType.NC_TranType_RMA
                    sNextDocNoProp = "NextRMA"
                    sNextDocNoIncProp = "NextRMAInc"
                    sTran = "tblSalesOrder"
                    sDocNoField = "SOID"
                    sTranTypeField = "SOTranTypeID"
                Case NCDataTypes.NC_TranType.NC_TranType_Shipping
                    sNextDocNoProp = "NextSD"
                    sNextDocNoIncProp = "NextSDInc"
                    sTran = "tblShipDoc"
                    sDocNoField = "SDID"
                    sTranTypeField = "SDTranType"
                Case NCDataTypes.NC_TranType.NC_TranType_CustReturn
                    sNextDocNoProp = "NextCR"
                    sNextDocNoIncProp = "NextCRInc"
                    sTran = "tblShipDoc"
                    sDocNoField = "SDID"
                    sTranTypeField = "SDTranType"
                Case NCDataTypes.NC_TranType.NC_TranType_MRO
                    sNextDocNoProp = "NextMRO"
                    sNextDocNoIncProp = "NextMROInc"
                    sTran = "tblMRO"
                    sDocNoField = "MROID"
                    sTranTypeField = "MROTranType"
                Case NCDataTypes.NC_TranType.NC_TranType_MRS
                    sNextDocNoProp = "NextMRS"
                    sNextDocNoIncProp = "NextMRSInc"
                    sTran = "tblMRS"
                    sDocNoField = "MRSID"
                    sTranTypeField = "MRSTranType"
                Case NCDataTypes.NC_TranType.NC_TranType_ValAdj
                    sNextDocNoProp = "NextValAdj"
                    sNextDocNoIncProp = "NextValAdjInc"
                    sTran = "tblValAdj"
                    sDocNoField = "ValAdjID"
                    sTranTypeField = ""
                Case Else
                    Throw New Exception("Invalid transaction type provided.")
            End Select

            ' A missing increment property is created with 1. A Double result from
            ' GetCompanyProperty is converted on assignment to Integer.
            lIncrement = GetCompanyProperty(sNextDocNoIncProp, 1, Conn, Tran)

            ' Get the last document number
            sSQL = " SELECT Max(" & sDocNoField & ") AS MaxDocNo " _
                 & " FROM " & sTran

            If sTranTypeField <> "" Then
                ' Yields, for example, "SELECT Max(SOID) AS MaxDocNo FROM tblSalesOrder GROUP BY
                ' SOTranTypeID HAVING SOTranTypeID=n", where n is the enum's integer value. This
                ' lets Quote, SalesOrder and RMA each take their own maximum from the shared
                ' table. Adjustment, Transfer and ValAdj have no type column and take the maximum
                ' over the whole table.
                sSQL = sSQL & " GROUP BY " & sTranTypeField & " HAVING " & sTranTypeField & "=" & lTranType
            End If

            ds = dal.GetDataSet(sSQL, Conn, Tran)

            ' The grouped query returns no row at all when no document of that type exists, while
            ' the ungrouped Max over an empty table returns one NULL row; both cases count as last
            ' number 1.
            If ds.Tables(0).Rows.Count = 0 Then
                lLastUsedDocNo = 1
            Else
                If IsDBNull(ds.Tables(0).Rows(0).Item("MaxDocNo")) Then
                    lLastUsedDocNo = 1
                Else
                    lLastUsedDocNo = ds.Tables(0).Rows(0).Item("MaxDocNo")
                End If
            End If

            ' With increment 1 and a stored maximum of 120, lLastDocNo 100 stores 121 and
            ' lLastDocNo 130 stores 131. With no documents yet, the stored value is 2 unless
            ' lLastDocNo is higher.
            If lLastDocNo > lLastUsedDocNo Then
                SetCompanyProperty(sNextDocNoProp, lLastDocNo + lIncrement, Conn, Tran)
            Else
                SetCompanyProperty(sNextDocNoProp, lLastUsedDocNo + lIncrement, Conn, Tran)
            End If
        Catch ex As Exception
            Log.Error(ex)
            Throw
        Finally
            ds = Nothing
            If Conn Is Nothing Then dal.CloseConnection()
        End Try
    End Sub

    ''' <summary>
    ''' Reads the stored next number, creating it as 1 when missing, then steps upward until
    ''' IsUniqueDocNo accepts it. For example, a stored 50 with 50 and 51 taken returns 52. Nothing
    ''' is written back here; SetNextDocNo is what advances the stored property. NC_TranType_Count
    ''' is accepted here, mapping to NextCnt.
    ''' </summary>
    Public Shared Function GetNextDocNo(ByVal lTranType As NCDataTypes.NC_TranType, Optional ByRef Conn As SqlConnection = Nothing, Optional ByRef Tran As SqlTransaction = Nothing) As Integer
        Dim sNextDocNoProp As String = ""
        Dim lLastDocNo As Object

        Try
            Select Case lTranType
                Case NCDataTypes.NC_TranType.NC_TranType_WO
                    sNextDocNoProp = "NextWO"
                Case NCDataTypes.NC_TranType.NC_TranType_ValAdj
                    sNextDocNoProp = "NextValAdj"
                Case NCDataTypes.NC_TranType.NC_TranType_PO
                    sNextDocNoProp = "NextPO"
                Case NCDataTypes.NC_TranType.NC_TranType_Bill
                    sNextDocNoProp = "NextBill"
                Case NCDataTypes.NC_TranType.NC_TranType_Adjustment
                    sNextDocNoProp = "NextAdj"
                Case NCDataTypes.NC_TranType.NC_TranType_Disassembly
                    sNextDocNoProp = "NextDis"
                Case NCDataTypes.NC_TranType.NC_TranType_RFP
                    sNextDocNoProp = "NextRFP"
                Case NCDataTypes.NC_TranType.NC_TranType_CreditMemo
                    sNextDocNoProp = "NextCM"
                Case NCDataTypes.NC_TranType.NC_TranType_Transfer
                    sNextDocNoProp = "NextTxf"
                Case NCDataTypes.NC_TranType.NC_TranType_SalesOrder
                    sNextDocNoProp = "NextSO"
                Case NCDataTypes.NC_TranType.NC_TranType_RMA
                    sNextDocNoProp = "NextRMA"
                Case NCDataTypes.NC_TranType.NC_TranType_Shipping
                    sNextDocNoProp = "NextSD"
                Case NCDataTypes.NC_TranType.NC_TranType_CustReturn
                    sNextDocNoProp = "NextCR"
                Case NCDataTypes.NC_TranType.NC_TranType_Quote
                    sNextDocNoProp = "NextQuote"

                Case NCDataTypes.NC_TranType.NC_TranType_MRO
                    sNextDocNoProp = "NextMRO"
                Case NCDataTypes.NC_TranType.NC_TranType_MRS
                    sNextDocNoProp = "NextMRS"
                Case NCDataTypes.NC_TranType.NC_TranType_Count
                    sNextDocNoProp = "NextCnt"

                Case Else
                    Throw New Exception("Invalid transaction type provided.")
            End Select

            lLastDocNo = GetCompanyProperty(sNextDocNoProp, 1, Conn, Tran)

            ' lLastDocNo is an Object holding the Double that GetCompanyProperty returns for
            ' numeric values, so the + 1 is arithmetic and the Return converts it to Integer.
            Do While Not IsUniqueDocNo(lTranType, lLastDocNo)
                lLastDocNo = lLastDocNo + 1
            Loop

            Return lLastDocNo
        Catch ex As Exception
            Log.Error(ex)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Wraps a value as a parenthesised quoted literal: "ABC" gives "('ABC')", and "O'Neil" goes
    ''' through FixString to give "('O''Neil')". An empty value has no quote and yields "('')".
    ''' </summary>
    Public Shared Function FixString2(ByRef varParam As Object) As String

        If InStr(varParam, "'") > 0 Then
            FixString2 = "(" & FixString(varParam) & ")"
        Else
            FixString2 = "('" & varParam & "')"
        End If
    End Function

    ''' <summary>
    ''' Substitutes ToValue, by default "", for DBNull or Nothing. The late-bound = Nothing test is
    ''' also true for 0 and "", so Nlz(0) returns ToValue too. OrElse keeps that comparison from
    ''' running on DBNull.
    ''' </summary>
    Public Shared Function Nlz(ByVal vValue As Object, Optional ByVal ToValue As Object = "") As Object
        If Not (IsDBNull(vValue) OrElse (vValue = Nothing)) Then
            Nlz = vValue
        Else
            Nlz = ToValue
        End If
    End Function
End Class
