' Lays out a caller-supplied list of images, with optional text labels, onto printed pages, shows
' the pages as preview panels, prints them and saves them as numbered image files. The constructor
' reads layout definitions from an embedded text resource into Layouts and matches one page-size
' group to the printer paper. Init stores the images and calls SelectLayout, which first builds
' page bitmaps into imgPages and then creates one preview panel per bitmap with PlacePanels. Page
' bitmaps are built in stages: slot rectangles in inches go into layBounds, fitted image and label
' rectangles go into imgBounds and lblBounds and are then scaled by DPIX/DPIY, and drawing happens
' last. Printing rebuilds the same bounds at 300 pixels per inch and renders a single page for
' each PrintPage event. Option Compare Text makes the = , <> and Select Case string tests in this
' class case-insensitive, including the menu-text checks.
Option Compare Text

Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports System.IO
Imports System.Math
Imports General

Public Class Composite_Print_Standard

#Region "Variables"

    ''' <summary>
    ''' Composite tiles the multi-block layouts of the matched page size and repeats them on every
    ''' page, Simple tiles one rectangle size from the "s" group across the page, and FullPage uses
    ''' a single rectangle the size of the page; Generate chooses one from the clicked menu item.
    ''' </summary>
    Private Enum LayoutTypeEnum
        Composite
        Simple
        FullPage
    End Enum

    ' Layout to show on screen at some point in time
    Private LayoutType As LayoutTypeEnum = LayoutTypeEnum.Composite

    ' This is needed for full page images
    Private layOnPage As Integer

    ' The DPI at which images are being generated. It can differ from 50 DPI
    ' If the user wants to export images to a file.
    Private DPIX As Double = 50
    ''' <summary>
    ''' Both DPI values are reset to 50 times ZoomFactor on every preview generation, and to 300
    ''' just before printing.
    ''' </summary>
    Private DPIY As Double = 50

    ' User defined zoom factor, necessary in case of file export at higher DPIs
    Private ZoomFactor As Double = 1.0
    ''' <summary>
    ''' Used only to build the layout menu text; 2.54 turns inches into centimetres, so a 4 inch
    ''' side is shown as "10.2".
    ''' </summary>
    Private UnitFactor As Double = 1.0
    ''' <summary>
    ''' Key into Layouts whose "WxH" matches the paper; LoadPageSize sets it to Nothing when no key
    ''' matches, and in that case it forces FullPage.
    ''' </summary>
    Private SelectedPageSize As String = "8x11"
    ''' <summary>
    ''' Key of the simple layouts, which are offered whatever the paper size is.
    ''' </summary>
    Private SimplePageSize As String = "s"
    ''' <summary>
    ''' Page width and height in inches, taken from the paper size in hundredths of an inch and
    ''' swapped for landscape.
    ''' </summary>
    Private PageW As Double = 8
    Private PageH As Double = 11
    Private SelectedPage As Integer

    ''' <summary>
    ''' Index given to the last SelectLayout call; -1 means no layout has been chosen yet, so Init
    ''' starts at 0. For Composite it is the menu position, for Simple an index into Layouts("s"),
    ''' and for FullPage the value 1000.
    ''' </summary>
    Private SelectedLayout As Integer = -1

    ''' <summary>
    ''' The caller's images; AutoRotate turns these bitmaps in place, and Rotated records which ones
    ''' it turned.
    ''' </summary>
    Private ImgList As List(Of Image)
    ''' <summary>
    ''' One label per image, read with the same index as ImgList.
    ''' </summary>
    Private lblList As List(Of String)

    ''' <summary>
    ''' Height in inches kept free under each slot for its label; it is added to the row pitch and
    ''' to the overlap test in AdjustLabelsSpaces.
    ''' </summary>
    Private lblHeight As Double = 0.2

    ' This is the base font size at 50 DPI. With this setting a font with with a height of 3mm height is displayed
    ' on screen at 50 DPI. In case of generating images at higher DPI's, the font size will increase accordingly,
    ' say with the same relative vertical height as on screen
    Private fntBaseHeight As Double = 0.12

    ''' <summary>
    ''' Labels are drawn only when this flag and lblView are both True.
    ''' </summary>
    Private lblLoaded As Boolean = False

    ''' <summary>
    ''' Mirrors the label check box on the toolbar.
    ''' </summary>
    Private lblView As Boolean = False

    ''' <summary>
    ''' BestFitMode and CropToFitMode are switched as a pair by their menu handlers, so that only
    ''' one of them is True after any click.
    ''' </summary>
    Private BestFitMode As Boolean = True
    ''' <summary>
    ''' Scale in inches per image pixel from the last best-fit calculation in imgPlace.
    ''' </summary>
    Private BestFactor As Double
    Private CropToFitMode As Boolean = False
    ''' <summary>
    ''' Scale from the last crop calculation in imgPlace, chosen so the image covers the whole slot.
    ''' </summary>
    Private CropFactor As Double

    Private AutoRotateMode As Boolean = False
    ''' <summary>
    ''' Has the same count and order as ImgList; True marks a bitmap that was turned 90 degrees and
    ''' must be turned back by DeRotate.
    ''' </summary>
    Private Rotated As New List(Of Boolean)

    ''' <summary>
    ''' Page-size key mapped to the layouts read from the resource. Support splits the keys into two
    ''' numbers on "x", and the key "s" holds the simple layouts.
    ''' </summary>
    Private Layouts As New Dictionary(Of String, List(Of LayoutDataStruct))

    ''' <summary>
    ''' Slot rectangles in inches; for Composite this list holds one page of slots, and for Simple
    ''' and FullPage it holds one slot per image.
    ''' </summary>
    Private layBounds As List(Of RectangleF)
    ''' <summary>
    ''' Fitted image rectangles, kept in inches until they are multiplied by DPIX/DPIY in place.
    ''' </summary>
    Private imgBounds As List(Of RectangleF)
    ''' <summary>
    ''' Page number of each image, filled only by GenerateSimplePanels and used there to close each
    ''' page.
    ''' </summary>
    Private imgPageNr As List(Of Integer)
    ''' <summary>
    ''' Label strips under each slot, scaled to pixels only when labels are loaded.
    ''' </summary>
    Private lblBounds As List(Of RectangleF)
    ''' <summary>
    ''' Rendered page bitmaps, one per page; they are disposed whenever the pages are built again.
    ''' </summary>
    Private imgPages As List(Of Image)

    Private pnlPages As List(Of Panel)
    Private pnlShadows As List(Of Panel)

    ''' <summary>
    ''' Padding in inches between slots and between preview panels; it is zero here, so slots and
    ''' panels touch.
    ''' </summary>
    Private PadX As Double = 0
    Private PadY As Double = 0

    ''' <summary>
    ''' Menu item chosen last; Generate reads its text and Tag.
    ''' </summary>
    Private curLayoutMenu As ToolStripMenuItem = Nothing

#End Region

#Region "Constructor"

    ''' <summary>
    ''' LoadLayout must run before LoadPageSize, because LoadPageSize matches the paper against the
    ''' keys of Layouts and builds the menu from Layouts("s").
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        LoadLayout()
        LoadPageSize()

        Dim res As Integer = 0
        ' ResizeImage uses this converter for every image that is drawn, so it must exist before
        ' any page is generated.
        imgConverter = New ConverterDLL.Converter(res)

    End Sub

#End Region

#Region "Load Pagesize"

    ''' <summary>
    ''' PaperSize reports hundredths of an inch, so dividing by 100 gives inches; for example, 850 x
    ''' 1100 becomes 8.5 x 11.
    ''' </summary>
    Private Sub LoadPageSize()

        If docPrint.DefaultPageSettings.Landscape = False Then
            PageW = docPrint.DefaultPageSettings.PaperSize.Width / 100
            PageH = docPrint.DefaultPageSettings.PaperSize.Height / 100
        Else
            PageW = docPrint.DefaultPageSettings.PaperSize.Height / 100
            PageH = docPrint.DefaultPageSettings.PaperSize.Width / 100
        End If

        ' First we add all layouts that specified for the given size 
        ' (they have absolute sizes given in the layout file)
        Dim Enumerator As System.Collections.IDictionaryEnumerator
        Enumerator = Layouts.GetEnumerator()

        ' Cleared first so that paper with no matching key leaves Nothing, which the next test
        ' turns into FullPage; when several keys match, the last one enumerated wins.
        SelectedPageSize = Nothing

        While Enumerator.MoveNext()
            ' "s" is skipped because it has no "x" part for Support to split.
            If Enumerator.Key <> "s" Then ' not the simple layouts
                If Support(Enumerator.Key) = True Then
                    SelectedPageSize = Enumerator.Key
                End If
            End If
        End While

        If SelectedPageSize Is Nothing Then
            LayoutType = LayoutTypeEnum.FullPage
        End If

        ' Rebuilding the menu removes the old items, so no item is checked afterwards.
        layToMenu(SelectedPageSize)

    End Sub

#End Region

#Region "Update Layout DropDown"

    ''' <summary>
    ''' Fills the layout dropdown in this order: the composite items of the given key, a separator,
    ''' "Full Page Images", a separator, and then the simple items. Composite items come first, so
    ''' their dropdown position equals their index in Layouts(index), and Generate depends on that.
    ''' Each simple item's Tag holds its index in Layouts("s").
    ''' </summary>
    Private Sub layToMenu(ByVal index As String)

        tlbLayout.DropDownItems.Clear()

        Dim x As LayoutDataStruct

        If index Is Nothing = False Then
            For Each x In Layouts(index)
                tlbLayout.DropDownItems.Add(XName(x))
            Next
            tlbLayout.DropDownItems.Add(New ToolStripSeparator())
        End If

        tlbLayout.DropDownItems.Add("Full Page Images")
        tlbLayout.DropDownItems.Add(New ToolStripSeparator())

        For i As Integer = 0 To Layouts("s").Count - 1
            tlbLayout.DropDownItems.Add(SName(Layouts("s")(i).SimpleLayout))
            tlbLayout.DropDownItems(tlbLayout.DropDownItems.Count - 1).Tag = i
        Next

    End Sub

#End Region

#Region "Re-generate menu text"

    ''' <summary>
    ''' Builds one "(count)WxH" part for each block, with at most one decimal; for example, a block
    ''' of 2 images of 4 x 6 inches gives "(2)4x6", or "(2)10.2x15.2" in centimetres.
    ''' </summary>
    Private Function XName(ByVal x As LayoutDataStruct) As String

        Dim B As LayoutBlock
        Dim res As String = Nothing

        For Each B In x.LayoutSet

            Dim wt As String = String.Format("{0:0.#}", (B.RectangleWidth * UnitFactor))
            Dim ht As String = String.Format("{0:0.#}", (B.RectangleHeight * UnitFactor))

            res &= "(" & B.ImageNumber & ")" & wt & "x" & ht

        Next

        Return res

    End Function

    ''' <summary>
    ''' Gives text such as "3.5x5 Images"; the word "Images" is what Generate uses to recognise a
    ''' simple layout item.
    ''' </summary>
    Private Function SName(ByVal x As SimpleLayoutBlock) As String

        Dim w As String = String.Format("{0:0.#}", (x.RectangleWidth * UnitFactor))
        Dim h As String = String.Format("{0:0.#}", (x.RectangleHeight * UnitFactor))
        Dim res As String = w & "x" & h & " Images"

        Return res

    End Function

#End Region

#Region "Check if supported"

    ''' <summary>
    ''' Both sides of the key are converted to whole numbers, and each must be within less than one
    ''' inch of the page. For example, A4 at 8.27 x 11.69 inches and Letter at 8.5 x 11 both match
    ''' "8x11".
    ''' </summary>
    Private Function Support(ByVal key As String) As Boolean

        Dim res As Boolean = False

        Dim w As Integer
        Dim h As Integer
        Dim sides As String() = key.Split("x"c)
        w = sides(0)
        h = sides(1)

        If Abs(PageW - w) < 1 AndAlso Abs(PageH - h) < 1 Then
            res = True
        End If

        Return res

    End Function

