namespace Drarivan.ImagXpressSdk {
using System;
using System.Drawing;

internal struct ResolutionData
{
	internal float x;
	internal float y;
	internal GraphicsUnit units;
}

/// <summary>
/// The record the engine fills when it describes an image or a file page.
/// </summary>
internal struct ImageInfo
{
	internal int width;
	internal int height;
	internal int bitsPerPixel;
	internal int pages;
	internal ImageXFormat format;
	internal Compression compression;
	internal ResolutionData resolution;
}

/// <summary>
/// Dots per unit in each direction. A Resolution taken from an image reads and writes that image's
/// resolution; changing Units converts the dimensions, so 254 dots per inch become 10 per millimeter.
/// </summary>
public class Resolution
{
	internal ResolutionData _data;
	private readonly IntPtr _image;

	public Resolution(float x, float y, GraphicsUnit units)
	{
		_data.x = x;
		_data.y = y;
		_data.units = units;
	}

	public Resolution(SizeF dimensions, GraphicsUnit units) : this(dimensions.Width, dimensions.Height, units)
	{
	}

	internal Resolution(IntPtr image)
	{
		_image = image;
	}

	public SizeF Dimensions
	{
		get { Fetch(); return new SizeF(_data.x, _data.y); }
		set { Fetch(); _data.x = value.Width; _data.y = value.Height; Store(); }
	}

	public GraphicsUnit Units
	{
		get { Fetch(); return _data.units; }
		set
		{
			Fetch();
			float factor = PerInch(_data.units) / PerInch(value);
			_data.x *= factor;
			_data.y *= factor;
			_data.units = value;
			Store();
		}
	}

	/// <summary>
	/// How many of the unit make an inch; units that are no length keep their numbers.
	/// </summary>
	private static float PerInch(GraphicsUnit units)
	{
		switch (units)
		{
			case GraphicsUnit.Millimeter: return 25.4f;
			case GraphicsUnit.Point: return 72f;
			case GraphicsUnit.Document: return 300f;
			default: return 1f;
		}
	}

	private void Fetch()
	{
		if (_image == IntPtr.Zero)
			return;
		ImageInfo info = new ImageInfo();
		if (WorkerImports.IX_GetImageInfo(_image, ref info) == Result.Success)
			_data = info.resolution;
	}

	private void Store()
	{
		if (_image != IntPtr.Zero)
			WorkerImports.IX_SetResolution(_image, ref _data);
	}
}

/// <summary>
/// What the engine reports about an image: the live values of a loaded ImageX, or the values a
/// query read from a file or buffer.
/// </summary>
public class ImageXData : IDisposable
{
	internal ImageInfo _data;
	internal IntPtr _handle;
	private readonly IntPtr _image;
	private Resolution _resolution;
	private bool _disposed;

	internal ImageXData()
	{
		_resolution = new Resolution(0, 0, GraphicsUnit.Inch);
	}

	internal ImageXData(int imageId, IntPtr imagePointer)
	{
		_image = imagePointer;
		_resolution = new Resolution(imagePointer);
	}

	internal void UpdateFromQuery()
	{
		_resolution._data = _data.resolution;
	}

	private ImageInfo Info
	{
		get
		{
			if (_image != IntPtr.Zero && !_disposed)
				WorkerImports.IX_GetImageInfo(_image, ref _data);
			return _data;
		}
	}

	public int Width { get { return Info.width; } }
	public int Height { get { return Info.height; } }
	public int BitsPerPixel { get { return Info.bitsPerPixel; } }
	public int Pages { get { return Info.pages; } }
	public ImageXFormat Format { get { return Info.format; } }
	public Compression Compression { get { return Info.compression; } }
	public ColorSpace ColorSpace { get { return ColorSpace.Rgb; } }
	public Resolution Resolution { get { return _resolution; } }

	internal bool IsDisposed { get { return _disposed; } }

	public void Dispose()
	{
		_disposed = true;
	}
}
}
