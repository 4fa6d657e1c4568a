Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports System.IO
Imports System.Reflection
Imports CPrint

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test hosts the control in a shown form, with the licence flag set by reflection. The
''' default printer is the cups-pdf printer: A4, 8.27 x 11.69 inches.
''' </summary>
Public Class CPrintTests
    Implements IDisposable

    ''' <summary>
    ''' Every test gets its own form and control, because xUnit creates a new instance of the class
    ''' for each test and calls Dispose after it.
    ''' </summary>
    Private ReadOnly frm As New Form With {.ClientSize = New Size(900, 700)}
    ''' <summary>
    ''' The progress window stays off so that no second form opens during Init, except in the test
    ''' that turns it on.
    ''' </summary>
    Private ReadOnly cp As New Composite_Print_Standard With {.Dock = DockStyle.Fill, .ShowProgressWindow = False}
    ''' <summary>
    ''' A random name under the temp folder gives each test its own empty output folder for
    ''' print-to-file.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' Filled by Record and checked in Dispose, so a handler exception fails the test that caused
    ''' it.
    ''' </summary>
    Private ReadOnly errors As New List(Of Exception)

    Public Sub New()
        ' An exception in an event handler would otherwise open an error dialog and stop the run.
        AddHandler Application.ThreadException, AddressOf Record
        ' Setting the private Registered flag directly lets the tests run without the CPRINT_KEY
        ' key that Register needs.
        GetType(Composite_Print_Standard).GetField("Registered", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(cp, True)
        frm.Controls.Add(cp)
        ' The form is shown and its messages pumped before any test calls Init, since Init renders
        ' only while the control is visible.
        frm.Show()
        Application.DoEvents()
        Directory.CreateDirectory(folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the form comes before the folder is deleted, and the handler is removed before
        ' the assertion, so an Assert failure here still leaves Application clean for the next
        ' test.
        frm.Close()
        Directory.Delete(folder, True)
        RemoveHandler Application.ThreadException, AddressOf Record
        Assert.Empty(errors)
    End Sub

    Private Sub Record(sender As Object, e As Threading.ThreadExceptionEventArgs)
        errors.Add(e.Exception)
    End Sub

    ''' <summary>
    ''' Reads a non-public instance field by name; a misspelt name makes GetField return Nothing and
    ''' the call throws.
    ''' </summary>
    Private Function Field(name As String) As Object
        Return GetType(Composite_Print_Standard).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(cp)
    End Function

    ''' <summary>
    ''' Calls a non-public instance method by name with the given arguments, boxed, and returns its
    ''' boxed result.
    ''' </summary>
    Private Function Invoke(name As String, ParamArray args() As Object) As Object
        Return GetType(Composite_Print_Standard).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(cp, args)
    End Function

    ''' <summary>
    ''' The rendered page bitmaps that the control keeps in imgPages, one per laid-out page.
    ''' </summary>
    Private Function Pages() As List(Of Image)
        Return CType(Field("imgPages"), List(Of Image))
    End Function

    ''' <summary>Plain 32bpp ARGB images of one colour each.</summary>
    Private Shared Function Photos(count As Integer, w As Integer, h As Integer) As List(Of Image)
        Dim list As New List(Of Image)
        For i As Integer = 0 To count - 1
            Dim b As New Bitmap(w, h, PixelFormat.Format32bppArgb)
            Using g As Graphics = Graphics.FromImage(b)
                ' The red channel steps by 40 and wraps at 200, so images 0 and 5 get the same
                ' colour; the colours only need to be non-white.
                g.Clear(Color.FromArgb(255, (40 * i) Mod 200, 100, 200))
            End Using
            list.Add(b)
        Next
        Return list
    End Function

    Private Shared Function Labels(count As Integer) As List(Of String)
        Dim list As New List(Of String)
        For i As Integer = 0 To count - 1
            list.Add("photo " & i)
        Next
        Return list
    End Function

    ''' <summary>
    ''' Finds a drop-down item by its exact text and clicks it, then pumps messages so the work it
    ''' starts has finished before the test goes on; a missing text throws rather than passing
    ''' silently.
    ''' </summary>
    Private Shared Sub Click(owner As ToolStripDropDownItem, text As String)
        For Each item As ToolStripItem In owner.DropDownItems
            If item.Text = text Then
                item.PerformClick()
                Application.DoEvents()
                Return
            End If
        Next
        Throw New ArgumentException("no menu item " & text)
    End Sub

    ''' <summary>
    ''' Auto-rotate is on after construction, as AutoRotateTurnsImagesToFitTheirCells shows, so this
    ''' single click turns it off.
    ''' </summary>
    Private Sub UseBestFitWithoutRotation()
        cp.tlbBestFit.PerformClick()
        cp.tlbAutoRotateMode.PerformClick()
    End Sub

    ''' <summary>
    ''' Alpha is ignored; only pure white counts, so a light tint of any channel counts as ink.
    ''' </summary>
    Private Shared Function IsWhite(c As Color) As Boolean
        Return c.R = 255 AndAlso c.G = 255 AndAlso c.B = 255
    End Function

    ''' <summary>Accepts the next modal dialog that opens, after setUp has filled it in.</summary>
    Private Sub AcceptNextDialog(Optional setUp As Action(Of Form) = Nothing)
        ' ShowDialog blocks the test code, but a Forms timer still ticks on the UI thread inside
        ' the dialog's message loop, so polling every 50 ms is how the test reaches the dialog.
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick,
            Sub()
                For Each f As Form In Application.OpenForms
                    ' The test form is never modal, so the first other modal form found is the
                    ' dialog just opened.
                    If f IsNot frm AndAlso f.Modal Then
                        ' The timer stops before setUp runs, so each call handles exactly one
                        ' dialog.
                        t.Stop()
                        If setUp IsNot Nothing Then setUp(f)
                        ' Setting DialogResult on a modal form closes it and returns OK from
                        ' ShowDialog.
                        f.DialogResult = DialogResult.OK
                        Return
                    End If
                Next
            End Sub
        t.Start()
    End Sub

    ''' <summary>
    ''' tiffCompression defaults to -1, which clears the combo's selection for the types that do not
    ''' use it.
    ''' </summary>
    Private Sub PrintToFile(type As String, Optional tiffCompression As Integer = -1)
        AcceptNextDialog(
            Sub(f)
                Dim d As dlgPrintToFile = CType(f, dlgPrintToFile)
                d.nudDPI.Value = 100
                d.tbxFileName.Text = "page"
                d.nudDigits.Value = 3
                ' With start 5 and 3 digits the first file is named page005, the next page006.
                d.nudCountStart.Value = 5
                d.cmbFileType.SelectedItem = type
                d.cmbTiffCompression.SelectedIndex = tiffCompression
                d.dlgFolderBr.SelectedPath = folder
            End Sub)
        ' AcceptNextDialog is armed before the click because the click opens the dialog modally
        ' and only returns after it closes.
        cp.tlbPrintToFile.PerformClick()
    End Sub

    <Fact>
    Public Sub InitShowsTheLaidOutPagesAndClearRemovesThem()
        cp.Init(Photos(5, 300, 200))
        ' The default "(4)4x5" layout takes four images per page, so 5 images need 2 pages and 9
        ' need 3; each page also gets one control in pnlMain.
        Assert.Equal(2, Pages().Count)
        Assert.Equal(2, cp.pnlMain.Controls.Count)
        cp.Init(Photos(9, 300, 200), Labels(9))
        Assert.Equal(3, Pages().Count)
        cp.Clear()
        Assert.Empty(Pages())
        Assert.Equal(0, cp.pnlMain.Controls.Count)
    End Sub

    <Fact>
    Public Sub LayoutMenuOffersTheLayoutsForThePage()
        Dim texts As New List(Of String)
        For Each item As ToolStripItem In cp.tlbLayout.DropDownItems
            texts.Add(item.Text)
        Next
        Assert.Equal({"(4)4x5", "(1)5x7(2)3.5x2.5", "(8)3.5x2.5", "(6)2.5x3.5(3)2.5x2.5", "", "Full Page Images", "",
                      "4x6 Images", "3.5x5 Images", "2.5x3.5 Images"}, texts)
        cp.Init(Photos(5, 300, 200))
        Click(cp.tlbLayout, "(8)3.5x2.5")
        Assert.Equal(1, Pages().Count)
        Click(cp.tlbLayout, "Full Page Images")
        Assert.Equal(5, Pages().Count)
        Click(cp.tlbLayout, "4x6 Images")
        Assert.Equal(3, Pages().Count)
        Click(cp.tlbLayout, "2.5x3.5 Images")
        Assert.Equal(1, Pages().Count)
        ' A block has one cell for each of its images, also when its last row is not full.
        Dim cells As New List(Of RectangleF)
        ' Swapping in a list the test owns lets it count the cells GenerateRectangle adds.
        GetType(Composite_Print_Standard).GetField("layBounds", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(cp, cells)
        Invoke("GenerateRectangle", New LayoutBlock("5 2 1 1 0 0"))
        Assert.Equal(5, cells.Count)
        Invoke("GenerateRectangle", New LayoutBlock("7 2 1 1 0 0"))
        ' The second call appends rather than replaces: 5 cells plus 7 cells makes 12.
        Assert.Equal(12, cells.Count)
    End Sub

    <Fact>
    Public Sub ZoomRendersThePagesAtItsScale()
        cp.Init(Photos(2, 300, 200))
        ' The expected widths match the 8.27-inch page at 50, 100 and 25 pixels per inch: 413.5
        ' rounds to 414, 827 stays 827, and 206.75 rounds to 207.
        Assert.Equal(414, Pages()(0).Width)
        Click(cp.tlbZoom, "200%")
        Assert.Equal(827, Pages()(0).Width)
        ' The page control on screen takes the width of its rendered bitmap.
        Assert.Equal(827, cp.pnlMain.Controls(0).Width)
        Click(cp.tlbZoom, "50%")
        Assert.Equal(207, Pages()(0).Width)
    End Sub

    <Fact>
    Public Sub UnitsChangeTheLayoutMenuTexts()
        cp.tlbCM.PerformClick()
        Assert.Equal("(4)10.2x12.7", cp.tlbLayout.DropDownItems(0).Text)
        ' Index 7 is "4x6 Images"; the blank separator items keep their places, so the indices
        ' stay the same in both units.
        Assert.Equal("10.2x15.2 Images", cp.tlbLayout.DropDownItems(7).Text)
        cp.tlbInch.PerformClick()
        Assert.Equal("(4)4x5", cp.tlbLayout.DropDownItems(0).Text)
    End Sub

    <Fact>
    Public Sub ResizeModeChoosesTheResamplingMethod()
        ' A one-pixel checkerboard makes the two resampling methods give different colours at the
        ' same pixel.
        Dim pattern As New Bitmap(60, 40, PixelFormat.Format32bppArgb)
        For y As Integer = 0 To 39
            For x As Integer = 0 To 59
                pattern.SetPixel(x, y, If((x + y) Mod 2 = 0, Color.Black, Color.Yellow))
            Next
        Next
        cp.Init(New List(Of Image) From {pattern})
        Click(cp.mnuResizeMode, "Quick")
        Assert.Equal(ConverterDLL.Converter.Effects.RESIZE_MODE.RESIZE_QUICK, cp.ResizeMode)
        Dim quick As Color = CType(Pages()(0), Bitmap).GetPixel(60, 60)
        cp.ResizeMode = ConverterDLL.Converter.Effects.RESIZE_MODE.RESIZE_LANCZOS
        ' Setting ResizeMode in code also moves the check mark between the menu items.
        Assert.True(cp.LanczosToolStripMenuItem.Checked)
        Assert.False(cp.QuickToolStripMenuItem.Checked)
        Assert.NotEqual(quick, CType(Pages()(0), Bitmap).GetPixel(60, 60))
    End Sub

    <Fact>
    Public Sub BestFitLeavesRoomAndCropFitFillsTheCell()
        UseBestFitWithoutRotation()
        ' A 400x100 image fitted into the 200x250 cell becomes 200x50 at the cell's top-left
        ' corner, covering about y 5..55, so y 20 is coloured and y 200 is white.
        cp.Init(Photos(1, 400, 100))
        ' The first cell of "(4)4x5" spans 5..205 x 5..255 pixels at 50 DPI.
        Dim page As Bitmap = CType(Pages()(0), Bitmap)
        Assert.False(IsWhite(page.GetPixel(100, 20)))
        Assert.True(IsWhite(page.GetPixel(100, 200)))
        ' Crop fit scales the image to the cell's full height, 1000x250, and clips it at the
        ' cell's right edge, so x 210 stays white.
        cp.tlbCropFit.PerformClick()
        page = CType(Pages()(0), Bitmap)
        Assert.False(IsWhite(page.GetPixel(100, 200)))
        Assert.False(IsWhite(page.GetPixel(200, 250)))
        Assert.True(IsWhite(page.GetPixel(210, 200)))
    End Sub

    <Fact>
    Public Sub AutoRotateTurnsImagesToFitTheirCells()
        Dim images As List(Of Image) = Photos(2, 300, 200)
        cp.Init(images)
        ' Init turns the caller's own image objects: the 300x200 landscape photos become 200 wide
        ' to fit the portrait 4x5 cells, and turning auto-rotate off puts them back.
        Assert.Equal(200, images(0).Width)
        cp.tlbAutoRotateMode.PerformClick()
        Assert.Equal(300, images(0).Width)
        ' A landscape cell keeps a landscape image as it is.
        Click(cp.tlbLayout, "(1)5x7(2)3.5x2.5")
        ' This click turns auto-rotate back on under the new layout, where the first image goes
        ' into the portrait 5x7 cell and the second into a landscape 3.5x2.5 cell.
        cp.tlbAutoRotateMode.PerformClick()
        Assert.Equal(200, images(0).Width)
        Assert.Equal(300, images(1).Width)
    End Sub

    <Fact>
    Public Sub ViewLabelsDrawsTheLabelsInTheChosenFont()
        UseBestFitWithoutRotation()
        cp.Init(Photos(1, 400, 500), Labels(1))
        ' The 10-pixel band just below the first cell, whose bottom edge is at y 255, where its
        ' label is drawn.
        Dim labelBand As New Rectangle(5, 256, 200, 10)
        Assert.Equal(0, Ink(labelBand))
        cp.ViewLabels = True
        Dim small As Integer = Ink(labelBand)
        Assert.NotEqual(0, small)
        cp.dlgFont.Font = New Font(cp.dlgFont.Font.FontFamily, 16)
        ' Setting ViewLabels to True again re-renders the page, so the larger font chosen in
        ' dlgFont takes effect.
        cp.ViewLabels = True
        Assert.True(Ink(labelBand) > small)
        cp.ViewLabels = False
        Assert.Equal(0, Ink(labelBand))
        ' Images given without labels show none, whatever labels an earlier Init had.
        cp.ViewLabels = True
        cp.Init(Photos(1, 400, 500))
        Assert.Equal(0, Ink(labelBand))
    End Sub

    ''' <summary>The number of pixels in r on the first page that are not white.</summary>
    Private Function Ink(r As Rectangle) As Integer
        ' GetPixel makes this slow, so it is only used on small rectangles.
        Dim page As Bitmap = CType(Pages()(0), Bitmap)
        Dim count As Integer = 0
        For y As Integer = r.Top To r.Bottom - 1
            For x As Integer = r.Left To r.Right - 1
                If Not IsWhite(page.GetPixel(x, y)) Then count += 1
            Next
        Next
        Return count
    End Function

    <Fact>
    Public Sub PrintToFileWritesEachPageAtTheChosenDpiIntoTheFolder()
        cp.Init(Photos(5, 300, 200))
        PrintToFile("Png")
        Dim files() As String = Directory.GetFiles(folder)
        Array.Sort(files)
        ' Five images in four-per-page cells give two files, numbered from 5 with three digits;
        ' the extension is the text of the chosen file type.
        Assert.Equal({Path.Combine(folder, "page005.Png"), Path.Combine(folder, "page006.Png")}, files)
        Using img As Image = Image.FromFile(files(0))
            ' At 100 DPI the A4 page gives 827 x 1169 pixels.
            Assert.Equal(New Size(827, 1169), img.Size)
        End Using
        ' The screen comes back at the zoom it had.
        Assert.Equal(414, Pages()(0).Width)
        ' Item 2 of the zoom menu is the one checked after construction, which the test treats as
        ' the zoom in use before printing.
        Assert.True(CType(cp.tlbZoom.DropDownItems(2), ToolStripMenuItem).Checked)
    End Sub

    <Fact>
    Public Sub PrintToFileWritesEveryFileType()
        cp.Init(Photos(1, 300, 200))
        Dim formats As New Dictionary(Of String, ImageFormat) From {
            {"Jpeg", ImageFormat.Jpeg}, {"Tiff", ImageFormat.Tiff}, {"Gif", ImageFormat.Gif},
            {"Png", ImageFormat.Png}, {"Bmp", ImageFormat.Bmp}}
        For Each type As String In formats.Keys
            PrintToFile(type, 2)
            Using img As Image = Image.FromFile(Path.Combine(folder, "page005." & type))
                ' The file's real format is checked by its GUID, not by its extension.
                Assert.Equal(formats(type).Guid, img.RawFormat.Guid)
            End Using
        Next
        ' The TIFF compression choice is a list of exactly three options.
        Assert.Equal(3, Global.CPrint.My.MyProject.Forms.dlgPrintToFile.cmbTiffCompression.Items.Count)
    End Sub

    <Fact>
    Public Sub PrintToFileFollowsFullPageAndSimpleLayouts()
        cp.Init(Photos(3, 300, 200))
        Click(cp.tlbLayout, "Full Page Images")
        PrintToFile("Bmp")
        Assert.Equal(3, Directory.GetFiles(folder).Length)
        ' The folder is emptied between the two runs so that only the second run's files are
        ' counted.
        Directory.Delete(folder, True)
        Directory.CreateDirectory(folder)
        Click(cp.tlbLayout, "4x6 Images")
        PrintToFile("Bmp")
        Assert.Equal(2, Directory.GetFiles(folder).Length)
        ' Printing to file leaves the on-screen layout unchanged: 3 images at two per 4x6 page
        ' still give 2 pages.
        Assert.Equal(2, Pages().Count)
    End Sub

    <Fact>
    Public Sub GeneratePathNumbersTheFilesInTheFolder()
        Dim d As dlgPrintToFile = Global.CPrint.My.MyProject.Forms.dlgPrintToFile
        d.cmbFileType.SelectedItem = "Bmp"
        d.nudCountStart.Value = 1
        d.nudDigits.Value = 4
        ' The file number is the index plus nudCountStart, padded with zeros to nudDigits: index 0
        ' gives 0001; index 11 gives 12, and one digit does not cut it short.
        Assert.Equal(Path.Combine(folder, "name0001.Bmp"), Invoke("GeneratePath", 0, folder, "name"))
        d.nudDigits.Value = 1
        Assert.Equal(Path.Combine(folder, "name12.Bmp"), Invoke("GeneratePath", 11, folder, "name"))
    End Sub

    <Fact>
    Public Sub PrintToPrinterPrintsEveryPage()
        cp.Init(Photos(5, 300, 200))
        Dim printed As Integer = 0
        AddHandler cp.docPrint.PrintPage,
            Sub(s, e)
                printed += 1
                ' Ends a run that would never stop by itself.
                If printed = 10 Then e.HasMorePages = False
            End Sub
        AcceptNextDialog()
        cp.tlbPrintToPrinter.PerformClick()
        ' 5 images at four per page give 2 printed pages.
        Assert.Equal(2, printed)
        ' With no images one blank page is printed.
        cp.Clear()
        ' A preview controller renders the pages into memory instead of sending them to the
        ' printer.
        cp.docPrint.PrintController = New PreviewPrintController
        printed = 0
        AcceptNextDialog()
        cp.tlbPrintToPrinter.PerformClick()
        Assert.Equal(1, printed)
    End Sub

    <Fact>
    Public Sub PrintingASimpleLayoutPutsAllItsImagesOnThePage()
        UseBestFitWithoutRotation()
        cp.Init(Photos(5, 300, 200))
        ' Init is called again after the layout is chosen, so the 2 new images are laid out in the
        ' 4x6 layout.
        Click(cp.tlbLayout, "4x6 Images")
        cp.Init(Photos(2, 300, 200))
        Dim preview As New PreviewPrintController
        cp.docPrint.PrintController = preview
        AcceptNextDialog()
        cp.tlbPrintToPrinter.PerformClick()
        Dim pages() As PreviewPageInfo = preview.GetPreviewPageInfo()
        Assert.Single(pages)
        Dim page As Bitmap = New Bitmap(pages(0).Image)
        ' Both 4x6 cells of the row hold an image.
        Assert.False(IsWhite(page.GetPixel(page.Width \ 4, page.Height \ 10)))
        Assert.False(IsWhite(page.GetPixel(page.Width * 3 \ 4, page.Height \ 10)))
    End Sub

    <Fact>
    Public Sub PageSettingsReloadTheLayoutsForThePaper()
        cp.Init(Photos(2, 300, 200))
        ' Setting Landscape before the page setup dialog opens means that accepting the dialog
        ' applies a landscape page.
        cp.docPrint.DefaultPageSettings.Landscape = True
        AcceptNextDialog()
        cp.tlbPageSettings.PerformClick()
        Assert.Equal("Full Page Images", cp.tlbLayout.DropDownItems(0).Text)
        Assert.Equal(2, Pages().Count)
        ' In landscape each rendered page is wider than it is tall.
        Assert.True(Pages()(0).Width > Pages()(0).Height)
    End Sub

    <Fact>
    Public Sub ProgressWindowShowsOnlyWhenAskedFor()
        Assert.False(ProgressWindowSeen())
        cp.ShowProgressWindow = True
        Assert.True(ProgressWindowSeen())
    End Sub

    ''' <summary>
    ''' Init runs on the UI thread and blocks it, so a second thread watches Application.OpenForms;
    ''' a count above one means a form other than the test form opened during Init.
    ''' </summary>
    Private Function ProgressWindowSeen() As Boolean
        Dim seen As Boolean = False
        Dim running As Boolean = True
        Dim watch As New Threading.Thread(
            Sub()
                While running
                    If Application.OpenForms.Count > 1 Then seen = True
                End While
            End Sub)
        watch.Start()
        ' Eight larger images keep Init busy long enough for the watcher to see the window.
        cp.Init(Photos(8, 600, 400))
        running = False
        watch.Join()
        Return seen
    End Function

    <Fact>
    Public Sub PrinterSettingsAreHandedToThePrintDocument()
        Dim settings As New PrinterSettings With {.Copies = 2}
        cp.PrinterSettings = settings
        ' The same settings object is passed through to docPrint rather than a copy, and the page
        ' setup dialog edits that same document.
        Assert.Same(settings, cp.docPrint.PrinterSettings)
        Assert.Same(cp.docPrint, cp.dlgPageSetup.Document)
        Assert.Same(settings, cp.PrinterSettings)
    End Sub

    <Fact>
    Public Sub WithoutRegistrationInitShowsNothing()
        ' This control never gets the reflected Registered flag, so Register's result alone
        ' decides what it does.
        Dim other As New Composite_Print_Standard With {.Dock = DockStyle.Fill}
        frm.Controls.Clear()
        frm.Controls.Add(other)
        other.Register("not the key")
        other.Init(Photos(2, 300, 200))
        ' With a wrong key the toolbar stays disabled and Init adds no pages.
        Assert.False(other.cpTool.Enabled)
        Assert.Equal(0, other.pnlMain.Controls.Count)
    End Sub

    <Fact>
    Public Sub LayoutLinesParseIntoCompositeAndSimpleLayouts()
        ' A line holds the page size, a name and then one block per field. The fifth and sixth
        ' numbers of a block are its X and Y.
        Dim composite As New LayoutDataStruct("8x11;Two;2 2 4 5 0.5 1;1 1 3 2 0 10")
        Assert.False(composite.IsSimpleLayout)
        Assert.Equal("8x11", composite.PageSize)
        Assert.Equal(2, composite.LayoutSet.Count)
        Assert.Equal(0.5, composite.LayoutSet(0).X)
        Assert.Equal(10, composite.LayoutSet(1).Y)
        ' A line starting with "s" is a simple layout, whose two numbers give the cell size; the
        ' second is RectangleHeight.
        Dim simple As New LayoutDataStruct("s;Cards;2.5 3.5")
        Assert.True(simple.IsSimpleLayout)
        Assert.Equal(3.5, simple.SimpleLayout.RectangleHeight)
    End Sub

    <Fact>
    Public Sub PaperMatchesLayoutKeysWithinAnInch()
        ' Against the A4 paper of 8.27 x 11.69 inches, 8x11 and 9x12 are within an inch on both
        ' sides, 8x13 is 1.31 inches off in height, and 5x7 is far off in both.
        Assert.True(CBool(Invoke("Support", "8x11")))
        Assert.True(CBool(Invoke("Support", "9x12")))
        Assert.False(CBool(Invoke("Support", "8x13")))
        Assert.False(CBool(Invoke("Support", "5x7")))
    End Sub

    <Fact>
    Public Sub OverlappingBlocksArePushedBelowTheLabels()
        Dim layout As New LayoutDataStruct("8x11;x;2 2 4 5 0 0;2 2 3 2 0 5;1 1 2 2 0 5.5")
        layout = CType(Invoke("AdjustLabelsSpaces", layout), LayoutDataStruct)
        ' Only the lower blocks move: block 1 goes from 5 to 5.2 and block 2 from 5.5 to 7.4,
        ' while block 0 stays at 0; the third argument allows for rounding in the float sums.
        Assert.Equal(5.2, layout.LayoutSet(1).Y, 6)
        Assert.Equal(7.4, layout.LayoutSet(2).Y, 6)
        Assert.Equal(0, layout.LayoutSet(0).Y)
    End Sub

    <Fact>
    Public Sub BestFitFitsInsideAndCropFitCoversTheCell()
        cp.tlbBestFit.PerformClick()
        Dim r As RectangleF = CType(Invoke("imgPlace", New RectangleF(1, 1, 4, 6), 3000.0, 2000.0), RectangleF)
        ' Best fit keeps the aspect ratio inside the 4x6 cell: 3000x2000 scaled to width 4 gives
        ' height 2.67, anchored at the cell's corner.
        Assert.Equal(New RectangleF(1, 1, 4, 4 / 3000.0F * 2000), r)
        cp.tlbCropFit.PerformClick()
        r = CType(Invoke("imgPlace", New RectangleF(1, 1, 4, 6), 3000.0, 2000.0), RectangleF)
        ' Crop fit scales to cover the cell instead: height 6 gives width 9, and the part beyond
        ' the cell's right edge is left to clipping.
        Assert.Equal(New RectangleF(1, 1, 9, 6), r)
    End Sub

    <Fact>
    Public Sub ASecondInitTurnsOnlyItsOwnImages()
        Dim first As List(Of Image) = Photos(2, 300, 200)
        cp.Init(first)
        Assert.Equal(200, first(0).Width)
        Dim second As List(Of Image) = Photos(3, 300, 200)
        cp.Init(second)
        ' A new Init turns the earlier images back to how they were and turns only its own; Clear
        ' does the same for the last set.
        Assert.Equal(300, first(0).Width)
        Assert.All(second, Sub(img) Assert.Equal(200, img.Width))
        cp.Clear()
        Assert.All(second, Sub(img) Assert.Equal(300, img.Width))
    End Sub

    <Fact>
    Public Sub PaintOfAPageThatIsGoneDrawsNothing()
        cp.Init(Photos(5, 300, 200))
        ' A reference to the second page's control, kept after relayout has made that page
        ' disappear.
        Dim old As Control = cp.pnlMain.Controls(1)
        Click(cp.tlbLayout, "(8)3.5x2.5")
        Using b As New Bitmap(10, 10), g As Graphics = Graphics.FromImage(b)
            ' OnPaint is called directly on the stale control; the test passes if it throws
            ' nothing, and Dispose still fails it on any handler error recorded meanwhile.
            GetType(Control).GetMethod("OnPaint", BindingFlags.NonPublic Or BindingFlags.Instance) _
                .Invoke(old, {New PaintEventArgs(g, New Rectangle(0, 0, 10, 10))})
        End Using
    End Sub
End Class
