/*
 * Runs an ImageBox inside a shown 400x300 form. It calls the box's protected mouse handlers and
 * reads its private fields through reflection, and checks zoom, panning, selection, image copies
 * and coordinate conversion. xUnit makes a new instance for each test, with a fresh form, box and
 * 800x600 pattern, and disposes it afterwards. Only the static Registered flag outlives a test,
 * which is why the constructor sets it every time.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Xunit;
using Box = ImageBox.ImageBox;

public class ImageBoxTests : IDisposable
{
	/// <summary>
	/// When both scroll bars show, the view is 400x300 minus the bar widths, which is how the
	/// asserts below work out the viewport.
	/// </summary>
	readonly Form form = new Form { ClientSize = new Size(400, 300) };
	readonly Box box = new Box { Dock = DockStyle.Fill };
	readonly Bitmap src = Pattern(800, 600);

	public ImageBoxTests()
	{
		// The flag is set directly rather than through a key; one test clears it, and the next
		// test would otherwise inherit that.
		SetRegistered(true);
		form.Controls.Add(box);
		// Showing the form and pumping messages lays out the docked box at its real size before
		// any test reads zoom or scroll bars.
		form.Show();
		Application.DoEvents();
	}

	public void Dispose()
	{
		// Closing a form shown without a dialog also disposes it and the box.
		form.Close();
	}

	static void SetRegistered(bool value)
	{
		typeof(Box).GetField("Registered", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, value);
	}

	/// <summary>Every pixel has its own colour, made from its position.</summary>
	static Bitmap Pattern(int w, int h)
	{
		// Red and green give the position inside a 256-pixel block, and blue tells the blocks
		// apart. For example, (10, 20) and (266, 20) differ only in blue, which is 0 and 40. One
		// Marshal.Copy into the locked bits fills the whole image at once.
		Bitmap b = new Bitmap(w, h, PixelFormat.Format32bppArgb);
		int[] px = new int[w * h];
		for (int y = 0; y < h; y++)
			for (int x = 0; x < w; x++)
				px[y * w + x] = Color.FromArgb(x % 256, y % 256, (x / 256 * 40 + y / 256 * 8) % 256).ToArgb();
		BitmapData bd = b.LockBits(new Rectangle(0, 0, w, h), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb);
		Marshal.Copy(px, 0, bd.Scan0, px.Length);
		b.UnlockBits(bd);
		return b;
	}

	ScrollBar Bar(string name)
	{
		// Returns one of the box's private scroll bar fields, HScroll or VScroll in these tests.
		return (ScrollBar)typeof(Box).GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(box);
	}

	void Mouse(string what, MouseButtons button, int x, int y)
	{
		// OnMouseDown, OnMouseMove and OnMouseUp are protected on Control, so reflection calls
		// them with a one-click event at (x, y), without a real mouse.
		typeof(Control).GetMethod("On" + what, BindingFlags.NonPublic | BindingFlags.Instance)
			.Invoke(box, new object[] { new MouseEventArgs(button, 1, x, y, 0) });
	}

	/// <summary>
	/// A drag is a press at the start point, one move to the end point and a release there. Equal
	/// start and end points act as a click.
	/// </summary>
	void Drag(int x1, int y1, int x2, int y2, MouseButtons button = MouseButtons.Left)
	{
		Mouse("MouseDown", button, x1, y1);
		Mouse("MouseMove", button, x2, y2);
		Mouse("MouseUp", button, x2, y2);
	}

	static void SamePixel(Color expected, Color actual)
	{
		// The mask 0xFFFFFF drops the alpha byte, so only red, green and blue are compared.
		Assert.Equal(expected.ToArgb() & 0xFFFFFF, actual.ToArgb() & 0xFFFFFF);
	}

	[Fact]
	public void ShowsACopyOfTheImageAndChangeImageKeepsZoomAndOffset()
	{
		box.Image = src;
		// The getter returns a different object of the same size, so the box holds a copy of the
		// image it was given.
		Assert.NotSame(src, box.Image);
		Assert.Equal(src.Size, box.Image.Size);
		box.Zoom = 200;
		box.ImageOffset = new PointF(-50, -40);
		// ChangeImage keeps zoom and offset. Setting Image afterwards resets zoom to 100 and the
		// offset to zero.
		box.ChangeImage(Pattern(800, 600));
		Assert.Equal(200, box.Zoom);
		Assert.Equal(new PointF(-50, -40), box.ImageOffset);
		box.Image = Pattern(800, 600);
		Assert.Equal(100, box.Zoom);
		Assert.Equal(PointF.Empty, box.ImageOffset);
	}

	[Fact]
	public void SizeModesSetTheirZoomFactors()
	{
		box.Image = src;
		box.SizeMode = Box.SizeModeEnum.BestFit;
		// An 800x600 image in the 400x300 box fits at 50 percent on both axes.
		Assert.Equal(50, box.Zoom, 3);
		box.SizeMode = Box.SizeModeEnum.Free;
		Assert.Equal(100, box.Zoom, 3);
		// Zoom is capped, so 5000 comes back as 1600.
		box.Zoom = 5000;
		Assert.Equal(1600, box.Zoom, 3);
		box.Zoom = 150;
		Assert.Equal(150, box.Zoom, 3);

		box.Image = Pattern(800, 1200);
		box.SizeMode = Box.SizeModeEnum.FitWidth;
		// An 800x1200 image fitted to the width is taller than the view, so the vertical bar
		// shows. Zoom is then (400 − bar width) / 800 × 100, written here as / 8.
		Assert.Equal((400f - Bar("VScroll").Width) / 8, box.Zoom, 3);
		box.SizeMode = Box.SizeModeEnum.Free;
		box.Image = Pattern(1600, 600);
		box.SizeMode = Box.SizeModeEnum.FitHeight;
		// The same holds across: a 1600x600 image fitted to the height gives (300 − bar height) /
		// 600 × 100.
		Assert.Equal((300f - Bar("HScroll").Height) / 6, box.Zoom, 3);

		box.SizeMode = Box.SizeModeEnum.Stretch;
		// Stretch puts the image's far corner (1600, 600) on the client corner (400, 300), so the
		// two axes scale separately and no bars show.
		Assert.Equal(new PointF(400, 300), box.PointToClient(new PointF(1600, 600)));
		Assert.False(Bar("HScroll").Visible || Bar("VScroll").Visible);
	}

	[Fact]
	public void ImagePositionCentresASmallImage()
	{
		box.Image = Pattern(100, 50);
		box.ImagePosition = Box.ImagePositionEnum.CenterHorizontal;
		// The 100x50 image is centred across 400 pixels, so it starts at x = (400 − 100) / 2 =
		// 150.
		Assert.Equal(new PointF(150, 0), box.PointToClient(PointF.Empty));
		box.ImagePosition = Box.ImagePositionEnum.CenterBoth;
		// Vertical centring gives y = (300 − 50) / 2 = 125.
		Assert.Equal(new PointF(150, 125), box.PointToClient(PointF.Empty));
		box.ImagePosition = Box.ImagePositionEnum.Default;
		Assert.Equal(PointF.Empty, box.PointToClient(PointF.Empty));
	}

	[Fact]
	public void PanDragMovesTheImageWithinItsEdges()
	{
		box.Image = src;
		box.Mode = Box.ImageBoxMode.Pan;
		// Dragging by (−50, −40) moves the offset by the same amount, and the scroll bars show it
		// as positive values.
		Drag(200, 150, 150, 110);
		Assert.Equal(new PointF(-50, -40), box.ImageOffset);
		Assert.True(Bar("HScroll").Visible);
		Assert.Equal(50, Bar("HScroll").Value);
		Assert.Equal(40, Bar("VScroll").Value);

		// A far drag is clamped so that the image's right and bottom edges meet the view: the
		// offset is the viewport size minus 800 and minus 600.
		Drag(200, 150, -2000, -2000);
		float scrW = 400 - Bar("VScroll").Width, scrH = 300 - Bar("HScroll").Height;
		Assert.Equal(new PointF(scrW - 800, scrH - 600), box.ImageOffset);
		Drag(0, 0, 3000, 3000);
		Assert.Equal(PointF.Empty, box.ImageOffset);

		// The setter clamps each axis on its own: x goes to scrW − 800, while y = −20 is in range
		// and stays.
		box.ImageOffset = new PointF(-5000, -20);
		Assert.Equal(new PointF(scrW - 800, -20), box.ImageOffset);
	}

	[Fact]
	public void ZoomModesZoomByClickDragAndRightClick()
	{
		box.Image = src;
		box.Mode = Box.ImageBoxMode.ZoomIn;
		// A zero-length drag in ZoomIn acts as a click and doubles the zoom from 100 to 200.
		Drag(100, 100, 100, 100);
		Assert.Equal(200, box.Zoom, 3);

		box.Mode = Box.ImageBoxMode.Zoom;
		// In Zoom mode a right click halves the zoom, from 200 back to 100.
		Mouse("MouseDown", MouseButtons.Right, 10, 10);
		Mouse("MouseUp", MouseButtons.Right, 10, 10);
		Assert.Equal(100, box.Zoom, 3);

		box.ImageOffset = PointF.Empty;
		// Dragging out a 100x50 rectangle zooms it to fill the view, limited by whichever axis has
		// the smaller ratio.
		Drag(0, 0, 100, 50);
		float scrW = 400 - Bar("VScroll").Width, scrH = 300 - Bar("HScroll").Height;
		Assert.Equal(100 * Math.Min(scrW / 100, scrH / 50), box.Zoom, 3);

		box.Mode = Box.ImageBoxMode.ZoomOut;
		float before = box.Zoom;
		// A ZoomOut click halves the current zoom.
		Drag(50, 50, 50, 50);
		Assert.Equal(before / 2, box.Zoom, 3);
	}

	[Fact]
	public void ZoomOutFromAFitModeHalvesTheFittedZoom()
	{
		box.Image = src;
		box.SizeMode = Box.SizeModeEnum.BestFit;
		box.Mode = Box.ImageBoxMode.ZoomOut;
		// BestFit gave 50 and zooming out halves it to 25; the box must also switch to Free, so
		// the fit is not applied again.
		Drag(200, 150, 200, 150);
		Assert.Equal(25, box.Zoom, 3);
		Assert.Equal(Box.SizeModeEnum.Free, box.SizeMode);
	}

	[Fact]
	public void SelectDragSetsTheSelectionAndRaisesItsEvents()
	{
		box.Image = src;
		box.Mode = Box.ImageBoxMode.Select;
		int changed = 0, ended = 0;
		box.SelectionChanged += () => changed++;
		box.SelectionDragEnd += () => ended++;
		// Dragging up and to the left still gives a rectangle at (10, 10), 100 by 50, and raises
		// each event once. At zoom 100 and zero offset, client and image points are the same.
		Drag(110, 60, 10, 10);
		Assert.Equal(new RectangleF(10, 10, 100, 50), box.CurrentSelection);
		Assert.Equal(1, changed);
		Assert.Equal(1, ended);

		box.SelectionKeepRatio = true;
		// With KeepRatio the selection keeps a 4:3 shape, the same as the 800x600 image. A drag
		// 120 wide gives a height of 90.
		Drag(10, 10, 130, 40);
		Assert.Equal(new RectangleF(10, 10, 120, 90), box.CurrentSelection);
		// Here the height of 100 decides, so the width becomes 133.3 and the rectangle grows
		// upward to y = 0.
		Drag(20, 100, 300, 0);
		Assert.Equal(new RectangleF(20, 0, 100 * (4f / 3f), 100), box.CurrentSelection);

		// An out-of-bounds selection is clipped to the image. The origin goes to 0, the width to
		// 800, and the height to 50 − 10 = 40.
		box.CurrentSelection = new RectangleF(-10, -10, 2000, 50);
		Assert.Equal(new RectangleF(0, 0, 800, 40), box.CurrentSelection);
		box.ClearSelection();
		Assert.True(box.CurrentSelection.IsEmpty);

		// Each press rebuilds the shaded copy and releases the one before.
		Bitmap shaded = (Bitmap)typeof(Box).GetField("bmpDarken", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(box);
		Drag(10, 10, 20, 20);
		// Reading Width on a disposed Bitmap throws ArgumentException, which shows that the
		// earlier copy was released.
		Assert.Throws<ArgumentException>(() => shaded.Width);
	}

	[Fact]
	public void ShadingDarkensAllButTheSelection()
	{
		box.Image = src;
		box.SelectionMode = Box.SelectionModeEnum.Shading;
		box.CurrentSelection = new RectangleF(100, 100, 50, 50);
		// The private DrawImage method is called with a Graphics on this 400x300 bitmap, so what
		// the box paints can be read back as pixels.
		Bitmap shot = new Bitmap(400, 300);
		using (Graphics g = Graphics.FromImage(shot))
			typeof(Box).GetMethod("DrawImage", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(box, new object[] { g, false });
		SamePixel(src.GetPixel(120, 120), shot.GetPixel(120, 120));
		Color s = src.GetPixel(60, 70);
		// Outside the selection each channel is lowered by 50, with 0 as the floor. At zoom 100
		// and zero offset, view point (60, 70) is image pixel (60, 70).
		SamePixel(Color.FromArgb(Math.Max(0, s.R - 50), Math.Max(0, s.G - 50), Math.Max(0, s.B - 50)), shot.GetPixel(60, 70));
	}

	[Fact]
	public void GetSelectedImageCopiesTheSelectedPixels()
	{
		box.Image = src;
		box.CurrentSelection = new RectangleF(10, 20, 30, 40);
		Bitmap part = (Bitmap)box.GetSelectedImage();
		Assert.Equal(new Size(30, 40), part.Size);
		// The copy's corners are the first and last selected pixels, (10, 20) and (10 + 29, 20 +
		// 39).
		SamePixel(src.GetPixel(10, 20), part.GetPixel(0, 0));
		SamePixel(src.GetPixel(39, 59), part.GetPixel(29, 39));

		box.SelectionShape = Box.SelectionShapeEnum.Ellipse;
		// With an ellipse, corners outside the shape take the fill colour, while the centre (15,
		// 20) is image pixel (25, 40).
		part = (Bitmap)box.GetSelectedImage(Color.Magenta);
		SamePixel(Color.Magenta, part.GetPixel(0, 0));
		SamePixel(src.GetPixel(25, 40), part.GetPixel(15, 20));

		box.CurrentSelection = new RectangleF(10, 20, 0.5f, 40);
		// A selection less than one pixel wide gives null.
		Assert.Null(box.GetSelectedImage());
	}

	[Fact]
	public void GetVisibleImageIsTheViewWithoutScrollBars()
	{
		box.Image = src;
		box.ImageOffset = new PointF(-50, -40);
		Bitmap view = (Bitmap)box.GetVisibleImage();
		Assert.Equal(new Size(400 - Bar("VScroll").Width, 300 - Bar("HScroll").Height), view.Size);
		// An offset of (−50, −40) at zoom 100 puts image pixel (50, 40) at the top left of the
		// view.
		SamePixel(src.GetPixel(50, 40), view.GetPixel(0, 0));
		SamePixel(src.GetPixel(150, 140), view.GetPixel(100, 100));
	}

	[Fact]
	public void PointConversionsAreInverseAndKnowTheImageBounds()
	{
		box.Image = src;
		box.Zoom = 200;
		box.ImageOffset = new PointF(-50, -40);
		PointF inImage = box.PointToImage(new PointF(100, 100));
		// The image point is the client point / 2 minus the offset: 100 / 2 + 50 = 100 and 100 / 2
		// + 40 = 90. So the offset is counted in image pixels.
		Assert.Equal(new PointF(100, 90), inImage);
		Assert.Equal(new PointF(100, 100), box.PointToClient(inImage));
		// Points past the 800-pixel right edge, or left of 0, count as outside.
		Assert.True(box.IsPointInsideImage(new PointF(0, 0)));
		Assert.False(box.IsPointInsideImage(new PointF(1600, 10)));
		box.ImageOffset = PointF.Empty;
		Assert.False(box.IsPointInsideImage(new PointF(-1, 10)));
	}

	[Fact]
	public void BrightnessAddsToEachChannelWithinRange()
	{
		Bitmap b = new Bitmap(3, 2, PixelFormat.Format24bppRgb);
		b.SetPixel(1, 1, Color.FromArgb(100, 200, 250));
		// Brightness adds to each channel and clamps to 0..255. Adding 50 to 100, 200, 250 gives
		// 150, 250, 255; subtracting 200 from that gives 0, 50, 55.
		Assert.True(Box.Brightness(b, 50));
		SamePixel(Color.FromArgb(150, 250, 255), b.GetPixel(1, 1));
		Assert.True(Box.Brightness(b, -200));
		SamePixel(Color.FromArgb(0, 50, 55), b.GetPixel(1, 1));
		// 300 is outside the accepted range, so the call returns false and the pixels stay as they
		// were.
		Assert.False(Box.Brightness(b, 300));
		SamePixel(Color.FromArgb(0, 50, 55), b.GetPixel(1, 1));
	}

	[Fact]
	public void ClearingTheImageClearsSelectionAndScrollBars()
	{
		box.Image = src;
		box.CurrentSelection = new RectangleF(10, 10, 20, 20);
		Assert.True(Bar("HScroll").Visible);
		// Setting Image to null empties the selection and hides both scroll bars.
		box.Image = null;
		Assert.True(box.CurrentSelection.IsEmpty);
		Assert.False(Bar("HScroll").Visible || Bar("VScroll").Visible);
	}

	[Fact]
	public void WithoutRegistrationNothingIsHandedOut()
	{
		// With the flag cleared, a wrong key leaves the box unregistered, and a valid selection
		// then yields null.
		SetRegistered(false);
		Box.Register("not the key");
		box.Image = src;
		box.CurrentSelection = new RectangleF(10, 20, 30, 40);
		Assert.Null(box.GetSelectedImage());
	}
}
