Option Strict Off
Option Explicit On
Imports AxMSCommLib
''' <summary>
''' Module members are shared across the whole program; gComm is created when the module is first
''' touched.
''' </summary>
Module CommSMSGlobal
	
	'提供外部呼叫使用
	Public gComm As New CommSMS
	
	'Conditional compilation constants
	Public DebugMode As Integer
	
	'Global data
	Public gLanguage As Integer 'LID number for language settings
	
	'Resource based constants
	Public Const gvbUnicode As Integer = &H40
	''' <summary>
	''' Same values as the VB6 StrConv constants vbUnicode (64) and vbFromUnicode (128).
	''' </summary>
	Public Const gvbFromUnicode As Integer = &H80
	
	'あとで重設
	Public gDebug As DebugInfo
	''' <summary>
	''' Structures are value types: copying gBasicSettings or gDebug into a local copies every
	''' field, so edits to the copy do not reach the global.
	''' </summary>
	Public gBasicSettings As BasicSetting
	''' <summary>
	''' The array stays Nothing until dimensioned; its count is held separately in gaSendInfo_l.
	''' </summary>
	Public gaSendInfo() As SendInfo
	Public gaSendInfo_l As Integer
	Public gRetry As Integer
	Public gSuccess As Boolean
	
	Public gSentInfo_l As Integer
	Public gSentInfo() As SendInfo
	
	'Add for ATCommand Debug 2006.09.11
	Public gbRunATCommand As Boolean
	
	'基本設定
	Structure BasicSetting
		Dim IsDefaultTcfFilePath As Boolean 'True:使用預設Tcf檔路徑; False:使用自訂Tcf檔路徑
		Dim DefaultTcfFilePath As String '預設Tcf檔路徑
		Dim TcfFilePath As String 'Tcf檔路徑
		Dim SendGroupName As String '傳送群組
		Dim IsUnicodeSMS As Boolean 'True: Use UnicodeSMS False:PlainText
		Dim SendSMS As String '傳送中文訊息
		Dim IsDisableLogFile As Boolean 'True: Disable Log file.
		Dim LogFilePath As String 'Log file path
		Dim ComPort As Integer 'Comm Port
		Dim CommSetting As String 'Communication Setting (ex: "9600,n,8,1")
		Dim TimeOut As Integer 'TimeOut value
		Dim Retry As Integer 'Retry count
		Dim IsDebugMode As Boolean 'Debug Option
		Dim DebugLogFilePath As String 'Debug Log file path
	End Structure
	
	'Debug訊息
	Structure DebugInfo
		Dim IsDebugMode As Boolean
		Dim dbgFilePath As String
		Dim ATCommand As String
		Dim iPosition As Integer
		Dim TotalSMSCount As Integer
		Dim curSMSCount As Integer
		Dim mySrcGSMString As String
		Dim mySrcGSMString_l As Integer
		Dim mySrcUnicodeString As String
		Dim mySrcUnicodeString_l As Integer
		Dim IsReadSMS As Boolean
		Dim IsSave2LogViewSuccess As Boolean
		Dim IsSave2MDBSuccess As Boolean
		Dim IsDeleteSMSSuccess As Boolean
		Dim Memo As String
		Dim RetryCount As Integer
	End Structure
	
	'SendInfo 傳送資訊
	Structure SendInfo
		Dim Name As String 'Name
		Dim PhoneNo As String 'Phone Number
	End Structure
	
End Module
