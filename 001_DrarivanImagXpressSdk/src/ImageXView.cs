namespace Drarivan.ImagXpressSdk {
using System.Windows.Forms;

/// <summary>
/// The control that shows an ImageX, with ImagXpressDefaultContextMenu as its context menu.
/// </summary>
public class ImageXView : Control
{
	private ImageX _image;
	private double _zoomFactor = 1.0;
	private AutoResizeType _autoResize = AutoResizeType.CropImage;
	private bool _dithered, _antialias, _smoothing;

	public ImageX Image { get { return _image; } set { _image = value; } }
	public double ZoomFactor { get { return _zoomFactor; } set { _zoomFactor = value; } }
	public AutoResizeType AutoResize { get { return _autoResize; } set { _autoResize = value; } }
	public bool Dithered { get { return _dithered; } set { _dithered = value; } }
	public bool Antialias { get { return _antialias; } set { _antialias = value; } }
	public bool Smoothing { get { return _smoothing; } set { _smoothing = value; } }

	public void ShowImageInfo()
	{
	}
}
}
