/*
 * IcmException is a sealed, serializable error type. Each of its constructors hands its arguments
 * unchanged to ImagXpressException, which stores and exposes the Result code.
 */
namespace Drarivan.ImagXpressSdk {

using System;
using System.Runtime.Serialization;


[Serializable]
public sealed class IcmException : ImagXpressException {
	public IcmException() : base() {
		}

	public IcmException(Result result) : base(result) {
		}

	public IcmException(string message) : base(message) {
		}

	public IcmException(Result result, string message) : base(result, message) {
		}

	public IcmException(string message, Exception innerException) : base(message, innerException) {
		}

	public IcmException(Result result, string message, Exception innerException) : base(result, message, innerException) {
		}

    /// <summary>
    /// This is the deserialization constructor. It is private because the class is sealed.
    /// </summary>
    private IcmException(SerializationInfo info, StreamingContext context) : base(info, context) {
		}

}
}
