<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Frame
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        DropZone = New PictureBox()
        DropLabel = New OrganizicaLib.ShadowLabel()
        OutputFormatList = New OrganizicaLib.OzListBox()
        AspectRatioList = New OrganizicaLib.OzListBox()
        CustomWidthBox = New NumericUpDown()
        CustomHeightBox = New NumericUpDown()
        CustomWidthLabel = New Label()
        CustomHeightLabel = New Label()
        val_Quality = New OrganizicaLib.Slider()
        ConvertButton = New Button()
        SaveAsButton = New Button()
        InfoLabel = New Label()
        FormatLabel = New Label()
        AspectLabel = New Label()
        FitFillLabel = New Label()
        val_Hue = New OrganizicaLib.Slider()
        chk_Grayscale = New CheckBox()
        GroupOutput = New GroupBox()
        val_BitDepth = New OrganizicaLib.Slider()
        GroupCrop = New GroupBox()
        CropOrientation = New OrganizicaLib.OrientationGrid()
        chk_Fill = New RadioButton()
        chk_Fit = New RadioButton()
        GroupAdjust = New GroupBox()
        val_Saturation = New OrganizicaLib.Slider()
        cmd_About = New PictureBox()
        CType(DropZone, ComponentModel.ISupportInitialize).BeginInit()
        CType(CustomWidthBox, ComponentModel.ISupportInitialize).BeginInit()
        CType(CustomHeightBox, ComponentModel.ISupportInitialize).BeginInit()
        GroupOutput.SuspendLayout()
        GroupCrop.SuspendLayout()
        GroupAdjust.SuspendLayout()
        CType(cmd_About, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' DropZone
        ' 
        DropZone.AllowDrop = True
        DropZone.BackColor = Color.FromArgb(CByte(240), CByte(240), CByte(240))
        DropZone.BorderStyle = BorderStyle.Fixed3D
        DropZone.Location = New Point(10, 10)
        DropZone.Name = "DropZone"
        DropZone.Size = New Size(500, 500)
        DropZone.SizeMode = PictureBoxSizeMode.Zoom
        DropZone.TabIndex = 0
        DropZone.TabStop = False
        ' 
        ' DropLabel
        ' 
        DropLabel.AutoSize = True
        DropLabel.BackColor = Color.Transparent
        DropLabel.Font = New Font("Segoe UI", 14F, FontStyle.Bold Or FontStyle.Italic)
        DropLabel.Location = New Point(186, 237)
        DropLabel.Name = "DropLabel"
        DropLabel.ShadowColor = Color.Teal
        DropLabel.ShadowOffset = 1
        DropLabel.Size = New Size(187, 25)
        DropLabel.TabIndex = 0
        DropLabel.Text = "Drop an image here"
        DropLabel.TextAlign = ContentAlignment.TopLeft
        ' 
        ' OutputFormatList
        ' 
        OutputFormatList.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left
        OutputFormatList.BackColor = Color.White
        OutputFormatList.DrawMode = DrawMode.OwnerDrawFixed
        OutputFormatList.Font = New Font("Segoe UI", 9F)
        OutputFormatList.ForeColor = Color.Black
        OutputFormatList.IntegralHeight = False
        OutputFormatList.Location = New Point(12, 40)
        OutputFormatList.Name = "OutputFormatList"
        OutputFormatList.Size = New Size(150, 73)
        OutputFormatList.TabIndex = 1
        ' 
        ' AspectRatioList
        ' 
        AspectRatioList.BackColor = Color.White
        AspectRatioList.DrawMode = DrawMode.OwnerDrawFixed
        AspectRatioList.Font = New Font("Segoe UI", 9F)
        AspectRatioList.ForeColor = Color.Black
        AspectRatioList.IntegralHeight = False
        AspectRatioList.Location = New Point(12, 43)
        AspectRatioList.Name = "AspectRatioList"
        AspectRatioList.Size = New Size(160, 167)
        AspectRatioList.TabIndex = 1
        ' 
        ' CustomWidthBox
        ' 
        CustomWidthBox.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        CustomWidthBox.BackColor = Color.White
        CustomWidthBox.Font = New Font("Segoe UI", 9F)
        CustomWidthBox.ForeColor = Color.Black
        CustomWidthBox.Location = New Point(182, 145)
        CustomWidthBox.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        CustomWidthBox.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        CustomWidthBox.Name = "CustomWidthBox"
        CustomWidthBox.Size = New Size(80, 23)
        CustomWidthBox.TabIndex = 6
        CustomWidthBox.Value = New Decimal(New Integer() {800, 0, 0, 0})
        CustomWidthBox.Visible = False
        ' 
        ' CustomHeightBox
        ' 
        CustomHeightBox.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        CustomHeightBox.BackColor = Color.White
        CustomHeightBox.Font = New Font("Segoe UI", 9F)
        CustomHeightBox.ForeColor = Color.Black
        CustomHeightBox.Location = New Point(182, 187)
        CustomHeightBox.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        CustomHeightBox.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        CustomHeightBox.Name = "CustomHeightBox"
        CustomHeightBox.Size = New Size(80, 23)
        CustomHeightBox.TabIndex = 8
        CustomHeightBox.Value = New Decimal(New Integer() {500, 0, 0, 0})
        CustomHeightBox.Visible = False
        ' 
        ' CustomWidthLabel
        ' 
        CustomWidthLabel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        CustomWidthLabel.AutoSize = True
        CustomWidthLabel.ForeColor = Color.White
        CustomWidthLabel.Location = New Point(178, 124)
        CustomWidthLabel.Name = "CustomWidthLabel"
        CustomWidthLabel.Size = New Size(44, 15)
        CustomWidthLabel.TabIndex = 5
        CustomWidthLabel.Text = "Width:"
        CustomWidthLabel.Visible = False
        ' 
        ' CustomHeightLabel
        ' 
        CustomHeightLabel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        CustomHeightLabel.AutoSize = True
        CustomHeightLabel.ForeColor = Color.White
        CustomHeightLabel.Location = New Point(178, 171)
        CustomHeightLabel.Name = "CustomHeightLabel"
        CustomHeightLabel.Size = New Size(48, 15)
        CustomHeightLabel.TabIndex = 7
        CustomHeightLabel.Text = "Height:"
        CustomHeightLabel.Visible = False
        ' 
        ' val_Quality
        ' 
        val_Quality.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        val_Quality.BackColor = Color.Transparent
        val_Quality.ForeColor = Color.White
        val_Quality.Location = New Point(168, 30)
        val_Quality.Maximum = 100
        val_Quality.Minimum = 10
        val_Quality.Name = "val_Quality"
        val_Quality.ShowTickLabels = False
        val_Quality.ShowTicks = False
        val_Quality.Size = New Size(167, 32)
        val_Quality.SmallChange = 5
        val_Quality.TabIndex = 2
        val_Quality.TickFrequency = 10
        val_Quality.Value = 85
        val_Quality.ValueDisplay = "85"
        val_Quality.ValueName = "Detail Preservation:"
        ' 
        ' ConvertButton
        ' 
        ConvertButton.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        ConvertButton.Enabled = False
        ConvertButton.Location = New Point(916, 443)
        ConvertButton.Name = "ConvertButton"
        ConvertButton.Size = New Size(90, 32)
        ConvertButton.TabIndex = 3
        ConvertButton.Text = "Convert"
        ConvertButton.UseVisualStyleBackColor = True
        ' 
        ' SaveAsButton
        ' 
        SaveAsButton.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        SaveAsButton.Enabled = False
        SaveAsButton.Location = New Point(916, 477)
        SaveAsButton.Name = "SaveAsButton"
        SaveAsButton.Size = New Size(90, 32)
        SaveAsButton.TabIndex = 2
        SaveAsButton.Text = "Convert As..."
        SaveAsButton.UseVisualStyleBackColor = True
        ' 
        ' InfoLabel
        ' 
        InfoLabel.BackColor = Color.Transparent
        InfoLabel.Font = New Font("Segoe UI Semibold", 12F, FontStyle.Bold Or FontStyle.Italic, GraphicsUnit.Point, CByte(0))
        InfoLabel.ForeColor = Color.White
        InfoLabel.Location = New Point(886, 353)
        InfoLabel.Name = "InfoLabel"
        InfoLabel.Size = New Size(120, 87)
        InfoLabel.TabIndex = 5
        InfoLabel.TextAlign = ContentAlignment.TopRight
        ' 
        ' FormatLabel
        ' 
        FormatLabel.AutoSize = True
        FormatLabel.ForeColor = Color.White
        FormatLabel.Location = New Point(12, 22)
        FormatLabel.Name = "FormatLabel"
        FormatLabel.Size = New Size(50, 15)
        FormatLabel.TabIndex = 0
        FormatLabel.Text = "Format:"
        ' 
        ' AspectLabel
        ' 
        AspectLabel.AutoSize = True
        AspectLabel.ForeColor = Color.White
        AspectLabel.Location = New Point(12, 25)
        AspectLabel.Name = "AspectLabel"
        AspectLabel.Size = New Size(77, 15)
        AspectLabel.TabIndex = 0
        AspectLabel.Text = "Aspect ratio:"
        ' 
        ' FitFillLabel
        ' 
        FitFillLabel.AutoSize = True
        FitFillLabel.ForeColor = Color.White
        FitFillLabel.Location = New Point(175, 24)
        FitFillLabel.Name = "FitFillLabel"
        FitFillLabel.Size = New Size(42, 15)
        FitFillLabel.TabIndex = 2
        FitFillLabel.Text = "Mode:"
        ' 
        ' val_Hue
        ' 
        val_Hue.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        val_Hue.BackColor = Color.Transparent
        val_Hue.ForeColor = Color.White
        val_Hue.Location = New Point(12, 22)
        val_Hue.Maximum = 180
        val_Hue.Minimum = -180
        val_Hue.Name = "val_Hue"
        val_Hue.ShowTickLabels = False
        val_Hue.ShowTicks = False
        val_Hue.Size = New Size(322, 32)
        val_Hue.SmallChange = 5
        val_Hue.TabIndex = 0
        val_Hue.TickFrequency = 30
        val_Hue.ValueName = "Hue:"
        ' 
        ' chk_Grayscale
        ' 
        chk_Grayscale.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        chk_Grayscale.AutoSize = True
        chk_Grayscale.ForeColor = Color.White
        chk_Grayscale.Location = New Point(21, 105)
        chk_Grayscale.Name = "chk_Grayscale"
        chk_Grayscale.Size = New Size(79, 19)
        chk_Grayscale.TabIndex = 3
        chk_Grayscale.Text = "Grayscale"
        ' 
        ' GroupOutput
        ' 
        GroupOutput.BackColor = Color.FromArgb(CByte(50), CByte(50), CByte(50))
        GroupOutput.Controls.Add(FormatLabel)
        GroupOutput.Controls.Add(OutputFormatList)
        GroupOutput.Controls.Add(val_BitDepth)
        GroupOutput.Controls.Add(val_Quality)
        GroupOutput.Font = New Font("Segoe UI", 9F, FontStyle.Bold)
        GroupOutput.ForeColor = Color.White
        GroupOutput.Location = New Point(525, 382)
        GroupOutput.Name = "GroupOutput"
        GroupOutput.Size = New Size(346, 128)
        GroupOutput.TabIndex = 2
        GroupOutput.TabStop = False
        GroupOutput.Text = "Output"
        ' 
        ' val_BitDepth
        ' 
        val_BitDepth.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        val_BitDepth.BackColor = Color.Transparent
        val_BitDepth.ForeColor = Color.White
        val_BitDepth.Location = New Point(168, 73)
        val_BitDepth.Maximum = 4
        val_BitDepth.Minimum = 1
        val_BitDepth.Name = "val_BitDepth"
        val_BitDepth.ShowTicks = False
        val_BitDepth.Size = New Size(167, 40)
        val_BitDepth.TabIndex = 3
        val_BitDepth.Value = 4
        val_BitDepth.ValueDisplay = "4"
        val_BitDepth.ValueName = "Bit Depth:"
        ' 
        ' GroupCrop
        ' 
        GroupCrop.BackColor = Color.FromArgb(CByte(50), CByte(50), CByte(50))
        GroupCrop.Controls.Add(CropOrientation)
        GroupCrop.Controls.Add(chk_Fill)
        GroupCrop.Controls.Add(chk_Fit)
        GroupCrop.Controls.Add(AspectLabel)
        GroupCrop.Controls.Add(AspectRatioList)
        GroupCrop.Controls.Add(FitFillLabel)
        GroupCrop.Controls.Add(CustomWidthLabel)
        GroupCrop.Controls.Add(CustomWidthBox)
        GroupCrop.Controls.Add(CustomHeightLabel)
        GroupCrop.Controls.Add(CustomHeightBox)
        GroupCrop.Font = New Font("Segoe UI", 9F, FontStyle.Bold)
        GroupCrop.ForeColor = Color.White
        GroupCrop.Location = New Point(525, 4)
        GroupCrop.Name = "GroupCrop"
        GroupCrop.Size = New Size(346, 228)
        GroupCrop.TabIndex = 0
        GroupCrop.TabStop = False
        GroupCrop.Text = "Crop / Resize"
        ' 
        ' CropOrientation
        ' 
        CropOrientation.BackColor = Color.Transparent
        CropOrientation.ForeColor = Color.WhiteSmoke
        CropOrientation.Location = New Point(283, 43)
        CropOrientation.MaximumSize = New Size(52, 52)
        CropOrientation.MinimumSize = New Size(52, 52)
        CropOrientation.Name = "CropOrientation"
        CropOrientation.Size = New Size(52, 52)
        CropOrientation.TabIndex = 9
        ' 
        ' chk_Fill
        ' 
        chk_Fill.AutoSize = True
        chk_Fill.Checked = True
        chk_Fill.Location = New Point(178, 64)
        chk_Fill.Name = "chk_Fill"
        chk_Fill.Size = New Size(84, 19)
        chk_Fill.TabIndex = 4
        chk_Fill.TabStop = True
        chk_Fill.Text = "Fill to brim"
        chk_Fill.UseVisualStyleBackColor = True
        ' 
        ' chk_Fit
        ' 
        chk_Fit.AutoSize = True
        chk_Fit.Location = New Point(178, 44)
        chk_Fit.Name = "chk_Fit"
        chk_Fit.Size = New Size(77, 19)
        chk_Fit.TabIndex = 3
        chk_Fit.Text = "Fit within"
        chk_Fit.UseVisualStyleBackColor = True
        ' 
        ' GroupAdjust
        ' 
        GroupAdjust.BackColor = Color.FromArgb(CByte(50), CByte(50), CByte(50))
        GroupAdjust.Controls.Add(val_Saturation)
        GroupAdjust.Controls.Add(val_Hue)
        GroupAdjust.Controls.Add(chk_Grayscale)
        GroupAdjust.Font = New Font("Segoe UI", 9F, FontStyle.Bold)
        GroupAdjust.ForeColor = Color.White
        GroupAdjust.Location = New Point(525, 238)
        GroupAdjust.Name = "GroupAdjust"
        GroupAdjust.Size = New Size(346, 138)
        GroupAdjust.TabIndex = 1
        GroupAdjust.TabStop = False
        GroupAdjust.Text = "Adjustments"
        ' 
        ' val_Saturation
        ' 
        val_Saturation.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        val_Saturation.BackColor = Color.Transparent
        val_Saturation.ForeColor = Color.White
        val_Saturation.Location = New Point(12, 60)
        val_Saturation.Maximum = 180
        val_Saturation.Minimum = -180
        val_Saturation.Name = "val_Saturation"
        val_Saturation.ShowTickLabels = False
        val_Saturation.ShowTicks = False
        val_Saturation.Size = New Size(322, 39)
        val_Saturation.SmallChange = 5
        val_Saturation.TabIndex = 1
        val_Saturation.TickFrequency = 30
        val_Saturation.ValueName = "Saturation:"
        ' 
        ' cmd_About
        ' 
        cmd_About.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        cmd_About.BackColor = Color.Transparent
        cmd_About.BackgroundImageLayout = ImageLayout.Stretch
        cmd_About.Location = New Point(886, 18)
        cmd_About.Name = "cmd_About"
        cmd_About.Size = New Size(120, 120)
        cmd_About.SizeMode = PictureBoxSizeMode.Zoom
        cmd_About.TabIndex = 0
        cmd_About.TabStop = False
        ' 
        ' Frame
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        BackgroundImageLayout = ImageLayout.Stretch
        ClientSize = New Size(1017, 522)
        Controls.Add(InfoLabel)
        Controls.Add(DropLabel)
        Controls.Add(cmd_About)
        Controls.Add(SaveAsButton)
        Controls.Add(ConvertButton)
        Controls.Add(GroupAdjust)
        Controls.Add(GroupCrop)
        Controls.Add(GroupOutput)
        Controls.Add(DropZone)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        Name = "Frame"
        Padding = New Padding(10)
        StartPosition = FormStartPosition.CenterScreen
        Text = "Aspecta"
        CType(DropZone, ComponentModel.ISupportInitialize).EndInit()
        CType(CustomWidthBox, ComponentModel.ISupportInitialize).EndInit()
        CType(CustomHeightBox, ComponentModel.ISupportInitialize).EndInit()
        GroupOutput.ResumeLayout(False)
        GroupOutput.PerformLayout()
        GroupCrop.ResumeLayout(False)
        GroupCrop.PerformLayout()
        GroupAdjust.ResumeLayout(False)
        GroupAdjust.PerformLayout()
        CType(cmd_About, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub
    Friend WithEvents DropZone As PictureBox
    Friend DropLabel As OrganizicaLib.ShadowLabel
    Friend WithEvents OutputFormatList As OrganizicaLib.OzListBox
    Friend WithEvents AspectRatioList As OrganizicaLib.OzListBox
    Friend WithEvents CustomWidthBox As NumericUpDown
    Friend WithEvents CustomHeightBox As NumericUpDown
    Friend CustomWidthLabel As Label
    Friend CustomHeightLabel As Label
    Friend WithEvents val_Quality As OrganizicaLib.Slider
    Friend WithEvents ConvertButton As Button
    Friend WithEvents SaveAsButton As Button
    Friend InfoLabel As Label
    Friend FormatLabel As Label
    Friend AspectLabel As Label
    Friend FitFillLabel As Label
    Friend WithEvents val_Hue As OrganizicaLib.Slider
    Friend WithEvents chk_Grayscale As CheckBox
    Friend GroupOutput As GroupBox
    Friend GroupCrop As GroupBox
    Friend GroupAdjust As GroupBox
    Friend WithEvents cmd_About As PictureBox
    Friend WithEvents chk_Fit As RadioButton
    Friend WithEvents chk_Fill As RadioButton
    Friend WithEvents CropOrientation As OrganizicaLib.OrientationGrid
    Friend WithEvents val_Saturation As OrganizicaLib.Slider

    Friend WithEvents val_BitDepth As OrganizicaLib.Slider
End Class
