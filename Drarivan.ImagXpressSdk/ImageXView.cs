namespace Drarivan.ImagXpressSdk {
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

/// <summary>
/// The control that shows an ImageX, with ImagXpressDefaultContextMenu as its context menu.
/// CropImage shows the image at ZoomFactor from the top left corner, cut off at the control's
/// edges; ResizeImage stretches it over the control; BestFit, FitWidth and FitHeight scale it to
/// the whole, the width or the height of the control. Smoothing draws scaled images bicubic
/// (else nearest neighbour), Antialias with anti-aliased edges and half-pixel offsets, Dithered
/// with GDI+'s high-quality compositing.
/// </summary>
public class ImageXView : Control
{
	private ImageX _image;
	private double _zoomFactor = 1.0;
	private AutoResizeType _autoResize = AutoResizeType.CropImage;
	private bool _dithered, _antialias, _smoothing;

	public ImageXView()
	{
		ContextMenu = new ImagXpressDefaultContextMenu();
		SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw | ControlStyles.UserPaint, true);
	}

	/// <summary>
	/// The image shown; the image's CurrentView is this view while it is shown here, so its saves
	/// carry the view and its changes repaint it.
	/// </summary>
	public ImageX Image
	{
		get { return _image; }
		set
		{
			if (_image != null && _image.CurrentView == this)
				_image.CurrentView = null;
			_image = value;
			if (_image != null)
				_image.CurrentView = this;
			Invalidate();
		}
	}

	public double ZoomFactor { get { return _zoomFactor; } set { _zoomFactor = value; Invalidate(); } }
	public AutoResizeType AutoResize { get { return _autoResize; } set { _autoResize = value; Invalidate(); } }
	public bool Dithered { get { return _dithered; } set { _dithered = value; Invalidate(); } }
	public bool Antialias { get { return _antialias; } set { _antialias = value; Invalidate(); } }
	public bool Smoothing { get { return _smoothing; } set { _smoothing = value; Invalidate(); } }

	/// <summary>
	/// Where the image goes in the control, as the fit mode or zoom says.
	/// </summary>
	private Rectangle Placement(int width, int height)
	{
		Size area = ClientSize;
		double sx = (double)area.Width / width, sy = (double)area.Height / height;
		switch (_autoResize)
		{
			case AutoResizeType.ResizeImage: return new Rectangle(Point.Empty, area);
			case AutoResizeType.BestFit: sx = sy = Math.Min(sx, sy); break;
			case AutoResizeType.FitWidth: sy = sx; break;
			case AutoResizeType.FitHeight: sx = sy; break;
			default: sx = sy = _zoomFactor; break;
		}
		return new Rectangle(0, 0, (int)Math.Round(width * sx), (int)Math.Round(height * sy));
	}

	protected override void OnPaint(PaintEventArgs e)
	{
		base.OnPaint(e);
		if (_image == null || _image.Width == 0)
			return;
		Graphics g = e.Graphics;
		g.InterpolationMode = _smoothing ? InterpolationMode.HighQualityBicubic : InterpolationMode.NearestNeighbor;
		g.SmoothingMode = _antialias ? SmoothingMode.AntiAlias : SmoothingMode.None;
		g.PixelOffsetMode = _antialias ? PixelOffsetMode.Half : PixelOffsetMode.None;
		g.CompositingQuality = _dithered ? CompositingQuality.HighQuality : CompositingQuality.HighSpeed;
		IntPtr hBitmap = _image.ToHbitmap(false);
		try
		{
			using (Bitmap bitmap = System.Drawing.Image.FromHbitmap(hBitmap))
				g.DrawImage(bitmap, Placement(bitmap.Width, bitmap.Height));
		}
		finally
		{
			ImageX.DisposeHbitmap(hBitmap);
		}
	}

	/// <summary>
	/// Shows a box with the image's size, depth, format and resolution beside the view.
	/// </summary>
	public void ShowImageInfo()
	{
		if (_image == null)
			return;
		Resolution res = _image.Resolution;
		Form box = new Form { Text = "Image Info", FormBorderStyle = FormBorderStyle.FixedDialog, MinimizeBox = false, MaximizeBox = false, ShowInTaskbar = false, StartPosition = FormStartPosition.CenterParent, ClientSize = new Size(240, 110) };
		Label text = new Label { Dock = DockStyle.Fill, Padding = new Padding(10), Text = string.Format("Size: {0} x {1} pixels\nDepth: {2} bits per pixel\nFormat: {3}\nResolution: {4} x {5} per {6}", _image.Width, _image.Height, _image.ImageXData.BitsPerPixel, _image.Format, res.Dimensions.Width, res.Dimensions.Height, res.Units) };
		Button ok = new Button { Text = "OK", Dock = DockStyle.Bottom, DialogResult = DialogResult.OK };
		ok.Click += delegate { box.Close(); };
		box.Controls.Add(text);
		box.Controls.Add(ok);
		box.AcceptButton = ok;
		box.Show(FindForm());
	}
}
}
