/*
 * ImageXException is a sealed, serializable exception that adds nothing of its own. Every
 * constructor forwards to ImagXpressException, so Result, Number and the message behave exactly as
 * in the base class.
 */
namespace Drarivan.ImagXpressSdk {

using System;
using System.Runtime.Serialization;


[Serializable]
public sealed class ImageXException : ImagXpressException {
	public ImageXException() : base() {
		}

	public ImageXException(Result result) : base(result) {
		}

	public ImageXException(string message) : base(message) {
		}

	public ImageXException(Result result,string message) : base(result,message) {
		}

	public ImageXException(string message, Exception innerException) : base(message, innerException) {
		}

	public ImageXException(Result result, string message, Exception innerException) : base(result, message, innerException) {
		}

	/// <summary>
	/// Deserialization passes straight to the base serialization constructor.
	/// </summary>
	private ImageXException(SerializationInfo info, StreamingContext context) : base(info, context) {
		}
}
}
