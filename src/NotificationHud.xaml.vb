' Shows a brief notification window centered near the top of the primary screen, borderless and
' kept out of the taskbar. It fades in over 400 ms. A DispatcherTimer ticks once after four
' seconds, and that tick fades the window out over 600 ms and closes it when the fade finishes.
' ShowHud builds the window on the HealthCheckWindow dispatcher if there is one, else on the
' application's dispatcher, else on the calling thread.
Imports System.Windows
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports System.Windows.Interop
Imports System.Runtime.InteropServices
Imports System.Diagnostics

Partial Public Class NotificationHud
    Inherits Window

    Private _timer As DispatcherTimer
    <DllImport("user32.dll")>
    Private Shared Function SetWindowPos(ByVal hWnd As IntPtr, ByVal hWndInsertAfter As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal uFlags As UInteger) As Boolean
    End Function

    Private Shared ReadOnly HWND_TOPMOST As New IntPtr(-1)
    Private Const SWP_NOMOVE As UInteger = &H2
    Private Const SWP_NOSIZE As UInteger = &H1

    Public Sub New(title As String, message As String, type As String)
        InitializeComponent()
        TxtTitle.Text = title.ToUpper()
        TxtMsg.Text = message

        ' Borderless, transparent window kept out of the taskbar
        Me.ShowInTaskbar = False
        Me.WindowStyle = WindowStyle.None
        ' AllowsTransparency can only be set before the window is shown, which is why it is set in
        ' the constructor.
        Me.AllowsTransparency = True

        ' Attempt to position at top center of screen
        Dim screenWidth = SystemParameters.PrimaryScreenWidth
        ' For example, a 1920-wide screen and a Width of 400 give Left = (1920 - 400) / 2 = 760.
        Me.Left = (screenWidth - Me.Width) / 2
        Me.Top = 30

        ' Fade In Animation
        Me.Opacity = 0
        ' The animation sets only a target value, so it starts from the Opacity of 0 set just
        ' above.
        Dim fadeIn As New DoubleAnimation(1, TimeSpan.FromMilliseconds(400))
        Me.BeginAnimation(OpacityProperty, fadeIn)

        ' 4-second auto-dismissal
        _timer = New DispatcherTimer()
        _timer.Interval = TimeSpan.FromSeconds(4)
        AddHandler _timer.Tick, AddressOf OnTimerTick
        _timer.Start()
    End Sub

    Protected Overrides Sub OnSourceInitialized(e As EventArgs)
        MyBase.OnSourceInitialized(e)
        ' Attempt to link to Revit Window handle
        Dim interopHelper = New WindowInteropHelper(Me)
        Dim currentProcess = Process.GetCurrentProcess()
        ' MainWindowHandle is zero when the process has no main window, and the HUD is then left
        ' without an owner.
        If currentProcess IsNot Nothing AndAlso currentProcess.MainWindowHandle <> IntPtr.Zero Then
            interopHelper.Owner = currentProcess.MainWindowHandle
        End If
    End Sub

    Private Sub OnTimerTick(sender As Object, e As EventArgs)
        ' Stopping the timer first makes the fade-out start only once.
        _timer.Stop()
        Dim fadeOut As New DoubleAnimation(0, TimeSpan.FromMilliseconds(600))
        AddHandler fadeOut.Completed, Sub() Me.Close()
        Me.BeginAnimation(OpacityProperty, fadeOut)
    End Sub

    Public Shared Sub ShowHud(title As String, message As String, type As String)
        Dim action As Action = Sub()
                                   Try
                                       Dim hud = New NotificationHud(title, message, type)
                                       hud.Show()
                                   Catch ex As Exception
                                       ' LOG TO FILE
                                       Try
                                           Dim logPath = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), "HUD_Error.txt")
                                           ' The file is overwritten each time, and any failure of
                                           ' this write is ignored.
                                           System.IO.File.WriteAllText(logPath, ex.ToString())
                                       Catch
                                       End Try
                                   End Try
                               End Sub
        If HealthCheckWindow.Instance IsNot Nothing Then
            ' BeginInvoke queues the work and returns at once, so the caller never waits for the
            ' window to appear.
            HealthCheckWindow.Instance.Dispatcher.BeginInvoke(action)
        ElseIf Application.Current IsNot Nothing Then
            Application.Current.Dispatcher.BeginInvoke(action)
        Else
            action()
        End If
    End Sub

End Class
