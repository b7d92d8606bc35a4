<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ExportForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ExportForm))
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.ViewLinkInfo = New System.Windows.Forms.Button()
        Me.ButtonCheckAll = New System.Windows.Forms.Button()
        Me.ButtonCheckNone = New System.Windows.Forms.Button()
        Me.LinksCheckedListBox = New System.Windows.Forms.CheckedListBox()
        Me.CurrentModelCheckBox = New System.Windows.Forms.CheckBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.LinkSubfolderTextBox = New System.Windows.Forms.TextBox()
        Me.CreateLinksSubfolderCheckBox = New System.Windows.Forms.CheckBox()
        Me.RemoveCADLinksCheckBox = New System.Windows.Forms.CheckBox()
        Me.SaveBrowseButton = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.SaveLocationComboBox = New System.Windows.Forms.ComboBox()
        Me.ExportNWCCheckBox = New System.Windows.Forms.CheckBox()
        Me.ExportRVTCheckBox = New System.Windows.Forms.CheckBox()
        Me.ScopeGroupBox = New System.Windows.Forms.GroupBox()
        Me.ViewNamesCheckedListBox = New System.Windows.Forms.CheckedListBox()
        Me.AutoSplitLevelsCheckBox = New System.Windows.Forms.CheckBox()
        Me.SelectedViewsRadioButton = New System.Windows.Forms.RadioButton()
        Me.IncludeNWCLinksCheckBox = New System.Windows.Forms.CheckBox()
        Me.WholeProjectRadioButton = New System.Windows.Forms.RadioButton()
        Me.ExportButton = New System.Windows.Forms.Button()
        Me.ProgressLabel = New System.Windows.Forms.Label()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.CancelButton = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.ButtonViewCheckNone = New System.Windows.Forms.Button()
        Me.ButtonViewCheckAll = New System.Windows.Forms.Button()
        Me.RadioButtonSharedCoordinates = New System.Windows.Forms.RadioButton()
        Me.RadioButtonInternalCoordinates = New System.Windows.Forms.RadioButton()
        Me.LinkLabelGetNWC = New System.Windows.Forms.LinkLabel()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.ScopeGroupBox.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.ViewLinkInfo)
        Me.GroupBox1.Controls.Add(Me.ButtonCheckAll)
        Me.GroupBox1.Controls.Add(Me.ButtonCheckNone)
        Me.GroupBox1.Controls.Add(Me.LinksCheckedListBox)
        Me.GroupBox1.Controls.Add(Me.CurrentModelCheckBox)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(776, 245)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Models to Export"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(169, 38)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(397, 13)
        Me.Label4.TabIndex = 15
        Me.Label4.Text = "Note: The latest design models will be exported, not previously ""published"" mode" & _
    "ls."
        '
        'ViewLinkInfo
        '
        Me.ViewLinkInfo.Location = New System.Drawing.Point(228, 29)
        Me.ViewLinkInfo.Name = "ViewLinkInfo"
        Me.ViewLinkInfo.Size = New System.Drawing.Size(186, 23)
        Me.ViewLinkInfo.TabIndex = 12
        Me.ViewLinkInfo.Text = "View link information"
        Me.ViewLinkInfo.UseVisualStyleBackColor = True
        Me.ViewLinkInfo.Visible = False
        '
        'ButtonCheckAll
        '
        Me.ButtonCheckAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonCheckAll.BackgroundImage = My.Resources.Resources.CheckAll32
        Me.ButtonCheckAll.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ButtonCheckAll.Location = New System.Drawing.Point(700, 23)
        Me.ButtonCheckAll.Name = "ButtonCheckAll"
        Me.ButtonCheckAll.Size = New System.Drawing.Size(26, 26)
        Me.ButtonCheckAll.TabIndex = 11
        Me.ToolTip1.SetToolTip(Me.ButtonCheckAll, "Check All")
        Me.ButtonCheckAll.UseVisualStyleBackColor = True
        '
        'ButtonCheckNone
        '
        Me.ButtonCheckNone.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonCheckNone.BackgroundImage = My.Resources.Resources.CheckNone32
        Me.ButtonCheckNone.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ButtonCheckNone.Location = New System.Drawing.Point(732, 23)
        Me.ButtonCheckNone.Name = "ButtonCheckNone"
        Me.ButtonCheckNone.Size = New System.Drawing.Size(26, 26)
        Me.ButtonCheckNone.TabIndex = 10
        Me.ToolTip1.SetToolTip(Me.ButtonCheckNone, "Uncheck All")
        Me.ButtonCheckNone.UseVisualStyleBackColor = True
        '
        'LinksCheckedListBox
        '
        Me.LinksCheckedListBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LinksCheckedListBox.CheckOnClick = True
        Me.LinksCheckedListBox.FormattingEnabled = True
        Me.LinksCheckedListBox.HorizontalScrollbar = True
        Me.LinksCheckedListBox.Location = New System.Drawing.Point(17, 55)
        Me.LinksCheckedListBox.Name = "LinksCheckedListBox"
        Me.LinksCheckedListBox.Size = New System.Drawing.Size(741, 169)
        Me.LinksCheckedListBox.Sorted = True
        Me.LinksCheckedListBox.TabIndex = 1
        '
        'CurrentModelCheckBox
        '
        Me.CurrentModelCheckBox.AutoSize = True
        Me.CurrentModelCheckBox.Checked = True
        Me.CurrentModelCheckBox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CurrentModelCheckBox.Location = New System.Drawing.Point(17, 19)
        Me.CurrentModelCheckBox.Name = "CurrentModelCheckBox"
        Me.CurrentModelCheckBox.Size = New System.Drawing.Size(92, 17)
        Me.CurrentModelCheckBox.TabIndex = 0
        Me.CurrentModelCheckBox.Text = "Current Model"
        Me.CurrentModelCheckBox.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(14, 39)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(35, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Links:"
        '
        'GroupBox2
        '
        Me.GroupBox2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox2.Controls.Add(Me.RadioButtonSharedCoordinates)
        Me.GroupBox2.Controls.Add(Me.RadioButtonInternalCoordinates)
        Me.GroupBox2.Controls.Add(Me.LinkSubfolderTextBox)
        Me.GroupBox2.Controls.Add(Me.CreateLinksSubfolderCheckBox)
        Me.GroupBox2.Controls.Add(Me.RemoveCADLinksCheckBox)
        Me.GroupBox2.Controls.Add(Me.SaveBrowseButton)
        Me.GroupBox2.Controls.Add(Me.Label2)
        Me.GroupBox2.Controls.Add(Me.SaveLocationComboBox)
        Me.GroupBox2.Controls.Add(Me.ExportNWCCheckBox)
        Me.GroupBox2.Controls.Add(Me.ExportRVTCheckBox)
        Me.GroupBox2.Controls.Add(Me.ScopeGroupBox)
        Me.GroupBox2.Location = New System.Drawing.Point(12, 263)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(776, 279)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Export Options"
        '
        'LinkSubfolderTextBox
        '
        Me.LinkSubfolderTextBox.Enabled = False
        Me.LinkSubfolderTextBox.Location = New System.Drawing.Point(570, 17)
        Me.LinkSubfolderTextBox.Name = "LinkSubfolderTextBox"
        Me.LinkSubfolderTextBox.Size = New System.Drawing.Size(100, 20)
        Me.LinkSubfolderTextBox.TabIndex = 11
        Me.LinkSubfolderTextBox.Text = "Linked Files"
        '
        'CreateLinksSubfolderCheckBox
        '
        Me.CreateLinksSubfolderCheckBox.AutoSize = True
        Me.CreateLinksSubfolderCheckBox.Location = New System.Drawing.Point(413, 19)
        Me.CreateLinksSubfolderCheckBox.Name = "CreateLinksSubfolderCheckBox"
        Me.CreateLinksSubfolderCheckBox.Size = New System.Drawing.Size(139, 17)
        Me.CreateLinksSubfolderCheckBox.TabIndex = 10
        Me.CreateLinksSubfolderCheckBox.Text = "Put all links in subfolder:"
        Me.CreateLinksSubfolderCheckBox.UseVisualStyleBackColor = True
        '
        'RemoveCADLinksCheckBox
        '
        Me.RemoveCADLinksCheckBox.AutoSize = True
        Me.RemoveCADLinksCheckBox.Location = New System.Drawing.Point(182, 19)
        Me.RemoveCADLinksCheckBox.Name = "RemoveCADLinksCheckBox"
        Me.RemoveCADLinksCheckBox.Size = New System.Drawing.Size(194, 17)
        Me.RemoveCADLinksCheckBox.TabIndex = 8
        Me.RemoveCADLinksCheckBox.Text = "Remove All CAD Links from Exports"
        Me.RemoveCADLinksCheckBox.UseVisualStyleBackColor = True
        '
        'SaveBrowseButton
        '
        Me.SaveBrowseButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SaveBrowseButton.Location = New System.Drawing.Point(724, 240)
        Me.SaveBrowseButton.Name = "SaveBrowseButton"
        Me.SaveBrowseButton.Size = New System.Drawing.Size(34, 23)
        Me.SaveBrowseButton.TabIndex = 6
        Me.SaveBrowseButton.Text = "..."
        Me.SaveBrowseButton.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(14, 245)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(79, 13)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "Save Location:"
        '
        'SaveLocationComboBox
        '
        Me.SaveLocationComboBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SaveLocationComboBox.FormattingEnabled = True
        Me.SaveLocationComboBox.Location = New System.Drawing.Point(114, 242)
        Me.SaveLocationComboBox.Name = "SaveLocationComboBox"
        Me.SaveLocationComboBox.Size = New System.Drawing.Size(604, 21)
        Me.SaveLocationComboBox.TabIndex = 4
        '
        'ExportNWCCheckBox
        '
        Me.ExportNWCCheckBox.AutoSize = True
        Me.ExportNWCCheckBox.Location = New System.Drawing.Point(17, 41)
        Me.ExportNWCCheckBox.Name = "ExportNWCCheckBox"
        Me.ExportNWCCheckBox.Size = New System.Drawing.Size(113, 17)
        Me.ExportNWCCheckBox.TabIndex = 2
        Me.ExportNWCCheckBox.Text = ".nwc (Navisworks)"
        Me.ToolTip1.SetToolTip(Me.ExportNWCCheckBox, "Create a Navisworks export of this model")
        Me.ExportNWCCheckBox.UseVisualStyleBackColor = True
        '
        'ExportRVTCheckBox
        '
        Me.ExportRVTCheckBox.AutoSize = True
        Me.ExportRVTCheckBox.Checked = True
        Me.ExportRVTCheckBox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.ExportRVTCheckBox.Location = New System.Drawing.Point(17, 19)
        Me.ExportRVTCheckBox.Name = "ExportRVTCheckBox"
        Me.ExportRVTCheckBox.Size = New System.Drawing.Size(97, 17)
        Me.ExportRVTCheckBox.TabIndex = 1
        Me.ExportRVTCheckBox.Text = ".rvt (Detached)"
        Me.ToolTip1.SetToolTip(Me.ExportRVTCheckBox, "Create a detached copy of your server or BIM30 model")
        Me.ExportRVTCheckBox.UseVisualStyleBackColor = True
        '
        'ScopeGroupBox
        '
        Me.ScopeGroupBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ScopeGroupBox.Controls.Add(Me.ButtonViewCheckNone)
        Me.ScopeGroupBox.Controls.Add(Me.ButtonViewCheckAll)
        Me.ScopeGroupBox.Controls.Add(Me.ViewNamesCheckedListBox)
        Me.ScopeGroupBox.Controls.Add(Me.AutoSplitLevelsCheckBox)
        Me.ScopeGroupBox.Controls.Add(Me.SelectedViewsRadioButton)
        Me.ScopeGroupBox.Controls.Add(Me.IncludeNWCLinksCheckBox)
        Me.ScopeGroupBox.Controls.Add(Me.WholeProjectRadioButton)
        Me.ScopeGroupBox.Enabled = False
        Me.ScopeGroupBox.Location = New System.Drawing.Point(45, 64)
        Me.ScopeGroupBox.Name = "ScopeGroupBox"
        Me.ScopeGroupBox.Size = New System.Drawing.Size(713, 170)
        Me.ScopeGroupBox.TabIndex = 0
        Me.ScopeGroupBox.TabStop = False
        Me.ScopeGroupBox.Text = "Scope"
        '
        'ViewNamesCheckedListBox
        '
        Me.ViewNamesCheckedListBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ViewNamesCheckedListBox.CheckOnClick = True
        Me.ViewNamesCheckedListBox.Enabled = False
        Me.ViewNamesCheckedListBox.FormattingEnabled = True
        Me.ViewNamesCheckedListBox.Location = New System.Drawing.Point(153, 42)
        Me.ViewNamesCheckedListBox.Name = "ViewNamesCheckedListBox"
        Me.ViewNamesCheckedListBox.Size = New System.Drawing.Size(540, 94)
        Me.ViewNamesCheckedListBox.Sorted = True
        Me.ViewNamesCheckedListBox.TabIndex = 3
        '
        'AutoSplitLevelsCheckBox
        '
        Me.AutoSplitLevelsCheckBox.AutoSize = True
        Me.AutoSplitLevelsCheckBox.Checked = True
        Me.AutoSplitLevelsCheckBox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.AutoSplitLevelsCheckBox.Location = New System.Drawing.Point(153, 19)
        Me.AutoSplitLevelsCheckBox.Name = "AutoSplitLevelsCheckBox"
        Me.AutoSplitLevelsCheckBox.Size = New System.Drawing.Size(129, 17)
        Me.AutoSplitLevelsCheckBox.TabIndex = 2
        Me.AutoSplitLevelsCheckBox.Text = "Divide File into Levels"
        Me.AutoSplitLevelsCheckBox.UseVisualStyleBackColor = True
        '
        'SelectedViewsRadioButton
        '
        Me.SelectedViewsRadioButton.AutoSize = True
        Me.SelectedViewsRadioButton.Location = New System.Drawing.Point(15, 42)
        Me.SelectedViewsRadioButton.Name = "SelectedViewsRadioButton"
        Me.SelectedViewsRadioButton.Size = New System.Drawing.Size(132, 17)
        Me.SelectedViewsRadioButton.TabIndex = 1
        Me.SelectedViewsRadioButton.Text = "Selected View Names:"
        Me.SelectedViewsRadioButton.UseVisualStyleBackColor = True
        '
        'IncludeNWCLinksCheckBox
        '
        Me.IncludeNWCLinksCheckBox.AutoSize = True
        Me.IncludeNWCLinksCheckBox.Location = New System.Drawing.Point(15, 142)
        Me.IncludeNWCLinksCheckBox.Name = "IncludeNWCLinksCheckBox"
        Me.IncludeNWCLinksCheckBox.Size = New System.Drawing.Size(143, 17)
        Me.IncludeNWCLinksCheckBox.TabIndex = 3
        Me.IncludeNWCLinksCheckBox.Text = "Convert linked Revit files"
        Me.ToolTip1.SetToolTip(Me.IncludeNWCLinksCheckBox, "Export linked elements along with model elements in the .nwc file")
        Me.IncludeNWCLinksCheckBox.UseVisualStyleBackColor = True
        '
        'WholeProjectRadioButton
        '
        Me.WholeProjectRadioButton.AutoSize = True
        Me.WholeProjectRadioButton.Checked = True
        Me.WholeProjectRadioButton.Location = New System.Drawing.Point(15, 19)
        Me.WholeProjectRadioButton.Name = "WholeProjectRadioButton"
        Me.WholeProjectRadioButton.Size = New System.Drawing.Size(92, 17)
        Me.WholeProjectRadioButton.TabIndex = 0
        Me.WholeProjectRadioButton.TabStop = True
        Me.WholeProjectRadioButton.Text = "Whole Project"
        Me.WholeProjectRadioButton.UseVisualStyleBackColor = True
        '
        'ExportButton
        '
        Me.ExportButton.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ExportButton.Location = New System.Drawing.Point(240, 548)
        Me.ExportButton.Name = "ExportButton"
        Me.ExportButton.Size = New System.Drawing.Size(279, 23)
        Me.ExportButton.TabIndex = 2
        Me.ExportButton.Text = "Export"
        Me.ExportButton.UseVisualStyleBackColor = True
        '
        'ProgressLabel
        '
        Me.ProgressLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ProgressLabel.AutoSize = True
        Me.ProgressLabel.BackColor = System.Drawing.Color.Transparent
        Me.ProgressLabel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ProgressLabel.Location = New System.Drawing.Point(12, 561)
        Me.ProgressLabel.Name = "ProgressLabel"
        Me.ProgressLabel.Size = New System.Drawing.Size(69, 13)
        Me.ProgressLabel.TabIndex = 4
        Me.ProgressLabel.Text = "Status: Idle..."
        Me.ProgressLabel.Visible = False
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ProgressBar1.Location = New System.Drawing.Point(12, 577)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(695, 15)
        Me.ProgressBar1.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.ProgressBar1.TabIndex = 5
        Me.ProgressBar1.Visible = False
        '
        'CancelButton
        '
        Me.CancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CancelButton.Location = New System.Drawing.Point(713, 572)
        Me.CancelButton.Name = "CancelButton"
        Me.CancelButton.Size = New System.Drawing.Size(75, 23)
        Me.CancelButton.TabIndex = 6
        Me.CancelButton.Text = "Cancel"
        Me.CancelButton.UseVisualStyleBackColor = True
        Me.CancelButton.Visible = False
        '
        'ButtonViewCheckNone
        '
        Me.ButtonViewCheckNone.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonViewCheckNone.BackgroundImage = My.Resources.Resources.CheckNone32
        Me.ButtonViewCheckNone.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ButtonViewCheckNone.Location = New System.Drawing.Point(667, 13)
        Me.ButtonViewCheckNone.Name = "ButtonViewCheckNone"
        Me.ButtonViewCheckNone.Size = New System.Drawing.Size(26, 26)
        Me.ButtonViewCheckNone.TabIndex = 15
        Me.ToolTip1.SetToolTip(Me.ButtonViewCheckNone, "Uncheck All")
        Me.ButtonViewCheckNone.UseVisualStyleBackColor = True
        '
        'ButtonViewCheckAll
        '
        Me.ButtonViewCheckAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonViewCheckAll.BackgroundImage = My.Resources.Resources.CheckAll32
        Me.ButtonViewCheckAll.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ButtonViewCheckAll.Location = New System.Drawing.Point(635, 13)
        Me.ButtonViewCheckAll.Name = "ButtonViewCheckAll"
        Me.ButtonViewCheckAll.Size = New System.Drawing.Size(26, 26)
        Me.ButtonViewCheckAll.TabIndex = 14
        Me.ToolTip1.SetToolTip(Me.ButtonViewCheckAll, "Check All")
        Me.ButtonViewCheckAll.UseVisualStyleBackColor = True
        '
        'RadioButtonSharedCoordinates
        '
        Me.RadioButtonSharedCoordinates.AutoSize = True
        Me.RadioButtonSharedCoordinates.Checked = True
        Me.RadioButtonSharedCoordinates.Enabled = False
        Me.RadioButtonSharedCoordinates.Location = New System.Drawing.Point(182, 42)
        Me.RadioButtonSharedCoordinates.Name = "RadioButtonSharedCoordinates"
        Me.RadioButtonSharedCoordinates.Size = New System.Drawing.Size(118, 17)
        Me.RadioButtonSharedCoordinates.TabIndex = 12
        Me.RadioButtonSharedCoordinates.TabStop = True
        Me.RadioButtonSharedCoordinates.Text = "Shared Coordinates"
        Me.RadioButtonSharedCoordinates.UseVisualStyleBackColor = True
        '
        'RadioButtonInternalCoordinates
        '
        Me.RadioButtonInternalCoordinates.AutoSize = True
        Me.RadioButtonInternalCoordinates.Enabled = False
        Me.RadioButtonInternalCoordinates.Location = New System.Drawing.Point(358, 42)
        Me.RadioButtonInternalCoordinates.Name = "RadioButtonInternalCoordinates"
        Me.RadioButtonInternalCoordinates.Size = New System.Drawing.Size(119, 17)
        Me.RadioButtonInternalCoordinates.TabIndex = 13
        Me.RadioButtonInternalCoordinates.Text = "Internal Coordinates"
        Me.RadioButtonInternalCoordinates.UseVisualStyleBackColor = True
        '
        'LinkLabelGetNWC
        '
        Me.LinkLabelGetNWC.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LinkLabelGetNWC.AutoSize = True
        Me.LinkLabelGetNWC.Location = New System.Drawing.Point(12, 545)
        Me.LinkLabelGetNWC.Name = "LinkLabelGetNWC"
        Me.LinkLabelGetNWC.Size = New System.Drawing.Size(162, 13)
        Me.LinkLabelGetNWC.TabIndex = 8
        Me.LinkLabelGetNWC.TabStop = True
        Me.LinkLabelGetNWC.Text = "Get Autodesk NWC Export Utility"
        Me.LinkLabelGetNWC.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ToolTip1.SetToolTip(Me.LinkLabelGetNWC, "https://www.autodesk.com/products/navisworks/3d-viewers")
        '
        'ExportForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(800, 599)
        Me.Controls.Add(Me.LinkLabelGetNWC)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.CancelButton)
        Me.Controls.Add(Me.ExportButton)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.ProgressLabel)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(816, 638)
        Me.Name = "ExportForm"
        Me.Text = "RVT/NWC Export"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ScopeGroupBox.ResumeLayout(False)
        Me.ScopeGroupBox.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents LinksCheckedListBox As System.Windows.Forms.CheckedListBox
    Friend WithEvents CurrentModelCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents SaveBrowseButton As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents SaveLocationComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents ExportNWCCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents ExportRVTCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents ScopeGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents ViewNamesCheckedListBox As System.Windows.Forms.CheckedListBox
    Friend WithEvents AutoSplitLevelsCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents SelectedViewsRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents IncludeNWCLinksCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents WholeProjectRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents ExportButton As System.Windows.Forms.Button
    Friend WithEvents ProgressLabel As System.Windows.Forms.Label
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents CancelButton As System.Windows.Forms.Button
    Friend WithEvents ButtonCheckAll As System.Windows.Forms.Button
    Friend WithEvents ButtonCheckNone As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents RemoveCADLinksCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents LinkSubfolderTextBox As System.Windows.Forms.TextBox
    Friend WithEvents CreateLinksSubfolderCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents ViewLinkInfo As System.Windows.Forms.Button
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents ButtonViewCheckNone As System.Windows.Forms.Button
    Friend WithEvents ButtonViewCheckAll As System.Windows.Forms.Button
    Friend WithEvents RadioButtonSharedCoordinates As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonInternalCoordinates As System.Windows.Forms.RadioButton
    Friend WithEvents LinkLabelGetNWC As System.Windows.Forms.LinkLabel
End Class
