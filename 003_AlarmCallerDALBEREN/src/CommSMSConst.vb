' Declares the GSM-coded copies of reply fragments and markers. The CommSMS constructor fills them
' in once, IsPackageEnough compares some of them against modem replies, and one holds the
' character that ends an SMS body.
Partial Public Class CommSMS
#Region "GsmASCIICode Const"
    Private m_GSMvbCrLf As String
    Private m_GSMComma As String
    Private m_GSMOKCrLf As String
    Private m_GSMError As String
    Private m_GSMDquote As String

    Private m_GSMRecRead As String
    Private m_GSMRecUnRead As String
    Private m_GSMRead As String
    Private m_GSMUnread As String
    Private m_GSMSTO As String
    Private m_GSMCPMS As String
    Private m_GSMCPIN As String
    Private m_GSMCMGR As String

    Private m_GSMREADYCrlf As String
    Private m_GSMGreater As String
    Private CtrlZ As String

#End Region
End Class
