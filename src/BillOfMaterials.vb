' Models one bill of materials for a parent Item: a header (version, instructions, phantom flag,
' audit fields) plus an owned BOMProcesses list. Processes hold components, and the header
' computes costs by summing them. Margin, markup and price figures also draw on the parent Item.
' Change tracking combines the header's own mHasChanged flag with the process list's flag, and
' Save writes everything in one transaction. It saves the header, re-reads BOMID, removes deleted
' processes and components, saves each process and component in order and re-reads their keys,
' recalculates cost sums, and can then delete the whole BOM.
Imports System.Linq
Imports System.Data
Imports System.Data.SqlClient
Imports NCDataTypes

<System.Serializable(), System.Runtime.InteropServices.ProgId("BillOfMaterials_NET.BillOfMaterials")> _
Public Class BillOfMaterials
    Private Const MODNAME As String = "BillOfMaterials"

    Private mBOMID As Short
    Private mVersion As Short
    Private mInstructions As String
    Private mIsPhantom As Short
    Private mProcesses As BOMProcesses
    Private mCreatedDate As Date
    Private mDateLastModified As Date
    Private mLastModifiedBy As String
    Private mCreatedBy As String
    Private mReadOnly As Boolean
    ''' <summary>
    ''' The report names are copied into this array by the AvailableReports setter, but the getter
    ''' returns this array itself, not a copy.
    ''' </summary>
    Private mReports() As String
    Private mParent As Item
    Private mIsLoaded As Boolean
    Private mIsNew As Boolean
    Private mHasChanged As Boolean
    Private mMarkedForDeletion As Boolean

    ''' <summary>
    ''' While True, setting LastModifiedBy also sets CreatedBy, and Save stamps CreatedDate with the
    ''' current time.
    ''' </summary>
    Friend WriteOnly Property IsNew() As Boolean
        Set(ByVal Value As Boolean)
            mIsNew = Value
        End Set
    End Property
    Friend WriteOnly Property IsLoaded() As Boolean
        Set(ByVal Value As Boolean)
            mIsLoaded = Value
        End Set
    End Property
    ''' <summary>
    ''' Setting this also marks the BOM changed, so Save does not exit early. Save still writes the
    ''' header and processes and then deletes the tblBOM row.
    ''' </summary>
    Friend Property MarkForDeletion() As Boolean
        Get
            Return mMarkedForDeletion
        End Get
        Set(ByVal value As Boolean)
            mMarkedForDeletion = value
            mHasChanged = True
        End Set
    End Property
    Friend Property ID() As Integer
        Get
            ID = mBOMID
        End Get
        Set(ByVal value As Integer)
            mBOMID = value
        End Set
    End Property
    Public Property Parent() As Item
        Get
            Parent = mParent
        End Get
        Set(ByVal value As Item)
            mParent = value
        End Set
    End Property
    ''' <summary>
    ''' ItemName, Price, PriceSave and ItemID all read through the parent Item, so they fail with a
    ''' NullReferenceException until Parent is set.
    ''' </summary>
    Public ReadOnly Property ItemName() As String
        Get
            Return Parent.FullName
        End Get
    End Property
    Public ReadOnly Property Price() As Double
        Get
            Return mParent.Price
        End Get
    End Property
    Public ReadOnly Property PriceSave() As Double
        Get
            Return mParent.PriceSave
        End Get
    End Property
    Public ReadOnly Property ItemID() As Integer
        Get
            Return Parent.ID
        End Get
    End Property
    Public Property Version() As Short
        Get
            Version = mVersion
        End Get
        Set(ByVal Value As Short)
            mVersion = ChangeVal(mIsLoaded, mVersion, Value, mHasChanged)
        End Set
    End Property
    Public Property IsPhantom() As Short
        Get
            IsPhantom = mIsPhantom
        End Get
        Set(ByVal Value As Short)
            mIsPhantom = ChangeVal(mIsLoaded, mIsPhantom, Value, mHasChanged)
        End Set
    End Property
    Public Property Instructions() As String
        Get
            Instructions = mInstructions
        End Get
        Set(ByVal Value As String)

            If CheckFieldLen("Instructions", Value, 4000, MODNAME) Then
                mInstructions = ChangeVal(mIsLoaded, mInstructions, Value, mHasChanged)
            End If
        End Set
    End Property
    Public Property CreatedDate() As Date
        Get
            CreatedDate = mCreatedDate
        End Get
        Set(ByVal Value As Date)
            mCreatedDate = Value
        End Set
    End Property
    Public Property LastModifiedBy() As String
        Get
            LastModifiedBy = mLastModifiedBy
        End Get
        Set(ByVal Value As String)
            ' ChangeVal gets True here instead of mIsLoaded. While the BOM is new, the value is
            ' copied into CreatedBy, so IsNew should be set before this property.
            mLastModifiedBy = ChangeVal(True, mLastModifiedBy, Value, mHasChanged)
            If mIsNew Then
                mCreatedBy = mLastModifiedBy
            End If
        End Set
    End Property
    Public Property CreatedBy() As String
        Get
            CreatedBy = mCreatedBy
        End Get
        Set(ByVal Value As String)
            mCreatedBy = Value
        End Set
    End Property
    Public Property LastModifiedDate() As Date
        Get
            LastModifiedDate = mDateLastModified
        End Get
        Set(ByVal Value As Date)
            mDateLastModified = Value
        End Set
    End Property
    Public ReadOnly Property Processes() As BOMProcesses
        Get
            Processes = mProcesses
        End Get
    End Property
    ''' <summary>
    ''' The getter returns True if either the header or the process list reports a change, and
    ''' otherwise the default False. The setter stores the given value but always clears the process
    ''' list's flag, even when the value is True.
    ''' </summary>
    Public Property HasChanged() As Boolean
        Get
            If mHasChanged Then
                HasChanged = mHasChanged
            ElseIf mProcesses.HasChanged Then
                HasChanged = True
            Else
            End If
        End Get
        Set(ByVal Value As Boolean)
            mHasChanged = Value
            mProcesses.HasChanged = False
        End Set
    End Property
    ''' <summary>
    ''' The cost totals are recomputed on every read by summing over all processes. An empty process
    ''' list gives 0.
    ''' </summary>
    Public ReadOnly Property TotalPartsCost() As Double
        Get
            Dim bp as BOMProcess
            For Each bp in Processes
                TotalPartsCost += bp.PartsCost
            Next
        End Get
    End Property
    Public ReadOnly Property TotalNonPartsCost() As Double
        Get
            Dim bp as BOMProcess
            For Each bp in Processes
                TotalNonPartsCost += bp.NonPartsCost
            Next
        End Get
    End Property
    Public ReadOnly Property TotalCost() As Double
        Get
            Dim bp as BOMProcess
            For Each bp in Processes
                TotalCost += bp.TotalCost
            Next
        End Get
    End Property
    Public ReadOnly Property TotalCostSave() As Double
        Get
            Dim bp
            For	Each bp In Processes
                TotalCostSave = TotalCostSave + bp.TotalCostSave
            Next
        End Get
    End Property
    ''' <summary>
    ''' Example: with Price 100 and TotalCost 60, Margin is 40.
    ''' </summary>
    Public ReadOnly Property Margin() As Double
        Get
            Margin = Price - TotalCost
        End Get
    End Property
    Public ReadOnly Property MarginSave() As Double
        Get
            MarginSave = PriceSave - TotalCostSave
        End Get
    End Property
    ''' <summary>
    ''' The current Margin is divided by PriceSave, not Price. With Margin 40 and PriceSave 100 the
    ''' result is 40. A zero PriceSave returns 0 so there is no division by zero.
    ''' </summary>
    Public ReadOnly Property MarginPercentage() As Double
        Get
            If PriceSave = 0 Then
                MarginPercentage = 0
            Else
            MarginPercentage = System.Math.Round(Margin / PriceSave * 100, 5)
            End If
        End Get
    End Property
    ''' <summary>
    ''' With Margin 40 and TotalCost 60, Markup is 40 / 60 * 100, rounded to 5 decimals, which gives
    ''' 66.66667. A zero cost returns 0. TotalCost is summed more than once per read.
    ''' </summary>
    Public ReadOnly Property Markup() As Double
        Get
            If TotalCost = 0 Then
                Markup = 0
            Else
                Markup = System.Math.Round(Margin / TotalCost * 100, 5)
            End If
        End Get
    End Property
    Public Property AvailableReports() As String()
        Get
            Return mReports
        End Get
        Set(ByVal Value As String())
            ' The setter takes a copy, so later changes to the caller's array do not reach the
            ' BOM. An empty array gives ReDim with upper bound -1, which is an empty array.
            ReDim mReports(Value.Length - 1)
            Array.Copy(Value, mReports, value.Length)
        End Set
    End Property
    Public ReadOnly Property TranType() As NC_TranType
        Get
            Return NC_TranType.NC_TranType_BOM
        End Get
    End Property
    ''' <summary>
    ''' The process list gets a back-reference to this BOM.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        mProcesses = New BOMProcesses
        mProcesses.Parent = Me
    End Sub
    Friend Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    ''' <summary>
    ''' Clear resets to an empty process list and version 1.
    ''' </summary>
    Private Sub Clear()

        mProcesses = Nothing
        mProcesses = New BOMProcesses
        mVersion = 1

    End Sub
    Friend Sub ResetHasChanged(ByRef bValue As Boolean)
        mHasChanged = bValue
        Processes.HasChanged = bValue
    End Sub

    ''' <summary>
    ''' Save returns True at once when nothing changed and the parent Item is not new. When a
    ''' connection is passed in, the caller owns the transaction: it is neither committed nor rolled
    ''' back here, and the connection is not closed.
    ''' </summary>
    Public Function Save(Optional ByVal Conn As SqlConnection = Nothing, Optional ByVal Tran As SqlTransaction = Nothing) As Boolean
        Dim oHelper As SQLHelper = Nothing
        Dim bBeganTrans As Boolean
        Dim bOwnConn As Boolean
        Dim bRetValue As Boolean
        Dim lErrNum As Long
        Dim sErrSrc As String
        Dim sSQL As String
        Dim iBOMProcessNo As Long
        Dim iBOMComponentNo As Long
        Dim fixValueTemp, eMsg As Object
        Dim dsTemp As DataSet
        Dim bp As BOMProcess
        Dim bc As BOMComponent

        Try

            'Check if the BOM has been modified.  If not we can exit
            If HasChanged = False And Parent.IsNew = False Then
                Return True
            End If

            ' Make sure we can save the BOM.
            If Not Me.Validate Then
                Exit Function
            End If

            If Conn Is Nothing Then
                'Create a New SQLHelper object to use for our Transaction
                oHelper = New SQLHelper
                Conn = oHelper.Connection
                ' The transaction name SAVE_BOM matches the name passed to Rollback in the Catch
                ' block.
                Tran = Conn.BeginTransaction("SAVE_BOM")
                bBeganTrans = True
                bOwnConn = True
            Else
                oHelper = New SQLHelper(False)
            End If

            If mIsNew Then
                mCreatedDate = Now
            End If

            ' Save the BOM Header
            sSQL = "exec sp_Save_BOM " & ItemID & ","
            sSQL = sSQL & mVersion & ","
            sSQL = sSQL & FixValue(mInstructions, "String") & ","
            sSQL = sSQL & mIsPhantom & ","
            sSQL = sSQL & FixValue(mCreatedBy, "String") & ","
            sSQL = sSQL & FixField(mCreatedDate, NCFieldType.ncDatetime) & ","
            sSQL = sSQL & FixValue(mLastModifiedBy, "String") & ","
            sSQL = sSQL & FixField(Now, NCFieldType.ncDatetime)
            oHelper.ExecNonQuery(sSQL, Conn, Tran)

            ' Now reaquire the BOMID que we just saved
            sSQL = " select BOMID from tblBOM WHERE ItemID = " & ItemID &
                " AND BOMVer = " & mVersion
            mBOMID = CShort(oHelper.ExecScalar(sSQL, Conn, Tran))


            ' Delete any deleted processes.
            sSQL = ""
            For Each bp In Processes.DeletedItems

                ' Delete the components.
                For Each bc In bp.Components
                    sSQL = sSQL & " exec sp_BOMComponentDelete " & bc.ComponentID & ";"
                Next

                ' Delete the process itself.
                sSQL = sSQL & " delete from tblBOMProcess where BOMProcessID=" & bp.BOMProcessID & ";"
            Next

            If sSQL <> "" Then
                oHelper.ExecNonQuery(sSQL, Conn, Tran)
            End If

            ' Add the BOM Process Objects if any
            For Each bp In Processes

                ' Processes are numbered from 1 in enumeration order, and component numbering
                ' restarts for each process. For example, two processes with 3 and 2 components
                ' become process 1 (components 1 to 3) and process 2 (components 1 to 2).
                iBOMProcessNo = iBOMProcessNo + 1
                iBOMComponentNo = 0

                sSQL = "exec sp_Save_BOMProcess " & mBOMID & "," _
                    & bp.ProcessID & "," _
                    & iBOMProcessNo & "," _
                    & bp.TimeToComplete & ","

                fixValueTemp = cDAL.Ztn(bp.UOM, True, Nothing)


                sSQL = sSQL & fixValueTemp & ","
                ' The existing BOMProcessID is passed last. The key is then re-read by BOMID and
                ' ProcessID, so each ProcessID is expected to occur once per BOM.
                sSQL = sSQL & bp.BOMProcessID
                oHelper.ExecNonQuery(sSQL, Conn, Tran)

                ' Get the Primary Key indentifier for the process record
                sSQL = " SELECT BOMProcessID from tblBOMProcess WHERE BOMID = " _
                    & mBOMID & " AND ProcessID = " & bp.ProcessID
                bp.BOMProcessID = CInt(oHelper.ExecScalar(sSQL, Conn, Tran))

                ' Delete any Deleted components.
                sSQL = ""
                For Each bc In bp.Components.DeletedItems
                    sSQL = sSQL & " EXEC sp_BOMComponentDelete " & bc.ComponentID & ";"
                Next

                If sSQL <> "" Then
                    oHelper.ExecNonQuery(sSQL, Conn, Tran)
                End If

                For Each bc In bp.Components

                    iBOMComponentNo = iBOMComponentNo + 1

                    sSQL = "EXEC sp_Save_BOMComponent " & bp.BOMProcessID & "," _
                        & bc.CompItemID & "," _
                        & iBOMComponentNo & ","

                    fixValueTemp = bc.Description
                    eMsg = FixValue(fixValueTemp, "String")
                    bc.Description = fixValueTemp

                    sSQL = sSQL & eMsg & ","
                    ' The saved quantity comes from GetSaveQty using the component's conversion
                    ' rate and quantity per.
                    sSQL = sSQL & GetSaveQty(bc.ConvRate, bc.QuantityPer) & ","
                    sSQL = sSQL & bc.IsCosted & "," _
                        & bc.ComponentID & "," _
                        & Math.Abs(CShort(bc.IsOneTime))

                    oHelper.ExecNonQuery(sSQL, Conn, Tran)

                    'Get the Primary key identifier for the component record
                    sSQL = " SELECT BOMComponentID FROM tblBOMComponents WHERE CompItemID = " _
                        & bc.CompItemID & " AND BOMProcessID=" & bp.BOMProcessID
                    ' The component key is re-read by CompItemID within the process, so each
                    ' component item is expected once per process.
                    bc.ComponentID = CInt(oHelper.ExecScalar(sSQL, Conn, Tran))

                Next bc

            Next bp

            ' Cost sums are recalculated only after all processes and components are written,
            ' within the same transaction.
            sSQL = "sp_RecalcBOMCostSum " & mBOMID
            oHelper.ExecNonQuery(sSQL, Conn, Tran)

            If mMarkedForDeletion Then
                oHelper.ExecNonQuery("DELETE FROM tblBOM WHERE BOMID = " & mBOMID, Conn, Tran)
            End If

            ' If we began the transaction commit it.
            If bOwnConn Then
                If bBeganTrans Then
                    Tran.Commit()
                    bBeganTrans = False
                End If
            End If

            ' The flags are reset only after every statement succeeded. After an exception they
            ' keep their values, so a later Save tries again.
            bRetValue = True
            mIsNew = False
            mMarkedForDeletion = False
            ResetHasChanged(False)

        Catch ex As Exception
            ' Save the error information.
            If lErrNum = 0 Then
                ' Inside the Catch block, Err reflects the caught exception, and lErrNum is still
                ' 0 at this point.
                sErrSrc = Err.Description
                lErrNum = Err.Number - vbObjectError
            End If

            ' If we began the transaction, rollback.
            If bOwnConn Then
                If bBeganTrans Then
                    Tran.Rollback("SAVE_BOM")
                    bBeganTrans = False
                End If
            End If

            ' Raise the error.
            Throw ex
        Finally
            bp = Nothing
            bc = Nothing
            dsTemp = Nothing
            ' Cleanup the Data Access Object
            If bOwnConn Then
                If Not IsNothing(oHelper) Then
                    oHelper.CloseConnection()
                End If
            End If
        End Try
        Return bRetValue
    End Function
    ''' <summary>
    ''' An empty process list is reported through RaiseError with code 534. Otherwise the method
    ''' returns True.
    ''' </summary>
    Friend Function Validate() As Boolean
        If Processes.Count = 0 Then
            Call RaiseError(534, "BillOfMaterials:Validate_BillOfMaterials", "You must have a least one step or process.")
        End If
        Return True
    End Function
    ''' <summary>
    ''' HasOneComponent returns True at the first process that has any component, and the default
    ''' False when none has one or the list is empty.
    ''' </summary>
    Private Function HasOneComponent() As Boolean
        Dim bp As BOMProcess

        For Each bp In Processes
            If bp.Components.Count > 0 Then
                HasOneComponent = True
                Exit For
            End If
        Next

    End Function
    ''' <summary>
    ''' Each source process is passed to Processes.CloneHelper. DeletedItems is reassigned from the
    ''' source on every pass, so an empty source leaves it unchanged.
    ''' </summary>
    Friend Sub CloneHelper(ByRef BOMProcs As BOMProcesses)
        Dim bp As BOMProcess

        For Each bp In BOMProcs
            Processes.CloneHelper(bp)
            Processes.DeletedItems = BOMProcs.DeletedItems
        Next
    End Sub
End Class
