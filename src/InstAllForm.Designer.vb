<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class InstAllForm
    Inherits System.Windows.Forms.Form

    'Форма переопределяет dispose для очистки списка компонентов.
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

    'Является обязательной для конструктора форм Windows Forms
    Private components As System.ComponentModel.IContainer

    'Примечание: следующая процедура является обязательной для конструктора форм Windows Forms
    'Для ее изменения используйте конструктор форм Windows Form.  
    'Не изменяйте ее в редакторе исходного кода.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(InstAllForm))
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.ToolStripStatuslblWebSite = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripProgressBar1 = New System.Windows.Forms.ToolStripProgressBar()
        Me.ToolStripStatuslblStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel4 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.txtErr = New System.Windows.Forms.TextBox()
        Me.btnChangeMbx = New System.Windows.Forms.Button()
        Me.btnExit = New System.Windows.Forms.Button()
        Me.btnClearErrLog = New System.Windows.Forms.Button()
        Me.frameComPlus = New System.Windows.Forms.GroupBox()
        Me.lblCOMPLUSStatus = New System.Windows.Forms.Label()
        Me.btnInstall = New System.Windows.Forms.Button()
        Me.txtPriority = New System.Windows.Forms.MaskedTextBox()
        Me.frameMbx = New System.Windows.Forms.GroupBox()
        Me.lblDisabledMbx = New System.Windows.Forms.Label()
        Me.lblEnabledMbx = New System.Windows.Forms.Label()
        Me.lblCheckedMbx = New System.Windows.Forms.Label()
        Me.lblUncheckedMbx = New System.Windows.Forms.Label()
        Me.lblMarkedToChangeMbx = New System.Windows.Forms.Label()
        Me.btnRefreshMbx = New System.Windows.Forms.Button()
        Me.btnUncheckMbx = New System.Windows.Forms.Button()
        Me.ListView2 = New System.Windows.Forms.ListView()
        Me.ColumnHeader21 = CType(New System.Windows.Forms.ColumnHeader(1), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader22 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader23 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader24 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader25 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader26 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.frameStores = New System.Windows.Forms.GroupBox()
        Me.lblCheckedStores = New System.Windows.Forms.Label()
        Me.lblUncheckedStores = New System.Windows.Forms.Label()
        Me.lblMarkedToChangeStores = New System.Windows.Forms.Label()
        Me.btnRefreshStores = New System.Windows.Forms.Button()
        Me.btnUncheckStores = New System.Windows.Forms.Button()
        Me.btnChangeStores = New System.Windows.Forms.Button()
        Me.ListView1 = New System.Windows.Forms.ListView()
        Me.ColumnHeader11 = CType(New System.Windows.Forms.ColumnHeader(1), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader12 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.frameParameters = New System.Windows.Forms.GroupBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.frameAccount = New System.Windows.Forms.GroupBox()
        Me.RadioButtonSystemAccount = New System.Windows.Forms.RadioButton()
        Me.RadioButtonInteractiveUser = New System.Windows.Forms.RadioButton()
        Me.txtClusterName = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.btnResetSettings = New System.Windows.Forms.Button()
        Me.btnChangeSettings = New System.Windows.Forms.Button()
        Me.StatusStrip1.SuspendLayout()
        Me.frameComPlus.SuspendLayout()
        Me.frameMbx.SuspendLayout()
        Me.frameStores.SuspendLayout()
        Me.frameParameters.SuspendLayout()
        Me.frameAccount.SuspendLayout()
        Me.SuspendLayout()
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatuslblWebSite, Me.ToolStripStatusLabel1, Me.ToolStripProgressBar1, Me.ToolStripStatuslblStatus, Me.ToolStripStatusLabel4})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 638)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.StatusStrip1.Size = New System.Drawing.Size(647, 22)
        Me.StatusStrip1.SizingGrip = False
        Me.StatusStrip1.TabIndex = 0
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'ToolStripStatuslblWebSite
        '
        Me.ToolStripStatuslblWebSite.IsLink = True
        Me.ToolStripStatuslblWebSite.Name = "ToolStripStatuslblWebSite"
        Me.ToolStripStatuslblWebSite.Size = New System.Drawing.Size(91, 17)
        Me.ToolStripStatuslblWebSite.Tag = "http://www.garnovo.com"
        Me.ToolStripStatuslblWebSite.Text = "www.garnovo.com"
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.Padding = New System.Windows.Forms.Padding(10, 0, 10, 0)
        Me.ToolStripStatusLabel1.Size = New System.Drawing.Size(108, 17)
        Me.ToolStripStatusLabel1.Text = "(C) GarnoVo 2009"
        '
        'ToolStripProgressBar1
        '
        Me.ToolStripProgressBar1.AutoSize = False
        Me.ToolStripProgressBar1.Name = "ToolStripProgressBar1"
        Me.ToolStripProgressBar1.Overflow = System.Windows.Forms.ToolStripItemOverflow.Never
        Me.ToolStripProgressBar1.Size = New System.Drawing.Size(150, 16)
        '
        'ToolStripStatuslblStatus
        '
        Me.ToolStripStatuslblStatus.AutoSize = False
        Me.ToolStripStatuslblStatus.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ToolStripStatuslblStatus.Name = "ToolStripStatuslblStatus"
        Me.ToolStripStatuslblStatus.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ToolStripStatuslblStatus.Size = New System.Drawing.Size(275, 17)
        Me.ToolStripStatuslblStatus.Text = "Status: unknown.  Please wait..."
        Me.ToolStripStatuslblStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ToolStripStatuslblStatus.TextImageRelation = System.Windows.Forms.TextImageRelation.Overlay
        '
        'ToolStripStatusLabel4
        '
        Me.ToolStripStatusLabel4.AutoSize = False
        Me.ToolStripStatusLabel4.Name = "ToolStripStatusLabel4"
        Me.ToolStripStatusLabel4.Size = New System.Drawing.Size(17, 17)
        '
        'txtErr
        '
        Me.txtErr.Location = New System.Drawing.Point(3, 534)
        Me.txtErr.Multiline = True
        Me.txtErr.Name = "txtErr"
        Me.txtErr.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtErr.Size = New System.Drawing.Size(555, 67)
        Me.txtErr.TabIndex = 12
        Me.txtErr.Visible = False
        '
        'btnChangeMbx
        '
        Me.btnChangeMbx.Enabled = False
        Me.btnChangeMbx.Location = New System.Drawing.Point(564, 140)
        Me.btnChangeMbx.Name = "btnChangeMbx"
        Me.btnChangeMbx.Size = New System.Drawing.Size(75, 23)
        Me.btnChangeMbx.TabIndex = 13
        Me.btnChangeMbx.Text = "Change"
        Me.btnChangeMbx.UseVisualStyleBackColor = True
        '
        'btnExit
        '
        Me.btnExit.Location = New System.Drawing.Point(567, 612)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(75, 23)
        Me.btnExit.TabIndex = 14
        Me.btnExit.Text = "Exit"
        Me.btnExit.UseVisualStyleBackColor = True
        '
        'btnClearErrLog
        '
        Me.btnClearErrLog.Location = New System.Drawing.Point(567, 534)
        Me.btnClearErrLog.Name = "btnClearErrLog"
        Me.btnClearErrLog.Size = New System.Drawing.Size(75, 23)
        Me.btnClearErrLog.TabIndex = 15
        Me.btnClearErrLog.Text = "Clear Errors"
        Me.btnClearErrLog.UseVisualStyleBackColor = True
        Me.btnClearErrLog.Visible = False
        '
        'frameComPlus
        '
        Me.frameComPlus.Controls.Add(Me.lblCOMPLUSStatus)
        Me.frameComPlus.Controls.Add(Me.btnInstall)
        Me.frameComPlus.Location = New System.Drawing.Point(3, 5)
        Me.frameComPlus.Name = "frameComPlus"
        Me.frameComPlus.Size = New System.Drawing.Size(645, 45)
        Me.frameComPlus.TabIndex = 46
        Me.frameComPlus.TabStop = False
        Me.frameComPlus.Text = "COM+ object"
        '
        'lblCOMPLUSStatus
        '
        Me.lblCOMPLUSStatus.AutoSize = True
        Me.lblCOMPLUSStatus.Location = New System.Drawing.Point(8, 21)
        Me.lblCOMPLUSStatus.Name = "lblCOMPLUSStatus"
        Me.lblCOMPLUSStatus.Size = New System.Drawing.Size(92, 13)
        Me.lblCOMPLUSStatus.TabIndex = 51
        Me.lblCOMPLUSStatus.Text = "NOT INSTALLED"
        '
        'btnInstall
        '
        Me.btnInstall.Location = New System.Drawing.Point(562, 16)
        Me.btnInstall.Name = "btnInstall"
        Me.btnInstall.Size = New System.Drawing.Size(75, 23)
        Me.btnInstall.TabIndex = 50
        Me.btnInstall.Text = "Install"
        Me.btnInstall.UseVisualStyleBackColor = True
        '
        'txtPriority
        '
        Me.txtPriority.Location = New System.Drawing.Point(104, 13)
        Me.txtPriority.Mask = "00000"
        Me.txtPriority.Name = "txtPriority"
        Me.txtPriority.Size = New System.Drawing.Size(40, 20)
        Me.txtPriority.TabIndex = 49
        Me.txtPriority.Text = "65535"
        Me.txtPriority.ValidatingType = GetType(Integer)
        '
        'frameMbx
        '
        Me.frameMbx.Controls.Add(Me.lblDisabledMbx)
        Me.frameMbx.Controls.Add(Me.lblEnabledMbx)
        Me.frameMbx.Controls.Add(Me.lblCheckedMbx)
        Me.frameMbx.Controls.Add(Me.lblUncheckedMbx)
        Me.frameMbx.Controls.Add(Me.lblMarkedToChangeMbx)
        Me.frameMbx.Controls.Add(Me.btnRefreshMbx)
        Me.frameMbx.Controls.Add(Me.btnUncheckMbx)
        Me.frameMbx.Controls.Add(Me.ListView2)
        Me.frameMbx.Controls.Add(Me.btnChangeMbx)
        Me.frameMbx.Location = New System.Drawing.Point(3, 343)
        Me.frameMbx.Name = "frameMbx"
        Me.frameMbx.Size = New System.Drawing.Size(645, 172)
        Me.frameMbx.TabIndex = 47
        Me.frameMbx.TabStop = False
        Me.frameMbx.Text = "Mailboxes"
        '
        'lblDisabledMbx
        '
        Me.lblDisabledMbx.BackColor = System.Drawing.SystemColors.Control
        Me.lblDisabledMbx.Location = New System.Drawing.Point(231, 153)
        Me.lblDisabledMbx.Name = "lblDisabledMbx"
        Me.lblDisabledMbx.Size = New System.Drawing.Size(120, 13)
        Me.lblDisabledMbx.TabIndex = 95
        Me.lblDisabledMbx.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblEnabledMbx
        '
        Me.lblEnabledMbx.BackColor = System.Drawing.SystemColors.Control
        Me.lblEnabledMbx.Location = New System.Drawing.Point(105, 153)
        Me.lblEnabledMbx.Name = "lblEnabledMbx"
        Me.lblEnabledMbx.Size = New System.Drawing.Size(120, 13)
        Me.lblEnabledMbx.TabIndex = 94
        Me.lblEnabledMbx.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblCheckedMbx
        '
        Me.lblCheckedMbx.BackColor = System.Drawing.SystemColors.Control
        Me.lblCheckedMbx.Location = New System.Drawing.Point(105, 140)
        Me.lblCheckedMbx.Name = "lblCheckedMbx"
        Me.lblCheckedMbx.Size = New System.Drawing.Size(120, 13)
        Me.lblCheckedMbx.TabIndex = 93
        Me.lblCheckedMbx.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblUncheckedMbx
        '
        Me.lblUncheckedMbx.BackColor = System.Drawing.SystemColors.Control
        Me.lblUncheckedMbx.Location = New System.Drawing.Point(231, 140)
        Me.lblUncheckedMbx.Name = "lblUncheckedMbx"
        Me.lblUncheckedMbx.Size = New System.Drawing.Size(120, 13)
        Me.lblUncheckedMbx.TabIndex = 92
        Me.lblUncheckedMbx.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblMarkedToChangeMbx
        '
        Me.lblMarkedToChangeMbx.ForeColor = System.Drawing.Color.Red
        Me.lblMarkedToChangeMbx.Location = New System.Drawing.Point(438, 140)
        Me.lblMarkedToChangeMbx.Name = "lblMarkedToChangeMbx"
        Me.lblMarkedToChangeMbx.Size = New System.Drawing.Size(120, 23)
        Me.lblMarkedToChangeMbx.TabIndex = 87
        Me.lblMarkedToChangeMbx.Text = "Marked to change: 0"
        Me.lblMarkedToChangeMbx.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btnRefreshMbx
        '
        Me.btnRefreshMbx.Location = New System.Drawing.Point(357, 140)
        Me.btnRefreshMbx.Name = "btnRefreshMbx"
        Me.btnRefreshMbx.Size = New System.Drawing.Size(75, 23)
        Me.btnRefreshMbx.TabIndex = 86
        Me.btnRefreshMbx.Text = "Refresh"
        Me.btnRefreshMbx.UseVisualStyleBackColor = True
        '
        'btnUncheckMbx
        '
        Me.btnUncheckMbx.Enabled = False
        Me.btnUncheckMbx.Location = New System.Drawing.Point(9, 140)
        Me.btnUncheckMbx.Name = "btnUncheckMbx"
        Me.btnUncheckMbx.Size = New System.Drawing.Size(75, 23)
        Me.btnUncheckMbx.TabIndex = 85
        Me.btnUncheckMbx.Text = "Check All"
        Me.btnUncheckMbx.UseVisualStyleBackColor = True
        '
        'ListView2
        '
        Me.ListView2.CheckBoxes = True
        Me.ListView2.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader21, Me.ColumnHeader22, Me.ColumnHeader23, Me.ColumnHeader24, Me.ColumnHeader25, Me.ColumnHeader26})
        Me.ListView2.FullRowSelect = True
        Me.ListView2.GridLines = True
        Me.ListView2.HideSelection = False
        Me.ListView2.Location = New System.Drawing.Point(7, 14)
        Me.ListView2.MultiSelect = False
        Me.ListView2.Name = "ListView2"
        Me.ListView2.ShowGroups = False
        Me.ListView2.ShowItemToolTips = True
        Me.ListView2.Size = New System.Drawing.Size(630, 120)
        Me.ListView2.SmallImageList = Me.ImageList1
        Me.ListView2.Sorting = System.Windows.Forms.SortOrder.Ascending
        Me.ListView2.TabIndex = 83
        Me.ListView2.UseCompatibleStateImageBehavior = False
        Me.ListView2.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader21
        '
        Me.ColumnHeader21.Text = "Display Name"
        Me.ColumnHeader21.Width = 131
        '
        'ColumnHeader22
        '
        Me.ColumnHeader22.Text = "State"
        '
        'ColumnHeader23
        '
        Me.ColumnHeader23.Text = "E-mail Address"
        Me.ColumnHeader23.Width = 95
        '
        'ColumnHeader24
        '
        Me.ColumnHeader24.Text = "Alias"
        Me.ColumnHeader24.Width = 128
        '
        'ColumnHeader25
        '
        Me.ColumnHeader25.Text = "Account Status"
        Me.ColumnHeader25.Width = 111
        '
        'ColumnHeader26
        '
        Me.ColumnHeader26.Text = "Mailbox Store"
        Me.ColumnHeader26.Width = 88
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.White
        Me.ImageList1.Images.SetKeyName(0, "downarrow")
        Me.ImageList1.Images.SetKeyName(1, "uparrow")
        Me.ImageList1.Images.SetKeyName(2, "Enabled")
        Me.ImageList1.Images.SetKeyName(3, "Disabled")
        Me.ImageList1.Images.SetKeyName(4, "CANTRUN2")
        '
        'frameStores
        '
        Me.frameStores.Controls.Add(Me.lblCheckedStores)
        Me.frameStores.Controls.Add(Me.lblUncheckedStores)
        Me.frameStores.Controls.Add(Me.lblMarkedToChangeStores)
        Me.frameStores.Controls.Add(Me.btnRefreshStores)
        Me.frameStores.Controls.Add(Me.btnUncheckStores)
        Me.frameStores.Controls.Add(Me.btnChangeStores)
        Me.frameStores.Controls.Add(Me.ListView1)
        Me.frameStores.Location = New System.Drawing.Point(3, 171)
        Me.frameStores.Name = "frameStores"
        Me.frameStores.Size = New System.Drawing.Size(645, 157)
        Me.frameStores.TabIndex = 51
        Me.frameStores.TabStop = False
        Me.frameStores.Text = "Mailbox stores"
        '
        'lblCheckedStores
        '
        Me.lblCheckedStores.BackColor = System.Drawing.SystemColors.Control
        Me.lblCheckedStores.Location = New System.Drawing.Point(105, 127)
        Me.lblCheckedStores.Name = "lblCheckedStores"
        Me.lblCheckedStores.Size = New System.Drawing.Size(120, 23)
        Me.lblCheckedStores.TabIndex = 92
        Me.lblCheckedStores.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblUncheckedStores
        '
        Me.lblUncheckedStores.BackColor = System.Drawing.SystemColors.Control
        Me.lblUncheckedStores.Location = New System.Drawing.Point(231, 127)
        Me.lblUncheckedStores.Name = "lblUncheckedStores"
        Me.lblUncheckedStores.Size = New System.Drawing.Size(120, 23)
        Me.lblUncheckedStores.TabIndex = 91
        Me.lblUncheckedStores.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblMarkedToChangeStores
        '
        Me.lblMarkedToChangeStores.ForeColor = System.Drawing.Color.Red
        Me.lblMarkedToChangeStores.Location = New System.Drawing.Point(438, 127)
        Me.lblMarkedToChangeStores.Name = "lblMarkedToChangeStores"
        Me.lblMarkedToChangeStores.Size = New System.Drawing.Size(120, 23)
        Me.lblMarkedToChangeStores.TabIndex = 90
        Me.lblMarkedToChangeStores.Text = "Marked to change: 0"
        Me.lblMarkedToChangeStores.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btnRefreshStores
        '
        Me.btnRefreshStores.Location = New System.Drawing.Point(357, 127)
        Me.btnRefreshStores.Name = "btnRefreshStores"
        Me.btnRefreshStores.Size = New System.Drawing.Size(75, 23)
        Me.btnRefreshStores.TabIndex = 89
        Me.btnRefreshStores.Text = "Refresh"
        Me.btnRefreshStores.UseVisualStyleBackColor = True
        '
        'btnUncheckStores
        '
        Me.btnUncheckStores.Enabled = False
        Me.btnUncheckStores.Location = New System.Drawing.Point(9, 127)
        Me.btnUncheckStores.Name = "btnUncheckStores"
        Me.btnUncheckStores.Size = New System.Drawing.Size(75, 23)
        Me.btnUncheckStores.TabIndex = 88
        Me.btnUncheckStores.Text = "Check All"
        Me.btnUncheckStores.UseVisualStyleBackColor = True
        '
        'btnChangeStores
        '
        Me.btnChangeStores.Enabled = False
        Me.btnChangeStores.Location = New System.Drawing.Point(564, 127)
        Me.btnChangeStores.Name = "btnChangeStores"
        Me.btnChangeStores.Size = New System.Drawing.Size(75, 23)
        Me.btnChangeStores.TabIndex = 87
        Me.btnChangeStores.Text = "Change"
        Me.btnChangeStores.UseVisualStyleBackColor = True
        '
        'ListView1
        '
        Me.ListView1.CheckBoxes = True
        Me.ListView1.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader11, Me.ColumnHeader12})
        Me.ListView1.FullRowSelect = True
        Me.ListView1.GridLines = True
        Me.ListView1.HideSelection = False
        Me.ListView1.Location = New System.Drawing.Point(7, 14)
        Me.ListView1.MultiSelect = False
        Me.ListView1.Name = "ListView1"
        Me.ListView1.ShowGroups = False
        Me.ListView1.ShowItemToolTips = True
        Me.ListView1.Size = New System.Drawing.Size(633, 107)
        Me.ListView1.SmallImageList = Me.ImageList1
        Me.ListView1.TabIndex = 82
        Me.ListView1.UseCompatibleStateImageBehavior = False
        Me.ListView1.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader11
        '
        Me.ColumnHeader11.Text = "Mailbox store"
        Me.ColumnHeader11.Width = 280
        '
        'ColumnHeader12
        '
        Me.ColumnHeader12.Text = "Name"
        Me.ColumnHeader12.Width = 335
        '
        'FolderBrowserDialog1
        '
        Me.FolderBrowserDialog1.RootFolder = System.Environment.SpecialFolder.ProgramFiles
        Me.FolderBrowserDialog1.ShowNewFolderButton = False
        '
        'frameParameters
        '
        Me.frameParameters.Controls.Add(Me.Label2)
        Me.frameParameters.Controls.Add(Me.frameAccount)
        Me.frameParameters.Controls.Add(Me.txtClusterName)
        Me.frameParameters.Controls.Add(Me.Label1)
        Me.frameParameters.Controls.Add(Me.Label10)
        Me.frameParameters.Controls.Add(Me.btnResetSettings)
        Me.frameParameters.Controls.Add(Me.txtPriority)
        Me.frameParameters.Controls.Add(Me.btnChangeSettings)
        Me.frameParameters.Location = New System.Drawing.Point(3, 65)
        Me.frameParameters.Name = "frameParameters"
        Me.frameParameters.Size = New System.Drawing.Size(645, 93)
        Me.frameParameters.TabIndex = 52
        Me.frameParameters.TabStop = False
        Me.frameParameters.Text = "Settings"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(8, 42)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(409, 13)
        Me.Label2.TabIndex = 94
        Me.Label2.Text = "This application will provide access to the mailbox stores under the following ac" & _
            "count."
        '
        'frameAccount
        '
        Me.frameAccount.Controls.Add(Me.RadioButtonSystemAccount)
        Me.frameAccount.Controls.Add(Me.RadioButtonInteractiveUser)
        Me.frameAccount.Location = New System.Drawing.Point(7, 56)
        Me.frameAccount.Name = "frameAccount"
        Me.frameAccount.Size = New System.Drawing.Size(425, 31)
        Me.frameAccount.TabIndex = 91
        Me.frameAccount.TabStop = False
        Me.frameAccount.Text = "Account"
        '
        'RadioButtonSystemAccount
        '
        Me.RadioButtonSystemAccount.AutoSize = True
        Me.RadioButtonSystemAccount.Location = New System.Drawing.Point(281, 11)
        Me.RadioButtonSystemAccount.Name = "RadioButtonSystemAccount"
        Me.RadioButtonSystemAccount.Size = New System.Drawing.Size(102, 17)
        Me.RadioButtonSystemAccount.TabIndex = 92
        Me.RadioButtonSystemAccount.TabStop = True
        Me.RadioButtonSystemAccount.Text = "System Account"
        Me.RadioButtonSystemAccount.UseVisualStyleBackColor = True
        '
        'RadioButtonInteractiveUser
        '
        Me.RadioButtonInteractiveUser.AutoSize = True
        Me.RadioButtonInteractiveUser.Location = New System.Drawing.Point(62, 11)
        Me.RadioButtonInteractiveUser.Name = "RadioButtonInteractiveUser"
        Me.RadioButtonInteractiveUser.Size = New System.Drawing.Size(139, 17)
        Me.RadioButtonInteractiveUser.TabIndex = 91
        Me.RadioButtonInteractiveUser.TabStop = True
        Me.RadioButtonInteractiveUser.Text = "Currently logged on user"
        Me.RadioButtonInteractiveUser.UseVisualStyleBackColor = True
        '
        'txtClusterName
        '
        Me.txtClusterName.Location = New System.Drawing.Point(253, 13)
        Me.txtClusterName.Name = "txtClusterName"
        Me.txtClusterName.Size = New System.Drawing.Size(384, 20)
        Me.txtClusterName.TabIndex = 88
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(174, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(73, 13)
        Me.Label1.TabIndex = 86
        Me.Label1.Text = "Cluster Name:"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(8, 16)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(93, 13)
        Me.Label10.TabIndex = 85
        Me.Label10.Text = "Event sink priority:"
        '
        'btnResetSettings
        '
        Me.btnResetSettings.Enabled = False
        Me.btnResetSettings.Location = New System.Drawing.Point(480, 64)
        Me.btnResetSettings.Name = "btnResetSettings"
        Me.btnResetSettings.Size = New System.Drawing.Size(75, 23)
        Me.btnResetSettings.TabIndex = 83
        Me.btnResetSettings.Text = "Reset"
        Me.btnResetSettings.UseVisualStyleBackColor = True
        '
        'btnChangeSettings
        '
        Me.btnChangeSettings.Enabled = False
        Me.btnChangeSettings.Location = New System.Drawing.Point(562, 64)
        Me.btnChangeSettings.Name = "btnChangeSettings"
        Me.btnChangeSettings.Size = New System.Drawing.Size(75, 23)
        Me.btnChangeSettings.TabIndex = 81
        Me.btnChangeSettings.Text = "Change"
        Me.btnChangeSettings.UseVisualStyleBackColor = True
        '
        'InstAllForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(647, 660)
        Me.Controls.Add(Me.frameParameters)
        Me.Controls.Add(Me.frameStores)
        Me.Controls.Add(Me.frameMbx)
        Me.Controls.Add(Me.frameComPlus)
        Me.Controls.Add(Me.btnClearErrLog)
        Me.Controls.Add(Me.btnExit)
        Me.Controls.Add(Me.txtErr)
        Me.Controls.Add(Me.StatusStrip1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.MaximizeBox = False
        Me.Name = "InstAllForm"
        Me.Text = "Form12"
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.frameComPlus.ResumeLayout(False)
        Me.frameComPlus.PerformLayout()
        Me.frameMbx.ResumeLayout(False)
        Me.frameStores.ResumeLayout(False)
        Me.frameParameters.ResumeLayout(False)
        Me.frameParameters.PerformLayout()
        Me.frameAccount.ResumeLayout(False)
        Me.frameAccount.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents ToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolStripProgressBar1 As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents txtErr As System.Windows.Forms.TextBox
    Friend WithEvents btnChangeMbx As System.Windows.Forms.Button
    Friend WithEvents btnExit As System.Windows.Forms.Button
    Friend WithEvents btnClearErrLog As System.Windows.Forms.Button
    Friend WithEvents frameComPlus As System.Windows.Forms.GroupBox
    Friend WithEvents frameMbx As System.Windows.Forms.GroupBox
    Friend WithEvents ToolStripStatuslblWebSite As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents txtPriority As System.Windows.Forms.MaskedTextBox
    Friend WithEvents btnInstall As System.Windows.Forms.Button
    Friend WithEvents ToolStripStatuslblStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lblCOMPLUSStatus As System.Windows.Forms.Label
    Friend WithEvents ToolStripStatusLabel4 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents frameStores As System.Windows.Forms.GroupBox
    Friend WithEvents ListView1 As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader11 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader12 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ListView2 As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader21 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader23 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader24 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader25 As System.Windows.Forms.ColumnHeader
    Friend WithEvents btnUncheckMbx As System.Windows.Forms.Button
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents btnRefreshMbx As System.Windows.Forms.Button
    Friend WithEvents btnRefreshStores As System.Windows.Forms.Button
    Friend WithEvents btnUncheckStores As System.Windows.Forms.Button
    Friend WithEvents btnChangeStores As System.Windows.Forms.Button
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents frameParameters As System.Windows.Forms.GroupBox
    Friend WithEvents btnChangeSettings As System.Windows.Forms.Button
    Friend WithEvents btnResetSettings As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents lblMarkedToChangeMbx As System.Windows.Forms.Label
    Friend WithEvents lblMarkedToChangeStores As System.Windows.Forms.Label
    Friend WithEvents lblCheckedStores As System.Windows.Forms.Label
    Friend WithEvents lblUncheckedStores As System.Windows.Forms.Label
    Friend WithEvents lblUncheckedMbx As System.Windows.Forms.Label
    Friend WithEvents lblEnabledMbx As System.Windows.Forms.Label
    Friend WithEvents lblCheckedMbx As System.Windows.Forms.Label
    Friend WithEvents lblDisabledMbx As System.Windows.Forms.Label
    Friend WithEvents ColumnHeader22 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader26 As System.Windows.Forms.ColumnHeader
    Friend WithEvents txtClusterName As System.Windows.Forms.TextBox
    Friend WithEvents frameAccount As System.Windows.Forms.GroupBox
    Friend WithEvents RadioButtonSystemAccount As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonInteractiveUser As System.Windows.Forms.RadioButton
    Friend WithEvents Label2 As System.Windows.Forms.Label
End Class
