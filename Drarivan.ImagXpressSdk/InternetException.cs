/*
 * InternetException is a sealed, serializable exception that only forwards to ImagXpressException.
 * Callers read the Result code through the base class's Result and Number properties.
 */
namespace Drarivan.ImagXpressSdk {

using System;
using System.Runtime.Serialization;


[Serializable]
public sealed class InternetException : ImagXpressException {
	public InternetException()
		: base() {
		}

	public InternetException(Result result)
		: base(result) {
		}

	public InternetException(string message)
		: base(message) {
		}

	public InternetException(Result result, string message)
		: base(result, message) {
		}

	public InternetException(string message, Exception innerException) : base(message, innerException) {
		}

	public InternetException(Result result, string message, Exception innerException)
        : base(result, message, innerException) {
		}

	/// <summary>
	/// Deserialization is delegated to the base class unchanged.
	/// </summary>
	private InternetException(SerializationInfo info, StreamingContext context) : base(info, context) {
		}
}
}