#End Region

#Region "Layout Generaton on Load"

    ''' <summary>
    ''' Each line of the embedded resource is parsed into one LayoutDataStruct, its blocks are
    ''' spread apart so labels fit, and it is filed under its PageSize.
    ''' </summary>
    Private Sub LoadLayout()

        ' Get all layout from file
        Dim thisAssembly As Reflection.Assembly
        Dim aStream As Stream
        Dim sr As StreamReader

        thisAssembly = System.Reflection.Assembly.GetExecutingAssembly()
        aStream = thisAssembly.GetManifestResourceStream("CPrint.layout.txt")
        sr = New StreamReader(aStream)

        Do While Not sr.EndOfStream
            Dim s As String = sr.ReadLine
            If s Is Nothing = False Then

                Dim res As LayoutDataStruct = New LayoutDataStruct(s)

                ' Check whether all labels stick out over the paper
                ' if not, then move the image rectangles upward accordingly
                res = AdjustLabelsSpaces(res)

                ' Add Pagesize to dictionary if not already existing
                If Layouts.ContainsKey(res.PageSize) = False Then
                    Layouts.Add(res.PageSize, New List(Of LayoutDataStruct))
                End If

                ' Add Layout list to layout dictionary
                Layouts(res.PageSize).Add(res)

            End If
        Loop
        sr.Close()

    End Sub

    ''' <summary>
    ''' Pushes blocks down until no block's image rows plus their label strips run into a block
    ''' below it that overlaps it horizontally. After each push the scan starts again, because the
    ''' moved block may now overlap another one; the loop ends after a full pass with no change.
    ''' </summary>
    Private Function AdjustLabelsSpaces(ByVal layout As LayoutDataStruct) As LayoutDataStruct

        If layout.IsSimpleLayout = True Then Return layout

        Dim b1 As LayoutBlock
        Dim b2 As LayoutBlock

        Dim Adjusted As Boolean = True

        While Adjusted

            Adjusted = False

            For i As Integer = 0 To layout.LayoutSet.Count - 1

                b1 = layout.LayoutSet(i)

                ' Number of rows, rounded up; for example, 5 images at 2 per line give (4 \ 2) + 1
                ' = 3 rows.
                Dim y1 As Integer = (b1.ImageNumber - 1) \ b1.ImagesPerLine + 1
                Dim y1min As Double = b1.Y
                ' Bottom of the block including its labels; for example, 1 row of 3 inch slots at
                ' Y 0 ends at 3.2.
                Dim y1max As Double = y1min + y1 * (b1.RectangleHeight + lblHeight)
                Dim x1min As Double = b1.X
                Dim x1max As Double = x1min + b1.ImagesPerLine * b1.RectangleWidth

                For j As Integer = 0 To layout.LayoutSet.Count - 1

                    If i <> j Then

                        b2 = layout.LayoutSet(j)

                        Dim y2 As Integer = (b2.ImageNumber - 1) \ b2.ImagesPerLine + 1
                        Dim y2min As Double = b2.Y
                        Dim y2max As Double = y2min + y2 * (b2.RectangleHeight + lblHeight)
                        Dim x2min As Double = b2.X
                        Dim x2max As Double = x2min + b2.ImagesPerLine * b2.RectangleWidth

                        ' Only a block that starts strictly lower is pushed, so two blocks with
                        ' the same Y are left alone.
                        If y1min < y2min AndAlso y1max > y2min AndAlso x2min < x1max AndAlso x2max > x1min Then

                            Adjusted = True
                            ' Moves the lower block down by the overlap; in the example above, a
                            ' block at Y 3 goes to 3.2.
                            b2.Y = b2.Y + (y1max - y2min)
                            ' The moved block is stored back in the list so that the next pass and
                            ' the caller see its new Y.
                            layout.LayoutSet(j) = b2

                            Exit For

                        End If

                    End If

                Next

                If Adjusted = True Then
                    Exit For
                End If

            Next

        End While

        ' Return modified layout
        Return layout

    End Function

#End Region

#Region "Viewing Labels"

    ''' <summary>
    ''' The setter goes through the check box and its click handler, so the toolbar, lblView and the
    ''' preview all change together.
    ''' </summary>
    Public Property ViewLabels() As Boolean
        Get
            Return lblView
        End Get

        Set(value As Boolean)
            tlbCheckLBL.Checked = value
            tlbCheckLBL_Click(Nothing, Nothing)
        End Set
    End Property

#End Region

#Region "PageSetup Settings"

    Private pgSettings As New PageSettings

    ''' <summary>
    ''' The getter reads from the page setup dialog, and the setter gives the settings to docPrint
    ''' and then binds the dialog to that document.
    ''' </summary>
    Public Property PrinterSettings() As Drawing.Printing.PrinterSettings
        Get
            Return dlgPageSetup.PrinterSettings
        End Get

        Set(value As Drawing.Printing.PrinterSettings)
            docPrint.PrinterSettings = value
            dlgPageSetup.Document = docPrint
        End Set
    End Property

#End Region

#Region "Generate Panels"

    ''' <summary>
    ''' Does nothing until Register has accepted a key. A list of new images gets a fresh Rotated
    ''' list with one False for each image.
    ''' </summary>
    Public Sub Init(ByVal _imglist As List(Of Image), _
                    Optional ByVal ResetLayout As Boolean = False)

        If Registered = False Then
            Return
        End If

        ' The previous images get their own orientation back before they are let go.
        If ImgList IsNot Nothing Then DeRotate()
        ImgList = _imglist
        Rotated.Clear()
        ' This overload has no labels, so none are drawn until the other overload runs again.
        lblLoaded = False

        For I As Integer = 0 To ImgList.Count - 1
            Rotated.Add(False)
        Next

        Dim iMenu As ToolStripMenuItem

        ' Item 0 is always a menu item, because layToMenu adds a menu item before any separator:
        ' the first composite layout, or "Full Page Images" when there is none.
        iMenu = tlbLayout.DropDownItems.Item(0)
        iMenu.Checked = True

        cpTool.Enabled = True

        ' Keeps the current layout and LayoutType when called again, unless the caller asks for a
        ' reset or nothing was chosen before.
        If SelectedLayout < 0 OrElse ResetLayout = True Then
            SelectLayout(0)
        Else
            SelectLayout(SelectedLayout)
        End If

    End Sub

    ''' <summary>
    ''' lblList must have an entry for every image, because drawing reads lblList(I) for each image
    ''' index.
    ''' </summary>
    Public Sub Init(ByVal _imglist As List(Of Image), _
                    ByVal _lbllist As List(Of String), _
                    Optional ByVal ResetLayout As Boolean = False)

        If Registered = False Then
            Return
        End If

        If ImgList IsNot Nothing Then DeRotate()
        ImgList = _imglist
        Rotated.Clear()
        ' Labels can only be shown after this overload has run, because the other Init leaves
        ' lblList unset and lblLoaded False.
        lblList = _lbllist

        lblLoaded = True

        For I As Integer = 0 To ImgList.Count - 1
            Rotated.Add(False)
        Next

        Dim iMenu As ToolStripMenuItem

        iMenu = tlbLayout.DropDownItems.Item(0)
        iMenu.Checked = True

        cpTool.Enabled = True

        If SelectedLayout < 0 OrElse ResetLayout = True Then
            SelectLayout(0)
        Else
            SelectLayout(SelectedLayout)
        End If

    End Sub

    ''' <summary>
    ''' An empty image list produces no page bitmaps and no panels, so the preview becomes blank.
    ''' </summary>
    Public Sub Clear()

        If Registered = False Then
            Return
        End If

        Init(New List(Of Image))

    End Sub

#End Region

#Region "Selecting Layout and generating the layout based on an number"

    ''' <summary>
    ''' Adds the slots of every block, block by block, to layBounds; the caller must clear layBounds
    ''' first, because the count becomes the number of slots per page.
    ''' </summary>
    Private Sub GenerateSelectedLayout(ByVal mLayout As LayoutDataStruct)

        For I As Integer = 0 To mLayout.LayoutSet.Count - 1
            GenerateRectangle(mLayout.LayoutSet(I))
        Next

    End Sub

#End Region

