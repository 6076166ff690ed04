/*
 * ImageXViewException is a sealed, serializable exception with no extra state. Its constructors
 * pass the Result, message and inner exception unchanged to ImagXpressException, which holds them.
 */
namespace Drarivan.ImagXpressSdk {

using System;
using System.Runtime.Serialization;


[Serializable]
public sealed class ImageXViewException : ImagXpressException {
	public ImageXViewException() : base() {
		}

	public ImageXViewException(Result result) : base(result) {
		}

	public ImageXViewException(string message) : base(message) {
		}

	public ImageXViewException(Result result,string message) : base(result,message) {
		}

	public ImageXViewException(string message, Exception innerException) : base(message, innerException) {
		}

	public ImageXViewException(Result result, string message, Exception innerException) : base(result, message, innerException) {
		}

	/// <summary>
	/// This is the private deserialization constructor, kept private because the class is sealed.
	/// </summary>
	private ImageXViewException(SerializationInfo info, StreamingContext context) : base(info, context) {
		}
}
}
