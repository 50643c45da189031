Namespace O400ConfigWizard
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.serialPort1 = New System.IO.Ports.SerialPort(Me.components)
        Me.openSRecordDialog = New System.Windows.Forms.OpenFileDialog()
        Me.bgwDownloader = New System.ComponentModel.BackgroundWorker()
        Me.bgwMonitor = New System.ComponentModel.BackgroundWorker()
        Me.bkgBinary = New System.ComponentModel.BackgroundWorker()
        Me.wizard1 = New Gui.Wizard.Wizard()
        Me.wzpLoadFirmware = New Gui.Wizard.WizardPage()
        Me.hedBootloader = New Gui.Wizard.Header()
        Me.progressBar1 = New System.Windows.Forms.ProgressBar()
        Me.LogButton = New System.Windows.Forms.Button()
        Me.DownloadButton = New System.Windows.Forms.Button()
        Me.MessageText = New System.Windows.Forms.TextBox()
        Me.ComPortlabel = New System.Windows.Forms.Label()
        Me.ComPortBox = New System.Windows.Forms.ComboBox()
        Me.SRecordPathText = New System.Windows.Forms.TextBox()
        Me.Browse = New System.Windows.Forms.Button()
        Me.wzpStart = New Gui.Wizard.WizardPage()
        Me.ifpStart = New Gui.Wizard.InfoPage()
        Me.wzpMakeCustomerFile = New Gui.Wizard.WizardPage()
        Me.label1 = New System.Windows.Forms.Label()
        Me.txtCustOutput = New System.Windows.Forms.TextBox()
        Me.lblSettings = New System.Windows.Forms.Label()
        Me.lblLanguageFile = New System.Windows.Forms.Label()
        Me.lblFirmware = New System.Windows.Forms.Label()
        Me.txtCustSettings = New System.Windows.Forms.TextBox()
        Me.cmdGetSettingsName = New System.Windows.Forms.Button()
        Me.txtCustFirmware = New System.Windows.Forms.TextBox()
        Me.cmdGetFirmwarename = New System.Windows.Forms.Button()
        Me.txtCustLanguage = New System.Windows.Forms.TextBox()
        Me.cmdGetLanguageName = New System.Windows.Forms.Button()
        Me.cmdMakeCustomerFile = New System.Windows.Forms.Button()
        Me.hedMakeCustomerFile = New Gui.Wizard.Header()
        Me.wzpSendSettings = New Gui.Wizard.WizardPage()
        Me.dgvSettings = New System.Windows.Forms.DataGridView()
        Me.hedSettings = New Gui.Wizard.Header()
        Me.progressBar2 = New System.Windows.Forms.ProgressBar()
        Me.txtSettingsFilename = New System.Windows.Forms.TextBox()
        Me.cmdSettingsBrowse = New System.Windows.Forms.Button()
        Me.cmdSendSettings = New System.Windows.Forms.Button()
        Me.wzpSendLanguage = New Gui.Wizard.WizardPage()
        Me.dgvTexts = New System.Windows.Forms.DataGridView()
        Me.pgrLanguage = New System.Windows.Forms.ProgressBar()
        Me.txtFileName = New System.Windows.Forms.TextBox()
        Me.cmdBrowseForText = New System.Windows.Forms.Button()
        Me.cmdSendStrings = New System.Windows.Forms.Button()
        Me.hedLanguage = New Gui.Wizard.Header()
        Me.wzpFinish = New Gui.Wizard.WizardPage()
        Me.ifpEnd = New Gui.Wizard.InfoPage()
        Me.wzpSerialandunlockkey = New Gui.Wizard.WizardPage()
        Me.cmdCopyToClipboard = New System.Windows.Forms.Button()
        Me.txtsettingslockedinfo = New System.Windows.Forms.TextBox()
        Me.label4 = New System.Windows.Forms.Label()
        Me.txtSettings = New System.Windows.Forms.TextBox()
        Me.label3 = New System.Windows.Forms.Label()
        Me.label2 = New System.Windows.Forms.Label()
        Me.txtSerialnumber = New System.Windows.Forms.TextBox()
        Me.txtUnlockey = New System.Windows.Forms.TextBox()
        Me.hedSettingslocked = New Gui.Wizard.Header()
        Me.wizard1.SuspendLayout()
        Me.wzpLoadFirmware.SuspendLayout()
        Me.wzpStart.SuspendLayout()
        Me.wzpMakeCustomerFile.SuspendLayout()
        Me.wzpSendSettings.SuspendLayout()
        CType(Me.dgvSettings, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.wzpSendLanguage.SuspendLayout()
        CType(Me.dgvTexts, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.wzpFinish.SuspendLayout()
        Me.wzpSerialandunlockkey.SuspendLayout()
        Me.SuspendLayout()
        '
        'serialPort1
        '
        Me.serialPort1.BaudRate = 625000
        '
        'bgwDownloader
        '
        Me.bgwDownloader.WorkerReportsProgress = True
        Me.bgwDownloader.WorkerSupportsCancellation = True
        '
        'bgwMonitor
        '
        Me.bgwMonitor.WorkerReportsProgress = True
        Me.bgwMonitor.WorkerSupportsCancellation = True
        '
        'bkgBinary
        '
        Me.bkgBinary.WorkerReportsProgress = True
        Me.bkgBinary.WorkerSupportsCancellation = True
        '
        'wizard1
        '
        Me.wizard1.Controls.Add(Me.wzpStart)
        Me.wizard1.Controls.Add(Me.wzpLoadFirmware)
        Me.wizard1.Controls.Add(Me.wzpSerialandunlockkey)
        Me.wizard1.Controls.Add(Me.wzpFinish)
        Me.wizard1.Controls.Add(Me.wzpSendLanguage)
        Me.wizard1.Controls.Add(Me.wzpSendSettings)
        Me.wizard1.Controls.Add(Me.wzpMakeCustomerFile)
        Me.wizard1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.wizard1.Font = New System.Drawing.Font("Arial", 8.25!)
        Me.wizard1.Location = New System.Drawing.Point(0, 0)
        Me.wizard1.Name = "wizard1"
        Me.wizard1.Pages.AddRange(New Gui.Wizard.WizardPage() {Me.wzpStart, Me.wzpLoadFirmware, Me.wzpSerialandunlockkey, Me.wzpFinish, Me.wzpSendLanguage, Me.wzpSendSettings, Me.wzpMakeCustomerFile})
        Me.wizard1.Size = New System.Drawing.Size(571, 355)
        Me.wizard1.TabIndex = 1
        '
        'wzpLoadFirmware
        '
        Me.wzpLoadFirmware.Controls.Add(Me.hedBootloader)
        Me.wzpLoadFirmware.Controls.Add(Me.progressBar1)
        Me.wzpLoadFirmware.Controls.Add(Me.LogButton)
        Me.wzpLoadFirmware.Controls.Add(Me.DownloadButton)
        Me.wzpLoadFirmware.Controls.Add(Me.MessageText)
        Me.wzpLoadFirmware.Controls.Add(Me.ComPortlabel)
        Me.wzpLoadFirmware.Controls.Add(Me.ComPortBox)
        Me.wzpLoadFirmware.Controls.Add(Me.SRecordPathText)
        Me.wzpLoadFirmware.Controls.Add(Me.Browse)
        Me.wzpLoadFirmware.Dock = System.Windows.Forms.DockStyle.Fill
        Me.wzpLoadFirmware.IsFinishPage = False
        Me.wzpLoadFirmware.Location = New System.Drawing.Point(0, 0)
        Me.wzpLoadFirmware.Name = "wzpLoadFirmware"
        Me.wzpLoadFirmware.Size = New System.Drawing.Size(571, 307)
        Me.wzpLoadFirmware.TabIndex = 1
        '
        'hedBootloader
        '
        Me.hedBootloader.BackColor = System.Drawing.SystemColors.Control
        Me.hedBootloader.CausesValidation = False
        Me.hedBootloader.Description = "Flash the device"
        Me.hedBootloader.Dock = System.Windows.Forms.DockStyle.Top
        Me.hedBootloader.Image = CType(resources.GetObject("hedBootloader.Image"), System.Drawing.Image)
        Me.hedBootloader.Location = New System.Drawing.Point(0, 0)
        Me.hedBootloader.Name = "hedBootloader"
        Me.hedBootloader.Size = New System.Drawing.Size(571, 64)
        Me.hedBootloader.TabIndex = 16
        Me.hedBootloader.TabStop = False
        Me.hedBootloader.Title = "Firmware"
        '
        'progressBar1
        '
        Me.progressBar1.Location = New System.Drawing.Point(8, 125)
        Me.progressBar1.Name = "progressBar1"
        Me.progressBar1.Size = New System.Drawing.Size(559, 22)
        Me.progressBar1.TabIndex = 15
        '
        'LogButton
        '
        Me.LogButton.Location = New System.Drawing.Point(8, 96)
        Me.LogButton.Name = "LogButton"
        Me.LogButton.Size = New System.Drawing.Size(75, 22)
        Me.LogButton.TabIndex = 2
        Me.LogButton.Text = "Log"
        Me.LogButton.UseVisualStyleBackColor = True
        Me.LogButton.Visible = False
        '
        'DownloadButton
        '
        Me.DownloadButton.Enabled = False
        Me.DownloadButton.Location = New System.Drawing.Point(492, 98)
        Me.DownloadButton.Name = "DownloadButton"
        Me.DownloadButton.Size = New System.Drawing.Size(75, 22)
        Me.DownloadButton.TabIndex = 1
        Me.DownloadButton.Text = "Download"
        Me.DownloadButton.UseVisualStyleBackColor = True
        '
        'MessageText
        '
        Me.MessageText.Location = New System.Drawing.Point(8, 153)
        Me.MessageText.Multiline = True
        Me.MessageText.Name = "MessageText"
        Me.MessageText.ReadOnly = True
        Me.MessageText.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.MessageText.Size = New System.Drawing.Size(559, 146)
        Me.MessageText.TabIndex = 12
        Me.MessageText.TabStop = False
        '
        'ComPortlabel
        '
        Me.ComPortlabel.AutoSize = True
        Me.ComPortlabel.Location = New System.Drawing.Point(357, 102)
        Me.ComPortlabel.Name = "ComPortlabel"
        Me.ComPortlabel.Size = New System.Drawing.Size(48, 13)
        Me.ComPortlabel.TabIndex = 11
        Me.ComPortlabel.Text = "ComPort"
        Me.ComPortlabel.Visible = False
        '
        'ComPortBox
        '
        Me.ComPortBox.FormattingEnabled = True
        Me.ComPortBox.Location = New System.Drawing.Point(411, 99)
        Me.ComPortBox.Name = "ComPortBox"
        Me.ComPortBox.Size = New System.Drawing.Size(75, 21)
        Me.ComPortBox.TabIndex = 10
        Me.ComPortBox.TabStop = False
        Me.ComPortBox.Visible = False
        '
        'SRecordPathText
        '
        Me.SRecordPathText.Location = New System.Drawing.Point(8, 70)
        Me.SRecordPathText.Name = "SRecordPathText"
        Me.SRecordPathText.ReadOnly = True
        Me.SRecordPathText.Size = New System.Drawing.Size(478, 21)
        Me.SRecordPathText.TabIndex = 9
        Me.SRecordPathText.TabStop = False
        '
        'Browse
        '
        Me.Browse.Location = New System.Drawing.Point(492, 69)
        Me.Browse.Name = "Browse"
        Me.Browse.Size = New System.Drawing.Size(75, 22)
        Me.Browse.TabIndex = 0
        Me.Browse.Text = "Browse"
        Me.Browse.UseVisualStyleBackColor = True
        '
        'wzpStart
        '
        Me.wzpStart.Controls.Add(Me.ifpStart)
        Me.wzpStart.Dock = System.Windows.Forms.DockStyle.Fill
        Me.wzpStart.IsFinishPage = False
        Me.wzpStart.Location = New System.Drawing.Point(0, 0)
        Me.wzpStart.Name = "wzpStart"
        Me.wzpStart.Size = New System.Drawing.Size(571, 307)
        Me.wzpStart.TabIndex = 4
        '
        'ifpStart
        '
        Me.ifpStart.BackColor = System.Drawing.Color.White
        Me.ifpStart.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ifpStart.Image = CType(resources.GetObject("ifpStart.Image"), System.Drawing.Image)
        Me.ifpStart.Location = New System.Drawing.Point(0, 0)
        Me.ifpStart.Name = "ifpStart"
        Me.ifpStart.PageText = "Welcome to the configuration wizard for burning firmware, language and settings " & _
            "to O400 hardware."
        Me.ifpStart.PageTitle = "Welcome!"
        Me.ifpStart.Size = New System.Drawing.Size(571, 307)
        Me.ifpStart.TabIndex = 0
        Me.ifpStart.TabStop = False
        '
        'wzpMakeCustomerFile
        '
        Me.wzpMakeCustomerFile.Controls.Add(Me.label1)
        Me.wzpMakeCustomerFile.Controls.Add(Me.txtCustOutput)
        Me.wzpMakeCustomerFile.Controls.Add(Me.lblSettings)
        Me.wzpMakeCustomerFile.Controls.Add(Me.lblLanguageFile)
        Me.wzpMakeCustomerFile.Controls.Add(Me.lblFirmware)
        Me.wzpMakeCustomerFile.Controls.Add(Me.txtCustSettings)
        Me.wzpMakeCustomerFile.Controls.Add(Me.cmdGetSettingsName)
        Me.wzpMakeCustomerFile.Controls.Add(Me.txtCustFirmware)
        Me.wzpMakeCustomerFile.Controls.Add(Me.cmdGetFirmwarename)
        Me.wzpMakeCustomerFile.Controls.Add(Me.txtCustLanguage)
        Me.wzpMakeCustomerFile.Controls.Add(Me.cmdGetLanguageName)
        Me.wzpMakeCustomerFile.Controls.Add(Me.cmdMakeCustomerFile)
        Me.wzpMakeCustomerFile.Controls.Add(Me.hedMakeCustomerFile)
        Me.wzpMakeCustomerFile.Dock = System.Windows.Forms.DockStyle.Fill
        Me.wzpMakeCustomerFile.IsFinishPage = False
        Me.wzpMakeCustomerFile.Location = New System.Drawing.Point(0, 0)
        Me.wzpMakeCustomerFile.Name = "wzpMakeCustomerFile"
        Me.wzpMakeCustomerFile.Size = New System.Drawing.Size(571, 307)
        Me.wzpMakeCustomerFile.TabIndex = 6
        '
        'label1
        '
        Me.label1.AutoSize = True
        Me.label1.Location = New System.Drawing.Point(3, 227)
        Me.label1.Name = "label1"
        Me.label1.Size = New System.Drawing.Size(41, 13)
        Me.label1.TabIndex = 53
        Me.label1.Text = "Output"
        '
        'txtCustOutput
        '
        Me.txtCustOutput.Location = New System.Drawing.Point(6, 243)
        Me.txtCustOutput.Name = "txtCustOutput"
        Me.txtCustOutput.ReadOnly = True
        Me.txtCustOutput.Size = New System.Drawing.Size(478, 21)
        Me.txtCustOutput.TabIndex = 52
        Me.txtCustOutput.TabStop = False
        '
        'lblSettings
        '
        Me.lblSettings.AutoSize = True
        Me.lblSettings.Location = New System.Drawing.Point(3, 176)
        Me.lblSettings.Name = "lblSettings"
        Me.lblSettings.Size = New System.Drawing.Size(46, 13)
        Me.lblSettings.TabIndex = 51
        Me.lblSettings.Text = "Settings"
        '
        'lblLanguageFile
        '
        Me.lblLanguageFile.AutoSize = True
        Me.lblLanguageFile.Location = New System.Drawing.Point(3, 126)
        Me.lblLanguageFile.Name = "lblLanguageFile"
        Me.lblLanguageFile.Size = New System.Drawing.Size(54, 13)
        Me.lblLanguageFile.TabIndex = 50
        Me.lblLanguageFile.Text = "Language"
        '
        'lblFirmware
        '
        Me.lblFirmware.AutoSize = True
        Me.lblFirmware.Location = New System.Drawing.Point(3, 79)
        Me.lblFirmware.Name = "lblFirmware"
        Me.lblFirmware.Size = New System.Drawing.Size(51, 13)
        Me.lblFirmware.TabIndex = 49
        Me.lblFirmware.Text = "Firmware"
        '
        'txtCustSettings
        '
        Me.txtCustSettings.Location = New System.Drawing.Point(6, 192)
        Me.txtCustSettings.Name = "txtCustSettings"
        Me.txtCustSettings.ReadOnly = True
        Me.txtCustSettings.Size = New System.Drawing.Size(478, 21)
        Me.txtCustSettings.TabIndex = 48
        Me.txtCustSettings.TabStop = False
        '
        'cmdGetSettingsName
        '
        Me.cmdGetSettingsName.Location = New System.Drawing.Point(490, 192)
        Me.cmdGetSettingsName.Name = "cmdGetSettingsName"
        Me.cmdGetSettingsName.Size = New System.Drawing.Size(75, 22)
        Me.cmdGetSettingsName.TabIndex = 47
        Me.cmdGetSettingsName.Text = "Browse"
        Me.cmdGetSettingsName.UseVisualStyleBackColor = True
        '
        'txtCustFirmware
        '
        Me.txtCustFirmware.Location = New System.Drawing.Point(6, 95)
        Me.txtCustFirmware.Name = "txtCustFirmware"
        Me.txtCustFirmware.ReadOnly = True
        Me.txtCustFirmware.Size = New System.Drawing.Size(478, 21)
        Me.txtCustFirmware.TabIndex = 46
        Me.txtCustFirmware.TabStop = False
        '
        'cmdGetFirmwarename
        '
        Me.cmdGetFirmwarename.Location = New System.Drawing.Point(490, 95)
        Me.cmdGetFirmwarename.Name = "cmdGetFirmwarename"
        Me.cmdGetFirmwarename.Size = New System.Drawing.Size(75, 22)
        Me.cmdGetFirmwarename.TabIndex = 45
        Me.cmdGetFirmwarename.Text = "Browse"
        Me.cmdGetFirmwarename.UseVisualStyleBackColor = True
        '
        'txtCustLanguage
        '
        Me.txtCustLanguage.Location = New System.Drawing.Point(6, 142)
        Me.txtCustLanguage.Name = "txtCustLanguage"
        Me.txtCustLanguage.ReadOnly = True
        Me.txtCustLanguage.Size = New System.Drawing.Size(478, 21)
        Me.txtCustLanguage.TabIndex = 44
        Me.txtCustLanguage.TabStop = False
        '
        'cmdGetLanguageName
        '
        Me.cmdGetLanguageName.Location = New System.Drawing.Point(490, 142)
        Me.cmdGetLanguageName.Name = "cmdGetLanguageName"
        Me.cmdGetLanguageName.Size = New System.Drawing.Size(75, 22)
        Me.cmdGetLanguageName.TabIndex = 43
        Me.cmdGetLanguageName.Text = "Browse"
        Me.cmdGetLanguageName.UseVisualStyleBackColor = True
        '
        'cmdMakeCustomerFile
        '
        Me.cmdMakeCustomerFile.Location = New System.Drawing.Point(443, 270)
        Me.cmdMakeCustomerFile.Name = "cmdMakeCustomerFile"
        Me.cmdMakeCustomerFile.Size = New System.Drawing.Size(122, 23)
        Me.cmdMakeCustomerFile.TabIndex = 4
        Me.cmdMakeCustomerFile.Text = "Make customer file"
        Me.cmdMakeCustomerFile.UseVisualStyleBackColor = True
        '
        'hedMakeCustomerFile
        '
        Me.hedMakeCustomerFile.BackColor = System.Drawing.SystemColors.Control
        Me.hedMakeCustomerFile.CausesValidation = False
        Me.hedMakeCustomerFile.Description = "Make customer files for language, firmware, settings"
        Me.hedMakeCustomerFile.Dock = System.Windows.Forms.DockStyle.Top
        Me.hedMakeCustomerFile.Image = CType(resources.GetObject("hedMakeCustomerFile.Image"), System.Drawing.Image)
        Me.hedMakeCustomerFile.Location = New System.Drawing.Point(0, 0)
        Me.hedMakeCustomerFile.Name = "hedMakeCustomerFile"
        Me.hedMakeCustomerFile.Size = New System.Drawing.Size(571, 64)
        Me.hedMakeCustomerFile.TabIndex = 0
        Me.hedMakeCustomerFile.Title = "Files"
        '
        'wzpSendSettings
        '
        Me.wzpSendSettings.Controls.Add(Me.dgvSettings)
        Me.wzpSendSettings.Controls.Add(Me.hedSettings)
        Me.wzpSendSettings.Controls.Add(Me.progressBar2)
        Me.wzpSendSettings.Controls.Add(Me.txtSettingsFilename)
        Me.wzpSendSettings.Controls.Add(Me.cmdSettingsBrowse)
        Me.wzpSendSettings.Controls.Add(Me.cmdSendSettings)
        Me.wzpSendSettings.Dock = System.Windows.Forms.DockStyle.Fill
        Me.wzpSendSettings.IsFinishPage = False
        Me.wzpSendSettings.Location = New System.Drawing.Point(0, 0)
        Me.wzpSendSettings.Name = "wzpSendSettings"
        Me.wzpSendSettings.Size = New System.Drawing.Size(571, 307)
        Me.wzpSendSettings.TabIndex = 3
        '
        'dgvSettings
        '
        Me.dgvSettings.AllowUserToAddRows = False
        Me.dgvSettings.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.AllCells
        Me.dgvSettings.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCells
        Me.dgvSettings.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvSettings.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.dgvSettings.Location = New System.Drawing.Point(0, 126)
        Me.dgvSettings.Name = "dgvSettings"
        Me.dgvSettings.ReadOnly = True
        Me.dgvSettings.RowHeadersVisible = False
        Me.dgvSettings.Size = New System.Drawing.Size(571, 181)
        Me.dgvSettings.TabIndex = 45
        Me.dgvSettings.TabStop = False
        '
        'hedSettings
        '
        Me.hedSettings.BackColor = System.Drawing.SystemColors.Control
        Me.hedSettings.CausesValidation = False
        Me.hedSettings.Description = "Load settings into device."
        Me.hedSettings.Dock = System.Windows.Forms.DockStyle.Top
        Me.hedSettings.Image = CType(resources.GetObject("hedSettings.Image"), System.Drawing.Image)
        Me.hedSettings.Location = New System.Drawing.Point(0, 0)
        Me.hedSettings.Name = "hedSettings"
        Me.hedSettings.Size = New System.Drawing.Size(571, 64)
        Me.hedSettings.TabIndex = 44
        Me.hedSettings.TabStop = False
        Me.hedSettings.Title = "Settings"
        '
        'progressBar2
        '
        Me.progressBar2.Location = New System.Drawing.Point(6, 126)
        Me.progressBar2.Maximum = 200
        Me.progressBar2.Name = "progressBar2"
        Me.progressBar2.Size = New System.Drawing.Size(559, 22)
        Me.progressBar2.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.progressBar2.TabIndex = 43
        Me.progressBar2.Visible = False
        '
        'txtSettingsFilename
        '
        Me.txtSettingsFilename.Location = New System.Drawing.Point(6, 70)
        Me.txtSettingsFilename.Name = "txtSettingsFilename"
        Me.txtSettingsFilename.ReadOnly = True
        Me.txtSettingsFilename.Size = New System.Drawing.Size(478, 21)
        Me.txtSettingsFilename.TabIndex = 42
        Me.txtSettingsFilename.TabStop = False
        '
        'cmdSettingsBrowse
        '
        Me.cmdSettingsBrowse.Location = New System.Drawing.Point(490, 70)
        Me.cmdSettingsBrowse.Name = "cmdSettingsBrowse"
        Me.cmdSettingsBrowse.Size = New System.Drawing.Size(75, 22)
        Me.cmdSettingsBrowse.TabIndex = 0
        Me.cmdSettingsBrowse.Text = "Browse"
        Me.cmdSettingsBrowse.UseVisualStyleBackColor = True
        '
        'cmdSendSettings
        '
        Me.cmdSendSettings.Location = New System.Drawing.Point(490, 98)
        Me.cmdSendSettings.Name = "cmdSendSettings"
        Me.cmdSendSettings.Size = New System.Drawing.Size(75, 22)
        Me.cmdSendSettings.TabIndex = 1
        Me.cmdSendSettings.Text = "Send"
        Me.cmdSendSettings.UseVisualStyleBackColor = True
        '
        'wzpSendLanguage
        '
        Me.wzpSendLanguage.Controls.Add(Me.dgvTexts)
        Me.wzpSendLanguage.Controls.Add(Me.pgrLanguage)
        Me.wzpSendLanguage.Controls.Add(Me.txtFileName)
        Me.wzpSendLanguage.Controls.Add(Me.cmdBrowseForText)
        Me.wzpSendLanguage.Controls.Add(Me.cmdSendStrings)
        Me.wzpSendLanguage.Controls.Add(Me.hedLanguage)
        Me.wzpSendLanguage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.wzpSendLanguage.IsFinishPage = False
        Me.wzpSendLanguage.Location = New System.Drawing.Point(0, 0)
        Me.wzpSendLanguage.Name = "wzpSendLanguage"
        Me.wzpSendLanguage.Size = New System.Drawing.Size(571, 307)
        Me.wzpSendLanguage.TabIndex = 2
        '
        'dgvTexts
        '
        Me.dgvTexts.AllowUserToAddRows = False
        Me.dgvTexts.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.AllCells
        Me.dgvTexts.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCells
        Me.dgvTexts.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvTexts.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.dgvTexts.Location = New System.Drawing.Point(0, 154)
        Me.dgvTexts.Name = "dgvTexts"
        Me.dgvTexts.ReadOnly = True
        Me.dgvTexts.RowHeadersVisible = False
        Me.dgvTexts.Size = New System.Drawing.Size(571, 153)
        Me.dgvTexts.TabIndex = 40
        Me.dgvTexts.TabStop = False
        '
        'pgrLanguage
        '
        Me.pgrLanguage.Location = New System.Drawing.Point(6, 126)
        Me.pgrLanguage.Maximum = 200
        Me.pgrLanguage.Name = "pgrLanguage"
        Me.pgrLanguage.Size = New System.Drawing.Size(559, 22)
        Me.pgrLanguage.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.pgrLanguage.TabIndex = 39
        '
        'txtFileName
        '
        Me.txtFileName.Location = New System.Drawing.Point(6, 70)
        Me.txtFileName.Name = "txtFileName"
        Me.txtFileName.ReadOnly = True
        Me.txtFileName.Size = New System.Drawing.Size(478, 21)
        Me.txtFileName.TabIndex = 38
        Me.txtFileName.TabStop = False
        '
        'cmdBrowseForText
        '
        Me.cmdBrowseForText.Location = New System.Drawing.Point(490, 70)
        Me.cmdBrowseForText.Name = "cmdBrowseForText"
        Me.cmdBrowseForText.Size = New System.Drawing.Size(75, 22)
        Me.cmdBrowseForText.TabIndex = 0
        Me.cmdBrowseForText.Text = "Browse"
        Me.cmdBrowseForText.UseVisualStyleBackColor = True
        '
        'cmdSendStrings
        '
        Me.cmdSendStrings.Location = New System.Drawing.Point(490, 98)
        Me.cmdSendStrings.Name = "cmdSendStrings"
        Me.cmdSendStrings.Size = New System.Drawing.Size(75, 22)
        Me.cmdSendStrings.TabIndex = 1
        Me.cmdSendStrings.Text = "Send"
        Me.cmdSendStrings.UseVisualStyleBackColor = True
        '
        'hedLanguage
        '
        Me.hedLanguage.BackColor = System.Drawing.SystemColors.Control
        Me.hedLanguage.CausesValidation = False
        Me.hedLanguage.Description = "Load language  into device."
        Me.hedLanguage.Dock = System.Windows.Forms.DockStyle.Top
        Me.hedLanguage.Image = CType(resources.GetObject("hedLanguage.Image"), System.Drawing.Image)
        Me.hedLanguage.Location = New System.Drawing.Point(0, 0)
        Me.hedLanguage.Name = "hedLanguage"
        Me.hedLanguage.Size = New System.Drawing.Size(571, 64)
        Me.hedLanguage.TabIndex = 0
        Me.hedLanguage.TabStop = False
        Me.hedLanguage.Title = "Language"
        '
        'wzpFinish
        '
        Me.wzpFinish.Controls.Add(Me.ifpEnd)
        Me.wzpFinish.Dock = System.Windows.Forms.DockStyle.Fill
        Me.wzpFinish.IsFinishPage = True
        Me.wzpFinish.Location = New System.Drawing.Point(0, 0)
        Me.wzpFinish.Name = "wzpFinish"
        Me.wzpFinish.Size = New System.Drawing.Size(571, 307)
        Me.wzpFinish.TabIndex = 5
        '
        'ifpEnd
        '
        Me.ifpEnd.BackColor = System.Drawing.Color.White
        Me.ifpEnd.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ifpEnd.Image = CType(resources.GetObject("ifpEnd.Image"), System.Drawing.Image)
        Me.ifpEnd.Location = New System.Drawing.Point(0, 0)
        Me.ifpEnd.Name = "ifpEnd"
        Me.ifpEnd.PageText = "This completes the configuration of the device."
        Me.ifpEnd.PageTitle = "All finished!"
        Me.ifpEnd.Size = New System.Drawing.Size(571, 307)
        Me.ifpEnd.TabIndex = 0
        Me.ifpEnd.TabStop = False
        '
        'wzpSerialandunlockkey
        '
        Me.wzpSerialandunlockkey.Controls.Add(Me.cmdCopyToClipboard)
        Me.wzpSerialandunlockkey.Controls.Add(Me.txtsettingslockedinfo)
        Me.wzpSerialandunlockkey.Controls.Add(Me.label4)
        Me.wzpSerialandunlockkey.Controls.Add(Me.txtSettings)
        Me.wzpSerialandunlockkey.Controls.Add(Me.label3)
        Me.wzpSerialandunlockkey.Controls.Add(Me.label2)
        Me.wzpSerialandunlockkey.Controls.Add(Me.txtSerialnumber)
        Me.wzpSerialandunlockkey.Controls.Add(Me.txtUnlockey)
        Me.wzpSerialandunlockkey.Controls.Add(Me.hedSettingslocked)
        Me.wzpSerialandunlockkey.Dock = System.Windows.Forms.DockStyle.Fill
        Me.wzpSerialandunlockkey.IsFinishPage = False
        Me.wzpSerialandunlockkey.Location = New System.Drawing.Point(0, 0)
        Me.wzpSerialandunlockkey.Name = "wzpSerialandunlockkey"
        Me.wzpSerialandunlockkey.Size = New System.Drawing.Size(571, 307)
        Me.wzpSerialandunlockkey.TabIndex = 7
        '
        'cmdCopyToClipboard
        '
        Me.cmdCopyToClipboard.Location = New System.Drawing.Point(118, 242)
        Me.cmdCopyToClipboard.Name = "cmdCopyToClipboard"
        Me.cmdCopyToClipboard.Size = New System.Drawing.Size(344, 23)
        Me.cmdCopyToClipboard.TabIndex = 25
        Me.cmdCopyToClipboard.Text = "Copy to clipboard"
        Me.cmdCopyToClipboard.UseVisualStyleBackColor = True
        '
        'txtsettingslockedinfo
        '
        Me.txtsettingslockedinfo.Location = New System.Drawing.Point(118, 84)
        Me.txtsettingslockedinfo.Multiline = True
        Me.txtsettingslockedinfo.Name = "txtsettingslockedinfo"
        Me.txtsettingslockedinfo.ReadOnly = True
        Me.txtsettingslockedinfo.Size = New System.Drawing.Size(344, 152)
        Me.txtsettingslockedinfo.TabIndex = 24
        '
        'label4
        '
        Me.label4.AutoSize = True
        Me.label4.Location = New System.Drawing.Point(182, 185)
        Me.label4.Name = "label4"
        Me.label4.Size = New System.Drawing.Size(46, 13)
        Me.label4.TabIndex = 23
        Me.label4.Text = "Settings"
        '
        'txtSettings
        '
        Me.txtSettings.Location = New System.Drawing.Point(185, 201)
        Me.txtSettings.Name = "txtSettings"
        Me.txtSettings.ReadOnly = True
        Me.txtSettings.Size = New System.Drawing.Size(204, 21)
        Me.txtSettings.TabIndex = 22
        '
        'label3
        '
        Me.label3.AutoSize = True
        Me.label3.Location = New System.Drawing.Point(182, 134)
        Me.label3.Name = "label3"
        Me.label3.Size = New System.Drawing.Size(59, 13)
        Me.label3.TabIndex = 21
        Me.label3.Text = "Unlock key"
        '
        'label2
        '
        Me.label2.AutoSize = True
        Me.label2.Location = New System.Drawing.Point(182, 84)
        Me.label2.Name = "label2"
        Me.label2.Size = New System.Drawing.Size(73, 13)
        Me.label2.TabIndex = 20
        Me.label2.Text = "Serial number"
        '
        'txtSerialnumber
        '
        Me.txtSerialnumber.Location = New System.Drawing.Point(185, 100)
        Me.txtSerialnumber.Name = "txtSerialnumber"
        Me.txtSerialnumber.ReadOnly = True
        Me.txtSerialnumber.Size = New System.Drawing.Size(204, 21)
        Me.txtSerialnumber.TabIndex = 19
        '
        'txtUnlockey
        '
        Me.txtUnlockey.Location = New System.Drawing.Point(185, 150)
        Me.txtUnlockey.Name = "txtUnlockey"
        Me.txtUnlockey.ReadOnly = True
        Me.txtUnlockey.Size = New System.Drawing.Size(204, 21)
        Me.txtUnlockey.TabIndex = 18
        '
        'hedSettingslocked
        '
        Me.hedSettingslocked.BackColor = System.Drawing.SystemColors.Control
        Me.hedSettingslocked.CausesValidation = False
        Me.hedSettingslocked.Description = "Some settings are locked. For serial unlockey and other information copy below t" & _
            "ext in excel sheet."
        Me.hedSettingslocked.Dock = System.Windows.Forms.DockStyle.Top
        Me.hedSettingslocked.Image = CType(resources.GetObject("hedSettingslocked.Image"), System.Drawing.Image)
        Me.hedSettingslocked.Location = New System.Drawing.Point(0, 0)
        Me.hedSettingslocked.Name = "hedSettingslocked"
        Me.hedSettingslocked.Size = New System.Drawing.Size(571, 64)
        Me.hedSettingslocked.TabIndex = 17
        Me.hedSettingslocked.TabStop = False
        Me.hedSettingslocked.Title = "Serial and unlocey"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(571, 355)
        Me.Controls.Add(Me.wizard1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "O400 Configuration Wizard"
        Me.wizard1.ResumeLayout(False)
        Me.wzpLoadFirmware.ResumeLayout(False)
        Me.wzpLoadFirmware.PerformLayout()
        Me.wzpStart.ResumeLayout(False)
        Me.wzpMakeCustomerFile.ResumeLayout(False)
        Me.wzpMakeCustomerFile.PerformLayout()
        Me.wzpSendSettings.ResumeLayout(False)
        Me.wzpSendSettings.PerformLayout()
        CType(Me.dgvSettings, System.ComponentModel.ISupportInitialize).EndInit()
        Me.wzpSendLanguage.ResumeLayout(False)
        Me.wzpSendLanguage.PerformLayout()
        CType(Me.dgvTexts, System.ComponentModel.ISupportInitialize).EndInit()
        Me.wzpFinish.ResumeLayout(False)
        Me.wzpSerialandunlockkey.ResumeLayout(False)
        Me.wzpSerialandunlockkey.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pgrLanguage As System.Windows.Forms.ProgressBar
    Friend WithEvents txtFileName As System.Windows.Forms.TextBox
    Friend WithEvents cmdBrowseForText As System.Windows.Forms.Button
    Friend WithEvents cmdSendStrings As System.Windows.Forms.Button
    Private WithEvents wizard1 As Gui.Wizard.Wizard
    Private WithEvents wzpLoadFirmware As Gui.Wizard.WizardPage
    Private WithEvents hedBootloader As Gui.Wizard.Header
    Private WithEvents progressBar1 As System.Windows.Forms.ProgressBar
    Private WithEvents LogButton As System.Windows.Forms.Button
    Private WithEvents DownloadButton As System.Windows.Forms.Button
    Private WithEvents MessageText As System.Windows.Forms.TextBox
    Private WithEvents ComPortlabel As System.Windows.Forms.Label
    Private WithEvents ComPortBox As System.Windows.Forms.ComboBox
    Private WithEvents SRecordPathText As System.Windows.Forms.TextBox
    Private WithEvents Browse As System.Windows.Forms.Button
    Private WithEvents wzpStart As Gui.Wizard.WizardPage
    Private WithEvents ifpStart As Gui.Wizard.InfoPage
    Private WithEvents wzpSendLanguage As Gui.Wizard.WizardPage
    Private WithEvents hedLanguage As Gui.Wizard.Header
    Private WithEvents wzpSendSettings As Gui.Wizard.WizardPage
    Private WithEvents hedSettings As Gui.Wizard.Header
    Friend WithEvents progressBar2 As System.Windows.Forms.ProgressBar
    Friend WithEvents txtSettingsFilename As System.Windows.Forms.TextBox
    Friend WithEvents cmdSettingsBrowse As System.Windows.Forms.Button
    Friend WithEvents cmdSendSettings As System.Windows.Forms.Button
    Private WithEvents wzpFinish As Gui.Wizard.WizardPage
    Private WithEvents ifpEnd As Gui.Wizard.InfoPage
    Friend WithEvents dgvTexts As System.Windows.Forms.DataGridView
    Friend WithEvents dgvSettings As System.Windows.Forms.DataGridView
    Private WithEvents wzpMakeCustomerFile As Gui.Wizard.WizardPage
    Private WithEvents cmdMakeCustomerFile As System.Windows.Forms.Button
    Private WithEvents hedMakeCustomerFile As Gui.Wizard.Header
    Private WithEvents lblSettings As System.Windows.Forms.Label
    Private WithEvents lblLanguageFile As System.Windows.Forms.Label
    Private WithEvents lblFirmware As System.Windows.Forms.Label
    Friend WithEvents txtCustSettings As System.Windows.Forms.TextBox
    Friend WithEvents cmdGetSettingsName As System.Windows.Forms.Button
    Friend WithEvents txtCustFirmware As System.Windows.Forms.TextBox
    Friend WithEvents cmdGetFirmwarename As System.Windows.Forms.Button
    Friend WithEvents txtCustLanguage As System.Windows.Forms.TextBox
    Friend WithEvents cmdGetLanguageName As System.Windows.Forms.Button
    Private WithEvents label1 As System.Windows.Forms.Label
    Friend WithEvents txtCustOutput As System.Windows.Forms.TextBox
    Private WithEvents wzpSerialandunlockkey As Gui.Wizard.WizardPage
    Private WithEvents hedSettingslocked As Gui.Wizard.Header
    Private WithEvents label3 As System.Windows.Forms.Label
    Private WithEvents label2 As System.Windows.Forms.Label
    Private WithEvents txtSerialnumber As System.Windows.Forms.TextBox
    Private WithEvents txtUnlockey As System.Windows.Forms.TextBox
    Private WithEvents label4 As System.Windows.Forms.Label
    Private WithEvents txtSettings As System.Windows.Forms.TextBox
    Private WithEvents txtsettingslockedinfo As System.Windows.Forms.TextBox
    Private WithEvents cmdCopyToClipboard As System.Windows.Forms.Button
    Private WithEvents serialPort1 As System.IO.Ports.SerialPort
    Private WithEvents openSRecordDialog As System.Windows.Forms.OpenFileDialog
    Private WithEvents bgwDownloader As System.ComponentModel.BackgroundWorker
    Private WithEvents bgwMonitor As System.ComponentModel.BackgroundWorker
    Private WithEvents bkgBinary As System.ComponentModel.BackgroundWorker
End Class
End Namespace
