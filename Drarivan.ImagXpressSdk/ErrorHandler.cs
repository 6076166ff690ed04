/*
 * Turns a native Result code into a thrown exception. The public overloads only fill in defaults
 * (an empty message, a null inner exception and append set to true) and all reach the Type-based
 * five-argument form. That form builds the text from a fixed line for the code plus the caller's
 * message, attaches a standard .NET exception as the cause for some codes, and throws. The outer
 * exception class depends only on the Type given, or on the runtime type of the object given,
 * never on the code. Success is the single value that returns without throwing.
 */
namespace Drarivan.ImagXpressSdk {
using System.IO;
using System;
using System.Runtime.InteropServices;
using System.Drawing;
using System.Drawing.Imaging;
using System.Resources;
using System.Threading;




/// <summary>
/// Maps native Result codes to typed exceptions. Every overload funnels into HandleError(Type,
/// Result, string, Exception, bool), which returns quietly on Success and throws on any other code.
/// </summary>
internal class ErrorHandler
{
    /// <summary>
    /// The private constructor keeps the class from being instantiated; every member is static, so
    /// callers go through the class name.
    /// </summary>
    private ErrorHandler()
    {
    }
    /// <summary>
    /// Without an object or type, the thrown exception is the base ImagXpressException.
    /// </summary>
    public static void HandleError(Result result)
    {
        // Used where no calling object is at hand; with an empty message the text is just the
        // fixed line for the code.
        HandleError(typeof(ImagXpress), result, string.Empty);
    }

	/// <summary>
	/// An argument whose static type is object lands here even when it holds a Type; its GetType()
	/// is then the Type's own runtime class, not the type it names, so the base exception follows.
	/// </summary>
	public static void HandleError(object obj, Result result)
	{
		HandleError(obj, result, string.Empty);
	}

    /// <summary>
    /// A null type is allowed: it matches none of the exact comparisons in CreateATypedException
    /// and yields the base ImagXpressException.
    /// </summary>
    public static void HandleError(Type type, Result result)
    {
        HandleError(type, result, string.Empty);
    }

    public static void HandleError(object obj, Result result, string message)
    {
        // Append is true in every shorter overload, so the fixed text leads the message unless the
        // five-argument form is called directly.
        HandleError(obj, result, message, null, true);
    }

    public static void HandleError(Type type, Result result, string message)
    {
        HandleError(type, result, message, null, true);
    }

    public static void HandleError(object obj, Result result, string message, Exception innerException)
    {
        // The caller's inner exception is kept as given; the switch adds its own cause only when
        // this is null.
        HandleError(obj, result, message, innerException, true);
    }

    public static void HandleError(Type type, Result result, string message, Exception innerException)
    {
        HandleError(type, result, message, innerException, true);
    }

	/// <summary>
	/// A null obj falls back to typeof(ImagXpress), which gives the base ImagXpressException.
	/// Otherwise the runtime type of obj chooses the exception class.
	/// </summary>
	public static void HandleError(object obj, Result result, string message, Exception innerException, bool append)
	{
		// The type is settled before delegating, so the Type version never sees the object itself.
		Type type;
		if (obj == null)
			type = typeof(ImagXpress);
		else
			type = obj.GetType();
		// Because type is declared as Type, overload resolution picks the Type version here rather
		// than calling this method again.
		HandleError(type, result, message, innerException, append);
	}

