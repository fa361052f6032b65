' COM-creatable application object; GetLastCompanyFile passes the request straight to modConfig.
Option Strict On

Imports VB = Microsoft.VisualBasic

''' <summary>
''' COM clients create this class by the name Application_NET.Application.
''' </summary>
<System.Runtime.InteropServices.ProgId("Application_NET.Application")> _
Public Class Application

    ''' <summary>
    ''' Because Message is ByRef, handlers can rewrite it for the raising code.
    ''' </summary>
    Public Event ActivityMessage(ByRef Message As String)

    Private mTicket As String
    Private Const MODNAME As String = "Application"

    Private Const MAXTRIES As Short = 3

    Private mProductCode As Integer
    Private mSerialNo As Integer
    Private mLicenseCount As Integer
    Private mIsTrial As Boolean
    Private mLicenseDate As Date
    Private mExpDays As Integer
    Private mLicKey As String

    Private mIsRunning As Boolean
    Private mVersion As String
    Private mTries As Short


    ''' <summary>
    ''' Result and any exceptions come straight from modConfig.xGetLastCompanyFile.
    ''' </summary>
    Public Function GetLastCompanyFile() As String
        Return modConfig.xGetLastCompanyFile()
    End Function

End Class
