/*
 * ProcessorException is a sealed, serializable exception that only forwards its constructor
 * arguments to ImagXpressException, where the Result code is stored. A Result given here can later
 * be read back as an enum or as an integer.
 */
namespace Drarivan.ImagXpressSdk {

using System;
using System.Runtime.Serialization;


[Serializable]
public sealed class ProcessorException : ImagXpressException {
    /// <summary>
    /// No Result is set here, so Result keeps its default value.
    /// </summary>
    public ProcessorException()
        : base() {
    }

    public ProcessorException(Result result)
        : base(result) {
    }

    public ProcessorException(string message)
        : base(message) {
    }

    public ProcessorException(Result result, string message)
        : base(result, message) {
    }

    public ProcessorException(string message, Exception innerException)
        : base(message, innerException) {
    }

    public ProcessorException(Result result, string message, Exception innerException)
        : base(result, message, innerException) {
    }

    /// <summary>
    /// This is the private deserialization constructor, delegated to the base class.
    /// </summary>
    private ProcessorException(SerializationInfo info, StreamingContext context)
        : base(info, context) {
    }
}
}
