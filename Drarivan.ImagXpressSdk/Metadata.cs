namespace Drarivan.ImagXpressSdk {
using System;
using System.Collections.ObjectModel;
using System.Text;

/// <summary>
/// One TIFF tag: its number, level (0 is the page's own directory), type and values. The values
/// are an array of the type's element (for example ushort[] for Short, uint[] numerator and
/// denominator pairs for Rational); Ascii and Byte values may also be given as a string.
/// </summary>
public class ImageXTag
{
	private readonly int _tagNumber;
	private readonly byte _tagLevel;
	private readonly object _tagData;
	private readonly TagTypes _tagType;

	public ImageXTag(int tagNumber, byte tagLevel, object tagData, TagTypes tagType)
	{
		_tagNumber = tagNumber;
		_tagLevel = tagLevel;
		_tagData = tagData;
		_tagType = tagType;
	}

	public int TagNumber { get { return _tagNumber; } }
	public byte TagLevel { get { return _tagLevel; } }
	public TagTypes TagType { get { return _tagType; } }
	public object TagData { get { return _tagData; } }

	/// <summary>
	/// The number of values; a rational counts once for its two numbers.
	/// </summary>
	public int TagElementsCount
	{
		get
		{
			int count = (_tagData is string) ? GetTagBytes().Length : ((_tagData is Array) ? ((Array)_tagData).Length : 0);
			return (_tagType == TagTypes.Rational || _tagType == TagTypes.Srational) ? count / 2 : count;
		}
	}

	/// <summary>
	/// The values as bytes; a string is ASCII with its closing zero.
	/// </summary>
	public byte[] GetTagBytes()
	{
		string s = _tagData as string;
		return (s != null) ? Encoding.ASCII.GetBytes(s + "\0") : Values<byte>();
	}

	public ushort[] GetUInt16Tag() { return Values<ushort>(); }
	public uint[] GetUint32Tag() { return Values<uint>(); }
	public sbyte[] GetSBytesTag() { return Values<sbyte>(); }
	public short[] GetTagInt16() { return Values<short>(); }
	public int[] GetTagInt32() { return Values<int>(); }
	public float[] GetTagFloat() { return Values<float>(); }
	public double[] GetTagDouble() { return Values<double>(); }

	private T[] Values<T>()
	{
		Array a = _tagData as Array;
		if (a == null || a is T[])
			return (T[])a;
		T[] values = new T[a.Length];
		for (int i = 0; i < a.Length; i++)
			values[i] = (T)Convert.ChangeType(a.GetValue(i), typeof(T));
		return values;
	}
}

/// <summary>
/// The TIFF tags of an image. Adding, replacing or removing a tag marks the collection to be
/// written with the image's next save.
/// </summary>
public class ImageXTagCollection : Collection<ImageXTag>
{
	private bool _dirty;

	internal bool IsDirty { get { return _dirty; } }

	/// <summary>
	/// Adds a tag read from the image, without marking the collection changed.
	/// </summary>
	internal void NewAdd(ImageXTag tag)
	{
		Items.Add(tag);
	}

	internal void Clear(bool dirty)
	{
		Items.Clear();
		_dirty = dirty;
	}

	protected override void InsertItem(int index, ImageXTag item) { base.InsertItem(index, item); _dirty = true; }
	protected override void SetItem(int index, ImageXTag item) { base.SetItem(index, item); _dirty = true; }
	protected override void RemoveItem(int index) { base.RemoveItem(index); _dirty = true; }
	protected override void ClearItems() { base.ClearItems(); _dirty = true; }
}

/// <summary>
/// One IPTC data set: record and data set numbers and the field's bytes (or a string).
/// </summary>
public class ImageXIptcData
{
	private readonly byte _record, _dataSet;
	private readonly long _dataSetLength, _dataSetType;
	private readonly object _dataField;

	public ImageXIptcData(byte record, byte dataSet, long dataSetLength, long dataSetType, object dataField)
	{
		_record = record;
		_dataSet = dataSet;
		_dataSetLength = dataSetLength;
		_dataSetType = dataSetType;
		_dataField = dataField;
	}

	public byte Record { get { return _record; } }
	public byte DataSet { get { return _dataSet; } }
	public long DataSetLength { get { return _dataSetLength; } }
	public long DataSetType { get { return _dataSetType; } }
	public object DataField { get { return _dataField; } }
}

public class ImageXIptcCollection : Collection<ImageXIptcData>
{
}

public class ImageCalsTag
{
	private readonly string _calsId, _calsData;

	public ImageCalsTag(string calsId, string calsData)
	{
		_calsId = calsId;
		_calsData = calsData;
	}

	public string CalsId { get { return _calsId; } }
	public string CalsData { get { return _calsData; } }
}

public class ImageCalsCollection : Collection<ImageCalsTag>
{
}

public class ImageModcaTag
{
	private readonly int _modcaId, _modcaDataLength;
	private readonly object _modcaDataField;

	public ImageModcaTag(int modcaId, int modcaDataLength, object modcaDataField)
	{
		_modcaId = modcaId;
		_modcaDataLength = modcaDataLength;
		_modcaDataField = modcaDataField;
	}

	public int ModcaId { get { return _modcaId; } }
	public int ModcaDataLength { get { return _modcaDataLength; } }
	public object ModcaDataField { get { return _modcaDataField; } }
}

public class ImageModcaCollection : Collection<ImageModcaTag>
{
}
}
