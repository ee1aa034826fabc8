''' <summary>
''' Main window that starts or stops a Synchronization, shows its progress and lets the user drag
''' the borderless window by its title bar. The synchronizer's three events are queued with
''' BeginInvoke onto the form's thread, and each lands in SetProgressBar. SetSyncStatus toggles the
''' run and disables the button, and the next progress call enables it again. When a progress call
''' finds the run inactive, a 10-second timer either closes the window (AutoClose) or resets the
''' controls. Command-line flags read at load can start a run at once.
''' </summary>
Public Class FormMain

    Private Delegate Sub ProgressChangedDelegate(ByVal percent As Decimal, ByVal message As String)
    Private Delegate Sub ProgressCompletedDelegate(ByVal percent As Decimal, ByVal message As String)
    Private Delegate Sub ProgressErrorDelegate(ByVal percent As Decimal, ByVal message As String)

    Private synchronizer As New Synchronization
    Private autoStart As Boolean
    Private autoClose As Boolean

    ''' <summary>
    ''' Holds the negated press offset within the control. Point.Empty means no drag is in progress.
    ''' </summary>
    Private mousePoint As Point = Point.Empty

    ''' <summary>
    ''' Closing the window cancels a running synchronization so it does not outlive the form.
    ''' </summary>
    Private Sub FormMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        If synchronizer.Active Then synchronizer.Cancel()

    End Sub

    Private Sub FormMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        autoStart = False
        autoClose = False

        ' The match is a case-insensitive substring test, so "/autostart=TRUE" also sets the flag.
        ' The first element is the program path.
        For Each argument As String In Environment.GetCommandLineArgs()

            If argument.ToUpper.Contains("AutoStart=True".ToUpper) Then autoStart = True
            If argument.ToUpper.Contains("AutoClose=True".ToUpper) Then autoClose = True

        Next

        ' These handlers are attached before InitializeComponents, so the first reading of
        ' Synchronizations happens after they are in place.
        AddHandler synchronizer.ProgressChanged, AddressOf SynchronizationProgressChanged
        AddHandler synchronizer.ProgressCompleted, AddressOf SynchronizationProgressCompleted
        AddHandler synchronizer.ProgressError, AddressOf SynchronizationProgressError

        InitializeComponents()

        ' For version 2.5 this shows the product name, two spaces, then "2.5".
        LblTitle.Text = My.Application.Info.ProductName & "  " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor

        ' Auto-start keeps the window on top, but only starts when a synchronization exists.
        If autoStart Then

            TopMost = True

            If synchronizer.Synchronizations.Count > 0 Then SetSyncStatus()

        End If

    End Sub

    Private Sub SynchronizationProgressChanged(ByVal percent As Decimal, ByVal message As String)

        ' BeginInvoke queues the update on the form's thread and returns without waiting.
        BeginInvoke(New ProgressChangedDelegate(AddressOf SetProgressBar), percent, message)

    End Sub

    Private Sub SynchronizationProgressCompleted(ByVal percent As Decimal, ByVal message As String)

        BeginInvoke(New ProgressCompletedDelegate(AddressOf SetProgressBar), percent, message)

    End Sub

    Private Sub SynchronizationProgressError(ByVal percent As Decimal, ByVal message As String)

        BeginInvoke(New ProgressErrorDelegate(AddressOf SetProgressBar), percent, message)

    End Sub

    Private Sub InitializeComponents()

        PnlProgress.Width = 0
        PnlBorder.Visible = False
        LblSettings.Enabled = True
        BtnSynchronization.Text = "Avvia la Sincronizzazione"

        If synchronizer.Synchronizations.Count > 0 Then

            BtnSynchronization.Enabled = True
            LblStatus.Text = "Pronto per la sincronizzazione..."

        Else

            BtnSynchronization.Enabled = False
            LblStatus.Text = "Nessuna sincronizzazione disponibile..."

        End If

    End Sub

    Private Sub BtnSynchronization_Click(sender As Object, e As EventArgs) Handles BtnSynchronization.Click

        ' Manual use drops the always-on-top state set by auto-start.
        TopMost = False : SetSyncStatus()

    End Sub

    Private Sub LblSettings_Click(sender As Object, e As EventArgs) Handles LblSettings.Click

        ShowSettings()

    End Sub

    Private Sub SetProgressBar(ByVal percent As Decimal, ByVal message As String)

        PnlBorder.Visible = True
        LblStatus.Text = message
        LblProgress1.Text = "Sincronizzazione " & Math.Round(percent, 0).ToString & "% completata..."

        ' This works out to width × percent / 100. For example, a width of 400 at 25% gives 0.4 ×
        ' 250 = 100 pixels.
        Dim progressWidth As Integer = CInt(Math.Round((PnlEmpty.Width / 1000) * (percent * 10), 0))

        ' Clamps the bar when percent exceeds 100.
        If progressWidth > PnlEmpty.Width Then progressWidth = PnlEmpty.Width

        ' The panel is redrawn only when the width actually changes.
        If PnlProgress.Width <> progressWidth Then

            PnlProgress.Width = progressWidth
            PnlBorder.Refresh()

        End If

        ' An inactive synchronizer here means the run has ended.
        If Not synchronizer.Active Then

            BtnSynchronization.Text = "Avvia la Sincronizzazione"

            ' A new timer is created on every call made while the synchronizer is inactive. Each
            ' timer stops and disposes itself on its first tick, 10 seconds later.
            Dim timerRestoreComponents As New Timer
            AddHandler timerRestoreComponents.Tick, AddressOf TimerRestoreComponents_Tick
            timerRestoreComponents.Interval = 10000
            timerRestoreComponents.Start()

        Else

            BtnSynchronization.Text = "Interrompi la Sincronizzazione"

        End If

        ' Enables the button again after SetSyncStatus disabled it.
        BtnSynchronization.Enabled = True

    End Sub

    Private Sub TimerRestoreComponents_Tick(obj As Object, e As EventArgs)

        CType(obj, Timer).Stop()
        RemoveHandler CType(obj, Timer).Tick, AddressOf TimerRestoreComponents_Tick
        CType(obj, Timer).Dispose()

        ' If a new run started during the 10 seconds, the controls are left as they are.
        If Not synchronizer.Active Then

            If autoClose Then

                Me.Close()

            Else

                InitializeComponents()

            End If

        End If

    End Sub

    Private Sub LblProgress1_TextChanged(sender As Object, e As EventArgs) Handles LblProgress1.TextChanged

        LblProgress2.Text = LblProgress1.Text

    End Sub

    Private Sub LblSettings_MouseEnter(sender As Object, e As EventArgs) Handles LblSettings.MouseEnter

        LblSettings.ForeColor = Color.DodgerBlue

    End Sub

    Private Sub LblSettings_MouseLeave(sender As Object, e As EventArgs) Handles LblSettings.MouseLeave

        LblSettings.ForeColor = Nothing

    End Sub

    Private Sub BtnClose_Click(sender As Object, e As EventArgs) Handles BtnClose.Click

        Me.Close()

    End Sub

    Private Sub TitleBar_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PnlTop.MouseDown, LblTitle.MouseDown, PnlIcon.MouseDown

        ' The negated press point is later used as an offset to keep the cursor at the same spot
        ' inside the control.
        mousePoint = New Point(-e.X, -e.Y)

    End Sub

    Private Sub TitleBar_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles PnlTop.MouseLeave, LblTitle.MouseLeave, PnlIcon.MouseLeave

        mousePoint = Nothing

    End Sub

    Private Sub TitleBar_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles PnlTop.MouseMove, LblTitle.MouseMove, PnlIcon.MouseMove

        ' Dragging happens only in the normal window state, with the left button held, after a
        ' press.
        If Me.WindowState = FormWindowState.Normal And e.Button = Windows.Forms.MouseButtons.Left And mousePoint <> Nothing Then

            Dim cursorPosition As Point = Control.MousePosition

            Select Case True

                Case sender Is PnlTop

                    ' For a press at (10,5) and PnlMain at (2,2), the window is placed 12 and 7
                    ' pixels up and left of the cursor.
                    cursorPosition.Offset(mousePoint.X - PnlMain.Left, mousePoint.Y - PnlMain.Top)

                Case sender Is PnlIcon

                    ' Controls inside PnlMain also subtract their own position, so the offset is
                    ' relative to the form.
                    cursorPosition.Offset(mousePoint.X - PnlMain.Left - PnlIcon.Left, mousePoint.Y - PnlMain.Top - PnlIcon.Top)

                Case sender Is LblTitle

                    cursorPosition.Offset(mousePoint.X - PnlMain.Left - LblTitle.Left, mousePoint.Y - PnlMain.Top - LblTitle.Top)

            End Select

            Me.Location = cursorPosition

        End If

    End Sub

    Private Sub SetSyncStatus()

        If synchronizer.Active Then

            synchronizer.Cancel()
            ' A user cancel turns off AutoClose, so the window stays open afterwards.
            autoClose = False

        Else

            synchronizer.Start()

        End If

        ' The button stays disabled until the next progress callback.
        BtnSynchronization.Enabled = False

    End Sub

    Private Sub ReadSyncSettings()

    End Sub

    Private Sub ShowSettings()

        If synchronizer.Active Then

        End If

    End Sub

End Class
