<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class dlgPrintToFile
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
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel
        Me.OK_Button = New System.Windows.Forms.Button
        Me.Cancel_Button = New System.Windows.Forms.Button
        Me.lblDPI = New System.Windows.Forms.Label
        Me.nudDPI = New System.Windows.Forms.NumericUpDown
        Me.lblFileName = New System.Windows.Forms.Label
        Me.tbxFileName = New System.Windows.Forms.TextBox
        Me.lblDigits = New System.Windows.Forms.Label
        Me.nudDigits = New System.Windows.Forms.NumericUpDown
        Me.lblStart = New System.Windows.Forms.Label
        Me.nudCountStart = New System.Windows.Forms.NumericUpDown
        Me.lblType = New System.Windows.Forms.Label
        Me.cmbFileType = New System.Windows.Forms.ComboBox
        Me.pnlJPEG = New System.Windows.Forms.Panel
        Me.nudJQuality = New System.Windows.Forms.NumericUpDown
        Me.lblQuality = New System.Windows.Forms.Label
        Me.pnlTiFF = New System.Windows.Forms.Panel
        Me.cmbTiffCompression = New System.Windows.Forms.ComboBox
        Me.lblCompression = New System.Windows.Forms.Label
        Me.btnSelectF = New System.Windows.Forms.Button
        Me.dlgFolderBr = New System.Windows.Forms.FolderBrowserDialog
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.nudDPI, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudDigits, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudCountStart, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlJPEG.SuspendLayout()
        CType(Me.nudJQuality, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlTiFF.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(78, 239)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OK_Button.Location = New System.Drawing.Point(3, 3)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(67, 23)
        Me.OK_Button.TabIndex = 0
        Me.OK_Button.Text = "OK"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(76, 3)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(67, 23)
        Me.Cancel_Button.TabIndex = 1
        Me.Cancel_Button.Text = "Cancel"
        '
        'lblDPI
        '
        Me.lblDPI.AutoSize = True
        Me.lblDPI.Location = New System.Drawing.Point(14, 4)
        Me.lblDPI.Name = "lblDPI"
        Me.lblDPI.Size = New System.Drawing.Size(61, 13)
        Me.lblDPI.TabIndex = 1
        Me.lblDPI.Text = "Select DPI "
        '
        'nudDPI
        '
        Me.nudDPI.Location = New System.Drawing.Point(105, 2)
        Me.nudDPI.Name = "nudDPI"
        Me.nudDPI.Size = New System.Drawing.Size(120, 20)
        Me.nudDPI.TabIndex = 2
        Me.nudDPI.Value = New Decimal(New Integer() {50, 0, 0, 0})
        '
        'lblFileName
        '
        Me.lblFileName.AutoSize = True
        Me.lblFileName.Location = New System.Drawing.Point(14, 31)
        Me.lblFileName.Name = "lblFileName"
        Me.lblFileName.Size = New System.Drawing.Size(54, 13)
        Me.lblFileName.TabIndex = 3
        Me.lblFileName.Text = "File Name"
        '
        'tbxFileName
        '
        Me.tbxFileName.Location = New System.Drawing.Point(105, 28)
        Me.tbxFileName.Name = "tbxFileName"
        Me.tbxFileName.Size = New System.Drawing.Size(120, 20)
        Me.tbxFileName.TabIndex = 4
        '
        'lblDigits
        '
        Me.lblDigits.AutoSize = True
        Me.lblDigits.Location = New System.Drawing.Point(14, 57)
        Me.lblDigits.Name = "lblDigits"
        Me.lblDigits.Size = New System.Drawing.Size(85, 13)
        Me.lblDigits.TabIndex = 5
        Me.lblDigits.Text = "Number of Digits"
        '
        'nudDigits
        '
        Me.nudDigits.Location = New System.Drawing.Point(105, 55)
        Me.nudDigits.Maximum = New Decimal(New Integer() {5, 0, 0, 0})
        Me.nudDigits.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudDigits.Name = "nudDigits"
        Me.nudDigits.Size = New System.Drawing.Size(120, 20)
        Me.nudDigits.TabIndex = 6
        Me.nudDigits.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'lblStart
        '
        Me.lblStart.AutoSize = True
        Me.lblStart.Location = New System.Drawing.Point(14, 84)
        Me.lblStart.Name = "lblStart"
        Me.lblStart.Size = New System.Drawing.Size(81, 13)
        Me.lblStart.TabIndex = 7
        Me.lblStart.Text = "Counter Start at"
        '
        'nudCountStart
        '
        Me.nudCountStart.Location = New System.Drawing.Point(105, 82)
        Me.nudCountStart.Name = "nudCountStart"
        Me.nudCountStart.Size = New System.Drawing.Size(120, 20)
        Me.nudCountStart.TabIndex = 8
        '
        'lblType
        '
        Me.lblType.AutoSize = True
        Me.lblType.Location = New System.Drawing.Point(14, 111)
        Me.lblType.Name = "lblType"
        Me.lblType.Size = New System.Drawing.Size(64, 13)
        Me.lblType.TabIndex = 9
        Me.lblType.Text = "Select Type"
        '
        'cmbFileType
        '
        Me.cmbFileType.FormattingEnabled = True
        Me.cmbFileType.Items.AddRange(New Object() {"Jpeg", "Tiff", "Gif", "Png", "Bmp"})
        Me.cmbFileType.Location = New System.Drawing.Point(105, 108)
        Me.cmbFileType.Name = "cmbFileType"
        Me.cmbFileType.Size = New System.Drawing.Size(120, 21)
        Me.cmbFileType.TabIndex = 10
        '
        'pnlJPEG
        '
        Me.pnlJPEG.Controls.Add(Me.nudJQuality)
        Me.pnlJPEG.Controls.Add(Me.lblQuality)
        Me.pnlJPEG.Location = New System.Drawing.Point(17, 140)
        Me.pnlJPEG.Name = "pnlJPEG"
        Me.pnlJPEG.Size = New System.Drawing.Size(208, 31)
        Me.pnlJPEG.TabIndex = 11
        '
        'nudJQuality
        '
        Me.nudJQuality.Location = New System.Drawing.Point(88, 3)
        Me.nudJQuality.Name = "nudJQuality"
        Me.nudJQuality.Size = New System.Drawing.Size(120, 20)
        Me.nudJQuality.TabIndex = 1
        '
        'lblQuality
        '
        Me.lblQuality.AutoSize = True
        Me.lblQuality.Location = New System.Drawing.Point(-3, 5)
        Me.lblQuality.Name = "lblQuality"
        Me.lblQuality.Size = New System.Drawing.Size(65, 13)
        Me.lblQuality.TabIndex = 0
        Me.lblQuality.Text = "Jpeg Quality"
        '
        'pnlTiFF
        '
        Me.pnlTiFF.Controls.Add(Me.cmbTiffCompression)
        Me.pnlTiFF.Controls.Add(Me.lblCompression)
        Me.pnlTiFF.Location = New System.Drawing.Point(17, 177)
        Me.pnlTiFF.Name = "pnlTiFF"
        Me.pnlTiFF.Size = New System.Drawing.Size(208, 28)
        Me.pnlTiFF.TabIndex = 12
        '
        'cmbTiffCompression
        '
        Me.cmbTiffCompression.FormattingEnabled = True
        Me.cmbTiffCompression.Items.AddRange(New Object() {"None", "RLE", "LZW"})
        Me.cmbTiffCompression.Location = New System.Drawing.Point(88, 3)
        Me.cmbTiffCompression.Name = "cmbTiffCompression"
        Me.cmbTiffCompression.Size = New System.Drawing.Size(120, 21)
        Me.cmbTiffCompression.TabIndex = 1
        '
        'lblCompression
        '
        Me.lblCompression.AutoSize = True
        Me.lblCompression.Location = New System.Drawing.Point(-3, 6)
        Me.lblCompression.Name = "lblCompression"
        Me.lblCompression.Size = New System.Drawing.Size(85, 13)
        Me.lblCompression.TabIndex = 0
        Me.lblCompression.Text = "Tiff Compression"
        '
        'btnSelectF
        '
        Me.btnSelectF.Location = New System.Drawing.Point(17, 211)
        Me.btnSelectF.Name = "btnSelectF"
        Me.btnSelectF.Size = New System.Drawing.Size(208, 23)
        Me.btnSelectF.TabIndex = 13
        Me.btnSelectF.Text = "Save to Folder (select)"
        Me.btnSelectF.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.nudCountStart)
        Me.Panel1.Controls.Add(Me.lblDPI)
        Me.Panel1.Controls.Add(Me.nudDPI)
        Me.Panel1.Controls.Add(Me.lblFileName)
        Me.Panel1.Controls.Add(Me.cmbFileType)
        Me.Panel1.Controls.Add(Me.tbxFileName)
        Me.Panel1.Controls.Add(Me.lblType)
        Me.Panel1.Controls.Add(Me.lblDigits)
        Me.Panel1.Controls.Add(Me.nudDigits)
        Me.Panel1.Controls.Add(Me.lblStart)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(234, 134)
        Me.Panel1.TabIndex = 14
        '
        'dlgPrintToFile
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.ClientSize = New System.Drawing.Size(234, 280)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.btnSelectF)
        Me.Controls.Add(Me.pnlTiFF)
        Me.Controls.Add(Me.pnlJPEG)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "dlgPrintToFile"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "PrintToFile"
        Me.TableLayoutPanel1.ResumeLayout(False)
        CType(Me.nudDPI, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudDigits, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudCountStart, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlJPEG.ResumeLayout(False)
        Me.pnlJPEG.PerformLayout()
        CType(Me.nudJQuality, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlTiFF.ResumeLayout(False)
        Me.pnlTiFF.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents lblDPI As System.Windows.Forms.Label
    Friend WithEvents nudDPI As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblFileName As System.Windows.Forms.Label
    Friend WithEvents tbxFileName As System.Windows.Forms.TextBox
    Friend WithEvents lblDigits As System.Windows.Forms.Label
    Friend WithEvents nudDigits As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblStart As System.Windows.Forms.Label
    Friend WithEvents nudCountStart As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblType As System.Windows.Forms.Label
    Friend WithEvents cmbFileType As System.Windows.Forms.ComboBox
    Friend WithEvents pnlJPEG As System.Windows.Forms.Panel
    Friend WithEvents nudJQuality As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblQuality As System.Windows.Forms.Label
    Friend WithEvents pnlTiFF As System.Windows.Forms.Panel
    Friend WithEvents cmbTiffCompression As System.Windows.Forms.ComboBox
    Friend WithEvents lblCompression As System.Windows.Forms.Label
    Friend WithEvents btnSelectF As System.Windows.Forms.Button
    Friend WithEvents dlgFolderBr As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
End Class
