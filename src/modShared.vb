Imports System.Xml

Public Module modShared

    ''' <summary>
    ''' MODNAME is the prefix of the source text that WorkOrderAdd, WorkOrderEdit, SalesOrderEdit
    ''' and UpdatePurchaseCost pass to the event log and to RaiseError, so those messages point back
    ''' to this module.
    ''' </summary>
    Private Const MODNAME As String = "modShared"

    ''' <summary>
    ''' These texts are more than labels. GetTranSensitiveDate compares the TypeName of a document
    ''' with NC_TranText_Transfer and NC_TranText_Adjustment. GetAvailForObject reads the RMA column
    ''' through NC_TranText_RMA. GetDefaultAddress uses NC_TranText_Customer and NC_TranText_Vendor
    ''' as table names. Changing one of these values changes those lookups too.
    ''' </summary>
    Public Const NC_TranText_Adjustment As String = "Adjustment"
    Public Const NC_TranText_Bill As String = "Receiving"
    Public Const NC_TranText_WO As String = "Work Order"
    Public Const NC_TranText_Shipping As String = "Shipping"
    Public Const NC_TranText_Transfer As String = "Transfer"
    Public Const NC_TranText_PO As String = "Purchase Order"
    Public Const NC_TranText_SalesOrder As String = "Sales Order"
    Public Const NC_TranText_CreditMemo As String = "Vendor Return"
    Public Const NC_TranText_Disassembly As String = "Disassembly"
    Public Const NC_TranText_CustReturn As String = "Customer Return"
    Public Const NC_TranText_WOComponent As String = "WO Component"
    Public Const NC_TranText_RFP As String = "Vendor RFP"
    Public Const NC_TranText_Quote As String = "Quote"
    Public Const NC_TranText_LotEntry As String = "Lot-Serial No Entry"
    Public Const NC_TranText_DisComponent As String = "Disassembly Component"
    Public Const NC_TranText_WOInvoice As String = "Work Order Invoice"
    Public Const NC_TranText_RMA As String = "RMA"
    Public Const NC_TranText_MRO As String = "MRO"
    Public Const NC_TranText_MRS As String = "MRS"
    Public Const NC_TranText_ValAdjustment As String = "Value Adjustment"
    Public Const NC_TranText_Customer As String = "Customer"
    Public Const NC_TranText_Item As String = "Item"
    Public Const NC_TranText_Location As String = "Location"
    Public Const NC_TranText_Vendor As String = "Vendor"

    Private Const QBTAG As String = "QBXML/QBXMLMsgsRs/"

    ''' <summary>
    ''' Each access level is a single bit (1, 2, 4, 8, 16, 32), so levels can be combined with Or
    ''' and tested with And. For example, View plus Edit is 3, and 3 And ACCESS_LEVEL_Create is 0.
    ''' </summary>
    Public Const ACCESS_LEVEL_View As Short = 1
    Public Const ACCESS_LEVEL_Edit As Short = 2
    Public Const ACCESS_LEVEL_Create As Short = 4
    Public Const ACCESS_LEVEL_Print As Short = 8
    Public Const ACCESS_LEVEL_Delete As Short = 16
    Public Const ACCESS_LEVEL_Approve As Short = 32

    ''' <summary>
    ''' "###00.00000" writes at least two integer digits and exactly five decimals, so 3.5 formats
    ''' as 03.50000 and 123.456789 as 123.45679.
    ''' </summary>
    Public Const QB_PRICE_FORMAT As String = "###00.00000"

    Public Const mAO_QBMSAPPID As String = "YOUR_QBMS_APP_ID"
    Public Const mQBMSLoginURL As String = "https://login.ptc.quickbooks.com/j/qbn/sdkapp/confirm?serviceid=1002&appid="
    Public Const mQBMSUpdateSessionURL As String = "https://login.ptc.quickbooks.com/j/qbn/sdkapp/connauth?serviceid=1002&appid="
    Public Const mQBMSGateway As String = "https://login.ptc.quickbooks.com/j/AppGateway"
    Public Const mQBMSPostGateway As String = "https://merchantaccount.ptc.quickbooks.com/j/AppGateway"
    Public Const mQBMSAppLogIn As String = "qbms-app.example"
    Public Const mQMMSSessionAuth As String = "https://login.ptc.quickbooks.com/j/qbn/sdkapp/sessionauth2?serviceid=1002&appid="

    ''' <summary>
    ''' Module fields are shared by every caller in the process. objAvItems and the flags below
    ''' therefore hold one value for all documents at once, not one per document.
    ''' </summary>
    Public objAvItems As AvailableItems

    ' FOR NUMBER FORMATTING
    Public bgDontCalc As Boolean
    Public DecimalDelim As String
    Public ThousandDelim As String
    Public mDontFireShipGreaterThanOrdered As Boolean
    ' Global convert constant
    Public NC_UOM_HR As Integer

    ' Note ID 1669
    Public bAddingLine As Boolean
    ''' <summary>
    ''' arrTimeUOM stays Nothing until LoadTimeUOM stores the DataTable of time units (UOMID,
    ''' UOMIsDateTime) here. TimeUOM reads it late-bound through .Rows and returns 0 for every unit
    ''' while it is Nothing.
    ''' </summary>
    Public arrTimeUOM As Object

    Public mIsQbCurrencyEnabled As Boolean
    Private decimalPrice As Integer = Int32.MinValue

    ''' <summary>
    ''' Queues a record through the sp_SyncQ_Add procedure. FixField quotes ListID and QBType and
    ''' turns empty text into NULL. With TxnID 5, NCID 12 and both optionals left out, the command
    ''' is exec sp_SyncQ_Add 5,12,NULL,NULL. The function either returns True or throws; it has no
    ''' path that returns False.
    ''' </summary>
    Public Function SyncQ_Add(ByVal TxnID As Long, ByVal NCID As Long, Optional ByVal ListID As String = "", Optional ByVal QBType As String = "", Optional Conn As SqlClient.SqlConnection = Nothing, Optional Tran As SqlClient.SqlTransaction = Nothing) As Boolean

        Dim sh As SQLHelper

        If Conn Is Nothing Then
            sh = New SQLHelper(True)
        Else
            sh = New SQLHelper(False)
        End If

        Try
            Dim strSQL As String = "exec sp_SyncQ_Add " & TxnID & "," & NCID & "," & FixField(ListID) & "," & FixField(QBType)
            sh.ExecNonQuery(strSQL, Conn, Tran)

            Return True
        Catch ex As Exception
            Throw
        Finally
            ' The connection is closed only when no transaction was passed. A caller that runs
            ' this inside its own transaction, as DeleteNCEntity does, keeps the connection open
            ' for further work and for its own commit or rollback.
            If IsNothing(Tran) Then sh.CloseConnection()
        End Try
    End Function

    ''' <summary>
    ''' Caps each fill line at the stock left for its item. colItems must hold a CheckQuantities
    ''' entry keyed by every line's ItemID, since Collection.Item raises an error for a missing key.
    ''' Lines are taken in order and share one pool per item. With 10 available and lines of 6 and
    ''' 7, the first keeps 6 (pool 4) and the second is cut to 4 (pool 0). A third line for that
    ''' item then finds nothing available, and its 1-based position is recorded in Qartm.
    ''' </summary>
    Private Sub RemoveCannotShip(ByRef FItems As FillLineItems, ByRef colItems As Collection)
        Dim Qartm As New Collection

        Dim CF As NCDataTypes.CheckQuantities

        Dim dif As Double
        Dim x As String
        Dim f As FillLineItem = Nothing
        Dim kk As Integer = 1

        For Each f In FItems
            x = f.ItemID

            CF = colItems.Item(x)
            If CF.QtyAvail > 0 Then
                dif = CF.QtyAvail - f.Quantity
                If dif < 0 Then f.Quantity = CF.QtyAvail
                CF.QtyAvail = CF.QtyAvail - f.Quantity
            Else
                Qartm.Add(kk)
            End If
            kk += 1
            ' Removing and re-adding under the same key writes the changed CF back into the
            ' collection, so the next line with this ItemID reads the reduced QtyAvail.
            colItems.Remove(x)
            colItems.Add(CF, x)
        Next

        ' Lines are deleted in a second pass, after the For Each has finished, so FItems is not
        ' changed while it is being enumerated.
        Dim It As Integer
        For It = 1 To Qartm.Count
            kk = Qartm.Item(It)
            FItems.DeleteLine(It)
        Next

    End Sub

    ''' <summary>
    ''' Gives the sign for quantities of a transaction type. It is +1 for adjustment, bill, work
    ''' order, transfer, customer return and disassembly component, and -1 for every other type.
    ''' </summary>
    Public Function GetLotFactor(ByRef TranType As NCDataTypes.NC_TranType) As Short

        Select Case TranType
            Case NCDataTypes.NC_TranType.NC_TranType_Adjustment, NCDataTypes.NC_TranType.NC_TranType_Bill, NCDataTypes.NC_TranType.NC_TranType_WO, NCDataTypes.NC_TranType.NC_TranType_Transfer, NCDataTypes.NC_TranType.NC_TranType_CustReturn, NCDataTypes.NC_TranType.NC_TranType_DisComponent
                Return 1
            Case Else
                Return -1
        End Select

    End Function

    ' No Ship Dates tab if Order does not have ship dates.
    Public Function GetItemShipDatesSummary(ByRef Order As Object, ByVal Ticket As String, ByRef CoPrefs As CompanyPreference, ByRef CustFlds As CustomFields) As PriteNex.ItemShipDates

        ' Collects one entry per distinct ship date that still has quantity to ship, looking only
        ' at lines that are not cleared. A date whose QtyOrdered is not above QtyShipped is
        ' skipped. Each new date is added with quantity 1 and flagged IsTempShipDate. Order is
        ' late-bound and only needs a LineItems collection of OrderLineitem. Parent is set to each
        ' uncleared line in turn, so after the loop it refers to the last one.
        Dim idSrc As New ItemShipDate(Ticket, CoPrefs, CustFlds)
        Dim idSum As New ItemShipDates(Ticket, CoPrefs, CustFlds)
        Dim idSumLn As ItemShipDate

        For Each l As OrderLineitem In Order.LineItems
            If Not l.IsCleared Then
                idSum.Parent = l
                For Each idSrc In l.ShipDates
                    If idSrc.QtyOrdered > idSrc.QtyShipped Then
                        If Not idSum.Exists(idSrc.ShipDate) Then
                            idSumLn = idSum.Add(idSrc.ShipDate, 1)
                            idSumLn.IsTempShipDate = True
                        End If
                    End If
                Next idSrc
            End If
        Next l

        Return idSum
    End Function

    ''' <summary>
    ''' Unlike the ship-date summary, this also walks cleared lines. It gathers every distinct
    ''' ship-to address under any ship date, each added once with quantity 0. Exists keeps an
    ''' address that appears on several lines from being added twice.
    ''' </summary>
    Public Function GetItemShipTosSummary(ByRef Order As Object, ByVal Ticket As String, ByRef CoPrefs As CompanyPreference, ByRef CustFlds As CustomFields) As PriteNex.ItemShipTos
        Dim idSrc As New ItemShipDate(Ticket, CoPrefs, CustFlds)
        Dim idSumLn As ItemShipTo
        Dim isSum As New ItemShipTos

        For Each l As OrderLineitem In Order.LineItems
            For Each idSrc In l.ShipDates
                For Each idSumLn In idSrc.ShipToAddr
                    If Not isSum.Exists(idSumLn.ShipToAddr) Then isSum.Add(idSumLn.ShipToAddr, 0.0#)
                Next idSumLn
            Next idSrc
        Next l
        Return isSum
    End Function
    ''' <summary>
    ''' True as soon as one line has more than one ship date. A single date per line, or no lines at
    ''' all, leaves the function at its default False.
    ''' </summary>
    Public Function GetHasOrderShipDates(ByRef Order As Object) As Boolean
        For Each l As OrderLineitem In Order.LineItems
            If l.ShipDates.Count > 1 Then Return True
        Next l
    End Function
    ''' <summary>
    ''' True as soon as one ship date on any line carries more than one ship-to address; otherwise
    ''' the function ends with its default False.
    ''' </summary>
    Public Function GetHasOrderShipTos(ByRef Order As Object, ByVal Ticket As String, ByRef CoPrefs As CompanyPreference, ByRef CustFlds As CustomFields) As Boolean
        Dim idSrc As New ItemShipDate(Ticket, CoPrefs, CustFlds)

        For Each l As OrderLineitem In Order.LineItems
            For Each idSrc In l.ShipDates
                If idSrc.ShipToAddr.Count > 1 Then Return True
            Next idSrc
        Next l
    End Function
    ''' <summary>
    ''' Runs strTag as an XPath query relative to nd and returns the inner text of the first match.
    ''' When nothing matches it returns strIsNothing unchanged, so FixNode("Name", nd, "") gives ""
    ''' for a missing element and the element's text otherwise.
    ''' </summary>
    Public Function FixNode(ByRef strTag As String, ByRef nd As XmlNode, ByRef strIsNothing As Object) As Object
        Dim node As XmlNode
        node = nd.SelectSingleNode(strTag)
        If Not node Is Nothing Then
            Return node.InnerText
        Else
            Return strIsNothing
        End If
    End Function

    ''' <summary>
    ''' Turns an XML date-time of the form YYYY-MM-DDThh:mm:ss+hh:mm into a Date. The T becomes a
    ''' space and only the first 19 characters are kept. Any offset is dropped, not applied, so the
    ''' time is taken as written. A date-only value of 10 characters passes through Left whole.
    ''' </summary>
    Public Function XMLDateToDate(ByRef szDate As String) As Date
        Dim ss As String
        'fix Date
        ss = Replace(szDate, "T", " ")
        'crop off time zone brackets
        ss = Left(ss, 19)
        XMLDateToDate = CDate(ss)
    End Function

    ''' <summary>
    ''' True as soon as any bin of any line holds at least one lot. With no lines or no lots, the
    ''' default False is returned.
    ''' </summary>
    Public Function GetHasLots(ByRef f As FillLineItems) As Boolean

        Dim i As FillLineItem
        Dim x As FillBin

        For Each i In f
            For Each x In i.FillBins
                If x.Lots.Count > 0 Then Return True
            Next
        Next
    End Function

    ''' <summary>
    ''' Builds a comma-separated list of ItemIDs by prefixing each with a comma and then cutting the
    ''' first character. Items 4, 7 and 4 give "4,7,4": duplicates are kept and the order follows
    ''' the collection. With DoDeleted, the IDs of DeletedItems follow the live ones. No items gives
    ''' "", since the Mid on the last line is skipped.
    ''' </summary>
    Public Function GetItemString(ByRef f As FillLineItems, Optional ByVal DoDeleted As Boolean = False) As String

        Dim i As FillLineItem

        GetItemString = ""

        For Each i In f
            GetItemString = GetItemString & "," & i.ItemID
        Next

        If DoDeleted Then
            ' NOTES: Set Dim of DI as FillLineItem.  This sets DI = f, then it looks for the class for f
            '           on calls it (not understanding that it is the default and really trying to
            '           instantiate the class).  So it creates a new instance of FillLineItems &
            '           everything works, just looks like crap when debugging.
            Dim DI As FillLineItem

            For Each DI In f.DeletedItems
                GetItemString &= "," & DI.ItemID
            Next
        End If

        If Not GetItemString.Trim = "" Then GetItemString = Mid(GetItemString, 2)

    End Function

    ''' <summary>
    ''' Lists every serialized line with a non-zero quantity that has a bin without any lot. A line
    ''' is named once per such bin, so a line with two empty bins appears twice. When the list is
    ''' not empty, RaiseError is called with number 538 and the names; otherwise the function
    ''' returns True.
    ''' </summary>
    Public Function CheckHasLots(ByRef f As FillLineItems) As Boolean

        Dim fbinx As FillBin
        Dim fline As FillLineItem
        Dim sMsg As String = ""

        For Each fline In f
            If fline.IsSerialized Then
                For Each fbinx In fline.FillBins
                    If fbinx.Lots.Count < 1 And fline.Quantity <> 0 Then sMsg = sMsg & fline.NameNumber & vbNewLine
                Next
            End If
        Next
        If sMsg <> "" Then RaiseError(538, "modShared:CheckHasLots", "The following items do not have Lot/Serial #:" & vbNewLine & sMsg) Else Return True

    End Function

#Region " ENCRYPTION CODE "
    ''' <summary>
    ''' Encrypts text into an uppercase hex string. The key is the first 16 bytes of the SHA-256
    ''' hash of the password, a 128-bit Rijndael key; the IV is the 16-byte array from ReDim, the
    ''' mode is ECB and the padding ISO10126. DecryptString repeats exactly these settings, so any
    ''' change here must be made there too or stored values will no longer decrypt. ISO10126 fills
    ''' the padding with random bytes, so the same text can give different hex on each call, and
    ''' stored values can't be compared in encrypted form.
    ''' </summary>
    Public Function EncryptString(ToEncrypt As String) As String
        Dim RMCrypto As New System.Security.Cryptography.RijndaelManaged
        Dim SHA256 As New System.Security.Cryptography.SHA256Managed
        Dim strToReturn As String
        Dim strPassword As String = "YOUR_ENCRYPTION_PASSWORD"
        Dim byteKey() As Byte
        Dim byteIV() As Byte
        Dim ms As System.IO.MemoryStream
        Dim cs As System.Security.Cryptography.CryptoStream
        Dim sw As System.IO.StreamWriter

        ' You can specify CBC (default), CFB, CTS, ECB, or OFB.  ANSIX923, ISO10126, None, PKCS7 (default), Zeros
        RMCrypto.Padding = Security.Cryptography.PaddingMode.ISO10126
        RMCrypto.Mode = Security.Cryptography.CipherMode.ECB


        ' Empty input returns "" before any key work. DecryptString also returns String.Empty for
        ' "", because HexToBinary yields Nothing for it.
        If ToEncrypt = "" Then Return ""

        ' Get Byte Array from Password String
        SHA256.ComputeHash(System.Text.Encoding.Default.GetBytes(strPassword))
        ReDim byteKey(15)
        ' Truncate SHA256 Hash Byte Array to 128 bits
        Array.Copy(SHA256.Hash, 0, byteKey, 0, 16)
        RMCrypto.Key = byteKey

        ' Create blank (NULLs) Byte Array for IV (Initialization Vector)
        ReDim byteIV(15)
        RMCrypto.IV = byteIV

        ' Create Encryptor from this instance
        Dim desEncrypter As System.Security.Cryptography.ICryptoTransform = RMCrypto.CreateEncryptor
        ' Create the spot to write the encrypted data
        ms = New System.IO.MemoryStream
        ' Create the crypto stream  
        cs = New System.Security.Cryptography.CryptoStream(ms, desEncrypter, Security.Cryptography.CryptoStreamMode.Write)
        ' Create the writer for data
        sw = New System.IO.StreamWriter(cs)

        ' Write all data to the stream.
        sw.Write(ToEncrypt)
        ' Closing the writer flushes it and closes the crypto stream, which writes the final
        ' padded block; ms.ToArray must come after this or the last block is missing. The text is
        ' written as UTF-8 but read back as ASCII by DecryptString, so only ASCII text comes back
        ' unchanged.
        sw.Close()

        ' Retrieve the MemoryStream bytes, and send through to obtain a Hex string of the bytes
        strToReturn = BinaryToHex(ms.ToArray())

        ' Close the i/o Streams
        cs.Close()
        ms.Close()

        On Error GoTo 0
        ' Return the Hex string as this is what will be stored in the DB
        Return strToReturn

    End Function

    ' Convert our DB Stored Hex values to a Byte Array
    Public Function DecryptString(ToDecrypt As String) As String
        ' HexToBinary gives Nothing for an empty string, which skips the whole block and returns
        ' String.Empty. Hex not produced by EncryptString with the same key and settings makes the
        ' crypto stream throw while reading, and nothing here catches it.
        Dim byteHexStores() As Byte = HexToBinary(ToDecrypt)
        Dim strReturned As String = String.Empty
        Dim RMCrypto As New System.Security.Cryptography.RijndaelManaged
        Dim SHA256 As New System.Security.Cryptography.SHA256Managed
        Dim strPassword As String = "YOUR_ENCRYPTION_PASSWORD"
        Dim byteKey() As Byte
        Dim byteIV() As Byte
        Dim encTextBytes() As Byte
        Dim ms As System.IO.MemoryStream
        Dim cs As System.Security.Cryptography.CryptoStream

        If byteHexStores IsNot Nothing Then

            ' You can specify ANSIX923, ISO10126, None, PKCS7 (default), Zeros
            RMCrypto.Padding = Security.Cryptography.PaddingMode.ISO10126
            RMCrypto.Mode = Security.Cryptography.CipherMode.ECB

            ' Get Byte Array from Password String
            SHA256.ComputeHash(System.Text.Encoding.Default.GetBytes(strPassword))
            ReDim byteKey(15)
            ' Truncate SHA256 Hash Byte Array to 128 bits
            Array.Copy(SHA256.Hash, 0, byteKey, 0, 16)
            RMCrypto.Key = byteKey

            ' Create blank (NULLs) Byte Array for IV (Initialization Vector)
            ReDim byteIV(15)
            RMCrypto.IV = byteIV

            ' Decrypt the data
            encTextBytes = byteHexStores

            ' Create Decryptor from this instance
            Dim desDecrypter As System.Security.Cryptography.ICryptoTransform = RMCrypto.CreateDecryptor
            ' Create the string to hold the decrypted output
            strReturned = String.Empty
            ' Create the spot to write the decrypted data to
            ms = New System.IO.MemoryStream(encTextBytes)
            ' The Using blocks dispose the memory and crypto streams even when reading throws.
            Using ms
                ' Create the crypto stream   
                cs = New System.Security.Cryptography.CryptoStream(ms, desDecrypter, Security.Cryptography.CryptoStreamMode.Read)
                Using cs
                    ' Read contents of crypto stream to its end and return the string
                    strReturned = New System.IO.StreamReader(cs, System.Text.ASCIIEncoding.ASCII).ReadToEnd()
                End Using
            End Using

        End If

        ' This return value is to the screen
        Return strReturned
    End Function

    ''' <summary>
    ''' Converts a byte array to hex, two uppercase digits per byte with a leading zero where
    ''' needed, so {10, 255} gives "0AFF". The VarType test returns "" for anything that is not an
    ''' array. Length and indexing are late-bound.
    ''' </summary>
    Public Function BinaryToHex(ByRef vaBinaryValue As Object) As String
        Dim strReturn As String
        Dim iLoop As Integer

        strReturn = ""

        ' // Ensure that we were passed a binary value.
        If (VarType(vaBinaryValue) And vbArray) = vbArray Then
            ' // Convert each byte to hex.
            For iLoop = 0 To vaBinaryValue.length() - 1
                strReturn = strReturn & Right("0" & Hex(CInt(vaBinaryValue(iLoop))), 2)
            Next
        End If

        ' // return the hex formatted string.
        Return strReturn
    End Function

    ''' <summary>
    ''' Parses hex two characters at a time into a byte array that grows by one element each step.
    ''' "0AFF" gives {10, 255}: iLoop 0 writes index 0 and iLoop 2 writes index 1. With an odd
    ''' length the last single digit is parsed alone, so "0AF" gives {10, 15}. An empty string
    ''' returns Nothing.
    ''' </summary>
    Public Function HexToBinary(ByRef sHexValue As String) As Byte()
        Dim iLoop As Integer
        Dim byReturn() As Byte = Nothing

        ' // Convert each //ByteLow/High// pair to a binary value.
        iLoop = 0
        Do While iLoop < Len(sHexValue)
            ' iLoop is always even here, so iLoop / 2 is an exact Double that converts to the
            ' intended index.
            ReDim Preserve byReturn(iLoop / 2)
            byReturn(iLoop / 2) = Val("&H" & Mid(sHexValue, iLoop + 1, 2))
            iLoop = iLoop + 2 ' // get the next two hex pairs.
        Loop

        ' // return the binary value.
        Return byReturn
    End Function

#End Region

    ''' <summary>
    ''' Converts a stored amount to the one shown. It multiplies by ConvRate, then divides by FX
    ''' unless FX is -1 (not given), 0 or 1. A unit amount of 10 with ConvRate 12 becomes 120, and
    ''' with FX 1.25 it becomes 96. GetSaveAmount undoes this: 96 / 12 = 8, and 8 times 1.25 = 10.
    ''' </summary>
    Public Function GetDisplayAmount(ByRef ConvRate As Double, ByRef Amount As Double, Optional ByRef FX As Double = -1, Optional convrate2 As Double = 1) As Double
        Dim r As Double
        If convrate2 <> 1 Then
        End If
        r = Amount * ConvRate
        If FX <> -1 Then r = GetDisplayFX(r, FX)
        Return r
    End Function

    ''' <summary>
    ''' Converts a stored quantity to display units. When convrate2 is not 1, Qty is first set to
    ''' Qty * 100 / convrate2; the result is then divided by ConvRate. 24 base units with ConvRate
    ''' 12 show as 2; with convrate2 50 they become 48 and then 4. GetSaveQty reverses both steps: 4
    ''' * 0.01 * 50 = 2, and 2 times 12 = 24. ConvRate 1 returns Qty without dividing.
    ''' </summary>
    Public Function GetDisplayQty(ByRef ConvRate As Double, ByRef Qty As Double, Optional convrate2 As Double = 1) As Double
        ' Adjust convert rate 2 before adjusting by convert rate.
        '
        If convrate2 <> 1 Then Qty = Qty * 100 / convrate2
        If ConvRate = 1 Then Return Qty Else Return Qty / ConvRate
    End Function

    Public Function GetSaveAmount(ByRef ConvRate As Double, ByRef Amount As Double, Optional ByRef FX As Double = -1, Optional convrate2 As Double = 1) As Double
        ' Adjust save amount to reverse the display process.
        '
        Dim r As Double

        r = Amount / ConvRate
        If FX <> -1 Then r = GetSaveFX(r, FX)
        GetSaveAmount = r
    End Function

    Public Function GetSaveQty(ByRef ConvRate As Double, ByRef Qty As Double, Optional convrate2 As Double = 1) As Double
        If convrate2 <> 1 Then Qty = Qty * 0.01 * convrate2
        Return Qty * ConvRate
    End Function

    ''' <summary>
    ''' A DBNull secondary unit falls back to the primary. Any other value goes through CInt, so a
    ''' non-numeric value throws here.
    ''' </summary>
    Public Function GetUOM(ByRef PrimaryUOM As Integer, ByRef SecondaryUOM As Object) As Integer
        If IsDBNull(SecondaryUOM) Then
            Return PrimaryUOM
        Else : Return CInt(SecondaryUOM)
        End If

    End Function

    ''' <summary>
    ''' Returns 1 when the rate is DBNull or 0, and the rate itself otherwise, so 0 gives 1 and 12
    ''' gives 12. A stored 0 therefore becomes 1 before callers such as GetDisplayQty and
    ''' GetSaveAmount divide by it.
    ''' </summary>
    Public Function GetConvRate(ByRef SecondaryRate As Object) As Double
        If IsDBNull(SecondaryRate) Then
            'Safty check code
            If IsDBNull(SecondaryRate) Or IsDBNull(SecondaryRate) Then
                Return 1
            Else : Return CDbl(SecondaryRate)
            End If
        Else
            If IsDBNull(SecondaryRate) Or SecondaryRate = 0 Then
                Return 1
            Else : Return CDbl(SecondaryRate)
            End If
        End If
    End Function

    ''' <summary>
    ''' Counts the bins of a location and returns True only for more than one, so a location with a
    ''' single bin counts as having none. Any exception is swallowed, and the result is then False.
    ''' </summary>
    Public Function LocHasBins(ByRef LocID As Integer) As Boolean
        Dim ds As Data.DataSet
        Dim sh As New SQLHelper

        Try
            ds = sh.GetDataSet("select count (*) from tblBin where LocID = " & LocID)
            If ds.Tables(0).Rows.Count > 0 Then
                LocHasBins = ds.Tables(0).Rows(0).Item(0) > 1
            End If
        Catch ex As Exception
        Finally
            ds = Nothing
            sh.CloseConnection()
        End Try

    End Function

    ''' <summary>
    ''' Reads the location's default bin (the row with isdefault = 1) together with the location's
    ''' total bin count. The query names that count HasLots, and it is read by position 2. HasBins
    ''' follows the same more-than-one rule as LocHasBins. When the location has no default bin, no
    ''' row comes back and the three ByRef outputs keep what the caller passed in.
    ''' </summary>
    Public Function GetLocInfo(ByVal LocID As Integer, ByRef HasBins As Boolean, ByRef DefaultBin As Integer, Optional ByRef DefaultBinName As String = "") As Boolean

        Dim ds As Data.DataSet
        Dim sh As New SQLHelper

        Dim strSQL As String

        With sh
            Try
                strSQL = " select Binid , BinName, ( select count (*) " & _
                      " from tblBin where LocID=" & LocID & ") as HasLots" & _
                      " from tblbin where locid=" & LocID & " and isdefault = 1"
                ds = .GetDataSet(strSQL)
                If ds.Tables.Count > 0 And ds.Tables(0).Rows.Count > 0 Then
                    HasBins = ds.Tables(0).Rows(0).Item(2) > 1
                    DefaultBin = ds.Tables(0).Rows(0).Item(0)
                    DefaultBinName = ds.Tables(0).Rows(0).Item(1)
                End If
            Catch ex As Exception
                Throw
            Finally
                .CloseConnection()
                ds = Nothing
            End Try
        End With

    End Function
    '   ---------------------------------------------------------------------------------------------
    '   Added parameter to accept a transaction object, to make it compatible with transaction
    '   class.
    '   ---------------------------------------------------------------------------------------------
    Public Function GetBinLocation(ByVal BinID As Integer, Optional ByRef Conn As SqlClient.SqlConnection = Nothing, Optional ByRef Tran As SqlClient.SqlTransaction = Nothing) As Integer

        Dim ds As Data.DataSet
        Dim sh As New SQLHelper
        Dim strSQL As String
        strSQL = " SELECT LocID FROM tblBin WHERE BinID = " & BinID
        Try
            ds = sh.GetDataSet(strSQL, Conn, Tran)
            If ds.Tables(0).Rows.Count > 0 Then
                Return ds.Tables(0).Rows(0).Item("LocID")
            End If
        Catch ex As Exception
            Throw
        Finally
            sh.CloseConnection()
        End Try

    End Function
    ''' <summary>
    ''' True for adjustment, transfer, disassembly and work order; every other type gives False.
    ''' </summary>
    Public Function FillLineTranTypeException(ByRef TranType As NCDataTypes.NC_TranType) As Boolean
        FillLineTranTypeException = TranType = NCDataTypes.NC_TranType.NC_TranType_Adjustment Or TranType = NCDataTypes.NC_TranType.NC_TranType_Transfer Or TranType = NCDataTypes.NC_TranType.NC_TranType_Disassembly Or TranType = NCDataTypes.NC_TranType.NC_TranType_WO
    End Function

    ''' <summary>
    ''' Asks sp_GetDefaultBin for the item's default bin at the location. With no rows the result is
    ''' 0; otherwise it is the first column of the first row.
    ''' </summary>
    Public Function GetDefaultBin(ByRef ItemID As Integer, ByRef LocID As Integer) As Integer

        Dim sh As New SQLHelper
        Dim ds As Data.DataSet = Nothing
        ds = sh.GetDataSet("sp_GetDefaultBin " & ItemID & "," & LocID)
        If ds.Tables(0).Rows.Count > 0 Then
            GetDefaultBin = ds.Tables(0).Rows(0).Item(0)
        End If
        sh.CloseConnection()

    End Function

    ''' <summary>
    ''' Renders a value as SQL literal text for concatenation into statements. vType picks the rules
    ''' and defaults to string.
    ''' </summary>
    Public Function FixField(ByRef vValue As Object, Optional ByRef vType As NCDataTypes.NCFieldType = NCDataTypes.NCFieldType.ncString) As Object
        ' ---------------------------------------------------------------------------------------------
        ' 2005/10/28 : Improved boolean checking code
        ' ---------------------------------------------------------------------------------------------
        'LOG: 2005/11/02 : Bug# 5337 : Modified GetDate function to handle dates before 1900
        Dim iYear As Short = 0 ' Keeps the year temporarily.

        FixField = ""
        Select Case vType
            Case NCDataTypes.NCFieldType.ncDate ' Date
                ' A value that is neither DBNull nor a date is tested against "". Empty text
                ' becomes NULL, while any other non-date text goes on to CDate in the next test
                ' and throws there.
                If (Not IsDBNull(vValue) And Not IsDate(vValue)) AndAlso vValue = "" Then
                    FixField = "NULL"
                ElseIf IsDBNull(vValue) OrElse CDate(vValue) = Nothing Then
                    FixField = "NULL"
                Else
                    iYear = Year(vValue)
                    ' The year is clamped into 1900 to 2077 while month and day are kept, so year
                    ' 1850 is written as 1900 and year 2100 as 2077. The literal is written
                    ' month/day/year without leading zeros.
                    If iYear >= 2078 Then
                        iYear = 2077
                    ElseIf iYear <= 1899 Then ' SQL doesnt like the year 1899
                        iYear = 1900
                    End If

                    FixField = "'" & Month(vValue) & "/" & Day(vValue) & "/" & iYear & "'"
                End If

            Case NCDataTypes.NCFieldType.ncString, NCDataTypes.NCFieldType.ncSelect ' String
                ' Both null forms and empty text become NULL, so an empty string is never stored
                ' as ''. Other text is wrapped in single quotes with each quote doubled, so it's
                ' becomes 'it''s'.
                If IsDBNull(vValue) Or IsNothing(vValue) Then
                    FixField = "NULL"
                ElseIf vValue = "" Then
                    FixField = "NULL"
                Else
                    FixField = "'" & Replace(vValue, "'", "''") & "'"
                End If

            Case NCDataTypes.NCFieldType.ncDatetime ' DT_TM
                ' Same null and year rules as ncDate. The time comes from the hour, minute and
                ' second through TimeSerial, which VB's string conversion renders as a time only;
                ' fractions of a second are dropped.
                If IsDBNull(vValue) OrElse CDate(vValue) = Nothing Then
                    FixField = "NULL"
                Else
                    'LOG: 2005/11/02 : Bug# 5337
                    iYear = Year(vValue)
                    If iYear >= 2078 Then
                        iYear = 2077
                    ElseIf iYear <= 1899 Then ' SQL doesnt like the year 1899
                        iYear = 1900
                    End If

                    FixField = "'" & Month(vValue) & "/" & Day(vValue) & "/" & iYear & _
                                    " " & TimeSerial(Hour(vValue), Minute(vValue), Second(vValue)) & "'"
                End If

            Case NCDataTypes.NCFieldType.ncYesNo
                ' Yes/no values are always a bare 0 or 1, never NULL. DBNull, Nothing and blank
                ' text give 0; otherwise the value's own truth decides. A value that can't be read
                ' as Boolean, such as "abc", throws inside the Try and gives 0. "True" and 5 both
                ' give 1.
                If IsDBNull(vValue) Or IsNothing(vValue) Then
                    FixField = "0"
                ElseIf vValue.ToString.Trim = String.Empty Then
                    FixField = "0"
                Else
                    Try
                        If vValue Then
                            FixField = "1"
                        Else
                            FixField = "0"
                        End If
                    Catch ex As System.Exception
                        FixField = "0"
                    End Try
                End If

            Case Else
                ' Other types pass through unquoted. Null or empty text gives NULL; anything else
                ' is returned as the original object rather than a String, and it is written into
                ' the statement by the caller's string conversion.
                If IsDBNull(vValue) Or IsNothing(vValue) Then
                    FixField = "NULL"
                ElseIf vValue.ToString = "" Then
                    FixField = "NULL"
                Else
                    FixField = vValue
                End If
        End Select
    End Function

    ''' <summary>
    ''' True for quote, shipping, sales order, customer return and RMA. GetStyleMatrixPriceCost uses
    ''' this to decide whether it sets the price or the cost.
    ''' </summary>
    Public Function IsCustomerTranType(ByRef TT As NCDataTypes.NC_TranType) As Boolean
        If TT = NCDataTypes.NC_TranType.NC_TranType_Quote Or TT = NCDataTypes.NC_TranType.NC_TranType_Shipping Or TT = NCDataTypes.NC_TranType.NC_TranType_SalesOrder Or TT = NCDataTypes.NC_TranType.NC_TranType_CustReturn Or TT = NCDataTypes.NC_TranType.NC_TranType_RMA Then IsCustomerTranType = True
    End Function

    ''' <summary>
    ''' True for bill, purchase order, RFP and vendor return (CreditMemo); every other type gives
    ''' False.
    ''' </summary>
    Public Function IsVendorTranType(ByRef TT As NCDataTypes.NC_TranType) As Boolean
        If TT = NCDataTypes.NC_TranType.NC_TranType_Bill Or TT = NCDataTypes.NC_TranType.NC_TranType_PO Or TT = NCDataTypes.NC_TranType.NC_TranType_RFP Or TT = NCDataTypes.NC_TranType.NC_TranType_CreditMemo Then Return True
    End Function

    ''' <summary>
    ''' True only when the location table holds more than one row.
    ''' </summary>
    Public Function HasMultipleLocations() As Boolean

        Dim sh As New SQLHelper
        Dim ds As Data.DataSet = sh.GetDataSet("select count(*) from tblLocations")

        If ds.Tables.Count > 0 Then
            If ds.Tables(0).Rows.Count > 0 Then
                HasMultipleLocations = (ds.Tables(0).Rows(0).Item(0) > 1)
            End If
        End If

        ds = Nothing
        sh.CloseConnection()
    End Function

    ' Check if object is Available (Is Create SN = True when transfering)
    Public Function IsCheckAvailableTranType(ByRef Qty As Double, ByVal objShare As Object, Optional ByRef IsComponent As Boolean = False) As Boolean

        ' Decides whether a line must be checked against stock. Disassembly, work order, shipping
        ' and vendor return are checked, except a work order line with IsComponent False and a
        ' disassembly component. A transfer is checked only when ToActive is False. An adjustment
        ' is checked only for a negative Qty; 0 or more falls out of the Select to the default
        ' False. Any other type is checked. LineFactor returns -1 exactly where the first two
        ' groups here return True, but its flag defaults to True while this one defaults to False,
        ' so pass the flag explicitly when using both.
        Dim t As NCDataTypes.NC_TranType

        t = objShare.TranType

        ' Check Avail applies.
        Select Case t
            Case NCDataTypes.NC_TranType.NC_TranType_Disassembly, NCDataTypes.NC_TranType.NC_TranType_WO, NCDataTypes.NC_TranType.NC_TranType_Shipping, NCDataTypes.NC_TranType.NC_TranType_CreditMemo
                If (t = NCDataTypes.NC_TranType.NC_TranType_WO And IsComponent = False) Or (t = NCDataTypes.NC_TranType.NC_TranType_Disassembly And IsComponent = True) Then
                    Return False
                Else : Return True
                End If
            Case NCDataTypes.NC_TranType.NC_TranType_Transfer
                If objShare.ToActive Then
                    Return False
                Else : Return True
                End If
            Case NCDataTypes.NC_TranType.NC_TranType_Adjustment
                If Qty < 0 Then
                    Return True
                Else

                End If
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' True only for inventory parts and BOMs.
    ''' </summary>
    Public Function IsItemCounted(ByRef it As NCDataTypes.NC_ItemType) As Boolean
        If it = NCDataTypes.NC_ItemType.NC_ItemType_InventoryPart Or it = NCDataTypes.NC_ItemType.NC_ItemType_BOM Then Return True
    End Function

    ''' <summary>
    ''' True only for adjustments and transfers.
    ''' </summary>
    Public Function IsAvailableException(ByRef TT As NCDataTypes.NC_TranType) As Boolean
        If TT = NCDataTypes.NC_TranType.NC_TranType_Adjustment Or TT = NCDataTypes.NC_TranType.NC_TranType_Transfer Then Return True
    End Function

    ''' <summary>
    ''' For a component line, the answer comes from the Status two Parent levels up: the line is
    ''' read-only once that status is past NC_Status_InProduction. Any other line, or no line, uses
    ''' ReadOnly_Renamed of the late-bound objShare. The result is an Object because no return type
    ''' is declared.
    ''' </summary>
    Public Function FillLineIsReadOnly(ByVal objShare As Object, Optional ByRef fi As FillLineItem = Nothing)

        ' No changing stuff that is in the warehouse.
        ' Status 3 Is Lot included and line is top parent
        If fi IsNot Nothing AndAlso fi.IsComp(fi.ParentType) Then
            Return (fi.Parent.Parent.Status > NCDataTypes.NC_Status.NC_Status_InProduction)
        Else : Return objShare.ReadOnly_Renamed
        End If

    End Function

    ' NOTES: When you change this, LOAD DEP IS used in more than one place and the calling function must
    '           be updated to pass these new guys.  Also make sure IsLocked is accurate but isn't used by
    '           the DisplayDeps() routine in modDep.
    Public Function LoadDep(ByVal IsSource As Boolean, ByVal Index As Integer, ByVal SourceID As Integer,
                            ByVal SourceTT As NCDataTypes.NC_TranType, ByVal SourceDate As Date, ByVal SourceLineNo As Short,
                            ByVal ItemID As Integer, ByVal TargetID As Integer, ByVal TargetTT As NCDataTypes.NC_TranType,
                            ByVal TargetDate As Date, ByVal TargetLineNo As Short, ByVal Quantity As Double, ByVal IsLocked As Boolean,
                            Optional Required As Double = 0, Optional ByVal LoadPrevQty As Boolean = True,
                            Optional DepParent As Deps = Nothing) As Dep

        ' Builds a Dep describing the other document of a dependency. When IsSource is False the
        ' Source arguments fill it; when True, the Target ones do. With SourceID 101, TargetID 202
        ' and IsSource False, DocNo is 101. IIf evaluates both arms, which is harmless here since
        ' every arm is a plain value. PrevQuantity is set to Quantity only when LoadPrevQty is
        ' True; otherwise it keeps the Dep's default.
        Dim ret As New Dep

        With ret
            If Not DepParent Is Nothing Then .Parent = DepParent
            .DocNo = IIf(Not IsSource, SourceID, TargetID)
            .Index = Index
            .ItemID = ItemID
            .LineNo = IIf(Not IsSource, SourceLineNo, TargetLineNo)
            .Quantity = Quantity
            .ShipDate = IIf(Not IsSource, SourceDate, TargetDate)
            .TranType = IIf(Not IsSource, SourceTT, TargetTT)
            .IsLocked = IsLocked
            If LoadPrevQty Then .PrevQuantity = .Quantity
            .Required = Required
        End With

        Return ret

    End Function

    ''' <summary>
    ''' Saves the Dependency into the database.
    ''' </summary>
    ''' <param name="IsSource">Determines if the DepID or SourceID is being assigned currently.  True = SourceID, False = DepItemID</param>
    ''' <param name="Index">Determines the DepID of the Dependency</param>
    ''' <param name="DocID">Determines the SourceID if this is a DepItemID.  Determines the DepItemID only if the Dep is a source.</param>
    ''' <param name="TT">Determines the SourceTranType or the TargetTranType.</param>
    ''' <param name="dDate">Determines the SourceDate or the TargetDate.</param>
    ''' <param name="LineNo">Determines the SourceLineNo or TargetLineNo.</param>
    ''' <param name="D">The Dep to save</param>
    ''' <param name="ConvRate">The conversion rate</param>
    Public Function SaveDep(ByRef IsSource As Boolean, ByRef Index As Integer,
                            ByRef DocID As Integer, ByRef TT As NCDataTypes.NC_TranType,
                            ByRef dDate As Date, ByRef LineNo As Long, ByRef D As Dep,
                            ByRef ConvRate As Double, Optional ByRef Conn As Data.SqlClient.SqlConnection = Nothing,
                            Optional ByRef Tran As Data.SqlClient.SqlTransaction = Nothing) As Boolean
        ' Writes one dependency row in one of three ways. An existing row (D.Index not 0) is
        ' deleted when D.Quantity is 0 and updated otherwise; a new row is inserted only when
        ' D.Quantity is not 0. This document's DocID, TT, dDate and LineNo go to the source
        ' columns when IsSource is True and to the target columns when False, and the Dep's own
        ' fields fill the other side. Quantities are stored through GetSaveQty, so 2 with ConvRate
        ' 12 is saved as 24.
        Dim sh As SQLHelper
        Dim Result As Double
        Dim DS As Data.DataSet
        Dim i As Short
        Dim da As Data.SqlClient.SqlDataAdapter
        Dim dr As Data.DataRow
        Dim strSQL As String

        If Conn Is Nothing Then sh = New SQLHelper(True) Else sh = New SQLHelper(False)

        ' New ------------ Add

        If D.Index Then

            If D.Quantity = 0 Then
                strSQL = "delete from tblDependency where DepID = " & D.Index
            Else
                If IsSource Then


                    strSQL = " UPDATE tblDependency " & _
                             " Set SourceID = " & IIf(IsSource, DocID, D.DocNo) & _
                             " , SourceTranType = " & IIf(IsSource, TT, D.TranType) & _
                             " , SourceLineNo = " & IIf(IsSource, LineNo, D.LineNo) & _
                             " , SourceDate = " & FixField(IIf(IsSource, dDate, D.ShipDate), NCDataTypes.NCFieldType.ncDate) & _
                             " , DepItemID = " & D.ItemID & " , Quantity= " & _
                             GetSaveQty(ConvRate, D.Quantity) & _
                             " where DepID = " & D.Index


                Else

                    ' On the target side, the saved quantity is the smaller of Quantity and
                    ' Required. Quantity 8 with Required 5 stores 5 (times ConvRate); Quantity 3
                    ' stores 3.
                    If D.Quantity > D.Required Then Result = D.Required Else Result = D.Quantity
                    strSQL = " UPDATE tblDependency " & _
                             " Set   DepItemID = " & D.ItemID & " , TargetID = " & IIf(IsSource, D.DocNo, DocID) & _
                             " , TargetTranType = " & IIf(IsSource, D.TranType, TT) & " , TargetDate = " & FixField(IIf(IsSource, D.ShipDate, dDate), NCDataTypes.NCFieldType.ncDate) & _
                             " , TargetLineNo = " & IIf(IsSource, D.LineNo, LineNo) & _
                             " , Quantity= " & GetSaveQty(ConvRate, Result) & _
                             " where DepID = " & D.Index

                End If
            End If

            sh.ExecNonQuery(strSQL, Conn, Tran)
        Else

            If D.Quantity Then

                DS = New Data.DataSet
                ' The DepID=0 query is filled only to get tblDependency's columns into the table,
                ' so NewRow has every field. Update_Adapter then inserts the added row.
                da = sh.Execute_Command_Adapter("select * from tblDependency Where DepID=0", Conn, Tran)
                da.Fill(DS)

                If Not DS Is Nothing Then
                    dr = DS.Tables(0).NewRow
                    dr("SourceID") = IIf(IsSource, DocID, D.DocNo)
                    dr("SourceTranType") = IIf(IsSource, TT, D.TranType)
                    dr("SourceLineNo") = IIf(IsSource, LineNo, D.LineNo)
                    dr("SourceDate") = IIf(IsSource, dDate, D.ShipDate)
                    dr("DepItemID") = D.ItemID
                    dr("TargetID") = IIf(IsSource, D.DocNo, DocID)
                    dr("TargetTranType") = IIf(IsSource, D.TranType, TT)
                    dr("TargetDate") = IIf(IsSource, D.ShipDate, dDate)
                    dr("TargetLineNo") = IIf(IsSource, D.LineNo, LineNo)
                    dr("Quantity") = GetSaveQty(ConvRate, D.Quantity)
                    DS.Tables(0).Rows.Add(dr)

                    ' The new DepId is read back by TargetID, SourceID and DepItemID and stored in
                    ' D.Index. A later SaveDep of the same Dep then takes the update or delete
                    ' path instead of inserting again.
                    strSQL = " SELECT DepId FROM tbldependency WHERE TargetID = " & dr("TargetID") & " and SourceID = " & dr("SourceID") & " And DepItemID = " & dr("DepItemID")

                    sh.Update_Adapter(da, DS.Tables(0))
                    D.Index = sh.ExecScalar(strSQL, Conn, Tran)
                End If

            End If
        End If

        SaveDep = i
        DS = Nothing

        ' Only a helper created for this call closes its connection. With a caller's connection,
        ' the caller keeps it open for its transaction.
        If Conn Is Nothing Then sh.CloseConnection()

    End Function

    ''' <summary>
    ''' True only for inventory part, BOM, component, non-stock lotted, non-stock serialized and
    ''' rental; every other item type gives False.
    ''' </summary>
    Public Function IsLedgerQtyType(ByRef it As NCDataTypes.NC_ItemType) As Boolean
        Select Case it
            Case NCDataTypes.NC_ItemType.NC_ItemType_InventoryPart, NCDataTypes.NC_ItemType.NC_ItemType_BOM, NCDataTypes.NC_ItemType.NC_ItemType_Component, NCDataTypes.NC_ItemType.NC_ItemType_NonStockLotted, NCDataTypes.NC_ItemType.NC_ItemType_NonStockSerialized, NCDataTypes.NC_ItemType.NC_ItemType_Rental
                Return True
        End Select
    End Function

    ''' <summary>
    ''' FX 0 or 1 means no currency conversion; otherwise the amount is divided. 120 with FX 1.25
    ''' shows as 96, and GetSaveFX multiplies 96 back to 120.
    ''' </summary>
    Public Function GetDisplayFX(ByRef Amount As Double, ByRef FX As Double) As Double
        If FX = 1 Or FX = 0 Then
            Return Amount
        Else
            Return Amount / FX
        End If
    End Function

    Public Function GetSaveFX(ByRef Amount As Double, ByRef FX As Double) As Double
        If FX = 1 Or FX = 0 Then
            Return Amount
        Else
            Return Amount * FX
        End If
    End Function

    ' Determine Qty Available.  Return Is always in item's default selling units.
    Public Function TransformItemQuantity(ByRef SumBinLot As Double, ByRef Committed As Double, ByRef Allocated As Double, ByRef InTransit As Double,
                                          ByRef RMA As Double, ByRef WIP As Double, ByRef ncQtyType As NCDataTypes.NC_CheckQtyType, CoPref As CompanyPreference) As Double
        ' Combines the stock figures for the requested view. With SumBinLot 100, Committed 10,
        ' Allocated 5, InTransit 8 and RMA 2: Owned is 100 - 8 - 2 = 90, AvailableToShip is 100 +
        ' 10 + 5 - 2 = 113, AvailableToSell is 113 - 8 = 105, and any other type returns 100.
        ' Committed and Allocated are added as passed, so their sign comes from the caller. OnHand
        ' subtracts InTransit only when InTran_In_Avail is false and RMA only when RMA_In_Avail is
        ' false, so with both true it is 100.
        Select Case ncQtyType
            Case NCDataTypes.NC_CheckQtyType.NC_Owned
                Return SumBinLot - InTransit - RMA
            Case NCDataTypes.NC_CheckQtyType.NC_OnHand
                Return SumBinLot - IIf(Not CBool(CoPref("InTran_In_Avail", 1)), InTransit, 0) - IIf(Not CBool(CoPref("RMA_In_Avail", 1)), RMA, 0)
            Case NCDataTypes.NC_CheckQtyType.NC_AvailableToShip
                Return SumBinLot + Committed + Allocated - RMA
            Case NCDataTypes.NC_CheckQtyType.NC_AvailableToSell
                Return SumBinLot + Committed + Allocated - InTransit - RMA
            Case Else
                Return SumBinLot
        End Select
    End Function

    ''' <summary>
    ''' CloneErr copies the number, description and source of the current Err into an AOError, and
    ''' SetErr puts such a copy back into Err. Together they let an error be kept while other code
    ''' runs and then restored.
    ''' </summary>
    Public Function CloneErr() As NCDataTypes.AOError
        CloneErr.Number = Err.Number
        CloneErr.Description = Err.Description
        CloneErr.Source = Err.Source
    End Function

    Public Sub SetErr(ByRef e As NCDataTypes.AOError)
        Err.Number = e.Number
        Err.Description = e.Description
        Err.Source = e.Source
    End Sub

    ''' <summary>
    ''' Returns the nesting depth of a colon-separated full name. "A:B:C" splits into three parts
    ''' with UBound 2, and a name without a colon is level 0.
    ''' </summary>
    Public Function GetSubLevel(ByRef FullName As String) As Short
        If InStr(FullName, ":") > 0 Then
            Return UBound(Split(FullName, ":"))
        Else : Return 0
        End If
    End Function

    ''' <summary>
    ''' True only when the count is exactly 1; zero or several locations leave the default False.
    ''' </summary>
    Public Function HasOneLoc() As Boolean
        Dim sh As New SQLHelper
        Dim ds As Data.DataSet

        Try
            ds = sh.GetDataSet("SELECT COUNT(LocID) AS Expr1 From tblLocations ")
            If ds.Tables(0).Rows.Count > 0 Then

                If ds.Tables(0).Rows(0).Item(0) = 1 Then
                    Return True
                End If


            End If

        Catch ex As Exception
            Throw
        Finally
            sh.CloseConnection()
        End Try
    End Function

    ''' <summary>
    ''' Randomize reseeds from the time of day on each call. Rnd in [0, 1) is then scaled by 2 *
    ''' Factor + 1 and shifted by Factor, and CInt rounds the result. Factor 1000 gives a number
    ''' from 1000 to 3001, returned as text. The overload below does the same with Factor 1000 and
    ''' returns an Integer.
    ''' </summary>
    Public Function GenerateRandom(ByVal Factor As Integer) As String
        Dim rndNum As Integer
        Randomize(TimeOfDay.ToOADate)    ' Initialize the random-number generator.
        rndNum = CInt((Factor * 2 + 1) * Rnd() + Factor)

        Return rndNum.ToString
    End Function

    Public Function GenerateRandom() As Integer
        Dim rndNum As Integer
        Dim defaultFactor As Integer
        defaultFactor = 1000
        Randomize(TimeOfDay.ToOADate)
        rndNum = CInt((defaultFactor * 2 + 1) * Rnd() + defaultFactor)
        Return rndNum
    End Function

    ''' <summary>
    ''' Rewrites the FullName of every descendant of a row after its name changes. Children are
    ''' found as rows whose FullName equals the parent's stored FullName plus ':' plus their own
    ''' Name, so the parent's row must still hold the old FullName when this is called. Each child
    ''' is recursed into before the children are updated, because its own children are found through
    ''' its old FullName. Renaming A to X with rows A:B and A:B:C: C is matched through A:B and set
    ''' to X:B:C, then B is set to X:B.
    ''' </summary>
    Public Sub UpdateChildrenNames(ByRef TableName As String, ByRef ParentName As String, ByRef ParentID As Integer, Optional ByRef Conn As SqlClient.SqlConnection = Nothing, Optional ByRef Tran As SqlClient.SqlTransaction = Nothing)

        Dim sh As SQLHelper
        Dim ds As DataSet
        Dim str As String = ""
        Dim strSQL As String
        ' Doubling ] keeps the table name inside the brackets. The ID column is always NC plus the
        ' table name plus ID.
        Dim tbl As String = Replace(TableName, "]", "]]")
        If Conn Is Nothing Then sh = New SQLHelper(True) Else sh = New SQLHelper(False)

        strSQL = "SELECT [NC" & tbl & "ID], [Name] From [" & tbl & "] WHERE " & _
                 " FullName = (SELECT FullName From [" & tbl & "]  WHERE [NC" & tbl & "ID] = " & ParentID & ") + ':' + Name"
        ds = sh.GetDataSet(strSQL, Conn, Tran)
        If Not IsNothing(ds) And ds.Tables.Count > 0 Then
            For i As Integer = 0 To ds.Tables(0).Rows.Count - 1
                UpdateChildrenNames(TableName, ParentName & ":" & ds.Tables(0).Rows(i).Item("Name"), ds.Tables(0).Rows(i).Item("NC" & TableName & "ID"), Conn, Tran)
                If str = "" Then str = ds.Tables(0).Rows(i).Item("NC" & TableName & "ID") Else str &= "," & ds.Tables(0).Rows(i).Item("NC" & TableName & "ID")
            Next
            If str <> "" Then
                sh.ExecNonQuery("UPDATE [" & tbl & "] SET FullName=" & cDAL.FixString(ParentName, 0) & "+ ':' + Name WHERE [NC" & tbl & "ID] IN (" & str & " ) ", Conn, Tran)
                If Conn Is Nothing Then sh.CloseConnection()
            End If
        End If

        If Conn Is Nothing Then sh.CloseConnection()
    End Sub

    ''' <summary>
    ''' Compares the text up to and including the first period of ErrMsg with a fixed
    ''' cannot-be-found message built around ObjID. The match is exact and case-sensitive, and text
    ''' after that period is ignored. A message without a period gives False.
    ''' </summary>
    Public Function IsAleradyDeletedFromQB(ByRef ObjID As String, ByRef ErrMsg As String) As Boolean
        Dim i As Integer = InStr(ErrMsg, ".")

        If i <> 0 Then
            Dim tmp As String = Left(ErrMsg, i)
            Return ("Object " & Chr(34) & ObjID & Chr(34) & " specified in the request cannot be found.") = tmp
        End If
    End Function

    ''' <summary>
    ''' Caches the units of measure flagged as time units and finds NC_UOM_HR. Rows with
    ''' UOMIsDateTime not 0 are read in order of that value, and the table is kept in arrTimeUOM for
    ''' TimeUOM. NC_UOM_HR becomes the UOMID of the first row whose UOMIsDateTime is 60. With no
    ''' rows, both keep their earlier values. The helper is disposed in Finally even when the caller
    ''' passed it in, so a passed helper can't be used again afterwards.
    ''' </summary>
    Public Function LoadTimeUOM(Optional sqlHelper As ISQLHelper = Nothing) _
        As Boolean
        Dim ok As Boolean

        Dim sh As ISQLHelper = If(sqlHelper IsNot Nothing, sqlHelper, New SQLHelper())
        Try
            Dim ds As Data.DataSet
            Dim strSQL As String
            '
            ' Access eliminated measures that we don't need.
            '
            strSQL = " SELECT UOMID, UOMIsDateTime " & _
                     "  From tblUnitOfMeasure " & _
                     "  Where (UOMIsDateTime <> 0) " & _
                     "  ORDER BY UOMIsDateTime "

            ds = sh.GetDataSet(strSQL)

            If DsTableHasRows(ds) Then

                ' Cache result set of UOM's for later use.
                '
                arrTimeUOM = ds.Tables(0)

                For Each r As DataRow In ds.Tables(0).Rows
                    If r.Item(1) = 60 Then
                        NC_UOM_HR = r.Item(0)
                        Exit For
                    End If
                Next r

            End If

        Finally
            If sh IsNot Nothing Then sh.Dispose()
        End Try

        Return ok

    End Function

    ''' <summary>
    ''' True when some item's FullName, with its own Name removed, equals ItemFullName plus a colon,
    ''' which identifies a direct child. For a row Parts:Bolt named Bolt, REPLACE leaves Parts:,
    ''' which matches ItemFullName Parts.
    ''' </summary>
    Public Function ItemHasChildren(ByRef ItemFullName As String) As Boolean
        Dim sh As New SQLHelper
        Dim ds As DataSet
        ds = sh.GetDataSet("Select NCItemInventoryID From ItemInventory " &
                            "WHERE (REPLACE(FullName,Name,'') = " & FixString(ItemFullName & ":", 0) & ") ")
        ItemHasChildren = DsTableHasRows(ds)

        ds = Nothing
        sh.CloseConnection()
    End Function

    '  ---------------------------------------------------------------------------------------------
    '  Added DeductUnavail parameter which allows the caller to determine if qty unavailable will be 
    '  deducured from the results returned by the stored procedure.
    '  ---------------------------------------------------------------------------------------------
    Public Function GetAvailForObject(ByRef strI As String, ByRef cw As NCDataTypes.NC_CheckQtyType, ByRef objShare As Object, ByRef mobjprefs As CompanyPreference, Optional ByRef LocID As Integer = 0, Optional ByRef obj As Object = Nothing, Optional ByRef DeductUnavail As Boolean = True) As Double

        ' Runs sp_GetItemAvailable for the items in strI at the document's date from
        ' GetTranSensitiveDate (NULL when that is the zero date) and at LocID (NULL for 0). Each
        ' row's Quantity, less Unavail when DeductUnavail is set, goes through
        ' TransformItemQuantity with the cw view. The result is turned into each matching line's
        ' display units by its ConversionRate, so 45 base units with ConversionRate 12 set
        ' Available to 3.75. obj is treated as an OrderLineItems collection when its TypeName says
        ' so, and as fill lines otherwise. Without obj only the first row is used, so strI should
        ' then name one item. With obj, the return is the Total of the last row and line that
        ' matched, or 0 if none matched.
        Dim sh As New SQLHelper
        Dim ds As Data.DataSet
        Dim dr As Data.DataRow
        Dim oLI As OrderLineItem
        Dim fi As FillLineItem
        Dim dtmSense As Date
        Dim dQty As Double
        Dim strSQL As String
        Dim Total As Double = 0

        dtmSense = GetTranSensitiveDate(objShare, mobjprefs)
        strSQL = " EXEC sp_GetItemAvailable " & FixValue(strI, "String", 0) & "," & IIf(CStr(dtmSense.ToOADate) = 0, "NULL", FixField(dtmSense, NCDataTypes.NCFieldType.ncDatetime)) & ",0,1," & IIf(LocID = 0, "NULL", LocID)
        ds = sh.GetDataSet(strSQL)

        If DsTableHasRows(ds) Then
            If Not obj Is Nothing Then
                If TypeName(obj) = "OrderLineItems" Then
                    For Each dr In ds.Tables(0).Rows
                        For Each oLI In obj
                            If oLI.ItemID = dr.Item("ItemID") Then
                                dQty = dr.Item("Quantity") - IIf(DeductUnavail, dr.Item("Unavail"), 0)
                                Total = TransformItemQuantity(dQty, dr.Item("Committed"), dr.Item("Allocated"), dr.Item("InTransit"), dr.Item(NC_TranText_RMA), dr.Item("WIP"), cw, mobjprefs)
                                oLI.Available = GetDisplayQty(oLI.ConversionRate, Total)
                            End If
                        Next oLI
                    Next dr
                Else
                    For Each dr In ds.Tables(0).Rows
                        For Each fi In obj
                            If fi.ItemID = dr.Item("ItemID") Then

                                dQty = dr.Item("Quantity") - IIf(DeductUnavail, dr.Item("Unavail"), 0)
                                Total = TransformItemQuantity(dQty, dr.Item("Committed"), dr.Item("Allocated"), dr.Item("InTransit"), dr.Item(NC_TranText_RMA), dr.Item("WIP"), cw, mobjprefs)
                                fi.Available = GetDisplayQty(fi.ConversionRate, Total)

                            End If
                        Next fi
                    Next dr
                End If
            Else
                dQty = ds.Tables(0).Rows(0).Item("Quantity") - IIf(DeductUnavail, ds.Tables(0).Rows(0).Item("Unavail"), 0)
                Total = TransformItemQuantity(dQty, ds.Tables(0).Rows(0).Item("Committed"), ds.Tables(0).Rows(0).Item("Allocated"), ds.Tables(0).Rows(0).Item("InTransit"), ds.Tables(0).Rows(0).Item(NC_TranText_RMA), ds.Tables(0).Rows(0).Item("WIP"), cw, mobjprefs)
            End If
        Else

            ' With no rows, every line's Available is set to 0 and the result is 0.
            If Not obj Is Nothing Then
                If TypeName(obj) = "OrderLineItems" Then
                    For Each oLI In obj
                        oLI.Available = 0
                    Next oLI
                Else
                    For Each fi In obj
                        fi.Available = 0
                    Next fi
                End If
            Else
                Total = 0
            End If

        End If

        GetAvailForObject = Total

        sh.CloseConnection()

        ds = Nothing

    End Function

    ''' <summary>
    ''' Picks the date at which stock is checked, but only when the DateWithAvailable preference is
    ''' on. It goes by the document's TypeName: a WorkOrder's DueDate when WOFinishOnShipDate is on,
    ''' a Transfer's TfrDate, a ShipDoc's ShipDate, a ReceiveItems' ReceiveDate, or an Adjustment's
    ''' AdjDate. Every other case returns the zero Date, whose ToOADate is 0, which
    ''' GetAvailForObject sends as NULL.
    ''' </summary>
    Public Function GetTranSensitiveDate(ByRef objShare As Object, ByRef mobjprefs As CompanyPreference) As Date
        Dim ss As String

        Dim tupHold As String


        GetTranSensitiveDate = Nothing

        If mobjprefs("DateWithAvailable", False) Then
            ss = TypeName(objShare)
            If ss = "WorkOrder" Then
                'Finish on ship Date 'If lib set we are using the wodate (Finish On Ship Date)
                If mobjprefs("WOFinishOnShipDate", False) Then GetTranSensitiveDate = CType(objShare, WorkOrder).DueDate
            ElseIf ss = NC_TranText_Transfer Then
                GetTranSensitiveDate = CType(objShare, Transfer).TfrDate
            ElseIf ss = "ShipDoc" Then
                GetTranSensitiveDate = CType(objShare, ShipDoc).ShipDate
            ElseIf ss = "ReceiveItems" Then
                GetTranSensitiveDate = CType(objShare, ReceiveItems).ReceiveDate
            ElseIf ss = NC_TranText_Adjustment Then
                GetTranSensitiveDate = CType(objShare, Adjustment).AdjDate
            End If
        End If

        ' A date that isn't exactly Today is formatted as day-month-year text and converted back.
        ' This drops the time of day, so the date returned is always the start of its day.
        If CStr(GetTranSensitiveDate.ToOADate) <> 0 Then

            tupHold = CStr(GetTranSensitiveDate)
            'Make sure the date is not Today

            ' 7/03/2006 : 5047 : Rounding was changed to match rounding at beginning of day (instead of middle).
            If Not GetTranSensitiveDate = Today Then
                GetTranSensitiveDate = Format(CDate(tupHold), "d-MMM-yyyy")
            End If
        End If

    End Function

    ''' <summary>
    ''' Builds the same comma-separated ItemID list as GetItemString, for order lines and without
    ''' deleted items.
    ''' </summary>
    Public Function GetItemString2(ByRef f As OrderLineItems) As String

        Dim i As OrderLineItem

        For Each i In f
            GetItemString2 = GetItemString2 & "," & i.ItemID
        Next

        GetItemString2 = Mid(GetItemString2, 2)

    End Function

    '  ---------------------------------------------------------------------------------------------
    '  Added function which simplifies the common data checking and handling function in routines
    '  that use data sets.
    '  ---------------------------------------------------------------------------------------------
    Public Function DsTableHasRows(ByRef ds As DataSet, Optional idx As Integer = 0) _
        As Boolean
        ' True only when ds exists, has tables, and table idx has rows. When the set has tables,
        ' idx must be below their count, since Tables(idx) throws for a missing index.
        If ds IsNot Nothing _
            AndAlso ds.Tables.Count <> 0 _
            AndAlso ds.Tables(idx).Rows.Count <> 0 _
        Then
            DsTableHasRows = True
        Else
            DsTableHasRows = False
        End If

    End Function

    ''' <summary>
    ''' Treats blank text and any value that converts to the number 0 as empty: "0.00" and "  " are
    ''' empty, while "abc" fails the conversion and is returned unchanged. An empty value becomes
    ''' the text NULL when bForSQL is True, and vReturn otherwise, which is DBNull when not given. A
    ''' Nothing vValue makes ToString throw; the exception is caught, and Nothing is returned as it
    ''' is.
    ''' </summary>
    Public Function mZTN( _
        ByRef vValue As Object, _
        Optional ByRef bForSQL As Boolean = False, _
        Optional ByRef vReturn As Object = Nothing _
        ) As Object
        Dim bIsZero As Boolean

        If IsNothing(vReturn) Then
            vReturn = DBNull.Value
        End If

        bIsZero = False
        Try
            If String.IsNullOrWhiteSpace(vValue.ToString()) OrElse _
               Convert.ToDouble(vValue) = 0 Then
                bIsZero = True
            End If
        Catch ex As Exception
            'Not a numeric variable, assume OK
        End Try

        If bIsZero = True Then
            If bForSQL Then
                Return "NULL"
            Else
                Return vReturn
            End If
        Else
            Return vValue
        End If
    End Function

    ''' <summary>
    ''' Creates a new work order only for a user with FULL access to work orders. Without that
    ''' access, the attempt is written to the event log and RaiseError 524 is called before AddNew.
    ''' </summary>
    Public Function WorkOrderAdd(ByVal TranType As NCDataTypes.NC_TranType, ByVal objUser As User, ByVal Ticket As String,
                                 ByRef CoPrefs As CompanyPreference, ByRef CustFlds As CustomFields, Optional ByVal DocNo As Long = 0) As WorkOrder
        Dim objWO As WorkOrder = New WorkOrder(Ticket, CoPrefs, CustFlds)
        If Not objUser.HasPermission(NCDataTypes.NC_TranType.NC_TranType_WO, NCDataTypes.AccessLevel.FULL) Then
            Logging.WriteToEventLog(MODNAME & ":WorkOrderAdd", "aoweb", EventLogEntryType.Error, "Application")
            RaiseError(524, MODNAME & ":WorkOrderAdd", "")
        End If
        WorkOrderAdd = objWO.AddNew(TranType)

    End Function

    ''' <summary>
    ''' Opening a work order needs only View access. It uses the application-wide company
    ''' preferences and custom fields rather than passed-in ones, and returns what Load returns.
    ''' </summary>
    Public Function WorkOrderEdit(ByVal TranType As NCDataTypes.NC_TranType, ByVal DocNo As Long, ByVal objUser As User, ByVal Ticket As String) As WorkOrder
        Dim objWO As WorkOrder = New WorkOrder(Ticket, App.CompanyPrefs, App.CustomFields)
        If Not objUser.HasPermission(NCDataTypes.NC_TranType.NC_TranType_WO, NCDataTypes.AccessLevel.View) Then
            Logging.WriteToEventLog(MODNAME & ":WorkOrderEdit", "aoweb", EventLogEntryType.Error, "Application")
            RaiseError(524, MODNAME & ":WorkOrderEdit", "")
        End If
        WorkOrderEdit = objWO.Load(TranType, DocNo, True)

    End Function

    ''' <summary>
    ''' Resets every line to zero. Lots are cleared, bin quantities zeroed and all bins dropped. The
    ''' item's default bin at LocID, fetched from GetDefaultBin with one query per line, is then
    ''' added as the only and default bin. When no default bin is found, that bin is 0. The function
    ''' always returns True.
    ''' </summary>
    Public Function RemoveLots(ByVal f As FillLineItems, ByVal LocID As Long) As Boolean
        Dim x As FillBin
        Dim l As Long
        Dim i As FillLineItem

        For Each i In f
            l = GetDefaultBin(i.ItemID, LocID)
            For Each x In i.FillBins
                x.Lots.RemoveAll()
                x.Quantity = 0
            Next
            i.FillBins.DeleteAll()
            i.FillBins.Add(l)
            i.FillBins.DefaultBin = l
            i.Quantity = 0
        Next

        Return True

    End Function

    ''' <summary>
    ''' Looks up a unit's UOMIsDateTime value in the arrTimeUOM cache. It returns 0 when LoadTimeUOM
    ''' hasn't filled the cache or the unit isn't among the time units.
    ''' </summary>
    Public Function TimeUOM(ByVal UOMID As Long) As Integer
        Dim uomTime As Integer = 0
        Dim rw As DataRow
        Dim c As Integer

        If Not arrTimeUOM Is Nothing Then

            c = arrTimeUOM.Rows.Count
            For Each rw In arrTimeUOM.Rows
                If CLng(rw(0)) = UOMID Then
                    uomTime = rw(1)
                    Exit For
                End If
            Next

        End If

        Return uomTime
    End Function

    ''' <summary>
    ''' Gives the factor for turning an amount in one time unit into another: the ratio of their
    ''' UOMIsDateTime values. From a unit valued 60 to one valued 1440, the factor is 60 / 1440,
    ''' about 0.0417. If either unit isn't in the cache, the factor is 1 and the amount stays
    ''' unchanged.
    ''' </summary>
    Public Function ConvertTimeFactor(ByVal ConvertFromUOM As Long, ByVal ConvertToUOM As Long) As Double
        Dim f As Double
        Dim t As Double

        f = TimeUOM(ConvertFromUOM)
        t = TimeUOM(ConvertToUOM)

        If f = 0 Or t = 0 Then
            Return 1
        Else : Return f / t
        End If
    End Function


    '* IF price override exists then set the price , description and cost
    Public Sub GetStyleMatrixPriceCost(ByRef li As Object, ByVal TranType As NCDataTypes.NC_TranType, ByVal MatrixID As Long, ByVal ExRt As Double)

        ' Applies a single-item style's values to the late-bound line li. Customer types (see
        ' IsCustomerTranType) take the price from SIPrice; other types take the cost from SICost.
        ' Both go through GetDisplayAmount with the line's ConversionRate and ExRt, so a stored 10
        ' with rate 12 and ExRt 1.25 becomes 96. The description is rebuilt from the style name,
        ' its description and each attribute present as name-selection, e.g. Shirt Cotton Size-L
        ' Color-Red. It replaces the line's description even when no attribute is set. Other style
        ' types leave li unchanged.
        Dim ds As DataSet
        Dim strOutput As String = ""
        Dim dr As DataRow
        Dim sh As New SQLHelper

        ds = sh.GetDataSet("sp_GetStyleMatrixDetails " & MatrixID)

        If DsTableHasRows(ds) Then

            dr = ds.Tables(0).Rows(0)
            If dr("StyleType") = NCDataTypes.NC_StyleType.SingleItem Then

                'Do not set cost from style matrix for Quote or sales order 
                If Not IsCustomerTranType(TranType) Then
                    If Not IsDBNull(dr("SICost")) Then li.Cost = GetDisplayAmount(li.ConversionRate, dr("SICost"), ExRt)
                Else
                    If Not IsDBNull(dr("SIPrice")) Then li.Price = GetDisplayAmount(li.ConversionRate, dr("SIPrice"), ExRt)
                End If

                strOutput = strOutput & dr("StyleName") & " " & Nlz(dr("StyleDescription"), "")

                If Not IsDBNull(dr("Attr1")) Then strOutput = strOutput & " " & dr("Attr1") & "-" & dr("AttrSelName1")
                If Not IsDBNull(dr("Attr2")) Then strOutput = strOutput & " " & dr("Attr2") & "-" & dr("AttrSelName2")
                If Not IsDBNull(dr("Attr3")) Then strOutput = strOutput & " " & dr("Attr3") & "-" & dr("AttrSelName3")
                If Not IsDBNull(dr("Attr4")) Then strOutput = strOutput & " " & dr("Attr4") & "-" & dr("AttrSelName4")
                If Not IsDBNull(dr("Attr5")) Then strOutput = strOutput & " " & dr("Attr5") & "-" & dr("AttrSelName5")

                li.Description = strOutput

            End If

        End If

        sh.CloseConnection()

    End Sub

    ''' <summary>
    ''' Returns a document's location. For a sales order this is its ship-from location; for any
    ''' other type, it is the location of the work order process with the highest WOPDisplayOrder. A
    ''' NULL location gives NC_DftLocation, and no row at all gives 10.
    ''' </summary>
    Public Function GetTransactionLocation(ByVal lTranType As NCDataTypes.NC_TranType, ByVal lDocNo As Long) As Long

        Dim strSQL As String
        Dim ds As Data.DataSet
        Dim dr As Data.DataRow
        Dim sh As New SQLHelper
        Try

            If lTranType = NCDataTypes.NC_TranType.NC_TranType_SalesOrder Then

                'We do not require sequence no. for sales order 
                strSQL = " SELECT SOShipFromID " & _
                         "From  tblSalesOrder " & _
                         " Where SOTranTypeID = " & lTranType & " And SOID = " & lDocNo
            Else

                strSQL = " SELECT TOP 1 tblWOProcess.WOPLocID " & _
                         " FROM tblWorkOrder INNER JOIN  tblWOProcess ON tblWorkOrder.WOID = tblWOProcess.WOID " & _
                         " Where tblWorkOrder.WODocNo = " & lDocNo & " And tblWorkOrder.WOTranType = " & lTranType & _
                         " ORDER BY tblWOProcess.WOPDisplayOrder DESC "

            End If

            ds = sh.GetDataSet(strSQL)

            If DsTableHasRows(ds) Then

                dr = ds.Tables(0).Rows(0)
                GetTransactionLocation = Nlz(dr(0), NCDataTypes.NC_Defaults.NC_DftLocation)

            Else

                'Defaulting to the "Default" location
                GetTransactionLocation = 10
            End If

        Catch ex As Exception
            ds = Nothing
            GetTransactionLocation = 10
            Throw
        End Try

        ds = Nothing
        sh.CloseConnection()

    End Function

    ''' <summary>
    ''' Applies the same View check for sales orders. Unlike WorkOrderEdit, it returns the loaded
    ''' object itself rather than Load's result.
    ''' </summary>
    Public Function SalesOrderEdit(ByVal TranType As NCDataTypes.NC_TranType, ByVal DocNo As Long, ByVal objUser As User, ByVal Ticket As String,
                                   ByRef CoPrefs As CompanyPreference, ByRef CustFlds As CustomFields) As SalesOrder
        Dim objSO As New SalesOrder(Ticket, CoPrefs, CustFlds)

        If Not objUser.HasPermission(NCDataTypes.NC_TranType.NC_TranType_SalesOrder, NCDataTypes.AccessLevel.View) Then
            Logging.WriteToEventLog(MODNAME & ":SalesOrderEdit", "aoweb", EventLogEntryType.Error, "Application")
            RaiseError(524, MODNAME & ":SalesOrderEdit", "")
        End If

        objSO.Load(TranType, DocNo, True)
        SalesOrderEdit = objSO

    End Function
    '   ----------------------------------------------------------------------------------------------
    '   20050613 : In order to avoid leaving floating points in the database when pricing fields
    '   are stored,  the following function is available to assist in retrieving the actual amount 
    '   shown to the user.
    '   ----------------------------------------------------------------------------------------------
    Public Function RoundUpAmount(ByVal dblValue As Double) As Double

        ' Rounds to two places through modErrorHandler.Round.
        RoundUpAmount = modErrorHandler.Round(dblValue, 2, False)

    End Function
    '  ---------------------------------------------------------------------------------------------
    '  Added function which returns the amount displayed matching rounding preference.
    '  ---------------------------------------------------------------------------------------------
    Public Function RoundDownAmount(ByVal dblValue As Double, CoPref As CompanyPreference) As Double
        ' With TaxRounding 0, half a cent is taken off before rounding to two places, so exact
        ' half cents go down: 10.005 becomes (1000.5 - 0.5) / 100 = 10.00. With any other setting,
        ' the value is rounded as it is. A negative result, as from an input of -1, is raised to
        ' 0.
        Dim curRounding As Double
        Dim curRoundTax As Integer

        curRoundTax = CoPref("TaxRounding", 0)
        If curRoundTax = 0 Then
            curRounding = 0.5
        Else
            curRounding = 0
        End If
        RoundDownAmount = modErrorHandler.Round(((dblValue * 100) - curRounding) / 100, 2, False)
        If RoundDownAmount < 0 Then
            RoundDownAmount = 0
        End If
    End Function
    '   ----------------------------------------------------------------------------------------------
    '   20050514 : Commerce Delete Functionality
    '   While deleting the Customer it should be added to the SyncQ so that it gets deleted from QB.
    '   ----------------------------------------------------------------------------------------------

    Public Function DeleteNCEntity(ByVal TranType As NCDataTypes.NC_TranType, ByVal ID As Long, ByVal objUser As User, ByVal Ticket As String, _
                                    ByRef CoPrefs As CompanyPreference, ByRef CustFlds As CustomFields, Optional ByVal DeleteFromQB As Boolean = True) As String
        ' Handles customers only; any other type returns "". The customer is loaded first, and
        ' DeleteFromQB is then taken from its IsInQB. A customer with children is refused before
        ' any transaction starts. Otherwise the row is deleted and, when DeleteFromQB holds, a
        ' delete is queued through SyncQ_Add on the same connection and transaction. That call
        ' passes the type as TxnID along with the customer's ListID, so the delete and the queue
        ' entry commit or roll back together. The result is "Success" or "Failure"; an exception
        ' rolls back and is rethrown.
        Dim IsTransaction As Boolean
        Dim sh As SQLHelper
        Dim Conn As SqlClient.SqlConnection
        Dim Tran As SqlClient.SqlTransaction
        Dim strSQL, strStatus As String
        Dim ObjEntity As Object
        Dim strResult As String = ""
        Dim Resp As New ResponseMessage

        sh = New SQLHelper

        Conn = Nothing
        Tran = Nothing

        Select Case TranType

            Case NCDataTypes.NC_TranType.NC_TranType_Customer

                If ID <> 0 And Not IsNothing(ID) Then

                    ObjEntity = New Customer(Ticket, CoPrefs, CustFlds)
                    ObjEntity.Load(ID)
                    DeleteFromQB = ObjEntity.IsInQB

                    If ObjEntity.HasChildren(Conn, Tran) Then

                        strResult = "Failure"
                        Resp.AddMessage(ID, TranType, "A Customer with children cannot be deleted until all of the children have been deleted.", False)
                    Else

                        Try

                            Conn = sh.Connection
                            Tran = sh.BeginTrans("DEL_CUSTOMER", Conn)
                            IsTransaction = True

                            ' Delete the Entity with NCID =  ID
                            strSQL = "DELETE FROM Customer WHERE NCCustomerID = " & ID
                            sh.ExecNonQuery(strSQL, Conn, Tran)

                            If DeleteFromQB Then
                                ' Add ENTITY delete request to the SyncQ to get it deleted from QB
                                If SyncQ_Add(TranType, ID, ObjEntity.ListID, , Conn, Tran) Then
                                    strStatus = "Status OK"
                                Else
                                    strStatus = "Could not add Customer Id " & ObjEntity.Id & " to SyncQ for QB deletion"
                                End If
                            Else
                                strStatus = "Status OK"
                            End If

                            If strStatus <> "Status OK" And DeleteFromQB Then
                                Resp.AddMessage(ID, TranType, strStatus, False)
                                If IsTransaction Then
                                    sh.RollBack("DEL_CUSTOMER", Tran)
                                    IsTransaction = False
                                End If

                            Else
                                If IsTransaction Then
                                    sh.CommitTrans(Tran)
                                    IsTransaction = False
                                End If
                                strResult = "Success"
                                Resp.AddMessage(ID, TranType, "Customer Deleted.", True)

                            End If

                        Catch ex As Exception

                            If IsTransaction Then
                                sh.RollBack("DEL_CUSTOMER", Tran)
                                IsTransaction = False
                            End If

                            strResult = "Failure"
                            Resp.AddMessage(ID, TranType, "Customer Could not be deleted.", False)
                            Throw

                        End Try

                    End If

                Else

                    strResult = "Failure"
                    Resp.AddMessage(ID, TranType, "Customer is not deleted.", False)

                End If

        End Select
        sh.CloseConnection()
        Return strResult

    End Function

    ''' <summary>
    ''' True when at least one address row uses the location. The count converts to Boolean, so 3
    ''' gives True and 0 gives False.
    ''' </summary>
    Public Function IsCustomerLoc(ByVal LocID As Long) As Boolean
        Dim sh As New SQLHelper
        IsCustomerLoc = sh.ExecScalar("select count (*) from tblAddresses where AddLocID = " & LocID)
        sh.CloseConnection()
    End Function

    '   ----------------------------------------------------------------------------------------------
    '   20060621 : Function is used to provide the means of checking how many lines there are
    '   based on the fact there may be tranaction mix. This is a linefactor based on transaction format.
    '   ----------------------------------------------------------------------------------------------
    Public Function LineFactor(ByVal objShare As Object, Optional ByVal IsWOComponent As Boolean = True) As Integer
        ' Gives the sign of a line's quantity per transaction type. For disassembly, work order,
        ' shipping and vendor return it is -1, except a work order line with IsWOComponent False
        ' or a disassembly line with it True, which give +1. A transfer gives +1 when ToActive and
        ' -1 otherwise. Adjustments and all other types give +1.
        Dim t As NCDataTypes.NC_TranType

        t = objShare.TranType

        Select Case t
            Case NCDataTypes.NC_TranType.NC_TranType_Disassembly, NCDataTypes.NC_TranType.NC_TranType_WO, NCDataTypes.NC_TranType.NC_TranType_Shipping, NCDataTypes.NC_TranType.NC_TranType_CreditMemo
                If (t = NCDataTypes.NC_TranType.NC_TranType_WO And IsWOComponent = False) Or (t = NCDataTypes.NC_TranType.NC_TranType_Disassembly And IsWOComponent = True) Then
                    Return 1
                Else : Return -1
                End If
            Case NCDataTypes.NC_TranType.NC_TranType_Adjustment
                Return 1
            Case NCDataTypes.NC_TranType.NC_TranType_Transfer
                If objShare.ToActive Then
                    Return 1
                Else : Return -1
                End If
            Case Else
                Return 1
        End Select
    End Function

    '   ----------------------------------------------------------------------------------------------
    '   20060718 : Updates the background fill screens can access the AV & CM avenues using 
    '   the same code.
    '   ----------------------------------------------------------------------------------------------
    Public Function ActiveLocation(ByRef objShare As Object, Optional ByVal objFI As FillLineItems = Nothing) _
        As Long

        ' A fill-line collection, when given, decides alone through its parent's Location.
        ' Otherwise a transfer uses LocationTo when ToActive and LocationFrom when not, and every
        ' other document uses its Location, all late-bound on objShare.
        Dim x As Object

        ' Transaction for a Quote.  You can't enter lines without a main location.
        If Not objFI Is Nothing Then Return objFI.Parent.Location

        x = objShare.TranType
        If x = NCDataTypes.NC_TranType.NC_TranType_Transfer Then
            If objShare.ToActive Then
                Return objShare.LocationTo
            Else
                Return objShare.LocationFrom
            End If
        Else
            Return objShare.Location
        End If

    End Function
    Public Function GetCompanyPref(ByVal strName As String, Optional ByRef retVal As String = "") As Boolean

        ' Reads a preference value into retVal, with NULL read as 0, and returns True when the
        ' value is above 0. A value that can't be compared with 0, or any database error, gives
        ' False.
        Dim sh As SQLHelper = Nothing

        Try

            Dim strSQL As String

            sh = New SQLHelper
            strSQL = " SELECT ISNULL(preferencevalue, 0) AS preferencevalue FROM CompanyPreference WHERE PreferenceName = " & FixString(strName, 0)

            retVal = sh.ExecScalar(strSQL)
            Return IIf(retVal > 0, True, False)

        Catch ex As Exception
            Return False
        Finally
            If sh IsNot Nothing Then sh.CloseConnection()
        End Try

    End Function
    ''' <summary>
    ''' A missing permission here throws a plain Exception instead of calling RaiseError. The user
    ''' comes from the session stored under Ticket.
    ''' </summary>
    Public Function ShipDocEdit(ByVal TranType As NCDataTypes.NC_TranType, ByVal DocNo As Long, ByVal Ticket As String, ByRef prefs As CompanyPreference, ByRef flds As CustomFields) As ShipDoc
        Dim sess As SessionObjects = App.Sessions(Ticket)

        Dim obj As New ShipDoc(Ticket, prefs, flds)

        If Not sess.objUser.HasPermission(NCDataTypes.NC_TranType.NC_TranType_Shipping,
                                          NCDataTypes.AccessLevel.View) Then _
            Throw New Exception("Current user does not have permission to view shipdoc.")
        Return obj.Load(TranType, DocNo, True)
    End Function

    ''' <summary>
    ''' For each received line, items are checked for View permission, then the item is loaded and
    ''' saved again. If the receiving vendor is among the item's vendors, that vendor's cost becomes
    ''' the line cost per base unit with FX 1, so no currency change is applied. If the item's group
    ''' uses entered cost, the item cost also becomes the cost per base unit, times the exchange
    ''' rate. Cost 24, ConversionRate 12 and exchange rate 1.5 give vendor cost 2 and item cost 3.
    ''' </summary>
    Public Sub UpdatePurchaseCost(Rec As ReceiveItems, Ticket As String)
        Dim fi As FillLineItem
        Dim c As New Item(Ticket, App.CompanyPrefs, App.CustomFields)
        Dim v As ItemVendor
        For Each fi In Rec.LineItems
            If Not App.GetUserObject(Ticket).HasPermission(NCDataTypes.NC_TranType.NC_TranType_Item,
                    NCDataTypes.AccessLevel.View) Then RaiseError(524, MODNAME & ":UpdatePurchaseCost", "")
            c.Load(fi.ItemID, False, False)
            If c.Vendors.Exists(Rec.Vendor) Then
                v = c.Vendors(Rec.Vendor)
                v.Cost = GetSaveAmount(fi.ConversionRate, fi.Cost, 1)
            End If
            'LOG: 2005/10/18 : Bug# 5117
            'If Gets Hit on the Items Build on ME page then ConversionRate for that will be 1 but the convertrate for the itme on the vendor is set to the 
            'Default SellingUOM.  So for the ItemPrice table we need to use the ConvertRate from the "Convert From UOM" not the Convert Rate stored on the transaction
            'With the Fix in this Area the cost works for the Vendor but still there is problems for the Price Columns on the Item Price Ref
            'for this we can see  ComputeBatchPrice Sub in AOSOAPAppControls project
            If c.Group.CostType = NCDataTypes.CostTypes.CostEntered Then c.Cost = GetSaveAmount(fi.ConversionRate, fi.Cost, Rec.FX.ExchangeRate, 1)
            c.Save()
        Next
    End Sub

    ''' <summary>
    ''' Maps a product code to its display name. Codes other than the five listed give the fallback
    ''' text.
    ''' </summary>
    Public Function GetProdName(prdCode As Integer) As String

        Select Case prdCode
            Case 17
                Return "All Orders"
            Case 19
                Return "All Orders Web"
            Case 20
                Return "All Orders Mobile"
            Case 22
                Return "All Orders Web - Sales Rep"
            Case 23
                Return "All Orders eCommerce Integrator"
            Case Else
                Return "Invalid product"
        End Select

    End Function

    ''' <summary>
    ''' Returns the label for the state field. With QBSDKVer above 4 it is always State; otherwise
    ''' it is State for US, Province for CA and County for any other QBVer.
    ''' </summary>
    Public Function GetQBState() As String
        If App.CompanyPrefs("QBSDKVer", 6) > 4 Then
            Return "State"
        ElseIf App.CompanyPrefs("QBVer", "US") = "US" Then
            Return "State"
        ElseIf App.CompanyPrefs("QBVer", "US") = "CA" Then
            Return "Province"
        Else : Return "County"
        End If
    End Function
    ''' <summary>
    ''' Tries to read FieldName from a DataRow, or from row RowIdx of table TblIdx of a DataSet. If
    ''' the read raises an error, the handler resumes at L0 and leaves with the default False. A
    ''' successful read, or any other kind of object, returns True.
    ''' </summary>
    Public Function RsFieldExists(obj As Object, FieldName As String, _
                                  Optional TblIdx As Integer = 0, Optional RowIdx As Integer = 0) As Boolean
        On Error GoTo L1

        Dim strClass As String = TypeName(obj)

        If strClass = "DataRow" Then

            If IsNothing(obj(FieldName)) Then

            End If

        ElseIf strClass = "DataSet" Then

            If IsNothing(obj.Tables(TblIdx).Rows(RowIdx)(FieldName)) Then

            End If

        End If

        Return True
L0:
        Exit Function
L1: Resume L0

    End Function
    ''' <summary>
    ''' Loads the customer's price name, ship method, terms, sales rep and tax certificate into ds.
    ''' The text result is "" when a row was found, "EOF" when none was, and "Error : " plus the
    ''' message on failure.
    ''' </summary>
    Public Function GetCustomerSOData(ByRef ds As DataSet, ByVal CustID As Long) As String

        Dim sh As SQLHelper = Nothing
        Dim strR As String = ""
        Dim strSQL As String
        Try
            sh = New SQLHelper
            strSQL = "SELECT PriceNameID AS PriceName, ShipMethodRef AS ShipMethod, TermsRef AS Terms, SalesRepRef AS SalesRep, SalesTaxCertificate FROM Customer WHERE NCCustomerID=" & CustID
            ds = sh.GetDataSet(strSQL)

            If Not DsTableHasRows(ds) Then
                strR = "EOF"
                Exit Try
            End If
        Catch ex As Exception
            strR = "Error : " & ex.Message
        Finally
            If Not sh Is Nothing Then sh.CloseConnection()
        End Try

        Return strR
    End Function

    ''' <summary>
    ''' Finds or creates the default address of a customer or vendor and returns its sField column.
    ''' The address flagged AddDefault is used first. Failing that, the first address by AddTitle is
    ''' flagged as default and its AddSeqNo returned. With no address at all, one is copied from the
    ''' owner's own row as sequence 1 titled Default, and "1" or "Default" is returned for AddSeqNo
    ''' or AddTitle. Errors come back as "Error : " plus the message.
    ''' </summary>
    Public Function GetDefaultAddress(ByVal lTable As NCDataTypes.NC_TableName, ByVal SourceID As Long, ByVal AddressType As NCDataTypes.NC_AddressType, Optional ByVal sField As String = "AddSeqNo") As String

        Dim strResult As String = ""
        Dim ds As DataSet
        Dim sh As SQLHelper = Nothing
        Dim strSQL As String
        Dim str As String = ""
        Dim strTranText As String = ""
        Dim strFldPrefix As String = ""
        Dim resultCode As String
        Dim dr As DataRow

        Try

            sh = New SQLHelper
            'Exact is used here to enable seq no comparison. 
            strSQL = "SELECT [" & Replace(sField, "]", "]]") & "] FROM tblAddresses WHERE AddRefTable=" & lTable & " AND AddSourceID=" & SourceID & " AND AddType=" & AddressType & " AND AddDefault<> 0"
            ds = sh.GetDataSet(strSQL)

            If DsTableHasRows(ds) Then
                strResult = ds.Tables(0).Rows(0).Item(sField)
                Exit Try
            End If

            strSQL = "SELECT Top 1 AddSeqNo FROM tblAddresses WHERE AddRefTable=" & lTable & " AND AddSourceID=" & SourceID & " AND AddType=" & AddressType & " ORDER BY AddTitle"
            ds = sh.GetDataSet(strSQL)

            If DsTableHasRows(ds) Then

                resultCode = ds.Tables(0).Rows(0).Item("AddSeqNo")
                strSQL = "UPDATE tblAddresses SET AddDefault = 1 WHERE AddRefTable=" & lTable & " AND AddSourceID=" & SourceID & " AND AddType=" & AddressType & " AND AddSeqNo=" & resultCode

                If sh.ExecNonQuery(strSQL) Then
                    Return resultCode
                Else
                    Throw New Exception("Error: Could not update default address.")
                End If

            End If

            ' Customer columns carry a Bill or Ship prefix, so a customer ship-to reads ShipAddr1,
            ' ShipCity and so on. For vendors the prefix is cleared below, and Addr1, City and so
            ' on are read. Only these two tables are named, so for any other table the query fails
            ' and its error text becomes the result.
            Select Case AddressType
                Case NCDataTypes.NC_AddressType.NC_AddType_ShipTo
                    str = "Ship"
                Case NCDataTypes.NC_AddressType.NC_AddType_BillTo
                    str = "Bill"
                Case Else
                    str = "Bill"
            End Select

            Select Case lTable

                Case NCDataTypes.NC_TableName.NC_Table_Customer
                    strTranText = NC_TranText_Customer
                    strFldPrefix = "NCCustomerID"
                Case NCDataTypes.NC_TableName.NC_Table_Vendor
                    strTranText = NC_TranText_Vendor
                    strFldPrefix = "NCVendorID"
                    str = ""
            End Select

            strSQL = "SELECT * FROM " & strTranText & " WHERE " & strFldPrefix & "=" & SourceID

            ds = sh.GetDataSet(strSQL)

            If Not DsTableHasRows(ds) Then
                Throw New Exception("Error: Could not get customer information.")
            End If

            dr = ds.Tables(0).Rows(0)


            strSQL = "INSERT INTO tblAddresses (AddRefTable, AddSourceID, AddType, AddSeqNo, AddTitle, AddIsActive, AddDefault, AddAddr1, AddAddr2, AddAddr3, AddCity, AddState, AddZip, AddCountry, AddContact, AddPhone, AddFax, AddEmail) VALUES (" & lTable & "," & SourceID & "," & AddressType & "," & 1 & ",'Default',1,1," &
            FixValue(dr(str & "Addr1"), "String", 50) & "," &
            FixValue(dr(str & "Addr2"), "String", 50) & "," &
            FixValue(dr(str & "Addr3"), "String", 50) & "," &
            FixValue(dr(str & "City"), "String", 50) & "," &
            FixValue(dr(str & "State"), "String", 50) & "," &
            FixValue(dr(str & "Zip"), "String", 50) & "," &
            FixValue(dr(str & "Country"), "String", 50) & "," &
            FixValue(dr("Contact"), "String", 50) & "," &
            FixValue(dr("Phone"), "String", 50) & "," &
            FixValue(dr("Fax"), "String", 50) & "," &
            FixValue(dr("Email"), "String", 50) & ")" ' changed iNumberLen from 0 to 50

            If Not sh.ExecNonQuery(strSQL) Then

                Throw New Exception("Error: Could not add default address.")

            End If

            Select Case sField
                Case "AddSeqNo"
                    strResult = "1"
                Case "AddTitle"
                    strResult = "Default"
            End Select


        Catch ex As Exception
            strResult = "Error : " & ex.Message
        Finally
            If Not sh Is Nothing Then sh.CloseConnection()
            dr = Nothing : ds = Nothing : sh = Nothing
        End Try

        Return strResult

    End Function

    ''' <summary>
    ''' Returns "" when the payment fits the terms and a message otherwise. On a sales order,
    ''' paid-in-full terms need the payment, rounded to cents, to reach the order amount (99.99
    ''' against 100.00 fails). Partial terms need any payment above 0 when the amount is positive.
    ''' On a shipment, all three listed terms need the balance covered. Other transaction types and
    ''' terms always pass.
    ''' </summary>
    Public Function CheckPaymentIsValid(ByVal TType As NCDataTypes.TermPayType, ByVal TxnType As NCDataTypes.NC_TranType, ByVal TxnAmount As Double, ByVal PayAmount As Double) As String
        CheckPaymentIsValid = ""
        If TxnType = NCDataTypes.NC_TranType.NC_TranType_SalesOrder Then
            Select Case TType
                Case NCDataTypes.TermPayType.NC_TermTypePaidInFullUponOrdering  'Payment in Full
                    If Round(PayAmount, 2, False) < Round(TxnAmount, 2, False) Then CheckPaymentIsValid = "Payment amount must equal order amount."
                Case NCDataTypes.TermPayType.NC_TermTypePartialPaymentUponOrderingPaidInFullUponShipping ' Allow partial payment
                    If PayAmount <= 0 And TxnAmount > 0 Then CheckPaymentIsValid = "A partial payment must be made on this order."
            End Select

        ElseIf TxnType = NCDataTypes.NC_TranType.NC_TranType_Shipping Then

            Select Case TType
                Case NCDataTypes.TermPayType.NC_TermTypePaidInFullUponOrdering, NCDataTypes.TermPayType.NC_TermTypePaidInFullUponShipping, NCDataTypes.TermPayType.NC_TermTypePartialPaymentUponOrderingPaidInFullUponShipping
                    If Round(PayAmount, 2, False) < Round(TxnAmount, 2, False) Then CheckPaymentIsValid = "A payment must be made so that there is no outstanding balance when the item is shipped."
            End Select

        End If
    End Function


    ''' <summary>
    ''' Only this accessor is an extension method, so it can be called as row.GetStringValue; the
    ''' helpers below are plain module functions. A missing column or DBNull gives nullValue.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetStringValue(row As DataRow, columnName As String, Optional nullValue As String = "") As String

        If Not row.Table.Columns.Contains(columnName) OrElse row.IsNull(columnName) Then
            Return nullValue
        End If

        Return CStr(row.Item(columnName))

    End Function
    ''' <summary>
    ''' Only the text "1" reads as True; "0", "True" and any other text read as False. A missing
    ''' column or DBNull gives nullValue.
    ''' </summary>
    Public Function GetBooleanValue(row As DataRow, columnName As String, Optional nullValue As Boolean = False) As Boolean

        If Not row.Table.Columns.Contains(columnName) OrElse row.IsNull(columnName) Then
            Return nullValue
        End If

        Return row.Item(columnName).ToString = "1"

    End Function

    ''' <summary>
    ''' The value's text must parse as a Double under the current culture; otherwise nullValue is
    ''' returned, as for a missing column or DBNull.
    ''' </summary>
    Public Function GetDoubleValue(row As DataRow, columnName As String, Optional nullValue As Double = 0.0) As Double

        Dim result As Double

        If Not row.Table.Columns.Contains(columnName) OrElse row.IsNull(columnName) _
        OrElse Not Double.TryParse(row.Item(columnName).ToString, result) Then
            Return nullValue
        End If

        Return result

    End Function

    ''' <summary>
    ''' Text that isn't a whole number, such as "1.5", fails Integer.TryParse and gives nullValue.
    ''' nullValue is a Double converted on return, so 2.5 comes back as 2 under VB's
    ''' round-half-to-even.
    ''' </summary>
    Public Function GetIntegerValue(row As DataRow, columnName As String, Optional nullValue As Double = 0.0) As Integer

        Dim result As Integer

        If Not row.Table.Columns.Contains(columnName) OrElse row.IsNull(columnName) _
        OrElse Not Integer.TryParse(row.Item(columnName).ToString, result) Then
            Return nullValue
        End If

        Return result
    End Function

    Public Function BooleanToOneOrZero(input As Boolean) As Integer
        If input Then
            Return 1
        End If
        Return 0
    End Function

    Public Function GetDecimalPrice(companyPreference As CompanyPreference) As Integer
        Return companyPreference.GetIntegerValue("PriceDecimal", 0)
    End Function

    ''' <summary>
    ''' The doubled braces are literal. A PriceDecimal of 2 builds the format string {0:C2}, and
    ''' GetQuantityFormatString with a QtyDecimal of 3 builds {0:N3}.
    ''' </summary>
    Public Function GetPriceFormatString(companyPreference As CompanyPreference) As String
        Return String.Format("{{0:C{0}}}", companyPreference.GetIntegerValue("PriceDecimal", 0))
    End Function

    Public Function GetQuantityFormatString(companyPreference As CompanyPreference) As String
        Return String.Format("{{0:N{0}}}", companyPreference.GetIntegerValue("QtyDecimal", 0))
    End Function

    ''' <summary>
    ''' Chooses the document's sales tax code from the customer. With UseCustTaxCodes on and a
    ''' customer code set, the customer's code and taxability win. Otherwise, for US files: if
    ''' neither side has a code, the document becomes non-taxable with the default non-tax code. If
    ''' only the document is blank, or the customer's code is non-taxable, the customer's code is
    ''' copied; in any other case both stay. Non-US files without customer codes leave both
    ''' unchanged. IsTaxable is returned and also written back ByRef.
    ''' </summary>
    Public Function SetTaxCode(ByRef Target As SalesTaxCode, ByRef c As Customer, _
                                   ByRef IsTaxable As Boolean, CoPref As CompanyPreference) As Boolean
        ' First check if customer tax codes are used
        If CoPref("UseCustTaxCodes", False) And c.SalesTaxCodeObject.ID > 0 Then
            ' If customer tax codes are enabled and not blank for this customer, then (re)set the tax code source
            Target.ID = c.SalesTaxCodeObject.ID
            IsTaxable = c.SalesTaxCodeObject.IsTaxable
        ElseIf CoPref("QBVer", "US") = "US" Then
            ' If US, then check if both are blank
            If c.SalesTaxCodeObject.ID = 0 And Target.ID = 0 Then
                IsTaxable = False
                Target.SetID(GetDefaultNonTaxCode())


            ElseIf (Target.ID = 0 And c.SalesTaxCodeObject.ID <> 0) Or (Not c.SalesTaxCodeObject.IsTaxable And c.SalesTaxCodeObject.ID <> 0) Then

                ' If one of them is blank, or the customer's tax code is non-taxable,
                ' then set the customer to the txn.
                Target.ID = c.SalesTaxCodeObject.ID
                IsTaxable = c.SalesTaxCodeObject.IsTaxable
            End If

        End If

        Return IsTaxable

    End Function

    ''' <summary>
    ''' Returns the ID of an active non-taxable code, or 0 when ExecScalar gives Nothing.
    ''' </summary>
    Public Function GetDefaultNonTaxCode() As Integer
        Dim sh As New SQLHelper
        Dim defaultTaxCode As Object
        Try
            defaultTaxCode = sh.ExecScalar(" select top 1 NCSalesTaxCodeID from SalesTaxCode where IsTaxable =0 and IsActive<>0 ")
            If defaultTaxCode Is Nothing Then Return 0
            Return CInt(defaultTaxCode)

        Catch ex As Exception
            Throw ex
        Finally
            sh.CloseConnection()
        End Try
    End Function

    ''' <summary>
    ''' A NULL tax code reads as 0 through ISNULL. GetItemDiscountTaxCode below does the same for
    ''' discount items.
    ''' </summary>
    Public Function GetItemTaxCode(ItemID As Long) As Integer
        Dim sh As New SQLHelper

        Try
            Return CInt(sh.ExecScalar(" select ISNULL(SalesTaxCodeRef,0) FROM ItemInventory WHERE NCItemInventoryID = " & ItemID))
        Catch ex As Exception
            Throw ex
        Finally
            sh.CloseConnection()
        End Try
    End Function

    Public Function GetItemDiscountTaxCode(ItemID As Long) As Long
        Dim sh As New SQLHelper

        Try
            Return CLng(sh.ExecScalar(" select ISNULL(SalesTaxCodeRef,0) FROM ItemDiscount WHERE NCItemDiscountID = " & ItemID))
        Catch ex As Exception
            Throw ex
        Finally
            sh.CloseConnection()
        End Try
    End Function

    ''' <summary>
    ''' The lot or serial number after LotSer: its trailing digits counted up in the same width, so LOT009
    ''' gives LOT010 (LastNo above 0 counts on from LastNo instead). Without LotSer the item's highest number
    ''' in tblItem_LotSer is the start. "" when there is no number to count from.
    ''' </summary>
    Public Function NextSeqNo(ByVal SeqType As NCDataTypes.SeqTypes, ByVal LotSer As String, ByVal ItemID As Integer, Optional ByVal LastNo As Long = 0) As String
        ' Without LotSer, the highest stored value is taken. MAX compares text, so with LOT9 and
        ' LOT10 stored, LOT9 is the starting value.
        If LotSer = "" Then LotSer = Nlz(ScalarOf("SELECT MAX(LotSer) FROM tblItem_LotSer WHERE ItemID = @ItemID",
                                                  New SqlClient.SqlParameter("@ItemID", ItemID)), "")
        ' The lazy prefix and the digit group split the value at its trailing digits only, so
        ' A12B7 gives prefix A12B and digits 7. Text that doesn't end in a digit returns "".
        Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(LotSer, "^(.*?)(\d+)$")
        If Not m.Success Then Return ""
        ' PadLeft keeps the digit width but never cuts digits, so 99 becomes 100. LastNo 41 with
        ' LOT009 gives LOT042.
        Dim n As Long = If(LastNo > 0, LastNo, CLng(m.Groups(2).Value)) + 1
        Return m.Groups(1).Value & n.ToString().PadLeft(m.Groups(2).Length, "0"c)
    End Function

    ''' <summary>
    ''' The newest purchase order of the vendor that still takes lines (at LocID unless it is 0): with
    ''' PORequireApproval on, only one not yet sent. 0 when there is none.
    ''' </summary>
    Public Function IsOnPO(ByVal VendorID As Integer, ByVal Prefs As CompanyPreference, ByVal LocID As Long) As Integer
        ' MAX(POID) takes the highest ID as the newest. @LocID is always added to the parameter
        ' list, even when its clause is left out of the text.
        Dim sql As String = "SELECT MAX(POID) FROM tblPO WHERE POTranID = @TranType AND POVendorID = @VendorID" &
            IIf(LocID = 0, "", " AND POLocationID = @LocID") & IIf(CBool(Prefs("PORequireApproval", False)), " AND POSent = 0", "")
        Return Nlz(ScalarOf(sql, New SqlClient.SqlParameter("@TranType", CInt(NCDataTypes.NC_TranType.NC_TranType_PO)),
            New SqlClient.SqlParameter("@VendorID", VendorID), New SqlClient.SqlParameter("@LocID", LocID)), 0)
    End Function

    ''' <summary>
    ''' The newest work order of the item not yet in production, or 0.
    ''' </summary>
    Public Function IsOnWO(ByVal ItemID As Integer) As Integer
        ' Work orders with WOStatus below NC_Status_InProduction count as not yet in production.
        ' Nlz turns the NULL that MAX gives for no match into 0.
        Return Nlz(ScalarOf("SELECT MAX(WODocNo) FROM tblWorkOrder WHERE WOTranType = @TranType AND WOItemID = @ItemID AND WOStatus < @Status",
            New SqlClient.SqlParameter("@TranType", CInt(NCDataTypes.NC_TranType.NC_TranType_WO)), New SqlClient.SqlParameter("@ItemID", ItemID),
            New SqlClient.SqlParameter("@Status", CInt(NCDataTypes.NC_Status.NC_Status_InProduction))), 0)
    End Function

    ''' <summary>
    ''' Runs one parameterized scalar query on a fresh helper. Its connection is closed in Finally,
    ''' so it is released whether the query returns or throws.
    ''' </summary>
    Private Function ScalarOf(ByVal sql As String, ByVal ParamArray Parameters() As SqlClient.SqlParameter) As Object
        Dim sh As New SQLHelper
        Try
            Return sh.ExecScalar(sql, , , Parameters)
        Finally
            sh.CloseConnection()
        End Try
    End Function

End Module