#Region "generate multiple rectangles per layout block"

    ''' <summary>
    ''' Slots are offset by a 0.1 inch margin, and the row pitch includes lblHeight so the label
    ''' fits under each row; for example, X 0.5 and width 3 put the second column at 0.1 + 0.5 + 3 =
    ''' 3.6.
    ''' </summary>
    Private Sub GenerateRectangle(ByVal data As LayoutBlock)

        Dim perLine As Integer = data.ImagesPerLine
        ' The rows are rounded up, 5 images at 2 per line give 3 rows, and the last row holds
        ' only the images that are left.
        Dim perColumn As Integer = (data.ImageNumber - 1) \ data.ImagesPerLine + 1

        For y As Integer = 0 To perColumn - 1

            For x As Integer = 0 To perLine - 1

                Dim num As Integer = y * perLine + x
                If num >= data.ImageNumber Then Exit For

                layBounds.Add(New RectangleF(0.1 + data.X + (data.RectangleWidth + PadX) * x, _
                                             0.1 + data.Y + (data.RectangleHeight + PadY + lblHeight) * y, _
                                             data.RectangleWidth, _
                                             data.RectangleHeight))

            Next
        Next

    End Sub

#End Region

#Region "Click on the layout button and call the sub for selecting layout"

    ''' <summary>
    ''' Only the value 1000, meaning full page, is handled: it finds that menu item and runs the
    ''' click handler for it.
    ''' </summary>
    Private Sub ClickLayoutButton(ByVal layout As Integer)

        If layout = 1000 Then
            For i As Integer = 0 To tlbLayout.DropDownItems.Count - 1
                If tlbLayout.DropDownItems(i).GetType.Equals(GetType(ToolStripMenuItem)) Then
                    Dim iMenu As ToolStripMenuItem = tlbLayout.DropDownItems(i)
                    If iMenu.Text = "Full Page Images" Then
                        tlLayout_DropDownItemClicked(iMenu, New ToolStripItemClickedEventArgs(iMenu))
                        Exit For
                    End If
                End If
            Next

        End If

    End Sub

    Private Sub tlLayout_DropDownItemClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles tlbLayout.DropDownItemClicked

        ' Separators and other non-menu items are ignored, and clicking the item that is already
        ' checked does not rebuild the pages.
        If e.ClickedItem.GetType Is GetType(ToolStripMenuItem) = False Then Exit Sub

        Dim iMenu As ToolStripMenuItem = CType(e.ClickedItem, ToolStripDropDownItem)

        If iMenu.Checked = False Then

            For i As Integer = 0 To tlbLayout.DropDownItems.Count - 1
                If tlbLayout.DropDownItems(i).GetType.Equals(GetType(ToolStripMenuItem)) Then
                    Dim x As ToolStripMenuItem = tlbLayout.DropDownItems(i)
                    x.Checked = False
                End If
            Next

            iMenu.Checked = True
            curLayoutMenu = iMenu
            tlbLayout.HideDropDown()

            Generate()

        End If

    End Sub

    ''' <summary>
    ''' The full-page test must come first, because "Full Page Images" also contains "Images" and
    ''' would otherwise be taken as a simple layout.
    ''' </summary>
    Private Sub Generate()

        If curLayoutMenu.Text = "Full Page Images" Then
            LayoutType = LayoutTypeEnum.FullPage
            SelectLayout(1000)
        Else
            If curLayoutMenu.Text <> "" AndAlso curLayoutMenu.Text.IndexOf("Images") >= 0 Then
                LayoutType = LayoutTypeEnum.Simple
                ' Tag holds the index in Layouts("s") that layToMenu stored.
                SelectLayout(curLayoutMenu.Tag)
                Return
            End If
            ' The composite index is the menu position, which matches the list index because
            ' layToMenu adds composite items first.
            Dim index As Integer = tlbLayout.DropDownItems.IndexOf(curLayoutMenu)
            LayoutType = LayoutTypeEnum.Composite
            SelectLayout(index)
        End If

    End Sub

#End Region

#Region "AutoRotate"

    ''' <summary>
    ''' For each image it works out the largest scale that fits the image into its slot, first as
    ''' the image is and then turned a quarter turn, and it rotates the bitmap when the turned
    ''' version fits larger. For example, a 4 x 6 slot with a 3000 x 2000 image gives 0.00133
    ''' unturned and 0.002 turned, so the image is rotated. It must run after layBounds is built and
    ''' before imgPlace, so that the fitted bounds use the turned size.
    ''' </summary>
    Private Sub AutoRotate()

        If LayoutType = LayoutTypeEnum.Simple OrElse LayoutType = LayoutTypeEnum.FullPage Then
            For I As Integer = 0 To ImgList.Count - 1
                ' Calculate best fit ratio's for both landscape and portrait
                Dim lw, lh As Double
                Dim iw, ih As Double
                Dim f1, f2 As Double
                lw = layBounds(I).Width
                lh = layBounds(I).Height
                iw = ImgList(I).Width
                ih = ImgList(I).Height
                If lw / iw < lh / ih Then
                    f1 = lw / iw
                Else
                    f1 = lh / ih
                End If
                iw = ImgList(I).Height
                ih = ImgList(I).Width
                If lw / iw < lh / ih Then
                    f2 = lw / iw
                Else
                    f2 = lh / ih
                End If

                ' If portrait fits better, then rotate
                If f2 > f1 Then
                    ImgList(I).RotateFlip(RotateFlipType.Rotate90FlipNone)
                    Rotated(I) = True
                End If
            Next
        Else
            For I As Integer = 0 To ImgList.Count - 1
                ' Calculate best fit ratio's for both landscape and portrait
                Dim lw, lh As Double
                Dim iw, ih As Double
                Dim f1, f2 As Double
                lw = layBounds(I Mod layBounds.Count).Width
                lh = layBounds(I Mod layBounds.Count).Height
                iw = ImgList(I).Width
                ih = ImgList(I).Height
                If lw / iw < lh / ih Then
                    f1 = lw / iw
                Else
                    f1 = lh / ih
                End If
                iw = ImgList(I).Height
                ih = ImgList(I).Width
                If lw / iw < lh / ih Then
                    f2 = lw / iw
                Else
                    f2 = lh / ih
                End If

                ' If portrait fits better, then rotate
                If f2 > f1 Then
                    ImgList(I).RotateFlip(RotateFlipType.Rotate90FlipNone)
                    Rotated(I) = True
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Turns back every image that AutoRotate turned, so the next pass starts from the original
    ''' orientation and no image is turned twice.
    ''' </summary>
    Private Sub DeRotate()
        For I As Integer = 0 To ImgList.Count - 1
            If Rotated(I) = True Then
                Rotated(I) = False
                ImgList(I).RotateFlip(RotateFlipType.Rotate270FlipNone)
            End If
        Next
    End Sub

    ''' <summary>
    ''' RotateFlip already swaps the bitmap's own Width and Height, so swapping again here gives the
    ''' size the image had before it was turned.
    ''' </summary>
    Private Function GetImageSize(ByVal index As Integer) As SizeF
        Dim res As SizeF
        If Rotated(index) = True Then
            res.Width = ImgList(index).Height
            res.Height = ImgList(index).Width
        Else
            res.Width = ImgList(index).Width
            res.Height = ImgList(index).Height
        End If
        Return res
    End Function

#End Region