    /// <summary>
    /// Does nothing when result is Success; on any other code it always throws. With append true, a
    /// fixed text for the code goes in front of message. For example, ErrorFileOpen with message
    /// "a.tif" gives "Error opening the file.\na.tif". With append false, only message is used.
    /// </summary>
    public static void HandleError(Type type, Result result, string message, Exception innerException, bool append)
    {
        // Stays empty when append is false. Any inner exception built below then also gets an
        // empty message.
        string s = string.Empty;

        // Success skips the whole block, so the method returns without touching message or
        // innerException.
        if (result != Result.Success)
        {
            // Each case sets s only when append is true and, for some codes, supplies a standard
            // exception as the cause. A code whose case sets no cause passes the caller's
            // innerException on unchanged, which may be null.
            switch (result)
            {
                case Result.ErrorFileOpen:

                    if (append)
                    {
                        // The format string has no placeholders, so string.Format returns the text
                        // unchanged and the culture argument has no effect; only the default case
                        // fills in a value.
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Error opening the file.\n");
                    }
                    // An inner exception is made only when the caller passed none, so a
                    // caller-supplied cause is never replaced. It is built after s is set, so it
                    // carries the same text.
                    if (innerException == null)
                    {
                        // The second IOException argument is the HResult, so the numeric Result
                        // code survives on the inner exception.
                        innerException = new IOException(s, (int)Result.ErrorFileOpen);
                    }
                    // Break leaves the switch with s and innerException set; the throw after the
                    // switch is shared by every case.
                    break;
                // File-format errors get no standard cause, so the thrown exception's inner
                // exception is whatever the caller passed.
                case Result.ErrorFormat:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "File format unsupported.\n");
                    }
                    break;
                // Memory lock failures take an OutOfMemoryException as cause; it is only wrapped
                // as the inner exception and is not thrown by itself.
                case Result.ErrorMemLock:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Failed to lock memory.\n");
                    }
                    if (innerException == null)
                    {
                        innerException = new OutOfMemoryException(s);
                    }
                    break;
                // A read failure gets a FileLoadException cause, itself an IOException, but
                // without the numeric code as HResult that the open, create and write cases
                // attach.
                case Result.ErrorRead:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Error reading the file.\n");
                    }
                    if (innerException == null)
                    {
                        innerException = new FileLoadException(s);
                    }
                    break;
                // Allocation failures are handled the same way as lock failures, with their own
                // text.
                case Result.ErrorMemAlloc:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Out of memory.\n");
                    }
                    if (innerException == null)
                    {
                        innerException = new OutOfMemoryException(s);
                    }
                    break;
                // Create and write failures follow the open case: an IOException cause carrying
                // the numeric code as its HResult.
                case Result.ErrorFileCreate:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Error creating the file.\n");
                    }
                    if (innerException == null)
                    {
                        innerException = new IOException(s, (int)Result.ErrorFileCreate);
                    }
                    break;
                case Result.ErrorFileWrite:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Error writing to file.\n");
                    }
                    if (innerException == null)
                    {
                        innerException = new IOException(s, (int)Result.ErrorFileWrite);
                    }
                    break;
                // No-image, clipboard, capture, licence and workspace codes have no standard
                // cause, so only the outer exception and its Result describe them.
                case Result.ErrorImageNotAvailable:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "No image available to perform operation on.\n");
                    }
                    break;
                case Result.ErrorNotSupported:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "File format unsupported.\n");
                    }
                    break;
                // An invalid option gets an ArgumentException cause, so a handler inspecting
                // InnerException can tell a value error from a file or memory one.
                case Result.ErrorInvalidOption:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Invalid option specified.\n");
                    }
                    if (innerException == null)
                    {
                        innerException = new ArgumentException(s);
                    }
                    break;
                // Cancellation is not treated specially: like any other non-Success code it
                // throws, so a caller that cancels must expect an exception.
                case Result.Cancel:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Operation on image canceled.\n");
                    }
                    break;
                // A bad palette file counts as an I/O failure, so its cause is an IOException
                // carrying the code as HResult.
                case Result.ErrorPaletteFile:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Invalid Palette File.\n");
                    }
                    if (innerException == null)
                    {
                        innerException = new IOException(s, (int)Result.ErrorPaletteFile);
                    }
                    break;
                // A palette index out of range is given an IndexOutOfRangeException as cause, the
                // only case using that class.
                case Result.ErrorPaletteIndex:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Palette Index Out of Range.\n");
                    }
                    if (innerException == null)
                    {
                        innerException = new IndexOutOfRangeException(s);
                    }
                    break;
                // Clipboard paste and copy failures carry no cause; the Result code is the only
                // detail beyond the text.
                case Result.ErrorPaste:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Clipboard Paste failed.\n");
                    }
                    break;
                case Result.ErrorCopy:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Clipboard Copy failed.\n");
                    }
                    break;
                // A wrong password gets a CryptographicException cause, the only case using that
                // class.
                case Result.ErrorPassword:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Invalid PIC Password.\n");
                    }
                    if (innerException == null)
                    {
                        innerException = new System.Security.Cryptography.CryptographicException(s);
                    }
                    break;
                // Angle, radius, cropping and property errors take the same ArgumentException
                // cause as an invalid option.
                case Result.ErrorBadAngle:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Bad Angle Value.\n");
                    }
                    if (innerException == null)
                    {
                        innerException = new ArgumentException(s);
                    }
                    break;
                case Result.ErrorBadRadius:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Bad Radius Value.\n");
                    }
                    if (innerException == null)
                    {
                        innerException = new ArgumentException(s);
                    }
                    break;
                case Result.ErrorCropping:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Invalid Cropping Values.\n");
                    }
                    if (innerException == null)
                    {
                        innerException = new ArgumentException(s);
                    }
                    break;
                case Result.ErrorBadProperty:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Invalid Property Value.\n");
                    }
                    if (innerException == null)
                    {
                        innerException = new ArgumentException(s);
                    }
                    break;
                // An invalid file name is treated as an I/O failure, not an argument error, and
                // gets an IOException cause with its code as HResult.
                case Result.ErrorInvalidFilename:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Invalid file name.\n");
                    }
                    if (innerException == null)
                    {
                        innerException = new IOException(s, (int)Result.ErrorInvalidFilename);
                    }
                    break;
                case Result.ErrorCapture:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Capture failed.\n");
                    }
                    break;
                // The licence codes (invalid, missing and web) throw the outer exception with no
                // cause of their own.
                case Result.ErrorInvalidLicense:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Invalid License.\n");
                    }
                    break;
                case Result.ErrorNoLicense:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "No License.\n");
                    }
                    break;
                case Result.ErrorInvalidWebLicense:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Invalid Web Integrator License.\n");
                    }
                    break;
                // A watermark image that will not load throws with only fixed text; no file
                // exception is attached.
                case Result.ErrorBadWatermark:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Unable to load watermark image.\n");
                    }
                    break;
                case Result.ErrorCrop:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Unable to crop.\n");
                    }
                    break;
                case Result.ErrorNoWindow:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "No window.\n");
                    }
                    break;
                // Both JPEG comment codes, not found and failed to add, carry only fixed text.
                case Result.ErrorNoComment:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Jpeg comment not found.\n");
                    }
                    break;
                case Result.ErrorAddComment:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Jpeg comment failed to add.\n");
                    }
                    break;
                // Reaching this method with a tag-not-found code throws like any failure, so a
                // missing tag is never a quiet result from here.
                case Result.ErrorTagNotFound:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Tag not found.\n");
                    }
                    break;
                case Result.ErrorTagItemNotFound:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Tag item not found.\n");
                    }
                    break;
                // Handle, pointer, area and image-Id errors follow, each with its own fixed line
                // and no cause.
                case Result.ErrorInvalidHandle:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Invalid handle.\n");
                    }
                    break;
                case Result.ErrorInvalidPointer:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Invalid pointer.\n");
                    }
                    break;
                case Result.ErrorInvalidArea:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Invalid area or region.\n");
                    }
                    break;
                case Result.ErrorBadUid:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Invalid image Id.\n");
                    }
                    break;
                case Result.ErrorNoCurImage:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "No current image.\n");
                    }
                    break;
                // An access timeout throws at once; nothing here retries.
                case Result.ErrorAccessTimeout:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Image Access Timeout.\n");
                    }
                    break;
                // Thread resume and create failures, and the shutdown code, give text only, with
                // no cause.
                case Result.ErrorResumeFailed:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Processor thread failed to resume.\n");
                    }
                    break;
                case Result.ErrorWorkspaceExistDhosts:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Error shutting down.\n");
                    }
                    break;
                case Result.ErrorInternalFailure:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Internal failure.\n");
                    }
                    break;
                // Raw and virtual images each have their own refusal code, with a fixed line
                // naming the image kind.
                case Result.ErrorRawConflict:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Operation not applicable for raw images.\n");
                    }
                    break;
                case Result.ErrorWorkspaceRegionConflict:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Image Access Timeout.\n");
                    }
                    break;
                case Result.ErrorWorkspaceEventConflict:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Event response erro.\n");
                    }
                    break;
                case Result.ErrorThreadCreationFailed:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Processor thread failed to create.\n");
                    }
                    break;
                // This code and the ones after it keep their enum names as they stand.
                case Result.ERROR_WORK_PENDING:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Image has tasks pending.\n");
                    }
                    break;
                // The internet and ICM codes below wrap an InternetException or IcmException as
                // the inner exception. The outer exception type still comes from the type
                // argument.
                case Result.ErrorLoadLibraryFailForWinInet:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Failed to load WinInet library.\n");
                    }
                    if (innerException == null)
                    {
                        // The InternetException receives the code as well as the text, so the
                        // cause carries the code even when append is false and s is empty.
                        innerException = new InternetException(Result.ErrorLoadLibraryFailForWinInet, s);
                    }
                    break;
                // FTP and the HTTPS-related codes that follow build their InternetException the
                // same way.
                case Result.ErrorFtp:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Ftp error.\n");
                    }
                    if (innerException == null)
                    {
                        innerException = new InternetException(Result.ErrorFtp, s);
                    }
                    break;
                case Result.ErrorInternetInValidCA:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Internet Invalid CA.\n");
                    }
                    if (innerException == null)
                    {
                        innerException = new InternetException(Result.ErrorInternetInValidCA, s);
                    }
                    break;
                case Result.ErrorInternetPostIsNonSecure:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Internet post is non-secure.\n");
                    }
                    if (innerException == null)
                    {
                        innerException = new InternetException(Result.ErrorInternetPostIsNonSecure, s);
                    }
                    break;
                case Result.ErrorInternetSecurityCertificateCNInvalid:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Internet security certificate CN is invalid.\n");
                    }
                    if (innerException == null)
                    {
                        innerException = new InternetException(Result.ErrorInternetSecurityCertificateCNInvalid, s);
                    }
                    break;
                case Result.ErrorInternetSecurityCertificateDateInvalid:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Internet security certificate date is invalid.\n");
                    }
                    if (innerException == null)
                    {
                        innerException = new InternetException(Result.ErrorInternetSecurityCertificateDateInvalid, s);
                    }
                    break;
                case Result.ErrorInternetHttpToHttpsOnRedirect:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Internet HTTP to HTTPS On redirect.\n");
                    }
                    if (innerException == null)
                    {
                        innerException = new InternetException(Result.ErrorInternetHttpToHttpsOnRedirect, s);
                    }
                    break;
                // Though its name lacks the Error prefix, this code is still a failure and throws
                // like the rest.
                case Result.InternetHTTPNoConnection:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "No Internet HTTP Connection.\n");
                    }
                    if (innerException == null)
                    {
                        innerException = new InternetException(Result.InternetHTTPNoConnection, s);
                    }
                    break;
                // ICM profile and enablement errors get an IcmException cause built the same way,
                // from the code and the fixed text.
                case Result.ErrorInvalidIcmProfile:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Invalid ICM Profile.\n");
                    }
                    if (innerException == null)
                    {
                        innerException = new IcmException(Result.ErrorInvalidIcmProfile, s);
                    }
                    break;
                case Result.ErrorMissingOrBadCmykProfile:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Missing or Bad CMYK Profile.\n");
                    }
                    if (innerException == null)
                    {
                        innerException = new IcmException(Result.ErrorMissingOrBadCmykProfile, s);
                    }
                    break;
                case Result.ErrorIcmNotEnabled:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "ICM not enabled.\n");
                    }
                    if (innerException == null)
                    {
                        innerException = new IcmException(Result.ErrorIcmNotEnabled, s);
                    }
                    break;
                // From here on, the remaining named codes supply only fixed text, with no cause of
                // their own.
                case Result.ErrorNoResources:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "No resources.\n");
                    }
                    break;
                // The print codes, and the PDF code further down, give fixed text only.
                case Result.ERROR_PRINT_NOT_SUPPORTED:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Print not supported.\n");
                    }
                    break;
                case Result.ERROR_PRINT_OUT_OF_RANGE:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Print out of range.\n");
                    }
                    break;
                // Two tag codes appear: this one for adding a tag and a later one for modifying
                // tags, each with its own line.
                case Result.ErrorAddingTagToImage:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Adding a tag Failed.\n");
                    }
                    break;
                case Result.ERROR_PDF_NOT_SUPPORTED:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "PDF Format Unsupported.\n");
                    }
                    break;
                case Result.ErrorInvalidBitDepth:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Invalid Bit Depth.\n");
                    }
                    break;
                case Result.ErrorRetrieveAnnotations:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Unable to retrieve annotations.\n");
                    }
                    break;
                case Result.ErrorNotSupportedVirtualImage:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Operation not applicable for virtual images.\n");
                    }
                    break;
                // The CAD code's text names the call that has to come first, CadFileOpen, so the
                // message itself tells the caller the required order.
                case Result.ErrorCADOpenCall:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Operation not valid unless CadFileOpen is first called.\n");
                    }
                    break;
                case Result.ERROR_ADD_TAGS_TO_IMAGE:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Unable to modify a tag or tags.\n");
                    }
                    break;
                // One code covers both a thumbnail that is too large and an unsupported bit depth,
                // so the text names both causes.
                case Result.ERROR_THUMBNAIL_TOO_BIG:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Unable to create the thumbnail because either it is too large or an unsupported bit depth.\n");
                    }
                    break;
                // This is the last named case; any code not listed above falls to the default.
                case Result.IMG_ERR_BAD_PAGE_NUMBER:
                    if (append)
                    {
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "Invalid page number, the page does not exist.\n");
                    }
                    break;

                // Codes with no case of their own are reported by their enum name through
                // ToString. A value that is not a defined member shows up as its number.
                default:
                    string resultName = result.ToString();
                    // With append false, the thrown text is just the caller's message, so the
                    // code's name appears nowhere in it, though the Result is still handed to the
                    // exception.
                    if (append)
                    {
                        // The name goes in through the format item and is followed by a newline,
                        // so the caller's message still starts on its own line.
                        s = string.Format(System.Globalization.CultureInfo.CurrentUICulture, "General ImagXpress error: {0}\n", resultName);
                    }
                    break;
            }

            // The fixed text comes first and ends in a newline, so the caller's detail sits on its
            // own line.
            string messageToUser = s + message;
            // Every non-Success path ends here; the switch only prepares s and innerException. A
            // null message concatenates as empty, leaving just the fixed text. For example, an
            // object whose runtime type is exactly ImageX, with ErrorRead and message "x.tif",
            // throws an ImageXException whose text is "Error reading the file.\nx.tif" and whose
            // inner exception is a FileLoadException with just "Error reading the file.\n".
            throw CreateATypedException(type, innerException, result, messageToUser);
        }
    }

    /// <summary>
    /// Chooses the exception class by an exact type match. Subclasses of ImageX, Processor or
    /// ImageXView, and every other type, get the base ImagXpressException.
    /// </summary>
    private static Exception CreateATypedException(Type type, Exception innerException, Result result, string message)
    {
        // Comparison is by ==, so only these three exact types are recognised; the order of the
        // tests does not matter, since at most one can match.
        if (type == typeof(ImageX))
            return new ImageXException(result, message, innerException);
        else if (type == typeof(Processor))
            return new ProcessorException(result, message, innerException);
        else if (type == typeof(ImageXView))
            return new ImageXViewException(result, message, innerException);
        // The fallback covers typeof(ImagXpress), a null type, subclasses and all other types;
        // every class gets the same result, message and inner exception.
        return new ImagXpressException(result, message, innerException);
    }

}


}
