Imports SuperULISAServiceDll.SuperULISADll

''' <summary>
''' Service wrapper. Start and stop requests go straight to the SuperULISA instance that this object
''' owns.
''' </summary>
Public Class SuperULISAService

    Inherits System.ServiceProcess.ServiceBase

#Region " Component Designer generated code "

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        '
        'SuperULISAService
        '
        Me.ServiceName = "SuperULISAService"

    End Sub

#End Region

    ''' <summary>
    ''' Created once with the service object, so the same instance gets both the start call and the
    ''' stop call.
    ''' </summary>
    Dim cExecution As SuperULISA = New SuperULISA()

    'The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()

        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ServicesToRun = New System.ServiceProcess.ServiceBase() {New SuperULISAService()}

        ' Blocks until the service stops. The service control manager calls OnStart and OnStop
        ' while this runs.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)


    End Sub

    ''' <summary>
    ''' Starts service execution
    ''' </summary>
    ''' <param name="args">Start arguments</param>
    Protected Overrides Sub OnStart(ByVal args() As String)
        cExecution.StartExecution()
    End Sub

    ''' <summary>
    ''' Stops service execution
    ''' </summary>
    Protected Overrides Sub OnStop()
        cExecution.StopExecution()
    End Sub

End Class