#Region "Main Sub for Selecting a layout"

    ''' <summary>
    ''' Does nothing while the control is hidden or has no images; otherwise it records the index so
    ''' that later changes (zoom, font, fit, labels) can rebuild the same layout.
    ''' </summary>
    Private Sub SelectLayout(ByVal index As Integer)

        If Me.Visible = False Then Return

        If ImgList Is Nothing Then Exit Sub

        SelectedLayout = index

        GeneratePages(index)

        PlacePanels()

    End Sub

    Private Sub GeneratePages(ByVal index As Integer)

        If LayoutType = LayoutTypeEnum.Simple OrElse LayoutType = LayoutTypeEnum.FullPage Then
            GenerateSimplePanels(index)
        Else
            GeneratePanels(index)
        End If

    End Sub

    ''' <summary>
    ''' Builds the page bitmaps for Simple and FullPage layouts. It lays the slots out in a grid
    ''' that moves to a new row and then to a new page when the next slot would not fit, and gives
    ''' each image its page number. It then fits, scales and draws each image, starting a new bitmap
    ''' when the page number goes up.
    ''' </summary>
    Private Sub GenerateSimplePanels(ByVal index As Integer)

        layBounds = New List(Of RectangleF)
        imgBounds = New List(Of RectangleF)
        imgPageNr = New List(Of Integer)
        lblBounds = New List(Of RectangleF)
        ' The old bitmaps and panels are disposed before their lists are replaced, because each
        ' one holds a full-page bitmap or a control.
        If imgPages IsNot Nothing Then imgPages.ForEach(Sub(pg) pg.Dispose())
        imgPages = New List(Of Image)
        If pnlPages IsNot Nothing Then pnlPages.ForEach(Sub(pn) pn.Dispose())
        pnlPages = New List(Of Panel)
        pnlShadows = New List(Of Panel)

        pnlMain.Controls.Clear()
        Application.DoEvents()

        ' The dialog is created even when it is not shown, so that the progress updates below need
        ' no checks; it is closed at the end. The bar runs through 20-40 for bounds, 40-60 for
        ' scaling, 60-80 for drawing, and PlacePanels fills 80-100.
        Dim ProgWin As dlgProgress = New dlgProgress

        If ShowProgressWindow = True Then

            ProgWin.StartPosition = FormStartPosition.Manual
            ProgWin.Location = New Point(CInt((Me.Width - ProgWin.Width) / 2 + Me.PointToScreen(New Point(0, 0)).X), _
                                         CInt((Me.Height - ProgWin.Height) / 2 + Me.PointToScreen(New Point(0, 0)).Y))
            ProgWin.Size = New Size(233, 67)
            ProgWin.Show()

        End If

        ' Put rotated images back to normal
        DeRotate()

        ' Find the simple layout required
        Dim mLayout As SimpleLayoutBlock
        If LayoutType = LayoutTypeEnum.Simple Then
            mLayout = Layouts(SimplePageSize)(index).SimpleLayout
        ElseIf LayoutType = LayoutTypeEnum.FullPage Then
            ' A full-page slot is the whole page, so the grid below gives one image per page.
            mLayout = New SimpleLayoutBlock
            mLayout.RectangleWidth = PageW
            mLayout.RectangleHeight = PageH
        End If

        Dim h As Double = mLayout.RectangleHeight
        Dim w As Double = mLayout.RectangleWidth

        Dim y As Double = 0
        Dim x As Double = 0

        Dim page As Integer = 0

        ' Walking the grid on an 8.5 x 11 page with 4 x 6 slots: image 0 goes at (0,0) and image 1
        ' at (4,0); the third slot would end at 12 inches, so the grid moves to row 1; row 1 would
        ' end at 6.2 + 6 = 12.2 inches, so it goes back to row 0 of the next page. The page
        ' therefore holds 2 images.
        For I As Integer = 0 To ImgList.Count - 1

            layBounds.Add(New RectangleF(x * (w + PadX), y * (h + PadY + lblHeight), w, h))

            x = x + 1
            If (x * (w + PadX) + w) > PageW Then
                x = 0
                y = y + 1
            End If

            ' This partially controls the page numbering
            imgPageNr.Add(page)
            If (y * (h + PadY + lblHeight) + h) > PageH Then
                y = 0
                page = page + 1
            End If

        Next

        ' Every page holds as many images as the first, which GenerateCurrentPage uses to group
        ' images for printing.
        layOnPage = imgPageNr.LastIndexOf(0) + 1

        If AutoRotateMode Then AutoRotate()

        For I As Integer = 0 To ImgList.Count - 1
            ' imgPlace gets the current bitmap size, which AutoRotate may already have swapped.
            imgBounds.Add(imgPlace(layBounds(I), _
                ImgList(I).Width, ImgList(I).Height))

            lblBounds.Add(lblPlace(layBounds(I)))
            ProgWin.ProgressBar1.Value = 20 + 20 * ((I + 1) / ImgList.Count)
        Next

        ' 50 pixels per inch times the zoom; an export at 300 DPI sets the zoom to 6, so a Letter
        ' page becomes 2550 x 3300 pixels.
        DPIX = 50 * ZoomFactor
        DPIY = 50 * ZoomFactor

        For I As Integer = 0 To imgBounds.Count - 1

            Dim x1 As RectangleF = imgBounds(I)
            x1.X = (x1.X * DPIX)
            x1.Y = (x1.Y * DPIY)
            x1.Width = (x1.Width * DPIX)
            x1.Height = (x1.Height * DPIY)
            imgBounds(I) = x1

            ' Label rectangles stay in inches when no labels are loaded, but they are never drawn
            ' in that case.
            If lblLoaded = True Then
                Dim x2 As RectangleF = lblBounds(I)
                x2.X = (x2.X * DPIX)
                x2.Y = (x2.Y * DPIY)
                x2.Width = (x2.Width * DPIX)
                x2.Height = (x2.Height * DPIY)
                lblBounds(I) = x2
            End If

            ProgWin.ProgressBar1.Value = 40 + 20 * ((I + 1) / imgBounds.Count)

        Next

        Dim bm As Bitmap = New Bitmap(CInt(DPIX * PageW), CInt(DPIY * PageH), Drawing.Imaging.PixelFormat.Format24bppRgb)
        Dim gr As Graphics
        gr = Graphics.FromImage(bm)
        gr.Clear(Color.White)

        Dim cnt = 0

        For I As Integer = 0 To ImgList.Count - 1

            ' In crop mode imgPlace keeps one side of the slot and makes the other side larger.
            ' The side that matches shows which way the image overflows, cd is half the overflow
            ' so the visible part is centred, and CF turns the visible window into source pixels.
            ' For example, a 200 x 300 pixel slot and a 1000 x 1000 image give a fitted size of
            ' 300 x 300, CF 3.33, and a source of (167, 0, 667, 1000).
            If CropToFitMode Then

                ' Crop
                Dim x4 As RectangleF = layBounds(I)
                x4.X = (x4.X * DPIX)
                x4.Y = (x4.Y * DPIY)
                x4.Width = (x4.Width * DPIX)
                x4.Height = (x4.Height * DPIY)

                Dim CF As Double
                Dim x5 As RectangleF
                ' The exact equality holds because imgPlace copies one slot side unchanged and
                ' both values are multiplied by the same DPI.
                If imgBounds(I).Width = x4.Width Then
                    CF = ImgList(I).Width / imgBounds(I).Width
                    Dim cd As Double = Abs(imgBounds(I).Height - x4.Height) / 2
                    x5 = New RectangleF(0, cd, x4.Width, x4.Height)
                ElseIf imgBounds(I).Height = x4.Height Then
                    CF = ImgList(I).Height / imgBounds(I).Height
                    Dim cd As Double = Abs(imgBounds(I).Width - x4.Width) / 2
                    x5 = New RectangleF(cd, 0, x4.Width, x4.Height)
                End If

                x5.X = (x5.X * CF)
                x5.Y = (x5.Y * CF)
                x5.Width = (x5.Width * CF)
                x5.Height = (x5.Height * CF)

                DrawImage(gr, ImgList(I), x4, x5)

            End If

            If BestFitMode Then

                ' Draw the image
                DrawImage(gr, ImgList(I), imgBounds(I))

            End If

            ' Draw the label
            If lblView AndAlso lblLoaded Then
                ' The font is built from DPIY, so the labels grow with the zoom and the export
                ' DPI; Using disposes it after each label.
                Using lblFont As Font = GenLblFont(CInt(DPIY))
                    gr.DrawString(lblList(I), lblFont, Brushes.Black, lblBounds(I))
                End Using
            End If

            ' A page is closed when the next image carries a higher page number.
            If I < imgBounds.Count - 1 AndAlso imgPageNr(I + 1) > imgPageNr(I) Then

                ' cnt counts the images on the page that is open; when it is not zero after the
                ' loop, the last bitmap has content and is kept, and otherwise it is disposed.
                cnt = 0

                gr.Dispose()
                imgPages.Add(bm)
                bm = New Bitmap(CInt(DPIX * PageW), CInt(DPIY * PageH), Drawing.Imaging.PixelFormat.Format24bppRgb)
                gr = Graphics.FromImage(bm)
                gr.Clear(Color.White)
            Else
                cnt = cnt + 1
            End If

            ProgWin.ProgressBar1.Value = 60 + 20 * ((I + 1) / ImgList.Count)

        Next

        gr.Dispose()
        If cnt <> 0 Then imgPages.Add(bm) Else bm.Dispose()

        ProgWin.Close()

    End Sub

    Private Sub GeneratePanels(ByVal index As Integer)

        layBounds = New List(Of RectangleF)
        imgBounds = New List(Of RectangleF)
        lblBounds = New List(Of RectangleF)
        If imgPages IsNot Nothing Then imgPages.ForEach(Sub(pg) pg.Dispose())
        imgPages = New List(Of Image)

        ' Put rotated images back to normal
        DeRotate()

        Application.DoEvents()

        Dim ProgWin As dlgProgress = New dlgProgress

        If ShowProgressWindow = True Then

            ProgWin.StartPosition = FormStartPosition.Manual
            ProgWin.Location = New Point(CInt((Me.Width - ProgWin.Width) / 2 + Me.PointToScreen(New Point(0, 0)).X), _
                                         CInt((Me.Height - ProgWin.Height) / 2 + Me.PointToScreen(New Point(0, 0)).Y))
            ProgWin.Size = New Size(233, 67)
            ProgWin.Show()

        End If

        ' Needs SelectedPageSize; when it is Nothing, LoadPageSize has already switched to
        ' FullPage.
        GenerateSelectedLayout(Layouts(SelectedPageSize)(index))
        ProgWin.ProgressBar1.Value = 20

        ' Generated the actual layout based on the number of rectangles 
        ' The screen coordinates are in DPIX and DPIY where an A4 sheet is 414 pixels wide and 584 pixels high
        ' It would thus be best to load images at 300 DPI, in that way A4 would be roughly 2500 x 3500 pixels and
        ' would best fit in the screen
        ' The DPIX and DPIY values are modified for image display with the zoom factor applied for generating 
        ' images to file.

        If AutoRotateMode Then AutoRotate()

        ' First we calculate the image bounds which is the bounds of the images 
        ' if they would be drawn on screen
        For I As Integer = 0 To ImgList.Count - 1
            imgBounds.Add(imgPlace(layBounds(I Mod layBounds.Count), _
                ImgList(I).Width, ImgList(I).Height))

            lblBounds.Add(lblPlace(layBounds(I Mod layBounds.Count)))
            ProgWin.ProgressBar1.Value = 20 + 20 * ((I + 1) / ImgList.Count)
        Next

        DPIX = 50 * ZoomFactor
        DPIY = 50 * ZoomFactor

        For I As Integer = 0 To imgBounds.Count - 1

            Dim x1 As RectangleF = imgBounds(I)
            x1.X = (x1.X * DPIX)
            x1.Y = (x1.Y * DPIY)
            x1.Width = (x1.Width * DPIX)
            x1.Height = (x1.Height * DPIY)
            imgBounds(I) = x1

            If lblLoaded = True Then
                Dim x2 As RectangleF = lblBounds(I)
                x2.X = (x2.X * DPIX)
                x2.Y = (x2.Y * DPIY)
                x2.Width = (x2.Width * DPIX)
                x2.Height = (x2.Height * DPIY)
                lblBounds(I) = x2
            End If

            ProgWin.ProgressBar1.Value = 40 + 20 * ((I + 1) / imgBounds.Count)

        Next

        Dim bm As Bitmap = New Bitmap(CInt(DPIX * PageW), CInt(DPIY * PageH), Drawing.Imaging.PixelFormat.Format24bppRgb)
        Dim gr As Graphics
        gr = Graphics.FromImage(bm)
        gr.Clear(Color.White)

        Dim cnt = 0

        For I As Integer = 0 To ImgList.Count - 1

            ' Draw the label
            If lblView AndAlso lblLoaded Then
                Using lblFont As Font = GenLblFont(CInt(DPIY))
                    gr.DrawString(lblList(I), lblFont, Brushes.Black, lblBounds(I))
                End Using
            End If

            If CropToFitMode Then

                ' Crop
                Dim x4 As RectangleF = layBounds(I Mod layBounds.Count)
                x4.X = (x4.X * DPIX)
                x4.Y = (x4.Y * DPIY)
                x4.Width = (x4.Width * DPIX)
                x4.Height = (x4.Height * DPIY)

                Dim CF As Double
                Dim x5 As RectangleF
                If imgBounds(I).Width = x4.Width Then
                    CF = ImgList(I).Width / imgBounds(I).Width
                    Dim cd As Double = Abs(imgBounds(I).Height - x4.Height) / 2
                    x5 = New RectangleF(0, cd, x4.Width, x4.Height)
                ElseIf imgBounds(I).Height = x4.Height Then
                    CF = ImgList(I).Height / imgBounds(I).Height
                    Dim cd As Double = Abs(imgBounds(I).Width - x4.Width) / 2
                    x5 = New RectangleF(cd, 0, x4.Width, x4.Height)
                End If

                x5.X = (x5.X * CF)
                x5.Y = (x5.Y * CF)
                x5.Width = (x5.Width * CF)
                x5.Height = (x5.Height * CF)

                DrawImage(gr, ImgList(I), x4, x5)

            End If

            If BestFitMode Then

                ' Draw the image
                DrawImage(gr, ImgList(I), imgBounds(I))

            End If

            ' The last slot of the page has been filled, so the bitmap is kept and a new white
            ' page is started.
            If cnt = layBounds.Count - 1 Then
                cnt = 0
                gr.Dispose()
                imgPages.Add(bm)
                bm = New Bitmap(CInt(DPIX * PageW), CInt(DPIY * PageH), Drawing.Imaging.PixelFormat.Format24bppRgb)
                gr = Graphics.FromImage(bm)
                gr.Clear(Color.White)
            Else
                cnt = cnt + 1
            End If

            ProgWin.ProgressBar1.Value = 60 + 20 * ((I + 1) / ImgList.Count)

        Next

        gr.Dispose()
        If cnt <> 0 Then imgPages.Add(bm) Else bm.Dispose()

        ProgWin.Close()

    End Sub

