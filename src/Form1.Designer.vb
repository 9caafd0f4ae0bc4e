Partial Class Form1
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.tabMainFunctions = New TabControl()
        Me.tabConfiguration = New TabPage()
        Me.grpProjects = New GroupBox()
        Me.lblRootFolder = New Label()
        Me.txtRootFolder = New TextBox()
        Me.btnBrowseRoot = New Button()
        Me.lstAllProjects = New ListView()
        Me.colProjectName = New ColumnHeader()
        Me.colLastEdit = New ColumnHeader()
        Me.btnNewProject = New Button()
        Me.btnLoadProject = New Button()
        Me.btnRenameProject = New Button()
        Me.btnDeleteProject = New Button()
        Me.lblProjectName = New Label()
        Me.txtProjectName = New TextBox()
        Me.btnSaveAs = New Button()
        Me.btnDescription = New Button()
        Me.btnPickRoot = New Button()
        Me.btnSaveConfiguration = New Button()
        Me.grpSceneProperties = New GroupBox()
        Me.radUserDefinedScene = New RadioButton()
        Me.txtXSize = New TextBox()
        Me.lblX = New Label()
        Me.txtYsize = New TextBox()
        Me.lblPix = New Label()
        Me.Label20 = New Label()
        Me.numRefractiveIndex = New NumericUpDown()
        Me.radUseSceneImage = New RadioButton()
        Me.btnLoadSceneImage = New Button()
        Me.lblImageNameAndSize = New Label()
        Me.picImagePreview = New PictureBox()
        Me.chkDampingEdge = New CheckBox()
        Me.txtDampingEdgeSize = New TextBox()
        Me.Label1 = New Label()
        Me.chkUseImageSources = New CheckBox()
        Me.lblScaleImgSourceIntensity = New Label()
        Me.numScaleImageSource = New NumericUpDown()
        Me.chkUseObjectSources = New CheckBox()
        Me.btnEditObjectSourceList = New Button()
        Me.grpSimulationSettings = New GroupBox()
        Me.chkUseGPU = New CheckBox()
        Me.chkUse4thOrderLaplacian = New CheckBox()
        Me.lblInfo = New Label()
        Me.lblSimulationSteps = New Label()
        Me.numSimulationSteps = New NumericUpDown()
        Me.lblVisualizeEvery = New Label()
        Me.numVisualizeEvery = New NumericUpDown()
        Me.Label4 = New Label()
        Me.chkClipSteps = New CheckBox()
        Me.numClipStepsTo = New NumericUpDown()
        Me.Label67 = New Label()
        Me.Label58 = New Label()
        Me.numTimeDecayFactor = New NumericUpDown()
        Me.Label59 = New Label()
        Me.Label60 = New Label()
        Me.Label2 = New Label()
        Me.cmbFieldColorScheme = New ComboBox()
        Me.Label5 = New Label()
        Me.numFieldScaling = New NumericUpDown()
        Me.lblOffsetField = New Label()
        Me.numOffsetField = New NumericUpDown()
        Me.Label61 = New Label()
        Me.Label3 = New Label()
        Me.cmbIntensityColorScheme = New ComboBox()
        Me.numScaleIntensityValues = New Label()
        Me.numIntensityScaling = New NumericUpDown()
        Me.Label6 = New Label()
        Me.numOffsetIntensity = New NumericUpDown()
        Me.Label7 = New Label()
        Me.lblPreviewVideo = New Label()
        Me.chkPreviewVideoField = New CheckBox()
        Me.chkPreviewVideoIntensity = New CheckBox()
        Me.lblExportVideo = New Label()
        Me.chkExportVideoField = New CheckBox()
        Me.chkExportVideoIntensity = New CheckBox()
        Me.lblVideoQuality = New Label()
        Me.numQuality = New NumericUpDown()
        Me.tabSourceList = New TabPage()
        Me.lstSources = New ListBox()
        Me.btnNew = New Button()
        Me.btnCopy = New Button()
        Me.btnDelete = New Button()
        Me.btnSaveSource = New Button()
        Me.GroupBox2 = New GroupBox()
        Me.Label37 = New Label()
        Me.picPreviewSource = New PictureBox()
        Me.chkAutoRescaleSourceOn = New CheckBox()
        Me.grpSourceDetails = New GroupBox()
        Me.lblName = New Label()
        Me.txtName = New TextBox()
        Me.Label39 = New Label()
        Me.cmbMainType = New ComboBox()
        Me.chkSourceOn = New CheckBox()
        Me.chkDetachSource = New CheckBox()
        Me.txtDetachAfterSteps = New TextBox()
        Me.Label47 = New Label()
        Me.pnlPosition = New Panel()
        Me.lblPosition = New Label()
        Me.Label35 = New Label()
        Me.numSourcePositionX = New NumericUpDown()
        Me.Label36 = New Label()
        Me.numSourcePositionY = New NumericUpDown()
        Me.lblLambdaIs = New Label()
        Me.grpSingleSource = New GroupBox()
        Me.Label38 = New Label()
        Me.numFrequency = New NumericUpDown()
        Me.Label40 = New Label()
        Me.numAmplitude = New NumericUpDown()
        Me.Label41 = New Label()
        Me.numPhase = New NumericUpDown()
        Me.Label42 = New Label()
        Me.radModeContinuous = New RadioButton()
        Me.radModePulsed = New RadioButton()
        Me.Label46 = New Label()
        Me.Label43 = New Label()
        Me.cmbPulseShape = New ComboBox()
        Me.Label44 = New Label()
        Me.numPulseWidthCycles = New NumericUpDown()
        Me.Label45 = New Label()
        Me.numOffStateCycles = New NumericUpDown()
        Me.grpComposite = New GroupBox()
        Me.Label48 = New Label()
        Me.numArraySizeX = New NumericUpDown()
        Me.numArraySizeY = New NumericUpDown()
        Me.Label49 = New Label()
        Me.numSpacingSizeX = New NumericUpDown()
        Me.numSpacingSizeY = New NumericUpDown()
        Me.Label50 = New Label()
        Me.cmbCompositeProperties = New ComboBox()
        Me.Label51 = New Label()
        Me.chkRandomizeFrequency = New CheckBox()
        Me.numRandomizeFrequency = New NumericUpDown()
        Me.chkRandomizePhase = New CheckBox()
        Me.NumRandomizePhase = New NumericUpDown()
        Me.Label52 = New Label()
        Me.chkOffWidth = New CheckBox()
        Me.numRandomizeOffWidth = New NumericUpDown()
        Me.Label53 = New Label()
        Me.chkRandomizePosition = New CheckBox()
        Me.numRandomizePosition = New NumericUpDown()
        Me.Label54 = New Label()
        Me.grpPlaceSource = New GroupBox()
        Me.btnPickSourcePosition = New Button()
        Me.pnlSourceImage = New Panel()
        Me.tabProbeList = New TabPage()
        Me.grpProbe1 = New GroupBox()
        Me.chkProbeOn1 = New CheckBox()
        Me.Label8 = New Label()
        Me.cmbPlaceOn = New ComboBox()
        Me.Label9 = New Label()
        Me.cmbMeasurement = New ComboBox()
        Me.Label10 = New Label()
        Me.cmbProbeType = New ComboBox()
        Me.Label11 = New Label()
        Me.cmbBoxSize = New ComboBox()
        Me.Label12 = New Label()
        Me.Label13 = New Label()
        Me.numAPosX = New NumericUpDown()
        Me.Label17 = New Label()
        Me.numAPosY = New NumericUpDown()
        Me.Label14 = New Label()
        Me.Label15 = New Label()
        Me.numBPosX = New NumericUpDown()
        Me.Label16 = New Label()
        Me.numBPosY = New NumericUpDown()
        Me.butPicPositions = New Button()
        Me.radRunningScale = New RadioButton()
        Me.radFullScale = New RadioButton()
        Me.Label21 = New Label()
        Me.numRunningWindow = New NumericUpDown()
        Me.chkAutoScaleX = New CheckBox()
        Me.chkAutoScaleY = New CheckBox()
        Me.Label18 = New Label()
        Me.txtMinScaleY = New TextBox()
        Me.Label19 = New Label()
        Me.txtMaxScaleY = New TextBox()
        Me.chkStartAfterStep = New CheckBox()
        Me.txtStartAfterStep = New TextBox()
        Me.grpProbe2 = New GroupBox()
        Me.chkProbeOn2 = New CheckBox()
        Me.Label34 = New Label()
        Me.cmbPlaceOn2 = New ComboBox()
        Me.Label33 = New Label()
        Me.cmbMeasurement2 = New ComboBox()
        Me.Label32 = New Label()
        Me.cmbProbeType2 = New ComboBox()
        Me.Label31 = New Label()
        Me.cmbBoxSize2 = New ComboBox()
        Me.Label30 = New Label()
        Me.Label29 = New Label()
        Me.numAPosX2 = New NumericUpDown()
        Me.Label26 = New Label()
        Me.numAPosY2 = New NumericUpDown()
        Me.Label28 = New Label()
        Me.Label27 = New Label()
        Me.numBPosX2 = New NumericUpDown()
        Me.Label25 = New Label()
        Me.numBPosY2 = New NumericUpDown()
        Me.butPicPositions2 = New Button()
        Me.radRunningScale2 = New RadioButton()
        Me.radFullScale2 = New RadioButton()
        Me.Label22 = New Label()
        Me.numRunningWindow2 = New NumericUpDown()
        Me.chkAutoScaleX2 = New CheckBox()
        Me.chkAutoScaleY2 = New CheckBox()
        Me.Label24 = New Label()
        Me.txtMinScaleY2 = New TextBox()
        Me.Label23 = New Label()
        Me.txtMaxScaleY2 = New TextBox()
        Me.chkStartAfterStep2 = New CheckBox()
        Me.txtStartAfterStep2 = New TextBox()
        Me.pnlProbeImage = New Panel()
        Me.tabViewer = New TabPage()
        Me.pnlPreviewField = New Panel()
        Me.pnlPreviewIntensity = New Panel()
        Me.Panel3 = New Panel()
        Me.Label62 = New Label()
        Me.numFieldScaling2 = New NumericUpDown()
        Me.Label63 = New Label()
        Me.chkDiplayOverlayInField = New CheckBox()
        Me.Label65 = New Label()
        Me.numBrightnessFieldOverlay = New NumericUpDown()
        Me.chkExportVideoField2 = New CheckBox()
        Me.lblWarningField = New Label()
        Me.btnExportFieldFrame = New Button()
        Me.btnViewFieldVideo = New Button()
        Me.pnlPreviewIntensityProps = New Panel()
        Me.Label64 = New Label()
        Me.numIntensityScaling2 = New NumericUpDown()
        Me.chkDiplayOverlayInIntensity = New CheckBox()
        Me.Label66 = New Label()
        Me.numBrightnessIntensityOverlay = New NumericUpDown()
        Me.chkExportVideoIntensity2 = New CheckBox()
        Me.lblWarningIntensity = New Label()
        Me.btnExportIntensityFrame = New Button()
        Me.btnViewIntensityVideo = New Button()
        Me.btnOpenImageFolder = New Button()
        Me.btnOpenVideoFolder = New Button()
        Me.btnSaveConfiguration2 = New Button()
        Me.tabOutput = New TabPage()
        Me.Label55 = New Label()
        Me.lstAllProjects3 = New ListView()
        Me.colProjectName2 = New ColumnHeader()
        Me.colLastEdited2 = New ColumnHeader()
        Me.Label56 = New Label()
        Me.lstScenes = New ListView()
        Me.colSceneName = New ColumnHeader()
        Me.colSceneCreated = New ColumnHeader()
        Me.btnDeleteScene = New Button()
        Me.btnLoadExternal = New Button()
        Me.lstImages = New ListView()
        Me.colImageName = New ColumnHeader()
        Me.colCreatedOn = New ColumnHeader()
        Me.btnDeleteImages = New Button()
        Me.btnCopyToClipboard = New Button()
        Me.btnOpenImageFolder2 = New Button()
        Me.lstVideo = New ListView()
        Me.colVideoName = New ColumnHeader()
        Me.colCreatedOn2 = New ColumnHeader()
        Me.btnDeleteVideos = New Button()
        Me.btnRenameVideo = New Button()
        Me.btnViewVIdeoInPlayer2 = New Button()
        Me.btnOpenVIdeoFolder2 = New Button()
        Me.lblPreview = New Label()
        Me.pnlPreview = New Panel()
        Me.btnShareWithEditors = New Button()
        Me.Label57 = New Label()
        Me.tabColorScheme = New TabPage()
        Me.lblSchemeFolder = New Label()
        Me.txtSchemeFolder = New TextBox()
        Me.btbChooseFFolder = New Button()
        Me.ListView1 = New ListView()
        Me.btnLoadScheme = New Button()
        Me.lblColorSchemeEditor = New Label()
        Me.lblCurrentCOlorScheme = New Label()
        Me.txtCurrentColorScheme = New TextBox()
        Me.pnlScheme = New Panel()
        Me.btnColor1 = New Button()
        Me.btnCOlor2 = New Button()
        Me.btnColor3 = New Button()
        Me.btnColor4 = New Button()
        Me.btnColor5 = New Button()
        Me.btnColor6 = New Button()
        Me.btnColor7 = New Button()
        Me.btnColor8 = New Button()
        Me.btnColor9 = New Button()
        Me.lblColorPicker = New Label()
        Me.Panel2 = New Panel()
        Me.lblType = New Label()
        Me.radSchemeTypeField = New RadioButton()
        Me.radSchemeTypeIntensity = New RadioButton()
        Me.btnSaveCurrentScheme = New Button()
        Me.btnSaveAsColorScheme = New Button()
        Me.btnRenameColorScheme = New Button()
        Me.btnDeleteColorScheme = New Button()
        Me.Panel1 = New Panel()
        Me.grpNavigateTabs = New GroupBox()
        Me.btnGotoConfiguration = New Button()
        Me.btnGotoSources = New Button()
        Me.btnGotoProbes = New Button()
        Me.btnGotoPreview = New Button()
        Me.grpSimulationControlButtons = New GroupBox()
        Me.btnStartSimulation = New Button()
        Me.btnPauzeResume = New Button()
        Me.grpShareImage = New GroupBox()
        Me.btnShareSceneImage = New Button()
        Me.btnShareFieldImage = New Button()
        Me.btnShareIntensityImage = New Button()
        Me.StatusStrip1 = New StatusStrip()
        Me.ToolStripStatusLabel1 = New ToolStripStatusLabel()
        Me.MenuStrip1 = New MenuStrip()
        Me.itemFile = New ToolStripMenuItem()
        Me.NewToolStripMenuItem = New ToolStripMenuItem()
        Me.OpenToolStripMenuItem = New ToolStripMenuItem()
        Me.SaveToolStripMenuItem = New ToolStripMenuItem()
        Me.ChooseProjectRootToolStripMenuItem = New ToolStripMenuItem()
        Me.SetCValueToolStripMenuItem = New ToolStripMenuItem()
        Me.ExitToolStripMenuItem = New ToolStripMenuItem()
        Me.InfoToolStripMenuItem = New ToolStripMenuItem()
        Me.HelpToolStripMenuItem = New ToolStripMenuItem()
        Me.AboutToolStripMenuItem = New ToolStripMenuItem()
        Me.tabMainFunctions.SuspendLayout()
        Me.tabConfiguration.SuspendLayout()
        Me.grpProjects.SuspendLayout()
        Me.grpSceneProperties.SuspendLayout()
        CType(Me.numRefractiveIndex, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picImagePreview, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numScaleImageSource, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpSimulationSettings.SuspendLayout()
        CType(Me.numSimulationSteps, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numVisualizeEvery, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numClipStepsTo, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numTimeDecayFactor, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numFieldScaling, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numOffsetField, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numIntensityScaling, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numOffsetIntensity, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numQuality, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabSourceList.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        CType(Me.picPreviewSource, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpSourceDetails.SuspendLayout()
        Me.pnlPosition.SuspendLayout()
        CType(Me.numSourcePositionX, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numSourcePositionY, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpSingleSource.SuspendLayout()
        CType(Me.numFrequency, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numAmplitude, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numPhase, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numPulseWidthCycles, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numOffStateCycles, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpComposite.SuspendLayout()
        CType(Me.numArraySizeX, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numArraySizeY, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numSpacingSizeX, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numSpacingSizeY, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numRandomizeFrequency, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumRandomizePhase, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numRandomizeOffWidth, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numRandomizePosition, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpPlaceSource.SuspendLayout()
        Me.pnlSourceImage.SuspendLayout()
        Me.tabProbeList.SuspendLayout()
        Me.grpProbe1.SuspendLayout()
        CType(Me.numAPosX, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numAPosY, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numBPosX, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numBPosY, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numRunningWindow, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpProbe2.SuspendLayout()
        CType(Me.numAPosX2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numAPosY2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numBPosX2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numBPosY2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numRunningWindow2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlProbeImage.SuspendLayout()
        Me.tabViewer.SuspendLayout()
        Me.pnlPreviewField.SuspendLayout()
        Me.pnlPreviewIntensity.SuspendLayout()
        Me.Panel3.SuspendLayout()
        CType(Me.numFieldScaling2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numBrightnessFieldOverlay, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlPreviewIntensityProps.SuspendLayout()
        CType(Me.numIntensityScaling2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numBrightnessIntensityOverlay, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabOutput.SuspendLayout()
        Me.pnlPreview.SuspendLayout()
        Me.tabColorScheme.SuspendLayout()
        Me.pnlScheme.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.grpNavigateTabs.SuspendLayout()
        Me.grpSimulationControlButtons.SuspendLayout()
        Me.grpShareImage.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'tabMainFunctions
        '
        Me.tabMainFunctions.Controls.Add(Me.tabConfiguration)
        Me.tabMainFunctions.Controls.Add(Me.tabSourceList)
        Me.tabMainFunctions.Controls.Add(Me.tabProbeList)
        Me.tabMainFunctions.Controls.Add(Me.tabViewer)
        Me.tabMainFunctions.Controls.Add(Me.tabOutput)
        Me.tabMainFunctions.Controls.Add(Me.tabColorScheme)
        Me.tabMainFunctions.Dock = DockStyle.Fill
        Me.tabMainFunctions.Name = "tabMainFunctions"
        Me.tabMainFunctions.SelectedIndex = 0
        Me.tabMainFunctions.TabIndex = 0
        '
        'tabConfiguration
        '
        Me.tabConfiguration.Controls.Add(Me.grpProjects)
        Me.tabConfiguration.Controls.Add(Me.btnSaveConfiguration)
        Me.tabConfiguration.Controls.Add(Me.grpSceneProperties)
        Me.tabConfiguration.Controls.Add(Me.grpSimulationSettings)
        Me.tabConfiguration.Location = New Point(4, 22)
        Me.tabConfiguration.Name = "tabConfiguration"
        Me.tabConfiguration.Size = New Size(1376, 714)
        Me.tabConfiguration.TabIndex = 0
        Me.tabConfiguration.Text = "Settings"
        '
        'grpProjects
        '
        Me.grpProjects.Controls.Add(Me.lblRootFolder)
        Me.grpProjects.Controls.Add(Me.txtRootFolder)
        Me.grpProjects.Controls.Add(Me.btnBrowseRoot)
        Me.grpProjects.Controls.Add(Me.lstAllProjects)
        Me.grpProjects.Controls.Add(Me.btnNewProject)
        Me.grpProjects.Controls.Add(Me.btnLoadProject)
        Me.grpProjects.Controls.Add(Me.btnRenameProject)
        Me.grpProjects.Controls.Add(Me.btnDeleteProject)
        Me.grpProjects.Controls.Add(Me.lblProjectName)
        Me.grpProjects.Controls.Add(Me.txtProjectName)
        Me.grpProjects.Controls.Add(Me.btnSaveAs)
        Me.grpProjects.Controls.Add(Me.btnDescription)
        Me.grpProjects.Controls.Add(Me.btnPickRoot)
        Me.grpProjects.Location = New Point(6, 6)
        Me.grpProjects.Name = "grpProjects"
        Me.grpProjects.Size = New Size(410, 590)
        Me.grpProjects.TabIndex = 0
        Me.grpProjects.Text = "Projects in current root"
        Me.lblRootFolder.AutoSize = True
        Me.lblRootFolder.Location = New Point(10, 22)
        Me.lblRootFolder.Name = "lblRootFolder"
        Me.lblRootFolder.Text = "Project root folder:"
        Me.txtRootFolder.Location = New Point(10, 40)
        Me.txtRootFolder.Name = "txtRootFolder"
        Me.txtRootFolder.Size = New Size(290, 20)
        Me.txtRootFolder.TabIndex = 1
        Me.btnBrowseRoot.Location = New Point(306, 38)
        Me.btnBrowseRoot.Name = "btnBrowseRoot"
        Me.btnBrowseRoot.Size = New Size(94, 24)
        Me.btnBrowseRoot.TabIndex = 2
        Me.btnBrowseRoot.Text = "Browse root"
        '
        'lstAllProjects
        '
        Me.lstAllProjects.Columns.AddRange(New ColumnHeader() {Me.colProjectName, Me.colLastEdit})
        Me.lstAllProjects.FullRowSelect = True
        Me.lstAllProjects.HideSelection = False
        Me.lstAllProjects.Location = New Point(10, 70)
        Me.lstAllProjects.MultiSelect = False
        Me.lstAllProjects.Name = "lstAllProjects"
        Me.lstAllProjects.Size = New Size(390, 390)
        Me.lstAllProjects.TabIndex = 3
        Me.lstAllProjects.View = View.Details
        Me.colProjectName.Text = "Project name"
        Me.colProjectName.Width = 230
        Me.colLastEdit.Text = "Last edited"
        Me.colLastEdit.Width = 130
        Me.btnNewProject.Location = New Point(10, 466)
        Me.btnNewProject.Name = "btnNewProject"
        Me.btnNewProject.Size = New Size(93, 28)
        Me.btnNewProject.TabIndex = 4
        Me.btnNewProject.Text = "New"
        Me.btnLoadProject.Location = New Point(107, 466)
        Me.btnLoadProject.Name = "btnLoadProject"
        Me.btnLoadProject.Size = New Size(93, 28)
        Me.btnLoadProject.TabIndex = 5
        Me.btnLoadProject.Text = "Open"
        Me.btnRenameProject.Location = New Point(204, 466)
        Me.btnRenameProject.Name = "btnRenameProject"
        Me.btnRenameProject.Size = New Size(93, 28)
        Me.btnRenameProject.TabIndex = 6
        Me.btnRenameProject.Text = "Rename"
        Me.btnDeleteProject.Location = New Point(301, 466)
        Me.btnDeleteProject.Name = "btnDeleteProject"
        Me.btnDeleteProject.Size = New Size(93, 28)
        Me.btnDeleteProject.TabIndex = 7
        Me.btnDeleteProject.Text = "Delete"
        Me.lblProjectName.AutoSize = True
        Me.lblProjectName.Location = New Point(10, 504)
        Me.lblProjectName.Name = "lblProjectName"
        Me.lblProjectName.Text = "Project name:"
        Me.txtProjectName.Location = New Point(10, 522)
        Me.txtProjectName.Name = "txtProjectName"
        Me.txtProjectName.Size = New Size(290, 20)
        Me.txtProjectName.TabIndex = 9
        Me.btnSaveAs.Location = New Point(306, 520)
        Me.btnSaveAs.Name = "btnSaveAs"
        Me.btnSaveAs.Size = New Size(94, 24)
        Me.btnSaveAs.TabIndex = 10
        Me.btnSaveAs.Text = "Save as"
        Me.btnDescription.Location = New Point(10, 552)
        Me.btnDescription.Name = "btnDescription"
        Me.btnDescription.Size = New Size(120, 28)
        Me.btnDescription.TabIndex = 11
        Me.btnDescription.Text = "Description"
        Me.btnPickRoot.Location = New Point(136, 552)
        Me.btnPickRoot.Name = "btnPickRoot"
        Me.btnPickRoot.Size = New Size(160, 28)
        Me.btnPickRoot.TabIndex = 12
        Me.btnPickRoot.Text = "Choose project root"
        Me.btnSaveConfiguration.Location = New Point(6, 602)
        Me.btnSaveConfiguration.Name = "btnSaveConfiguration"
        Me.btnSaveConfiguration.Size = New Size(410, 34)
        Me.btnSaveConfiguration.TabIndex = 1
        Me.btnSaveConfiguration.Text = "Save changes to project"
        '
        'grpSceneProperties
        '
        Me.grpSceneProperties.Controls.Add(Me.radUserDefinedScene)
        Me.grpSceneProperties.Controls.Add(Me.txtXSize)
        Me.grpSceneProperties.Controls.Add(Me.lblX)
        Me.grpSceneProperties.Controls.Add(Me.txtYsize)
        Me.grpSceneProperties.Controls.Add(Me.lblPix)
        Me.grpSceneProperties.Controls.Add(Me.Label20)
        Me.grpSceneProperties.Controls.Add(Me.numRefractiveIndex)
        Me.grpSceneProperties.Controls.Add(Me.radUseSceneImage)
        Me.grpSceneProperties.Controls.Add(Me.btnLoadSceneImage)
        Me.grpSceneProperties.Controls.Add(Me.lblImageNameAndSize)
        Me.grpSceneProperties.Controls.Add(Me.picImagePreview)
        Me.grpSceneProperties.Controls.Add(Me.chkDampingEdge)
        Me.grpSceneProperties.Controls.Add(Me.txtDampingEdgeSize)
        Me.grpSceneProperties.Controls.Add(Me.Label1)
        Me.grpSceneProperties.Controls.Add(Me.chkUseImageSources)
        Me.grpSceneProperties.Controls.Add(Me.lblScaleImgSourceIntensity)
        Me.grpSceneProperties.Controls.Add(Me.numScaleImageSource)
        Me.grpSceneProperties.Controls.Add(Me.chkUseObjectSources)
        Me.grpSceneProperties.Controls.Add(Me.btnEditObjectSourceList)
        Me.grpSceneProperties.Location = New Point(422, 6)
        Me.grpSceneProperties.Name = "grpSceneProperties"
        Me.grpSceneProperties.Size = New Size(500, 530)
        Me.grpSceneProperties.TabIndex = 2
        Me.grpSceneProperties.Text = "Scene properties"
        Me.radUserDefinedScene.AutoSize = True
        Me.radUserDefinedScene.Checked = True
        Me.radUserDefinedScene.Location = New Point(10, 24)
        Me.radUserDefinedScene.Name = "radUserDefinedScene"
        Me.radUserDefinedScene.TabIndex = 0
        Me.radUserDefinedScene.Text = "User defined scene, size:"
        Me.txtXSize.Location = New Point(180, 22)
        Me.txtXSize.Name = "txtXSize"
        Me.txtXSize.Size = New Size(60, 20)
        Me.txtXSize.TabIndex = 1
        Me.txtXSize.Text = "1920"
        Me.lblX.AutoSize = True
        Me.lblX.Location = New Point(244, 25)
        Me.lblX.Name = "lblX"
        Me.lblX.Text = "x"
        Me.txtYsize.Location = New Point(258, 22)
        Me.txtYsize.Name = "txtYsize"
        Me.txtYsize.Size = New Size(60, 20)
        Me.txtYsize.TabIndex = 3
        Me.txtYsize.Text = "1080"
        Me.lblPix.AutoSize = True
        Me.lblPix.Location = New Point(322, 25)
        Me.lblPix.Name = "lblPix"
        Me.lblPix.Text = "px"
        Me.Label20.AutoSize = True
        Me.Label20.Location = New Point(28, 52)
        Me.Label20.Name = "Label20"
        Me.Label20.Text = "Refractive index of the background:"
        Me.numRefractiveIndex.DecimalPlaces = 2
        Me.numRefractiveIndex.Increment = New Decimal(New Integer() {1, 0, 0, 131072})
        Me.numRefractiveIndex.Location = New Point(240, 50)
        Me.numRefractiveIndex.Maximum = New Decimal(New Integer() {255, 0, 0, 131072})
        Me.numRefractiveIndex.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numRefractiveIndex.Name = "numRefractiveIndex"
        Me.numRefractiveIndex.Size = New Size(70, 20)
        Me.numRefractiveIndex.TabIndex = 6
        Me.numRefractiveIndex.Value = New Decimal(New Integer() {1, 0, 0, 0})
        Me.radUseSceneImage.AutoSize = True
        Me.radUseSceneImage.Location = New Point(10, 82)
        Me.radUseSceneImage.Name = "radUseSceneImage"
        Me.radUseSceneImage.TabIndex = 7
        Me.radUseSceneImage.Text = "Use a scene image:"
        Me.btnLoadSceneImage.Location = New Point(180, 78)
        Me.btnLoadSceneImage.Name = "btnLoadSceneImage"
        Me.btnLoadSceneImage.Size = New Size(150, 26)
        Me.btnLoadSceneImage.TabIndex = 8
        Me.btnLoadSceneImage.Text = "Load scene image..."
        Me.lblImageNameAndSize.Location = New Point(10, 110)
        Me.lblImageNameAndSize.Name = "lblImageNameAndSize"
        Me.lblImageNameAndSize.Size = New Size(470, 20)
        Me.lblImageNameAndSize.Text = "(no image loaded)"
        Me.picImagePreview.BorderStyle = BorderStyle.FixedSingle
        Me.picImagePreview.Location = New Point(10, 132)
        Me.picImagePreview.Name = "picImagePreview"
        Me.picImagePreview.Size = New Size(480, 270)
        Me.picImagePreview.SizeMode = PictureBoxSizeMode.Zoom
        Me.picImagePreview.TabIndex = 10
        Me.picImagePreview.TabStop = False
        Me.chkDampingEdge.AutoSize = True
        Me.chkDampingEdge.Location = New Point(10, 412)
        Me.chkDampingEdge.Name = "chkDampingEdge"
        Me.chkDampingEdge.TabIndex = 11
        Me.chkDampingEdge.Text = "Damping edge, width:"
        Me.txtDampingEdgeSize.Location = New Point(180, 410)
        Me.txtDampingEdgeSize.Name = "txtDampingEdgeSize"
        Me.txtDampingEdgeSize.Size = New Size(60, 20)
        Me.txtDampingEdgeSize.TabIndex = 12
        Me.txtDampingEdgeSize.Text = "64"
        Me.Label1.AutoSize = True
        Me.Label1.Location = New Point(244, 413)
        Me.Label1.Name = "Label1"
        Me.Label1.Text = "px"
        Me.chkUseImageSources.AutoSize = True
        Me.chkUseImageSources.Location = New Point(10, 440)
        Me.chkUseImageSources.Name = "chkUseImageSources"
        Me.chkUseImageSources.TabIndex = 14
        Me.chkUseImageSources.Text = "Use the sources drawn in the scene image"
        Me.lblScaleImgSourceIntensity.AutoSize = True
        Me.lblScaleImgSourceIntensity.Location = New Point(28, 468)
        Me.lblScaleImgSourceIntensity.Name = "lblScaleImgSourceIntensity"
        Me.lblScaleImgSourceIntensity.Text = "Intensity scale of the image sources:"
        Me.numScaleImageSource.DecimalPlaces = 2
        Me.numScaleImageSource.Increment = New Decimal(New Integer() {1, 0, 0, 65536})
        Me.numScaleImageSource.Location = New Point(240, 466)
        Me.numScaleImageSource.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.numScaleImageSource.Name = "numScaleImageSource"
        Me.numScaleImageSource.Size = New Size(80, 20)
        Me.numScaleImageSource.TabIndex = 16
        Me.numScaleImageSource.Value = New Decimal(New Integer() {1, 0, 0, 0})
        Me.chkUseObjectSources.AutoSize = True
        Me.chkUseObjectSources.Location = New Point(10, 496)
        Me.chkUseObjectSources.Name = "chkUseObjectSources"
        Me.chkUseObjectSources.TabIndex = 17
        Me.chkUseObjectSources.Text = "Use the object sources (source list)"
        Me.btnEditObjectSourceList.Location = New Point(340, 492)
        Me.btnEditObjectSourceList.Name = "btnEditObjectSourceList"
        Me.btnEditObjectSourceList.Size = New Size(140, 26)
        Me.btnEditObjectSourceList.TabIndex = 18
        Me.btnEditObjectSourceList.Text = "Edit source list"
        '
        'grpSimulationSettings
        '
        Me.grpSimulationSettings.Controls.Add(Me.chkUseGPU)
        Me.grpSimulationSettings.Controls.Add(Me.chkUse4thOrderLaplacian)
        Me.grpSimulationSettings.Controls.Add(Me.lblInfo)
        Me.grpSimulationSettings.Controls.Add(Me.lblSimulationSteps)
        Me.grpSimulationSettings.Controls.Add(Me.numSimulationSteps)
        Me.grpSimulationSettings.Controls.Add(Me.lblVisualizeEvery)
        Me.grpSimulationSettings.Controls.Add(Me.numVisualizeEvery)
        Me.grpSimulationSettings.Controls.Add(Me.Label4)
        Me.grpSimulationSettings.Controls.Add(Me.chkClipSteps)
        Me.grpSimulationSettings.Controls.Add(Me.numClipStepsTo)
        Me.grpSimulationSettings.Controls.Add(Me.Label67)
        Me.grpSimulationSettings.Controls.Add(Me.Label58)
        Me.grpSimulationSettings.Controls.Add(Me.numTimeDecayFactor)
        Me.grpSimulationSettings.Controls.Add(Me.Label59)
        Me.grpSimulationSettings.Controls.Add(Me.Label60)
        Me.grpSimulationSettings.Controls.Add(Me.Label2)
        Me.grpSimulationSettings.Controls.Add(Me.cmbFieldColorScheme)
        Me.grpSimulationSettings.Controls.Add(Me.Label5)
        Me.grpSimulationSettings.Controls.Add(Me.numFieldScaling)
        Me.grpSimulationSettings.Controls.Add(Me.lblOffsetField)
        Me.grpSimulationSettings.Controls.Add(Me.numOffsetField)
        Me.grpSimulationSettings.Controls.Add(Me.Label61)
        Me.grpSimulationSettings.Controls.Add(Me.Label3)
        Me.grpSimulationSettings.Controls.Add(Me.cmbIntensityColorScheme)
        Me.grpSimulationSettings.Controls.Add(Me.numScaleIntensityValues)
        Me.grpSimulationSettings.Controls.Add(Me.numIntensityScaling)
        Me.grpSimulationSettings.Controls.Add(Me.Label6)
        Me.grpSimulationSettings.Controls.Add(Me.numOffsetIntensity)
        Me.grpSimulationSettings.Controls.Add(Me.Label7)
        Me.grpSimulationSettings.Controls.Add(Me.lblPreviewVideo)
        Me.grpSimulationSettings.Controls.Add(Me.chkPreviewVideoField)
        Me.grpSimulationSettings.Controls.Add(Me.chkPreviewVideoIntensity)
        Me.grpSimulationSettings.Controls.Add(Me.lblExportVideo)
        Me.grpSimulationSettings.Controls.Add(Me.chkExportVideoField)
        Me.grpSimulationSettings.Controls.Add(Me.chkExportVideoIntensity)
        Me.grpSimulationSettings.Controls.Add(Me.lblVideoQuality)
        Me.grpSimulationSettings.Controls.Add(Me.numQuality)
        Me.grpSimulationSettings.Location = New Point(928, 6)
        Me.grpSimulationSettings.Name = "grpSimulationSettings"
        Me.grpSimulationSettings.Size = New Size(430, 500)
        Me.grpSimulationSettings.TabIndex = 3
        Me.grpSimulationSettings.Text = "Simulation settings"
        Me.chkUseGPU.AutoSize = True
        Me.chkUseGPU.Location = New Point(10, 22)
        Me.chkUseGPU.Name = "chkUseGPU"
        Me.chkUseGPU.TabIndex = 0
        Me.chkUseGPU.Text = "Use the GPU (OpenCL) when available"
        Me.chkUse4thOrderLaplacian.AutoSize = True
        Me.chkUse4thOrderLaplacian.Checked = True
        Me.chkUse4thOrderLaplacian.Location = New Point(10, 46)
        Me.chkUse4thOrderLaplacian.Name = "chkUse4thOrderLaplacian"
        Me.chkUse4thOrderLaplacian.TabIndex = 1
        Me.chkUse4thOrderLaplacian.Text = "Use the 4th order Laplacian"
        Me.lblInfo.AutoSize = True
        Me.lblInfo.Location = New Point(200, 47)
        Me.lblInfo.Name = "lblInfo"
        Me.lblInfo.Text = "(Info)"
        Me.lblSimulationSteps.AutoSize = True
        Me.lblSimulationSteps.Location = New Point(10, 74)
        Me.lblSimulationSteps.Name = "lblSimulationSteps"
        Me.lblSimulationSteps.Text = "Simulation steps:"
        Me.numSimulationSteps.Location = New Point(200, 72)
        Me.numSimulationSteps.Maximum = New Decimal(New Integer() {10000000, 0, 0, 0})
        Me.numSimulationSteps.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numSimulationSteps.Name = "numSimulationSteps"
        Me.numSimulationSteps.Size = New Size(100, 20)
        Me.numSimulationSteps.TabIndex = 4
        Me.numSimulationSteps.ThousandsSeparator = True
        Me.numSimulationSteps.Value = New Decimal(New Integer() {2500, 0, 0, 0})
        Me.lblVisualizeEvery.AutoSize = True
        Me.lblVisualizeEvery.Location = New Point(10, 100)
        Me.lblVisualizeEvery.Name = "lblVisualizeEvery"
        Me.lblVisualizeEvery.Text = "Show a frame every:"
        Me.numVisualizeEvery.Location = New Point(200, 98)
        Me.numVisualizeEvery.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.numVisualizeEvery.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numVisualizeEvery.Name = "numVisualizeEvery"
        Me.numVisualizeEvery.Size = New Size(100, 20)
        Me.numVisualizeEvery.TabIndex = 6
        Me.numVisualizeEvery.Value = New Decimal(New Integer() {2, 0, 0, 0})
        Me.Label4.AutoSize = True
        Me.Label4.Location = New Point(306, 100)
        Me.Label4.Name = "Label4"
        Me.Label4.Text = "steps"
        Me.chkClipSteps.AutoSize = True
        Me.chkClipSteps.Location = New Point(10, 126)
        Me.chkClipSteps.Name = "chkClipSteps"
        Me.chkClipSteps.TabIndex = 8
        Me.chkClipSteps.Text = "Limit the speed to:"
        Me.numClipStepsTo.Location = New Point(200, 124)
        Me.numClipStepsTo.Maximum = New Decimal(New Integer() {2000, 0, 0, 0})
        Me.numClipStepsTo.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numClipStepsTo.Name = "numClipStepsTo"
        Me.numClipStepsTo.Size = New Size(100, 20)
        Me.numClipStepsTo.TabIndex = 9
        Me.numClipStepsTo.Value = New Decimal(New Integer() {200, 0, 0, 0})
        Me.Label67.AutoSize = True
        Me.Label67.Location = New Point(306, 126)
        Me.Label67.Name = "Label67"
        Me.Label67.Text = "steps per second"
        Me.Label58.AutoSize = True
        Me.Label58.Location = New Point(10, 152)
        Me.Label58.Name = "Label58"
        Me.Label58.Text = "Intensity time decay factor:"
        Me.numTimeDecayFactor.Location = New Point(200, 150)
        Me.numTimeDecayFactor.Maximum = New Decimal(New Integer() {100, 0, 0, 0})
        Me.numTimeDecayFactor.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numTimeDecayFactor.Name = "numTimeDecayFactor"
        Me.numTimeDecayFactor.Size = New Size(100, 20)
        Me.numTimeDecayFactor.TabIndex = 12
        Me.numTimeDecayFactor.Value = New Decimal(New Integer() {10, 0, 0, 0})
        Me.Label59.AutoSize = True
        Me.Label59.Location = New Point(306, 152)
        Me.Label59.Name = "Label59"
        Me.Label59.Text = "(1 to 100)"
        Me.Label60.AutoSize = True
        Me.Label60.Font = New Font("Microsoft Sans Serif", 8.25!, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
        Me.Label60.Location = New Point(10, 182)
        Me.Label60.Name = "Label60"
        Me.Label60.Text = "Field view"
        Me.Label2.AutoSize = True
        Me.Label2.Location = New Point(10, 204)
        Me.Label2.Name = "Label2"
        Me.Label2.Text = "Color scheme:"
        Me.cmbFieldColorScheme.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cmbFieldColorScheme.Location = New Point(200, 201)
        Me.cmbFieldColorScheme.Name = "cmbFieldColorScheme"
        Me.cmbFieldColorScheme.Size = New Size(220, 21)
        Me.cmbFieldColorScheme.TabIndex = 16
        Me.Label5.AutoSize = True
        Me.Label5.Location = New Point(10, 230)
        Me.Label5.Name = "Label5"
        Me.Label5.Text = "Brightness:"
        Me.numFieldScaling.DecimalPlaces = 1
        Me.numFieldScaling.Location = New Point(200, 228)
        Me.numFieldScaling.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.numFieldScaling.Minimum = New Decimal(New Integer() {1, 0, 0, 65536})
        Me.numFieldScaling.Name = "numFieldScaling"
        Me.numFieldScaling.Size = New Size(100, 20)
        Me.numFieldScaling.TabIndex = 18
        Me.numFieldScaling.Value = New Decimal(New Integer() {30, 0, 0, 0})
        Me.lblOffsetField.AutoSize = True
        Me.lblOffsetField.Location = New Point(10, 256)
        Me.lblOffsetField.Name = "lblOffsetField"
        Me.lblOffsetField.Text = "Black level:"
        Me.numOffsetField.DecimalPlaces = 2
        Me.numOffsetField.Increment = New Decimal(New Integer() {1, 0, 0, 131072})
        Me.numOffsetField.Location = New Point(200, 254)
        Me.numOffsetField.Maximum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numOffsetField.Minimum = New Decimal(New Integer() {1, 0, 0, -2147483648})
        Me.numOffsetField.Name = "numOffsetField"
        Me.numOffsetField.Size = New Size(100, 20)
        Me.numOffsetField.TabIndex = 20
        Me.numOffsetField.Value = New Decimal(New Integer() {5, 0, 0, -2147352576})
        Me.Label61.AutoSize = True
        Me.Label61.Font = New Font("Microsoft Sans Serif", 8.25!, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
        Me.Label61.Location = New Point(10, 286)
        Me.Label61.Name = "Label61"
        Me.Label61.Text = "Intensity view"
        Me.Label3.AutoSize = True
        Me.Label3.Location = New Point(10, 308)
        Me.Label3.Name = "Label3"
        Me.Label3.Text = "Color scheme:"
        Me.cmbIntensityColorScheme.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cmbIntensityColorScheme.Location = New Point(200, 305)
        Me.cmbIntensityColorScheme.Name = "cmbIntensityColorScheme"
        Me.cmbIntensityColorScheme.Size = New Size(220, 21)
        Me.cmbIntensityColorScheme.TabIndex = 23
        Me.numScaleIntensityValues.AutoSize = True
        Me.numScaleIntensityValues.Location = New Point(10, 334)
        Me.numScaleIntensityValues.Name = "numScaleIntensityValues"
        Me.numScaleIntensityValues.Text = "Brightness:"
        Me.numIntensityScaling.DecimalPlaces = 1
        Me.numIntensityScaling.Location = New Point(200, 332)
        Me.numIntensityScaling.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.numIntensityScaling.Minimum = New Decimal(New Integer() {1, 0, 0, 65536})
        Me.numIntensityScaling.Name = "numIntensityScaling"
        Me.numIntensityScaling.Size = New Size(100, 20)
        Me.numIntensityScaling.TabIndex = 25
        Me.numIntensityScaling.Value = New Decimal(New Integer() {30, 0, 0, 0})
        Me.Label6.AutoSize = True
        Me.Label6.Location = New Point(10, 360)
        Me.Label6.Name = "Label6"
        Me.Label6.Text = "Black level:"
        Me.numOffsetIntensity.DecimalPlaces = 2
        Me.numOffsetIntensity.Increment = New Decimal(New Integer() {1, 0, 0, 131072})
        Me.numOffsetIntensity.Location = New Point(200, 358)
        Me.numOffsetIntensity.Maximum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numOffsetIntensity.Minimum = New Decimal(New Integer() {1, 0, 0, -2147483648})
        Me.numOffsetIntensity.Name = "numOffsetIntensity"
        Me.numOffsetIntensity.Size = New Size(100, 20)
        Me.numOffsetIntensity.TabIndex = 27
        Me.Label7.AutoSize = True
        Me.Label7.Font = New Font("Microsoft Sans Serif", 8.25!, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New Point(10, 390)
        Me.Label7.Name = "Label7"
        Me.Label7.Text = "Video"
        Me.lblPreviewVideo.AutoSize = True
        Me.lblPreviewVideo.Location = New Point(10, 412)
        Me.lblPreviewVideo.Name = "lblPreviewVideo"
        Me.lblPreviewVideo.Text = "Show while running:"
        Me.chkPreviewVideoField.AutoSize = True
        Me.chkPreviewVideoField.Checked = True
        Me.chkPreviewVideoField.Location = New Point(200, 411)
        Me.chkPreviewVideoField.Name = "chkPreviewVideoField"
        Me.chkPreviewVideoField.TabIndex = 30
        Me.chkPreviewVideoField.Text = "Field"
        Me.chkPreviewVideoIntensity.AutoSize = True
        Me.chkPreviewVideoIntensity.Checked = True
        Me.chkPreviewVideoIntensity.Location = New Point(280, 411)
        Me.chkPreviewVideoIntensity.Name = "chkPreviewVideoIntensity"
        Me.chkPreviewVideoIntensity.TabIndex = 31
        Me.chkPreviewVideoIntensity.Text = "Intensity"
        Me.lblExportVideo.AutoSize = True
        Me.lblExportVideo.Location = New Point(10, 438)
        Me.lblExportVideo.Name = "lblExportVideo"
        Me.lblExportVideo.Text = "Export as video:"
        Me.chkExportVideoField.AutoSize = True
        Me.chkExportVideoField.Location = New Point(200, 437)
        Me.chkExportVideoField.Name = "chkExportVideoField"
        Me.chkExportVideoField.TabIndex = 33
        Me.chkExportVideoField.Text = "Field"
        Me.chkExportVideoIntensity.AutoSize = True
        Me.chkExportVideoIntensity.Location = New Point(280, 437)
        Me.chkExportVideoIntensity.Name = "chkExportVideoIntensity"
        Me.chkExportVideoIntensity.TabIndex = 34
        Me.chkExportVideoIntensity.Text = "Intensity"
        Me.lblVideoQuality.AutoSize = True
        Me.lblVideoQuality.Location = New Point(10, 464)
        Me.lblVideoQuality.Name = "lblVideoQuality"
        Me.lblVideoQuality.Text = "Video quality (1 to 100):"
        Me.numQuality.Location = New Point(200, 462)
        Me.numQuality.Maximum = New Decimal(New Integer() {100, 0, 0, 0})
        Me.numQuality.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numQuality.Name = "numQuality"
        Me.numQuality.Size = New Size(100, 20)
        Me.numQuality.TabIndex = 36
        Me.numQuality.Value = New Decimal(New Integer() {70, 0, 0, 0})
        '
        'tabSourceList
        '
        Me.tabSourceList.Controls.Add(Me.lstSources)
        Me.tabSourceList.Controls.Add(Me.btnNew)
        Me.tabSourceList.Controls.Add(Me.btnCopy)
        Me.tabSourceList.Controls.Add(Me.btnDelete)
        Me.tabSourceList.Controls.Add(Me.btnSaveSource)
        Me.tabSourceList.Controls.Add(Me.GroupBox2)
        Me.tabSourceList.Controls.Add(Me.grpSourceDetails)
        Me.tabSourceList.Controls.Add(Me.grpPlaceSource)
        Me.tabSourceList.Controls.Add(Me.pnlSourceImage)
        Me.tabSourceList.Location = New Point(4, 22)
        Me.tabSourceList.Name = "tabSourceList"
        Me.tabSourceList.Size = New Size(1376, 714)
        Me.tabSourceList.TabIndex = 1
        Me.tabSourceList.Text = "Sources"
        Me.lstSources.IntegralHeight = False
        Me.lstSources.Location = New Point(6, 6)
        Me.lstSources.Name = "lstSources"
        Me.lstSources.Size = New Size(250, 354)
        Me.lstSources.TabIndex = 0
        Me.btnNew.Location = New Point(6, 366)
        Me.btnNew.Name = "btnNew"
        Me.btnNew.Size = New Size(80, 28)
        Me.btnNew.TabIndex = 1
        Me.btnNew.Text = "New"
        Me.btnCopy.Location = New Point(91, 366)
        Me.btnCopy.Name = "btnCopy"
        Me.btnCopy.Size = New Size(80, 28)
        Me.btnCopy.TabIndex = 2
        Me.btnCopy.Text = "Copy"
        Me.btnDelete.Location = New Point(176, 366)
        Me.btnDelete.Name = "btnDelete"
        Me.btnDelete.Size = New Size(80, 28)
        Me.btnDelete.TabIndex = 3
        Me.btnDelete.Text = "Delete"
        Me.btnSaveSource.Location = New Point(6, 400)
        Me.btnSaveSource.Name = "btnSaveSource"
        Me.btnSaveSource.Size = New Size(250, 34)
        Me.btnSaveSource.TabIndex = 4
        Me.btnSaveSource.Text = "Save source"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Label37)
        Me.GroupBox2.Controls.Add(Me.picPreviewSource)
        Me.GroupBox2.Controls.Add(Me.chkAutoRescaleSourceOn)
        Me.GroupBox2.Location = New Point(6, 440)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New Size(250, 244)
        Me.GroupBox2.TabIndex = 5
        Me.GroupBox2.Text = "Composite preview"
        Me.Label37.AutoSize = True
        Me.Label37.Location = New Point(8, 18)
        Me.Label37.Name = "Label37"
        Me.Label37.Text = "Elements of the source being edited:"
        Me.picPreviewSource.BackColor = Color.Black
        Me.picPreviewSource.Location = New Point(8, 36)
        Me.picPreviewSource.Name = "picPreviewSource"
        Me.picPreviewSource.Size = New Size(234, 176)
        Me.picPreviewSource.TabIndex = 1
        Me.picPreviewSource.TabStop = False
        Me.chkAutoRescaleSourceOn.AutoSize = True
        Me.chkAutoRescaleSourceOn.Checked = True
        Me.chkAutoRescaleSourceOn.Location = New Point(8, 218)
        Me.chkAutoRescaleSourceOn.Name = "chkAutoRescaleSourceOn"
        Me.chkAutoRescaleSourceOn.TabIndex = 2
        Me.chkAutoRescaleSourceOn.Text = "Auto rescale"
        '
        'grpSourceDetails
        '
        Me.grpSourceDetails.Controls.Add(Me.lblName)
        Me.grpSourceDetails.Controls.Add(Me.txtName)
        Me.grpSourceDetails.Controls.Add(Me.Label39)
        Me.grpSourceDetails.Controls.Add(Me.cmbMainType)
        Me.grpSourceDetails.Controls.Add(Me.chkSourceOn)
        Me.grpSourceDetails.Controls.Add(Me.chkDetachSource)
        Me.grpSourceDetails.Controls.Add(Me.txtDetachAfterSteps)
        Me.grpSourceDetails.Controls.Add(Me.Label47)
        Me.grpSourceDetails.Controls.Add(Me.pnlPosition)
        Me.grpSourceDetails.Controls.Add(Me.grpSingleSource)
        Me.grpSourceDetails.Controls.Add(Me.grpComposite)
        Me.grpSourceDetails.Location = New Point(262, 6)
        Me.grpSourceDetails.Name = "grpSourceDetails"
        Me.grpSourceDetails.Size = New Size(430, 622)
        Me.grpSourceDetails.TabIndex = 6
        Me.grpSourceDetails.Text = "Source properties"
        Me.lblName.AutoSize = True
        Me.lblName.Location = New Point(10, 24)
        Me.lblName.Name = "lblName"
        Me.lblName.Text = "Name:"
        Me.txtName.Location = New Point(120, 21)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New Size(296, 20)
        Me.txtName.TabIndex = 1
        Me.Label39.AutoSize = True
        Me.Label39.Location = New Point(10, 51)
        Me.Label39.Name = "Label39"
        Me.Label39.Text = "Source type:"
        Me.cmbMainType.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cmbMainType.Items.AddRange(New Object() {"Single", "Composite"})
        Me.cmbMainType.Location = New Point(120, 48)
        Me.cmbMainType.Name = "cmbMainType"
        Me.cmbMainType.Size = New Size(130, 21)
        Me.cmbMainType.TabIndex = 3
        Me.chkSourceOn.AutoSize = True
        Me.chkSourceOn.Checked = True
        Me.chkSourceOn.Location = New Point(270, 50)
        Me.chkSourceOn.Name = "chkSourceOn"
        Me.chkSourceOn.TabIndex = 4
        Me.chkSourceOn.Text = "Source on"
        Me.chkDetachSource.AutoSize = True
        Me.chkDetachSource.Location = New Point(10, 77)
        Me.chkDetachSource.Name = "chkDetachSource"
        Me.chkDetachSource.TabIndex = 5
        Me.chkDetachSource.Text = "Detach after:"
        Me.txtDetachAfterSteps.Location = New Point(120, 75)
        Me.txtDetachAfterSteps.Name = "txtDetachAfterSteps"
        Me.txtDetachAfterSteps.Size = New Size(80, 20)
        Me.txtDetachAfterSteps.TabIndex = 6
        Me.txtDetachAfterSteps.Text = "1000"
        Me.Label47.AutoSize = True
        Me.Label47.Location = New Point(206, 78)
        Me.Label47.Name = "Label47"
        Me.Label47.Text = "steps"
        '
        'pnlPosition
        '
        Me.pnlPosition.Controls.Add(Me.lblPosition)
        Me.pnlPosition.Controls.Add(Me.Label35)
        Me.pnlPosition.Controls.Add(Me.numSourcePositionX)
        Me.pnlPosition.Controls.Add(Me.Label36)
        Me.pnlPosition.Controls.Add(Me.numSourcePositionY)
        Me.pnlPosition.Controls.Add(Me.lblLambdaIs)
        Me.pnlPosition.Location = New Point(6, 100)
        Me.pnlPosition.Name = "pnlPosition"
        Me.pnlPosition.Size = New Size(418, 30)
        Me.pnlPosition.TabIndex = 8
        Me.lblPosition.AutoSize = True
        Me.lblPosition.Location = New Point(4, 7)
        Me.lblPosition.Name = "lblPosition"
        Me.lblPosition.Text = "Position:"
        Me.Label35.AutoSize = True
        Me.Label35.Location = New Point(110, 7)
        Me.Label35.Name = "Label35"
        Me.Label35.Text = "x:"
        Me.numSourcePositionX.Location = New Point(130, 5)
        Me.numSourcePositionX.Maximum = New Decimal(New Integer() {16383, 0, 0, 0})
        Me.numSourcePositionX.Name = "numSourcePositionX"
        Me.numSourcePositionX.Size = New Size(70, 20)
        Me.numSourcePositionX.TabIndex = 2
        Me.numSourcePositionX.Value = New Decimal(New Integer() {100, 0, 0, 0})
        Me.Label36.AutoSize = True
        Me.Label36.Location = New Point(210, 7)
        Me.Label36.Name = "Label36"
        Me.Label36.Text = "y:"
        Me.numSourcePositionY.Location = New Point(230, 5)
        Me.numSourcePositionY.Maximum = New Decimal(New Integer() {16383, 0, 0, 0})
        Me.numSourcePositionY.Name = "numSourcePositionY"
        Me.numSourcePositionY.Size = New Size(70, 20)
        Me.numSourcePositionY.TabIndex = 4
        Me.numSourcePositionY.Value = New Decimal(New Integer() {100, 0, 0, 0})
        Me.lblLambdaIs.AutoSize = True
        Me.lblLambdaIs.Location = New Point(316, 7)
        Me.lblLambdaIs.Name = "lblLambdaIs"
        Me.lblLambdaIs.Text = ChrW(955) & "=  -  px"
        '
        'grpSingleSource
        '
        Me.grpSingleSource.Controls.Add(Me.Label38)
        Me.grpSingleSource.Controls.Add(Me.numFrequency)
        Me.grpSingleSource.Controls.Add(Me.Label40)
        Me.grpSingleSource.Controls.Add(Me.numAmplitude)
        Me.grpSingleSource.Controls.Add(Me.Label41)
        Me.grpSingleSource.Controls.Add(Me.numPhase)
        Me.grpSingleSource.Controls.Add(Me.Label42)
        Me.grpSingleSource.Controls.Add(Me.radModeContinuous)
        Me.grpSingleSource.Controls.Add(Me.radModePulsed)
        Me.grpSingleSource.Controls.Add(Me.Label46)
        Me.grpSingleSource.Controls.Add(Me.Label43)
        Me.grpSingleSource.Controls.Add(Me.cmbPulseShape)
        Me.grpSingleSource.Controls.Add(Me.Label44)
        Me.grpSingleSource.Controls.Add(Me.numPulseWidthCycles)
        Me.grpSingleSource.Controls.Add(Me.Label45)
        Me.grpSingleSource.Controls.Add(Me.numOffStateCycles)
        Me.grpSingleSource.Location = New Point(6, 134)
        Me.grpSingleSource.Name = "grpSingleSource"
        Me.grpSingleSource.Size = New Size(418, 236)
        Me.grpSingleSource.TabIndex = 9
        Me.grpSingleSource.Text = "Single source"
        Me.Label38.AutoSize = True
        Me.Label38.Location = New Point(10, 24)
        Me.Label38.Name = "Label38"
        Me.Label38.Text = "Frequency (1 to 255):"
        Me.numFrequency.DecimalPlaces = 2
        Me.numFrequency.Location = New Point(170, 22)
        Me.numFrequency.Maximum = New Decimal(New Integer() {255, 0, 0, 0})
        Me.numFrequency.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numFrequency.Name = "numFrequency"
        Me.numFrequency.Size = New Size(80, 20)
        Me.numFrequency.TabIndex = 1
        Me.numFrequency.Value = New Decimal(New Integer() {100, 0, 0, 0})
        Me.Label40.AutoSize = True
        Me.Label40.Location = New Point(10, 50)
        Me.Label40.Name = "Label40"
        Me.Label40.Text = "Amplitude (0 to 100):"
        Me.numAmplitude.Location = New Point(170, 48)
        Me.numAmplitude.Maximum = New Decimal(New Integer() {100, 0, 0, 0})
        Me.numAmplitude.Name = "numAmplitude"
        Me.numAmplitude.Size = New Size(80, 20)
        Me.numAmplitude.TabIndex = 3
        Me.numAmplitude.Value = New Decimal(New Integer() {100, 0, 0, 0})
        Me.Label41.AutoSize = True
        Me.Label41.Location = New Point(10, 76)
        Me.Label41.Name = "Label41"
        Me.Label41.Text = "Phase (degrees):"
        Me.numPhase.Location = New Point(170, 74)
        Me.numPhase.Maximum = New Decimal(New Integer() {180, 0, 0, 0})
        Me.numPhase.Minimum = New Decimal(New Integer() {180, 0, 0, -2147483648})
        Me.numPhase.Name = "numPhase"
        Me.numPhase.Size = New Size(80, 20)
        Me.numPhase.TabIndex = 5
        Me.Label42.AutoSize = True
        Me.Label42.Location = New Point(10, 102)
        Me.Label42.Name = "Label42"
        Me.Label42.Text = "Mode:"
        Me.radModeContinuous.AutoSize = True
        Me.radModeContinuous.Checked = True
        Me.radModeContinuous.Location = New Point(170, 100)
        Me.radModeContinuous.Name = "radModeContinuous"
        Me.radModeContinuous.TabIndex = 7
        Me.radModeContinuous.Text = "Continuous"
        Me.radModePulsed.AutoSize = True
        Me.radModePulsed.Location = New Point(270, 100)
        Me.radModePulsed.Name = "radModePulsed"
        Me.radModePulsed.TabIndex = 8
        Me.radModePulsed.Text = "Pulsed"
        Me.Label46.AutoSize = True
        Me.Label46.Font = New Font("Microsoft Sans Serif", 8.25!, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
        Me.Label46.Location = New Point(10, 128)
        Me.Label46.Name = "Label46"
        Me.Label46.Text = "Pulsed mode"
        Me.Label43.AutoSize = True
        Me.Label43.Location = New Point(10, 152)
        Me.Label43.Name = "Label43"
        Me.Label43.Text = "Pulse shape:"
        Me.cmbPulseShape.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cmbPulseShape.Items.AddRange(New Object() {"Gaussian", "Smoothed square"})
        Me.cmbPulseShape.Location = New Point(170, 149)
        Me.cmbPulseShape.Name = "cmbPulseShape"
        Me.cmbPulseShape.Size = New Size(150, 21)
        Me.cmbPulseShape.TabIndex = 11
        Me.Label44.AutoSize = True
        Me.Label44.Location = New Point(10, 178)
        Me.Label44.Name = "Label44"
        Me.Label44.Text = "Pulse width (cycles):"
        Me.numPulseWidthCycles.Location = New Point(170, 176)
        Me.numPulseWidthCycles.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.numPulseWidthCycles.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numPulseWidthCycles.Name = "numPulseWidthCycles"
        Me.numPulseWidthCycles.Size = New Size(80, 20)
        Me.numPulseWidthCycles.TabIndex = 13
        Me.numPulseWidthCycles.Value = New Decimal(New Integer() {10, 0, 0, 0})
        Me.Label45.AutoSize = True
        Me.Label45.Location = New Point(10, 204)
        Me.Label45.Name = "Label45"
        Me.Label45.Text = "Off time (cycles):"
        Me.numOffStateCycles.Location = New Point(170, 202)
        Me.numOffStateCycles.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.numOffStateCycles.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numOffStateCycles.Name = "numOffStateCycles"
        Me.numOffStateCycles.Size = New Size(80, 20)
        Me.numOffStateCycles.TabIndex = 15
        Me.numOffStateCycles.Value = New Decimal(New Integer() {10, 0, 0, 0})
        '
        'grpComposite
        '
        Me.grpComposite.Controls.Add(Me.Label48)
        Me.grpComposite.Controls.Add(Me.numArraySizeX)
        Me.grpComposite.Controls.Add(Me.numArraySizeY)
        Me.grpComposite.Controls.Add(Me.Label49)
        Me.grpComposite.Controls.Add(Me.numSpacingSizeX)
        Me.grpComposite.Controls.Add(Me.numSpacingSizeY)
        Me.grpComposite.Controls.Add(Me.Label50)
        Me.grpComposite.Controls.Add(Me.cmbCompositeProperties)
        Me.grpComposite.Controls.Add(Me.Label51)
        Me.grpComposite.Controls.Add(Me.chkRandomizeFrequency)
        Me.grpComposite.Controls.Add(Me.numRandomizeFrequency)
        Me.grpComposite.Controls.Add(Me.chkRandomizePhase)
        Me.grpComposite.Controls.Add(Me.NumRandomizePhase)
        Me.grpComposite.Controls.Add(Me.Label52)
        Me.grpComposite.Controls.Add(Me.chkOffWidth)
        Me.grpComposite.Controls.Add(Me.numRandomizeOffWidth)
        Me.grpComposite.Controls.Add(Me.Label53)
        Me.grpComposite.Controls.Add(Me.chkRandomizePosition)
        Me.grpComposite.Controls.Add(Me.numRandomizePosition)
        Me.grpComposite.Controls.Add(Me.Label54)
        Me.grpComposite.Location = New Point(6, 374)
        Me.grpComposite.Name = "grpComposite"
        Me.grpComposite.Size = New Size(418, 240)
        Me.grpComposite.TabIndex = 10
        Me.grpComposite.Text = "Composite source"
        Me.Label48.AutoSize = True
        Me.Label48.Location = New Point(10, 24)
        Me.Label48.Name = "Label48"
        Me.Label48.Text = "Array size (x, y):"
        Me.numArraySizeX.Increment = New Decimal(New Integer() {2, 0, 0, 0})
        Me.numArraySizeX.Location = New Point(170, 22)
        Me.numArraySizeX.Maximum = New Decimal(New Integer() {999, 0, 0, 0})
        Me.numArraySizeX.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numArraySizeX.Name = "numArraySizeX"
        Me.numArraySizeX.Size = New Size(70, 20)
        Me.numArraySizeX.TabIndex = 1
        Me.numArraySizeX.Value = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numArraySizeY.Increment = New Decimal(New Integer() {2, 0, 0, 0})
        Me.numArraySizeY.Location = New Point(250, 22)
        Me.numArraySizeY.Maximum = New Decimal(New Integer() {999, 0, 0, 0})
        Me.numArraySizeY.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numArraySizeY.Name = "numArraySizeY"
        Me.numArraySizeY.Size = New Size(70, 20)
        Me.numArraySizeY.TabIndex = 2
        Me.numArraySizeY.Value = New Decimal(New Integer() {1, 0, 0, 0})
        Me.Label49.AutoSize = True
        Me.Label49.Location = New Point(10, 50)
        Me.Label49.Name = "Label49"
        Me.Label49.Text = "Spacing (x, y) in px:"
        Me.numSpacingSizeX.Location = New Point(170, 48)
        Me.numSpacingSizeX.Maximum = New Decimal(New Integer() {16384, 0, 0, 0})
        Me.numSpacingSizeX.Name = "numSpacingSizeX"
        Me.numSpacingSizeX.Size = New Size(70, 20)
        Me.numSpacingSizeX.TabIndex = 4
        Me.numSpacingSizeX.Value = New Decimal(New Integer() {10, 0, 0, 0})
        Me.numSpacingSizeY.Location = New Point(250, 48)
        Me.numSpacingSizeY.Maximum = New Decimal(New Integer() {16384, 0, 0, 0})
        Me.numSpacingSizeY.Name = "numSpacingSizeY"
        Me.numSpacingSizeY.Size = New Size(70, 20)
        Me.numSpacingSizeY.TabIndex = 5
        Me.numSpacingSizeY.Value = New Decimal(New Integer() {10, 0, 0, 0})
        Me.Label50.AutoSize = True
        Me.Label50.Location = New Point(10, 77)
        Me.Label50.Name = "Label50"
        Me.Label50.Text = "Properties:"
        Me.cmbCompositeProperties.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cmbCompositeProperties.Items.AddRange(New Object() {"Inherit from single", "Inherit and randomize"})
        Me.cmbCompositeProperties.Location = New Point(170, 74)
        Me.cmbCompositeProperties.Name = "cmbCompositeProperties"
        Me.cmbCompositeProperties.Size = New Size(200, 21)
        Me.cmbCompositeProperties.TabIndex = 7
        Me.Label51.AutoSize = True
        Me.Label51.Font = New Font("Microsoft Sans Serif", 8.25!, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
        Me.Label51.Location = New Point(10, 106)
        Me.Label51.Name = "Label51"
        Me.Label51.Text = "Randomize (with 'Inherit and randomize'):"
        Me.chkRandomizeFrequency.AutoSize = True
        Me.chkRandomizeFrequency.Location = New Point(10, 130)
        Me.chkRandomizeFrequency.Name = "chkRandomizeFrequency"
        Me.chkRandomizeFrequency.TabIndex = 9
        Me.chkRandomizeFrequency.Text = "Frequency by +/-"
        Me.numRandomizeFrequency.Location = New Point(170, 128)
        Me.numRandomizeFrequency.Maximum = New Decimal(New Integer() {254, 0, 0, 0})
        Me.numRandomizeFrequency.Name = "numRandomizeFrequency"
        Me.numRandomizeFrequency.Size = New Size(70, 20)
        Me.numRandomizeFrequency.TabIndex = 10
        Me.chkRandomizePhase.AutoSize = True
        Me.chkRandomizePhase.Location = New Point(10, 156)
        Me.chkRandomizePhase.Name = "chkRandomizePhase"
        Me.chkRandomizePhase.TabIndex = 11
        Me.chkRandomizePhase.Text = "Phase by +/-"
        Me.NumRandomizePhase.Location = New Point(170, 154)
        Me.NumRandomizePhase.Maximum = New Decimal(New Integer() {180, 0, 0, 0})
        Me.NumRandomizePhase.Name = "NumRandomizePhase"
        Me.NumRandomizePhase.Size = New Size(70, 20)
        Me.NumRandomizePhase.TabIndex = 12
        Me.Label52.AutoSize = True
        Me.Label52.Location = New Point(246, 156)
        Me.Label52.Name = "Label52"
        Me.Label52.Text = "degrees"
        Me.chkOffWidth.AutoSize = True
        Me.chkOffWidth.Location = New Point(10, 182)
        Me.chkOffWidth.Name = "chkOffWidth"
        Me.chkOffWidth.TabIndex = 14
        Me.chkOffWidth.Text = "Off time by +/-"
        Me.numRandomizeOffWidth.Location = New Point(170, 180)
        Me.numRandomizeOffWidth.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.numRandomizeOffWidth.Name = "numRandomizeOffWidth"
        Me.numRandomizeOffWidth.Size = New Size(70, 20)
        Me.numRandomizeOffWidth.TabIndex = 15
        Me.Label53.AutoSize = True
        Me.Label53.Location = New Point(246, 182)
        Me.Label53.Name = "Label53"
        Me.Label53.Text = "cycles"
        Me.chkRandomizePosition.AutoSize = True
        Me.chkRandomizePosition.Location = New Point(10, 208)
        Me.chkRandomizePosition.Name = "chkRandomizePosition"
        Me.chkRandomizePosition.TabIndex = 17
        Me.chkRandomizePosition.Text = "Position by +/-"
        Me.numRandomizePosition.Location = New Point(170, 206)
        Me.numRandomizePosition.Maximum = New Decimal(New Integer() {16384, 0, 0, 0})
        Me.numRandomizePosition.Name = "numRandomizePosition"
        Me.numRandomizePosition.Size = New Size(70, 20)
        Me.numRandomizePosition.TabIndex = 18
        Me.Label54.AutoSize = True
        Me.Label54.Location = New Point(246, 208)
        Me.Label54.Name = "Label54"
        Me.Label54.Text = "px"
        '
        'grpPlaceSource
        '
        Me.grpPlaceSource.Controls.Add(Me.btnPickSourcePosition)
        Me.grpPlaceSource.Location = New Point(698, 6)
        Me.grpPlaceSource.Name = "grpPlaceSource"
        Me.grpPlaceSource.Size = New Size(668, 52)
        Me.grpPlaceSource.TabIndex = 7
        Me.grpPlaceSource.Text = "Position of the source in the scene"
        Me.btnPickSourcePosition.Location = New Point(10, 18)
        Me.btnPickSourcePosition.Name = "btnPickSourcePosition"
        Me.btnPickSourcePosition.Size = New Size(100, 26)
        Me.btnPickSourcePosition.TabIndex = 0
        Me.btnPickSourcePosition.Text = "Pick"
        '
        'pnlSourceImage
        '
        Me.pnlSourceImage.Anchor = CType((((AnchorStyles.Top Or AnchorStyles.Bottom) Or AnchorStyles.Left) Or AnchorStyles.Right), AnchorStyles)
        Me.pnlSourceImage.Location = New Point(698, 62)
        Me.pnlSourceImage.Name = "pnlSourceImage"
        Me.pnlSourceImage.Size = New Size(668, 622)
        Me.pnlSourceImage.TabIndex = 8
        '
        'tabProbeList
        '
        Me.tabProbeList.Controls.Add(Me.grpProbe1)
        Me.tabProbeList.Controls.Add(Me.grpProbe2)
        Me.tabProbeList.Controls.Add(Me.pnlProbeImage)
        Me.tabProbeList.Location = New Point(4, 22)
        Me.tabProbeList.Name = "tabProbeList"
        Me.tabProbeList.Size = New Size(1376, 714)
        Me.tabProbeList.TabIndex = 2
        Me.tabProbeList.Text = "Probes"
        '
        'grpProbe1
        '
        Me.grpProbe1.Controls.Add(Me.chkProbeOn1)
        Me.grpProbe1.Controls.Add(Me.Label8)
        Me.grpProbe1.Controls.Add(Me.cmbPlaceOn)
        Me.grpProbe1.Controls.Add(Me.Label9)
        Me.grpProbe1.Controls.Add(Me.cmbMeasurement)
        Me.grpProbe1.Controls.Add(Me.Label10)
        Me.grpProbe1.Controls.Add(Me.cmbProbeType)
        Me.grpProbe1.Controls.Add(Me.Label11)
        Me.grpProbe1.Controls.Add(Me.cmbBoxSize)
        Me.grpProbe1.Controls.Add(Me.Label12)
        Me.grpProbe1.Controls.Add(Me.Label13)
        Me.grpProbe1.Controls.Add(Me.numAPosX)
        Me.grpProbe1.Controls.Add(Me.Label17)
        Me.grpProbe1.Controls.Add(Me.numAPosY)
        Me.grpProbe1.Controls.Add(Me.Label14)
        Me.grpProbe1.Controls.Add(Me.Label15)
        Me.grpProbe1.Controls.Add(Me.numBPosX)
        Me.grpProbe1.Controls.Add(Me.Label16)
        Me.grpProbe1.Controls.Add(Me.numBPosY)
        Me.grpProbe1.Controls.Add(Me.butPicPositions)
        Me.grpProbe1.Controls.Add(Me.radRunningScale)
        Me.grpProbe1.Controls.Add(Me.radFullScale)
        Me.grpProbe1.Controls.Add(Me.Label21)
        Me.grpProbe1.Controls.Add(Me.numRunningWindow)
        Me.grpProbe1.Controls.Add(Me.chkAutoScaleX)
        Me.grpProbe1.Controls.Add(Me.chkAutoScaleY)
        Me.grpProbe1.Controls.Add(Me.Label18)
        Me.grpProbe1.Controls.Add(Me.txtMinScaleY)
        Me.grpProbe1.Controls.Add(Me.Label19)
        Me.grpProbe1.Controls.Add(Me.txtMaxScaleY)
        Me.grpProbe1.Controls.Add(Me.chkStartAfterStep)
        Me.grpProbe1.Controls.Add(Me.txtStartAfterStep)
        Me.grpProbe1.Location = New Point(6, 6)
        Me.grpProbe1.Name = "grpProbe1"
        Me.grpProbe1.Size = New Size(330, 388)
        Me.grpProbe1.TabIndex = 0
        Me.grpProbe1.Text = "Probe 1"
        Me.chkProbeOn1.AutoSize = True
        Me.chkProbeOn1.Location = New Point(10, 22)
        Me.chkProbeOn1.Name = "chkProbeOn1"
        Me.chkProbeOn1.TabIndex = 0
        Me.chkProbeOn1.Text = "Probe on"
        Me.Label8.AutoSize = True
        Me.Label8.Location = New Point(10, 50)
        Me.Label8.Name = "Label8"
        Me.Label8.Text = "Place on:"
        Me.cmbPlaceOn.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cmbPlaceOn.Location = New Point(110, 47)
        Me.cmbPlaceOn.Name = "cmbPlaceOn"
        Me.cmbPlaceOn.Size = New Size(200, 21)
        Me.cmbPlaceOn.TabIndex = 2
        Me.Label9.AutoSize = True
        Me.Label9.Location = New Point(10, 76)
        Me.Label9.Name = "Label9"
        Me.Label9.Text = "Measure:"
        Me.cmbMeasurement.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cmbMeasurement.Location = New Point(110, 73)
        Me.cmbMeasurement.Name = "cmbMeasurement"
        Me.cmbMeasurement.Size = New Size(200, 21)
        Me.cmbMeasurement.TabIndex = 4
        Me.Label10.AutoSize = True
        Me.Label10.Location = New Point(10, 102)
        Me.Label10.Name = "Label10"
        Me.Label10.Text = "Probe type:"
        Me.cmbProbeType.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cmbProbeType.Location = New Point(110, 99)
        Me.cmbProbeType.Name = "cmbProbeType"
        Me.cmbProbeType.Size = New Size(200, 21)
        Me.cmbProbeType.TabIndex = 6
        Me.Label11.AutoSize = True
        Me.Label11.Location = New Point(10, 128)
        Me.Label11.Name = "Label11"
        Me.Label11.Text = "Graph size:"
        Me.cmbBoxSize.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cmbBoxSize.Location = New Point(110, 125)
        Me.cmbBoxSize.Name = "cmbBoxSize"
        Me.cmbBoxSize.Size = New Size(200, 21)
        Me.cmbBoxSize.TabIndex = 8
        Me.Label12.AutoSize = True
        Me.Label12.Location = New Point(10, 158)
        Me.Label12.Name = "Label12"
        Me.Label12.Text = "Point A"
        Me.Label13.AutoSize = True
        Me.Label13.Location = New Point(90, 158)
        Me.Label13.Name = "Label13"
        Me.Label13.Text = "x:"
        Me.numAPosX.Location = New Point(110, 156)
        Me.numAPosX.Maximum = New Decimal(New Integer() {16383, 0, 0, 0})
        Me.numAPosX.Name = "numAPosX"
        Me.numAPosX.Size = New Size(70, 20)
        Me.numAPosX.TabIndex = 11
        Me.numAPosX.Value = New Decimal(New Integer() {100, 0, 0, 0})
        Me.Label17.AutoSize = True
        Me.Label17.Location = New Point(190, 158)
        Me.Label17.Name = "Label17"
        Me.Label17.Text = "y:"
        Me.numAPosY.Location = New Point(210, 156)
        Me.numAPosY.Maximum = New Decimal(New Integer() {16383, 0, 0, 0})
        Me.numAPosY.Name = "numAPosY"
        Me.numAPosY.Size = New Size(70, 20)
        Me.numAPosY.TabIndex = 13
        Me.numAPosY.Value = New Decimal(New Integer() {100, 0, 0, 0})
        Me.Label14.AutoSize = True
        Me.Label14.Location = New Point(10, 184)
        Me.Label14.Name = "Label14"
        Me.Label14.Text = "Point B"
        Me.Label15.AutoSize = True
        Me.Label15.Location = New Point(90, 184)
        Me.Label15.Name = "Label15"
        Me.Label15.Text = "x:"
        Me.numBPosX.Location = New Point(110, 182)
        Me.numBPosX.Maximum = New Decimal(New Integer() {16383, 0, 0, 0})
        Me.numBPosX.Name = "numBPosX"
        Me.numBPosX.Size = New Size(70, 20)
        Me.numBPosX.TabIndex = 16
        Me.numBPosX.Value = New Decimal(New Integer() {300, 0, 0, 0})
        Me.Label16.AutoSize = True
        Me.Label16.Location = New Point(190, 184)
        Me.Label16.Name = "Label16"
        Me.Label16.Text = "y:"
        Me.numBPosY.Location = New Point(210, 182)
        Me.numBPosY.Maximum = New Decimal(New Integer() {16383, 0, 0, 0})
        Me.numBPosY.Name = "numBPosY"
        Me.numBPosY.Size = New Size(70, 20)
        Me.numBPosY.TabIndex = 18
        Me.numBPosY.Value = New Decimal(New Integer() {100, 0, 0, 0})
        Me.butPicPositions.Location = New Point(110, 208)
        Me.butPicPositions.Name = "butPicPositions"
        Me.butPicPositions.Size = New Size(100, 26)
        Me.butPicPositions.TabIndex = 19
        Me.butPicPositions.Text = "Pick"
        Me.radRunningScale.AutoSize = True
        Me.radRunningScale.Checked = True
        Me.radRunningScale.Location = New Point(10, 246)
        Me.radRunningScale.Name = "radRunningScale"
        Me.radRunningScale.TabIndex = 20
        Me.radRunningScale.Text = "Running x scale"
        Me.radFullScale.AutoSize = True
        Me.radFullScale.Location = New Point(160, 246)
        Me.radFullScale.Name = "radFullScale"
        Me.radFullScale.TabIndex = 21
        Me.radFullScale.Text = "Full x scale"
        Me.Label21.AutoSize = True
        Me.Label21.Location = New Point(10, 272)
        Me.Label21.Name = "Label21"
        Me.Label21.Text = "Running window (steps):"
        Me.numRunningWindow.Location = New Point(160, 270)
        Me.numRunningWindow.Maximum = New Decimal(New Integer() {1000000, 0, 0, 0})
        Me.numRunningWindow.Minimum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.numRunningWindow.Name = "numRunningWindow"
        Me.numRunningWindow.Size = New Size(100, 20)
        Me.numRunningWindow.TabIndex = 23
        Me.numRunningWindow.Value = New Decimal(New Integer() {500, 0, 0, 0})
        Me.chkAutoScaleX.AutoSize = True
        Me.chkAutoScaleX.Checked = True
        Me.chkAutoScaleX.Location = New Point(10, 300)
        Me.chkAutoScaleX.Name = "chkAutoScaleX"
        Me.chkAutoScaleX.TabIndex = 24
        Me.chkAutoScaleX.Text = "Auto scale x"
        Me.chkAutoScaleY.AutoSize = True
        Me.chkAutoScaleY.Checked = True
        Me.chkAutoScaleY.Location = New Point(160, 300)
        Me.chkAutoScaleY.Name = "chkAutoScaleY"
        Me.chkAutoScaleY.TabIndex = 25
        Me.chkAutoScaleY.Text = "Auto scale y"
        Me.Label18.AutoSize = True
        Me.Label18.Location = New Point(10, 326)
        Me.Label18.Name = "Label18"
        Me.Label18.Text = "Y min:"
        Me.txtMinScaleY.Location = New Point(60, 323)
        Me.txtMinScaleY.Name = "txtMinScaleY"
        Me.txtMinScaleY.Size = New Size(80, 20)
        Me.txtMinScaleY.TabIndex = 27
        Me.txtMinScaleY.Text = "-1"
        Me.Label19.AutoSize = True
        Me.Label19.Location = New Point(160, 326)
        Me.Label19.Name = "Label19"
        Me.Label19.Text = "Y max:"
        Me.txtMaxScaleY.Location = New Point(210, 323)
        Me.txtMaxScaleY.Name = "txtMaxScaleY"
        Me.txtMaxScaleY.Size = New Size(80, 20)
        Me.txtMaxScaleY.TabIndex = 29
        Me.txtMaxScaleY.Text = "1"
        Me.chkStartAfterStep.AutoSize = True
        Me.chkStartAfterStep.Location = New Point(10, 352)
        Me.chkStartAfterStep.Name = "chkStartAfterStep"
        Me.chkStartAfterStep.TabIndex = 30
        Me.chkStartAfterStep.Text = "Start after step:"
        Me.txtStartAfterStep.Location = New Point(160, 350)
        Me.txtStartAfterStep.Name = "txtStartAfterStep"
        Me.txtStartAfterStep.Size = New Size(100, 20)
        Me.txtStartAfterStep.TabIndex = 31
        Me.txtStartAfterStep.Text = "0"
        '
        'grpProbe2
        '
        Me.grpProbe2.Controls.Add(Me.chkProbeOn2)
        Me.grpProbe2.Controls.Add(Me.Label34)
        Me.grpProbe2.Controls.Add(Me.cmbPlaceOn2)
        Me.grpProbe2.Controls.Add(Me.Label33)
        Me.grpProbe2.Controls.Add(Me.cmbMeasurement2)
        Me.grpProbe2.Controls.Add(Me.Label32)
        Me.grpProbe2.Controls.Add(Me.cmbProbeType2)
        Me.grpProbe2.Controls.Add(Me.Label31)
        Me.grpProbe2.Controls.Add(Me.cmbBoxSize2)
        Me.grpProbe2.Controls.Add(Me.Label30)
        Me.grpProbe2.Controls.Add(Me.Label29)
        Me.grpProbe2.Controls.Add(Me.numAPosX2)
        Me.grpProbe2.Controls.Add(Me.Label26)
        Me.grpProbe2.Controls.Add(Me.numAPosY2)
        Me.grpProbe2.Controls.Add(Me.Label28)
        Me.grpProbe2.Controls.Add(Me.Label27)
        Me.grpProbe2.Controls.Add(Me.numBPosX2)
        Me.grpProbe2.Controls.Add(Me.Label25)
        Me.grpProbe2.Controls.Add(Me.numBPosY2)
        Me.grpProbe2.Controls.Add(Me.butPicPositions2)
        Me.grpProbe2.Controls.Add(Me.radRunningScale2)
        Me.grpProbe2.Controls.Add(Me.radFullScale2)
        Me.grpProbe2.Controls.Add(Me.Label22)
        Me.grpProbe2.Controls.Add(Me.numRunningWindow2)
        Me.grpProbe2.Controls.Add(Me.chkAutoScaleX2)
        Me.grpProbe2.Controls.Add(Me.chkAutoScaleY2)
        Me.grpProbe2.Controls.Add(Me.Label24)
        Me.grpProbe2.Controls.Add(Me.txtMinScaleY2)
        Me.grpProbe2.Controls.Add(Me.Label23)
        Me.grpProbe2.Controls.Add(Me.txtMaxScaleY2)
        Me.grpProbe2.Controls.Add(Me.chkStartAfterStep2)
        Me.grpProbe2.Controls.Add(Me.txtStartAfterStep2)
        Me.grpProbe2.Location = New Point(342, 6)
        Me.grpProbe2.Name = "grpProbe2"
        Me.grpProbe2.Size = New Size(330, 388)
        Me.grpProbe2.TabIndex = 1
        Me.grpProbe2.Text = "Probe 2"
        Me.chkProbeOn2.AutoSize = True
        Me.chkProbeOn2.Location = New Point(10, 22)
        Me.chkProbeOn2.Name = "chkProbeOn2"
        Me.chkProbeOn2.TabIndex = 0
        Me.chkProbeOn2.Text = "Probe on"
        Me.Label34.AutoSize = True
        Me.Label34.Location = New Point(10, 50)
        Me.Label34.Name = "Label34"
        Me.Label34.Text = "Place on:"
        Me.cmbPlaceOn2.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cmbPlaceOn2.Location = New Point(110, 47)
        Me.cmbPlaceOn2.Name = "cmbPlaceOn2"
        Me.cmbPlaceOn2.Size = New Size(200, 21)
        Me.cmbPlaceOn2.TabIndex = 2
        Me.Label33.AutoSize = True
        Me.Label33.Location = New Point(10, 76)
        Me.Label33.Name = "Label33"
        Me.Label33.Text = "Measure:"
        Me.cmbMeasurement2.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cmbMeasurement2.Location = New Point(110, 73)
        Me.cmbMeasurement2.Name = "cmbMeasurement2"
        Me.cmbMeasurement2.Size = New Size(200, 21)
        Me.cmbMeasurement2.TabIndex = 4
        Me.Label32.AutoSize = True
        Me.Label32.Location = New Point(10, 102)
        Me.Label32.Name = "Label32"
        Me.Label32.Text = "Probe type:"
        Me.cmbProbeType2.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cmbProbeType2.Location = New Point(110, 99)
        Me.cmbProbeType2.Name = "cmbProbeType2"
        Me.cmbProbeType2.Size = New Size(200, 21)
        Me.cmbProbeType2.TabIndex = 6
        Me.Label31.AutoSize = True
        Me.Label31.Location = New Point(10, 128)
        Me.Label31.Name = "Label31"
        Me.Label31.Text = "Graph size:"
        Me.cmbBoxSize2.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cmbBoxSize2.Location = New Point(110, 125)
        Me.cmbBoxSize2.Name = "cmbBoxSize2"
        Me.cmbBoxSize2.Size = New Size(200, 21)
        Me.cmbBoxSize2.TabIndex = 8
        Me.Label30.AutoSize = True
        Me.Label30.Location = New Point(10, 158)
        Me.Label30.Name = "Label30"
        Me.Label30.Text = "Point A"
        Me.Label29.AutoSize = True
        Me.Label29.Location = New Point(90, 158)
        Me.Label29.Name = "Label29"
        Me.Label29.Text = "x:"
        Me.numAPosX2.Location = New Point(110, 156)
        Me.numAPosX2.Maximum = New Decimal(New Integer() {16383, 0, 0, 0})
        Me.numAPosX2.Name = "numAPosX2"
        Me.numAPosX2.Size = New Size(70, 20)
        Me.numAPosX2.TabIndex = 11
        Me.numAPosX2.Value = New Decimal(New Integer() {100, 0, 0, 0})
        Me.Label26.AutoSize = True
        Me.Label26.Location = New Point(190, 158)
        Me.Label26.Name = "Label26"
        Me.Label26.Text = "y:"
        Me.numAPosY2.Location = New Point(210, 156)
        Me.numAPosY2.Maximum = New Decimal(New Integer() {16383, 0, 0, 0})
        Me.numAPosY2.Name = "numAPosY2"
        Me.numAPosY2.Size = New Size(70, 20)
        Me.numAPosY2.TabIndex = 13
        Me.numAPosY2.Value = New Decimal(New Integer() {100, 0, 0, 0})
        Me.Label28.AutoSize = True
        Me.Label28.Location = New Point(10, 184)
        Me.Label28.Name = "Label28"
        Me.Label28.Text = "Point B"
        Me.Label27.AutoSize = True
        Me.Label27.Location = New Point(90, 184)
        Me.Label27.Name = "Label27"
        Me.Label27.Text = "x:"
        Me.numBPosX2.Location = New Point(110, 182)
        Me.numBPosX2.Maximum = New Decimal(New Integer() {16383, 0, 0, 0})
        Me.numBPosX2.Name = "numBPosX2"
        Me.numBPosX2.Size = New Size(70, 20)
        Me.numBPosX2.TabIndex = 16
        Me.numBPosX2.Value = New Decimal(New Integer() {300, 0, 0, 0})
        Me.Label25.AutoSize = True
        Me.Label25.Location = New Point(190, 184)
        Me.Label25.Name = "Label25"
        Me.Label25.Text = "y:"
        Me.numBPosY2.Location = New Point(210, 182)
        Me.numBPosY2.Maximum = New Decimal(New Integer() {16383, 0, 0, 0})
        Me.numBPosY2.Name = "numBPosY2"
        Me.numBPosY2.Size = New Size(70, 20)
        Me.numBPosY2.TabIndex = 18
        Me.numBPosY2.Value = New Decimal(New Integer() {100, 0, 0, 0})
        Me.butPicPositions2.Location = New Point(110, 208)
        Me.butPicPositions2.Name = "butPicPositions2"
        Me.butPicPositions2.Size = New Size(100, 26)
        Me.butPicPositions2.TabIndex = 19
        Me.butPicPositions2.Text = "Pick"
        Me.radRunningScale2.AutoSize = True
        Me.radRunningScale2.Checked = True
        Me.radRunningScale2.Location = New Point(10, 246)
        Me.radRunningScale2.Name = "radRunningScale2"
        Me.radRunningScale2.TabIndex = 20
        Me.radRunningScale2.Text = "Running x scale"
        Me.radFullScale2.AutoSize = True
        Me.radFullScale2.Location = New Point(160, 246)
        Me.radFullScale2.Name = "radFullScale2"
        Me.radFullScale2.TabIndex = 21
        Me.radFullScale2.Text = "Full x scale"
        Me.Label22.AutoSize = True
        Me.Label22.Location = New Point(10, 272)
        Me.Label22.Name = "Label22"
        Me.Label22.Text = "Running window (steps):"
        Me.numRunningWindow2.Location = New Point(160, 270)
        Me.numRunningWindow2.Maximum = New Decimal(New Integer() {1000000, 0, 0, 0})
        Me.numRunningWindow2.Minimum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.numRunningWindow2.Name = "numRunningWindow2"
        Me.numRunningWindow2.Size = New Size(100, 20)
        Me.numRunningWindow2.TabIndex = 23
        Me.numRunningWindow2.Value = New Decimal(New Integer() {500, 0, 0, 0})
        Me.chkAutoScaleX2.AutoSize = True
        Me.chkAutoScaleX2.Checked = True
        Me.chkAutoScaleX2.Location = New Point(10, 300)
        Me.chkAutoScaleX2.Name = "chkAutoScaleX2"
        Me.chkAutoScaleX2.TabIndex = 24
        Me.chkAutoScaleX2.Text = "Auto scale x"
        Me.chkAutoScaleY2.AutoSize = True
        Me.chkAutoScaleY2.Checked = True
        Me.chkAutoScaleY2.Location = New Point(160, 300)
        Me.chkAutoScaleY2.Name = "chkAutoScaleY2"
        Me.chkAutoScaleY2.TabIndex = 25
        Me.chkAutoScaleY2.Text = "Auto scale y"
        Me.Label24.AutoSize = True
        Me.Label24.Location = New Point(10, 326)
        Me.Label24.Name = "Label24"
        Me.Label24.Text = "Y min:"
        Me.txtMinScaleY2.Location = New Point(60, 323)
        Me.txtMinScaleY2.Name = "txtMinScaleY2"
        Me.txtMinScaleY2.Size = New Size(80, 20)
        Me.txtMinScaleY2.TabIndex = 27
        Me.txtMinScaleY2.Text = "-1"
        Me.Label23.AutoSize = True
        Me.Label23.Location = New Point(160, 326)
        Me.Label23.Name = "Label23"
        Me.Label23.Text = "Y max:"
        Me.txtMaxScaleY2.Location = New Point(210, 323)
        Me.txtMaxScaleY2.Name = "txtMaxScaleY2"
        Me.txtMaxScaleY2.Size = New Size(80, 20)
        Me.txtMaxScaleY2.TabIndex = 29
        Me.txtMaxScaleY2.Text = "1"
        Me.chkStartAfterStep2.AutoSize = True
        Me.chkStartAfterStep2.Location = New Point(10, 352)
        Me.chkStartAfterStep2.Name = "chkStartAfterStep2"
        Me.chkStartAfterStep2.TabIndex = 30
        Me.chkStartAfterStep2.Text = "Start after step:"
        Me.txtStartAfterStep2.Location = New Point(160, 350)
        Me.txtStartAfterStep2.Name = "txtStartAfterStep2"
        Me.txtStartAfterStep2.Size = New Size(100, 20)
        Me.txtStartAfterStep2.TabIndex = 31
        Me.txtStartAfterStep2.Text = "0"
        '
        'pnlProbeImage
        '
        Me.pnlProbeImage.Anchor = CType((((AnchorStyles.Top Or AnchorStyles.Bottom) Or AnchorStyles.Left) Or AnchorStyles.Right), AnchorStyles)
        Me.pnlProbeImage.Location = New Point(678, 6)
        Me.pnlProbeImage.Name = "pnlProbeImage"
        Me.pnlProbeImage.Size = New Size(688, 678)
        Me.pnlProbeImage.TabIndex = 2
        '
        'tabViewer
        '
        Me.tabViewer.Controls.Add(Me.pnlPreviewField)
        Me.tabViewer.Controls.Add(Me.pnlPreviewIntensity)
        Me.tabViewer.Controls.Add(Me.Panel3)
        Me.tabViewer.Controls.Add(Me.pnlPreviewIntensityProps)
        Me.tabViewer.Controls.Add(Me.btnOpenImageFolder)
        Me.tabViewer.Controls.Add(Me.btnOpenVideoFolder)
        Me.tabViewer.Controls.Add(Me.btnSaveConfiguration2)
        Me.tabViewer.Location = New Point(4, 22)
        Me.tabViewer.Name = "tabViewer"
        Me.tabViewer.Size = New Size(1376, 714)
        Me.tabViewer.TabIndex = 3
        Me.tabViewer.Text = "Preview"
        '
        'pnlPreviewField
        '
        Me.pnlPreviewField.Location = New Point(6, 6)
        Me.pnlPreviewField.Name = "pnlPreviewField"
        Me.pnlPreviewField.Size = New Size(676, 470)
        Me.pnlPreviewField.TabIndex = 0
        '
        'pnlPreviewIntensity
        '
        Me.pnlPreviewIntensity.Location = New Point(690, 6)
        Me.pnlPreviewIntensity.Name = "pnlPreviewIntensity"
        Me.pnlPreviewIntensity.Size = New Size(676, 470)
        Me.pnlPreviewIntensity.TabIndex = 1
        '
        'Panel3
        '
        Me.Panel3.Controls.Add(Me.Label62)
        Me.Panel3.Controls.Add(Me.numFieldScaling2)
        Me.Panel3.Controls.Add(Me.Label63)
        Me.Panel3.Controls.Add(Me.chkDiplayOverlayInField)
        Me.Panel3.Controls.Add(Me.Label65)
        Me.Panel3.Controls.Add(Me.numBrightnessFieldOverlay)
        Me.Panel3.Controls.Add(Me.chkExportVideoField2)
        Me.Panel3.Controls.Add(Me.lblWarningField)
        Me.Panel3.Controls.Add(Me.btnExportFieldFrame)
        Me.Panel3.Controls.Add(Me.btnViewFieldVideo)
        Me.Panel3.Location = New Point(6, 480)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New Size(676, 126)
        Me.Panel3.TabIndex = 2
        Me.Label62.AutoSize = True
        Me.Label62.Location = New Point(6, 8)
        Me.Label62.Name = "Label62"
        Me.Label62.Text = "Field brightness:"
        Me.numFieldScaling2.DecimalPlaces = 1
        Me.numFieldScaling2.Location = New Point(130, 6)
        Me.numFieldScaling2.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.numFieldScaling2.Minimum = New Decimal(New Integer() {1, 0, 0, 65536})
        Me.numFieldScaling2.Name = "numFieldScaling2"
        Me.numFieldScaling2.Size = New Size(80, 20)
        Me.numFieldScaling2.TabIndex = 1
        Me.numFieldScaling2.Value = New Decimal(New Integer() {30, 0, 0, 0})
        Me.Label63.AutoSize = True
        Me.Label63.Location = New Point(216, 8)
        Me.Label63.Name = "Label63"
        Me.Label63.Text = "(same as on the Settings tab)"
        Me.chkDiplayOverlayInField.AutoSize = True
        Me.chkDiplayOverlayInField.Location = New Point(6, 36)
        Me.chkDiplayOverlayInField.Name = "chkDiplayOverlayInField"
        Me.chkDiplayOverlayInField.TabIndex = 3
        Me.chkDiplayOverlayInField.Text = "Overlay the scene edges"
        Me.Label65.AutoSize = True
        Me.Label65.Location = New Point(200, 37)
        Me.Label65.Name = "Label65"
        Me.Label65.Text = "Overlay brightness:"
        Me.numBrightnessFieldOverlay.DecimalPlaces = 1
        Me.numBrightnessFieldOverlay.Increment = New Decimal(New Integer() {1, 0, 0, 65536})
        Me.numBrightnessFieldOverlay.Location = New Point(320, 35)
        Me.numBrightnessFieldOverlay.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.numBrightnessFieldOverlay.Name = "numBrightnessFieldOverlay"
        Me.numBrightnessFieldOverlay.Size = New Size(70, 20)
        Me.numBrightnessFieldOverlay.TabIndex = 5
        Me.numBrightnessFieldOverlay.Value = New Decimal(New Integer() {1, 0, 0, 0})
        Me.chkExportVideoField2.AutoSize = True
        Me.chkExportVideoField2.Location = New Point(6, 64)
        Me.chkExportVideoField2.Name = "chkExportVideoField2"
        Me.chkExportVideoField2.TabIndex = 6
        Me.chkExportVideoField2.Text = "Export field video"
        Me.lblWarningField.AutoSize = True
        Me.lblWarningField.Location = New Point(200, 65)
        Me.lblWarningField.Name = "lblWarningField"
        Me.lblWarningField.Text = "Field video not exported"
        Me.btnExportFieldFrame.Location = New Point(6, 90)
        Me.btnExportFieldFrame.Name = "btnExportFieldFrame"
        Me.btnExportFieldFrame.Size = New Size(200, 28)
        Me.btnExportFieldFrame.TabIndex = 8
        Me.btnExportFieldFrame.Text = "Export frame as image"
        Me.btnViewFieldVideo.Location = New Point(212, 90)
        Me.btnViewFieldVideo.Name = "btnViewFieldVideo"
        Me.btnViewFieldVideo.Size = New Size(250, 28)
        Me.btnViewFieldVideo.TabIndex = 9
        Me.btnViewFieldVideo.Text = "View field video in media player"
        '
        'pnlPreviewIntensityProps
        '
        Me.pnlPreviewIntensityProps.Controls.Add(Me.Label64)
        Me.pnlPreviewIntensityProps.Controls.Add(Me.numIntensityScaling2)
        Me.pnlPreviewIntensityProps.Controls.Add(Me.chkDiplayOverlayInIntensity)
        Me.pnlPreviewIntensityProps.Controls.Add(Me.Label66)
        Me.pnlPreviewIntensityProps.Controls.Add(Me.numBrightnessIntensityOverlay)
        Me.pnlPreviewIntensityProps.Controls.Add(Me.chkExportVideoIntensity2)
        Me.pnlPreviewIntensityProps.Controls.Add(Me.lblWarningIntensity)
        Me.pnlPreviewIntensityProps.Controls.Add(Me.btnExportIntensityFrame)
        Me.pnlPreviewIntensityProps.Controls.Add(Me.btnViewIntensityVideo)
        Me.pnlPreviewIntensityProps.Location = New Point(690, 480)
        Me.pnlPreviewIntensityProps.Name = "pnlPreviewIntensityProps"
        Me.pnlPreviewIntensityProps.Size = New Size(676, 126)
        Me.pnlPreviewIntensityProps.TabIndex = 3
        Me.Label64.AutoSize = True
        Me.Label64.Location = New Point(6, 8)
        Me.Label64.Name = "Label64"
        Me.Label64.Text = "Intensity brightness:"
        Me.numIntensityScaling2.DecimalPlaces = 1
        Me.numIntensityScaling2.Location = New Point(130, 6)
        Me.numIntensityScaling2.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.numIntensityScaling2.Minimum = New Decimal(New Integer() {1, 0, 0, 65536})
        Me.numIntensityScaling2.Name = "numIntensityScaling2"
        Me.numIntensityScaling2.Size = New Size(80, 20)
        Me.numIntensityScaling2.TabIndex = 1
        Me.numIntensityScaling2.Value = New Decimal(New Integer() {30, 0, 0, 0})
        Me.chkDiplayOverlayInIntensity.AutoSize = True
        Me.chkDiplayOverlayInIntensity.Location = New Point(6, 36)
        Me.chkDiplayOverlayInIntensity.Name = "chkDiplayOverlayInIntensity"
        Me.chkDiplayOverlayInIntensity.TabIndex = 2
        Me.chkDiplayOverlayInIntensity.Text = "Overlay the scene edges"
        Me.Label66.AutoSize = True
        Me.Label66.Location = New Point(200, 37)
        Me.Label66.Name = "Label66"
        Me.Label66.Text = "Overlay brightness:"
        Me.numBrightnessIntensityOverlay.DecimalPlaces = 1
        Me.numBrightnessIntensityOverlay.Increment = New Decimal(New Integer() {1, 0, 0, 65536})
        Me.numBrightnessIntensityOverlay.Location = New Point(320, 35)
        Me.numBrightnessIntensityOverlay.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.numBrightnessIntensityOverlay.Name = "numBrightnessIntensityOverlay"
        Me.numBrightnessIntensityOverlay.Size = New Size(70, 20)
        Me.numBrightnessIntensityOverlay.TabIndex = 4
        Me.numBrightnessIntensityOverlay.Value = New Decimal(New Integer() {1, 0, 0, 0})
        Me.chkExportVideoIntensity2.AutoSize = True
        Me.chkExportVideoIntensity2.Location = New Point(6, 64)
        Me.chkExportVideoIntensity2.Name = "chkExportVideoIntensity2"
        Me.chkExportVideoIntensity2.TabIndex = 5
        Me.chkExportVideoIntensity2.Text = "Export intensity video"
        Me.lblWarningIntensity.AutoSize = True
        Me.lblWarningIntensity.Location = New Point(200, 65)
        Me.lblWarningIntensity.Name = "lblWarningIntensity"
        Me.lblWarningIntensity.Text = "Intensity video not exported"
        Me.btnExportIntensityFrame.Location = New Point(6, 90)
        Me.btnExportIntensityFrame.Name = "btnExportIntensityFrame"
        Me.btnExportIntensityFrame.Size = New Size(200, 28)
        Me.btnExportIntensityFrame.TabIndex = 7
        Me.btnExportIntensityFrame.Text = "Export frame as image"
        Me.btnViewIntensityVideo.Location = New Point(212, 90)
        Me.btnViewIntensityVideo.Name = "btnViewIntensityVideo"
        Me.btnViewIntensityVideo.Size = New Size(250, 28)
        Me.btnViewIntensityVideo.TabIndex = 8
        Me.btnViewIntensityVideo.Text = "View intensity video in media player"
        Me.btnOpenImageFolder.Location = New Point(6, 616)
        Me.btnOpenImageFolder.Name = "btnOpenImageFolder"
        Me.btnOpenImageFolder.Size = New Size(160, 28)
        Me.btnOpenImageFolder.TabIndex = 4
        Me.btnOpenImageFolder.Text = "Open image folder"
        Me.btnOpenVideoFolder.Location = New Point(172, 616)
        Me.btnOpenVideoFolder.Name = "btnOpenVideoFolder"
        Me.btnOpenVideoFolder.Size = New Size(160, 28)
        Me.btnOpenVideoFolder.TabIndex = 5
        Me.btnOpenVideoFolder.Text = "Open video folder"
        Me.btnSaveConfiguration2.Location = New Point(338, 616)
        Me.btnSaveConfiguration2.Name = "btnSaveConfiguration2"
        Me.btnSaveConfiguration2.Size = New Size(200, 28)
        Me.btnSaveConfiguration2.TabIndex = 6
        Me.btnSaveConfiguration2.Text = "Save changes to project"
        '
        'tabOutput
        '
        Me.tabOutput.Controls.Add(Me.Label55)
        Me.tabOutput.Controls.Add(Me.lstAllProjects3)
        Me.tabOutput.Controls.Add(Me.Label56)
        Me.tabOutput.Controls.Add(Me.lstScenes)
        Me.tabOutput.Controls.Add(Me.btnDeleteScene)
        Me.tabOutput.Controls.Add(Me.btnLoadExternal)
        Me.tabOutput.Controls.Add(Me.lstImages)
        Me.tabOutput.Controls.Add(Me.btnDeleteImages)
        Me.tabOutput.Controls.Add(Me.btnCopyToClipboard)
        Me.tabOutput.Controls.Add(Me.btnOpenImageFolder2)
        Me.tabOutput.Controls.Add(Me.lstVideo)
        Me.tabOutput.Controls.Add(Me.btnDeleteVideos)
        Me.tabOutput.Controls.Add(Me.btnRenameVideo)
        Me.tabOutput.Controls.Add(Me.btnViewVIdeoInPlayer2)
        Me.tabOutput.Controls.Add(Me.btnOpenVIdeoFolder2)
        Me.tabOutput.Controls.Add(Me.lblPreview)
        Me.tabOutput.Controls.Add(Me.pnlPreview)
        Me.tabOutput.Controls.Add(Me.btnShareWithEditors)
        Me.tabOutput.Controls.Add(Me.Label57)
        Me.tabOutput.Location = New Point(4, 22)
        Me.tabOutput.Name = "tabOutput"
        Me.tabOutput.Size = New Size(1376, 714)
        Me.tabOutput.TabIndex = 4
        Me.tabOutput.Text = "Manage output"
        Me.Label55.AutoSize = True
        Me.Label55.Location = New Point(6, 6)
        Me.Label55.Name = "Label55"
        Me.Label55.Text = "Projects:"
        '
        'lstAllProjects3
        '
        Me.lstAllProjects3.Columns.AddRange(New ColumnHeader() {Me.colProjectName2, Me.colLastEdited2})
        Me.lstAllProjects3.Anchor = CType(((AnchorStyles.Top Or AnchorStyles.Bottom) Or AnchorStyles.Left), AnchorStyles)
        Me.lstAllProjects3.FullRowSelect = True
        Me.lstAllProjects3.HideSelection = False
        Me.lstAllProjects3.Location = New Point(6, 24)
        Me.lstAllProjects3.MultiSelect = False
        Me.lstAllProjects3.Name = "lstAllProjects3"
        Me.lstAllProjects3.Size = New Size(300, 650)
        Me.lstAllProjects3.TabIndex = 1
        Me.lstAllProjects3.View = View.Details
        Me.colProjectName2.Text = "Project name"
        Me.colProjectName2.Width = 170
        Me.colLastEdited2.Text = "Last edited"
        Me.colLastEdited2.Width = 120
        Me.Label56.AutoSize = True
        Me.Label56.Location = New Point(312, 6)
        Me.Label56.Name = "Label56"
        Me.Label56.Text = "Files of the selected project (select one to preview it):"
        '
        'lstScenes
        '
        Me.lstScenes.Columns.AddRange(New ColumnHeader() {Me.colSceneName, Me.colSceneCreated})
        Me.lstScenes.FullRowSelect = True
        Me.lstScenes.HideSelection = False
        Me.lstScenes.Location = New Point(312, 24)
        Me.lstScenes.MultiSelect = False
        Me.lstScenes.Name = "lstScenes"
        Me.lstScenes.Size = New Size(420, 190)
        Me.lstScenes.TabIndex = 3
        Me.lstScenes.View = View.Details
        Me.colSceneName.Text = "Scene file name"
        Me.colSceneName.Width = 270
        Me.colSceneCreated.Text = "Created on"
        Me.colSceneCreated.Width = 130
        Me.btnDeleteScene.Location = New Point(738, 24)
        Me.btnDeleteScene.Name = "btnDeleteScene"
        Me.btnDeleteScene.Size = New Size(130, 28)
        Me.btnDeleteScene.TabIndex = 4
        Me.btnDeleteScene.Text = "Delete scene"
        Me.btnLoadExternal.Location = New Point(738, 56)
        Me.btnLoadExternal.Name = "btnLoadExternal"
        Me.btnLoadExternal.Size = New Size(130, 28)
        Me.btnLoadExternal.TabIndex = 5
        Me.btnLoadExternal.Text = "Load external..."
        '
        'lstImages
        '
        Me.lstImages.Columns.AddRange(New ColumnHeader() {Me.colImageName, Me.colCreatedOn})
        Me.lstImages.FullRowSelect = True
        Me.lstImages.HideSelection = False
        Me.lstImages.Location = New Point(312, 222)
        Me.lstImages.Name = "lstImages"
        Me.lstImages.Size = New Size(420, 220)
        Me.lstImages.TabIndex = 6
        Me.lstImages.View = View.Details
        Me.colImageName.Text = "Image file name"
        Me.colImageName.Width = 270
        Me.colCreatedOn.Text = "Created on"
        Me.colCreatedOn.Width = 130
        Me.btnDeleteImages.Location = New Point(738, 222)
        Me.btnDeleteImages.Name = "btnDeleteImages"
        Me.btnDeleteImages.Size = New Size(130, 28)
        Me.btnDeleteImages.TabIndex = 7
        Me.btnDeleteImages.Text = "Delete images"
        Me.btnCopyToClipboard.Location = New Point(738, 254)
        Me.btnCopyToClipboard.Name = "btnCopyToClipboard"
        Me.btnCopyToClipboard.Size = New Size(130, 28)
        Me.btnCopyToClipboard.TabIndex = 8
        Me.btnCopyToClipboard.Text = "Copy to clipboard"
        Me.btnOpenImageFolder2.Location = New Point(738, 286)
        Me.btnOpenImageFolder2.Name = "btnOpenImageFolder2"
        Me.btnOpenImageFolder2.Size = New Size(130, 28)
        Me.btnOpenImageFolder2.TabIndex = 9
        Me.btnOpenImageFolder2.Text = "Open image folder"
        '
        'lstVideo
        '
        Me.lstVideo.Columns.AddRange(New ColumnHeader() {Me.colVideoName, Me.colCreatedOn2})
        Me.lstVideo.FullRowSelect = True
        Me.lstVideo.HideSelection = False
        Me.lstVideo.Location = New Point(312, 450)
        Me.lstVideo.Name = "lstVideo"
        Me.lstVideo.Size = New Size(420, 224)
        Me.lstVideo.TabIndex = 10
        Me.lstVideo.View = View.Details
        Me.colVideoName.Text = "Video file name"
        Me.colVideoName.Width = 270
        Me.colCreatedOn2.Text = "Created on"
        Me.colCreatedOn2.Width = 130
        Me.btnDeleteVideos.Location = New Point(738, 450)
        Me.btnDeleteVideos.Name = "btnDeleteVideos"
        Me.btnDeleteVideos.Size = New Size(130, 28)
        Me.btnDeleteVideos.TabIndex = 11
        Me.btnDeleteVideos.Text = "Delete videos"
        Me.btnRenameVideo.Location = New Point(738, 482)
        Me.btnRenameVideo.Name = "btnRenameVideo"
        Me.btnRenameVideo.Size = New Size(130, 28)
        Me.btnRenameVideo.TabIndex = 12
        Me.btnRenameVideo.Text = "Rename video"
        Me.btnViewVIdeoInPlayer2.Location = New Point(738, 514)
        Me.btnViewVIdeoInPlayer2.Name = "btnViewVIdeoInPlayer2"
        Me.btnViewVIdeoInPlayer2.Size = New Size(130, 28)
        Me.btnViewVIdeoInPlayer2.TabIndex = 13
        Me.btnViewVIdeoInPlayer2.Text = "Play video"
        Me.btnOpenVIdeoFolder2.Location = New Point(738, 546)
        Me.btnOpenVIdeoFolder2.Name = "btnOpenVIdeoFolder2"
        Me.btnOpenVIdeoFolder2.Size = New Size(130, 28)
        Me.btnOpenVIdeoFolder2.TabIndex = 14
        Me.btnOpenVIdeoFolder2.Text = "Open video folder"
        Me.lblPreview.AutoSize = True
        Me.lblPreview.Location = New Point(874, 6)
        Me.lblPreview.Name = "lblPreview"
        Me.lblPreview.Text = "Preview:"
        '
        'pnlPreview
        '
        Me.pnlPreview.Anchor = CType((((AnchorStyles.Top Or AnchorStyles.Bottom) Or AnchorStyles.Left) Or AnchorStyles.Right), AnchorStyles)
        Me.pnlPreview.BorderStyle = BorderStyle.FixedSingle
        Me.pnlPreview.Location = New Point(874, 24)
        Me.pnlPreview.Name = "pnlPreview"
        Me.pnlPreview.Size = New Size(490, 600)
        Me.pnlPreview.TabIndex = 16
        Me.btnShareWithEditors.Anchor = CType((AnchorStyles.Bottom Or AnchorStyles.Left), AnchorStyles)
        Me.btnShareWithEditors.Location = New Point(874, 630)
        Me.btnShareWithEditors.Name = "btnShareWithEditors"
        Me.btnShareWithEditors.Size = New Size(250, 28)
        Me.btnShareWithEditors.TabIndex = 17
        Me.btnShareWithEditors.Text = "Share with source/probe editors"
        Me.Label57.AutoSize = True
        Me.Label57.Anchor = CType((AnchorStyles.Bottom Or AnchorStyles.Left), AnchorStyles)
        Me.Label57.Location = New Point(1130, 637)
        Me.Label57.Name = "Label57"
        Me.Label57.Text = "(still images only)"
        '
        'tabColorScheme
        '
        Me.tabColorScheme.Controls.Add(Me.lblSchemeFolder)
        Me.tabColorScheme.Controls.Add(Me.txtSchemeFolder)
        Me.tabColorScheme.Controls.Add(Me.btbChooseFFolder)
        Me.tabColorScheme.Controls.Add(Me.ListView1)
        Me.tabColorScheme.Controls.Add(Me.btnLoadScheme)
        Me.tabColorScheme.Controls.Add(Me.lblColorSchemeEditor)
        Me.tabColorScheme.Controls.Add(Me.lblCurrentCOlorScheme)
        Me.tabColorScheme.Controls.Add(Me.txtCurrentColorScheme)
        Me.tabColorScheme.Controls.Add(Me.pnlScheme)
        Me.tabColorScheme.Controls.Add(Me.btnColor1)
        Me.tabColorScheme.Controls.Add(Me.btnCOlor2)
        Me.tabColorScheme.Controls.Add(Me.btnColor3)
        Me.tabColorScheme.Controls.Add(Me.btnColor4)
        Me.tabColorScheme.Controls.Add(Me.btnColor5)
        Me.tabColorScheme.Controls.Add(Me.btnColor6)
        Me.tabColorScheme.Controls.Add(Me.btnColor7)
        Me.tabColorScheme.Controls.Add(Me.btnColor8)
        Me.tabColorScheme.Controls.Add(Me.btnColor9)
        Me.tabColorScheme.Controls.Add(Me.lblColorPicker)
        Me.tabColorScheme.Controls.Add(Me.Panel2)
        Me.tabColorScheme.Controls.Add(Me.lblType)
        Me.tabColorScheme.Controls.Add(Me.radSchemeTypeField)
        Me.tabColorScheme.Controls.Add(Me.radSchemeTypeIntensity)
        Me.tabColorScheme.Controls.Add(Me.btnSaveCurrentScheme)
        Me.tabColorScheme.Controls.Add(Me.btnSaveAsColorScheme)
        Me.tabColorScheme.Controls.Add(Me.btnRenameColorScheme)
        Me.tabColorScheme.Controls.Add(Me.btnDeleteColorScheme)
        Me.tabColorScheme.Location = New Point(4, 22)
        Me.tabColorScheme.Name = "tabColorScheme"
        Me.tabColorScheme.Size = New Size(1376, 714)
        Me.tabColorScheme.TabIndex = 5
        Me.tabColorScheme.Text = "Colors"
        Me.lblSchemeFolder.AutoSize = True
        Me.lblSchemeFolder.Location = New Point(6, 8)
        Me.lblSchemeFolder.Name = "lblSchemeFolder"
        Me.lblSchemeFolder.Text = "Color scheme folder:"
        Me.txtSchemeFolder.Location = New Point(6, 26)
        Me.txtSchemeFolder.Name = "txtSchemeFolder"
        Me.txtSchemeFolder.Size = New Size(330, 20)
        Me.txtSchemeFolder.TabIndex = 1
        Me.btbChooseFFolder.Location = New Point(342, 24)
        Me.btbChooseFFolder.Name = "btbChooseFFolder"
        Me.btbChooseFFolder.Size = New Size(84, 24)
        Me.btbChooseFFolder.TabIndex = 2
        Me.btbChooseFFolder.Text = "Choose..."
        '
        'ListView1
        '
        Me.ListView1.FullRowSelect = True
        Me.ListView1.HideSelection = False
        Me.ListView1.Location = New Point(6, 54)
        Me.ListView1.MultiSelect = False
        Me.ListView1.Name = "ListView1"
        Me.ListView1.Size = New Size(420, 580)
        Me.ListView1.TabIndex = 3
        Me.ListView1.View = View.Details
        Me.btnLoadScheme.Location = New Point(6, 640)
        Me.btnLoadScheme.Name = "btnLoadScheme"
        Me.btnLoadScheme.Size = New Size(100, 28)
        Me.btnLoadScheme.TabIndex = 4
        Me.btnLoadScheme.Text = "Load"
        Me.lblColorSchemeEditor.AutoSize = True
        Me.lblColorSchemeEditor.Font = New Font("Microsoft Sans Serif", 8.25!, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
        Me.lblColorSchemeEditor.Location = New Point(440, 8)
        Me.lblColorSchemeEditor.Name = "lblColorSchemeEditor"
        Me.lblColorSchemeEditor.Text = "Color scheme editor"
        Me.lblCurrentCOlorScheme.AutoSize = True
        Me.lblCurrentCOlorScheme.Location = New Point(440, 32)
        Me.lblCurrentCOlorScheme.Name = "lblCurrentCOlorScheme"
        Me.lblCurrentCOlorScheme.Text = "Current scheme:"
        Me.txtCurrentColorScheme.Location = New Point(540, 29)
        Me.txtCurrentColorScheme.Name = "txtCurrentColorScheme"
        Me.txtCurrentColorScheme.Size = New Size(330, 20)
        Me.txtCurrentColorScheme.TabIndex = 7
        '
        'pnlScheme
        '
        Me.pnlScheme.Location = New Point(440, 72)
        Me.pnlScheme.Name = "pnlScheme"
        Me.pnlScheme.Size = New Size(60, 514)
        Me.pnlScheme.TabIndex = 8
        Me.btnColor1.Location = New Point(506, 60)
        Me.btnColor1.Name = "btnColor1"
        Me.btnColor1.Size = New Size(110, 24)
        Me.btnColor1.TabIndex = 9
        Me.btnColor1.Text = "Color 1"
        Me.btnCOlor2.Location = New Point(506, 124)
        Me.btnCOlor2.Name = "btnCOlor2"
        Me.btnCOlor2.Size = New Size(110, 24)
        Me.btnCOlor2.TabIndex = 10
        Me.btnCOlor2.Text = "Color 2"
        Me.btnColor3.Location = New Point(506, 188)
        Me.btnColor3.Name = "btnColor3"
        Me.btnColor3.Size = New Size(110, 24)
        Me.btnColor3.TabIndex = 11
        Me.btnColor3.Text = "Color 3"
        Me.btnColor4.Location = New Point(506, 252)
        Me.btnColor4.Name = "btnColor4"
        Me.btnColor4.Size = New Size(110, 24)
        Me.btnColor4.TabIndex = 12
        Me.btnColor4.Text = "Color 4"
        Me.btnColor5.Location = New Point(506, 316)
        Me.btnColor5.Name = "btnColor5"
        Me.btnColor5.Size = New Size(110, 24)
        Me.btnColor5.TabIndex = 13
        Me.btnColor5.Text = "Color 5"
        Me.btnColor6.Location = New Point(506, 381)
        Me.btnColor6.Name = "btnColor6"
        Me.btnColor6.Size = New Size(110, 24)
        Me.btnColor6.TabIndex = 14
        Me.btnColor6.Text = "Color 6"
        Me.btnColor7.Location = New Point(506, 445)
        Me.btnColor7.Name = "btnColor7"
        Me.btnColor7.Size = New Size(110, 24)
        Me.btnColor7.TabIndex = 15
        Me.btnColor7.Text = "Color 7"
        Me.btnColor8.Location = New Point(506, 509)
        Me.btnColor8.Name = "btnColor8"
        Me.btnColor8.Size = New Size(110, 24)
        Me.btnColor8.TabIndex = 16
        Me.btnColor8.Text = "Color 8"
        Me.btnColor9.Location = New Point(506, 573)
        Me.btnColor9.Name = "btnColor9"
        Me.btnColor9.Size = New Size(110, 24)
        Me.btnColor9.TabIndex = 17
        Me.btnColor9.Text = "Color 9"
        Me.lblColorPicker.AutoSize = True
        Me.lblColorPicker.Location = New Point(640, 72)
        Me.lblColorPicker.Name = "lblColorPicker"
        Me.lblColorPicker.Text = "Color Picker (click a Color button to edit it)"
        '
        'Panel2
        '
        Me.Panel2.Location = New Point(640, 92)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New Size(480, 494)
        Me.Panel2.TabIndex = 19
        Me.lblType.AutoSize = True
        Me.lblType.Location = New Point(440, 612)
        Me.lblType.Name = "lblType"
        Me.lblType.Text = "Scheme type:"
        Me.radSchemeTypeField.AutoSize = True
        Me.radSchemeTypeField.Location = New Point(530, 610)
        Me.radSchemeTypeField.Name = "radSchemeTypeField"
        Me.radSchemeTypeField.TabIndex = 21
        Me.radSchemeTypeField.Text = "Field"
        Me.radSchemeTypeIntensity.AutoSize = True
        Me.radSchemeTypeIntensity.Location = New Point(640, 610)
        Me.radSchemeTypeIntensity.Name = "radSchemeTypeIntensity"
        Me.radSchemeTypeIntensity.TabIndex = 22
        Me.radSchemeTypeIntensity.Text = "Intensity"
        Me.btnSaveCurrentScheme.Location = New Point(440, 640)
        Me.btnSaveCurrentScheme.Name = "btnSaveCurrentScheme"
        Me.btnSaveCurrentScheme.Size = New Size(90, 28)
        Me.btnSaveCurrentScheme.TabIndex = 23
        Me.btnSaveCurrentScheme.Text = "Save"
        Me.btnSaveAsColorScheme.Location = New Point(536, 640)
        Me.btnSaveAsColorScheme.Name = "btnSaveAsColorScheme"
        Me.btnSaveAsColorScheme.Size = New Size(90, 28)
        Me.btnSaveAsColorScheme.TabIndex = 24
        Me.btnSaveAsColorScheme.Text = "Save as"
        Me.btnRenameColorScheme.Location = New Point(632, 640)
        Me.btnRenameColorScheme.Name = "btnRenameColorScheme"
        Me.btnRenameColorScheme.Size = New Size(90, 28)
        Me.btnRenameColorScheme.TabIndex = 25
        Me.btnRenameColorScheme.Text = "Rename"
        Me.btnDeleteColorScheme.Location = New Point(728, 640)
        Me.btnDeleteColorScheme.Name = "btnDeleteColorScheme"
        Me.btnDeleteColorScheme.Size = New Size(90, 28)
        Me.btnDeleteColorScheme.TabIndex = 26
        Me.btnDeleteColorScheme.Text = "Delete"
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.grpNavigateTabs)
        Me.Panel1.Controls.Add(Me.grpSimulationControlButtons)
        Me.Panel1.Controls.Add(Me.grpShareImage)
        Me.Panel1.Dock = DockStyle.Bottom
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New Size(1384, 72)
        Me.Panel1.TabIndex = 1
        '
        'grpNavigateTabs
        '
        Me.grpNavigateTabs.Controls.Add(Me.btnGotoConfiguration)
        Me.grpNavigateTabs.Controls.Add(Me.btnGotoSources)
        Me.grpNavigateTabs.Controls.Add(Me.btnGotoProbes)
        Me.grpNavigateTabs.Controls.Add(Me.btnGotoPreview)
        Me.grpNavigateTabs.Location = New Point(6, 4)
        Me.grpNavigateTabs.Name = "grpNavigateTabs"
        Me.grpNavigateTabs.Size = New Size(440, 62)
        Me.grpNavigateTabs.TabIndex = 0
        Me.grpNavigateTabs.Text = "Quick navigate"
        Me.btnGotoConfiguration.Location = New Point(10, 22)
        Me.btnGotoConfiguration.Name = "btnGotoConfiguration"
        Me.btnGotoConfiguration.Size = New Size(100, 30)
        Me.btnGotoConfiguration.TabIndex = 0
        Me.btnGotoConfiguration.Text = "Settings"
        Me.btnGotoSources.Location = New Point(116, 22)
        Me.btnGotoSources.Name = "btnGotoSources"
        Me.btnGotoSources.Size = New Size(100, 30)
        Me.btnGotoSources.TabIndex = 1
        Me.btnGotoSources.Text = "Sources"
        Me.btnGotoProbes.Location = New Point(222, 22)
        Me.btnGotoProbes.Name = "btnGotoProbes"
        Me.btnGotoProbes.Size = New Size(100, 30)
        Me.btnGotoProbes.TabIndex = 2
        Me.btnGotoProbes.Text = "Probes"
        Me.btnGotoPreview.Location = New Point(328, 22)
        Me.btnGotoPreview.Name = "btnGotoPreview"
        Me.btnGotoPreview.Size = New Size(100, 30)
        Me.btnGotoPreview.TabIndex = 3
        Me.btnGotoPreview.Text = "Preview"
        '
        'grpSimulationControlButtons
        '
        Me.grpSimulationControlButtons.Controls.Add(Me.btnStartSimulation)
        Me.grpSimulationControlButtons.Controls.Add(Me.btnPauzeResume)
        Me.grpSimulationControlButtons.Location = New Point(452, 4)
        Me.grpSimulationControlButtons.Name = "grpSimulationControlButtons"
        Me.grpSimulationControlButtons.Size = New Size(340, 62)
        Me.grpSimulationControlButtons.TabIndex = 1
        Me.grpSimulationControlButtons.Text = "Simulation control"
        Me.btnStartSimulation.Location = New Point(10, 20)
        Me.btnStartSimulation.Name = "btnStartSimulation"
        Me.btnStartSimulation.Size = New Size(155, 34)
        Me.btnStartSimulation.TabIndex = 0
        Me.btnStartSimulation.Text = "Start Simulation"
        Me.btnPauzeResume.Location = New Point(173, 20)
        Me.btnPauzeResume.Name = "btnPauzeResume"
        Me.btnPauzeResume.Size = New Size(155, 34)
        Me.btnPauzeResume.TabIndex = 1
        Me.btnPauzeResume.Text = "Pause simulation"
        '
        'grpShareImage
        '
        Me.grpShareImage.Controls.Add(Me.btnShareSceneImage)
        Me.grpShareImage.Controls.Add(Me.btnShareFieldImage)
        Me.grpShareImage.Controls.Add(Me.btnShareIntensityImage)
        Me.grpShareImage.Location = New Point(798, 4)
        Me.grpShareImage.Name = "grpShareImage"
        Me.grpShareImage.Size = New Size(490, 62)
        Me.grpShareImage.TabIndex = 2
        Me.grpShareImage.Text = "Share with source/probe"
        Me.btnShareSceneImage.Location = New Point(10, 22)
        Me.btnShareSceneImage.Name = "btnShareSceneImage"
        Me.btnShareSceneImage.Size = New Size(150, 30)
        Me.btnShareSceneImage.TabIndex = 0
        Me.btnShareSceneImage.Text = "Scene image"
        Me.btnShareFieldImage.Location = New Point(166, 22)
        Me.btnShareFieldImage.Name = "btnShareFieldImage"
        Me.btnShareFieldImage.Size = New Size(150, 30)
        Me.btnShareFieldImage.TabIndex = 1
        Me.btnShareFieldImage.Text = "Field image"
        Me.btnShareIntensityImage.Location = New Point(322, 22)
        Me.btnShareIntensityImage.Name = "btnShareIntensityImage"
        Me.btnShareIntensityImage.Size = New Size(150, 30)
        Me.btnShareIntensityImage.TabIndex = 2
        Me.btnShareIntensityImage.Text = "Intensity image"
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New ToolStripItem() {Me.ToolStripStatusLabel1})
        Me.StatusStrip1.Location = New Point(0, 839)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New Size(1384, 22)
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New ToolStripItem() {Me.itemFile, Me.InfoToolStripMenuItem})
        Me.MenuStrip1.Location = New Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New Size(1384, 24)
        Me.itemFile.DropDownItems.AddRange(New ToolStripItem() {Me.NewToolStripMenuItem, Me.OpenToolStripMenuItem, Me.SaveToolStripMenuItem, Me.ChooseProjectRootToolStripMenuItem, Me.SetCValueToolStripMenuItem, Me.ExitToolStripMenuItem})
        Me.itemFile.Name = "itemFile"
        Me.itemFile.Text = "File"
        Me.NewToolStripMenuItem.Name = "NewToolStripMenuItem"
        Me.NewToolStripMenuItem.Text = "New"
        Me.OpenToolStripMenuItem.Name = "OpenToolStripMenuItem"
        Me.OpenToolStripMenuItem.Text = "Open"
        Me.SaveToolStripMenuItem.Name = "SaveToolStripMenuItem"
        Me.SaveToolStripMenuItem.Text = "Save"
        Me.ChooseProjectRootToolStripMenuItem.Name = "ChooseProjectRootToolStripMenuItem"
        Me.ChooseProjectRootToolStripMenuItem.Text = "Choose project root"
        Me.SetCValueToolStripMenuItem.Name = "SetCValueToolStripMenuItem"
        Me.SetCValueToolStripMenuItem.Text = "Set c-value"
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Text = "Exit"
        Me.InfoToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {Me.HelpToolStripMenuItem, Me.AboutToolStripMenuItem})
        Me.InfoToolStripMenuItem.Name = "InfoToolStripMenuItem"
        Me.InfoToolStripMenuItem.Text = "Info"
        Me.HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        Me.HelpToolStripMenuItem.Text = "Help"
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Text = "About"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = AutoScaleMode.Dpi
        Me.ClientSize = New Size(1384, 861)
        Me.Controls.Add(Me.tabMainFunctions)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "Form1"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Text = "2D wave simulation"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.grpShareImage.ResumeLayout(False)
        Me.grpSimulationControlButtons.ResumeLayout(False)
        Me.grpNavigateTabs.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        Me.pnlScheme.ResumeLayout(False)
        Me.tabColorScheme.ResumeLayout(False)
        Me.tabColorScheme.PerformLayout()
        Me.pnlPreview.ResumeLayout(False)
        Me.tabOutput.ResumeLayout(False)
        Me.tabOutput.PerformLayout()
        CType(Me.numBrightnessIntensityOverlay, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numIntensityScaling2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlPreviewIntensityProps.ResumeLayout(False)
        Me.pnlPreviewIntensityProps.PerformLayout()
        CType(Me.numBrightnessFieldOverlay, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numFieldScaling2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel3.ResumeLayout(False)
        Me.Panel3.PerformLayout()
        Me.pnlPreviewIntensity.ResumeLayout(False)
        Me.pnlPreviewField.ResumeLayout(False)
        Me.tabViewer.ResumeLayout(False)
        Me.pnlProbeImage.ResumeLayout(False)
        CType(Me.numRunningWindow2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numBPosY2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numBPosX2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numAPosY2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numAPosX2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpProbe2.ResumeLayout(False)
        Me.grpProbe2.PerformLayout()
        CType(Me.numRunningWindow, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numBPosY, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numBPosX, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numAPosY, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numAPosX, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpProbe1.ResumeLayout(False)
        Me.grpProbe1.PerformLayout()
        Me.tabProbeList.ResumeLayout(False)
        Me.pnlSourceImage.ResumeLayout(False)
        Me.grpPlaceSource.ResumeLayout(False)
        CType(Me.numRandomizePosition, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numRandomizeOffWidth, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumRandomizePhase, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numRandomizeFrequency, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numSpacingSizeY, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numSpacingSizeX, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numArraySizeY, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numArraySizeX, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpComposite.ResumeLayout(False)
        Me.grpComposite.PerformLayout()
        CType(Me.numOffStateCycles, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numPulseWidthCycles, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numPhase, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numAmplitude, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numFrequency, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpSingleSource.ResumeLayout(False)
        Me.grpSingleSource.PerformLayout()
        CType(Me.numSourcePositionY, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numSourcePositionX, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlPosition.ResumeLayout(False)
        Me.pnlPosition.PerformLayout()
        Me.grpSourceDetails.ResumeLayout(False)
        Me.grpSourceDetails.PerformLayout()
        CType(Me.picPreviewSource, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.tabSourceList.ResumeLayout(False)
        CType(Me.numQuality, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numOffsetIntensity, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numIntensityScaling, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numOffsetField, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numFieldScaling, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numTimeDecayFactor, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numClipStepsTo, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numVisualizeEvery, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numSimulationSteps, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpSimulationSettings.ResumeLayout(False)
        Me.grpSimulationSettings.PerformLayout()
        CType(Me.numScaleImageSource, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picImagePreview, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numRefractiveIndex, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpSceneProperties.ResumeLayout(False)
        Me.grpSceneProperties.PerformLayout()
        Me.grpProjects.ResumeLayout(False)
        Me.grpProjects.PerformLayout()
        Me.tabConfiguration.ResumeLayout(False)
        Me.tabMainFunctions.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents tabMainFunctions As TabControl
    Friend WithEvents tabColorScheme As TabPage
    Friend WithEvents txtCurrentColorScheme As TextBox
    Friend WithEvents lblCurrentCOlorScheme As Label
    Friend WithEvents lblColorSchemeEditor As Label
    Friend WithEvents btnColor5 As Button
    Friend WithEvents btnColor4 As Button
    Friend WithEvents btnColor3 As Button
    Friend WithEvents btnCOlor2 As Button
    Friend WithEvents btnColor1 As Button
    Friend WithEvents lblColorPicker As Label
    Friend WithEvents Panel2 As Panel
    Friend WithEvents pnlScheme As Panel
    Friend WithEvents btnSaveAsColorScheme As Button
    Friend WithEvents btnSaveCurrentScheme As Button
    Friend WithEvents tabConfiguration As TabPage
    Friend WithEvents tabProbeList As TabPage
    Friend WithEvents tabOutput As TabPage
    Friend WithEvents tabViewer As TabPage
    Friend WithEvents ListView1 As ListView
    Friend WithEvents MenuStrip1 As MenuStrip
    Friend WithEvents itemFile As ToolStripMenuItem
    Friend WithEvents NewToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents OpenToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SaveToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ExitToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents lblSchemeFolder As Label
    Friend WithEvents btnLoadScheme As Button
    Friend WithEvents lblType As Label
    Friend WithEvents radSchemeTypeIntensity As RadioButton
    Friend WithEvents radSchemeTypeField As RadioButton
    Friend WithEvents btbChooseFFolder As Button
    Friend WithEvents txtSchemeFolder As TextBox
    Friend WithEvents btnColor7 As Button
    Friend WithEvents btnColor6 As Button
    Friend WithEvents lblProjectName As Label
    Friend WithEvents txtProjectName As TextBox
    Friend WithEvents txtRootFolder As TextBox
    Friend WithEvents lblRootFolder As Label
    Friend WithEvents btnBrowseRoot As Button
    Friend WithEvents btnSaveAs As Button
    Friend WithEvents grpSceneProperties As GroupBox
    Friend WithEvents txtDampingEdgeSize As TextBox
    Friend WithEvents chkUseImageSources As CheckBox
    Friend WithEvents chkDampingEdge As CheckBox
    Friend WithEvents btnLoadSceneImage As Button
    Friend WithEvents lblImageNameAndSize As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents lblPix As Label
    Friend WithEvents lblX As Label
    Friend WithEvents txtYsize As TextBox
    Friend WithEvents txtXSize As TextBox
End Class
