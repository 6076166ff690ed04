/*
 * ImagXpressException is the base exception for the SDK, adding a Result code to the usual message
 * and inner exception. Its subclasses add no state and only forward to these constructors.
 */
namespace Drarivan.ImagXpressSdk {
using System;
using System.Runtime.Serialization;



public class ImagXpressException : Exception {
	/// <summary>
	/// Constructors that take no Result leave this at the enum's default value.
	/// </summary>
	private Result _result;
	public ImagXpressException() {
		}
	public ImagXpressException(Result result) {
		_result = result;
		}
	public ImagXpressException(string message) : base(message) {
		}
	public ImagXpressException(Result result, string message) : base(message) {
		_result = result;
		}
	public ImagXpressException(string message, Exception innerException) : base(message, innerException) {
		}
	public ImagXpressException(Result result, string message, Exception innerException) : base(message, innerException) {
		_result = result;
		}

	protected ImagXpressException(SerializationInfo info, StreamingContext context) : base(info, context) {
		}

	public Result Result {
		get {
			return _result;
			}
		}

	/// <summary>
	/// This is a direct integer cast of the stored Result.
	/// </summary>
	public int Number {
		get {
			return (int)_result;
			}
		}
}
}
