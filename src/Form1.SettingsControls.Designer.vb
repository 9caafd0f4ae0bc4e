Partial Class Form1
    Inherits System.Windows.Forms.Form

    Friend WithEvents radUserDefinedScene As System.Windows.Forms.RadioButton

    Friend WithEvents picImagePreview As System.Windows.Forms.PictureBox
    Friend WithEvents radUseSceneImage As System.Windows.Forms.RadioButton
    Friend WithEvents tabSourceList As System.Windows.Forms.TabPage
    Friend WithEvents btnSaveConfiguration As System.Windows.Forms.Button
    Friend WithEvents grpSimulationSettings As System.Windows.Forms.GroupBox
    Friend WithEvents numVisualizeEvery As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents lblVisualizeEvery As System.Windows.Forms.Label
    Friend WithEvents lblSimulationSteps As System.Windows.Forms.Label
    Friend WithEvents chkPreviewVideoIntensity As System.Windows.Forms.CheckBox
    Friend WithEvents chkExportVideoIntensity As System.Windows.Forms.CheckBox
    Friend WithEvents chkPreviewVideoField As System.Windows.Forms.CheckBox
    Friend WithEvents chkExportVideoField As System.Windows.Forms.CheckBox
    Friend WithEvents lblPreviewVideo As System.Windows.Forms.Label
    Friend WithEvents lblExportVideo As System.Windows.Forms.Label
    Friend WithEvents pnlPreviewIntensity As System.Windows.Forms.Panel
    Friend WithEvents pnlPreviewField As System.Windows.Forms.Panel


    Friend WithEvents cmbFieldColorScheme As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cmbIntensityColorScheme As System.Windows.Forms.ComboBox
    Friend WithEvents btnStartSimulation As System.Windows.Forms.Button
    Friend WithEvents numFieldScaling As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents numIntensityScaling As System.Windows.Forms.NumericUpDown
    Friend WithEvents numScaleIntensityValues As System.Windows.Forms.Label
    Friend WithEvents btnEditObjectSourceList As System.Windows.Forms.Button
    Friend WithEvents chkUseObjectSources As System.Windows.Forms.CheckBox
    Friend WithEvents lblScaleImgSourceIntensity As System.Windows.Forms.Label
    Friend WithEvents numScaleImageSource As System.Windows.Forms.NumericUpDown
    Friend WithEvents numOffsetIntensity As System.Windows.Forms.NumericUpDown
    Friend WithEvents numOffsetField As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents lblOffsetField As System.Windows.Forms.Label
    Friend WithEvents btnViewIntensityVideo As System.Windows.Forms.Button
    Friend WithEvents btnViewFieldVideo As System.Windows.Forms.Button
    Friend WithEvents lblVideoQuality As System.Windows.Forms.Label
    Friend WithEvents numQuality As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkUseGPU As Windows.Forms.CheckBox
    Friend WithEvents Label7 As Windows.Forms.Label
    Friend WithEvents StatusStrip1 As Windows.Forms.StatusStrip
    Friend WithEvents ToolStripStatusLabel1 As Windows.Forms.ToolStripStatusLabel
    Friend WithEvents btnPauzeResume As Windows.Forms.Button
    Friend WithEvents pnlSourceImage As Windows.Forms.Panel
    Friend WithEvents pnlProbeImage As Windows.Forms.Panel
    Friend WithEvents grpProbe1 As Windows.Forms.GroupBox
    Friend WithEvents radFullScale As Windows.Forms.RadioButton
    Friend WithEvents radRunningScale As Windows.Forms.RadioButton
    Friend WithEvents chkAutoScaleY As Windows.Forms.CheckBox
    Friend WithEvents chkAutoScaleX As Windows.Forms.CheckBox
    Friend WithEvents numBPosY As Windows.Forms.NumericUpDown
    Friend WithEvents numAPosY As Windows.Forms.NumericUpDown
    Friend WithEvents numBPosX As Windows.Forms.NumericUpDown

End Class
