' Application-wide settings that the rest of the program reads as public module fields. Each value
' comes from appSettings when the module is first used, and a missing key leaves its field
' Nothing.
Imports System.Configuration

Module Module1
    Public _apiBaseUrl As String = ConfigurationManager.AppSettings("apiBaseUrl")
    Public _idSrvBaseUrl As String = ConfigurationManager.AppSettings("idSrvBaseUrl")
    Public _clientId As String = ConfigurationManager.AppSettings("clientId")
    Public _clientSecret As String = ConfigurationManager.AppSettings("clientSecret")
    Public _rootD As String = ConfigurationManager.AppSettings("rootD")
    Public _rootA As String = ConfigurationManager.AppSettings("rootA")
    Public _rootB As String = ConfigurationManager.AppSettings("rootB")
    ''' <summary>
    ''' This flag is not read from configuration; it starts False and is changed only by code
    ''' elsewhere.
    ''' </summary>
    Public _isStart As Boolean = False
    Public _InvoiceTypeCode As String = ConfigurationManager.AppSettings("InvoiceTypeCode")
    Public _InvoiceTypeVersion As String = ConfigurationManager.AppSettings("InvoiceTypeVersion")
    ''' <summary>
    ''' _Duration is kept as text, so callers must parse it before using it as a number.
    ''' </summary>
    Public _Duration As String = ConfigurationManager.AppSettings("Duration")
    ''' <summary>
    ''' _SampleInv starts empty and is also not taken from configuration.
    ''' </summary>
    Public _SampleInv As String = ""
    Public _apiBaseUrl_portal As String = ConfigurationManager.AppSettings("apiBaseUrl_portal")
End Module