#End Region

#Region "Panel placement"

    ''' <summary>
    ''' Creates one panel per page bitmap, with the panel the same pixel size as the bitmap. When a
    ''' single panel does not fit the width, panels are stacked one per row; otherwise they fill
    ''' rows from left to right. xOffset centres the rows by halving the width left over; for
    ''' example, a 1000 pixel area with 425 pixel panels fits 2 per row and starts them at 75.
    ''' </summary>
    Private Sub PlacePanels()

        If pnlPages IsNot Nothing Then pnlPages.ForEach(Sub(pn) pn.Dispose())
        pnlPages = New List(Of Panel)
        pnlShadows = New List(Of Panel)

        pnlMain.Controls.Clear()

        Application.DoEvents()

        Dim ProgWin As dlgProgress = New dlgProgress

        If ShowProgressWindow = True Then

            ProgWin.StartPosition = FormStartPosition.Manual
            ProgWin.Location = New Point(CInt((Me.Width - ProgWin.Width) / 2 + Me.PointToScreen(New Point(0, 0)).X), _
                                         CInt((Me.Height - ProgWin.Height) / 2 + Me.PointToScreen(New Point(0, 0)).Y))
            ProgWin.Size = New Size(233, 67)
            ProgWin.Show()

        End If

        Dim DisplayArea As Rectangle = pnlMain.DisplayRectangle

        Dim lin As Integer
        Dim x As Integer

        For I As Integer = 0 To imgPages.Count - 1

            Dim p As New Panel

            p.Width = CInt(DPIX * PageW)
            p.Height = CInt(DPIY * PageH)

            If p.Width + 2 * PadX * DPIX > DisplayArea.Width Then
                p.Location = New Point(CInt(PadX * DPIX), _
                                   CInt(PadY * DPIY + I * (p.Height + PadY * DPIY)))

            Else

                ' The leftover width is the display width Mod the panel pitch; \ halves it with
                ' integer division.
                Dim xOffset As Double = ((DisplayArea.Width Mod (p.Width + PadX * DPIX) - PadX * DPIX) \ 2)

                ' Starts a new row when the next panel's right edge would go past the display
                ' width.
                If PadX * DPIX + (p.Width + PadX * DPIX) + x * (p.Width + PadX * DPIX) > DisplayArea.Width Then
                    lin = lin + 1
                    x = 0
                End If

                Dim xLoc As Integer = CInt(PadX * DPIX + x * (p.Width + PadX * DPIX))
                Dim yLoc As Integer = CInt(PadY * DPIY + lin * (p.Height + PadY * DPIY))

                p.Location = New Point(CInt(xOffset + xLoc), _
                                    yLoc)

            End If

            p.BackColor = Color.White
            p.BorderStyle = BorderStyle.FixedSingle

            ' The panel repaints itself from its page bitmap, which is found by the panel's
            ' position in pnlPages.
            AddHandler p.Paint, AddressOf pnlImages_Paint

            pnlPages.Add(p)
            pnlMain.Controls.Add(pnlPages(I))

            x = x + 1

            ProgWin.ProgressBar1.Value = 80 + 20 * ((I + 1) / imgPages.Count)

        Next

        ProgWin.Close()

    End Sub

    ''' <summary>
    ''' Moves the existing panels to fit the new width, with the same row logic as PlacePanels,
    ''' without building the pages again; SuspendLayout and ResumeLayout do all the moves in one
    ''' layout pass.
    ''' </summary>
    Private Sub ResizePlacePanels()

        pnlMain.SuspendLayout()

        Dim lin As Integer
        Dim x As Integer

        For I As Integer = 0 To pnlPages.Count - 1
            Dim p As Panel = pnlPages(I)
            If p.Width + 2 * PadX * DPIX > pnlMain.Width Then
                p.Location = New Point(CInt(PadX * DPIX), _
                                   CInt(PadY * DPIY + I * (p.Height + PadY * DPIY)))
            Else
                Dim xOffset As Double = ((pnlMain.Width Mod (p.Width + PadX * DPIX) - PadX * DPIX) / 2)

                If p.Width + 2 * PadX * DPIX + x * (p.Width + PadX * DPIX) > pnlMain.Width Then
                    lin = lin + 1
                    x = 0
                End If

                Dim xLoc As Integer = CInt(PadX * DPIX + x * (p.Width + PadX * DPIX))
                Dim yLoc As Integer = CInt(PadY * DPIY + lin * (p.Height + PadY * DPIY))

                pnlPages(I).Location = New Point(CInt(xOffset + xLoc), _
                                                 yLoc)

            End If

            x = x + 1
        Next

        pnlMain.ResumeLayout()

    End Sub

#End Region

#Region "Image Placement position and size calculation (in inch)"

    ''' <summary>
    ''' Returns a rectangle at the slot's top-left corner, sized to the image. Best fit uses the
    ''' smaller of the two width and height ratios, so the whole image fits; crop uses the larger
    ''' one, so the image covers the slot and overflows on one side. For example, a 4 x 6 slot and a
    ''' 3000 x 2000 image give 4 x 2.67 for best fit and 9 x 6 for crop. With neither mode set, the
    ''' slot is returned unchanged.
    ''' </summary>
    Private Function imgPlace(ByVal layRectangle As RectangleF,
                              ByVal imgW As Double, ByVal imgH As Double)

        Dim layW As Double
        Dim layH As Double

        Dim res As RectangleF

        res = layRectangle
        layW = layRectangle.Width
        layH = layRectangle.Height

        If BestFitMode Then

            If layW / imgW < layH / imgH Then
                BestFactor = layW / imgW
                layH = BestFactor * imgH
                res.Height = layH
            Else
                BestFactor = layH / imgH
                layW = BestFactor * imgW
                res.Width = layW
            End If

        ElseIf CropToFitMode Then

            If layW / imgW < layH / imgH Then
                CropFactor = layH / imgH
                layW = CropFactor * imgW
                res.Width = layW
            Else
                CropFactor = layW / imgW
                layH = CropFactor * imgH
                res.Height = layH
            End If

        End If

        Return res

    End Function

    ''' <summary>
    ''' A strip lblHeight high, as wide as the slot, directly under it; in best fit it sits under
    ''' the slot, not under the smaller image.
    ''' </summary>
    Private Function lblPlace(ByVal layRectangle As RectangleF)

        Dim res As RectangleF

        res.Height = lblHeight
        res.Width = layRectangle.Width
        res.X = layRectangle.X
        res.Y = layRectangle.Height + layRectangle.Y

        Return res

    End Function

#End Region

#Region "Display images when they are placed on the panel"

    Private Sub pnlImages_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)

        Dim pn As Panel = sender
        Dim index As Integer

        index = pnlPages.IndexOf(pn)
        drawImages(index, e.Graphics)

    End Sub

    ''' <summary>
    ''' An index outside imgPages, such as -1 for a panel that is not in the list, draws nothing;
    ''' the bitmap is drawn at its own size because the panel has that same size.
    ''' </summary>
    Private Sub drawImages(ByVal Index As Integer, ByVal Graph As Graphics)

        If Index < 0 OrElse Index >= imgPages.Count Then Exit Sub

        Graph.Clear(Color.White)
        Graph.DrawImage(imgPages.Item(Index), 0, 0)

    End Sub

#End Region

#Region "Getting the ImageCodec that is needed in the tool"

    ''' <summary>
    ''' Matches the GDI+ encoder whose FormatDescription equals the type, ignoring case; "jpg" is
    ''' first changed to "jpeg". It returns Nothing when no encoder matches.
    ''' </summary>
    Private Function GetEncoderInfo(ByVal type As String) As ImageCodecInfo

        Dim j As Integer
        Dim encoders As ImageCodecInfo()


        If String.Compare(type, "jpg", True) = 0 Then type = "jpeg"

        encoders = ImageCodecInfo.GetImageEncoders()
        For j = 0 To encoders.Length - 1
            If String.Compare(encoders(j).FormatDescription, type, True) = 0 Then
                Return encoders(j)
            End If
        Next j

        Return Nothing

    End Function

#End Region

