<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Composite_Print_Standard
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Composite_Print_Standard))
        Me.cpTool = New System.Windows.Forms.ToolStrip()
        Me.tlbPrint = New System.Windows.Forms.ToolStripSplitButton()
        Me.tlbPrintToFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.tlbPrintToPrinter = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.tlbPageSettings = New System.Windows.Forms.ToolStripMenuItem()
        Me.tlbZoom = New System.Windows.Forms.ToolStripSplitButton()
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem3 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem4 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem5 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem6 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem7 = New System.Windows.Forms.ToolStripMenuItem()
        Me.tlbLayout = New System.Windows.Forms.ToolStripSplitButton()
        Me.tlbUnit = New System.Windows.Forms.ToolStripSplitButton()
        Me.tlbCM = New System.Windows.Forms.ToolStripMenuItem()
        Me.tlbInch = New System.Windows.Forms.ToolStripMenuItem()
        Me.tlbViewMode = New System.Windows.Forms.ToolStripSplitButton()
        Me.mnuResizeMode = New System.Windows.Forms.ToolStripMenuItem()
        Me.QuickToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MitchellToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LanczosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.BilinearToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.BellToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.BSplineToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GaussianToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HermiteToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.tlbBestFit = New System.Windows.Forms.ToolStripMenuItem()
        Me.tlbCropFit = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.tlbAutoRotateMode = New System.Windows.Forms.ToolStripMenuItem()
        Me.tlbFont = New System.Windows.Forms.ToolStripButton()
        Me.tlbCheckLBL = New System.Windows.Forms.ToolStripButton()
        Me.tlbClose = New System.Windows.Forms.ToolStripButton()
        Me.dlgFont = New System.Windows.Forms.FontDialog()
        Me.dlgPrint = New System.Windows.Forms.PrintDialog()
        Me.docPrint = New System.Drawing.Printing.PrintDocument()
        Me.dlgPageSetup = New System.Windows.Forms.PageSetupDialog()
        Me.pnlMain = New System.Windows.Forms.Panel()
        Me.tlbPrinterSetup = New System.Windows.Forms.ToolStripMenuItem()
        Me.PrinterSetup = New System.Windows.Forms.PrintDialog()
        Me.cpTool.SuspendLayout()
        Me.SuspendLayout()
        '
        'cpTool
        '
        Me.cpTool.Enabled = False
        Me.cpTool.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tlbPrint, Me.tlbZoom, Me.tlbLayout, Me.tlbUnit, Me.tlbViewMode, Me.tlbFont, Me.tlbCheckLBL, Me.tlbClose})
        Me.cpTool.Location = New System.Drawing.Point(0, 0)
        Me.cpTool.Name = "cpTool"
        Me.cpTool.Size = New System.Drawing.Size(669, 25)
        Me.cpTool.TabIndex = 5
        Me.cpTool.Text = "ToolStrip1"
        '
        'tlbPrint
        '
        Me.tlbPrint.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tlbPrintToFile, Me.tlbPrintToPrinter, Me.ToolStripSeparator1, Me.tlbPageSettings, Me.tlbPrinterSetup})
        Me.tlbPrint.Image = CType(resources.GetObject("tlbPrint.Image"), System.Drawing.Image)
        Me.tlbPrint.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tlbPrint.Name = "tlbPrint"
        Me.tlbPrint.Size = New System.Drawing.Size(61, 22)
        Me.tlbPrint.Text = "Print"
        '
        'tlbPrintToFile
        '
        Me.tlbPrintToFile.Name = "tlbPrintToFile"
        Me.tlbPrintToFile.Size = New System.Drawing.Size(152, 22)
        Me.tlbPrintToFile.Text = "To File"
        '
        'tlbPrintToPrinter
        '
        Me.tlbPrintToPrinter.Name = "tlbPrintToPrinter"
        Me.tlbPrintToPrinter.Size = New System.Drawing.Size(152, 22)
        Me.tlbPrintToPrinter.Text = "To Printer"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(149, 6)
        '
        'tlbPageSettings
        '
        Me.tlbPageSettings.Name = "tlbPageSettings"
        Me.tlbPageSettings.Size = New System.Drawing.Size(152, 22)
        Me.tlbPageSettings.Text = "Page Settings"
        '
        'tlbZoom
        '
        Me.tlbZoom.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItem2, Me.ToolStripMenuItem3, Me.ToolStripMenuItem4, Me.ToolStripMenuItem5, Me.ToolStripMenuItem6, Me.ToolStripMenuItem7})
        Me.tlbZoom.Image = CType(resources.GetObject("tlbZoom.Image"), System.Drawing.Image)
        Me.tlbZoom.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tlbZoom.Name = "tlbZoom"
        Me.tlbZoom.Size = New System.Drawing.Size(65, 22)
        Me.tlbZoom.Text = "Zoom"
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(114, 22)
        Me.ToolStripMenuItem2.Text = "25%"
        '
        'ToolStripMenuItem3
        '
        Me.ToolStripMenuItem3.Name = "ToolStripMenuItem3"
        Me.ToolStripMenuItem3.Size = New System.Drawing.Size(114, 22)
        Me.ToolStripMenuItem3.Text = "50%"
        '
        'ToolStripMenuItem4
        '
        Me.ToolStripMenuItem4.Checked = True
        Me.ToolStripMenuItem4.CheckState = System.Windows.Forms.CheckState.Checked
        Me.ToolStripMenuItem4.Name = "ToolStripMenuItem4"
        Me.ToolStripMenuItem4.Size = New System.Drawing.Size(114, 22)
        Me.ToolStripMenuItem4.Text = "100%"
        '
        'ToolStripMenuItem5
        '
        Me.ToolStripMenuItem5.Name = "ToolStripMenuItem5"
        Me.ToolStripMenuItem5.Size = New System.Drawing.Size(114, 22)
        Me.ToolStripMenuItem5.Text = "150%"
        '
        'ToolStripMenuItem6
        '
        Me.ToolStripMenuItem6.Name = "ToolStripMenuItem6"
        Me.ToolStripMenuItem6.Size = New System.Drawing.Size(114, 22)
        Me.ToolStripMenuItem6.Text = "200%"
        '
        'ToolStripMenuItem7
        '
        Me.ToolStripMenuItem7.Name = "ToolStripMenuItem7"
        Me.ToolStripMenuItem7.Size = New System.Drawing.Size(114, 22)
        Me.ToolStripMenuItem7.Text = "300%"
        '
        'tlbLayout
        '
        Me.tlbLayout.Image = CType(resources.GetObject("tlbLayout.Image"), System.Drawing.Image)
        Me.tlbLayout.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tlbLayout.Name = "tlbLayout"
        Me.tlbLayout.Size = New System.Drawing.Size(72, 22)
        Me.tlbLayout.Text = "Layout"
        '
        'tlbUnit
        '
        Me.tlbUnit.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tlbCM, Me.tlbInch})
        Me.tlbUnit.Image = CType(resources.GetObject("tlbUnit.Image"), System.Drawing.Image)
        Me.tlbUnit.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tlbUnit.Name = "tlbUnit"
        Me.tlbUnit.Size = New System.Drawing.Size(63, 22)
        Me.tlbUnit.Text = "Units"
        '
        'tlbCM
        '
        Me.tlbCM.Name = "tlbCM"
        Me.tlbCM.Size = New System.Drawing.Size(106, 22)
        Me.tlbCM.Text = "Cm"
        '
        'tlbInch
        '
        Me.tlbInch.Checked = True
        Me.tlbInch.CheckState = System.Windows.Forms.CheckState.Checked
        Me.tlbInch.Name = "tlbInch"
        Me.tlbInch.Size = New System.Drawing.Size(106, 22)
        Me.tlbInch.Text = "Inch"
        '
        'tlbViewMode
        '
        Me.tlbViewMode.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuResizeMode, Me.ToolStripSeparator3, Me.tlbBestFit, Me.tlbCropFit, Me.ToolStripSeparator2, Me.tlbAutoRotateMode})
        Me.tlbViewMode.Image = CType(resources.GetObject("tlbViewMode.Image"), System.Drawing.Image)
        Me.tlbViewMode.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tlbViewMode.Name = "tlbViewMode"
        Me.tlbViewMode.Size = New System.Drawing.Size(109, 22)
        Me.tlbViewMode.Text = "Image Options"
        '
        'mnuResizeMode
        '
        Me.mnuResizeMode.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.QuickToolStripMenuItem, Me.MitchellToolStripMenuItem, Me.LanczosToolStripMenuItem, Me.BilinearToolStripMenuItem, Me.BellToolStripMenuItem, Me.BSplineToolStripMenuItem, Me.GaussianToolStripMenuItem, Me.HermiteToolStripMenuItem})
        Me.mnuResizeMode.Name = "mnuResizeMode"
        Me.mnuResizeMode.Size = New System.Drawing.Size(145, 22)
        Me.mnuResizeMode.Text = "Resize Mode"
        '
        'QuickToolStripMenuItem
        '
        Me.QuickToolStripMenuItem.Name = "QuickToolStripMenuItem"
        Me.QuickToolStripMenuItem.Size = New System.Drawing.Size(128, 22)
        Me.QuickToolStripMenuItem.Text = "Quick"
        '
        'MitchellToolStripMenuItem
        '
        Me.MitchellToolStripMenuItem.Checked = True
        Me.MitchellToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked
        Me.MitchellToolStripMenuItem.Name = "MitchellToolStripMenuItem"
        Me.MitchellToolStripMenuItem.Size = New System.Drawing.Size(128, 22)
        Me.MitchellToolStripMenuItem.Text = "Mitchell"
        '
        'LanczosToolStripMenuItem
        '
        Me.LanczosToolStripMenuItem.Name = "LanczosToolStripMenuItem"
        Me.LanczosToolStripMenuItem.Size = New System.Drawing.Size(128, 22)
        Me.LanczosToolStripMenuItem.Text = "Lanczos"
        '
        'BilinearToolStripMenuItem
        '
        Me.BilinearToolStripMenuItem.Name = "BilinearToolStripMenuItem"
        Me.BilinearToolStripMenuItem.Size = New System.Drawing.Size(128, 22)
        Me.BilinearToolStripMenuItem.Text = "Bilinear"
        '
        'BellToolStripMenuItem
        '
        Me.BellToolStripMenuItem.Name = "BellToolStripMenuItem"
        Me.BellToolStripMenuItem.Size = New System.Drawing.Size(128, 22)
        Me.BellToolStripMenuItem.Text = "Bell"
        '
        'BSplineToolStripMenuItem
        '
        Me.BSplineToolStripMenuItem.Name = "BSplineToolStripMenuItem"
        Me.BSplineToolStripMenuItem.Size = New System.Drawing.Size(128, 22)
        Me.BSplineToolStripMenuItem.Text = "B-Spline"
        '
        'GaussianToolStripMenuItem
        '
        Me.GaussianToolStripMenuItem.Name = "GaussianToolStripMenuItem"
        Me.GaussianToolStripMenuItem.Size = New System.Drawing.Size(128, 22)
        Me.GaussianToolStripMenuItem.Text = "Gaussian"
        '
        'HermiteToolStripMenuItem
        '
        Me.HermiteToolStripMenuItem.Name = "HermiteToolStripMenuItem"
        Me.HermiteToolStripMenuItem.Size = New System.Drawing.Size(128, 22)
        Me.HermiteToolStripMenuItem.Text = "Hermite"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(142, 6)
        '
        'tlbBestFit
        '
        Me.tlbBestFit.Checked = True
        Me.tlbBestFit.CheckState = System.Windows.Forms.CheckState.Checked
        Me.tlbBestFit.Name = "tlbBestFit"
        Me.tlbBestFit.Size = New System.Drawing.Size(145, 22)
        Me.tlbBestFit.Text = "Best Fit"
        '
        'tlbCropFit
        '
        Me.tlbCropFit.Name = "tlbCropFit"
        Me.tlbCropFit.Size = New System.Drawing.Size(145, 22)
        Me.tlbCropFit.Text = "Crop Fit"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(142, 6)
        '
        'tlbAutoRotateMode
        '
        Me.tlbAutoRotateMode.CheckOnClick = True
        Me.tlbAutoRotateMode.Name = "tlbAutoRotateMode"
        Me.tlbAutoRotateMode.Size = New System.Drawing.Size(145, 22)
        Me.tlbAutoRotateMode.Text = "Auto Rotate"
        '
        'tlbFont
        '
        Me.tlbFont.Image = CType(resources.GetObject("tlbFont.Image"), System.Drawing.Image)
        Me.tlbFont.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tlbFont.Name = "tlbFont"
        Me.tlbFont.Size = New System.Drawing.Size(49, 22)
        Me.tlbFont.Text = "Font"
        '
        'tlbCheckLBL
        '
        Me.tlbCheckLBL.CheckOnClick = True
        Me.tlbCheckLBL.Image = CType(resources.GetObject("tlbCheckLBL.Image"), System.Drawing.Image)
        Me.tlbCheckLBL.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tlbCheckLBL.Name = "tlbCheckLBL"
        Me.tlbCheckLBL.Size = New System.Drawing.Size(82, 22)
        Me.tlbCheckLBL.Text = "View Labels"
        '
        'tlbClose
        '
        Me.tlbClose.Enabled = False
        Me.tlbClose.Image = CType(resources.GetObject("tlbClose.Image"), System.Drawing.Image)
        Me.tlbClose.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tlbClose.Name = "tlbClose"
        Me.tlbClose.Size = New System.Drawing.Size(53, 22)
        Me.tlbClose.Text = "Close"
        Me.tlbClose.Visible = False
        '
        'dlgPrint
        '
        Me.dlgPrint.AllowPrintToFile = False
        Me.dlgPrint.Document = Me.docPrint
        Me.dlgPrint.UseEXDialog = True
        '
        'dlgPageSetup
        '
        Me.dlgPageSetup.Document = Me.docPrint
        '
        'pnlMain
        '
        Me.pnlMain.AutoScroll = True
        Me.pnlMain.BackColor = System.Drawing.Color.DarkGray
        Me.pnlMain.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pnlMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlMain.Location = New System.Drawing.Point(0, 25)
        Me.pnlMain.Name = "pnlMain"
        Me.pnlMain.Size = New System.Drawing.Size(669, 571)
        Me.pnlMain.TabIndex = 7
        '
        'tlbPrinterSetup
        '
        Me.tlbPrinterSetup.Name = "tlbPrinterSetup"
        Me.tlbPrinterSetup.Size = New System.Drawing.Size(152, 22)
        Me.tlbPrinterSetup.Text = "Printer Setup"
        Me.tlbPrinterSetup.Visible = False
        '
        'PrinterSetup
        '
        Me.PrinterSetup.Document = Me.docPrint
        Me.PrinterSetup.UseEXDialog = True
        '
        'Composite_Print_Standard
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoScroll = True
        Me.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Controls.Add(Me.pnlMain)
        Me.Controls.Add(Me.cpTool)
        Me.Name = "Composite_Print_Standard"
        Me.Size = New System.Drawing.Size(669, 596)
        Me.cpTool.ResumeLayout(False)
        Me.cpTool.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents cpTool As System.Windows.Forms.ToolStrip
    Friend WithEvents tlbZoom As System.Windows.Forms.ToolStripSplitButton
    Friend WithEvents tlbLayout As System.Windows.Forms.ToolStripSplitButton
    Friend WithEvents ToolStripMenuItem2 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem3 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem4 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem5 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem6 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem7 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tlbClose As System.Windows.Forms.ToolStripButton
    Friend WithEvents dlgFont As System.Windows.Forms.FontDialog
    Friend WithEvents tlbPrint As System.Windows.Forms.ToolStripSplitButton
    Friend WithEvents tlbPrintToFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tlbCheckLBL As System.Windows.Forms.ToolStripButton
    Friend WithEvents dlgPrint As System.Windows.Forms.PrintDialog
    Friend WithEvents docPrint As System.Drawing.Printing.PrintDocument
    Friend WithEvents tlbPrintToPrinter As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tlbPageSettings As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents dlgPageSetup As System.Windows.Forms.PageSetupDialog
    Friend WithEvents tlbViewMode As System.Windows.Forms.ToolStripSplitButton
    Friend WithEvents tlbBestFit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tlbCropFit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tlbAutoRotateMode As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tlbUnit As System.Windows.Forms.ToolStripSplitButton
    Friend WithEvents tlbCM As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tlbInch As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents pnlMain As System.Windows.Forms.Panel
    Friend WithEvents mnuResizeMode As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tlbFont As System.Windows.Forms.ToolStripButton
    Friend WithEvents LanczosToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BilinearToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MitchellToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BellToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BSplineToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents GaussianToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents QuickToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HermiteToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tlbPrinterSetup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PrinterSetup As System.Windows.Forms.PrintDialog

End Class
