/*
 * Shows a bitmap in a scrollable PictureBox that can zoom, pan, fit or stretch the image, and lets
 * the user draw a rectangular or elliptical selection. The view is held as a zoom factor per axis
 * (imgZoomX, imgZoomY) and an offset (imgX, imgY) in image pixels, so a client point equals (image
 * point + offset) * zoom. Mouse handlers update the offset, zoom or selection. UpdateScrolls then
 * works out the viewport ScrW x ScrH left after the scroll bars, clamps the offset and syncs the
 * bars. Paint only redraws from this shared state. At run time nothing is drawn unless Register
 * has been called with the matching key.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;

namespace ImageBox
{
	[Designer( "System.Windows.Forms.Design.ParentControlDesigner, System.Design" , typeof(System.ComponentModel.Design.IDesigner ) ) ]
	public class ImageBox : System.Windows.Forms.PictureBox
	{
		#region Declarations
		// I have made these private, because for you to
		// have to do all that reums for no reason
		// is just wrong IMO.
		private float imgZoom=1f;
		/// <summary>
		/// Separate per-axis zoom factors; they differ only after Stretch, otherwise both equal
		/// imgZoom.
		/// </summary>
		private float imgZoomX=1f;
		private float imgZoomY=1f;
		/// <summary>
		/// Every zoom path clamps to this range: 1% to 1600%.
		/// </summary>
		private const float minZoom=0.01f;
		private const float maxZoom=16f;

		/// <summary>
		/// Docked bars, shown only when the zoomed image overflows the viewport; UpdateScrolls sets
		/// their range and visibility.
		/// </summary>
		System.Windows.Forms.VScrollBar VScroll;
		System.Windows.Forms.HScrollBar HScroll;
		/// <summary>
		/// Selection in image pixel coordinates, not client coordinates, so it stays on the same
		/// pixels when the view zooms or scrolls.
		/// </summary>
		private System.Drawing.RectangleF selRect=RectangleF.Empty;
		private System.Windows.Forms.ImageList imglMain;
		private System.ComponentModel.IContainer components;
		
		private bool selectionKeepRatio=false;
		/// <summary>
		/// Width divided by height, used when SelectionKeepRatio is on; a value of zero or less
		/// turns ratio keeping off in MouseMove.
		/// </summary>
		private float selectionRatio=4f/3f;
		private ImageBoxMode mode= ImageBoxMode.Default;
		private SelectionModeEnum selectionMode= SelectionModeEnum.DashedLine;
		private SelectionShapeEnum selectionShape=SelectionShapeEnum.Rectangle;
		private ImagePositionEnum imagePosition= ImagePositionEnum.Default;
		private SizeModeEnum sizeMode= SizeModeEnum.Free;

		/// <summary>
		/// The control's own 32-bit copy of the assigned image, disposed when it is replaced and in
		/// Dispose.
		/// </summary>
		private Bitmap bmpImage;

		/// <summary>
		/// ScrW2/ScrH2 hold the full client size from the last Resize; ScrW/ScrH are the viewport
		/// left after any visible scroll bars. imgW/imgH are the image size in pixels.
		/// </summary>
		private int ScrW,ScrH,ScrW2,ScrH2,imgW,imgH;
		/// <summary>
		/// Image offset in image pixels; zero or negative when scrolled, positive only when the
		/// image is centred in a larger view.
		/// </summary>
		private float imgX,imgY;

		/// <summary>
		/// Set only by ChangeImage so the Image setter keeps the current offset and zoom.
		/// </summary>
		private bool changingImage=false;
		private Cursor curPanOff,curPanOn,curZoom,curZoomIn,curZoomOut;

		/// <summary>
		/// True while a mouse press in Pan, Select, Zoom or ZoomIn mode is being dragged; MouseMove
		/// does nothing without it.
		/// </summary>
		private bool Drag=false;
		/// <summary>
		/// Client coordinates of the press point (1) and the latest move point (2).
		/// </summary>
		private int DragX1,DragY1,DragX2,DragY2;
		private int lastX,lastY;
		/// <summary>
		/// Lazily built copy of bmpImage darkened by 50, drawn under the selection in Shading mode;
		/// set to null whenever the image changes so it is rebuilt.
		/// </summary>
		private Bitmap bmpDarken=null;
		/// <summary>
		/// Rectangle being dragged, in image pixels; in Zoom/ZoomIn it decides on mouse up how far
		/// to zoom.
		/// </summary>
		private System.Drawing.RectangleF selTemp=RectangleF.Empty;

		public delegate void EventSelectionChanged();
		public delegate void EvenSelectionDragEnd();
		/// <summary>
		/// Raised on every mouse move while a selection is dragged, after CurrentSelection has been
		/// updated.
		/// </summary>
		public event EventSelectionChanged SelectionChanged;
		/// <summary>
		/// Raised on mouse up in Select mode.
		/// </summary>
		public event EvenSelectionDragEnd SelectionDragEnd;

		// Options can be section of selected area or can can continue through the mode
		public enum ImageBoxMode {Default, Pan, Select, Zoom, ZoomIn, ZoomOut};
		// Exclusive options
		public enum SelectionModeEnum {DashedLine, Shading};
		public enum SelectionShapeEnum {Rectangle, Ellipse};
		public enum ImagePositionEnum {Default, CenterVertical, CenterHorizontal, CenterBoth};
		/// <summary>
		/// Free keeps the zoom the user set; BestFit, FitWidth and FitHeight pick one zoom from the
		/// view size; Stretch zooms the two axes independently.
		/// </summary>
		public enum SizeModeEnum {Free, BestFit, FitWidth, FitHeight, Stretch};
		#endregion

		#region Component Designer generated code
		/// <summary> 
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
				if (bmpImage!=null)
					bmpImage.Dispose();
				if (bmpDarken!=null)
					bmpDarken.Dispose();
				// The five cursors are created in the constructor, so they are released here
				// together with the bitmaps.
				curPanOff.Dispose(); curPanOn.Dispose(); curZoom.Dispose(); curZoomIn.Dispose(); curZoomOut.Dispose();
			}
			base.Dispose( disposing );
		}


		/// <summary>
		/// Builds the two docked scroll bars and wires the resize, paint, mouse and scroll
		/// handlers; everything else in the class relies on these handlers.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			this.imglMain = new System.Windows.Forms.ImageList(this.components);
			this.VScroll = new System.Windows.Forms.VScrollBar();
			this.HScroll = new System.Windows.Forms.HScrollBar();
			this.SuspendLayout();
			//
			// imglMain
			//
			this.imglMain.ColorDepth = System.Windows.Forms.ColorDepth.Depth24Bit;
			this.imglMain.ImageSize = new System.Drawing.Size(16, 16);
			this.imglMain.TransparentColor = System.Drawing.Color.Transparent;
			//
			// VScroll
			//
			this.VScroll.Dock = System.Windows.Forms.DockStyle.Right;
			this.VScroll.Location = new System.Drawing.Point(113, 17);
			this.VScroll.Name = "VScroll";
			this.VScroll.TabIndex = 0;
			this.VScroll.Visible = false;
			this.VScroll.Scroll += new System.Windows.Forms.ScrollEventHandler(this.VScroll_Scroll);
			//
			// HScroll
			//
			this.HScroll.Cursor = System.Windows.Forms.Cursors.Default;
			this.HScroll.Dock = System.Windows.Forms.DockStyle.Bottom;
			this.HScroll.Location = new System.Drawing.Point(198, 17);
			this.HScroll.Name = "HScroll";
			this.HScroll.TabIndex = 0;
			this.HScroll.Visible = false;
			this.HScroll.Scroll += new System.Windows.Forms.ScrollEventHandler(this.HScroll_Scroll);
			//
			// ImageBox
			//
			this.SetStyle(ControlStyles.ContainerControl, true);

			this.BackColor = System.Drawing.Color.White;
			this.Controls.Add(this.HScroll);
			this.Controls.Add(this.VScroll);
			this.Resize += new System.EventHandler(this.ImageBox_Resize);
			this.Paint += new System.Windows.Forms.PaintEventHandler(this.ImageBox_Paint);
			this.MouseUp += new System.Windows.Forms.MouseEventHandler(this.ImageBox_MouseUp);
			this.MouseMove += new System.Windows.Forms.MouseEventHandler(this.ImageBox_MouseMove);
			this.MouseDown += new System.Windows.Forms.MouseEventHandler(this.ImageBox_MouseDown);
			this.ResumeLayout(false);
		}
		#endregion

		public ImageBox()
		{
			// The container class, required by Microsoft for the IDE
			InitializeComponent();
			HScroll.Cursor = Cursors.Arrow;
			VScroll.Cursor = Cursors.Arrow;

			// Cursor(Type, string) loads each cursor from a resource embedded in the assembly that
			// defines this type, found by name.
			Type t=this.GetType();
			curPanOff = new Cursor(t, "cursors.pan_off.cur");
			curPanOn = new Cursor(t, "cursors.pan_on.cur");
			curZoom = new Cursor(t, "cursors.zoom.cur");
			curZoomIn = new Cursor(t,"cursors.zoom_in.cur");
			curZoomOut = new Cursor(t,"cursors.zoom_out.cur");
		}
		#region Getters and Setters
		/// <summary>
		/// Setting the mode only changes the cursor and redraws; no mouse handling happens until
		/// the next press.
		/// </summary>
		public ImageBoxMode Mode
		{
			get{return mode;}
			set
			{
				mode=value;
				if (!this.DesignMode)
				{
					switch (mode)
					{
						case ImageBoxMode.Default:
						case ImageBoxMode.Select:
							this.Cursor = Cursors.Default;
							break;
						case ImageBoxMode.Pan:
							this.Cursor = curPanOff;
							break;
						case ImageBoxMode.Zoom:
							this.Cursor = curZoom;
							break;
						case ImageBoxMode.ZoomIn:
							this.Cursor = curZoomIn;
							break;
						case ImageBoxMode.ZoomOut:
							this.Cursor = curZoomOut;
							break;
						default:
							this.Cursor = Cursors.Default;
							break;
					}
				}
				this.Invalidate();
			}
		}

		public SelectionModeEnum SelectionMode
		{
			get{return selectionMode;}
			set
			{
				selectionMode=value;
				// While dragging, MouseMove already invalidates the control on every step.
				if (!Drag && !selRect.IsEmpty)
					// If selRect is empty there is
					// no need to redraw the control
					this.Invalidate();
			}
		}

		public SelectionShapeEnum SelectionShape 
		{
			get{return selectionShape;}
			set
			{selectionShape=value;}
		}

		public RectangleF CurrentSelection
		{
			get{return selRect;}
			set
			{
				// Clamps the rectangle to the image bounds. Example: (-10, 20, 100, 50) on an 80
				// pixel wide image gives left 0 and right min(80, 90) = 80, so the result is (0,
				// 20, 80, 50).
				float left= Math.Max(0f, value.Left);
				float right= Math.Min(imgW, value.Right);
				float top= Math.Max(0f, value.Top);
				float bottom= Math.Min(imgH, value.Bottom);
				selRect= new RectangleF(left, top, right-left, bottom-top);
				this.Invalidate();
			}
		}

		public SizeModeEnum SizeMode
		{
			get{return sizeMode;}
			set
			{
				// Refitting runs only on a real change, so setting the same mode again does not
				// reset a zoom the user has changed.
				if (sizeMode!=value)
				{
					sizeMode=value;
					SetCurrentSize(value);
				}
			}
		}

		public ImagePositionEnum ImagePosition
		{
			get{return imagePosition;}
			set
			{
				imagePosition=value;
				// SetPosition reports whether the offset moved, so the control redraws only when
				// something changed.
				if (SetPosition())
					this.Invalidate();
			}
		}

		public float Zoom
		{
			get{return imgZoom*100f;}
			set
			{
				// The property is a percentage. For example, 250 gives a factor of 2.5, and 0.5
				// gives 0.005, which is then raised to 0.01.
				imgZoom= value/100f;
				if (imgZoom<minZoom)
					imgZoom=minZoom;
				if (imgZoom>maxZoom)
					imgZoom=maxZoom;
				// In the fit and stretch modes only imgZoom changes here; the per-axis factors
				// that drawing uses keep their fitted values.
				if (sizeMode==SizeModeEnum.Free)
					imgZoomX=imgZoomY=imgZoom;

				UpdateScrolls();
				this.Invalidate();
			}
		}

		public PointF ImageOffset
		{
			get{return new PointF(imgX, imgY);}
			set
			{
				// to make sure the image won't be scrolled outside the list
				imgX= Math.Max(value.X, -imgW);
				// Keeps the offset from going past minus the image size; MoveImage then clamps it
				// further to the view.
				imgY= Math.Max(value.Y, -imgH);
				
				// MoveImage may change imgX/imgY again, so the stored offset can differ from the
				// value passed in.
				MoveImage(imgX,imgY);
				this.Invalidate();
			}
		}

		public Image Image
		{
			get{return bmpImage;}
			set
			{
				// Errors while freeing the old bitmaps are ignored, so a new image is always
				// assigned.
				if (bmpImage!=null)
				{
					try
					{
						bmpImage.Dispose();
						if (bmpDarken!=null)
							bmpDarken.Dispose();
						GC.Collect();
					}
					catch
					{}
				}
				bmpDarken=null;
				if (value==null)
				{
					bmpImage=null;
					imgW=imgH=0;
					imgX=imgY= 0;
					imgZoom = imgZoomX = imgZoomY = 1f;
					ClearSelection();
					UpdateScrolls();
				}
				else
				{
					// Draws the source into a new 32bpp ARGB bitmap, so the control keeps its own
					// copy and the caller can dispose theirs.
					bmpImage= new Bitmap(value.Width, value.Height, System.Drawing.Imaging.PixelFormat.Format32bppArgb);
					Graphics g;
					g = Graphics.FromImage(bmpImage);
					g.DrawImage(value, 0,0,value.Width,value.Height);
					g.Dispose();

					imgW=bmpImage.Width;
					imgH=bmpImage.Height;
					ClearSelection();
					// A new image resets the offset and refits. ChangeImage skips this step so
					// that an image of the same size shows in the same place.
					if (!changingImage)
					{
						imgX=imgY=0f;
						// The imgX and imgY must be set before SetZoom is called
						if (sizeMode==SizeModeEnum.Free)
							SetZoom(1f);
						else
							SetCurrentSize(sizeMode);
					}
				}
			}
		}

		public bool SelectionKeepRatio
		{
			get{return selectionKeepRatio;}
			set{selectionKeepRatio=value;}
		}

		public float SelectionRatio
		{
			get{return selectionRatio;}
			set{selectionRatio=value;}
		}
		#endregion

		#region Public Methods
		// changeImage(Image newImage)
		//Method to change the picture without changing the position and size of the image
		public void ChangeImage(Image newImage)
		{
			// Sets the flag only for the duration of the Image setter call.
			changingImage= true;
			this.Image=newImage;
			changingImage=false;
		}

		// isPointInsideImage(PointF pnt)
		// Verifies if the given point is inside the image area or not
		public bool IsPointInsideImage(PointF pnt) 
		{
			// Maps through the current offset and zoom; the right and bottom edges are excluded,
			// so a point exactly at imgW is outside.
			pnt = PointToImage(pnt);
			if (pnt.X < 0 || pnt.X >= imgW || pnt.Y < 0 || pnt.Y >= imgH)
				return false;
			else
				return true;
		}

		public PointF PointToImage(PointF pnt)
		{
			// Inverse of PointToClient. Example: zoom 2, imgX -100, client x 100 gives 100/2 + 100
			// = image x 150.
			return new PointF(pnt.X/imgZoomX-imgX,pnt.Y/imgZoomY-imgY);
		}

		private void PointToImage(ref float x, ref float y)
		{
			x=x/imgZoomX-imgX;
			y=y/imgZoomY-imgY;
		}

		public PointF PointToClient(PointF pnt)
		{
			// Example: image x 150, imgX -100, zoom 2 gives (150 - 100) * 2 = client x 100.
			return new PointF((pnt.X+imgX)*imgZoomX, (pnt.Y+imgY)*imgZoomY);
		}

		public void ClearSelection()
		{
			selRect=System.Drawing.RectangleF.Empty;
			this.Invalidate();
		}

		public Image GetSelectedImage()
		{
			return GetSelectedImage(System.Drawing.Color.White);
		}

		/* getSelectedImage(Color backColor)
		 * Method to return the image of the section selected
		 * backColor defines the background color of a .JPG image
		 */
		public Image GetSelectedImage(Color _backColor)
		{
			// Returns null at run time until Register has succeeded.
			if (!Registered)
				return null;
			// No selection, or one under a pixel, has no image.
			if (bmpImage==null || (int)selRect.Width<1 || (int)selRect.Height<1)
				return null;

			Bitmap bmpTemp;
			Graphics g;
			// The selection size is truncated, so a 10.7 x 5.2 selection gives a 10 x 5 bitmap. It
			// is 24bpp, so the background colour fills whatever the ellipse clip leaves out.
			bmpTemp= new Bitmap((int)selRect.Width,(int)selRect.Height,System.Drawing.Imaging.PixelFormat.Format24bppRgb);
			g = Graphics.FromImage(bmpTemp);
			g.Clear(_backColor);
			// Clipping to the ellipse inscribed in the output bitmap keeps only the elliptical
			// part of the selection.
			if (selectionShape== SelectionShapeEnum.Ellipse)
			{
				System.Drawing.Drawing2D.GraphicsPath gp= new System.Drawing.Drawing2D.GraphicsPath();
				gp.AddEllipse(0,0,bmpTemp.Width,bmpTemp.Height);
				g.SetClip(gp);
				gp.Dispose();
			}
			// Copies the selRect source area at 1:1 scale, regardless of the current zoom.
			g.DrawImage(bmpImage,0,0,selRect,GraphicsUnit.Pixel);
			g.Dispose();
			return bmpTemp;
		}

		public Image GetVisibleImage()
		{
			// The result is the size of the current viewport. JustImage skips the darkened copy,
			// the selection and the drag box.
			Bitmap bmp=new Bitmap(ScrW,ScrH,System.Drawing.Imaging.PixelFormat.Format24bppRgb);
			Graphics g=Graphics.FromImage(bmp);
			g.Clear(this.BackColor);
			// Draws the image with the current offset and zoom, exactly as the control paints it
			// on screen.
			DrawImage(g, true);
			g.Dispose();
			return bmp;
		}
		#endregion

		#region Internal Methods
		private void ImageBox_Resize(object sender, System.EventArgs e)
		{
			// The full client size is cached before scroll bars are subtracted; UpdateScrolls
			// starts from these values each time.
			ScrW = ScrW2 = this.ClientRectangle.Width;
			ScrH = ScrH2 = this.ClientRectangle.Height;
			
			// A fitted mode is recomputed on every resize so the image keeps its fit.
			if (sizeMode!=SizeModeEnum.Free)
				SetCurrentSize(sizeMode);
			
			UpdateScrolls();
			this.Invalidate();
		}

		/// <summary>
		/// Works out the offset that the ImagePosition setting calls for, in image pixels, and
		/// reports whether it changed.
		/// </summary>
		private bool SetPosition()
		{
			float x,y;
			x=imgX;
			y=imgY;
			if (imagePosition==ImagePositionEnum.CenterVertical || imagePosition==ImagePositionEnum.CenterBoth)
			{
				// Centre offset in image pixels. Example: ScrH 300, imgH 100, zoom 2: 200 + 0.5 <
				// 300, so y = (300 - 200) / 2 / 2 = 25, which is 50 client pixels.
				if (imgH*imgZoomY+0.5 < ScrH)
					y=((ScrH-imgH*imgZoomY)/2/imgZoomY);
				else
					y=0;
			}
			if (imagePosition==ImagePositionEnum.CenterHorizontal || imagePosition==ImagePositionEnum.CenterBoth)
			{
				if (imgW*imgZoomX+0.5 < ScrW)
					x=((ScrW-imgW*imgZoomX)/2/imgZoomX);
				else
					x=0;
			}
			// In Default, an axis that fits inside the view is pinned to the top or left edge; an
			// axis larger than the view keeps its scroll offset.
			if (imagePosition==ImagePositionEnum.Default)
			{
				if (imgH*imgZoomY+0.5 < ScrH)
					y=0;
				if (imgW*imgZoomX+0.5 < ScrW)
					x=0;
			}

			// Scroll bar values are only resynced when the offset actually moved.
			if (x!=imgX || y!=imgY)
			{
				imgX= x;
				imgY= y;
				UpdateScrollsValues();
				return true;
			}
			else
				return false;
		}

		private void ImageBox_Paint(object sender, System.Windows.Forms.PaintEventArgs e)
		{
			if (!this.DesignMode)
			{
				// In the designer the image is drawn anyway; at run time nothing is painted until
				// Register has succeeded.
				if (!Registered)
					return;
			}

			DrawImage(e.Graphics, false);
		}

		private void DrawImage(Graphics gr, bool JustImage)
		{
			try
			{
				if (bmpImage!=null)
				{
					#region Draw the image
					Bitmap bmpTemp2;

					// The darkened image is used when there is a selection, or while one is being
					// dragged, so the selected area can then be redrawn bright on top of it.
					if (!JustImage && this.selectionMode==SelectionModeEnum.Shading &&
						(!selRect.IsEmpty || (Drag && Mode==ImageBoxMode.Select)))
					{
						// If its not JustImage and there is a selection
						if (bmpDarken==null)
							// Criate the Image with shading
						{
							if (bmpImage!=null)
								bmpDarken=(Bitmap) bmpImage.Clone();
							Brightness(bmpDarken, -50);
						}
						bmpTemp2=bmpDarken;			
					}
					else
						// Draw "normal" image
						bmpTemp2=bmpImage;
				
					float srcX,srcY,srcW,srcH,destX,destY,destW,destH;
					// The source rectangle is the visible part of the image. Example: imgX -100,
					// imgW 500, ScrW 300, zoom 2 gives srcX 100, srcW = min(150, 400) = 150 and
					// destW = min(300, 300) = 300.
					srcX=-imgX;
					srcY=-imgY;
					srcW=Math.Min(ScrW/imgZoomX,imgW+imgX);
					srcH=Math.Min(ScrH/imgZoomY,imgH+imgY);
					destX=0;
					destY=0;
					destW=Math.Min(ScrW, srcW*imgZoomX);
					destH=Math.Min(ScrH, srcH*imgZoomY);

                    RectangleF rectDest = new RectangleF(destX, destY, destW, destH);
                    RectangleF rectSrc = new RectangleF(srcX, srcY, srcW, srcH);

					// Zero or negative sizes are skipped; this happens, for example, when the
					// image is scrolled fully out of view.
					if (rectDest.Height>0 && rectDest.Width>0 && rectSrc.Width>0 && rectSrc.Height>0)
						gr.DrawImage(bmpTemp2, rectDest, rectSrc, GraphicsUnit.Pixel);
					#endregion

					#region Draw Selection
					switch (this.selectionMode)
					{
						case SelectionModeEnum.DashedLine:
						{
							// Image coordinates are mapped to client coordinates with (left +
							// imgX) * zoom, the same as PointToClient.
							RectangleF trueSelection=selRect;
							if (JustImage)
								trueSelection=new RectangleF(0,0,0,0);
							Rectangle selectionRect= new Rectangle((int) ((trueSelection.Left+imgX)*imgZoomX),
								(int) ((trueSelection.Top+imgY)*imgZoomY),
								(int) (trueSelection.Width*imgZoomX),
								(int) (trueSelection.Height*imgZoomY));	
							if (this.selectionShape==SelectionShapeEnum.Ellipse)
							{
								System.Drawing.Pen pen= new Pen(Color.Black, 1f);
								pen.DashStyle= System.Drawing.Drawing2D.DashStyle.Dash;
								pen.DashPattern= new float[]{7,5,7,5};
								if (selectionRect.Width>0 && selectionRect.Height>0)
									gr.DrawEllipse(pen,selectionRect);									
								pen.Dispose();
							}
							else
							{
								// The rectangle shape is drawn as a black and white focus
								// rectangle rather than with the dashed pen.
								ControlPaint.DrawFocusRectangle(gr, selectionRect, Color.Black, Color.White);
							}
						}
							break;
						case SelectionModeEnum.Shading:
						{
							// Draw the true (in coordinates) 
							RectangleF trueSelection=selRect;
							if (JustImage)
								trueSelection=new RectangleF(0,0,0,0);
							float trueX,trueY,trueW,trueH;
							// Maps the selection to client space so the bright original pixels are
							// drawn exactly over the darkened area.
							trueX=(trueSelection.Left+imgX)*imgZoomX;
							trueY=(trueSelection.Top+imgY)*imgZoomY;
							trueW=trueSelection.Width*imgZoomX;
							trueH=trueSelection.Height*imgZoomY;

							RectangleF selectionRect= new RectangleF(trueX, trueY, trueW, trueH);
							// The clip set on the paint Graphics limits the following draw call to
							// the ellipse.
							if (selectionShape==SelectionShapeEnum.Ellipse)
							{								
								// Draw in a region using clipping
								System.Drawing.Drawing2D.GraphicsPath gp= new System.Drawing.Drawing2D.GraphicsPath();
								gp.AddEllipse(selectionRect);
								gr.SetClip(gp);
								gp.Dispose();
							}
							// Draws the selected area from the original image over the darkened
							// background, so the selection appears at full brightness.
							if (selectionRect.Width>0 && selectionRect.Height>0 && selRect.Width>0 && selRect.Height>0)
								gr.DrawImage(bmpImage, selectionRect, selRect, GraphicsUnit.Pixel);
						}
							break;
					}
					#endregion

						#region Draw Drag Grafix (The little box as the mouse is moving while pressed down on Zoom/ZoomIn
					if (!JustImage)
					{
						if (mode == ImageBoxMode.ZoomIn || mode == ImageBoxMode.Zoom)
						{
							if (Drag)
							{
								// The drag box is shown only once it is at least 2 client pixels
								// wide or tall.
								if (selTemp.Width*imgZoomX>=2 || selTemp.Height*imgZoomY>=2)
								{
									Rectangle selectionRect= new Rectangle((int) ((selTemp.Left+imgX)*imgZoomX),
										(int) ((selTemp.Top+imgY)*imgZoomY),
										(int) (selTemp.Width*imgZoomX),
										(int) (selTemp.Height*imgZoomY));	
									if (selectionRect.Width>0 && selectionRect.Height>0)
										gr.DrawRectangle(Pens.Black,selectionRect);
								}
							}
						}
					}
					#endregion

				}
			}
			catch(Exception)
			{
				// Intentional fall through.
			}
		}

		/// <summary>
		/// Adds nBrightness to every colour byte and clamps it to 0..255. Example: with -50, a byte
		/// of 200 becomes 150 and 30 becomes 0. Returns false and leaves the bitmap unchanged when
		/// the value is outside -255..255.
		/// </summary>
		public static unsafe bool Brightness(Bitmap b, int nBrightness)
		{
			if (nBrightness < -255 || nBrightness > 255)
				return false;

			System.Drawing.Imaging.BitmapData bmData = b.LockBits(new Rectangle(0, 0, b.Width, b.Height), System.Drawing.Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format24bppRgb);

			int stride = bmData.Stride;

			System.IntPtr Scan0 = bmData.Scan0;

			int nVal = 0;

			unsafe
			{
				byte *p = (byte *)(void *)Scan0;
				// Stride can be larger than three bytes per pixel times the width; the padding is
				// skipped at the end of each row.
				int nOffset = stride - b.Width*3;

				int nWidth = b.Width * 3;

				for(int y=0;y<b.Height;++y)
				{
					for(int x=0; x < nWidth; ++x )
					{
						// Each of the three bytes of a pixel is treated alike, so the colour order
						// does not matter.
						nVal = p[0] + nBrightness;

						if (nVal < 0) 
							nVal = 0;

						if (nVal > 255) 
							nVal = 255;

						p[0] = (byte)nVal;
						p++;
					}
					p += nOffset;
				}
			}

			b.UnlockBits(bmData);
			return true;
		}

		private void ImageBox_MouseDown(object sender, System.Windows.Forms.MouseEventArgs e)
		{
			DragX1=e.X;
			DragY1=e.Y;
			lastX= DragX1;
			lastY= DragY1;
			// Any drag box left from the previous gesture is cleared here, before MouseMove and
			// MouseUp read it.
			selTemp=Rectangle.Empty;
			switch (mode)
			{
				#region ModeDefault
				case ImageBoxMode.Default:
					break;
				#endregion
				#region ModePan
				case ImageBoxMode.Pan:
					if (!this.DesignMode)
						this.Cursor=curPanOn;
					// BestFit and Stretch cannot pan, because the image is sized to the view
					// there.
					if (sizeMode == SizeModeEnum.Free || sizeMode == SizeModeEnum.FitHeight || sizeMode == SizeModeEnum.FitWidth)
						Drag=true;
					break;
				#endregion
				#region ModeSelect
				case ImageBoxMode.Select:
					// The darkened copy is rebuilt on each press, so it always matches the current
					// image.
					if (bmpImage!=null)
					{
						// The shaded copy is rebuilt on every select press so it matches the
						// current image. The previous copy is released first.
						if (bmpDarken!=null)
							bmpDarken.Dispose();
						bmpDarken=(Bitmap) bmpImage.Clone();
						Brightness(bmpDarken, -50);
					}
					// If button is left or right it will be only a Select form start and
					// drag
					Drag=true;
					break;
					#endregion
				#region ModeZoom
				case ImageBoxMode.Zoom:
				case ImageBoxMode.ZoomOut:
					int manualRefresh=0;
					// A right click in Zoom mode, or any click in ZoomOut mode, halves the zoom at
					// once around the click point and starts no drag. MouseUp then leaves the zoom
					// alone.
					if (mode == ImageBoxMode.ZoomOut || (mode == ImageBoxMode.Zoom && e.Button==System.Windows.Forms.MouseButtons.Right))
						manualRefresh=1;
					if (manualRefresh == 0)
						Drag=true;
					else
					{
						sizeMode=SizeModeEnum.Free;
						// Any zoom by mouse switches to Free so the new zoom is not replaced by a
						// fitted one.
						SetCenteredZoom(imgZoom/2f, DragX1, DragY1);
					}
					break;
				#endregion
				#region ModeZoomIn
				case ImageBoxMode.ZoomIn:
					Drag=true;
					break;
				#endregion
				default:
					break;
			}

		}

		private void ImageBox_MouseMove(object sender, System.Windows.Forms.MouseEventArgs e)
		{
			if (Drag)
			{
				// Called on every mouse move, but it only acts between a press that set Drag and
				// the following mouse up.
				int x = e.X; int y = e.Y;
				DragX2 = x; DragY2 = y;
				if (mode == ImageBoxMode.Pan)
				{
					float newX=imgX, newY=imgY;
					// Panning only moves an axis on which the image is larger than the view. The
					// client delta is divided by the zoom, so dragging 40 pixels at zoom 2 moves
					// the offset by 20 image pixels.
					if (imgW*imgZoomX>=ScrW)
						newX += (x-lastX)/imgZoomX;
					if (imgH*imgZoomY>=ScrH)
						newY += (y-lastY)/imgZoomY;
					MoveImage(newX, newY);
				}
				else if (mode == ImageBoxMode.Select || mode == ImageBoxMode.ZoomIn || mode == ImageBoxMode.Zoom)
				{
					// Normalises the drag to a top-left corner and a positive size, so dragging up
					// or left also works.
					float DX1=Math.Min(DragX1, DragX2);
					float DY1=Math.Min(DragY1, DragY2);
					float DW=Math.Abs(DragX2-DragX1);
					float DH=Math.Abs(DragY2-DragY1);
					// The corner is mapped with the offset and zoom, but the size only needs
					// dividing by the zoom.
					PointToImage(ref DX1, ref DY1);
					DW/=imgZoomX;
					DH/=imgZoomY;
					selTemp=new RectangleF(DX1, DY1, DW, DH);
					if (mode == ImageBoxMode.Select)
					{
						// Without ratio keeping, the dragged rectangle is used as is; the
						// CurrentSelection setter clips it to the image.
						if (!SelectionKeepRatio || SelectionRatio<=0)
							CurrentSelection=selTemp;
						else
						{
							float startX=DragX1, startY=DragY1;
							PointToImage(ref startX, ref startY);
							// Limits the width to the room between the start point and the image
							// edge in the drag direction.
							DW=Math.Min(DW, DragX1<=DragX2?imgW-startX:startX);
							// Height available from the start point to the image edge in the drag
							// direction.
							float pW= (DragY1<=DragY2? imgH-startY : startY);
							float W,H;
							// Width rules if its ratio-derived height fits; otherwise height
							// rules. Example: ratio 4/3, width 200, available height 100: 200 /
							// (4/3) = 150 > 100, so H = 100 and W = 133.3.
							if (pW >= DW/SelectionRatio)
							{
								W=DW;
								H=DW/SelectionRatio;
							}
							else
							{
								H= pW;
								W= H*SelectionRatio;
							}
							// When dragging left or up, the box grows from the start point in that
							// direction.
							if (DragX1 > DragX2)
								startX-=W;
							if (DragY1 > DragY2)
								startY-=H;
							CurrentSelection=new RectangleF(startX, startY, W, H);
						}
						// Raised on every move, so handlers should be cheap.
						if (SelectionChanged!=null)
							SelectionChanged();
					}

				}
				lastX = DragX2;
				lastY = DragY2;
				this.Invalidate();
			}
		}

		private void ImageBox_MouseUp(object sender, System.Windows.Forms.MouseEventArgs e)
		{
			// Must be evaluated before Drag is cleared: in Zoom mode only a press that started a
			// drag (a left click) leads to zooming on release.
			int manualRefresh=0;
			if (mode == ImageBoxMode.Zoom && Drag)
				manualRefresh=0;
			else
				manualRefresh=1;
			// Ends the drag for every mode, including Default, where no drag was started.
			Drag=false;
			switch (mode)
			{
				case ImageBoxMode.Pan:
					if (!this.DesignMode)
						this.Cursor=curPanOff;
					break;
				case ImageBoxMode.Select:
					if (this.SelectionDragEnd!=null)
						SelectionDragEnd();
					break;
				case ImageBoxMode.Zoom:
				case ImageBoxMode.ZoomIn:
					if (mode == ImageBoxMode.Zoom && manualRefresh!=0)
						break;
					sizeMode=SizeModeEnum.Free;
					// A box of at most 2 client pixels on both axes counts as a click: the zoom
					// doubles around the press point and the position resets to Default.
					if (selTemp.Width*imgZoomX<=2 && selTemp.Height*imgZoomY<=2)
					{
						imagePosition=ImagePositionEnum.Default;
						SetCenteredZoom(imgZoom*2, DragX1, DragY1);
					}
					else
					{
						// Picks the zoom at which the dragged box just fits the view. Example: a
						// 100 x 50 box in a 400 x 300 view gives min(4, 6) = 4.
						float pW= ScrW/ selTemp.Width;
						float pH= ScrH/ selTemp.Height;
						float val = Math.Min(pW, pH);
						// Places the box's top-left corner at the view's top-left corner.
						SetPosZoom(val, selTemp.X, selTemp.Y);
					}
					break;
			}
		}

		private void MoveImage(float newX, float newY)
		{
			// to make sure the image won't be scrolled outside the list
			imgX = newX;
			imgY = newY;
			// Centring only holds on an axis where the image fits inside the view; elsewhere the
			// offset is clamped like Default.
			bool newImagePositionCenterH=(imagePosition==ImagePositionEnum.CenterBoth ||
				imagePosition==ImagePositionEnum.CenterHorizontal) && 
				ScrW >= imgW*imgZoomX;
			bool newImagePositionCenterV=(imagePosition==ImagePositionEnum.CenterBoth ||
				imagePosition==ImagePositionEnum.CenterVertical) && 
				ScrH >= imgH*imgZoomY;
			// An image that fits on a non-centred axis is pinned to offset 0.
			if (imgW*imgZoomX<=ScrW && !newImagePositionCenterH)
				imgX = 0;
			if (imgH*imgZoomY<=ScrH && !newImagePositionCenterV)
				imgY = 0;

			if (!newImagePositionCenterH)
			{
				// Clamps the offset to the range minus (imgW minus the view width) to 0, so no gap
				// shows. Example: imgW 500, ScrW 300, zoom 1: range -200..0, so -250 becomes -200.
				if (imgX>0)
					imgX=0;
				else
				{
					if (imgX+imgW<ScrW/imgZoomX)
						imgX = ScrW/imgZoomX - imgW;
					if (imgW <= ScrW/imgZoomX)
						imgX = 0;
				}
			}
			if (!newImagePositionCenterV)
			{
				if (imgY > 0)
					imgY=0;
				else
				{
					if (imgY+imgH<ScrH/imgZoomY)
						imgY = ScrH/imgZoomY - imgH;
					if (imgH <= ScrH/imgZoomY)
						imgY = 0;
				}
			}
			UpdateScrollsValues();
		}

		/// <summary>
		/// Restores the viewport from the cached client size before recomputing the scroll bars.
		/// </summary>
		private void InitScrolls()
		{
			// init values
			ScrW = ScrW2;
			ScrH = ScrH2;
			HScroll.Value = VScroll.Value;
			UpdateScrolls();
		}

		private void UpdateScrolls()
		{
			UpdateScrolls(false);
		}

		//simulate=true only forces to calculate the scroll bars visibility
		private void UpdateScrolls(bool simulate)
		{
			// The new visibility is computed first and only applied once both bars have been
			// decided.
			bool newHScrollVisible = HScroll.Visible;
			bool newVScrollVisible = VScroll.Visible;
			
			// When simulating, ScrW/ScrH start from their current values instead of the full
			// client size.
			if (!simulate)
			{
				ScrW = ScrW2;
				ScrH = ScrH2;
			}
			int i;
			// Two passes, because showing one bar can force the other. Example: a 400 x 300
			// client, a 390 x 310 image at zoom 1 and 17 pixel bars. Pass 1: no horizontal bar, a
			// vertical one, ScrW 383. Pass 2: 383 < 390, so the horizontal bar appears too.
			for (i=0;i<2;i++)		//Make it twice to ensure everything desired
			{
				if (ScrW < (int) (imgW*imgZoomX))
				{
					ScrH = this.ClientRectangle.Height - HScroll.Height;
					newHScrollVisible = true;
				}
				else
				{
					ScrH = this.ClientRectangle.Height;
					newHScrollVisible = false;
				}
				if (ScrH < (int) (imgH*imgZoomY))
				{
					ScrW = this.ClientRectangle.Width - VScroll.Width;
					newVScrollVisible = true;
				}
				else
				{
					ScrW = this.ClientRectangle.Width;
					newVScrollVisible = false;
				}
			}
			if (!simulate)
			{
				this.SuspendLayout();
				// Overflow in client pixels: how far the zoomed image exceeds the viewport.
				int ScrWMax = (int) (imgW*imgZoomX - ScrW);
				// The page step is a fifth of the overflow, capped at 100. Example: an overflow of
				// 600 gives step 100 and Maximum 700; an overflow of 200 gives step 40 and Maximum
				// 240.
				int HChange = Math.Min(100,ScrWMax/5);
				int ScrHMax = (int) (imgH*imgZoomY - ScrH);
				int VChange = Math.Min(100,ScrHMax/5);
				if (newHScrollVisible)
				{
					HScroll.Maximum = ScrWMax+HChange;
					HScroll.LargeChange = HChange;
				}
				if (newVScrollVisible)
				{
					VScroll.Maximum = ScrHMax+VChange;
					VScroll.LargeChange = VChange;
				}
				HScroll.Visible = newHScrollVisible;
				VScroll.Visible = newVScrollVisible;
				// The offset is clamped before the bar values are set from it, because
				// UpdateScrollsValues reads imgX/imgY.
				UpdateImagePos();
				UpdateScrollsValues();
				this.ResumeLayout();
			}
		}

		/// <summary>
		/// Converts the offset to client pixels for the bar values, capped at Maximum minus
		/// LargeChange.
		/// </summary>
		private void UpdateScrollsValues()
		{
			// The offset is zero or negative when scrolled, so its negation times the zoom is the
			// pixel scroll position.
			if (HScroll.Visible)
				HScroll.Value = Math.Min((int)(-imgX*imgZoomX), HScroll.Maximum-HScroll.LargeChange);
			if (VScroll.Visible)
				VScroll.Value = Math.Min((int)(-imgY*imgZoomY), VScroll.Maximum-VScroll.LargeChange);
		}

		/// <summary>
		/// Applies the position setting and then clamps the offset on each axis, depending on
		/// whether that axis scrolls or fits.
		/// </summary>
		private void UpdateImagePos()
		{
			// The centring offset from SetPosition is computed first; the clamps below may then
			// override it.
			SetPosition();
			if (HScroll.Visible)
			{
				// On a scrolling axis the offset stays between ScrW/zoom - imgW and 0, so the
				// image always fills the view.
				imgX= Math.Max((int)(-imgW*imgZoomX), imgX);
				imgX= Math.Min(0, imgX);
				imgX= Math.Max(imgX, ScrW/imgZoomX-imgW);
			}
			else
			{
				// On a non-scrolling, centred axis the offset stays between half the free space
				// and 0.
				if(imagePosition==ImagePositionEnum.CenterHorizontal ||
					imagePosition==ImagePositionEnum.CenterBoth)
				{
					imgX= Math.Min(0, imgX);
					imgX= Math.Max(imgX, (ScrW/imgZoomX-imgW)/2);
				}
				else
					imgX = 0;
			}
			if (VScroll.Visible)
			{
				imgY= Math.Max((int)(-imgH*imgZoomY), imgY);
				imgY= Math.Min(0, imgY);
				imgY= Math.Max(imgY, ScrH/imgZoomY-imgH);
			}
			else
			{
				if(imagePosition==ImagePositionEnum.CenterVertical ||
					imagePosition==ImagePositionEnum.CenterBoth)
				{
					imgY= Math.Min(0, imgY);
					imgY= Math.Max(imgY, (ScrH/imgZoomY-imgH)/2);
				}
				else
					imgY = 0;
			}
		}

		/// <summary>
		/// Converts the bar position back to an image offset. Example: Value 300 at zoom 2 gives
		/// imgX -150.
		/// </summary>
		private void HScroll_Scroll(object sender, System.Windows.Forms.ScrollEventArgs e)
		{
			// Only the offset changes here; the bar already shows the new value.
			imgX = -HScroll.Value/imgZoomX;
			this.Invalidate();
		}

		private void VScroll_Scroll(object sender, System.Windows.Forms.ScrollEventArgs e)
		{
			imgY = -VScroll.Value/imgZoomY;
			this.Invalidate();
		}

		/// <summary>
		/// Computes the zoom for a size mode from the cached full client size ScrW2/ScrH2, then
		/// applies it through SetZoom.
		/// </summary>
		private void SetCurrentSize(SizeModeEnum mode)
		{
			// Set zoom to fit the picture to the screen
			switch(mode)
			{
				case SizeModeEnum.Free:
					imgZoom=1;
					// Runs a simulate pass before the real one. The real pass starts again from
					// ScrW2/ScrH2 and also clamps and redraws.
					SetZoom(imgZoom, true);
					SetZoom(imgZoom, false);
					break;
				case SizeModeEnum.BestFit:
				{
					// Compares aspect ratios by cross-multiplying. Example: an 800 x 600 image in
					// a 400 x 400 view: 320000 >= 240000, so the width rules and the zoom is 0.5.
					if (imgW*ScrH2 >= ScrW2*imgH)
						SetZoom((float) ScrW2/imgW);
					else
						SetZoom((float) ScrH2/imgH);
					break;
				}
				case SizeModeEnum.FitWidth:
				{
					// When the fitted height overflows, a vertical bar will show, so the fit uses
					// the width minus that bar. If that no longer overflows, it falls back to
					// fitting the height.
					if ((float) ScrW2/imgW*imgH <= ScrH2)
						SetZoom((float) ScrW2/imgW);
					else
					{
						// Example: a 400 x 300 view, a 200 x 400 image and a 17 pixel bar: 383 /
						// 200 * 400 = 766 >= 300, so the zoom is 1.915.
						if ((float) (ScrW2-VScroll.Width)/imgW*imgH >= ScrH2)
							SetZoom((float) (ScrW2-VScroll.Width)/imgW);
						else
							SetZoom((float) ScrH2/imgH);
					}
					break;
				}
				case SizeModeEnum.FitHeight:
				{
					// Mirror of FitWidth, with the horizontal bar height in place of the vertical
					// bar width.
					if ((float) ScrH2/imgH*imgW <= ScrW2)
						SetZoom((float) ScrH2/imgH);
					else
					{
						if ((float) (ScrH2-HScroll.Height)/imgH*imgW >= ScrW2)
							SetZoom((float) (ScrH2-HScroll.Height)/imgH);
						else
							SetZoom((float) ScrW2/imgW);
					}
					break;
				}
				case SizeModeEnum.Stretch:
					// Only this mode sets different X and Y zooms; imgZoom, and so the Zoom
					// property, keeps its old value.
					SetZoom((float) ScrW2/imgW,(float) ScrH2/imgH, false);
					break;
			}
		}

		/// <summary>
		/// Zooms so that the image point under client (x, y) ends up at the centre of the view.
		/// </summary>
		private void SetCenteredZoom(float val, float x, float y)
		{
			// The click point must be mapped with the old zoom and offset, before the zoom is
			// changed below. Example: a click at (200, 150) at zoom 1 and offset 0 is image point
			// (200, 150). At zoom 2 in a 400 x 300 view, imgX = -200 + 100 = -100, which puts that
			// point at client x 200.
			PointToImage(ref x,ref y);
			// Bounds check
			if (val < minZoom)
				val = minZoom;
			if (val > maxZoom)
				val = maxZoom;
			// Setups
			imgZoom = imgZoomX = imgZoomY = val;
			// calculate x and y to position the center of the zoom
			imgX = -x + ScrW/2/imgZoomX;
			// Only positive offsets are clamped here; UpdateScrolls clamps the other end.
			imgY = -y + ScrH/2/imgZoomY;
			// to make sure the image won't be scrolled outside the list
			imgX = Math.Min(0,imgX);
			imgY = Math.Min(0,imgY);
			// Normal Procedure
			UpdateScrolls();
			this.Invalidate();
		}

		/// <summary>
		/// Zooms and puts image point (x, y) at the view's top-left corner.
		/// </summary>
		private void SetPosZoom(float val, float x, float y)
		{
			// Bounds check.
			if (val < minZoom)
				val = minZoom;
			if (val > maxZoom)
				val = maxZoom;
			imgZoom = imgZoomX = imgZoomY = val;
			// Setups
			ImagePositionEnum oldPos=imagePosition;
			// the first step is to set the new Position, the position had to be changed
			if (imgZoom*imgW >= ScrW)
			{
				// Centring is turned off on an axis the zoomed image overflows, so UpdateScrolls
				// clamps that axis as a scrolling one.
				if (imagePosition==ImagePositionEnum.CenterHorizontal)
					imagePosition=ImagePositionEnum.Default;
				else if (imagePosition==ImagePositionEnum.CenterBoth)
					imagePosition=ImagePositionEnum.CenterVertical;
			}
			if (imgZoom*imgH >= ScrH)
			{
				if (imagePosition==ImagePositionEnum.CenterVertical)
					imagePosition=ImagePositionEnum.Default;
				else if (imagePosition==ImagePositionEnum.CenterBoth)
					imagePosition=ImagePositionEnum.CenterHorizontal;
			}
			// now, calculate the new position of image
			imgX = -x;
			// The offset is the negated point, in image pixels, so the point lands at client 0.
			imgY = -y;
			// to make sure the image won't be scrolled outside the list
			imgX = Math.Min(0,imgX);
			imgY = Math.Min(0,imgY);
			// Normal Procedure
			UpdateScrolls();
			// The caller's position setting is restored after the scroll and offset update, so
			// only this zoom step ignored it.
			imagePosition=oldPos;
			this.Invalidate();
		}

		/// <summary>
		/// Sets a uniform zoom, clamped to minZoom..maxZoom, keeps the current offset and lets
		/// UpdateScrolls clamp it.
		/// </summary>
		private void SetZoom(float val)
		{
			// Bounds check
			if (val < minZoom)
				val = minZoom;
			if (val > maxZoom)
				val = maxZoom;
			// Setups
			imgZoom = imgZoomX = imgZoomY = val;
			// Normal Procedure
			UpdateScrolls();
			this.Invalidate();
		}

		/// <summary>
		/// Same as SetZoom(float), but with simulate set, only the scroll bar visibility and
		/// viewport size are recomputed, with no redraw.
		/// </summary>
		private void SetZoom(float val, bool simulate)
		{
			// Bounds check
			if (val < minZoom)
				val = minZoom;
			if (val > maxZoom)
				val = maxZoom;
			// Setups
			imgZoom = imgZoomX = imgZoomY = val;
			// Normal Procedure
			UpdateScrolls(simulate);
			// A simulated pass changes no bars, so there is nothing to redraw.
			if (!simulate)
				this.Invalidate();
		}

		/// <summary>
		/// Sets the two axes independently and does not clamp them to the zoom range.
		/// </summary>
		private void SetZoom(float zoomX, float zoomY, bool simulate)
		{
			imgZoomX=zoomX;
			imgZoomY=zoomY;
			// Normal Procedure
			UpdateScrolls(simulate);
			if (!simulate)
				this.Invalidate();
		}
		#endregion

		/// <summary>
		/// Shared by all instances: painting and GetSelectedImage are blocked at run time until it
		/// is set.
		/// </summary>
		private static bool Registered;
		/// <summary>
		/// Once set, the flag is never cleared; a non-matching key leaves it unchanged.
		/// </summary>
		public static void Register(string Key)
		{
			string s= "REGISTRATION_KEY_PLACEHOLDER";
			// Plain string equality, so the key must match exactly, case included.
			if( s == Key )
			{
				Registered=true;
			}
		}
	}

}