#Region "Generate Path and Export"

    ''' <summary>
    ''' The file number is the page index plus the start counter, padded with leading zeros to the
    ''' chosen number of digits, and the extension is the file type text. For example, page 2, start
    ''' 1, 4 digits, name "page" and "jpeg" give "page0003.jpeg"; longer numbers are left as they
    ''' are.
    ''' </summary>
    Private Function GeneratePath(ByVal Value As Integer, ByVal startP As String, ByVal name As String)

        Dim path As String
        Dim countStart As Integer = Convert.ToInt32(dlgPrintToFile.nudCountStart.Value)
        Dim dig As Integer = Convert.ToInt32(dlgPrintToFile.nudDigits.Value)
        Dim compl As String = dlgPrintToFile.cmbFileType.SelectedItem.ToString

        Dim cfVal As String = (Value + countStart).ToString

        For i As Integer = 0 To dig - cfVal.Length - 1
            cfVal = "0" & cfVal
        Next

        path = System.IO.Path.Combine(startP, name & cfVal & "." & compl)

        Return path

    End Function

    Private Sub tlbPrintToFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tlbPrintToFile.Click

        If dlgPrintToFile.ShowDialog() = Windows.Forms.DialogResult.OK Then

            ' Setting output params
            Dim screenZoom As Double = ZoomFactor
            ' The zoom is set so that 50 times the zoom equals the requested DPI, for example 150
            ' DPI gives 3; GeneratePages then renders the bitmaps at that resolution without
            ' placing any panels.
            ZoomFactor = dlgPrintToFile.nudDPI.Value / 50
            GeneratePages(SelectedLayout)

            Dim fNameType As String = dlgPrintToFile.cmbFileType.SelectedItem.ToString()
            Dim tiffComp As Integer = dlgPrintToFile.cmbTiffCompression.SelectedIndex
            Dim jQual As Integer = Convert.ToInt32(dlgPrintToFile.nudJQuality.Value)
            Dim fDest As String = dlgPrintToFile.dlgFolderBr.SelectedPath
            Dim fName As String = dlgPrintToFile.tbxFileName.Text

            ' Lowercased to match the cases below; a type with no matching case saves no files.
            fNameType = fNameType.ToLower()

            Select Case fNameType
                Case "jpeg"
                    Dim JpgEncoder As ImageCodecInfo = GetEncoderInfo(fNameType)
                    Dim JpgParams As EncoderParameters = New EncoderParameters(1)
                    ' JPEG quality is passed as a Long, as EncoderParameter expects for this
                    ' parameter.
                    JpgParams.Param(0) = New EncoderParameter(Encoder.Quality, CLng(jQual))


                    For i As Integer = 0 To imgPages.Count - 1
                        Dim fullPath As String = GeneratePath(i, fDest, fName)
                        Dim img As Image = imgPages(i)
                        img.Save(fullPath, JpgEncoder, JpgParams)
                    Next

                Case "tiff"

                    Dim jTiffEncoder As ImageCodecInfo = GetEncoderInfo(fNameType)
                    Dim TiffParams As EncoderParameters = New EncoderParameters(1)
                    Dim tCmp As Integer
                    ' Compression choice by position in the list: 0 is none, 1 is RLE, and any
                    ' other position is LZW.
                    If tiffComp = 0 Then
                        tCmp = EncoderValue.CompressionNone
                    ElseIf tiffComp = 1 Then
                        tCmp = EncoderValue.CompressionRle
                    Else
                        tCmp = EncoderValue.CompressionLZW
                    End If
                    TiffParams.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.Compression, CLng(tCmp))

                    For i As Integer = 0 To imgPages.Count - 1
                        Dim img As Image = imgPages(i)
                        Dim fullPath As String = GeneratePath(i, fDest, fName)
                        img.Save(fullPath, jTiffEncoder, TiffParams)
                    Next

                Case "bmp"

                    For i As Integer = 0 To imgPages.Count - 1
                        Dim img As Image = imgPages(i)
                        Dim fullPath As String = GeneratePath(i, fDest, fName)
                        img.Save(fullPath, ImageFormat.Bmp)
                    Next

                Case "png"

                    For i As Integer = 0 To imgPages.Count - 1
                        Dim img As Image = imgPages(i)
                        Dim fullPath As String = GeneratePath(i, fDest, fName)
                        img.Save(fullPath, ImageFormat.Png)
                    Next

                Case "gif"

                    For i As Integer = 0 To imgPages.Count - 1
                        Dim img As Image = imgPages(i)
                        Dim fullPath As String = GeneratePath(i, fDest, fName)
                        img.Save(fullPath, ImageFormat.Gif)
                    Next

            End Select

            ' This rebuilds the screen pages after export, at the zoom they had.
            ZoomFactor = screenZoom
            SelectLayout(SelectedLayout)

        End If

    End Sub

#End Region

#Region "Print to Printer Directly"

    ''' <summary>
    ''' Page being printed; it is reset to 0 before each print job and advanced by PrintOnePage.
    ''' </summary>
    Private CurrentPage As Integer
    Private PrintFactor As Double
    Private prnPages As List(Of Image)
    ''' <summary>
    ''' The bitmap of the page being printed; PrintOnePage disposes it after drawing, so only one
    ''' full-resolution page is held at a time.
    ''' </summary>
    Private prnCurrentPage As Image

    ''' <summary>
    ''' Rebuilds the slot, image and label bounds at the print DPI without rendering any bitmaps, so
    ''' GenerateCurrentPage can draw one page at a time. The simple grid matches
    ''' GenerateSimplePanels but records no page numbers; the image count per page comes from
    ''' layOnPage, set by the last preview generation.
    ''' </summary>
    Private Sub GeneratePrintPages()

        layBounds = New List(Of RectangleF)
        imgBounds = New List(Of RectangleF)
        lblBounds = New List(Of RectangleF)

        ' Put rotated images back to normal
        DeRotate()

        If LayoutType = LayoutTypeEnum.Simple OrElse LayoutType = LayoutTypeEnum.FullPage Then
            Dim mLayout As SimpleLayoutBlock
            If LayoutType = LayoutTypeEnum.Simple Then
                mLayout = Layouts(SimplePageSize)(SelectedLayout).SimpleLayout
            ElseIf LayoutType = LayoutTypeEnum.FullPage Then
                mLayout = New SimpleLayoutBlock
                mLayout.RectangleWidth = PageW
                mLayout.RectangleHeight = PageH
            End If

            Dim h As Double = mLayout.RectangleHeight
            Dim w As Double = mLayout.RectangleWidth

            Dim y As Double = 0
            Dim x As Double = 0

            ' Slot positions are within the page; y resets when a page is full, so every page
            ' repeats the same positions.
            For I As Integer = 0 To ImgList.Count - 1

                layBounds.Add(New RectangleF(x * (w + PadX), _
                    y * (h + PadY + lblHeight), _
                    w, _
                    h))

                x = x + 1
                If (x * (w + PadX) + w) > PageW Then
                    x = 0
                    y = y + 1
                End If

                If (y * (h + PadY + lblHeight) + h) > PageH Then
                    y = 0
                End If

            Next

            If AutoRotateMode Then AutoRotate()

        Else
            GenerateSelectedLayout(Layouts(SelectedPageSize)(SelectedLayout))
            If AutoRotateMode Then AutoRotate()
        End If

        ' First we calculate the image bounds which is the bounds of the images 
        ' if they would be drawn on screen
        For I As Integer = 0 To ImgList.Count - 1

            If LayoutType = LayoutTypeEnum.Simple OrElse LayoutType = LayoutTypeEnum.FullPage Then
                imgBounds.Add(imgPlace(layBounds(I), _
                                   ImgList(I).Width, ImgList(I).Height))
                lblBounds.Add(lblPlace(layBounds(I)))
            Else
                imgBounds.Add(imgPlace(layBounds(I Mod layBounds.Count), _
                                   ImgList(I).Width, ImgList(I).Height))
                lblBounds.Add(lblPlace(layBounds(I Mod layBounds.Count)))
            End If

        Next

        For I As Integer = 0 To imgBounds.Count - 1
            Dim x1 As RectangleF = imgBounds(I)
            x1.X = (x1.X * DPIX)
            x1.Y = (x1.Y * DPIY)
            x1.Width = (x1.Width * DPIX)
            x1.Height = (x1.Height * DPIY)
            imgBounds(I) = x1

            If lblLoaded = True Then
                Dim x2 As RectangleF = lblBounds(I)
                x2.X = (x2.X * DPIX)
                x2.Y = (x2.Y * DPIY)
                x2.Width = (x2.Width * DPIX)
                x2.Height = (x2.Height * DPIY)
                lblBounds(I) = x2
            End If
        Next

    End Sub

    ''' <summary>
    ''' Draws the images of page CurrentPage onto a new white bitmap. Simple and full-page layouts
    ''' take layOnPage images per page, for example images 2 and 3 for page 1 when layOnPage is 2.
    ''' Composite layouts take one slot count of images per page. Indexes past the last image are
    ''' skipped on a final partial page.
    ''' </summary>
    Private Sub GenerateCurrentPage(ByVal index As Integer)

        Dim bm As Bitmap
        Dim gr As Graphics

        bm = New Bitmap(CInt(DPIX * PageW), CInt(DPIY * PageH), Drawing.Imaging.PixelFormat.Format24bppRgb)
        gr = Graphics.FromImage(bm)
        gr.Clear(Color.White)

        If LayoutType = LayoutTypeEnum.Simple OrElse LayoutType = LayoutTypeEnum.FullPage Then

            For I As Integer = CurrentPage * layOnPage To (CurrentPage + 1) * layOnPage - 1

                If I <= ImgList.Count - 1 Then

                    ' Draw the text 
                    If lblView AndAlso lblLoaded Then
                        Using lblFont As Font = GenLblFont(CInt(DPIY))
                            gr.DrawString(lblList(I), lblFont, Brushes.Black, lblBounds(I))
                        End Using
                    End If

                    If CropToFitMode Then

                        ' Crop
                        Dim x4 As RectangleF = layBounds(I)
                        x4.X = (x4.X * DPIX)
                        x4.Y = (x4.Y * DPIY)
                        x4.Width = (x4.Width * DPIX)
                        x4.Height = (x4.Height * DPIY)

                        Dim CF As Double
                        Dim x5 As RectangleF
                        If imgBounds(I).Width = x4.Width Then
                            CF = ImgList(I).Width / imgBounds(I).Width
                            Dim cd As Double = Abs(imgBounds(I).Height - x4.Height) / 2
                            x5 = New RectangleF(0, cd, x4.Width, x4.Height)
                        ElseIf imgBounds(I).Height = x4.Height Then
                            CF = ImgList(I).Height / imgBounds(I).Height
                            Dim cd As Double = Abs(imgBounds(I).Width - x4.Width) / 2
                            x5 = New RectangleF(cd, 0, x4.Width, x4.Height)
                        End If

                        x5.X = (x5.X * CF)
                        x5.Y = (x5.Y * CF)
                        x5.Width = (x5.Width * CF)
                        x5.Height = (x5.Height * CF)

                        DrawImage(gr, ImgList(I), x4, x5)

                    End If

                    If BestFitMode Then

                        ' Draw the image
                        DrawImage(gr, ImgList(I), imgBounds(I))

                    End If
                End If

            Next
        Else

            For I As Integer = CurrentPage * layBounds.Count To (CurrentPage + 1) * layBounds.Count - 1

                If I < ImgList.Count Then

                    ' Draw the text 
                    If lblView AndAlso lblLoaded Then
                        Using lblFont As Font = GenLblFont(CInt(DPIY))
                            gr.DrawString(lblList(I), lblFont, Brushes.Black, lblBounds(I))
                        End Using
                    End If

                    If CropToFitMode Then

                        ' Crop
                        Dim x4 As RectangleF = layBounds(I Mod layBounds.Count)
                        x4.X = (x4.X * DPIX)
                        x4.Y = (x4.Y * DPIY)
                        x4.Width = (x4.Width * DPIX)
                        x4.Height = (x4.Height * DPIY)

                        Dim CF As Double
                        Dim x5 As RectangleF
                        If imgBounds(I).Width = x4.Width Then
                            CF = ImgList(I).Width / imgBounds(I).Width
                            Dim cd As Double = Abs(imgBounds(I).Height - x4.Height) / 2
                            x5 = New RectangleF(0, cd, x4.Width, x4.Height)
                        ElseIf imgBounds(I).Height = x4.Height Then
                            CF = ImgList(I).Height / imgBounds(I).Height
                            Dim cd As Double = Abs(imgBounds(I).Width - x4.Width) / 2
                            x5 = New RectangleF(cd, 0, x4.Width, x4.Height)
                        End If

                        x5.X = (x5.X * CF)
                        x5.Y = (x5.Y * CF)
                        x5.Width = (x5.Width * CF)
                        x5.Height = (x5.Height * CF)

                        DrawImage(gr, ImgList(I), x4, x5)

                    End If

                    If BestFitMode Then

                        ' Draw the image
                        DrawImage(gr, ImgList(I), imgBounds(I))

                    End If

                End If

            Next

        End If

        ' Handed to PrintOnePage, which draws it and then disposes it.
        prnCurrentPage = bm

    End Sub

    ''' <summary>
    ''' The dialog's settings are copied to both the document and its default page settings before
    ''' printing. DPIX and DPIY end at 300 pixels per inch, which GeneratePrintPages and
    ''' GenerateCurrentPage use, so a Letter page becomes 2550 x 3300 pixels. docPrint.Print then
    ''' raises PrintPage once per page.
    ''' </summary>
    Private Sub tlbPrintToPrinter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tlbPrint.ButtonClick, tlbPrintToPrinter.Click

        Dim result As DialogResult

        result = dlgPrint.ShowDialog

        If result = Windows.Forms.DialogResult.OK Then

            CurrentPage = 0

            ' In Order to print in the correct way, add the next two lines
            docPrint.PrinterSettings = dlgPrint.PrinterSettings
            docPrint.DefaultPageSettings.PrinterSettings = dlgPrint.PrinterSettings

            PrintFactor = docPrint.DefaultPageSettings.PrinterResolution.X / 96

            DPIX = docPrint.DefaultPageSettings.Bounds.Width / PageW
            DPIY = docPrint.DefaultPageSettings.Bounds.Height / PageH

            DPIX = 300
            DPIY = DPIX


            GeneratePrintPages()

            docPrint.Print()

        End If

    End Sub

    ''' <summary>
    ''' Renders the current page and stretches the whole bitmap over the page bounds through the
    ''' cropping DrawImage overload. The page count comes from imgPages, the preview pages, so it
    ''' follows the layout last generated for the screen. GC.Collect after the dispose releases the
    ''' large page bitmap right away.
    ''' </summary>
    Private Sub PrintOnePage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles docPrint.PrintPage

        Dim r1 As Rectangle
        Dim r2 As RectangleF
        Dim unit As GraphicsUnit = GraphicsUnit.Pixel

        GenerateCurrentPage(CurrentPage)
        r1 = e.PageBounds
        r2 = prnCurrentPage.GetBounds(unit)
        DrawImage(e.Graphics, prnCurrentPage, r1, r2)
        If CurrentPage >= imgPages.Count - 1 Then
            e.HasMorePages = False
        Else
            e.HasMorePages = True
            CurrentPage = CurrentPage + 1
        End If
        prnCurrentPage.Dispose()
        GC.Collect()

    End Sub

#End Region

#Region "PageSetup, change page settings and reload stuff accordingly"

    ''' <summary>
    ''' After OK, LoadPageSize reads the new paper size again, matches it to a key and rebuilds the
    ''' menu. When the size changed, a simple layout switches to full page; the menu was just
    ''' rebuilt, so that item is unchecked and the simulated click is not ignored. Any other layout
    ''' restarts at index 0.
    ''' </summary>
    Private Sub tlbPageSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tlbPageSettings.Click

        Dim R As DialogResult

        R = dlgPageSetup.ShowDialog()

        If R = Windows.Forms.DialogResult.OK Then

            ' Generate size
            Dim w As Double = PageW
            Dim h As Double = PageH

            tlbPrint.HideDropDown()

            LoadPageSize()

            If PageW <> w OrElse PageH <> h Then
                If LayoutType = LayoutTypeEnum.Simple Then
                    LayoutType = LayoutTypeEnum.FullPage
                    ClickLayoutButton(1000)
                Else
                    SelectLayout(0)
                End If
            End If

        End If

    End Sub

#End Region

#Region "Generation of Fonts based on ratio relative to screen and selected font"

    ''' <summary>
    ''' The label size grows with the DPI: the dialog font size divided by 8.25, times
    ''' fntBaseHeight, times the DPI. A dialog font of 8.25 gives 6 units at 50 DPI and 36 at 300,
    ''' in the dialog font's own unit.
    ''' </summary>
    Private Function GenLblFont(ByVal DPI As Integer) As Font

        Dim newFont As Font

        newFont = New Font(dlgFont.Font.FontFamily, dlgFont.Font.Size / 8.25 * fntBaseHeight * DPI, dlgFont.Font.Style, dlgFont.Font.Unit)
        Return newFont

    End Function

    Private Sub tlbFont_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tlbFont.Click

        Dim res As DialogResult
        res = dlgFont.ShowDialog()
        If res = Windows.Forms.DialogResult.OK Then
            ' Rebuilds the pages so the labels use the new font.
            SelectLayout(SelectedLayout)
        End If

    End Sub

