' Shared data-access helpers that turn values into SQL and XML text, read and write company
' preference rows, look up record IDs and check and advance document numbers per transaction type.
' IsUniqueDocNo and SetNextDocNo map each transaction type to the same table, document-number
' column and transaction-type column. SetNextDocNo reads its increment through GetCompanyProperty
' and stores the result through cDAL.SetCompanyProperty. Methods that accept Conn and Tran open
' their own SQLHelper connection when Conn is Nothing and close it in Finally. With a caller
' connection they leave it open, so the caller's transaction can continue after the call.
Option Strict Off
Option Explicit On


Imports log4net
Imports NCDataTypes

''' <summary>
''' As a Module, every member is shared, so intPOCost below is a single value seen by all callers in
''' the process.
''' </summary>
Module modDalFuncs

    Public Const ROUNDBY As Short = 8


    Public intPOCost As NCDataTypes.NC_POCost
    Public Const mDBProvider As String = "SQL"

    ''' <summary>
    ''' Works as a change tracker for a property setter: the caller stores the return value as the
    ''' new field value and passes its own dirty flag as HasChanged. The flag is only ever set to
    ''' True here, never reset, so one change keeps it set until the caller clears it.
    ''' </summary>
    Public Function ChangeVal(ByRef IsLoaded As Boolean, ByRef oldVal As Object, ByRef NewVal As Object, ByRef HasChanged As Boolean, Optional ByVal bReadOnly As Boolean = False, Optional ByVal sModname As String = "") As Object
        Dim obData As New cDAL

        ' Before the object is loaded, values are assigned without marking anything changed, so
        ' filling an object from the database does not make it dirty.
        If IsLoaded Then
            ' Covers the first assignment: a field still Nothing receiving any non-null value
            ' counts as a change.
            If oldVal Is Nothing And Not (IsDBNull(NewVal)) Then
                HasChanged = True
            ElseIf oldVal IsNot Nothing Then
                If IsDBNull(oldVal) And Not (IsDBNull(NewVal)) Then
                    HasChanged = True
                ElseIf IsDBNull(NewVal) Then
                    If Not IsDBNull(oldVal) Then HasChanged = True
                ElseIf oldVal <> NewVal Then
                    HasChanged = True
                End If
            End If
        End If

        ' Both branches hand back NewVal unchanged, so the result is always the value passed in.
        If IsReference(NewVal) Then
            Return NewVal

        Else

            Return NewVal

        End If


    End Function

    ''' <summary>
    ''' Returns True only when sValue fits in lLen characters. Otherwise it reports error 541
    ''' through RaiseError with sModname as the source and does not set the result. For example,
    ''' lLen 10 with an 11-character value takes the error path.
    ''' </summary>
    Public Function CheckFieldLen(ByVal sFieldName As String, ByVal sValue As String, ByVal lLen As Integer, ByVal sModname As String) As Boolean
        Dim lErrNum As Integer
        Dim sErrStr As String

        If Len(sValue) > lLen Then
            lErrNum = 541
            sErrStr = "The maximun number of characters in " & sFieldName & " is " & CStr(lLen) & "."
            RaiseError(lErrNum, sModname, sErrStr)
        Else
            CheckFieldLen = True
        End If
    End Function

    ''' <summary>
    ''' Copies the child's flag over the parent's, so a False child flag also clears a parent flag
    ''' that was True.
    ''' </summary>
    Public Sub ChildHasChanged(ByRef bChildHasChanged As Boolean, ByRef bParenthasChanged As Boolean)
        bParenthasChanged = bChildHasChanged
    End Sub


    ''' <summary>
    ''' A string IsNumeric accepts comes back whole. Otherwise the result is everything from the
    ''' first character IsNumeric accepts to the end: "PO123" gives "123", and "A1B" gives "1B"
    ''' because only the start is trimmed.
    ''' </summary>
    Public Function ParseNumber(ByRef str_Renamed As String) As String
        'This function returns only the number part of a given string
        Dim lLen As Short
        Dim lCurrPos As Short
        Dim strCurChar As String

        If IsNumeric(str_Renamed) Then
            ParseNumber = str_Renamed
        Else
            lLen = Len(str_Renamed)
            For lCurrPos = 1 To lLen
                strCurChar = Mid(str_Renamed, lCurrPos, 1)
                If IsNumeric(strCurChar) Then
                    ParseNumber = Mid(str_Renamed, lCurrPos, lLen - lCurrPos + 1)
                    Exit Function
                End If
            Next
        End If

        ' Reached only when the input has no numeric character, so such input comes back
        ' unchanged.
        ParseNumber = str_Renamed
    End Function

    ''' <summary>
    ''' DBNull becomes an empty string and any other non-empty value is XML-escaped. The text is
    ''' then optionally wrapped in an sTag element and, outside that, a RefName element.
    ''' </summary>
    Public Function FixXML(ByVal szXML As Object, Optional ByRef sTag As String = "", Optional ByRef RefName As String = "", Optional ByRef TagNull As Boolean = True) As String
        Dim lRetVal As Integer
        Dim sXMLFmt As String

        If IsDBNull(szXML) OrElse Not (szXML = "") Then
            If IsDBNull(szXML) Then
                szXML = ""
            Else
                szXML = Replace(szXML, "&", "&amp;")
                szXML = Replace(szXML, "'", "&apos;")
                szXML = Replace(szXML, ">", "&gt;")
                szXML = Replace(szXML, "<", "&lt;")
                szXML = Replace(szXML, """", "&quot;")
            End If
        End If


        '' Added if statement to support when tag needs to always be included even if no value information for it
        If (sTag <> "") Then
            ' An empty value still gets an empty element while TagNull is True. With TagNull False
            ' it stays "" and no tags are written.
            If (szXML = "" And TagNull) Or (szXML <> "") Then
                szXML = "<" & sTag & ">" & szXML & "</" & sTag & ">"
            End If

            ' After the first wrap szXML is never empty, so in practice the RefName wrap happens
            ' whenever the sTag wrap happened and RefName is set.
            If (szXML = "" And TagNull And (RefName <> "")) Or (szXML <> "" And (RefName <> "")) Then
                szXML = "<" & RefName & ">" & szXML & "</" & RefName & ">"
            End If
        End If

        FixXML = szXML

    End Function

    ''' <summary>
    ''' Maps a .NET type name to a column type name such as "Yes/No", "Currency" or "Long Binary".
    ''' It also accepts the bare names "Integer", "Image", "Memo" and "GUID", and any name not
    ''' listed falls back to "String".
    ''' </summary>
    Public Function GetADODataType(ByVal parFieldType As String) As String


        Select Case parFieldType
            Case Is = "System.Boolean"
                GetADODataType = "Yes/No"

            Case Is = "Integer", "System.Int16", "System.Int32"
                GetADODataType = "Integer"

            Case Is = "System.Int64"
                GetADODataType = "Long"

            Case Is = "System.Decimal"
                GetADODataType = "Currency"

            Case "System.Single"
                GetADODataType = "Single"

            Case Is = "System.Double"
                GetADODataType = "Double"

            Case Is = "System.DateTime"
                GetADODataType = "Date"

            Case Is = "System.String"
                GetADODataType = "String"

            Case Is = "Image"
                GetADODataType = "Long Binary"

            Case Is = "Memo"
                GetADODataType = "Memo"

            Case Is = "GUID"
                GetADODataType = "GUID"

            Case Else
                GetADODataType = "String"

        End Select

    End Function

    ''' <summary>
    ''' Builds a quoted SQL string literal with apostrophes doubled: O'Brien becomes 'O''Brien'. An
    ''' empty string, DBNull or Nothing (Nothing = "" is True under late binding) gives the text
    ''' NULL when ConverNullToString is non-zero. Otherwise the function result is left unset, so it
    ''' returns Nothing.
    ''' </summary>
    Public Function FixString(ByRef str_Renamed As Object, Optional ByVal ConverNullToString As Short = 0) As String
        On Error GoTo ErrHandler


        If IsDBNull(str_Renamed) OrElse str_Renamed = "" Then
            If ConverNullToString <> 0 Then
                FixString = "NULL"
            Else
                ' Jumps to the label just before End Function, leaving the result unassigned.
                GoTo ExitFix
            End If
            Exit Function
        Else
            FixString = Replace(str_Renamed, "'", "''")
            FixString = "'" & FixString & "'"
        End If
        Exit Function

