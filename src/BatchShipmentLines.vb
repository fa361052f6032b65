' Keeps a list of BatchShipmentLine objects in a Visual Basic Collection and lets callers walk it
' with For Each and read its size. Lines come from one of two factory methods, which build, fill
' and append a line and hand it back. AddNewBatchLine stores lines without a key, while
' AddBatchLine keys each line by its ID.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports NCDataTypes

<System.Runtime.InteropServices.ProgId("BatchShipmentLines_NET.BatchShipmentLines")> Public Class BatchShipmentLines
    Implements System.Collections.IEnumerable
	'**********************************************************************************
	' BatchShipmentLines - A collection class that contains a list of BatchShipmentLine objects.
	'**********************************************************************************

	Private Const MODNAME As String = "BatchShipmentLines"
    Private mLines As Collection
	'
	' Class Initialization and Termination Here
	'
    Private Sub Class_Initialize_Renamed()
        mLines = New Collection
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
	Private Sub Class_Terminate_Renamed()

		'-- Destroy collection.
		mLines = Nothing
		
	End Sub
	''' <summary>
	''' On garbage collection, Finalize runs Class_Terminate_Renamed to drop the collection
	''' reference before the base finalizer runs.
	''' </summary>
	Protected Overrides Sub Finalize()
		Class_Terminate_Renamed()
		MyBase.Finalize()
	End Sub
	
	''' <summary>
	''' The line is added without a key, so repeated calls with the same values give separate
	''' entries. None of the ByRef arguments is changed.
	''' </summary>
	Public Function AddNewBatchLine(ByRef SOID As Integer, ByRef ShipDate As Date, ByRef ShiptoID As Integer, ByRef ShipFromID As Integer, ByRef StatusCode As BatchLineStatusCode, Optional ByRef SDID As Integer = 0, Optional ByRef errMsg As String = "") As BatchShipmentLine
		Dim objLine As BatchShipmentLine
		objLine = New BatchShipmentLine
		
        objLine.SOID = SOID
		objLine.ShipDate = ShipDate
		objLine.ShiptoID = ShiptoID
		objLine.ShipFromID = ShipFromID
		objLine.StatusCode = StatusCode
		objLine.SDID = SDID
		objLine.ErrorMessage = errMsg

		mLines.Add(objLine)
		AddNewBatchLine = objLine
		
	End Function

	Public Function AddBatchLine(ByRef ID As String, ByRef SOID As Integer, ByRef ShipDate As Date, ByRef ShiptoID As Integer, ByRef ShipTo As String, ByRef ShipFromID As Integer, ByRef ShipFrom As String, ByRef Customer As String, ByRef StatusCode As BatchLineStatusCode) As BatchShipmentLine
		Dim objLine As BatchShipmentLine
		
		objLine = New BatchShipmentLine
		
		objLine.ID = ID
        objLine.SOID = SOID
		objLine.ShipDate = ShipDate
		objLine.ShiptoID = ShiptoID
		objLine.ShipTo = ShipTo
		objLine.ShipFromID = ShipFromID
		objLine.ShipFrom = ShipFrom
		objLine.Customer = Customer
		objLine.StatusCode = StatusCode
		
		' The line's ID becomes the collection key, so adding a second line with an ID that is
		' already present makes Collection.Add throw and the line is not stored.
		mLines.Add(objLine, objLine.ID)
		AddBatchLine = objLine

	End Function
	
	Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
		GetEnumerator = mLines.GetEnumerator
	End Function
	
	''' <summary>
	''' The collection's Integer count is narrowed to Short on return.
	''' </summary>
	Public ReadOnly Property LineCount() As Short
		Get
			LineCount = mLines.Count
		End Get
	End Property
End Class