#End Region

#Region "Setting Zoom of the layout"

    ''' <summary>
    ''' The zoom comes from the clicked item's position: 0 to 5 map to 1/4, 1/2, 1, 3/2, 2 and 3, so
    ''' 3/2 gives 75 pixels per inch. Pages are rebuilt only when the factor changes.
    ''' </summary>
    Private Sub tlZoom_DropDownItemClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles tlbZoom.DropDownItemClicked

        Dim newFactor As Double
        Dim oldFactor As Double = ZoomFactor

        Dim iMenu As ToolStripMenuItem = CType(e.ClickedItem, ToolStripDropDownItem)

        If iMenu.Checked = False Then

            For i As Integer = 0 To tlbZoom.DropDownItems.Count - 1
                If tlbZoom.DropDownItems(i).GetType.Equals(GetType(ToolStripMenuItem)) Then
                    Dim x As ToolStripMenuItem = tlbZoom.DropDownItems(i)
                    x.Checked = False
                End If
            Next

            iMenu.Checked = True

            Dim x1 As Integer = tlbZoom.DropDownItems.IndexOf(iMenu)

            Select Case x1

                Case 0
                    newFactor = 1 / 4
                Case 1
                    newFactor = 1 / 2
                Case 2
                    newFactor = 1
                Case 3
                    newFactor = 3 / 2
                Case 4
                    newFactor = 2
                Case 5
                    newFactor = 3

            End Select

            If oldFactor <> newFactor Then
                tlbZoom.HideDropDown()
                ZoomFactor = newFactor
                SelectLayout(SelectedLayout)
            End If

        End If

    End Sub

#End Region

#Region "Best Fit and Crop Fit Toggel"

    ''' <summary>
    ''' Switching to best fit clears crop mode and rebuilds the pages; if best fit is already on,
    ''' nothing happens.
    ''' </summary>
    Private Sub BestFitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tlbBestFit.Click

        If BestFitMode = True Then
            Exit Sub
        Else
            BestFitMode = True
            tlbCropFit.Checked = False
            CropToFitMode = False
            tlbBestFit.Checked = True
            SelectLayout(SelectedLayout)
        End If

    End Sub

    ''' <summary>
    ''' Switching to crop clears best fit and rebuilds the pages; if crop is already on, nothing
    ''' happens.
    ''' </summary>
    Private Sub CropFitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tlbCropFit.Click

        If CropToFitMode = True Then
            Exit Sub
        Else
            BestFitMode = False
            tlbBestFit.Checked = False
            CropToFitMode = True
            tlbCropFit.Checked = True
            SelectLayout(SelectedLayout)
        End If

    End Sub

#End Region

#Region "Turn Auto Rotate mode on/off"

    ''' <summary>
    ''' Rebuilding is enough to apply the change, because each generation first turns every image
    ''' back with DeRotate.
    ''' </summary>
    Private Sub tlbAutoRotateMode_Click(ByVal sender As Object, ByVal e As EventArgs) Handles tlbAutoRotateMode.Click
        AutoRotateMode = Not AutoRotateMode
        SelectLayout(SelectedLayout)
    End Sub

#End Region

#Region "Changing Units"

    ''' <summary>
    ''' Only the menu text changes with the unit; layouts stay in inches, so the pages are not
    ''' rebuilt.
    ''' </summary>
    Private Sub tlbCM_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tlbCM.Click
        tlbCM.Checked = True
        tlbInch.Checked = False
        UnitFactor = 2.54
        layToMenu(SelectedPageSize)
    End Sub

    Private Sub tlbInch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tlbInch.Click
        tlbCM.Checked = False
        tlbInch.Checked = True
        UnitFactor = 1
        layToMenu(SelectedPageSize)
    End Sub

#End Region

#Region "Toggle show Labels"

    Private Sub tlbCheckLBL_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tlbCheckLBL.Click
        lblView = tlbCheckLBL.Checked
        ' Rebuilds the pages so labels are added to or removed from the bitmaps.
        SelectLayout(SelectedLayout)
    End Sub

#End Region

