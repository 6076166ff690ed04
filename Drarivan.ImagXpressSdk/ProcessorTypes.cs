namespace Drarivan.ImagXpressSdk {
using System;
using System.Collections.ObjectModel;

internal struct ProcessorRect
{
	internal int x;
	internal int y;
	internal int width;
	internal int height;
}

/// <summary>
/// A rectangle around one red eye, and how sure the engine is of it.
/// </summary>
public class RedeyeRectangle
{
	private int _xPosition, _yPosition, _width, _height, _confidence;

	public int Xposition { get { return _xPosition; } set { _xPosition = value; } }
	public int Yposition { get { return _yPosition; } set { _yPosition = value; } }
	public int Width { get { return _width; } set { _width = value; } }
	public int Height { get { return _height; } set { _height = value; } }
	public int Confidence { get { return _confidence; } set { _confidence = value; } }
}

public class RedeyeCollection : Collection<RedeyeRectangle>, IDisposable
{
	public void RemoveRectangle(int index)
	{
		RemoveAt(index);
	}

	public void Dispose()
	{
		Clear();
	}
}

internal class LookupTable
{
	internal int[] _table;
	internal WorkerRecord _data;
}

/// <summary>
/// The medical grey-scale transform's settings and its two lookup tables.
/// </summary>
public class Medical
{
	internal WorkerRecord _data;
	internal LookupTable _modalityLookupTable = new LookupTable();
	internal LookupTable _valuesOfInterestLookupTable = new LookupTable();
}
}
