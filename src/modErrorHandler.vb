Option Strict Off
Option Explicit On

Imports System.IO

Module modErrorHandler

    'PriteNexCtrl only
    Public Const MSG_QB_CANNOT_DELETE As Short = 1 '"Payment"
    Public Const MSG_PREF_ON As Short = 2

    ''' <summary>
    ''' Codes from 512 up are added to vbObjectError by RaiseError, and their text is looked up as
    ''' resource "str" plus the code. The trailing comments only mirror that text.
    ''' </summary>
    Public Const ERR_LICENSE_LIMIT As Short = 512 '"The limit of the {0} version of [BELVONO_PRODUCT_NAME] has been reached."
    Public Const ERR_TRIAL_EXPIRED As Short = 513 '"The trial period of [BELVONO_PRODUCT_NAME] has expired."
    Public Const ERR_USER_CONFLICT As Short = 514 '"There is already an instance of the user {0} running."
    Public Const ERR_UNABLE_TO_OPEN_COMPANY As Short = 515 ' = "Please choose the company that you want to open and try again."
    Public Const ERR_INVALID_USER As Short = 516 ' = "Invalid user."
    Public Const ERR_COL_VALUE_TAMPERED As Short = 517 ' = "Component value tampered."

    '<--Copy from gModule_Dim-*.vb files-->
    Public Const ERR_NO_KEY_FOUND As Short = 518 '= "Key not found."
    Public Const ERR_CANNOT_SET_REG As Short = 519  '= "Cannot set registration."
    Public Const ERR_INVALID_FILE As Short = 520 '= "File specified in registry not found in the system."
    Public Const ERR_INVALID_TRANTYPE As Short = 521 '= "Invalid transaction type."
    Public Const ERR_ZERO_CONVRATE As Short = 522 '= "Conversion rate of zero encountered."
    Public Const ERR_INVALID_STATUS As Short = 523 '= "Invalid status."
    Public Const ERR_USER_LEVEL As Short = 524 '= "User not allowed to access this module."
    Public Const ERR_INVALID_PRODUCTCODE As Short = 525 '= "Invalid product code."
    '<--END -  Copy from gModule_Dim-*.vb files-->


    Public Const ERR_INVALID_NCID As Short = 526 '= "Not a valid NCID."
    Public Const ERR_READONLY As Short = 527 ' = "{0} is a system account and cannot be updated."
    Public Const ERR_SAVING_DATA As Short = 528 ' = "Error saving {0}."

    Public Const ERR_DUP_COMPONENT As Short = 529 ' = "This asset component is already in the table."
    Public Const ERR_DUP_ITEM As Short = 530 ' = "Duplicate {0}."
    Public Const ERR_LESS_THAN_ZERO As Short = 531 ' = "{0} cannot be less than zero."
    Public Const ERR_NO_RECORD As Short = 532 ' = "No record to {0}."
    Public Const ERR_EDITMODE_ADD As Short = 533 '= "No record to add."
    Public Const ERR_NO_ITEMS As Short = 534 '= "There are no items to {0}."
    Public Const ERR_INVALID_MAKEUSE As Short = 535 '= "{0} cannot be less than the make quantity."

    Public Const ERR_OBJ_OPEN As Short = 536 ' = The object is already open.  If you made changes to this record, please save before {0}.  Otherwise, you can continue to {0}.
    Public Const ERR_DUP_DOCNO As Short = 537 '= "Document number already exists. Please enter another one or refresh the {0}."
    Public Const ERR_INVALID_LOTNO As Short = 538 '= "Invalid lot number selected."
    Public Const ERR_REQUIRES_LOT As Short = 539 '= "Lot-controlled item requires lot entry."
    Public Const ERR_INVALID_LINKED_DOC As Short = 540 '= The {0} selected was already used.  Please open it using Edit {0}.
    Public Const ERR_STRING_TO_LONG As Short = 541 ' = "{0} should less than 256 characters."
    Public Const ERR_PARTOF As Short = 542 ' = "The entered variable is part of {0}."
    '<--END - Copy from modQBConstants.vb

    Public Const ERR_CANNOT_SHOW As Short = 543 '= "There is no way to show {0}."
    Public Const ERR_EDIT_SUBFORM As Short = 544 '= "Cannot edit from subform."
    Public Const ERR_MISSING_NAME As Short = 545 '= "Missing {0}."
    Public Const ERR_EDIT_DATE As Short = 546 ' = "Cannot encode transaction after the lock date.  Please change the transaction date."
    Public Const ERR_ALREADY_SHIPPED As Short = 547 '= "Already processed in {0}!"

    Public Const ERR_INVALID_ITEMTYPE As Short = 548 ' = "Cannot choose {0} for {1}."
    '<--Copy from modQBFrontEnd.vb-->
    Public Const ERR_QB As Short = 549 '= "QuickBooks error {0}: {1}."
    Public Const ERR_ORDER_REF As Short = 550 '= "{0} is the source of the {1} transaction."

    Public Const ERR_QTY_NOT_ENOUGH As Short = 551 '= "Available quantity is less than the quantity to ship."
    Public Const ERR_ADJUSTING_INV As Short = 552 '= "Error in adjusting inventory lines for item {0}."

    Public Const ERR_INVALID_SALESREP As Short = 553 '= "Invalid Sales Rep."
    Public Const ERR_INVALID_DOCNO As Short = 554 '= "Invalid document number."
    Public Const ERR_ORDER_NOT_APPROVED As Short = 555 '= "Please approve the {0} first."
    Public Const ERR_CHANGE_NAME As Short = 556 ' = The name of the {0} must be changed manually on QuickBooks.
    Public Const ERR_NOT_CAPTURED As Short = 557 '= "There is still a pre-authorized amount that exceeds your current {0} amount."
    Public Const ERR_CANNOT_DELETE_PAYMENT_INFO As Short = 558 '= "The payment was created by {0} and cannot be modified or deleted."
    Public Const ERR_ITEM_REQUIRED_FOR_PRICES As Short = 559
    Public Const ERR_PAYMENT_TYPE As Short = 560
    Public Const ERR_CCPMTTYPE As Short = 561 '= "Credit Card payments cannot be voided/deleted from QuickBooks. Unapplying the creditcard credit is required before voiding/deleting in QuickBooks."
    Public Const ERR_CREDITAMOUNT As Short = 562  '= "You have changed the amount of a Credit Card payment for an invoice which was already credited. Either unapply the creditcard credit in the accounting program or change the invoice to not be credited in CC Manager."
    Public Const ERR_NO_CC_PROCESSOR As Short = 563 '= "Please select a credit card payment processor."
    Public Const ERR_CANNOTFINDQBFILE As Short = 564 '= "Unable to find a QuickBooks file to attach to (Please edit the DSN to add the company file path to the Server entry)"
    Public Const ERR_DBUPDATE As Short = 565  '= "Error: The database is missing a field. Please update it by installing the latest version of the software first on the server and then on the workstations, then try to open QuickBooks again."
    Public Const ERR_REGIONALSETTINGS As Short = 566 '= "Please change the Regional Settings of Windows to English (United States) or reinstall [BELVONO_PRODUCT_NAME]."
    Public Const ERR_INVALIDKEY As Short = 567 '= "Key specified in registry is invalid.  Please enter a valid one before trying to open QuickBooks."
    Public Const ERR_FILENOTFOUND As Short = 568 '= "File not found."
    Public Const ERR_DEFAULTITEM As Short = 569 '= "Please select or define the {0} in Company Preferences before using {1}."
    Public Const ERR_QBFILEASSOCIATION As Short = 570 '= "Data file not associated with QuickBooks data file."
    Public Const ERR_QBNOTOPEN As Short = 571 '= "QuickBooks is not open."
    Public Const ERR_UKNOWNQBERROR As Short = 572 '= "QuickBooks error: Unknown error."
    '<--END - Copy from modQBFrontEnd.vb-->

    Public Const ERR_USERNAMEREQUIRED As Short = 573 '= "User name is required."
    Public Const ERR_MAXLOGINTRIESEXEEDED As Short = 574 '= "You have reached the maximum number of tries.  Please try again later or contact your administrator."
    Public Const ERR_PAYMENT As Short = 575 '= "Payment error: {0}."

    'this constant is a missing parent of the name 'isEmployee'
    Public Const ERR_PARENT_ISEMPLOYEE_MISSING As Short = 576 '= "It appears your database is missing the parent record for one of your Names of Type 'Employee' (i.e. the Employee Group itself).  Please see Tech Support if you’re unsure of how to fix this error."
    Public Const ERR_PROXYID_INCORRECT_MISSING_PRIMARYKEY As Short = 577 '= "It appears your database has a record where the Proxy ID is incorrectly filled OR where the Primary Key is missing.  Please see Tech Support if you’re unsure of how to fix the error."

    Public Const ERR_NEG_VALUE_NOT_ALLOWED As Short = 578 '= "The value specified is a negative number and disallowed on the current settings. Please verify the amount you entered (see Settings > Global Settings > Accounting)"
    Public Const ERR_INVALID_TICKET As Short = 579 '= "Invalid Pick/Pack ticket."
    Public Const ERR_INVALID_ITEMS As Short = 580 '= "Invalid selection of items."
    Public Const ERR_INVALID_QBVER_EDIT As Short = 581 '= "Cannot edit input from QuickBooks version prior to QuickBooks_Pro2009."

    Public Const ERR_INVALID_DELETION As Short = 582 ' = "You cannot delete a name that is currently in use.  Please remove the record(s) that are linked to this name before deleting."
    Public Const ERR_CANNOT_EDIT_DEFAULTS As Short = 583 ' = "You cannot edit the default records.  When you start using QuickBooks or its data file, default records are automatically provided for you by our program.  See Help for more details."
    Public Const ERR_NEEDS_BATCH_SHIP As Short = 584 '= "Item validation failed. Please check the following items if they are non-inventoriable, batch control was selected." & vbCrLf & "{0}"
    Public Const ERR_DONT_AUTOFILL As Short = 585 '= "No status more current than '{0}' exists.  Please use a status method that updates this automatically."
    Public Const ERR_FILE_EXIST As Short = 586 ' = "The selected {0} already exists. Please select another {0}."
    Public Const ERR_FILE_CONVERT As Short = 587 ' = "Successfully converted your database. Please run the wizard to attach the database."
    'The following error is now obselete since this no longer exists
    Public Const ERR_SERVER As Short = 588  '= "Please install the Microsoft SQL Server first on this machine or at another machine."
    Public Const ERR_CANNOT_ATTACH As Short = 589  '= "Cannot attach file. Please go through the Attach Wizard. If errors from MSSQL Server persists, please reinstall the MSSQL server component."
    Public Const ERR_FILE_ATTACHED As Short = 590 ' = The database needs to be detached in order to continue. Are you sure you want to detach it from your local machine?
    Public Const ERR_SERVER_MDF_DIFFMACHINE As Short = 591 '= "Please open the MDF or detach/attach your database at the server machine instead (IP:{0})."
    Public Const ERR_NO_SERVER As Short = 592 '"Microsoft Sql Server is not installed. Please refer to the Online Manual before installing [BELVONO_PRODUCT_NAME]"
    Public Const ERR_NO_PROCESSOR As Short = 593 '"Please contact the vendor before applying for credit card processing."
    Public Const ERR_INVALID_DATA As Short = 594 '"Invalid data supplied."
    Public Const ERR_INVALID_RULE As Short = 595 '"The rule you selected is invalid. Please restart the enabling wizard and try again."
    Public Const ERR_GET_TRIAL As Short = 596 '"Please open or create a company to get ready for trial."
    Public Const ERR_GET_MAINTENANCE As Short = 597 '"Working on a maintained activation is limited to standard maintenance."
    Public Const ERR_PARTIAL_PAYMENT As Short = 598 '"A partial payment/credit was already applied to this {0}."
    Public Const ERR_DUP_LOTSER As Short = 599 '"Duplicate lot/serial number. "
    Public Const ERR_TIME_SUBFORM As Short = 600 '"This function cannot be called from a subform."

    ''' <summary>
    ''' Errors of the business objects, raised through RaiseError as the ERR_ code of the same meaning.
    ''' </summary>
    Public Enum AOErrors
        RECORD_NOT_FOUND = ERR_NO_RECORD
        NO_PERMISSION = ERR_USER_LEVEL
        READ_ONLY_PROPERTY = ERR_READONLY
        INVALID_USE_OF_PROPERTY = ERR_READONLY
        INVALID_VAL_FOR_PROPERTY = ERR_INVALID_DATA
        INVALID_DATA = ERR_INVALID_DATA
        AO_InvalidCustomer = ERR_INVALID_NCID
        AO_CantChangeCust = ERR_READONLY
        AO_Read_Only = ERR_READONLY
        AO_PermissionDenied = ERR_USER_LEVEL
        AO_DOCNO_LT_ZERO = ERR_LESS_THAN_ZERO
        AO_DUPLICATE_DOCNO = ERR_DUP_DOCNO
        AO_INVALID_CUST_FOR_SALESREP = ERR_INVALID_SALESREP
        AO_Invalid_Tran_Type = ERR_INVALID_TRANTYPE
        AO_RECEIPT_NO_LINES = ERR_NO_ITEMS
    End Enum

    ''' <summary>
    ''' The message comes from the resource table, keyed by "str" and the number; for example, 530
    ''' reads resource "str530".
    ''' </summary>
    Friend Function GetErrorTextFromResource(ByRef ErrorNum As Integer) As String
        '//////////////////////////////////////////////////////////////////////////////////
        ' Purpose   : Return the error message from resource
        '
        ' Params    : [ErrorNum] Integer value of the error
        '
        ' Date      : 9/16/2009
        '\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\
        On Error GoTo ErrHandler

        ' A missing key makes GetString return Nothing rather than raise, so the fallback text
        ' below is not used for that case.
        Return My.Resources.ResourceManager.GetString("str" & ErrorNum)
ErrHandler:
        ' This is reached only when the lookup itself raised, and it gives a fixed message so the
        ' caller always gets text back.
        If Err.Number Then
            Return "An unknown error has occurred!"
        End If
    End Function

    ''' <summary>
    ''' Logs the error first and then raises it, because Err.Raise leaves this sub and nothing after
    ''' it would run. The raised number is vbObjectError plus ErrorNumber; for example, 530 becomes
    ''' -2147221504 + 530 = -2147220974.
    ''' </summary>
    Public Sub RaiseError(ByRef ErrorNumber As Integer, ByRef Source As String, Optional ByVal sErrDesc As String = "")
        '//////////////////////////////////////////////////////////////////////////////
        ' Purpose   : Write the message to the log file.
        '             Raise an error with the given description.
        '		  
        ' Params    : [ErrorNumber] It can be any valid
        '			  error number between the user defined constants 512-999
        '			  [Source] The source - this can be the function name and the class name. ex. "clsSales.Save()"
        ' Date      : 21 APR 2003
        '\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\

        Dim sDesc As String

        ' When the caller passes no description, the resource text for the number is used, so the
        ' log and the raised error carry the same text.
        If sErrDesc = "" Then
            sDesc = GetErrorTextFromResource(ErrorNumber)
        Else
            sDesc = sErrDesc
        End If

        'Log the error to file
        WriteToLog(ErrorNumber, sDesc, Source)

        ' Raise the error
        Err.Raise(vbObjectError + ErrorNumber, Source, sDesc)
    End Sub

    ''' <summary>
    ''' Appends one tab-separated line per call to a per-day file in the application folder. Any
    ''' failure is swallowed, so logging never raises into the caller, including from RaiseError.
    ''' </summary>
    Public Sub WriteToLog(ByRef ErrNo As Integer, ByRef sErr As String, ByRef sSource As String, Optional ByRef FilePrefix As String = "")
        '//////////////////////////////////////////////////////////////////////////////
        ' Purpose   : Write the error number and description to the file specified by the filepath.
        ' Params    : [FilePrefix] - you can set this value to "clientXXX" where XXX is the client number
        '                            to create and use a file "clientXXX_YYMMDD.txt" instead of "ErrLog_YYMMDD.txt"
        ' Date      : 8/5/2004
        '\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\

        Dim sw As StreamWriter
        Dim sFilePath As String

        Try
            If FilePrefix = "" Then
                ' The "yyMMdd" stamp gives six digits, which starts a new file each day.
                sFilePath = My.Application.Info.DirectoryPath & "\ErrLog_" & Format(Date.Now, "yyMMdd") & ".txt"
            Else
                ' The prefix goes through RemoveChar first, so spaces, slashes, backslashes, dots
                ' and the other stripped characters never reach the file name. For example,
                ' "client 12/A" gives "client12A_yyMMdd.txt".
                sFilePath = My.Application.Info.DirectoryPath & "\" & RemoveChar(FilePrefix) & "_" & Format(Date.Now, "yyMMdd") & ".txt"
            End If
            ' Opening with append True adds to the day's file if it exists and creates it
            ' otherwise.
            sw = New StreamWriter(sFilePath, True)

            ' Columns are time of day, number, description and source, in that order.
            sw.WriteLine(TimeOfDay & vbTab & ErrNo & vbTab & sErr & vbTab & sSource)
        Catch ex As Exception

            'DO NOTHING
        Finally
            ' sw stays Nothing when building the path or opening the file failed, so it is checked
            ' before Close.
            If Not sw Is Nothing Then
                sw.Close()
            End If
            sw = Nothing

        End Try

    End Sub

    ''' <summary>
    ''' Only -2147217873 is rewritten: it gets the in-use delete message, with the original
    ''' description kept after a CR LF. Every other number returns ErrDesc unchanged.
    ''' </summary>
    Public Function GetFriendlyMsg(ByRef ErrNo As Integer, ByRef ErrDesc As String) As String
        '//////////////////////////////////////////////////////////////////////////////
        ' Purpose   : Returns the user-friendly message of the error desc
        ' Params    : [ErrNo] - the error number
        '             [ErrDesc] - the error description
        ' Date      :2/10/2006
        '\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\
        Select Case ErrNo
            Case -2147217873
                GetFriendlyMsg = "This record cannot be deleted because it is in use by another record. Please refer to the following system message for more information: " & Chr(13) & Chr(10) & ErrDesc
            Case Else
                GetFriendlyMsg = ErrDesc
        End Select

    End Function

    ''' <summary>
    ''' Removes spaces, commas, slashes, backslashes, dots, @, *, $ and %. For example, "A, B.C"
    ''' becomes "ABC". Other characters pass through.
    ''' </summary>
    Public Function RemoveChar(ByRef str_Renamed As String) As String
        '//////////////////////////////////////////////////////////////////////////////
        ' Purpose   : Returns the string without special characters
        ' Params    : [str] - string to cut off
        ' Returns   : the new string
        '\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\
        RemoveChar = Trim(Replace(str_Renamed, " ", ""))
        RemoveChar = Replace(RemoveChar, ",", "")
        RemoveChar = Replace(RemoveChar, "/", "")
        RemoveChar = Replace(RemoveChar, "\", "")
        RemoveChar = Replace(RemoveChar, ".", "")
        RemoveChar = Replace(RemoveChar, "@", "")
        RemoveChar = Replace(RemoveChar, "*", "")
        RemoveChar = Replace(RemoveChar, "$", "")
        RemoveChar = Replace(RemoveChar, "%", "")
    End Function

    ''' <summary>
    ''' Rounds the magnitude half up and then restores the sign, so halves go away from zero. With
    ''' banker's rounding, exact halves go to the even neighbour instead. For example, 2.5 at 0
    ''' digits gives 3 normally and 2 with banker's rounding, and -2.5 gives -3. A negative
    ''' NumDigits rounds left of the point; for example, 25 at -1 digits gives 30.
    ''' </summary>
    Public Function Round(ByVal Number As Object, ByVal NumDigits As Long, Optional ByVal UseBankersRounding As Boolean = False) As Double
        '//////////////////////////////////////////////////////////////////////////////
        ' Purpose   : Rounds a number to some specified number of decimal places
        ' Params    : Number - required - Field - The value you want to round.
        '             NumDigits - required - Integer - The number of places to the right of the decimal point.
        ' Returns   : The number rounded to the specified number of decimal places
        '\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\

        Dim Multiplier As Double
        Dim Sign As Integer
        Dim MultNumber

        'Set multiplier
        Multiplier = 10 ^ NumDigits
        ' The sign is taken before Abs, so the half-up step below only ever sees non-negative
        ' values. A zero input has sign 0 and returns 0.
        Sign = Math.Sign(Number)
        Number = Math.Abs(Number)
        ' Adding 0.5 turns truncation into half-up rounding. For example, 0.25 at 1 digit becomes
        ' 2.5 + 0.5 = 3.
        MultNumber = (CDec(Number) * Multiplier) + 0.5

        If UseBankersRounding Then
            ' A whole-number result here means the scaled value ended in exactly .5, which is a
            ' tie.
            If Int(MultNumber) = MultNumber Then
                'the value is a tie, so round it midway to the nearest even number
                If MultNumber Mod 2 = 1 Then
                    MultNumber -= 1
                End If
            End If
        End If

        ' MultNumber is non-negative here, so Int simply drops the fraction, and the sign is
        ' applied afterwards.
        Round = Sign * Int(MultNumber) / Multiplier

    End Function
End Module