#Region "Closing the Control"

    ''' <summary>
    ''' Raised when the close button is clicked; the host decides what happens next.
    ''' </summary>
    Public Event CloseClicked()

    Private Sub tlClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tlbClose.Click
        RaiseEvent CloseClicked()
    End Sub

#End Region

#Region "Window and Control Load"

    ''' <summary>
    ''' On load, the defaults are set to crop-to-fit with auto-rotation on, replacing the field
    ''' values, and the printer setup button is shown only on NT version 6 or later.
    ''' </summary>
    Private Sub Composite_Print_Standard_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        tlbPrinterSetup.Visible = IsWindowsVistaOrNewer()

        BestFitMode = False
        tlbBestFit.Checked = False
        CropToFitMode = True
        tlbCropFit.Checked = True
        AutoRotateMode = True
        tlbAutoRotateMode.Checked = True

    End Sub

#End Region

#Region "Window and Control SizeChanged"

    Private Sub CPrint_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.SizeChanged

        ' Nothing is moved before the first generation, because there are no panels yet.
        If imgPages Is Nothing Then Exit Sub

        ResizePlacePanels()

    End Sub

#End Region

#Region "Show progress window during generation"

    ''' <summary>
    ''' When False, the progress dialogs are still created and updated but never shown.
    ''' </summary>
    Private _showProgress As Boolean = True
    Public Property ShowProgressWindow As Boolean
        Get
            Return _showProgress
        End Get
        Set(value As Boolean)
            _showProgress = value
        End Set
    End Property

#End Region

#Region "Function to draw images in correct dimension"

    ''' <summary>
    ''' Resizes the whole image to the target size with the converter and draws the copy at its own
    ''' size at the target position; the copy is disposed right away, and GC.Collect frees its
    ''' memory. The target width and height are converted to whole pixels for ResizeImage.
    ''' </summary>
    Private Sub DrawImage(gr As Graphics, img As Image,
                          dstRect As RectangleF)

        Dim imgCopy As Image

        imgCopy = ResizeImage(img, dstRect.Width, dstRect.Height, m_ResizeMode)
        gr.DrawImage(imgCopy, dstRect.X, dstRect.Y)
        imgCopy.Dispose()
        GC.Collect()

    End Sub

    ''' <summary>
    ''' Copies the source window into a new 24-bit bitmap, clipped by Min to the image's right and
    ''' bottom edges, and then resizes that copy to the target size. In the crop example, a source
    ''' of (167, 0, 667, 1000) on a 1000 x 1000 image gives a 667 x 1000 copy, which is resized to
    ''' 200 x 300.
    ''' </summary>
    Private Sub DrawImage(gr As Graphics, img As Image,
                          dstRect As RectangleF,
                          srcRect As RectangleF)

        Dim imgCopy As Image
        Dim gr2 As Graphics

        imgCopy = New Bitmap(CInt(Min(srcRect.Width, img.Width - srcRect.X)), _
                             CInt(Min(srcRect.Height, img.Height - srcRect.Y)), _
                             Drawing.Imaging.PixelFormat.Format24bppRgb)
        gr2 = Graphics.FromImage(imgCopy)

        gr2.DrawImage(img, New Rectangle(0, 0, imgCopy.Width, imgCopy.Height), _
                      New Rectangle(CInt(srcRect.X), CInt(srcRect.Y), imgCopy.Width, imgCopy.Height), _
                      GraphicsUnit.Pixel)

        gr2.Dispose()
        ' The cropped copy is kept under its own name so it can be disposed after ResizeImage
        ' returns a new image.
        Dim cropped As Image = imgCopy
        imgCopy = ResizeImage(imgCopy, dstRect.Width, dstRect.Height, m_ResizeMode)
        cropped.Dispose()
        gr.DrawImage(imgCopy, dstRect.X, dstRect.Y, imgCopy.Width, imgCopy.Height)
        imgCopy.Dispose()
        GC.Collect()

    End Sub

#End Region

#Region "Function to set resize mode"

    ''' <summary>
    ''' Resize filter used by every drawing call; Mitchell until it is changed.
    ''' </summary>
    Private m_ResizeMode As ConverterDLL.Converter.Effects.RESIZE_MODE = _
        ConverterDLL.Converter.Effects.RESIZE_MODE.RESIZE_MITCHELL

    ''' <summary>
    ''' The setter also runs the menu handler with the matching item, so the check mark follows; the
    ''' handler sets the mode again from the item text and rebuilds the pages, unless that item is
    ''' already checked.
    ''' </summary>
    Public Property ResizeMode As ConverterDLL.Converter.Effects.RESIZE_MODE
        Get
            Return m_ResizeMode
        End Get
        Set(Mode As ConverterDLL.Converter.Effects.RESIZE_MODE)
            m_ResizeMode = Mode
            Select Case m_ResizeMode
                Case ConverterDLL.Converter.Effects.RESIZE_MODE.RESIZE_QUICK
                    mnuResizeMode_DropDownItemClicked(Nothing, New ToolStripItemClickedEventArgs(QuickToolStripMenuItem))
                Case ConverterDLL.Converter.Effects.RESIZE_MODE.RESIZE_MITCHELL
                    mnuResizeMode_DropDownItemClicked(Nothing, New ToolStripItemClickedEventArgs(MitchellToolStripMenuItem))
                Case ConverterDLL.Converter.Effects.RESIZE_MODE.RESIZE_LANCZOS
                    mnuResizeMode_DropDownItemClicked(Nothing, New ToolStripItemClickedEventArgs(LanczosToolStripMenuItem))
                Case ConverterDLL.Converter.Effects.RESIZE_MODE.RESIZE_BILINEAR
                    mnuResizeMode_DropDownItemClicked(Nothing, New ToolStripItemClickedEventArgs(BilinearToolStripMenuItem))
                Case ConverterDLL.Converter.Effects.RESIZE_MODE.RESIZE_BELL
                    mnuResizeMode_DropDownItemClicked(Nothing, New ToolStripItemClickedEventArgs(BellToolStripMenuItem))
                Case ConverterDLL.Converter.Effects.RESIZE_MODE.RESIZE_BSPLINE
                    mnuResizeMode_DropDownItemClicked(Nothing, New ToolStripItemClickedEventArgs(BSplineToolStripMenuItem))
                Case ConverterDLL.Converter.Effects.RESIZE_MODE.RESIZE_GAUSSIAN
                    mnuResizeMode_DropDownItemClicked(Nothing, New ToolStripItemClickedEventArgs(GaussianToolStripMenuItem))
                Case ConverterDLL.Converter.Effects.RESIZE_MODE.RESIZE_HERMITE
                    mnuResizeMode_DropDownItemClicked(Nothing, New ToolStripItemClickedEventArgs(HermiteToolStripMenuItem))
            End Select
        End Set
    End Property

    Private Sub mnuResizeMode_DropDownItemClicked(sender As Object, e As ToolStripItemClickedEventArgs) _
        Handles mnuResizeMode.DropDownItemClicked

        ' Separators and items that are already checked are ignored, so choosing the current
        ' filter does not rebuild the pages.
        If GetType(ToolStripMenuItem) IsNot e.ClickedItem.GetType Then Exit Sub

        Dim iMenu As ToolStripMenuItem = CType(e.ClickedItem, ToolStripMenuItem)
        If iMenu.Checked Then Exit Sub

        Dim selText As String = iMenu.Text

        For Each tlb As ToolStripMenuItem In mnuResizeMode.DropDownItems
            If tlb Is iMenu Then
                tlb.Checked = True
            Else
                tlb.Checked = False
            End If
        Next

        ' Maps the item text to a filter; under Option Compare Text the match ignores case.
        Select Case selText
            Case "Gaussian"
                m_ResizeMode = ConverterDLL.Converter.Effects.RESIZE_MODE.RESIZE_GAUSSIAN
            Case "Bell"
                m_ResizeMode = ConverterDLL.Converter.Effects.RESIZE_MODE.RESIZE_BELL
            Case "B-Spline"
                m_ResizeMode = ConverterDLL.Converter.Effects.RESIZE_MODE.RESIZE_BSPLINE
            Case "Lanczos"
                m_ResizeMode = ConverterDLL.Converter.Effects.RESIZE_MODE.RESIZE_LANCZOS
            Case "Mitchell"
                m_ResizeMode = ConverterDLL.Converter.Effects.RESIZE_MODE.RESIZE_MITCHELL
            Case "Hermite"
                m_ResizeMode = ConverterDLL.Converter.Effects.RESIZE_MODE.RESIZE_HERMITE
            Case "Bilinear"
                m_ResizeMode = ConverterDLL.Converter.Effects.RESIZE_MODE.RESIZE_BILINEAR
            Case "Quick"
                m_ResizeMode = ConverterDLL.Converter.Effects.RESIZE_MODE.RESIZE_QUICK
        End Select

        ' The menu is closed and the window repaints before the slow rebuild starts.
        tlbViewMode.HideDropDown()
        Application.DoEvents()

        SelectLayout(SelectedLayout)

    End Sub

    ''' <summary>
    ''' Created in the constructor; ResizeImage depends on it.
    ''' </summary>
    Dim imgConverter As ConverterDLL.Converter = Nothing
    ''' <summary>
    ''' Returns the image that the converter's Resize leaves in outputImage, at the size requested.
    ''' </summary>
    Private Function ResizeImage(img As Image,
                                 newWidth As Integer,
                                 newHeight As Integer,
                                 Mode As ConverterDLL.Converter.Effects.RESIZE_MODE) As Image

        Dim outputImage As Image = Nothing
        imgConverter._effects.Resize(img, outputImage, newWidth, newHeight, Mode)
        Return outputImage

    End Function

#End Region

    ''' <summary>
    ''' Init and Clear return without doing anything until Register has accepted a key.
    ''' </summary>
    Private Registered As Boolean = False
    Public Sub Register(Key As String)
        Dim UserKey As String = "YOUR_REGISTRATION_KEY"
        ' Case-sensitive comparison against the stored key.
        If String.Compare(UserKey, Key, False) = 0 Then
            Registered = True
        End If
    End Sub

    ''' <summary>
    ''' True only on the NT platform with major version 6 or later.
    ''' </summary>
    Public Shared Function IsWindowsVistaOrNewer() As Boolean
        Dim os As OperatingSystem = Environment.OSVersion
        ' Platform=Win32NT specifies NT kernal systems includes  
        ' WindowsNT4/Win2K/WinXP/Win2003Server/Vista/Longhorn 
        If (os.Platform = PlatformID.Win32NT) AndAlso os.Version.Major >= 6 Then ' Includes WinVista or Longhorn 
            Return True
        Else
            Return False
        End If
    End Function


#Region "Windows Setup procedure"

    Private Sub tlbPrinterSetup_Click(sender As Object, e As EventArgs) Handles tlbPrinterSetup.Click
        ' Shows the printer setup dialog that the Load handler makes visible on newer systems.
        PrinterSetup.ShowDialog()
    End Sub

#End Region

End Class
