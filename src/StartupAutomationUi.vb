Option Strict On
Option Explicit On

Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

''' <summary>
''' Borderless black form at 55% opacity that sizes itself to another window's screen rectangle. It
''' reads that rectangle once when first shown and then again on every timer tick until closed.
''' </summary>
Friend NotInheritable Class UccncInteractionOverlayForm
    Inherits Form

    ''' <summary>
    ''' Handle of the window whose rectangle is copied; fixed for the form's lifetime. A zero handle
    ''' makes every bounds update return without doing anything.
    ''' </summary>
    Private ReadOnly _hostWindowHandle As IntPtr
    ''' <summary>
    ''' Windows Forms timer, so Tick is raised on the UI thread and the handler can set Bounds
    ''' directly. Created in the constructor, started in OnShown, and stopped and disposed in
    ''' OnFormClosed.
    ''' </summary>
    Private ReadOnly _followTimer As Timer

    Public Sub New(hostWindowHandle As IntPtr)
        _hostWindowHandle = hostWindowHandle

        ' At 100 ms, a host move or resize is reflected within about one tick, so the overlay
        ' trails the host slightly while it is being dragged.
        _followTimer = New Timer() With {
            .Interval = 100
        }
        AddHandler _followTimer.Tick, AddressOf Me.HandleFollowTimerTick

        Me.FormBorderStyle = FormBorderStyle.None
        Me.StartPosition = FormStartPosition.Manual
        Me.ShowInTaskbar = False
        Me.ShowIcon = False
        Me.ControlBox = False
        ' Not topmost, so the overlay can be covered by other windows like any ordinary window.
        Me.TopMost = False
        Me.BackColor = Color.Black
        ' The black background at partial opacity dims the host area rather than hiding it.
        Me.Opacity = 0.55
    End Sub

    ''' <summary>
    ''' Returning True lets Show display the overlay without taking focus from the window the user
    ''' is working in.
    ''' </summary>
    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            ' The two extra flags are OR'd onto the base ex-style, so the styles Form computes for
            ' itself are kept. This getter is read whenever the window handle is created, so the
            ' flags apply from the first show.
            Dim createParameters As CreateParams = MyBase.CreateParams
            createParameters.ExStyle = createParameters.ExStyle Or &H80 Or &H8000000
            Return createParameters
        End Get
    End Property

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        ' Bounds are synced before the timer starts, so the first visible frame already covers the
        ' host instead of waiting one interval.
        UpdateBoundsFromHostWindow()
        _followTimer.Start()
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' Teardown sits in a Try with an empty Catch so that a failure here cannot stop the base
        ' OnFormClosed from running. The handler is removed before Dispose so no further Tick
        ' reaches the closed form.
        Try
            _followTimer.Stop()
            RemoveHandler _followTimer.Tick, AddressOf Me.HandleFollowTimerTick
            _followTimer.Dispose()
        Catch
        End Try

        MyBase.OnFormClosed(e)
    End Sub

    Private Sub HandleFollowTimerTick(sender As Object, e As EventArgs)
        UpdateBoundsFromHostWindow()
    End Sub

    ''' <summary>
    ''' Leaves the current bounds untouched when the handle is zero, when GetWindowRect fails (for
    ''' example if the host window no longer exists), or when the computed size is not positive.
    ''' Example: a host rect of 300,300 to 300,300 gives width 0, so the overlay keeps its previous
    ''' position.
    ''' </summary>
    Private Sub UpdateBoundsFromHostWindow()
        Dim hostRect As RECT

        If _hostWindowHandle = IntPtr.Zero Then
            Return
        End If

        If Not GetWindowRect(_hostWindowHandle, hostRect) Then
            Return
        End If

        ' The overlay covers the host's own rect. Example: host rect 200,100 to 1400,900 gives
        ' bounds 200,100,1200,800.
        Dim targetWidth As Integer = hostRect.Right - hostRect.Left
        Dim targetHeight As Integer = hostRect.Bottom - hostRect.Top

        If targetWidth <= 0 OrElse targetHeight <= 0 Then
            Return
        End If

        Dim targetBounds = New Rectangle(hostRect.Left, hostRect.Top, targetWidth, targetHeight)
        ' Assigning only on change avoids a move and resize ten times a second while the host is
        ' still.
        If Me.Bounds <> targetBounds Then
            Me.Bounds = targetBounds
        End If
    End Sub

    ''' <summary>
    ''' Sequential layout makes the four 32-bit fields match the order GetWindowRect fills: left,
    ''' top, right, bottom. Right and Bottom are edge coordinates, not sizes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    ''' <summary>
    ''' ByRef lets the native call write into the caller's RECT. A False return leaves that value
    ''' unusable, which is why the caller stops on failure.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function GetWindowRect(hWnd As IntPtr, ByRef lpRect As RECT) As Boolean
    End Function

End Class

''' <summary>
''' Always-on-top checklist with two steps, Reset and Home All, plus a Skip button. The buttons only
''' invoke the callbacks passed in; step status changes only when the owner calls
''' UpdateChecklistState. The user cannot close the window, and only CloseChecklistWindowSafe lets
''' it close.
''' </summary>
Public NotInheritable Class StartupChecklistGateForm
    Inherits Form

    ''' <summary>
    ''' Callbacks supplied by the owner. Any of them may be Nothing, in which case its button does
    ''' nothing.
    ''' </summary>
    Private ReadOnly _requestResetAction As Action
    Private ReadOnly _requestHomeAllAction As Action
    Private ReadOnly _requestSkipAction As Action

    Private ReadOnly _instructionLabel As Label
    Private ReadOnly _stepsPanel As RoundedBorderPanel
    Private ReadOnly _resetStepNumberLabel As Label
    Private ReadOnly _resetStatusLabel As Label
    Private ReadOnly _resetActionButton As Button
    Private ReadOnly _homeAllStepNumberLabel As Label
    Private ReadOnly _homeAllStatusLabel As Label
    Private ReadOnly _homeAllActionButton As Button
    Private ReadOnly _skipSeparatorLine As Label
    Private ReadOnly _skipActionButton As Button
    Private ReadOnly _detailLabel As Label
    ''' <summary>
    ''' Read by OnFormClosing. It is False from construction, is set True only by
    ''' CloseChecklistWindowSafe, and is never cleared.
    ''' </summary>
    Private _allowClose As Boolean

    Public Sub New(requestReset As Action, requestHomeAll As Action, requestSkip As Action)
        _allowClose = False
        _requestResetAction = requestReset
        _requestHomeAllAction = requestHomeAll
        _requestSkipAction = requestSkip

        _instructionLabel = New Label()
        _stepsPanel = New RoundedBorderPanel()
        _resetStepNumberLabel = New Label()
        _resetStatusLabel = New Label()
        _resetActionButton = New Button()
        _homeAllStepNumberLabel = New Label()
        _homeAllStatusLabel = New Label()
        _homeAllActionButton = New Button()
        _skipSeparatorLine = New Label()
        _skipActionButton = New Button()
        _detailLabel = New Label()

        Me.Text = "Selnenex CNC Operations Checklist"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.Width = 560
        Me.Height = 252
        ' Equal minimum and maximum sizes, together with FixedDialog, pin the window at 560x252 so
        ' the fixed control coordinates below stay in place.
        Me.MinimumSize = New Size(560, 252)
        Me.MaximumSize = New Size(560, 252)
        Me.ShowInTaskbar = False
        Me.ShowIcon = False
        ' With no control box there is no title-bar close button; other close attempts are
        ' cancelled in OnFormClosing.
        Me.ControlBox = False
        Me.MinimizeBox = False
        Me.MaximizeBox = False
        Me.TopMost = True

        _instructionLabel.AutoSize = False
        _instructionLabel.Location = New Point(18, 12)
        _instructionLabel.Size = New Size(524, 28)
        _instructionLabel.Font = New Font("Segoe UI", 10, FontStyle.Regular)
        _instructionLabel.Text = "Operations checklist: complete Reset then Home All, or Skip to continue."
        Me.Controls.Add(_instructionLabel)

        ' Step-row controls are positioned relative to this panel: row 1 occupies roughly y 4 to
        ' 36 and row 2 roughly y 50 to 86, inside the panel's 96-pixel height.
        _stepsPanel.Location = New Point(18, 46)
        _stepsPanel.Size = New Size(524, 96)
        _stepsPanel.BackColor = Color.FromArgb(248, 248, 248)
        _stepsPanel.BorderColor = Color.FromArgb(120, 120, 120)
        _stepsPanel.BorderThickness = 1
        _stepsPanel.CornerRadius = 10
        Me.Controls.Add(_stepsPanel)

        _resetStepNumberLabel.AutoSize = False
        _resetStepNumberLabel.Location = New Point(14, 4)
        _resetStepNumberLabel.Size = New Size(30, 30)
        _resetStepNumberLabel.Font = New Font("Segoe UI", 15, FontStyle.Bold)
        _resetStepNumberLabel.Text = "1"
        _resetStepNumberLabel.TextAlign = ContentAlignment.MiddleCenter
        _stepsPanel.Controls.Add(_resetStepNumberLabel)

        _resetStatusLabel.AutoSize = False
        _resetStatusLabel.Location = New Point(54, 10)
        _resetStatusLabel.Size = New Size(320, 24)
        _resetStatusLabel.Font = New Font("Segoe UI", 11, FontStyle.Bold)
        _resetStatusLabel.TextAlign = ContentAlignment.MiddleLeft
        _stepsPanel.Controls.Add(_resetStatusLabel)

        _resetActionButton.Location = New Point(390, 8)
        _resetActionButton.Size = New Size(120, 28)
        _resetActionButton.Text = "Reset"
        AddHandler _resetActionButton.Click, AddressOf Me.HandleResetActionButtonClick
        _stepsPanel.Controls.Add(_resetActionButton)

        _homeAllStepNumberLabel.AutoSize = False
        _homeAllStepNumberLabel.Location = New Point(14, 50)
        _homeAllStepNumberLabel.Size = New Size(30, 30)
        _homeAllStepNumberLabel.Font = New Font("Segoe UI", 15, FontStyle.Bold)
        _homeAllStepNumberLabel.Text = "2"
        _homeAllStepNumberLabel.TextAlign = ContentAlignment.MiddleCenter
        _stepsPanel.Controls.Add(_homeAllStepNumberLabel)

        _homeAllStatusLabel.AutoSize = False
        _homeAllStatusLabel.Location = New Point(54, 56)
        _homeAllStatusLabel.Size = New Size(320, 24)
        _homeAllStatusLabel.Font = New Font("Segoe UI", 11, FontStyle.Bold)
        _homeAllStatusLabel.TextAlign = ContentAlignment.MiddleLeft
        _stepsPanel.Controls.Add(_homeAllStatusLabel)

        _homeAllActionButton.Location = New Point(390, 54)
        _homeAllActionButton.Size = New Size(120, 28)
        _homeAllActionButton.Text = "Home All"
        AddHandler _homeAllActionButton.Click, AddressOf Me.HandleHomeAllActionButtonClick
        _stepsPanel.Controls.Add(_homeAllActionButton)

        _skipSeparatorLine.AutoSize = False
        _skipSeparatorLine.Location = New Point(18, 176)
        _skipSeparatorLine.Size = New Size(524, 2)
        _skipSeparatorLine.BorderStyle = BorderStyle.Fixed3D
        Me.Controls.Add(_skipSeparatorLine)

        _skipActionButton.Location = New Point(422, 184)
        _skipActionButton.Size = New Size(120, 28)
        _skipActionButton.Text = "Skip"
        AddHandler _skipActionButton.Click, AddressOf Me.HandleSkipActionButtonClick
        Me.Controls.Add(_skipActionButton)

        _detailLabel.AutoSize = False
        _detailLabel.Location = New Point(18, 148)
        _detailLabel.Size = New Size(394, 30)
        _detailLabel.Font = New Font("Segoe UI", 9, FontStyle.Regular)
        _detailLabel.Text = "Waiting for Reset."
        Me.Controls.Add(_detailLabel)

        ' Initial state shows both steps as Pending in red, so the status labels are never blank.
        UpdateChecklistState(False, False, "Waiting for Reset.")
    End Sub

    ''' <summary>
    ''' Callable from any thread. Off the UI thread it queues itself through BeginInvoke with the
    ''' same arguments and returns at once, so the update is applied later. Example: (True, False,
    ''' Nothing) gives "Reset Completed" in green, "Home All Pending" in red, and an empty detail
    ''' line.
    ''' </summary>
    Public Sub UpdateChecklistState(resetPressed As Boolean, homeAllPressed As Boolean, detailText As String)
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(Of Boolean, Boolean, String)(AddressOf Me.UpdateChecklistState), resetPressed, homeAllPressed, detailText)
            Return
        End If

        ApplyStepLabel(_resetStatusLabel, "Reset", resetPressed)
        ApplyStepLabel(_homeAllStatusLabel, "Home All", homeAllPressed)
        _detailLabel.Text = If(String.IsNullOrEmpty(detailText), String.Empty, detailText)
    End Sub

    ''' <summary>
    ''' A minimized form is first restored to Normal. Bringing it to the front and activating it
    ''' happen only when it is visible; a hidden form is not shown.
    ''' </summary>
    Public Sub EnsureVisibleForeground()
        If Me.InvokeRequired Then
            Me.BeginInvoke(New MethodInvoker(AddressOf Me.EnsureVisibleForeground))
            Return
        End If

        If Me.WindowState = FormWindowState.Minimized Then
            Me.WindowState = FormWindowState.Normal
        End If

        If Me.Visible Then
            Me.BringToFront()
            Me.Activate()
        End If
    End Sub

    ''' <summary>
    ''' This is the only path that lets the form close. The flag is set on the UI thread immediately
    ''' before Close, so OnFormClosing sees it.
    ''' </summary>
    Public Sub CloseChecklistWindowSafe()
        If Me.InvokeRequired Then
            Me.BeginInvoke(New MethodInvoker(AddressOf Me.CloseChecklistWindowSafe))
            Return
        End If

        _allowClose = True
        Me.Close()
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Every close attempt before CloseChecklistWindowSafe, whatever its CloseReason, is
        ' cancelled and the window is pushed back to the foreground.
        If Not _allowClose Then
            e.Cancel = True
            EnsureVisibleForeground()
            Return
        End If

        MyBase.OnFormClosing(e)
    End Sub

    ''' <summary>
    ''' Exceptions from the callback are swallowed so that a failing owner action leaves the
    ''' checklist open. This handler does not change any status; the owner reports progress through
    ''' UpdateChecklistState.
    ''' </summary>
    Private Sub HandleResetActionButtonClick(sender As Object, e As EventArgs)
        Try
            If _requestResetAction IsNot Nothing Then
                _requestResetAction.Invoke()
            End If
        Catch
        End Try
    End Sub

    Private Sub HandleHomeAllActionButtonClick(sender As Object, e As EventArgs)
        Try
            If _requestHomeAllAction IsNot Nothing Then
                _requestHomeAllAction.Invoke()
            End If
        Catch
        End Try
    End Sub

    Private Sub HandleSkipActionButtonClick(sender As Object, e As EventArgs)
        Try
            If _requestSkipAction IsNot Nothing Then
                _requestSkipAction.Invoke()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Example: ("Home All", True) gives "Home All Completed" in green (0,170,0); ("Home All",
    ''' False) gives "Home All Pending" in red (220,20,60).
    ''' </summary>
    Private Shared Sub ApplyStepLabel(targetLabel As Label, stepName As String, isComplete As Boolean)
        If targetLabel Is Nothing Then
            Return
        End If

        If isComplete Then
            targetLabel.Text = stepName & " Completed"
            targetLabel.ForeColor = Color.FromArgb(0, 170, 0)
            Return
        End If

        targetLabel.Text = stepName & " Pending"
        targetLabel.ForeColor = Color.FromArgb(220, 20, 60)
    End Sub

End Class

''' <summary>
''' Simple welcome dialog showing a version string. Unlike the checklist, it appears in the taskbar,
''' can be minimized, and closes normally.
''' </summary>
Public NotInheritable Class StartupWelcomeWindow
    Inherits Form

    Private ReadOnly _messageLabel As Label

    Public Sub New(versionLabel As String)
        _messageLabel = New Label()

        Me.Text = "Selnenex CNC Plugin Welcome"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.Width = 440
        Me.Height = 220
        Me.MinimizeBox = True
        Me.MaximizeBox = False
        Me.ShowInTaskbar = True
        Me.TopMost = True

        Dim titleLabel = New Label()
        titleLabel.AutoSize = True
        titleLabel.Font = New Font("Segoe UI", 12, FontStyle.Bold)
        titleLabel.Location = New Point(20, 20)
        titleLabel.Text = "Selnenex CNC Plugin"
        Me.Controls.Add(titleLabel)

        _messageLabel.AutoSize = False
        _messageLabel.Location = New Point(20, 60)
        _messageLabel.Size = New Size(390, 56)
        _messageLabel.Font = New Font("Segoe UI", 10, FontStyle.Regular)
        ' The version text is concatenated as given; Nothing or an empty string yields "(v)".
        _messageLabel.Text = "Welcome to Selnenex CNC Plugin (v" & versionLabel & ")."
        Me.Controls.Add(_messageLabel)

        Dim hintLabel = New Label()
        hintLabel.AutoSize = False
        hintLabel.Location = New Point(20, 114)
        hintLabel.Size = New Size(390, 24)
        hintLabel.Text = "This window can be reopened from the taskbar."
        Me.Controls.Add(hintLabel)

        Dim closeButton = New Button()
        closeButton.Text = "Close"
        closeButton.Size = New Size(88, 30)
        closeButton.Location = New Point(322, 148)
        AddHandler closeButton.Click, AddressOf Me.HandleCloseClick
        Me.Controls.Add(closeButton)
    End Sub

    ''' <summary>
    ''' There is no close guard here, so both this button and the title-bar close button close the
    ''' window.
    ''' </summary>
    Private Sub HandleCloseClick(sender As Object, e As EventArgs)
        Me.Close()
    End Sub

End Class