' Any runtime error is rethrown as a plain Exception that carries only the error description.
ErrHandler:
        Throw New Exception(Err().Description)

ExitFix:
    End Function

    Public Function GetItemNCID(ByRef TableName As String, ByVal sSearchFor As String, ByRef sInField As String, Optional ByRef bActiveOnly As Boolean = False, Optional ByVal IDField As String = "", Optional ByVal bUseNC As Boolean = True) As Integer

        Dim SQLHelper As New SQLHelper
        Dim dsRet As DataSet

        Dim lSQL As String
        Dim sWhere As String
        Dim sNCID As String

        'Changed from ADODB to ADO.NET objects

        Dim GetRet As Integer

        ' -1 marks "nothing found", and the method turns it into 0 before returning.
        GetRet = -1

        Try

            'Create the SQL select statement
            If bUseNC Then
                sNCID = "NC" & TableName & "ID"
            Else
                sNCID = IDField
            End If

            lSQL = "SELECT " & sNCID & " AS NCID" & " FROM " & TableName & " WHERE " & sInField & "=@SearchFor"

            ' Restricts the match to rows whose IsActive column is non-zero.
            If bActiveOnly Then
                lSQL = lSQL & " AND IsActive<> 0"
            End If

            'Execute the SQL statement
            GetRet = SQLHelper.ExecScalar(lSQL, Nothing, Nothing, New SqlClient.SqlParameter() {New SqlClient.SqlParameter("@SearchFor", If(sSearchFor, ""))})


            ' A value of -1 from ExecScalar is mapped to 0, so callers test for 0 rather than -1.
            If GetRet <> -1 Then
                Return GetRet
            Else
                Return 0
            End If


        Catch exp As Exception

            Throw exp

        Finally
            'Close the connnection
            SQLHelper.CloseConnection()
        End Try

    End Function

    ''' <summary>
    ''' Returns True when no row already uses lDocNo for this transaction type. Types sharing a
    ''' table, such as PO and RFP in tblPO, are told apart by the transaction-type column. Types
    ''' without one (Adjustment, Count, Transfer, ValAdj) are checked on the number alone.
    ''' </summary>
    Public Function IsUniqueDocNo(ByRef lTranType As NCDataTypes.NC_TranType, ByRef lDocNo As Integer, Optional ByRef bImport As Boolean = False, Optional ByRef Conn As SqlClient.SqlConnection = Nothing, Optional ByRef Tran As SqlClient.SqlTransaction = Nothing) As Boolean

        Dim SQLHelper As SQLHelper
        Dim DL As DataSet
        Dim sDocNoField As String = ""
        Dim lSQL As String
        Dim sTable As String = ""
        Dim sTranField As String = ""

        ' Conn alone decides whether this call owns its connection; SQLHelper(True) is used when
        ' it does, and only then is it closed in Finally.
        If Conn Is Nothing Then SQLHelper = New SQLHelper(True)
        If Not Conn Is Nothing Then
            SQLHelper = New SQLHelper(False)
        End If

        Try
            Select Case lTranType
                Case NCDataTypes.NC_TranType.NC_TranType_WO, NCDataTypes.NC_TranType.NC_TranType_Disassembly
                    sTable = "tblWorkOrder"
                    sDocNoField = "WODocNo"
                    sTranField = "WOTranType"

                Case NCDataTypes.NC_TranType.NC_TranType_PO, NCDataTypes.NC_TranType.NC_TranType_RFP
                    sTable = "tblPO"
                    sDocNoField = "POID"
                    sTranField = "POTranID"

                Case NCDataTypes.NC_TranType.NC_TranType_Bill, NCDataTypes.NC_TranType.NC_TranType_CreditMemo
                    sTable = "tblBill"
                    sDocNoField = "BillID"
                    sTranField = "BillTranID"

                Case NCDataTypes.NC_TranType.NC_TranType_Adjustment
                    sTable = "tblAdj"
                    sDocNoField = "AdjID"
                    sTranField = ""

                Case NCDataTypes.NC_TranType.NC_TranType_Count
                    sTable = "tblCount"
                    sDocNoField = "CntID"
                    sTranField = ""

                Case NCDataTypes.NC_TranType.NC_TranType_Transfer
                    sTable = "tblTransfer"
                    sDocNoField = "TfrID"
                    sTranField = ""

                Case NCDataTypes.NC_TranType.NC_TranType_Quote, NCDataTypes.NC_TranType.NC_TranType_SalesOrder, NCDataTypes.NC_TranType.NC_TranType_RMA
                    sTable = "tblSalesOrder"
                    sDocNoField = "SOID"
                    sTranField = "SOTranTypeID"

                Case NCDataTypes.NC_TranType.NC_TranType_Shipping, NCDataTypes.NC_TranType.NC_TranType_CustReturn
                    sTable = "tblShipDoc"
                    sDocNoField = "SDID"
                    sTranField = "SDTranType"

                Case NCDataTypes.NC_TranType.NC_TranType_MRO
                    sTable = "tblMRO"
                    sDocNoField = "MROID"
                    sTranField = "MROTranType"

                Case NCDataTypes.NC_TranType.NC_TranType_MRS
                    sTable = "tblMRS"
                    sDocNoField = "MRSID"
                    sTranField = "MRSTranType"

                Case NCDataTypes.NC_TranType.NC_TranType_ValAdj
                    sTable = "tblValAdj"
                    sDocNoField = "ValAdjID"
                    sTranField = ""

                Case Else
                    Throw New Exception("Invalid transaction type provided.")

            End Select

            ' For imports, every transaction type is checked against the impDocs staging table
            ' instead, overriding the mapping above.
            If bImport Then
                sTable = "impDocs"
                sDocNoField = "DocNo"
                sTranField = "TransactionType"
            End If

            'Create the select statement for finding the doc number 
            lSQL = " SELECT " & sDocNoField & "  FROM " & sTable & "  WHERE " & sDocNoField & "=" & lDocNo


            If sTranField <> "" Then
                lSQL = lSQL & " AND " & sTranField & "=" & lTranType
            End If

            'Execute the SQL Statement
            If Not Conn Is Nothing And Not Tran Is Nothing Then
                DL = SQLHelper.GetDataSet(lSQL, Conn, Tran, Nothing, True)
            Else
                DL = SQLHelper.GetDataSet(lSQL, Nothing, Nothing, Nothing, True)
            End If

            ' DsTableHasRows decides on table 0 of the result; no row means the number is free.
            If Not (DsTableHasRows(DL, 0)) Then
                Return True
            End If

            Return False

        Catch exp As Exception
            Throw exp
        Finally
            DL = Nothing
            If Conn Is Nothing Then
                SQLHelper.CloseConnection()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Stores in the company preference for this transaction type the next number to offer. It
    ''' compares the highest number already used for the type with lLastDocNo, takes the larger and
    ''' adds the type's configured increment.
    ''' </summary>
    Public Sub SetNextDocNo(ByVal lTranType As NCDataTypes.NC_TranType, ByVal lLastDocNo As Integer, Optional ByRef Conn As SqlClient.SqlConnection = Nothing, Optional ByRef Tran As SqlClient.SqlTransaction = Nothing)

        Dim SQLHelper As SQLHelper
        Dim DL As DataSet
        Dim lCurrDocNo As Integer
        Dim lDocNoInc As Integer

        Dim sDocNoProp, sDocNoIncProp As String
        Dim sDocNoField As String = ""
        Dim sGroupByFld As String = ""
        Dim lSQL As String = ""
        Dim sTable As String = ""
        Dim sTranField As String = ""


        If Conn Is Nothing Then SQLHelper = New SQLHelper(True)
        If Not Conn Is Nothing Then
            SQLHelper = New SQLHelper(False)
        End If


        Try

            ' Unlike IsUniqueDocNo, each type has its own preference pair, so types sharing a
            ' table (Quote, SalesOrder, RMA) still keep separate counters.
            Select Case lTranType
                Case NCDataTypes.NC_TranType.NC_TranType_WO
                    sDocNoProp = "NextWO"
                    sDocNoIncProp = "NextWOInc"
                    sTable = "tblWorkOrder"
                    sDocNoField = "WODocNo"
                    sTranField = "WOTranType"

                Case NCDataTypes.NC_TranType.NC_TranType_PO
                    sDocNoProp = "NextPO"
                    sDocNoIncProp = "NextPOInc"
                    sTable = "tblPO"
                    sDocNoField = "POID"
                    sTranField = "POTranID"

                Case NCDataTypes.NC_TranType.NC_TranType_Bill
                    sDocNoProp = "NextBill"
                    sDocNoIncProp = "NextBillInc"
                    sTable = "tblBill"
                    sDocNoField = "BillID"
                    sTranField = "BillTranID"

                Case NCDataTypes.NC_TranType.NC_TranType_Adjustment
                    sDocNoProp = "NextAdj"
                    sDocNoIncProp = "NextAdjInc"
                    sTable = "tblAdj"
                    sDocNoField = "AdjID"
                    sTranField = ""

                Case NCDataTypes.NC_TranType.NC_TranType_Disassembly
                    sDocNoProp = "NextDis"
                    sDocNoIncProp = "NextDisInc"
                    sTable = "tblWorkOrder"
                    sDocNoField = "WODocNo"
                    sTranField = "WOTranType"

                Case NCDataTypes.NC_TranType.NC_TranType_RFP
                    sDocNoProp = "NextRFP"
                    sDocNoIncProp = "NextRFPInc"
                    sTable = "tblPO"
                    sDocNoField = "POID"
                    sTranField = "POTranID"

                Case NCDataTypes.NC_TranType.NC_TranType_CreditMemo
                    sDocNoProp = "NextCM"
                    sDocNoIncProp = "NextCMInc"
                    sTable = "tblBill"
                    sDocNoField = "BillID"
                    sTranField = "BillTranID"

                Case NCDataTypes.NC_TranType.NC_TranType_Transfer
                    sDocNoProp = "NextTxf"
                    sDocNoIncProp = "NextTxfInc"
                    sTable = "tblTransfer"
                    sDocNoField = "TfrID"
                    sTranField = ""

                Case NCDataTypes.NC_TranType.NC_TranType_Quote
                    sDocNoProp = "NextQuote"
                    sDocNoIncProp = "NextQuoteInc"
                    sTable = "tblSalesOrder"
                    sDocNoField = "SOID"
                    sTranField = "SOTranTypeID"

                Case NCDataTypes.NC_TranType.NC_TranType_SalesOrder
                    sDocNoProp = "NextSO"
                    sDocNoIncProp = "NextSOInc"
                    sTable = "tblSalesOrder"
                    sDocNoField = "SOID"
                    sTranField = "SOTranTypeID"

                Case NCDataTypes.NC_TranType.NC_TranType_RMA
                    sDocNoProp = "NextRMA"
                    sDocNoIncProp = "NextRMAInc"
                    sTable = "tblSalesOrder"
                    sDocNoField = "SOID"
                    sTranField = "SOTranTypeID"

                Case NCDataTypes.NC_TranType.NC_TranType_Shipping
                    sDocNoProp = "NextSD"
                    sDocNoIncProp = "NextSDInc"
                    sTable = "tblShipDoc"
                    sDocNoField = "SDID"
                    sTranField = "SDTranType"

                Case NCDataTypes.NC_TranType.NC_TranType_CustReturn
                    sDocNoProp = "NextCR"
                    sDocNoIncProp = "NextCRInc"
                    sTable = "tblShipDoc"
                    sDocNoField = "SDID"
                    sTranField = "SDTranType"

                Case NCDataTypes.NC_TranType.NC_TranType_MRO
                    sDocNoProp = "NextMRO"
                    sDocNoIncProp = "NextMROInc"
                    sTable = "tblMRO"
                    sDocNoField = "MROID"
                    sTranField = "MROTranType"

                Case NCDataTypes.NC_TranType.NC_TranType_MRS
                    sDocNoProp = "NextMRS"
                    sDocNoIncProp = "NextMRSInc"
                    sTable = "tblMRS"
                    sDocNoField = "MRSID"
                    sTranField = "MRSTranType"

                Case NCDataTypes.NC_TranType.NC_TranType_ValAdj
                    sDocNoProp = "NextValAdj"
                    sDocNoIncProp = "NextValAdjInc"
                    sTable = "tblValAdj"
                    sDocNoField = "ValAdjID"
                    sTranField = ""

                Case NCDataTypes.NC_TranType.NC_TranType_Count
                    sDocNoProp = "NextCnt"
                    sDocNoIncProp = "NextCntInc"
                    sTable = "tblCount"
                    sDocNoField = "CntID"
                    sTranField = ""

                Case Else
                    Throw New Exception("Invalid transaction type provided.")
            End Select

            'Get the next doc increment 
            If Not Conn Is Nothing And Not Tran Is Nothing Then
                ' Falls back to an increment of 1. GetCompanyProperty also inserts that default
                ' row when the preference does not exist yet.
                lDocNoInc = GetCompanyProperty(sDocNoIncProp, 1, Conn, Tran)
            Else
                lDocNoInc = GetCompanyProperty(sDocNoIncProp, 1)
            End If

            'Create the select statement for getting the maximum doc number 
            lSQL = " SELECT Max(" & sDocNoField & ") AS MaxDocNo " & " FROM " & sTable

            If sTranField <> "" Then
                ' GROUP BY with HAVING on the transaction-type column limits the maximum to rows
                ' of this type. A type with no rows then yields an empty result, which is handled
                ' below.
                lSQL = lSQL & " GROUP BY " & sTranField & " HAVING " & sTranField & "=" & lTranType
            End If

            'Execute the SQL Statement
            DL = SQLHelper.GetDataSet(lSQL, Conn, Tran, Nothing, True)

            ' An empty result or a NULL maximum both start from 1, so with increment 1 and a lower
            ' lLastDocNo the stored next number is 2.
            If DL.Tables(0).Rows.Count = 0 Then
                lCurrDocNo = 1
            ElseIf IsDBNull(DL.Tables(0).Rows(0).Item("MaxDocNo")) Then
                lCurrDocNo = 1
            Else
                lCurrDocNo = DL.Tables(0).Rows(0).Item("MaxDocNo")
            End If

            'Set the new last doc number.  Choose which is bigger the max doc from the table or the last doc
            'used by the user.
            If Not Conn Is Nothing And Not Tran Is Nothing Then
                ' Example: table maximum 1005, lLastDocNo 1010, increment 1 stores 1011; if
                ' lLastDocNo were 1000, 1006 would be stored. Equal values take the Else branch
                ' with the same result.
                If lLastDocNo > lCurrDocNo Then
                    cDAL.SetCompanyProperty(sDocNoProp, lLastDocNo + lDocNoInc, Conn, Tran)
                Else
                    cDAL.SetCompanyProperty(sDocNoProp, lCurrDocNo + lDocNoInc, Conn, Tran)
                End If
            Else
                If lLastDocNo > lCurrDocNo Then
                    cDAL.SetCompanyProperty(sDocNoProp, lLastDocNo + lDocNoInc, Nothing, Nothing)
                Else
                    cDAL.SetCompanyProperty(sDocNoProp, lCurrDocNo + lDocNoInc, Nothing, Nothing)
                End If
            End If

        Catch exp As Exception
            Throw exp
        Finally
            If Conn Is Nothing Then
                SQLHelper.CloseConnection()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Reads the first CompanyPreference row named PropertyName. A numeric value comes back as a
    ''' Double, so "5" returns 5.0, and other text is passed through Nlz.
    ''' </summary>
    Public Function GetCompanyProperty(ByRef PropertyName As String, ByRef Default_Renamed As Object, Optional ByRef Conn As SqlClient.SqlConnection = Nothing, Optional ByRef Tran As SqlClient.SqlTransaction = Nothing) As Object
        Dim SQLHelper As SQLHelper
        Dim DL As DataSet
        Dim lSQL As String

        If Conn Is Nothing Then
            SQLHelper = New SQLHelper(True)
        Else
            SQLHelper = New SQLHelper(False)
        End If

        Try

            'Create the select statement for getting the company property 
            lSQL = "SELECT NCPreferenceID, PreferenceName, PreferenceValue FROM CompanyPreference WHERE PreferenceName = @PreferenceName"
            DL = SQLHelper.GetDataSet(lSQL, Conn, Tran, New SqlClient.SqlParameter() {New SqlClient.SqlParameter("@PreferenceName", If(PropertyName, ""))}, True)

            'Check to see if the value is set, if not set use the deafult value 
            If DL.Tables(0).Rows.Count = 0 And System.Convert.ToString(Default_Renamed) <> "" Then
                lSQL = "insert into CompanyPreference (PreferenceName,PreferenceValue )  " & _
                       "VALUES (@PreferenceName, @PreferenceValue)"

                SQLHelper.ExecNonQuery(lSQL, Conn, Tran, New SqlClient.SqlParameter() { _
                    New SqlClient.SqlParameter("@PreferenceName", If(PropertyName, "")), _
                    New SqlClient.SqlParameter("@PreferenceValue", System.Convert.ToString(Default_Renamed))})
                GetCompanyProperty = Default_Renamed
                Exit Function
            ElseIf DL.Tables(0).Rows.Count = 0 Then
                GetCompanyProperty = Default_Renamed
                Exit Function
            Else
                If IsNumeric(DL.Tables(0).Rows(0).Item("PreferenceValue")) Then
                    GetCompanyProperty = CDbl(DL.Tables(0).Rows(0).Item("PreferenceValue"))
                Else
                    GetCompanyProperty = Nlz(DL.Tables(0).Rows(0).Item("PreferenceValue"))
                    Exit Function
                End If
            End If


        Catch exp As Exception
            Throw exp
        Finally

            If Conn Is Nothing Then
                SQLHelper.CloseConnection()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Brackets a column name for SQL, splitting only at the first dot: "tblPO.POID" gives
    ''' "[tblPO].[POID]", and "a.b.c" gives "[a].[b.c]".
    ''' </summary>
    Public Function FixFieldForSQL(ByVal FieldName As String) As String

        Dim lDotPos As Integer
        Dim sFldWithoutTable As String
        Dim sTBName As String

        lDotPos = InStr(FieldName, ".")

        If lDotPos = 0 Then
            FixFieldForSQL = "[" & FieldName & "]"
        Else
            sTBName = Left(FieldName, lDotPos - 1)
            ' Asking Mid for Len(FieldName) characters just takes the rest of the string after the
            ' dot.
            sFldWithoutTable = Mid(FieldName, lDotPos + 1, Len(FieldName))
            FixFieldForSQL = "[" & sTBName & "].[" & sFldWithoutTable & "]"
        End If

    End Function

    ''' <summary>
    ''' Value as an SQL literal. DataType "String" quotes it (cut to Length characters when Length is above
    ''' 0), "Date" gives a quoted m/d/yyyy date, a number stays bare; Nothing, DBNull and "" give NULL.
    ''' </summary>
    Public Function FixValue(ByVal Value As Object, ByVal DataType As Object, Optional ByVal Length As Integer = 0) As String
        If IsNothing(Value) OrElse IsDBNull(Value) OrElse CStr(Value) = "" Then Return "NULL"
        ' The type name is compared in lower case, so "String", "STRING" and "string" all match.
        Select Case LCase(CStr(DataType))
            Case "date"
                Return modShared.FixField(Value, NCFieldType.ncDate)
            ' The empty "string" case skips the numeric test, so "0042" stays the quoted text
            ' '0042' rather than becoming the number 42.
            Case "string"
            Case Else
                ' For any other type name, a value that is not numeric falls through and is quoted
                ' like a string.
                If IsNumeric(Value) Then Return FixFX(CDbl(Value), NC_FX.NC_ConvertToUS)
        End Select
        ' The cut happens before apostrophes are doubled, so Length counts original characters:
        ' "O'Brien" with Length 3 becomes "O'B" and then 'O''B'.
        If Length > 0 Then Value = Left(CStr(Value), Length)
        Return "'" & Replace(CStr(Value), "'", "''") & "'"
    End Function

    ''' <summary>
    ''' A number as text: NC_ConvertToUS writes it with a point for SQL whatever the regional settings,
    ''' NC_ConvertToFX in the regional format.
    ''' </summary>
    Public Function FixFX(ByVal Value As Double, ByVal Direction As NC_FX) As String
        ' Any Direction other than NC_ConvertToUS, not only NC_ConvertToFX, takes the
        ' current-culture branch.
        If Direction = NC_FX.NC_ConvertToUS Then Return Value.ToString(Globalization.CultureInfo.InvariantCulture)
        Return Value.ToString(Globalization.CultureInfo.CurrentCulture)
    End Function

End Module
