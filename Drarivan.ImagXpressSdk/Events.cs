namespace Drarivan.ImagXpressSdk {
using System;

internal enum IxEventId { ProgressEvent = 1, ImageStatusEvent, CBEvent }

internal enum CallbackEventId { Open = 1, Read, Close }

internal struct ProgressEventInfo
{
	internal int percentDone;
	internal bool isComplete;
}

internal struct ImageStatusEventInfo
{
	internal long bytesRead;
	internal bool isComplete;
}

internal struct CallbackEventInfo
{
	internal CallbackEventId id;
}

/// <summary>
/// What the engine hands to an image's or processor's event delegate.
/// </summary>
internal struct EventData
{
	internal IxEventId Id;
	internal ProgressEventInfo progress;
	internal ImageStatusEventInfo imageStatus;
	internal CallbackEventInfo callback;
}

/// <summary>
/// How far a load, save or processing operation has got.
/// </summary>
public class ProgressEventArgs : EventArgs
{
	private readonly ImageX _image;
	private readonly ProgressEventInfo _info;

	internal ProgressEventArgs(ImageX image, ProgressEventInfo info)
	{
		_image = image;
		_info = info;
	}

	public ImageX Image { get { return _image; } }
	public int PercentDone { get { return _info.percentDone; } }
	public bool IsComplete { get { return _info.isComplete; } }
}

/// <summary>
/// The state of an image being loaded: the bytes read so far, and whether it is complete.
/// </summary>
public class ImageStatusEventArgs : EventArgs
{
	private readonly ImageX _image;
	private readonly ImageStatusEventInfo _info;

	internal ImageStatusEventArgs(ImageX image, ImageStatusEventInfo info)
	{
		_image = image;
		_info = info;
	}

	public ImageX Image { get { return _image; } }
	public long BytesRead { get { return _info.bytesRead; } }
	public bool IsComplete { get { return _info.isComplete; } }
}
}
