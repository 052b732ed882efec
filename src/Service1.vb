Imports System.ServiceProcess
Imports System.Timers
Imports System.Data.SqlClient
Imports System.Threading

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class Service1
    Inherits System.ServiceProcess.ServiceBase
    Private EventLog1 As System.Diagnostics.EventLog
    Private WithEvents myTimer As New System.Timers.Timer()
    Dim oTimer As System.Threading.Timer
    Private _dtStartDate As Date

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub


#Region "service"

    ''' <summary>
    ''' Any exception here is logged and swallowed, so the service still reports as started even if
    ''' the timer was never switched on.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        Try
            _isStart = True

            Utility.SaveEventLogFile("Services Start", "")

            _dtStartDate = Date.Now()

            'Note: If myTimer.Interval is 0, the Timer will never raise the Elapsed event.
            myTimer.Interval = 10000  'Timer set to raise the Elapsed event every 10 seconds.
            ' Setting Enabled to True already starts the timer, and Start does the same, so the
            ' two lines together start it only once.
            myTimer.Enabled = True
            myTimer.Start()
        Catch ex As Exception
            Utility.SaveEventLogFile("OnStart - " & ex.Message, "")
        End Try

    End Sub
    ''' <summary>
    ''' Disabling the timer stops new Elapsed events, but a handler that is already running is not
    ''' waited for before the stop is logged.
    ''' </summary>
    Protected Overrides Sub OnStop()

        _isStart = False

        myTimer.Enabled = False

        Utility.SaveEventLogFile("Services Stop", "")

    End Sub
    ''' <summary>
    ''' Each tick runs one send pass with the timer off, so passes never overlap; the timer comes
    ''' back on only while the service is still started.
    ''' </summary>
    Private Sub myTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles myTimer.Elapsed
        myTimer.Enabled = False
        Func_SendInvoice()
        myTimer.Enabled = _isStart
    End Sub
#End Region

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <MTAThread()>
    <System.Diagnostics.DebuggerNonUserCode()>
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' This process hosts only this one service, and Run blocks until it stops.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  Do not modify it
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Me.ServiceName = "Service1"
    End Sub

End Class
