''' <summary>
''' The program's start: a single instance, the tray icon (offline until the status polling sees
''' the DAD) with a menu for each window, the DAD status polling, and the message loop, which
''' ExitApplication ends.
''' </summary>
Module Startup
    Sub Main()
        Application.EnableVisualStyles()
        ' CheckForExistingInstance ends a second copy with Application.Exit, which ends only a
        ' message loop that is already running: so the start runs at the loop's first idle moment.
        AddHandler Application.Idle, AddressOf Start
        Application.Run()
    End Sub

    Private Sub Start(sender As Object, e As EventArgs)
        RemoveHandler Application.Idle, AddressOf Start
        CheckForExistingInstance()

        ' Loaded once each: the status polling compares the tray's icon with these by reference.
        myOnlineIcon = My.Resources.OnlineIcon
        myOfflineIcon = My.Resources.OfflineIcon

        Dim menu As New ContextMenuStrip
        menu.Items.Add("Quick Test", Nothing, AddressOf ShowQuickTest)
        menu.Items.Add("Self Test", Nothing, AddressOf ShowSelfTest)
        menu.Items.Add("Clear Codes", Nothing, AddressOf ShowClearCodes)
        menu.Items.Add("Firmware Update Wizard", Nothing, AddressOf ShowFirmwareWizard)
        menu.Items.Add("Configuration", Nothing, AddressOf ShowConfiguration)
        menu.Items.Add("About", Nothing, AddressOf ShowAbout)
        menu.Items.Add("Exit", Nothing, AddressOf ExitProgram)

        GlobalTray.Icon = myOfflineIcon
        GlobalTray.Text = My.Application.Info.ProductName
        GlobalTray.ContextMenuStrip = menu
        GlobalTray.Visible = True
        ' The process ends with the icon shown (the licence check's End, ExitApplication). Under
        ' Mono its finalizer would then remove it from the finalizer thread, whose X calls can hang
        ' the exit; the icon goes with the process instead.
        GC.SuppressFinalize(GlobalTray)

        StartDADStatusUpdates()
    End Sub

    ''' <summary>
    ''' The menu's Exit: ExitApplication. Works around Mono's WinForms: Application.Exit also closes
    ''' the forms of other threads, such as the licence message that the status polling shows from
    ''' its own thread, and that close from this thread can leave the two threads waiting on each
    ''' other, or the message's End then aborts this thread in the middle of an X call; the runtime's
    ''' shutdown can then wait on a lock the suspended thread holds. So when such a form is about to
    ''' be closed, ExitApplication has done its steps and the process ends there, at once.
    ''' </summary>
    Private Sub ExitProgram(sender As Object, e As EventArgs)
        For Each openForm As Form In Application.OpenForms
            If openForm.InvokeRequired Then AddHandler openForm.FormClosing, Sub() EndProcess(0)
        Next
        ExitApplication()
    End Sub

    ''' <summary>The C runtime's _exit: ends the process without the runtime's shutdown.</summary>
    Private Declare Sub EndProcess Lib "msvcrt" Alias "_exit" (ByVal status As Integer)
End Module
