' Starts the two stand-ins (not the real servers): the cloud service and the tax authority's
' API, at the addresses and with the credentials that DataSync's own config file names.
Imports System.Threading

Module Program
    Sub Main(args As String())
        Dim configFile As String = If(args.Length > 0, args(0), "src/App.config")
        Dim dataFile As String = If(args.Length > 1, args(1), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SampleData.xml"))
        Dim settings As New StandInSettings(configFile)
        Dim cloud As New CloudService(dataFile)
        cloud.Start(settings.CloudAddress)
        Dim api As New TaxApi(settings.ClientId, settings.ClientSecret)
        api.Start(settings.ApiBaseUrl)
        Console.WriteLine("Cloud service stand-in at " & settings.CloudAddress)
        Console.WriteLine("Tax API stand-in at " & settings.ApiBaseUrl)
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module

''' <summary>
''' The addresses and credentials read from DataSync's config file.
''' </summary>
Public Class StandInSettings
    Public ReadOnly CloudAddress, ApiBaseUrl, ClientId, ClientSecret As String

    Public Sub New(configFile As String)
        Dim config = XDocument.Load(configFile)
        Dim setting = Function(key As String) (From a In config...<appSettings>.<add> Where a.@key = key Select a.@value).First()
        CloudAddress = config...<client>.<endpoint>.@address
        ApiBaseUrl = setting("apiBaseUrl")
        ClientId = setting("clientId")
        ClientSecret = setting("clientSecret")
    End Sub
End Class
