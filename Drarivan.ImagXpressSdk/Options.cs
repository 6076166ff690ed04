namespace Drarivan.ImagXpressSdk {
using System;
using System.ComponentModel;

/// <summary>
/// A record handed to the engine for a group of options that it keeps but does not read.
/// </summary>
internal struct WorkerRecord
{
}

/// <summary>
/// The flat record of InternetOptions handed to the engine.
/// </summary>
internal struct InternetOptionsData
{
	internal FtpMode ftpMode;
	internal string proxyServer;
	internal string userName;
	internal string password;
}

/// <summary>
/// The options of one file format, kept in the record handed to the engine.
/// </summary>
public class FormatOptions
{
	internal WorkerRecord _data;
}

/// <summary>
/// The CAD options. The engine holds no CAD data for them, so there is no handle to close.
/// </summary>
public class CadOptions
{
	internal WorkerRecord _data;

	internal void CloseCadDataHandle()
	{
	}
}

/// <summary>
/// How an image is loaded: one option group per format.
/// </summary>
public class LoadOptions
{
	internal WorkerRecord _data;
	private InternetOptions _internet = new InternetOptions();
	private FormatOptions _jpeg = new FormatOptions(), _metafile = new FormatOptions(), _pdf = new FormatOptions(), _pic = new FormatOptions(),
		_raw = new FormatOptions(), _tiff = new FormatOptions(), _jbig2 = new FormatOptions(), _hdPhoto = new FormatOptions();
	private CadOptions _cad = new CadOptions();

	public InternetOptions Internet { get { return _internet; } }
	public FormatOptions Jpeg { get { return _jpeg; } }
	public FormatOptions Metafile { get { return _metafile; } }
	public FormatOptions Pdf { get { return _pdf; } }
	public FormatOptions Pic { get { return _pic; } }
	public FormatOptions Raw { get { return _raw; } }
	public FormatOptions Tiff { get { return _tiff; } }
	public FormatOptions Jbig2 { get { return _jbig2; } }
	public CadOptions Cad { get { return _cad; } }
	public FormatOptions HdPhoto { get { return _hdPhoto; } }

	/// <summary>
	/// Copies the public settings into the records before they are handed to the engine.
	/// </summary>
	internal void Update()
	{
		_internet.Update();
	}
}

internal struct SaveOptionsData
{
	internal ImageXFormat format;
	internal bool saveToBuffer;
	internal IntPtr bufferHandle;
}

internal struct TiffSaveData
{
	internal bool multiPage;
}

/// <summary>
/// TIFF save options. With MultiPage set, the image is added as a new last page when the file
/// already exists.
/// </summary>
public class TiffSaveOptions
{
	internal TiffSaveData _data;

	public bool MultiPage
	{
		get { return _data.multiPage; }
		set { _data.multiPage = value; }
	}
}

/// <summary>
/// The annotation options of a save: the view whose annotations go with the image.
/// </summary>
public class SaveOptionsAnnotations
{
	internal WorkerRecord _data;
	private ImageXView _view;

	public ImageXView View
	{
		get { return _view; }
		set { _view = value; }
	}
}

/// <summary>
/// How an image is saved: the file format and one option group per format.
/// </summary>
public class SaveOptions
{
	internal SaveOptionsData _data;
	private InternetOptions _internet = new InternetOptions();
	private SaveOptionsAnnotations _annotations = new SaveOptionsAnnotations();
	private FormatOptions _exif = new FormatOptions(), _gif = new FormatOptions(), _jls = new FormatOptions(), _jp2 = new FormatOptions(),
		_jpeg = new FormatOptions(), _ljp = new FormatOptions(), _pdf = new FormatOptions(), _png = new FormatOptions(),
		_portable = new FormatOptions(), _wsq = new FormatOptions(), _jbig2 = new FormatOptions(), _pic = new FormatOptions(),
		_dcx = new FormatOptions(), _icon = new FormatOptions(), _hdp = new FormatOptions(), _modca = new FormatOptions(), _bmp = new FormatOptions();
	private TiffSaveOptions _tiff = new TiffSaveOptions();

	/// <summary>
	/// The file format to save in. Default takes it from the file name's extension.
	/// </summary>
	public ImageXFormat Format
	{
		get { return _data.format; }
		set { _data.format = value; }
	}

	public InternetOptions Internet { get { return _internet; } }
	public SaveOptionsAnnotations Annotations { get { return _annotations; } }
	public FormatOptions Exif { get { return _exif; } }
	public FormatOptions Gif { get { return _gif; } }
	public FormatOptions Jls { get { return _jls; } }
	public FormatOptions Jp2 { get { return _jp2; } }
	public FormatOptions Jpeg { get { return _jpeg; } }
	public FormatOptions Ljp { get { return _ljp; } }
	public FormatOptions Pdf { get { return _pdf; } }
	public FormatOptions Png { get { return _png; } }
	public FormatOptions Portable { get { return _portable; } }
	public TiffSaveOptions Tiff { get { return _tiff; } }
	public FormatOptions Wsq { get { return _wsq; } }
	public FormatOptions Jbig2 { get { return _jbig2; } }
	public FormatOptions Pic { get { return _pic; } }
	public FormatOptions Dcx { get { return _dcx; } }
	public FormatOptions Icon { get { return _icon; } }
	public FormatOptions Hdp { get { return _hdp; } }
	public FormatOptions Modca { get { return _modca; } }
	public FormatOptions Bmp { get { return _bmp; } }

	internal void Update()
	{
		_internet.Update();
	}

	/// <summary>
	/// The format must be one of ImageXFormat's members.
	/// </summary>
	internal void Validate()
	{
		if (!Enum.IsDefined(typeof(ImageXFormat), _data.format))
			throw new InvalidEnumArgumentException("Format", (int)_data.format, typeof(ImageXFormat));
	}
}
}
