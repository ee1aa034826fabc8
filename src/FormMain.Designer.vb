<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormMain))
        Me.BtnSynchronization = New System.Windows.Forms.Button()
        Me.BtnClose = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.LblSettings = New System.Windows.Forms.Label()
        Me.LblTitle = New System.Windows.Forms.Label()
        Me.LblStatus = New System.Windows.Forms.Label()
        Me.PnlBorder = New System.Windows.Forms.Panel()
        Me.PnlBackground = New System.Windows.Forms.Panel()
        Me.PnlEmpty = New System.Windows.Forms.Panel()
        Me.PnlProgress = New System.Windows.Forms.Panel()
        Me.LblProgress1 = New System.Windows.Forms.Label()
        Me.LblProgress2 = New System.Windows.Forms.Label()
        Me.PnlMain = New System.Windows.Forms.Panel()
        Me.PnlTop = New System.Windows.Forms.Panel()
        Me.PnlIcon = New System.Windows.Forms.Panel()
        Me.PnlBorder.SuspendLayout()
        Me.PnlBackground.SuspendLayout()
        Me.PnlEmpty.SuspendLayout()
        Me.PnlProgress.SuspendLayout()
        Me.PnlMain.SuspendLayout()
        Me.PnlTop.SuspendLayout()
        Me.SuspendLayout()
        '
        'BtnSynchronization
        '
        Me.BtnSynchronization.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer))
        Me.BtnSynchronization.FlatAppearance.BorderColor = System.Drawing.Color.DarkGray
        Me.BtnSynchronization.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(55, Byte), Integer), CType(CType(55, Byte), Integer), CType(CType(55, Byte), Integer))
        Me.BtnSynchronization.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(70, Byte), Integer), CType(CType(70, Byte), Integer), CType(CType(70, Byte), Integer))
        Me.BtnSynchronization.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnSynchronization.Location = New System.Drawing.Point(30, 59)
        Me.BtnSynchronization.Name = "BtnSynchronization"
        Me.BtnSynchronization.Size = New System.Drawing.Size(203, 33)
        Me.BtnSynchronization.TabIndex = 0
        Me.BtnSynchronization.Text = "Avvia la Sincronizzazione"
        Me.BtnSynchronization.UseVisualStyleBackColor = False
        '
        'BtnClose
        '
        Me.BtnClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnClose.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.BtnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.BtnClose.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(35, Byte), Integer), CType(CType(35, Byte), Integer), CType(CType(35, Byte), Integer))
        Me.BtnClose.FlatAppearance.BorderSize = 0
        Me.BtnClose.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(225, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.BtnClose.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(190, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.BtnClose.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnClose.Font = New System.Drawing.Font("Webdings", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(2, Byte))
        Me.BtnClose.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.BtnClose.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.BtnClose.Location = New System.Drawing.Point(436, 0)
        Me.BtnClose.Margin = New System.Windows.Forms.Padding(0)
        Me.BtnClose.Name = "BtnClose"
        Me.BtnClose.Size = New System.Drawing.Size(32, 31)
        Me.BtnClose.TabIndex = 1
        Me.BtnClose.Text = "r"
        Me.ToolTip1.SetToolTip(Me.BtnClose, "Chiudi")
        Me.BtnClose.UseVisualStyleBackColor = False
        '
        'LblSettings
        '
        Me.LblSettings.AutoSize = True
        Me.LblSettings.Cursor = System.Windows.Forms.Cursors.Hand
        Me.LblSettings.Font = New System.Drawing.Font("Segoe UI Semibold", 10.125!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblSettings.Location = New System.Drawing.Point(328, 65)
        Me.LblSettings.Name = "LblSettings"
        Me.LblSettings.Size = New System.Drawing.Size(90, 19)
        Me.LblSettings.TabIndex = 3
        Me.LblSettings.Text = "Impostazioni"
        Me.ToolTip1.SetToolTip(Me.LblSettings, "Modifica impostazioni per la sincronizzazione...")
        Me.LblSettings.Visible = False
        '
        'LblTitle
        '
        Me.LblTitle.AutoSize = True
        Me.LblTitle.Cursor = System.Windows.Forms.Cursors.Default
        Me.LblTitle.Font = New System.Drawing.Font("Segoe UI Semibold", 9.5!, System.Drawing.FontStyle.Bold)
        Me.LblTitle.Location = New System.Drawing.Point(31, 6)
        Me.LblTitle.Name = "LblTitle"
        Me.LblTitle.Size = New System.Drawing.Size(122, 17)
        Me.LblTitle.TabIndex = 4
        Me.LblTitle.Text = "Ixdezo DB Sync  1.2"
        Me.ToolTip1.SetToolTip(Me.LblTitle, "Modifica impostazioni per l'importazione...")
        '
        'LblStatus
        '
        Me.LblStatus.AutoEllipsis = True
        Me.LblStatus.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.LblStatus.Location = New System.Drawing.Point(30, 102)
        Me.LblStatus.Name = "LblStatus"
        Me.LblStatus.Size = New System.Drawing.Size(406, 36)
        Me.LblStatus.TabIndex = 12
        Me.LblStatus.Text = "Connessione ai database MySQL in corso..."
        Me.LblStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'PnlBorder
        '
        Me.PnlBorder.BackColor = System.Drawing.Color.DarkGray
        Me.PnlBorder.Controls.Add(Me.PnlBackground)
        Me.PnlBorder.Location = New System.Drawing.Point(30, 148)
        Me.PnlBorder.Name = "PnlBorder"
        Me.PnlBorder.Padding = New System.Windows.Forms.Padding(1)
        Me.PnlBorder.Size = New System.Drawing.Size(406, 32)
        Me.PnlBorder.TabIndex = 13
        '
        'PnlBackground
        '
        Me.PnlBackground.BackColor = System.Drawing.Color.FromArgb(CType(CType(45, Byte), Integer), CType(CType(45, Byte), Integer), CType(CType(45, Byte), Integer))
        Me.PnlBackground.Controls.Add(Me.PnlEmpty)
        Me.PnlBackground.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PnlBackground.Location = New System.Drawing.Point(1, 1)
        Me.PnlBackground.Name = "PnlBackground"
        Me.PnlBackground.Padding = New System.Windows.Forms.Padding(2)
        Me.PnlBackground.Size = New System.Drawing.Size(404, 30)
        Me.PnlBackground.TabIndex = 0
        '
        'PnlEmpty
        '
        Me.PnlEmpty.Controls.Add(Me.PnlProgress)
        Me.PnlEmpty.Controls.Add(Me.LblProgress2)
        Me.PnlEmpty.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PnlEmpty.Location = New System.Drawing.Point(2, 2)
        Me.PnlEmpty.Name = "PnlEmpty"
        Me.PnlEmpty.Size = New System.Drawing.Size(400, 26)
        Me.PnlEmpty.TabIndex = 0
        '
        'PnlProgress
        '
        Me.PnlProgress.BackColor = System.Drawing.Color.DarkGray
        Me.PnlProgress.Controls.Add(Me.LblProgress1)
        Me.PnlProgress.Dock = System.Windows.Forms.DockStyle.Left
        Me.PnlProgress.Location = New System.Drawing.Point(0, 0)
        Me.PnlProgress.Margin = New System.Windows.Forms.Padding(1)
        Me.PnlProgress.Name = "PnlProgress"
        Me.PnlProgress.Size = New System.Drawing.Size(200, 26)
        Me.PnlProgress.TabIndex = 14
        '
        'LblProgress1
        '
        Me.LblProgress1.Dock = System.Windows.Forms.DockStyle.Left
        Me.LblProgress1.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.LblProgress1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(45, Byte), Integer), CType(CType(45, Byte), Integer), CType(CType(45, Byte), Integer))
        Me.LblProgress1.Location = New System.Drawing.Point(0, 0)
        Me.LblProgress1.Name = "LblProgress1"
        Me.LblProgress1.Padding = New System.Windows.Forms.Padding(0, 0, 0, 2)
        Me.LblProgress1.Size = New System.Drawing.Size(400, 26)
        Me.LblProgress1.TabIndex = 0
        Me.LblProgress1.Text = "Sincronizzazione 100% completata..."
        Me.LblProgress1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LblProgress2
        '
        Me.LblProgress2.Dock = System.Windows.Forms.DockStyle.Right
        Me.LblProgress2.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.LblProgress2.Location = New System.Drawing.Point(0, 0)
        Me.LblProgress2.Name = "LblProgress2"
        Me.LblProgress2.Padding = New System.Windows.Forms.Padding(0, 0, 0, 2)
        Me.LblProgress2.Size = New System.Drawing.Size(400, 26)
        Me.LblProgress2.TabIndex = 15
        Me.LblProgress2.Text = "Sincronizzazione 100% completata..."
        Me.LblProgress2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'PnlMain
        '
        Me.PnlMain.BackColor = System.Drawing.Color.FromArgb(CType(CType(45, Byte), Integer), CType(CType(45, Byte), Integer), CType(CType(45, Byte), Integer))
        Me.PnlMain.Controls.Add(Me.PnlTop)
        Me.PnlMain.Controls.Add(Me.PnlBorder)
        Me.PnlMain.Controls.Add(Me.LblStatus)
        Me.PnlMain.Controls.Add(Me.BtnSynchronization)
        Me.PnlMain.Controls.Add(Me.LblSettings)
        Me.PnlMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PnlMain.Location = New System.Drawing.Point(1, 1)
        Me.PnlMain.Margin = New System.Windows.Forms.Padding(2)
        Me.PnlMain.Name = "PnlMain"
        Me.PnlMain.Size = New System.Drawing.Size(466, 213)
        Me.PnlMain.TabIndex = 14
        '
        'PnlTop
        '
        Me.PnlTop.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PnlTop.BackColor = System.Drawing.Color.FromArgb(CType(CType(30, Byte), Integer), CType(CType(30, Byte), Integer), CType(CType(30, Byte), Integer))
        Me.PnlTop.Controls.Add(Me.PnlIcon)
        Me.PnlTop.Controls.Add(Me.LblTitle)
        Me.PnlTop.Controls.Add(Me.BtnClose)
        Me.PnlTop.Location = New System.Drawing.Point(0, 0)
        Me.PnlTop.Margin = New System.Windows.Forms.Padding(2)
        Me.PnlTop.Name = "PnlTop"
        Me.PnlTop.Size = New System.Drawing.Size(466, 32)
        Me.PnlTop.TabIndex = 14
        '
        'PnlIcon
        '
        Me.PnlIcon.BackgroundImage = CType(resources.GetObject("PnlIcon.BackgroundImage"), System.Drawing.Image)
        Me.PnlIcon.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.PnlIcon.Location = New System.Drawing.Point(5, 5)
        Me.PnlIcon.Margin = New System.Windows.Forms.Padding(2)
        Me.PnlIcon.Name = "PnlIcon"
        Me.PnlIcon.Size = New System.Drawing.Size(21, 21)
        Me.PnlIcon.TabIndex = 15
        '
        'FormMain
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.DodgerBlue
        Me.CancelButton = Me.BtnClose
        Me.ClientSize = New System.Drawing.Size(468, 215)
        Me.ControlBox = False
        Me.Controls.Add(Me.PnlMain)
        Me.Font = New System.Drawing.Font("Tahoma", 9.75!)
        Me.ForeColor = System.Drawing.Color.DarkGray
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormMain"
        Me.Padding = New System.Windows.Forms.Padding(1)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Ixdezo DB Sync"
        Me.PnlBorder.ResumeLayout(False)
        Me.PnlBackground.ResumeLayout(False)
        Me.PnlEmpty.ResumeLayout(False)
        Me.PnlProgress.ResumeLayout(False)
        Me.PnlMain.ResumeLayout(False)
        Me.PnlMain.PerformLayout()
        Me.PnlTop.ResumeLayout(False)
        Me.PnlTop.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents BtnSynchronization As System.Windows.Forms.Button
    Friend WithEvents BtnClose As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents LblSettings As System.Windows.Forms.Label
    Friend WithEvents LblStatus As System.Windows.Forms.Label
    Friend WithEvents PnlBorder As System.Windows.Forms.Panel
    Friend WithEvents PnlBackground As System.Windows.Forms.Panel
    Friend WithEvents PnlEmpty As System.Windows.Forms.Panel
    Friend WithEvents PnlProgress As System.Windows.Forms.Panel
    Friend WithEvents LblProgress1 As System.Windows.Forms.Label
    Friend WithEvents LblProgress2 As System.Windows.Forms.Label
    Friend WithEvents InportBindingSource As System.Windows.Forms.BindingSource
    Friend WithEvents InportSettingsBindingSource As System.Windows.Forms.BindingSource
    Friend WithEvents PnlMain As System.Windows.Forms.Panel
    Friend WithEvents PnlTop As System.Windows.Forms.Panel
    Friend WithEvents LblTitle As System.Windows.Forms.Label
    Friend WithEvents PnlIcon As System.Windows.Forms.Panel

End Class
