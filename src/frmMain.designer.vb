Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.btnConvert = New System.Windows.Forms.Button
        Me.txtSrcImages = New System.Windows.Forms.TextBox
        Me.grpSrc = New System.Windows.Forms.GroupBox
        Me.txtSchema = New System.Windows.Forms.TextBox
        Me.Label16 = New System.Windows.Forms.Label
        Me.btnSrcFile = New System.Windows.Forms.Button
        Me.btnTestDataSource = New System.Windows.Forms.Button
        Me.btnSrcPath = New System.Windows.Forms.Button
        Me.txtSrcDataFolder = New System.Windows.Forms.TextBox
        Me.txtAXData = New System.Windows.Forms.TextBox
        Me.txtAXImage = New System.Windows.Forms.TextBox
        Me.Label10 = New System.Windows.Forms.Label
        Me.Label9 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.cboApplication = New System.Windows.Forms.ComboBox
        Me.txtSrcDatabase = New System.Windows.Forms.TextBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.txtSrcSql = New System.Windows.Forms.TextBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.btnAnnotations = New System.Windows.Forms.Button
        Me.btnSrcImages = New System.Windows.Forms.Button
        Me.txtImageFolderName = New System.Windows.Forms.TextBox
        Me.Label12 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.txtAnnPath = New System.Windows.Forms.TextBox
        Me.btnLog = New System.Windows.Forms.Button
        Me.Label2 = New System.Windows.Forms.Label
        Me.txtLog = New System.Windows.Forms.TextBox
        Me.grpImg = New System.Windows.Forms.GroupBox
        Me.chkSearchAll = New System.Windows.Forms.CheckBox
        Me.chkConvertAnnotations = New System.Windows.Forms.CheckBox
        Me.radMove = New System.Windows.Forms.RadioButton
        Me.radCopySkip = New System.Windows.Forms.RadioButton
        Me.radCopy = New System.Windows.Forms.RadioButton
        Me.dlgFolder = New System.Windows.Forms.FolderBrowserDialog
        Me.grpDest = New System.Windows.Forms.GroupBox
        Me.txtDate = New System.Windows.Forms.TextBox
        Me.Label14 = New System.Windows.Forms.Label
        Me.cboInstruments = New System.Windows.Forms.ComboBox
        Me.Label13 = New System.Windows.Forms.Label
        Me.Label11 = New System.Windows.Forms.Label
        Me.cboDepartments = New System.Windows.Forms.ComboBox
        Me.txtDestDatabase = New System.Windows.Forms.TextBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.txtDestSql = New System.Windows.Forms.TextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.txtDocNumber = New System.Windows.Forms.TextBox
        Me.Label15 = New System.Windows.Forms.Label
        Me.btnCancel = New System.Windows.Forms.Button
        Me.lblStatus = New System.Windows.Forms.Label
        Me.linkSettings = New System.Windows.Forms.LinkLabel
        Me.gbItems = New System.Windows.Forms.GroupBox
        Me.chkTables = New System.Windows.Forms.CheckBox
        Me.chkImages = New System.Windows.Forms.CheckBox
        Me.chkLegals = New System.Windows.Forms.CheckBox
        Me.chkParties = New System.Windows.Forms.CheckBox
        Me.chkDocuments = New System.Windows.Forms.CheckBox
        Me.chkSubdivisions = New System.Windows.Forms.CheckBox
        Me.chkInstruments = New System.Windows.Forms.CheckBox
        Me.dlgFile = New System.Windows.Forms.OpenFileDialog
        Me.lblVersion = New System.Windows.Forms.Label
        Me.chkAnnIDs = New System.Windows.Forms.CheckBox
        Me.chkRotateAnnotation = New System.Windows.Forms.CheckBox
        Me.grpSrc.SuspendLayout()
        Me.grpImg.SuspendLayout()
        Me.grpDest.SuspendLayout()
        Me.gbItems.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnConvert
        '
        Me.btnConvert.Location = New System.Drawing.Point(499, 422)
        Me.btnConvert.Name = "btnConvert"
        Me.btnConvert.Size = New System.Drawing.Size(100, 23)
        Me.btnConvert.TabIndex = 5
        Me.btnConvert.Text = "Convert"
        Me.btnConvert.UseVisualStyleBackColor = True
        '
        'txtSrcImages
        '
        Me.txtSrcImages.Location = New System.Drawing.Point(530, 311)
        Me.txtSrcImages.Name = "txtSrcImages"
        Me.txtSrcImages.Size = New System.Drawing.Size(17, 20)
        Me.txtSrcImages.TabIndex = 13
        Me.txtSrcImages.Visible = False
        '
        'grpSrc
        '
        Me.grpSrc.Controls.Add(Me.txtSchema)
        Me.grpSrc.Controls.Add(Me.Label16)
        Me.grpSrc.Controls.Add(Me.btnSrcFile)
        Me.grpSrc.Controls.Add(Me.btnTestDataSource)
        Me.grpSrc.Controls.Add(Me.btnSrcPath)
        Me.grpSrc.Controls.Add(Me.txtSrcDataFolder)
        Me.grpSrc.Controls.Add(Me.txtAXData)
        Me.grpSrc.Controls.Add(Me.txtAXImage)
        Me.grpSrc.Controls.Add(Me.Label10)
        Me.grpSrc.Controls.Add(Me.Label9)
        Me.grpSrc.Controls.Add(Me.Label8)
        Me.grpSrc.Controls.Add(Me.cboApplication)
        Me.grpSrc.Controls.Add(Me.txtSrcDatabase)
        Me.grpSrc.Controls.Add(Me.Label7)
        Me.grpSrc.Controls.Add(Me.txtSrcSql)
        Me.grpSrc.Controls.Add(Me.Label6)
        Me.grpSrc.Controls.Add(Me.btnAnnotations)
        Me.grpSrc.Controls.Add(Me.btnSrcImages)
        Me.grpSrc.Location = New System.Drawing.Point(25, 15)
        Me.grpSrc.Name = "grpSrc"
        Me.grpSrc.Size = New System.Drawing.Size(326, 287)
        Me.grpSrc.TabIndex = 0
        Me.grpSrc.TabStop = False
        Me.grpSrc.Text = "Source"
        '
        'txtSchema
        '
        Me.txtSchema.Location = New System.Drawing.Point(17, 124)
        Me.txtSchema.Name = "txtSchema"
        Me.txtSchema.Size = New System.Drawing.Size(252, 20)
        Me.txtSchema.TabIndex = 5
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(14, 108)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(80, 13)
        Me.Label16.TabIndex = 4
        Me.Label16.Text = "Schema Name:"
        '
        'btnSrcFile
        '
        Me.btnSrcFile.Location = New System.Drawing.Point(275, 78)
        Me.btnSrcFile.Name = "btnSrcFile"
        Me.btnSrcFile.Size = New System.Drawing.Size(32, 23)
        Me.btnSrcFile.TabIndex = 20
        Me.btnSrcFile.Text = "..."
        Me.btnSrcFile.UseVisualStyleBackColor = True
        Me.btnSrcFile.Visible = False
        '
        'btnTestDataSource
        '
        Me.btnTestDataSource.Location = New System.Drawing.Point(252, 240)
        Me.btnTestDataSource.Name = "btnTestDataSource"
        Me.btnTestDataSource.Size = New System.Drawing.Size(55, 24)
        Me.btnTestDataSource.TabIndex = 19
        Me.btnTestDataSource.Text = "Test"
        Me.btnTestDataSource.UseVisualStyleBackColor = True
        Me.btnTestDataSource.Visible = False
        '
        'btnSrcPath
        '
        Me.btnSrcPath.Location = New System.Drawing.Point(275, 171)
        Me.btnSrcPath.Name = "btnSrcPath"
        Me.btnSrcPath.Size = New System.Drawing.Size(32, 23)
        Me.btnSrcPath.TabIndex = 0
        Me.btnSrcPath.Text = "..."
        Me.btnSrcPath.UseVisualStyleBackColor = True
        Me.btnSrcPath.Visible = False
        '
        'txtSrcDataFolder
        '
        Me.txtSrcDataFolder.Location = New System.Drawing.Point(264, 171)
        Me.txtSrcDataFolder.Name = "txtSrcDataFolder"
        Me.txtSrcDataFolder.Size = New System.Drawing.Size(10, 20)
        Me.txtSrcDataFolder.TabIndex = 1
        Me.txtSrcDataFolder.Visible = False
        '
        'txtAXData
        '
        Me.txtAXData.Location = New System.Drawing.Point(158, 216)
        Me.txtAXData.Name = "txtAXData"
        Me.txtAXData.Size = New System.Drawing.Size(111, 20)
        Me.txtAXData.TabIndex = 11
        '
        'txtAXImage
        '
        Me.txtAXImage.Location = New System.Drawing.Point(17, 216)
        Me.txtAXImage.Name = "txtAXImage"
        Me.txtAXImage.Size = New System.Drawing.Size(120, 20)
        Me.txtAXImage.TabIndex = 9
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(155, 200)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(63, 13)
        Me.Label10.TabIndex = 10
        Me.Label10.Text = "Data Table:"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(15, 200)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(69, 13)
        Me.Label9.TabIndex = 8
        Me.Label9.Text = "Image Table:"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(14, 153)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(62, 13)
        Me.Label8.TabIndex = 6
        Me.Label8.Text = "Application:"
        '
        'cboApplication
        '
        Me.cboApplication.FormattingEnabled = True
        Me.cboApplication.Location = New System.Drawing.Point(17, 170)
        Me.cboApplication.Name = "cboApplication"
        Me.cboApplication.Size = New System.Drawing.Size(252, 21)
        Me.cboApplication.TabIndex = 7
        '
        'txtSrcDatabase
        '
        Me.txtSrcDatabase.Location = New System.Drawing.Point(17, 78)
        Me.txtSrcDatabase.Name = "txtSrcDatabase"
        Me.txtSrcDatabase.Size = New System.Drawing.Size(252, 20)
        Me.txtSrcDatabase.TabIndex = 3
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(14, 61)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(87, 13)
        Me.Label7.TabIndex = 2
        Me.Label7.Text = "Database Name:"
        '
        'txtSrcSql
        '
        Me.txtSrcSql.Location = New System.Drawing.Point(17, 34)
        Me.txtSrcSql.Name = "txtSrcSql"
        Me.txtSrcSql.Size = New System.Drawing.Size(252, 20)
        Me.txtSrcSql.TabIndex = 1
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(14, 18)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(41, 13)
        Me.Label6.TabIndex = 0
        Me.Label6.Text = "Server:"
        '
        'btnAnnotations
        '
        Me.btnAnnotations.Location = New System.Drawing.Point(275, 211)
        Me.btnAnnotations.Name = "btnAnnotations"
        Me.btnAnnotations.Size = New System.Drawing.Size(14, 23)
        Me.btnAnnotations.TabIndex = 14
        Me.btnAnnotations.Text = "..."
        Me.btnAnnotations.UseVisualStyleBackColor = True
        Me.btnAnnotations.Visible = False
        '
        'btnSrcImages
        '
        Me.btnSrcImages.Location = New System.Drawing.Point(142, 216)
        Me.btnSrcImages.Name = "btnSrcImages"
        Me.btnSrcImages.Size = New System.Drawing.Size(10, 23)
        Me.btnSrcImages.TabIndex = 11
        Me.btnSrcImages.Text = "..."
        Me.btnSrcImages.UseVisualStyleBackColor = True
        Me.btnSrcImages.Visible = False
        '
        'txtImageFolderName
        '
        Me.txtImageFolderName.Location = New System.Drawing.Point(602, 393)
        Me.txtImageFolderName.Name = "txtImageFolderName"
        Me.txtImageFolderName.Size = New System.Drawing.Size(22, 20)
        Me.txtImageFolderName.TabIndex = 7
        Me.txtImageFolderName.Visible = False
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(573, 392)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(102, 13)
        Me.Label12.TabIndex = 6
        Me.Label12.Text = "Image Folder Name:"
        Me.Label12.Visible = False
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(554, 308)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(102, 13)
        Me.Label3.TabIndex = 14
        Me.Label3.Text = "Annotations PathID:"
        Me.Label3.Visible = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(444, 315)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(80, 13)
        Me.Label1.TabIndex = 12
        Me.Label1.Text = "Images PathID:"
        Me.Label1.Visible = False
        '
        'txtAnnPath
        '
        Me.txtAnnPath.Enabled = False
        Me.txtAnnPath.Location = New System.Drawing.Point(656, 308)
        Me.txtAnnPath.Name = "txtAnnPath"
        Me.txtAnnPath.Size = New System.Drawing.Size(32, 20)
        Me.txtAnnPath.TabIndex = 15
        Me.txtAnnPath.Visible = False
        '
        'btnLog
        '
        Me.btnLog.Location = New System.Drawing.Point(276, 246)
        Me.btnLog.Name = "btnLog"
        Me.btnLog.Size = New System.Drawing.Size(32, 23)
        Me.btnLog.TabIndex = 13
        Me.btnLog.Text = "..."
        Me.btnLog.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(15, 231)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(53, 13)
        Me.Label2.TabIndex = 12
        Me.Label2.Text = "Log Path:"
        '
        'txtLog
        '
        Me.txtLog.Location = New System.Drawing.Point(18, 247)
        Me.txtLog.Name = "txtLog"
        Me.txtLog.Size = New System.Drawing.Size(252, 20)
        Me.txtLog.TabIndex = 14
        '
        'grpImg
        '
        Me.grpImg.Controls.Add(Me.chkRotateAnnotation)
        Me.grpImg.Controls.Add(Me.chkAnnIDs)
        Me.grpImg.Controls.Add(Me.chkSearchAll)
        Me.grpImg.Controls.Add(Me.chkConvertAnnotations)
        Me.grpImg.Controls.Add(Me.radMove)
        Me.grpImg.Controls.Add(Me.radCopySkip)
        Me.grpImg.Controls.Add(Me.radCopy)
        Me.grpImg.Location = New System.Drawing.Point(26, 308)
        Me.grpImg.Name = "grpImg"
        Me.grpImg.Size = New System.Drawing.Size(325, 146)
        Me.grpImg.TabIndex = 4
        Me.grpImg.TabStop = False
        Me.grpImg.Text = "Image Options"
        '
        'chkSearchAll
        '
        Me.chkSearchAll.AutoSize = True
        Me.chkSearchAll.Location = New System.Drawing.Point(156, 63)
        Me.chkSearchAll.Name = "chkSearchAll"
        Me.chkSearchAll.Size = New System.Drawing.Size(163, 17)
        Me.chkSearchAll.TabIndex = 4
        Me.chkSearchAll.Text = "Look for images in subfolders"
        Me.chkSearchAll.UseVisualStyleBackColor = True
        Me.chkSearchAll.Visible = False
        '
        'chkConvertAnnotations
        '
        Me.chkConvertAnnotations.AutoSize = True
        Me.chkConvertAnnotations.Location = New System.Drawing.Point(17, 81)
        Me.chkConvertAnnotations.Name = "chkConvertAnnotations"
        Me.chkConvertAnnotations.Size = New System.Drawing.Size(122, 17)
        Me.chkConvertAnnotations.TabIndex = 3
        Me.chkConvertAnnotations.Text = "Convert Annotations"
        Me.chkConvertAnnotations.UseVisualStyleBackColor = True
        '
        'radMove
        '
        Me.radMove.AutoSize = True
        Me.radMove.Location = New System.Drawing.Point(17, 60)
        Me.radMove.Name = "radMove"
        Me.radMove.Size = New System.Drawing.Size(88, 17)
        Me.radMove.TabIndex = 2
        Me.radMove.TabStop = True
        Me.radMove.Text = "Move images"
        Me.radMove.UseVisualStyleBackColor = True
        '
        'radCopySkip
        '
        Me.radCopySkip.AutoSize = True
        Me.radCopySkip.Location = New System.Drawing.Point(17, 40)
        Me.radCopySkip.Name = "radCopySkip"
        Me.radCopySkip.Size = New System.Drawing.Size(148, 17)
        Me.radCopySkip.TabIndex = 1
        Me.radCopySkip.TabStop = True
        Me.radCopySkip.Text = "Copy, skip existing images"
        Me.radCopySkip.UseVisualStyleBackColor = True
        '
        'radCopy
        '
        Me.radCopy.AutoSize = True
        Me.radCopy.Location = New System.Drawing.Point(17, 20)
        Me.radCopy.Name = "radCopy"
        Me.radCopy.Size = New System.Drawing.Size(172, 17)
        Me.radCopy.TabIndex = 0
        Me.radCopy.TabStop = True
        Me.radCopy.Text = "Copy, overwrite existing images"
        Me.radCopy.UseVisualStyleBackColor = True
        '
        'grpDest
        '
        Me.grpDest.Controls.Add(Me.txtDate)
        Me.grpDest.Controls.Add(Me.Label14)
        Me.grpDest.Controls.Add(Me.cboInstruments)
        Me.grpDest.Controls.Add(Me.Label13)
        Me.grpDest.Controls.Add(Me.Label11)
        Me.grpDest.Controls.Add(Me.cboDepartments)
        Me.grpDest.Controls.Add(Me.txtDestDatabase)
        Me.grpDest.Controls.Add(Me.Label5)
        Me.grpDest.Controls.Add(Me.txtDestSql)
        Me.grpDest.Controls.Add(Me.Label4)
        Me.grpDest.Controls.Add(Me.txtLog)
        Me.grpDest.Controls.Add(Me.Label2)
        Me.grpDest.Controls.Add(Me.btnLog)
        Me.grpDest.Location = New System.Drawing.Point(389, 15)
        Me.grpDest.Name = "grpDest"
        Me.grpDest.Size = New System.Drawing.Size(326, 287)
        Me.grpDest.TabIndex = 1
        Me.grpDest.TabStop = False
        Me.grpDest.Text = "Destination"
        '
        'txtDate
        '
        Me.txtDate.Location = New System.Drawing.Point(18, 204)
        Me.txtDate.Name = "txtDate"
        Me.txtDate.Size = New System.Drawing.Size(252, 20)
        Me.txtDate.TabIndex = 11
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(15, 189)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(108, 13)
        Me.Label14.TabIndex = 10
        Me.Label14.Text = "Default Record Date:"
        '
        'cboInstruments
        '
        Me.cboInstruments.FormattingEnabled = True
        Me.cboInstruments.Location = New System.Drawing.Point(18, 162)
        Me.cboInstruments.Name = "cboInstruments"
        Me.cboInstruments.Size = New System.Drawing.Size(252, 21)
        Me.cboInstruments.TabIndex = 9
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(15, 147)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(59, 13)
        Me.Label13.TabIndex = 8
        Me.Label13.Text = "Instrument:"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(15, 102)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(65, 13)
        Me.Label11.TabIndex = 4
        Me.Label11.Text = "Department:"
        '
        'cboDepartments
        '
        Me.cboDepartments.FormattingEnabled = True
        Me.cboDepartments.Location = New System.Drawing.Point(18, 116)
        Me.cboDepartments.Name = "cboDepartments"
        Me.cboDepartments.Size = New System.Drawing.Size(252, 21)
        Me.cboDepartments.TabIndex = 5
        '
        'txtDestDatabase
        '
        Me.txtDestDatabase.Location = New System.Drawing.Point(18, 75)
        Me.txtDestDatabase.Name = "txtDestDatabase"
        Me.txtDestDatabase.Size = New System.Drawing.Size(252, 20)
        Me.txtDestDatabase.TabIndex = 3
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(15, 60)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(87, 13)
        Me.Label5.TabIndex = 2
        Me.Label5.Text = "Database Name:"
        '
        'txtDestSql
        '
        Me.txtDestSql.Location = New System.Drawing.Point(18, 34)
        Me.txtDestSql.Name = "txtDestSql"
        Me.txtDestSql.Size = New System.Drawing.Size(252, 20)
        Me.txtDestSql.TabIndex = 1
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(15, 18)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(41, 13)
        Me.Label4.TabIndex = 0
        Me.Label4.Text = "Server:"
        '
        'txtDocNumber
        '
        Me.txtDocNumber.Location = New System.Drawing.Point(630, 393)
        Me.txtDocNumber.Name = "txtDocNumber"
        Me.txtDocNumber.Size = New System.Drawing.Size(26, 20)
        Me.txtDocNumber.TabIndex = 7
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(627, 379)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(70, 13)
        Me.Label15.TabIndex = 6
        Me.Label15.Text = "Doc Number:"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(615, 422)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(100, 23)
        Me.btnCancel.TabIndex = 6
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'lblStatus
        '
        Me.lblStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblStatus.Location = New System.Drawing.Point(25, 467)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(690, 23)
        Me.lblStatus.TabIndex = 4
        Me.lblStatus.Text = "Status..."
        '
        'linkSettings
        '
        Me.linkSettings.AutoSize = True
        Me.linkSettings.Location = New System.Drawing.Point(608, 352)
        Me.linkSettings.Name = "linkSettings"
        Me.linkSettings.Size = New System.Drawing.Size(107, 13)
        Me.linkSettings.TabIndex = 2
        Me.linkSettings.TabStop = True
        Me.linkSettings.Text = "Save Server Settings"
        '
        'gbItems
        '
        Me.gbItems.Controls.Add(Me.chkTables)
        Me.gbItems.Controls.Add(Me.chkImages)
        Me.gbItems.Controls.Add(Me.chkLegals)
        Me.gbItems.Controls.Add(Me.chkParties)
        Me.gbItems.Controls.Add(Me.chkDocuments)
        Me.gbItems.Controls.Add(Me.chkSubdivisions)
        Me.gbItems.Controls.Add(Me.chkInstruments)
        Me.gbItems.Location = New System.Drawing.Point(363, 341)
        Me.gbItems.Name = "gbItems"
        Me.gbItems.Size = New System.Drawing.Size(130, 113)
        Me.gbItems.TabIndex = 3
        Me.gbItems.TabStop = False
        Me.gbItems.Text = "Conversion Sections"
        Me.gbItems.Visible = False
        '
        'chkTables
        '
        Me.chkTables.AutoSize = True
        Me.chkTables.Location = New System.Drawing.Point(18, 55)
        Me.chkTables.Name = "chkTables"
        Me.chkTables.Size = New System.Drawing.Size(88, 17)
        Me.chkTables.TabIndex = 15
        Me.chkTables.Text = "Make Tables"
        Me.chkTables.UseVisualStyleBackColor = True
        '
        'chkImages
        '
        Me.chkImages.AutoSize = True
        Me.chkImages.Location = New System.Drawing.Point(16, 96)
        Me.chkImages.Name = "chkImages"
        Me.chkImages.Size = New System.Drawing.Size(60, 17)
        Me.chkImages.TabIndex = 16
        Me.chkImages.Text = "Images"
        Me.chkImages.UseVisualStyleBackColor = True
        '
        'chkLegals
        '
        Me.chkLegals.AutoSize = True
        Me.chkLegals.Location = New System.Drawing.Point(19, 84)
        Me.chkLegals.Name = "chkLegals"
        Me.chkLegals.Size = New System.Drawing.Size(57, 17)
        Me.chkLegals.TabIndex = 14
        Me.chkLegals.Text = "Legals"
        Me.chkLegals.UseVisualStyleBackColor = True
        '
        'chkParties
        '
        Me.chkParties.AutoSize = True
        Me.chkParties.Location = New System.Drawing.Point(18, 69)
        Me.chkParties.Name = "chkParties"
        Me.chkParties.Size = New System.Drawing.Size(58, 17)
        Me.chkParties.TabIndex = 13
        Me.chkParties.Text = "Parties"
        Me.chkParties.UseVisualStyleBackColor = True
        '
        'chkDocuments
        '
        Me.chkDocuments.AutoSize = True
        Me.chkDocuments.Location = New System.Drawing.Point(18, 42)
        Me.chkDocuments.Name = "chkDocuments"
        Me.chkDocuments.Size = New System.Drawing.Size(80, 17)
        Me.chkDocuments.TabIndex = 12
        Me.chkDocuments.Text = "Documents"
        Me.chkDocuments.UseVisualStyleBackColor = True
        '
        'chkSubdivisions
        '
        Me.chkSubdivisions.AutoSize = True
        Me.chkSubdivisions.Location = New System.Drawing.Point(18, 28)
        Me.chkSubdivisions.Name = "chkSubdivisions"
        Me.chkSubdivisions.Size = New System.Drawing.Size(85, 17)
        Me.chkSubdivisions.TabIndex = 11
        Me.chkSubdivisions.Text = "Subdivisions"
        Me.chkSubdivisions.UseVisualStyleBackColor = True
        '
        'chkInstruments
        '
        Me.chkInstruments.AutoSize = True
        Me.chkInstruments.Location = New System.Drawing.Point(18, 15)
        Me.chkInstruments.Name = "chkInstruments"
        Me.chkInstruments.Size = New System.Drawing.Size(80, 17)
        Me.chkInstruments.TabIndex = 10
        Me.chkInstruments.Text = "Instruments"
        Me.chkInstruments.UseVisualStyleBackColor = True
        '
        'dlgFile
        '
        Me.dlgFile.FileName = "OpenFileDialog1"
        '
        'lblVersion
        '
        Me.lblVersion.AutoSize = True
        Me.lblVersion.Location = New System.Drawing.Point(496, 379)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New System.Drawing.Size(42, 13)
        Me.lblVersion.TabIndex = 7
        Me.lblVersion.Text = "Version"
        '
        'chkAnnIDs
        '
        Me.chkAnnIDs.AutoSize = True
        Me.chkAnnIDs.Location = New System.Drawing.Point(37, 102)
        Me.chkAnnIDs.Name = "chkAnnIDs"
        Me.chkAnnIDs.Size = New System.Drawing.Size(201, 17)
        Me.chkAnnIDs.TabIndex = 5
        Me.chkAnnIDs.Text = "Annotation ID different from Image ID"
        Me.chkAnnIDs.UseVisualStyleBackColor = True
        '
        'chkRotateAnnotation
        '
        Me.chkRotateAnnotation.AutoSize = True
        Me.chkRotateAnnotation.Location = New System.Drawing.Point(37, 122)
        Me.chkRotateAnnotation.Name = "chkRotateAnnotation"
        Me.chkRotateAnnotation.Size = New System.Drawing.Size(163, 17)
        Me.chkRotateAnnotation.TabIndex = 6
        Me.chkRotateAnnotation.Text = "Adjust rotation of annotations"
        Me.chkRotateAnnotation.UseVisualStyleBackColor = True
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(741, 503)
        Me.Controls.Add(Me.txtImageFolderName)
        Me.Controls.Add(Me.Label15)
        Me.Controls.Add(Me.Label12)
        Me.Controls.Add(Me.txtDocNumber)
        Me.Controls.Add(Me.lblVersion)
        Me.Controls.Add(Me.gbItems)
        Me.Controls.Add(Me.linkSettings)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.grpDest)
        Me.Controls.Add(Me.grpSrc)
        Me.Controls.Add(Me.grpImg)
        Me.Controls.Add(Me.btnConvert)
        Me.Controls.Add(Me.txtSrcImages)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtAnnPath)
        Me.Controls.Add(Me.Label3)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "CALVOTEC AppXtender Image Conversion"
        Me.grpSrc.ResumeLayout(False)
        Me.grpSrc.PerformLayout()
        Me.grpImg.ResumeLayout(False)
        Me.grpImg.PerformLayout()
        Me.grpDest.ResumeLayout(False)
        Me.grpDest.PerformLayout()
        Me.gbItems.ResumeLayout(False)
        Me.gbItems.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
