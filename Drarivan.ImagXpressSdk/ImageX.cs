using System;
using System.Globalization;
using System.IO;
using System.Drawing.Imaging;
using System.Drawing;
using System.Runtime.InteropServices;

namespace Drarivan.ImagXpressSdk
{
	/// <summary>(Root)
	/// This is an image object.  
	/// </summary>
	/// <remarks>
	/// An image object is an abstraction of a screen image.
	/// For most ImagXpress methods an image object has to be specified.
	/// </remarks>

	public class ImageX : MarshalByRefObject, IDisposable
	{
		#region Private Constants
		private const int MinimumPage = 0;
		private const int MaximumPage = int.MaxValue;
		private const int DefaultStreamBufferSize = 65536;
		private const int MinimumStreamBufferSize = 4096;
		private const int MaximumStreamBufferSize = 1048576;
		#endregion //Private Constants

		#region Private Members
		private bool disposed;
		private string _fileName = string.Empty;
		private int _page = 1;
		private ImagXpress _workspace;
		internal IntPtr _imagePointer = IntPtr.Zero;
		private ImageXTagCollection _tags;
		private ImageXIptcCollection _iptcCol;
		private ImageCalsCollection _calsCol;
		private ImageModcaCollection _modcaCol;
		private bool _autoInvalidate = true;
		private LoadOptions _loadOptions;
		internal int _imageId;
		internal long _unmanagedMemorySize;
		private ImageXData _imageXData;
		private bool _dirtyTags;
		private bool _dirtyIptcDataSet;
		private bool _dirtyCalsTag;
		private bool _dirtyModcaTag;
		private bool _undoEnabled;
		private bool _isCadFastOpen;
		private ImageXView _currentView;
		private Graphics _currentGraphics;
		private Bitmap _currentGraphicsBitmap;
		private Resolution _currentGraphicsResolution;
		private Stream _currentStream;
		private byte[] _streamBuffer;
		private Result _streamResult;
		private Exception _streamCaughtException;
		private ImageXEventsDelegate _eventsDelegate;
		private ImageChangedDelegate _imageChangedDelegate;
		#endregion //Private Members

		#region Private and Friend Delegates
		internal delegate void ImageXEventsDelegate(ref EventData eventData);
		internal delegate void ImageChangedDelegate(long newImageSize, long newUndoImageSize);
		#endregion //Private Delegates

		#region Constructors and Destructor
		/// <summary>
		/// Construct an ImageX object in the workspace provided.
		/// This is the most common mechanism to create an image object.
		/// </summary>
		/// <param name="imagXpress">The ISProImagXpress workspace that owns this image.  All ImageX objects must have an 
		/// ImagXpress specified.</param>
		public ImageX(ImagXpress imagXpress)
		{
			Initialize(imagXpress);
		}//end:ctor

		/// <summary>
		/// Construct an ImageX object in the workspace provided with the specified height, width, bit depth and background color.
		/// The resolution is set to a default resolution.
		/// </summary>
		/// <param name="imagXpress">The ISProImagXpress workspace that owns this image.</param>
		/// <param name="width">Width of the new image in pixels.</param>
		/// <param name="height">Height of the new image in pixels.</param>
		/// <param name="bitsPerPixel">The bit depth of the new image.</param>
		/// <param name="backColor">The background color is of the new image.</param>
		public ImageX(ImagXpress imagXpress, int width, int height, int bitsPerPixel, Color backColor)
		{
			Initialize(imagXpress);

			// The worker takes an OLE color value, not an ARGB value. For example, Color.Red
			// becomes 0x000000FF.
			int ctlColor = ColorTranslator.ToOle(backColor);
			// New images default to 100 x 100 dots per inch.
			Resolution resolutionObject = new Resolution(100, 100, GraphicsUnit.Inch);

			/* create the image */
			Result result = WorkerImports.IX_CreateImage(_imagePointer, width, height, bitsPerPixel, ctlColor, ref resolutionObject._data, false);
			if (result != Result.ErrorNone)
				ErrorHandler.HandleError(this, result);
			// GC.KeepAlive keeps this object reachable until the native call has returned.
			// Otherwise the finalizer could free the buffer behind _imagePointer in the middle of
			// the call. The same pattern ends most methods here.
			GC.KeepAlive(this);
		}//end:ctor

		/// <summary>
		// Construct an ImageX object in the workspace provided with specified height, width, bits per pixel and background color.
		/// </summary>
		/// <param name="imagXpress">The ISProImagXpress workspace that owns this image.</param>
		/// <param name="width">the width in pixels</param>
		/// <param name="height">the height in pixels</param>
		/// <param name="bitsPerPixel">the bit depth</param>
		/// <param name="backColor">the background color of the new image.</param>
		/// <param name="resolution">The default image resolution.</param>
		/// <param name="virtualImage">If <c>true</c> a virtual ImageX will be created.</param>
		public ImageX(ImagXpress imagXpress, int width, int height, int bitsPerPixel, Color backColor, Resolution resolution, bool virtualImage)
		{
			Initialize(imagXpress);

			int ctlColor = ColorTranslator.ToOle(backColor);

			/* create the image */
			Result result = WorkerImports.IX_CreateImage(_imagePointer, width, height, bitsPerPixel, ctlColor, ref resolution._data, virtualImage);
			if (result != Result.ErrorNone)
				ErrorHandler.HandleError(this, result);
			GC.KeepAlive(this);
		}//end:ctor
		
		private static void ValidateWorkspace(ImagXpress workspace)
		{
			if (workspace == null)
				throw new ArgumentNullException("imagXpress", string.Format(CultureInfo.CurrentUICulture, "A valid ImagXpress component must be passed in."));
			if (workspace == null)
				throw new ImageXException("A valid ImagXpress component must be passed in.");
		}

		private void Initialize(ImagXpress workspace)
		{
			// This lock on the type is shared with Dispose, so buffer creation and buffer release
			// never overlap across any ImageX instances.
			lock(typeof(ImageX))
			{
				ValidateWorkspace(workspace);
				_workspace = workspace;

				/* ask the Support Objects DLL to create an ImageX Object Buffer linked to */
				/* the Workspace object buffer */
				Result result = WorkerImports.IX_CreateImageBuffer(_workspace.Worker, out _imageId, out _imagePointer );
				if (result != Result.ErrorNone)
					ErrorHandler.HandleError(this, result);
				_imageXData = new ImageXData(_imageId, _imagePointer);

				// Event registration is attempted only when the worker actually returned a buffer
				// pointer.
				if ( _imagePointer != IntPtr.Zero )
				{
					// register for events
					_eventsDelegate = new ImageXEventsDelegate(OnImageXWorkerEvent);
					result = WorkerImports.IX_RegisterImageBufferEventDelegate(_imagePointer, _eventsDelegate);
					if (result != Result.ErrorNone)
						ErrorHandler.HandleError(this, result);

					_imageChangedDelegate = new ImageChangedDelegate(OnImageChanged);
					result = WorkerImports.IX_RegisterImageBufferChangedDelegate(_imagePointer, _imageChangedDelegate);
					if (result != Result.ErrorNone)
						ErrorHandler.HandleError(this, result);
				}
			}
			GC.KeepAlive(this);
		}//end:Initialize

		/// <summary>
		/// Destroys an ImageX object by releasing the buffer allocated by the ImagXpress support DLL.
		/// </summary>
		~ImageX()
		{
			Dispose(false);
		}
		#endregion //constructors/destructor

		#region IDisposable Members
		/// <summary>
		/// Dispose the resource for the interop object.
		/// </summary>
		public void Dispose()
		{
			// Finalization is suppressed first, so a direct Dispose call is never followed by a
			// second release from the finalizer.
			GC.SuppressFinalize(this);
			Dispose(true);
		}

		/// <summary>
		/// Dispose the resource for the interop object.
		/// </summary>
		///<param name="disposing">if true then Dispose called directly from user otherwise called from the finalizer.</param>
		private void Dispose(bool disposing)
		{				
			// Check to see if Dispose has already been called.
			lock(typeof(ImageX))
			{
				if(this.disposed)
					return;
				// Release disposable objects
				try
				{
					if (disposing)
					{
						//only do these if they are disposing of the object!
						ReleaseManagedResources();
					}
					//but always do this -- because these are pointers to memory that is not managed
					ReleaseUnmanagedResources();
				}
				finally
				{
					this.disposed = true;
				}
			}
		}//end:Dispose

		/// <summary>
		///  Clean up any resources being used.
		/// </summary>
		private void ReleaseManagedResources()
		{
			// dispose this ImageX's ImageXData object
			if (_imageXData != null && !_imageXData.IsDisposed)
			{
				_imageXData.Dispose();
			}

			if (_currentGraphicsBitmap != null)
			{
				_currentGraphicsBitmap.Dispose();
				_currentGraphicsBitmap = null;
			}

			if (_currentGraphics != null)
			{
				_currentGraphics.Dispose();
				_currentGraphics = null;
			}

			ClearTags();

			if (_workspace != null)
			{
				_workspace = null;
			}
		}//end:ReleaseManagedResources

		/// <summary>
		// Releases unmanaged/interop memory for an object.
		/// </summary>
		private void ReleaseUnmanagedResources()
		{
			//don't try to do any of this if the workspace was destroyed before this image.
			if (WorkerImports.IsWorkerDllLoaded())
			{
				if (IsAttached)
				{
					SetUnmanagedMemorySize(0);

					//don't bother doing this if this image wasn't attached already.

					//close the font file buffer
					CadFileClose();

					//release the ImageX events
					WorkerImports.IX_ReleaseImageBufferDelegates(_imagePointer);

					//free the ImageBUffer memory on the worker side machine.
					WorkerImports.IX_DisposeImageBuffer(_imagePointer);
				}
				//destroy the buffer; it will free up memory if it is detached or not detached.
				if (_imageId != 0)
				{
					WorkerImports.IX_DeleteImageBuffer(_imageId);
				}
			}
			// A zero pointer makes IsAttached false, so no later call treats this object as still
			// holding a native buffer.
			_imagePointer = IntPtr.Zero;
			_imageId = 0;
		}//end:ReleaseUnmanagedResources

		#endregion //IDisposable Members

		internal bool IsAttached
		{
			get
			{
				return (_imagePointer != IntPtr.Zero);
			}
		}//end:IsAttached property

		internal ImagXpress Workspace
		{
			get
			{
				return _workspace;
			}
		}//end:Workspace property
		#region Event/Notifications
		/// <summary>
		/// Raised by the worker whenever the native image or its undo copy changes; the view showing
		/// the image repaints when AutoInvalidate is on.
		/// </summary>
		private void OnImageChanged(long newImageSize, long newUndoImageSize)
		{
			SetUnmanagedMemorySize(newImageSize + newUndoImageSize);
			if (_autoInvalidate && _currentView != null)
				_currentView.Invalidate();
			GC.KeepAlive(this);
		}//end:OnImageChanged

		/// <summary>
		/// Keeps the GC's memory pressure equal to the current native image size plus undo size.
		/// The old amount is removed before the new one is added. For example, going from 5 MB to 8
		/// MB removes 5 MB and adds 8 MB. Zero is never passed on, because GC.AddMemoryPressure and
		/// GC.RemoveMemoryPressure reject amounts that are not positive.
		/// </summary>
		private void SetUnmanagedMemorySize(long newSize)
		{
			if (_unmanagedMemorySize != newSize)
			{
				if (_unmanagedMemorySize != 0)
				{
					GC.RemoveMemoryPressure(_unmanagedMemorySize);
				}

				_unmanagedMemorySize = newSize;

				if (_unmanagedMemorySize != 0)
				{
					GC.AddMemoryPressure(_unmanagedMemorySize);
				}
			}
		}

		/// <summary>
		/// Callback to be called when events occur in ImageX processing
		/// </summary>
		/// <param name="eventData"></param>
		private void OnImageXWorkerEvent(ref EventData eventData)
		{
			// Event ids not listed below are ignored.
			switch (eventData.Id)
			{
				case IxEventId.ProgressEvent:
				{
					if (_workspace != null)
					{
						_workspace.FireProgressEvent(this, eventData.progress);
					}
					break;
				}
				case IxEventId.CBEvent:
				{
					HandleLoadCallbackEvent(eventData.callback);
					break;
				}
				case IxEventId.ImageStatusEvent:
				{
					if (_workspace != null)
					{
						_workspace.FireImageStatusEvent(this, eventData.imageStatus);
					}
					break;
				}
			}
			GC.KeepAlive(this);
		}

		/// <summary>
		/// Handle the callback for ImageX streaming since when loading from a stream the image data is procesing in the worker process.
		/// </summary>
		/// <param name="callbackEventInfo"></param>
		internal void HandleLoadCallbackEvent(CallbackEventInfo callbackEventInfo)
		{
			Result result = Result.ErrorNone;
			bool handleError = false;
			try
			{
				if (_currentStream != null)
				{
					switch (callbackEventInfo.id)
					{
						case CallbackEventId.Open:
							{
								// The Stream is already open.
								//  However if we can't read the stream, then throw an ImagXpressException.
								//  See BugId 20487
								if (!_currentStream.CanRead)
								{
									handleError = true;
									result = Result.ErrorFileRead;
								}
							}
							break;

						case CallbackEventId.Read:
							// read and store previously requested number of bytes in _streamBuffer
							int bytesRead = _currentStream.Read(_streamBuffer, 0, _streamBuffer.Length);

							// write data from _streamBuffer into buffer provided in callbackInfoEventStruct
							//	 regardless of how many bytes were read.
							result = WorkerImports.IX_WriteCallbackData(_imagePointer, _streamBuffer, bytesRead);

							// Ignore the Read return value, because any number of Bytes can be read.
							// See BugId 20487
							if ((bytesRead <= 0) && !_currentStream.CanRead)
							{
								handleError = true;
								result = Result.ErrorFileRead;
							}

							break;

						case CallbackEventId.Close:
							// release the reference to the Stream
							_currentStream = null;
							break;
						default:
							break;
					}
				}
				else
				{
					// A callback with no current stream (for example, after Close) is reported as
					// ErrorNoImage and cancels the operation.
					result = Result.ErrorNoImage;
					handleError = true;
				}
			}
			catch (Exception e)
			{
				handleError = true;
				_streamCaughtException = e;
			}
			finally
			{
				// Cancel stops the native load that is waiting on this callback. A non-success
				// result is kept in _streamResult and is never cleared here, so LoadFromStream
				// sees it even though the callback itself returns normally.
				if (handleError)
				{
					this.Cancel();
				}
				if(result != Result.ErrorNone)
					_streamResult = result;
			}
		}//end:HandleLoadCallbackEvent
		#endregion //event/notifications

		#region ImageX Properties
		internal ImageXView CurrentView
		{
			get
			{
				return _currentView;
			}
			set
			{
				_currentView = value;
			}
		}//end:CurrentView

		/// <summary>
		/// The palette in use by the ImageX object for img with 8 bits or less per pixel.
		/// </summary>
		public ColorPalette Palette
		{
			// Copies at most as many native entries as the GDI+ palette for this bit depth can
			// hold. For example, 16 native entries in an 8 bpp image replace the first 16 of 256
			// entries and leave the rest at their defaults. Depths other than 1, 4 and 8 give an
			// empty palette. Each entry is stored before its result is checked, so the loop stops
			// after the first failed read.
			get
			{
				int colorValue;
				ColorPalette bitmapPalette = CreateColorPalette(this.ImageXData.BitsPerPixel);
				int numImgPaletteEntries = 0;

				Result result = WorkerImports.IX_GetNumberPaletteEntries(_imagePointer, out numImgPaletteEntries);
				if (result == Result.ErrorNone)
				{
					if (numImgPaletteEntries > 0)
					{
						int loopLimit = Math.Min(numImgPaletteEntries, bitmapPalette.Entries.Length);
						for (int i=0; i < loopLimit; ++i)
						{
							result = WorkerImports.IX_GetPaletteColor(_imagePointer, i, out colorValue);
							Color c = ColorTranslator.FromWin32(colorValue);
							bitmapPalette.Entries[i] = c;
							if (result != Result.ErrorNone)
								break;
						}
						if (result != Result.ErrorNone)
							ErrorHandler.HandleError(this, result);
					}
				}
				else
					ErrorHandler.HandleError(this, result);
				GC.KeepAlive(this);
				return bitmapPalette;
			}
			// Writes entries until the first worker failure or until the native or supplied
			// palette runs out. The buffer is invalidated afterwards so the new colors are shown.
			// A null palette is ignored.
			set
			{
				ColorPalette pal = value;
				if (pal != null)
				{
					int numPaletteEntries = 0;
					Result result = WorkerImports.IX_GetNumberPaletteEntries(_imagePointer, out numPaletteEntries);
					if (result == Result.ErrorNone)
					{
						if (numPaletteEntries > 0)
						{
							int ndx = 0;
							bool looping = false;
							do
							{
								int loopLimit = Math.Min(numPaletteEntries, pal.Entries.Length);
								// The worker stores palette entries as Win32 COLORREF values, not
								// ARGB values.
								int colorValue = ColorTranslator.ToWin32(pal.Entries[ndx]);
								result = WorkerImports.IX_SetPaletteColor(_imagePointer, ndx, colorValue);
								++ndx;
								looping = (result == Result.ErrorNone) && (ndx < loopLimit);
							} while (looping);
							if (result != Result.ErrorNone)
								ErrorHandler.HandleError(this, result);
							WorkerImports.IX_InvalidateImageBuffer(_imagePointer);
						}
					}
					else
						ErrorHandler.HandleError(this, result);
				}
				GC.KeepAlive(this);
			}//end:set
		}//end:Palette

		/// <summary>
		/// Creates a ColorPalette for the specified bit depth.
		/// </summary>
		/// <param name="bitsPerPixel">the bit depth</param>
		/// <returns>a ColorPalette object</returns>
		public static ColorPalette CreateColorPalette(int bitsPerPixel)
		{
			PixelFormat format;

			switch (bitsPerPixel)
			{
				case 1:
					format = PixelFormat.Format1bppIndexed;
					break;
				case 4:
					format = PixelFormat.Format4bppIndexed;
					break;
				case 8:
					format = PixelFormat.Format8bppIndexed;
					break;
				default:
					format = PixelFormat.Format24bppRgb;
					break;
			}
			return CreateColorPalette(format);
		}//end:CreateColorPalette

		/// <summary>
		/// Used to create a ImageX palette for the specified bit depth
		/// </summary>
		/// <param name="pixelFormat">The bit depth of the bitmap</param>
		/// <returns>ColorPalette object with the correct number of entries</returns>
		public static ColorPalette CreateColorPalette(PixelFormat pixelFormat)
		{
			Bitmap bitmap = new Bitmap(1, 1, pixelFormat);
			ColorPalette newPalette = bitmap.Palette;
			bitmap.Dispose();
			return newPalette;
		}//end:CreatColorPalette
		#endregion //imageX properties

		/// <summary>
		/// Discards cached metadata collections and their dirty flags without writing them. The
		/// next getter reads fresh data from the native image.
		/// </summary>
		private void ClearTags()
		{
			if (_tags != null)
			{
				_tags.Clear();
				_tags = null;
				_dirtyTags = false;
			}

			if (_iptcCol != null)
			{
				_iptcCol.Clear();
				_iptcCol = null;
				_dirtyIptcDataSet = false;
			}

			if (_calsCol != null)
			{
				_calsCol.Clear();
				_calsCol = null;
				_dirtyCalsTag = false;
			}

			if (_modcaCol != null)
			{
				_modcaCol.Clear();
				_modcaCol = null;
				_dirtyModcaTag = false;
			}
		}//end:ClearTags

		#region Loading and Saving Images

		#region Files
		/// <summary>
		/// Factory method to construct an image initialized from a file.  Will
		/// load the first page from the file.
		/// </summary>
		/// <param name="imagXpress">The ISProImagXpress workspace.</param>
		/// <param name="filename">Name of the file to load.</param>
		/// <returns>An ImageX object.</returns>
		public static ImageX FromFile(ImagXpress imagXpress, string filename)
		{
			ImageX image = new ImageX(imagXpress);
			image.LoadFile(filename, 0);
			return image;
		}//end:FromFile

		/// <summary>
		/// Factory method to construct an image initialized from a file.
		/// </summary>
		/// <param name="imagXpress">The ISProImagXpress workspace.</param>
		/// <param name="filename">Name of the file to load.</param>
		/// <param name="pageNumber">Page (0-based) to load from the file.</param>
		/// <returns>An ImageX object.</returns>
		public static ImageX FromFile(ImagXpress imagXpress, string filename, int pageNumber)
		{
			ImageX image = new ImageX(imagXpress);
			image.LoadFile(filename, pageNumber);
			return image;
		}//end:FromFile

		/// <summary>
		/// Drops cached metadata and any remembered load options, so a later Page change reloads
		/// without options.
		/// </summary>
		private void LoadFile(string filename, int pageNumber)
		{
			ClearTags();
			_fileName = filename;
			_page = pageNumber;
			_loadOptions = null;

			Result result = WorkerImports.IX_LoadFile(_imagePointer, filename, pageNumber);
			if (result != Result.ErrorNone)
				ErrorHandler.HandleError(this, result);
			GC.KeepAlive(this);
		}//end:LoadFile

		/// <summary>
		/// Factory method to construct an image initialized from a file.
		/// </summary>
		/// <param name="imagXpress">The ISProImagXpress workspace.</param>
		/// <param name="filename">Name of the file to load.</param>
		/// <param name="loadOptions">LoadOptions object indicating how to load the image.</param>
		/// <returns>An ImageX object.</returns>
		public static ImageX FromFile(ImagXpress imagXpress, string filename, LoadOptions loadOptions)
		{
			ImageX image = new ImageX(imagXpress);
			image.LoadFile(filename, 0, loadOptions);
			return image;
		}//end:FromFile

		/// <summary>
		/// Factory method to construct an image initialized from a file.
		/// </summary>
		/// <param name="imagXpress">The ISProImagXpress workspace.</param>
		/// <param name="filename">Name of the file to load.</param>
		/// <param name="pageNumber">Page (0-based) to load from the file.</param>
		/// <param name="loadOptions">LoadOptions object indicating how to load the image.</param>
		/// <returns>An ImageX object.</returns>
		public static ImageX FromFile(ImagXpress imagXpress, string filename, int pageNumber, LoadOptions loadOptions)
		{
			ImageX image = new ImageX(imagXpress);
			image.LoadFile(filename, pageNumber, loadOptions);
			return image;
		}//end:FromFile

		/// <summary>
		/// loadOptions must not be null. After the assignment, this.LoadOptions refers to the same
		/// object as loadOptions. The CAD data handle held by the options is closed after the load.
		/// </summary>
		private void LoadFile(string filename, int pageNumber, LoadOptions loadOptions)
		{
			ClearTags();
			_fileName = filename;
			_page = pageNumber;
			_loadOptions = loadOptions;
			_loadOptions.Update();
			Result result = WorkerImports.IX_LoadFileWithOptions( _imagePointer, filename, pageNumber,
				ref loadOptions.Internet._data,
				ref loadOptions._data,
				ref loadOptions.Jpeg._data,
				ref loadOptions.Metafile._data,
				ref loadOptions.Pdf._data,
				ref loadOptions.Pic._data,
				ref loadOptions.Raw._data,
				ref loadOptions.Tiff._data,
				ref loadOptions.Jbig2._data,
				ref this.LoadOptions.Cad._data,
				ref this.LoadOptions.HdPhoto._data);
			if (result != Result.ErrorNone)
				ErrorHandler.HandleError(this, result);
			this.LoadOptions.Cad.CloseCadDataHandle();
			GC.KeepAlive(this);
		}//end:LoadFile

		/// <summary>
		/// Only a negative page is rejected here. MaximumPage appears only in the message.
		/// </summary>
		internal void CheckPageNumber(int pageNumber)
		{
			if (pageNumber < MinimumPage)
			{
				string message = string.Format(CultureInfo.CurrentUICulture, "Valid range is from {0} to {1}, inclusive.", MinimumPage, MaximumPage);
				throw new ArgumentOutOfRangeException("pageNumber", pageNumber, message);
			}
		}//end:CheckPageNumber
		#endregion //File Load

		#region Streams
		/// <summary>
		/// Factory method to construct an image initialized from a Stream.
		/// </summary>
		/// <param name="imagXpress">The ISProImagXpress workspace.</param>
		/// <param name="stream">The Stream from which to load the image.</param>
		/// <returns>An ImageX object.</returns>
		public static ImageX FromStream(ImagXpress imagXpress, Stream stream)
		{
			return FromStream(imagXpress, stream, 0);
		}//end:FromStream

		/// <summary>
		/// Factory method to construct an image initialized from a Stream.
		/// </summary>
		/// <param name="imagXpress">The ISProImagXpress workspace.</param>
		/// <param name="stream">The Stream from which to load the image.</param>
		/// <param name="pageNumber">Page (0-based) to load from the Stream.</param>
		/// <returns>An ImageX object.</returns>
		public static ImageX FromStream(ImagXpress imagXpress, Stream stream, int pageNumber)
		{
			return FromStream(imagXpress, stream, pageNumber, DefaultStreamBufferSize);
		}

		/// <summary>
		/// Factory method to construct an image initialized from a Stream.
		/// </summary>
		/// <param name="imagXpress">The ISProImagXpress workspace.</param>
		/// <param name="stream">The Stream from which to load the image.</param>
		/// <param name="pageNumber">Page (0-based) to load from the Stream.</param>
		/// <param name="numberOfBytesToRequestAtEachRead">Number of bytes to request at each stream read operation.</param>
		/// <returns>An ImageX object.</returns>
		public static ImageX FromStream(ImagXpress imagXpress, Stream stream, int pageNumber, int numberOfBytesToRequestAtEachRead)
		{
			ValidateWorkspace(imagXpress);
			ImageX image = new ImageX(imagXpress);
			image.LoadFromStream(stream, pageNumber, numberOfBytesToRequestAtEachRead, null, false);
			return image;
		}//end:FromStream

		/// <summary>
		/// Factory method to construct an image initialized from a Stream.
		/// </summary>
		/// <param name="imagXpress">The ISProImagXpress workspace.</param>
		/// <param name="stream">The Stream from which to load the image.</param>
		/// <param name="loadOptions">LoadOptions object indicating how to load the image.</param>
		/// <returns>An ImageX object.</returns>
		public static ImageX FromStream(ImagXpress imagXpress, Stream stream, LoadOptions loadOptions)
		{
			return FromStream(imagXpress, stream, 0, loadOptions);
		}//end:FromStream

		/// <summary>
		/// Factory method to construct an image initialized from a Stream.
		/// </summary>
		/// <param name="imagXpress">The ISProImagXpress workspace.</param>
		/// <param name="stream">The Stream from which to load the image.</param>
		/// <param name="pageNumber">Page (0-based) to load from the Stream.</param>
		/// <param name="loadOptions">LoadOptions object indicating how to load the image.</param>
		/// <returns>An ImageX object.</returns>
		public static ImageX FromStream(ImagXpress imagXpress, Stream stream, int pageNumber, LoadOptions loadOptions)
		{
			return FromStream(imagXpress, stream, pageNumber, DefaultStreamBufferSize, loadOptions);
		}

		/// <summary>
		/// Factory method to construct an image initialized from a Stream.
		/// </summary>
		/// <param name="imagXpress">The ISProImagXpress workspace.</param>
		/// <param name="stream">The Stream from which to load the image.</param>
		/// <param name="pageNumber">Page (0-based) to load from the Stream.</param>
		/// <param name="numberOfBytesToRequestAtEachRead">Number of bytes to request at each stream read operation.</param>
		/// <param name="loadOptions">LoadOptions object indicating how to load the image.</param>
		/// <returns>An ImageX object.</returns>
		public static ImageX FromStream(ImagXpress imagXpress, Stream stream, int pageNumber, int numberOfBytesToRequestAtEachRead, LoadOptions loadOptions)
		{
			ValidateWorkspace(imagXpress);
			ImageX image = new ImageX(imagXpress);
			image.LoadFromStream(stream, pageNumber, numberOfBytesToRequestAtEachRead, loadOptions, true);
			return image;
		}//end:FromStream

		/// <summary>
		/// Loads from a stream either directly from a MemoryStream's buffer or through the read
		/// callbacks in HandleLoadCallbackEvent. The stream must be readable and the page must be 0
		/// or more. The per-read size must lie between 4096 and 1048576 bytes inclusive; the public
		/// overloads default to 65536. loadOptions may be null only when bCheckLoadOptions is
		/// false.
		/// </summary>
		internal void LoadFromStream(Stream stream, int pageNumber, int numberOfBytesToRequestEachRead, LoadOptions loadOptions, bool bCheckLoadOptions)
		{
			if (stream == null)
				throw new ArgumentNullException("stream");
			if (!stream.CanRead)
				throw new IOException(string.Format(CultureInfo.CurrentUICulture, "The stream is not able to be read."));
			CheckPageNumber(pageNumber);
			if ((numberOfBytesToRequestEachRead < MinimumStreamBufferSize) || (numberOfBytesToRequestEachRead > MaximumStreamBufferSize))
			{
				string message = string.Format(CultureInfo.CurrentUICulture, "Valid range is from {0} to {1}, inclusive.", MinimumStreamBufferSize, MaximumStreamBufferSize);
				throw new ArgumentOutOfRangeException("numberOfBytesToRequestAtEachRead", numberOfBytesToRequestEachRead, message);
			}
			if (bCheckLoadOptions && (loadOptions == null))
			{
				throw new ArgumentNullException("loadOptions");
			}

			//if this image already has tags, then we have to clear them, we can add the new ones after the image has been created.
			ClearTags();

			_currentStream = stream;
			_page = pageNumber;
			_streamCaughtException = null;
			_streamResult = Result.ErrorNone;

			bool useDynamicBuffer = true;
			int memoryStreamLength = 0;
			if (stream is MemoryStream)
			{
				try
				{
					// We can the memory stream buffer and access it directly because
					//		the code knows it is dealing with a memory stream.  This speeds
					//		up the code below and let's us avoid the dynamic callbacks
					MemoryStream memoryStream = (MemoryStream)stream;
					// GetBuffer throws when the MemoryStream was created without a publicly
					// visible buffer. The catch below then falls back to the callback path.
					_streamBuffer = memoryStream.GetBuffer();
					// The length is passed separately because GetBuffer can return unused capacity
					// beyond Length.
					memoryStreamLength = (int)memoryStream.Length;
					useDynamicBuffer = false;
				}
				catch (Exception)
				{
					// It is theoretically possible that the user has sub-classed the
					//		memory stream to force readback to fail - in that case
					//		we still want to gracefully fall-back to the dynamic callback
				}
			}

			Result result;
			if (useDynamicBuffer)
			{
				_streamBuffer = new byte[numberOfBytesToRequestEachRead];
				if(loadOptions == null)
					result = WorkerImports.IX_LoadFromCallback(_imagePointer, pageNumber);
				else
				{
					_loadOptions = loadOptions;
					_loadOptions.Update();
					result = WorkerImports.IX_LoadFromCallbackWithOptions( _imagePointer, pageNumber,
						ref _loadOptions._data,
						ref _loadOptions.Jpeg._data,
						ref _loadOptions.Metafile._data,
						ref _loadOptions.Pdf._data,
						ref _loadOptions.Pic._data,
						ref _loadOptions.Raw._data,
						ref _loadOptions.Tiff._data,
						ref _loadOptions.Jbig2._data,
						ref _loadOptions.Cad._data,
						ref _loadOptions.HdPhoto._data);
				}
			}
			else
			{
				if(loadOptions == null)
					result = WorkerImports.IX_LoadBuffer(_imagePointer, _streamBuffer, memoryStreamLength, pageNumber);
				else
				{
					_loadOptions = loadOptions;
					_loadOptions.Update();
					result = WorkerImports.IX_LoadBufferWithOptions( _imagePointer, _streamBuffer, memoryStreamLength, pageNumber,
						ref _loadOptions._data,
						ref _loadOptions.Jpeg._data,
						ref _loadOptions.Metafile._data,
						ref _loadOptions.Pdf._data,
						ref _loadOptions.Pic._data,
						ref _loadOptions.Raw._data,
						ref _loadOptions.Tiff._data,
						ref _loadOptions.Jbig2._data,
						ref _loadOptions.Cad._data,
						ref _loadOptions.HdPhoto._data);
				}
			}

			// The stream buffer and load options are kept only for the duration of the native
			// call.
			_loadOptions = null;
			_streamBuffer = null;

			// If an exception was caught in the callback, throw it now.
			if (_streamCaughtException != null)
				throw _streamCaughtException;

			if (_streamResult != Result.ErrorNone)
				ErrorHandler.HandleError(this, _streamResult);
			
			if (result != Result.ErrorNone)
				ErrorHandler.HandleError(this, result);

			GC.KeepAlive(this);
		}//end:LoadFromStream
		#endregion //Streams

		#region Byte Arrays
		/// <summary>
		/// Factory method to construct an image initialized from a byte array.
		/// </summary>
		/// <param name="imagXpress">The ISProImagXpress workspace.</param>
		/// <param name="buffer">The byte array from which to load the image.</param>
		/// <returns>An ImageX object.</returns>
		public static ImageX FromByteArray(ImagXpress imagXpress, byte[] buffer)
		{
			return FromByteArray(imagXpress, buffer, 0);
		}//end:FromsArray

		/// <summary>
		/// Factory method to construct an image initialized from a byte array.
		/// </summary>
		/// <param name="imagXpress">The ISProImagXpress workspace.</param>
		/// <param name="buffer">The byte array from which to load the image.</param>
		/// <param name="pageNumber">Page (0-based) to load from the byte array.</param>
		/// <returns>An ImageX object.</returns>
		public static ImageX FromByteArray(ImagXpress imagXpress, byte[] buffer, int pageNumber)
		{
			ValidateWorkspace(imagXpress);
			ImageX image = new ImageX(imagXpress);
			image.LoadFromBuffer(buffer, pageNumber, null, false);
			return image;
		}//end:FromByteArray

		/// <summary>
		/// Factory method to construct an image initialized from a byte array.
		/// </summary>
		/// <param name="imagXpress">The ISProImagXpress workspace.</param>
		/// <param name="buffer">The byte array from which to load the image.</param>
		/// <param name="loadOptions">LoadOptions object indicating how to load the image.</param>
		/// <returns>An ImageX object.</returns>
		public static ImageX FromByteArray(ImagXpress imagXpress, byte[] buffer, LoadOptions loadOptions)
		{
			return FromByteArray(imagXpress, buffer, 0, loadOptions);
		}//end:FromByteArray

		/// <summary>
		/// Factory method to construct an image initialized from a byte array.
		/// </summary>
		/// <param name="imagXpress">The ISProImagXpress workspace.</param>
		/// <param name="buffer">The byte array from which to load the image.</param>
		/// <param name="pageNumber">Page (0-based) to load from the byte array.</param>
		/// <param name="loadOptions">LoadOptions object indicating how to load the image.</param>
		/// <returns>An ImageX object.</returns>
		public static ImageX FromByteArray(ImagXpress imagXpress, byte[] buffer, int pageNumber, LoadOptions loadOptions)
		{
			ValidateWorkspace(imagXpress);
			ImageX image = new ImageX(imagXpress);
			image.LoadFromBuffer(buffer, pageNumber, loadOptions, true);
			return image;
		}//end:FromStream

		private void LoadFromBuffer(byte[] buffer, int pageNumber, LoadOptions loadOptions, bool bCheckLoadOptions)
		{
			if (buffer == null)
				throw new ArgumentNullException("buffer");
			CheckPageNumber(pageNumber);
			if (bCheckLoadOptions && (loadOptions == null))
			{
				throw new ArgumentNullException("loadOptions");
			}

			ClearTags();

			_page = pageNumber;
			if (loadOptions == null)
			{
				Result result = WorkerImports.IX_LoadBuffer(_imagePointer, buffer, buffer.Length, pageNumber);
				if (result != Result.ErrorNone)
					ErrorHandler.HandleError(this, result);
			}
			else
			{
				_loadOptions = loadOptions;
				_loadOptions.Update();
				Result result = WorkerImports.IX_LoadBufferWithOptions( _imagePointer, buffer, buffer.Length, pageNumber,
					ref loadOptions._data,
					ref loadOptions.Jpeg._data,
					ref loadOptions.Metafile._data,
					ref loadOptions.Pdf._data,
					ref loadOptions.Pic._data,
					ref loadOptions.Raw._data,
					ref loadOptions.Tiff._data,
					ref loadOptions.Jbig2._data,
					ref loadOptions.Cad._data,
					ref loadOptions.HdPhoto._data);
				if (result != Result.ErrorNone)
					ErrorHandler.HandleError(this, result);
			}
			GC.KeepAlive(this);
		}//end:LoadFromBuffer

		/// <summary>
		/// Reads the whole stream into a byte array that grows in 64000-byte steps and is then
		/// trimmed to the bytes actually read. For example, a 100000-byte stream may be read as
		/// 64000 bytes (the buffer grows to 128000), then 36000 bytes, then 0, and the result is
		/// trimmed to 100000. An empty stream gives an empty array.
		/// </summary>
		private static void ReadStream(System.IO.Stream stream, ref byte[] buffer)
		{
			int offset = 0;
			int length = 64000;
			int bytesRead;
			buffer = new byte[64000];

			while(0 != (bytesRead = stream.Read(buffer, offset, length)))
			{
				// A short read leaves room in the current 64000-byte block, so the next read asks
				// only for what is left of that block and never writes past the array.
				if(bytesRead != length)
				{
					length -= bytesRead;
				}
				else
				{
					length = 64000;
					// A read that exactly fills the block grows the array by another block before
					// the next read. This happens even when the stream then turns out to be at its
					// end; the final trim removes the spare block.
					buffer = (byte[])Redim(buffer, buffer.Length + length);
				}
				offset += bytesRead;
			}
			buffer = (byte[])Redim(buffer, offset);
		}//end:ReadStream

		/// <summary>
		/// Redim a byte array
		/// </summary>
		/// <param name="origArray)"></param>
		/// <param name="desiredSize)"></param>
		/// <returns></returns>
		internal static Array Redim(Array origArray, int desiredSize)
		{
			Array newArray = Array.CreateInstance(origArray.GetType().GetElementType(), desiredSize);
			Array.Copy(origArray, 0, newArray, 0, Math.Min(origArray.Length, desiredSize));
			return newArray;
		}//end:Redim
		#endregion //Byte Arrays

		#region Windows Bitmaps	
		/// <summary>
		/// Factory method to construct an image initialized from a Bitmap.
		/// </summary>
		/// <param name="imagXpress">The ISProImagXpress workspace.</param>
		/// <param name="bitmap">The System.Drawing.Bitmap to use.</param>
		/// <returns>An ImageX object.</returns>
		public static ImageX FromBitmap(ImagXpress imagXpress, Bitmap bitmap)
		{
			int bitsPerPixel = 24;
			bool hasPalette = false;
			bool knownGoodPixelFormat = false;
			switch (bitmap.PixelFormat)
			{
				case PixelFormat.Format24bppRgb:
					bitsPerPixel = 24;
					hasPalette = false;
					knownGoodPixelFormat = true;
					break;
				case PixelFormat.Format1bppIndexed:
					bitsPerPixel = 1;
					hasPalette = true;
					knownGoodPixelFormat = true;
					break;
				case PixelFormat.Format4bppIndexed:
					bitsPerPixel = 4;
					hasPalette = true;
					knownGoodPixelFormat = true;
					break;
				case PixelFormat.Format8bppIndexed:
					bitsPerPixel = 8;
					hasPalette = true;
					knownGoodPixelFormat = true;
					break;
				case PixelFormat.Format32bppArgb:
					bitsPerPixel = 32;
					hasPalette = false;
					knownGoodPixelFormat = true;
					break;
				default:
					knownGoodPixelFormat = false;
					break;
			}

			ImageX newImage;
			if (knownGoodPixelFormat)
			{
				newImage = new ImageX(imagXpress);
				int numEntries = 0;
				int[] palette;
				if (hasPalette)
				{
					numEntries = bitmap.Palette.Entries.Length;
					palette = new int[numEntries];
					for (int ndx = 0; ndx < numEntries; ++ndx)
						palette[ndx] = bitmap.Palette.Entries[ndx].ToArgb();
				}
				else
					palette = new int[1];

				Rectangle rect = new Rectangle(0, 0, bitmap.Width, bitmap.Height);
				BitmapData data = bitmap.LockBits(rect, ImageLockMode.ReadOnly, bitmap.PixelFormat);
				Result result = WorkerImports.IX_LoadBitmap(newImage._imagePointer, data.Scan0, data.Height, data.Width,
					data.Stride, bitsPerPixel, palette, numEntries);
				// The bits are unlocked before any error is reported, so the caller's bitmap is
				// never left locked.
				bitmap.UnlockBits(data);
				if (result != Result.ErrorNone)
					ErrorHandler.HandleError(typeof(ImageX), result);
			}
			else
			{
				IntPtr hBitmap = bitmap.GetHbitmap();
				try
				{
					newImage = ImageX.FromHbitmap(imagXpress, hBitmap, IntPtr.Zero);
				}
				finally
				{
					ImageX.DisposeHbitmap(hBitmap);
				}
			}
			newImage.Resolution.Units = GraphicsUnit.Inch;
			newImage.Resolution.Dimensions = new SizeF(bitmap.HorizontalResolution, bitmap.VerticalResolution);
			return newImage;
		}//end:FromBitmap

		/// <summary>
		/// Factory method to construct an image initialized from an HBITMAP.
		/// </summary>
		/// <param name="imagXpress">The ISProImagXpress workspace.</param>
		/// <param name="Hbitmap">The HBITMAP to use.</param>		
		/// <returns>An ImageX object.</returns>
		public static ImageX FromHbitmap(ImagXpress imagXpress, IntPtr Hbitmap)
		{
			return FromHbitmap(imagXpress, Hbitmap, IntPtr.Zero);
		}

		/// <summary>
		/// Factory method to construct an image initialized from an HBITMAP.
		/// </summary>
		/// <param name="imagXpress">The ISProImagXpress workspace.</param>
		/// <param name="Hbitmap">The HBITMAP to use.</param>
		/// <param name="Hpalette">The HPALETTE to use.</param>		
		/// <returns>An ImageX object.</returns>
		public static ImageX FromHbitmap(ImagXpress imagXpress, IntPtr Hbitmap, IntPtr Hpalette)
		{
			ImageX newImage = new ImageX(imagXpress);
			Result result = WorkerImports.IX_LoadHBitmap(newImage._imagePointer, Hbitmap, Hpalette);
			if (result != Result.ErrorNone)
				ErrorHandler.HandleError(typeof(ImageX), result);
			
			return newImage;
		}//end:FromHbitmap
		#endregion //Windows Bitmaps

		#region DIBs
		/// <summary>
		/// Factory method to construct an image initialized from an HDIB.  The DIB is copied into the constructed image.
		/// </summary>
		/// <param name="imagXpress">The ISProImagXpress workspace.</param>
		/// <param name="hdib">the address of the HDIB from which to load the image.</param>
		/// <returns>An ImageX object.</returns>
		public static ImageX FromHdib(ImagXpress imagXpress, IntPtr hdib)
		{			
			return FromHdib(imagXpress, hdib, false);
		}

		/// <summary>
		/// Factory method to construct an image initialized from an HDIB.
		/// </summary>
		/// <param name="imagXpress">The ISProImagXpress workspace.</param>
		/// <param name="hdib">the address of the hDIB from which to load the image.</param>
		/// <param name="ownDib">If <c>true</c>, the constructed Image takes ownership of the supplied DIB.</param>
		/// <returns>An ImageX object.</returns>
		public static ImageX FromHdib(ImagXpress imagXpress, IntPtr hdib, bool ownDib)
		{
			ImageX newImage = new ImageX(imagXpress);
			Result result = WorkerImports.IX_LoadHDib(newImage._imagePointer, hdib, ownDib);
			if (result != Result.ErrorNone)
				ErrorHandler.HandleError(typeof(ImageX), result);
			return newImage;
		}//end:FromHdib
		#endregion //HDIBs

		/// <summary>
		/// Creates a copy of an image.
		/// </summary>
		/// <returns>An ImageX object</returns>

		public ImageX Copy()
		{
			ImageX copy = new ImageX(_workspace);
			// If the copy fails, the new image is disposed before the error is reported, so its
			// native buffer is not left to the finalizer.
			Result result = WorkerImports.IX_CopyImage(copy._imagePointer, _imagePointer);
			if (result != Result.ErrorNone)
			{
				copy.Dispose();
				copy = null;
				ErrorHandler.HandleError(this, result);
			}
			GC.KeepAlive(this);
			return copy;
		}//end:Copy

		/// <summary>
		/// Queries the first page of a specified file.  Does not load page into an ImageX causing a performance gain.
		/// </summary>
		/// <param name="imagXpress">The ISProImagXpress workspace.</param>
		/// <param name="filename">The name of a file to query.</param>
		/// <returns>ImageXData</returns>
		public static ImageXData QueryFile(ImagXpress imagXpress, string filename)
		{
			return QueryFile(imagXpress, filename, 0);
		}

		/// <summary>
		/// Queries the specified page of a specified file.  Does not load page into an ImageX; causes performance gain.
		/// </summary>
		/// <param name="imagXpress">The ISProImagXpress workspace.</param>
		/// <param name="filename">The name of a file to query.</param>
		/// <param name="pageNumber">The page in the file to query (starting from 0).</param>
		/// <returns>ImageXData</returns>
		public static ImageXData QueryFile(ImagXpress imagXpress, string filename, int pageNumber)
		{
			LoadOptions options = new LoadOptions();
			ValidateWorkspace(imagXpress);
			ImageXData newData = new ImageXData();
			Result result = WorkerImports.IX_QueryFile(imagXpress.Worker, filename, pageNumber, ref newData._data, ref options._data, ref newData._handle);
			if (result != Result.ErrorNone)
				ErrorHandler.HandleError(typeof(ImageX), result);
			newData.UpdateFromQuery();
			return newData;
		}

		/// <summary>
		/// Queries the specified page of a specified file with the specified load options.  Does not load page into an 
		/// ImageX; causes performance gain.
		/// </summary>
		/// <param name="imagXpress">The ISProImagXpress workspace.</param>
		/// <param name="filename">The name of a file to query.</param>
		/// <param name="pageNumber">The page in the file to query (starting from 0).</param>
		/// <param name="loadOptions">The LoadOptions to be used</param>
		/// <returns>ImageXData</returns>
		public static ImageXData QueryFile(ImagXpress imagXpress, string filename, int pageNumber, LoadOptions loadOptions)
		{
			ValidateWorkspace(imagXpress);

			ImageXData newData = new ImageXData();

			Result result = WorkerImports.IX_QueryFile(imagXpress.Worker, filename, pageNumber, ref newData._data, ref loadOptions._data, ref newData._handle );
			if (result != Result.ErrorNone)
				ErrorHandler.HandleError(typeof(ImageX), result);
			newData.UpdateFromQuery();
			return newData;
		}//end:QueryFile

		/// <summary>
		/// Queries the specified page of an image file contained in a Stream; causes performance gain.
		/// </summary>
		/// <param name="imagXpress">The ISProImagXpress workspace.</param>
		/// <param name="stream">A Stream containing the image file.</param>
		/// <param name="pageNumber">The page of that file that should be queried.</param>
		/// <returns>ImageXData</returns>
		public static ImageXData QueryFromStream(ImagXpress imagXpress, Stream stream, int pageNumber)
		{
			LoadOptions options = new LoadOptions();
			return QueryFromStream(imagXpress, stream, pageNumber, options);
		}//end:QueryFromStream

		/// <summary>
		/// Queries the specified page of an image file contained in a Stream, using the specified LoadOptions; causes performance gain.
		/// </summary>
		/// <param name="imagXpress">The ISProImagXpress workspace.</param>
		/// <param name="stream">A Stream containing the image file.</param>
		/// <param name="pageNumber">The page of that file that should be queried.</param>
		/// <param name="loadOptions">The LoadOptions for the image.</param>
		/// <returns>ImageXData</returns>
		public static ImageXData QueryFromStream(ImagXpress imagXpress, Stream stream, int pageNumber, LoadOptions loadOptions)
		{
			byte[] buffer = null;
			ValidateWorkspace(imagXpress);
			ImageXData newData = new ImageXData();

			// The whole stream is read into memory before the query.
			ReadStream(stream, ref buffer);

			Result result = WorkerImports.IX_QueryBufferPtr(imagXpress.Worker, buffer, buffer.Length, pageNumber, ref newData._data, ref loadOptions._data, ref newData._handle );
			if (result != Result.ErrorNone)
				ErrorHandler.HandleError(typeof(ImageX), result);
			newData.UpdateFromQuery();
			return newData;
		}

		/// <summary>
		/// Queries the specified page of an image file contained in a byte array; causes performance gain.
		/// </summary>
		/// <param name="imagXpress">The ISProImagXpress workspace.</param>
		/// <param name="buffer">A byte array containing the bytes from an image file.</param>
		/// <param name="pageNumber">The page of that file that should be queried.</param>
		/// <param name="loadOptions">The LoadOptions used to control the internal workings of the query function.</param>
		/// <returns>ImageXData</returns>
		public static ImageXData QueryBuffer(ImagXpress imagXpress, byte[] buffer, int pageNumber, LoadOptions loadOptions)
		{
			ValidateWorkspace(imagXpress);
			ImageXData newData = new ImageXData();

			Result result = WorkerImports.IX_QueryBufferPtr(imagXpress.Worker, buffer, buffer.Length, pageNumber, ref newData._data, ref loadOptions._data, ref newData._handle );
			if (result != Result.ErrorNone)
				ErrorHandler.HandleError(typeof(ImageX), result);
			newData.UpdateFromQuery();
			return newData;
		}//end:QueryBuffer

		/// <summary>
		/// Queries the specified page of an image file contained in a byte array; causes performance gain.
		/// </summary>
		/// <param name="imagXpress">The ISProImagXpress workspace.</param>
		/// <param name="buffer">A byte array containing the bytes from an image file.</param>
		/// <param name="pageNumber">The page of that file that should be queried.</param>
		/// <returns>ImageXData</returns>
		public static ImageXData QueryBuffer(ImagXpress imagXpress, byte[] buffer, int pageNumber)
		{
			LoadOptions loadOptions = new LoadOptions();
			return QueryBuffer(imagXpress, buffer, pageNumber, loadOptions);
		}

		#region Convert to GDI Objects
		/// <summary>
		/// Retrieves an HDIB handle to the ImageX object's DIB
		/// </summary>
		/// <param name="release">If <c>true</c>, the ImageX object releases its own DIB.</param>
		/// <returns>An HDIB.</returns>
		public IntPtr ToHdib(bool release)
		{
			IntPtr hDib = IntPtr.Zero;
			Result result = WorkerImports.IX_GetDib(_imagePointer, out hDib, release);
			if (result != Result.ErrorNone)
				ErrorHandler.HandleError(this, result);
			GC.KeepAlive(this);
			return hDib;
		}//end:ToHdib

		/// <summary>
		/// Retrieves an HBITMAP handle to the ImageX object's DIB
		/// </summary>
		/// <param name="release">If <c>true</c>, the ImageX object releases its own DIB.</param>
		/// <returns>An HBITMAP.</returns>
		public IntPtr ToHbitmap(bool release)
		{
			IntPtr hBitmap = IntPtr.Zero;
			Result result = WorkerImports.IX_GetHBitmap(_imagePointer, out hBitmap, release);
			if (result != Result.ErrorNone)
				ErrorHandler.HandleError(this, result);
			GC.KeepAlive(this);
			return hBitmap;
		}//end:ToHbitmap

		/// <summary>
		/// Disposes an HBITMAP object to recover its resources.
		/// </summary>
		/// <param name="hbitmap">The HBITMAP object to dispose.</param>
		public static void DisposeHbitmap(IntPtr hbitmap)
		{
			Result result = WorkerImports.IX_DisposeGDIResource(hbitmap);
			if (result != Result.ErrorNone)
				ErrorHandler.HandleError(typeof(ImageX), result);
		}//end:DisposeHbitmap

		/// <summary>
		/// Gets a .NET Bitmap object representing this ImageX.
		/// <remarks>The resulting Bitmap object always has correct resolution information, but may
		/// not always have the same pixel format as this ImageX.</remarks>
		/// </summary>
		/// <param name="release">If <c>true</c>, the ImageX object releases its own DIB.</param>
		/// <returns>A System.Drawing.Bitmap .NET object.</returns>
		public Bitmap ToBitmap(bool release)
		{
			IntPtr hBitmap = ToHbitmap(release);
			Bitmap newBitmap = System.Drawing.Image.FromHbitmap(hBitmap);

			// A resolution of zero in both directions leaves the Bitmap at its default resolution.
			if((this.Resolution.Dimensions.Width == 0) && (this.Resolution.Dimensions.Height == 0))
			{
				ImageX.DisposeHbitmap(hBitmap);
				return newBitmap;
			}
			else
			{
				this.Resolution.Dimensions = (this.Resolution.Dimensions.Width != 0) ? new SizeF(this.Resolution.Dimensions.Width, this.Resolution.Dimensions.Width) : new SizeF(this.Resolution.Dimensions.Height, this.Resolution.Dimensions.Height);

				Resolution res = new Resolution(this.Resolution.Dimensions, this.Resolution.Units);
				res.Units = GraphicsUnit.Inch;
	
				// The Bitmap always receives its resolution in dots per inch, whatever units the
				// image uses.
				newBitmap.SetResolution(res.Dimensions.Width, res.Dimensions.Height);
			}

			ImageX.DisposeHbitmap(hBitmap);
			GC.KeepAlive(this);
			return newBitmap;
		}//end:ToBitmap

		/// <summary>
		/// Gets a .NET Graphics object from the image.
		/// </summary>
		/// <returns>A System.Drawing.Graphics object.</returns>
		public Graphics GetGraphics()
		{
			// Only one drawing surface may be open per image. ReleaseGraphics must be called
			// before GetGraphics can be called again.
			if (_currentGraphics != null)
				throw new ImageXException("Only one Graphics object at a time.");

			// Save current resolution settings
			_currentGraphicsResolution =  new Resolution(this.Resolution.Dimensions, this.Resolution.Units);
		
			// Request a Bitmap of the current image
			Bitmap bmp = ToBitmap(false);

			bool needsRgbCopy = false;
			switch(bmp.PixelFormat)
			{
				case PixelFormat.Format16bppRgb555:
				case PixelFormat.Format1bppIndexed:
				case PixelFormat.Format4bppIndexed:
				case PixelFormat.Format8bppIndexed:					
				case PixelFormat.Format16bppGrayScale:
					needsRgbCopy = true;
					break;
		
			}

			// Graphics.FromImage does not accept indexed pixel formats. Bitmaps in the formats
			// listed above are therefore redrawn into a 24 bpp copy at the image's resolution, and
			// the drawing surface is taken from that copy.
			if(needsRgbCopy)
			{
				// Create a new Bitmap with the desired pixel format
				_currentGraphicsBitmap = new Bitmap(bmp.Width, bmp.Height, PixelFormat.Format24bppRgb);

				// Set the resolution of the new bitmap to match the current image
				Resolution res = new Resolution(this.Resolution.Dimensions, this.Resolution.Units);
				res.Units = GraphicsUnit.Inch;
	
				_currentGraphicsBitmap.SetResolution(res.Dimensions.Width, 
					res.Dimensions.Height);
			}
			else
			{
				_currentGraphicsBitmap = bmp;
			}

			// Fetch a Graphics object for the new bitmap
			_currentGraphics = Graphics.FromImage(_currentGraphicsBitmap);


			if(needsRgbCopy)
			{
				// Copy the source bitmap into the working Bitmap
				_currentGraphics.DrawImage(bmp, new Point(0, 0));
				bmp.Dispose();
			}

			GC.KeepAlive(this);
			return _currentGraphics;
		}//end:GetGraphics

		/// <summary>
		/// Releases the Graphics handle and updates the image.
		/// </summary>
		public void ReleaseGraphics()
		{
			ReleaseGraphics(true);
			GC.KeepAlive(this);
		}//end:ReleaseGraphics

		/// <summary>
		/// Releases the Graphics handle; if <c>update</c> is <c>true</c> updates the image.
		/// </summary>
		/// <param name="update">If <c>true</c>, the image is updated.</param>
		public void ReleaseGraphics(bool update)
		{
			if (_currentGraphics == null || _currentGraphicsBitmap == null)
				throw new ImageXException("No current Graphics object.");

			// With update set, the drawn bitmap replaces the image through an HBITMAP, which is
			// freed once the worker has taken or rejected it. The working bitmap and Graphics are
			// disposed in both cases, and also when the worker rejects the bitmap.
			if (update)
			{
				IntPtr hBitmap = _currentGraphicsBitmap.GetHbitmap();
				IntPtr hPalette = IntPtr.Zero;

				Result result = WorkerImports.IX_SetHBitmap(_imagePointer, hBitmap, hPalette);
				if (result != Result.ErrorNone)
				{
					DisposeHbitmap(hBitmap);
					ReleaseGraphics(false);
					ErrorHandler.HandleError(this, result);
				}

				// Restore the Resolution information - this is necessary to be able to
				//  distinguish between a dimension of (12,12) and (12,24)
				this.Resolution.Units = _currentGraphicsResolution.Units;
				this.Resolution.Dimensions = new SizeF(_currentGraphicsResolution.Dimensions);
				_currentGraphicsResolution = null;

				DisposeHbitmap(hBitmap);
			}

			_currentGraphicsBitmap.Dispose();
			_currentGraphicsBitmap = null;
			_currentGraphics.Dispose();
			_currentGraphics = null;
			GC.KeepAlive(this);
		}//end:ReleaseGraphics
		#endregion //convert to GDI

		/// <summary>
		/// Provides a long-hand mechanism to save an image to a file. See the ImageX(FileType,Filename) mehtod 
		/// for a shorthand mechanism. This method was added to accomodate those who are using version 3.x source code
		/// who want a compile compilable version.  However, we recommend that you convert to the SaveOptions model instead
		/// as this ImageX(FileType,Filename) model is deprecated.
		/// </summary>
		/// <param name="filename">Name of the file to save image into. Extension determines
		/// file format to use.</param>
		public void Save(string filename)
		{
			SaveOptionsAnnotations saveOptions = new SaveOptionsAnnotations();
			saveOptions.View = CurrentView;
			// Pending metadata edits are pushed to the native image before saving so they are
			// written into the file.
			SetWorkerTags();
			Result result = WorkerImports.IX_SaveFile(_imagePointer, filename, ref saveOptions._data);
			if (result != Result.ErrorNone)
				ErrorHandler.HandleError(this, result);
			GC.KeepAlive(this);
		}//end:Save

		/// <summary>
		/// Save an image to the specified file using the specified fileType and the specified
		/// SaveOptions object.
		/// </summary>
		/// <param name="filename">Name of the file to save image into. Extension determines
		/// file format to use.</param>
		/// <param name="saveOptions">object specifying SaveOption values to use when saving into the
		/// supplied fileType.</param>
		public void Save(string filename, SaveOptions saveOptions)
		{
			SetWorkerTags();
			saveOptions.Update();
			saveOptions.Validate();
			Result result = WorkerImports.IX_SaveFileWithOptions( _imagePointer, filename,
				ref saveOptions.Internet._data,
				ref saveOptions._data,
				ref saveOptions.Annotations._data,
				ref saveOptions.Exif._data,
				ref saveOptions.Gif._data,
				ref saveOptions.Jls._data,
				ref saveOptions.Jp2._data,
				ref saveOptions.Jpeg._data,
				ref saveOptions.Ljp._data,
				ref saveOptions.Pdf._data,
				ref saveOptions.Png._data,
				ref saveOptions.Portable._data,
				ref saveOptions.Tiff._data,
				ref saveOptions.Wsq._data,
				ref saveOptions.Jbig2._data,
				ref saveOptions.Pic._data,
				ref saveOptions.Dcx._data,
				ref saveOptions.Icon._data,
				ref saveOptions.Hdp._data,
				ref saveOptions.Modca._data,
				ref saveOptions.Bmp._data);
			if (result != Result.ErrorNone)
				ErrorHandler.HandleError(this, result);
			GC.KeepAlive(this);
		}//end:Save

		/// <summary>
		/// Saves the image to the Stream, using the specified fileType to control the file format.
		/// </summary>
		/// <param name="stream">A Stream into which the image file will be saved</param>
		/// <param name="format">A member of the ImageXFormat indicating the file format the file should be saved to stream as, uses default options for that file format</param>
		/// <remarks>This method uses the default GDI+ library RGB data compression for all file formats that support it</remarks>
		public void SaveStream(Stream stream, ImageXFormat format)
		{
			SaveOptions saveOptions = new SaveOptions();
			saveOptions.Format = format;
			saveOptions.Update();
			saveOptions.Validate();
			SaveStream(stream, saveOptions);
			GC.KeepAlive(this);
		}

		/// <summary>
		/// Saves the image to the Stream, using the specified fileType and SaveOptions to control the file format.
		/// </summary>
		/// <param name="stream">A Stream into which the image file will be saved</param>
		/// <param name="saveOptions">A SaveOptions object indicating the file format the file should be saved to stream as and options for that file format</param>
		public void SaveStream(Stream stream, SaveOptions saveOptions)
		{
			SetWorkerTags();
			// saveToBuffer together with an empty filename makes the worker save into a memory
			// handle instead of a file. That handle is then copied into the stream.
			saveOptions._data.saveToBuffer = true;
			saveOptions.Update();
			saveOptions.Validate();

			string filename = string.Empty;

			Result result = WorkerImports.IX_SaveFileWithOptions( _imagePointer, filename,
				ref saveOptions.Internet._data,
				ref saveOptions._data,
				ref saveOptions.Annotations._data,
				ref saveOptions.Exif._data,
				ref saveOptions.Gif._data,
				ref saveOptions.Jls._data,
				ref saveOptions.Jp2._data,
				ref saveOptions.Jpeg._data,
				ref saveOptions.Ljp._data,
				ref saveOptions.Pdf._data,
				ref saveOptions.Png._data,
				ref saveOptions.Portable._data,
				ref saveOptions.Tiff._data,
				ref saveOptions.Wsq._data,
				ref saveOptions.Jbig2._data,
				ref saveOptions.Pic._data,
				ref saveOptions.Dcx._data,
				ref saveOptions.Icon._data,
				ref saveOptions.Hdp._data,
				ref saveOptions.Modca._data,
				ref saveOptions.Bmp._data);
			if (result != Result.ErrorNone)
				ErrorHandler.HandleError(this, result);

			if (saveOptions._data.bufferHandle != IntPtr.Zero)
				WriteStream(stream, saveOptions._data.bufferHandle);

			// The handle and flag are reset so the same SaveOptions can later be used to save to a
			// file.
			saveOptions._data.bufferHandle = IntPtr.Zero;
			saveOptions._data.saveToBuffer = false;
			GC.KeepAlive(this);
		}

		/// <summary>
		/// The worker's output buffer is copied to the stream in chunks of at most 64000 bytes. For
		/// example, a 150000-byte buffer is written as 64000, 64000 and 22000 bytes. A size of 0
		/// skips the loop. The handle is unlocked and freed at the end in every case, so callers
		/// must not reuse it afterwards.
		/// </summary>
		private static void WriteStream(Stream stream, IntPtr hGlobal)
		{
			int offset = 0;
			IntPtr bufferPtr = IntPtr.Zero;
			int buffer_size = 0;
			Result result = WorkerImports.IX_LockBuffer(hGlobal, out bufferPtr, out buffer_size);
			if (result == Result.ErrorNone)
			{
				byte[] buffer = new byte[64000];
				int desired_write_length = (64000 < buffer_size) ? 64000 : buffer_size;
				while (desired_write_length != 0)
				{
					Marshal.Copy(bufferPtr, buffer, 0, desired_write_length);
					stream.Write(buffer, 0, desired_write_length);
					offset += desired_write_length;
					bufferPtr = new IntPtr(bufferPtr.ToInt64() + desired_write_length);
					int bytes_remaining = (buffer_size - offset);
					desired_write_length = (bytes_remaining >= 64000) ? 64000 : bytes_remaining;
				}
			}
			WorkerImports.IX_UnlockAndFreeBuffer(hGlobal);
		}//end:WriteStream
		#endregion //save and load images

		#region Image Status
		/// <summary>
		/// Retrieves the current image resolution (horizontal).
		/// </summary>
		/// <returns>Image horizontal dots per inch.</returns>
		public float HorizontalResolution()
		{
			return _imageXData.Resolution.Dimensions.Width;
		}

		/// <summary>
		/// Retrieves the current image vertical resolution.
		/// </summary>
		/// <returns>Image vertical dots per inch.</returns>
		public float VerticalResolution()
		{
			return _imageXData.Resolution.Dimensions.Height;
		}

		/// <summary>
		/// Retrieves the units being used to describe resolution.  This value
		/// can be <c>Inch</c> or <c>Millimeter</c>.
		/// </summary>
		/// <returns>GraphicsUnit</returns>
		public GraphicsUnit ResolutionUnits()
		{
			return _imageXData.Resolution.Units;
		}

		#endregion //status

		#region Cancelling Operations
		/// <summary>
		/// This will cancel a long running operation regardless of which thread it is in.
		/// </summary>
		public void Cancel()
		{
			Result result = WorkerImports.IX_Cancel(_imagePointer);
			if (result != Result.ErrorNone)
				ErrorHandler.HandleError(this, result);
			GC.KeepAlive(this);
		}//end:Cancel
		#endregion //cancelling

		#region Multi-File and Page Operations
		/// <summary>
		/// Property that returns the file name that this image was initialized from.
		/// </summary>
		public string Filename
		{
			get
			{
				return _fileName;
			}
		}//end:Filename

		/// <summary>
		/// This property is only used when loading from a file.  It does not work with
		/// the Load_From_Stream method.
		/// </summary>
		public int Page
		{
			get
			{
				return _page;
			}
			// Setting the page reloads _fileName at the new page, with the load options of the
			// previous load if it had any.
			set
			{
				_page = value;
				if (_loadOptions == null)
					LoadFile(_fileName, value);
				else
					LoadFile(_fileName, value, _loadOptions);
				GC.KeepAlive(this);
			}
		}//end:Page

		/// <summary>
		/// This property indicates how many pages are in the current image.
		/// </summary>
		public int PageCount
		{
			get
			{
				// Returns -1 if the worker leaves the count unset.
				int pages = -1;
				Result result = WorkerImports.IX_GetPages(_imagePointer, out pages);
				if (result != Result.ErrorNone)
					ErrorHandler.HandleError(this, result);
				GC.KeepAlive(this);
				return pages;
			}
		}//end:PageCount

		public Resolution Resolution
		{
			get
			{
				return _imageXData.Resolution;
			}
		}//end:Resolution

		/// <summary>
		/// The ImageXData object for this ImageX. Valid after a call to load an image.
		/// </summary>
		public ImageXData ImageXData
		{
			get
			{
				return _imageXData;
			}
		}//end:ImagexData

		/// <summary>
		/// The width (in pixels) of the current image.
		/// </summary>
		public int Width
		{
			get
			{
				if (_imageXData == null)
					return 0;
				return _imageXData.Width;
			}
		}//end:Width

		/// <summary>
		/// The height (in pixels) of the current image.
		/// </summary>
		public int Height
		{
			get
			{
				if (_imageXData == null)
					return 0;
				return _imageXData.Height;
			}
		}//end:Height

		/// <summary>
		/// The format of the current image, as determined by the query.
		/// </summary>
		public ImageXFormat Format
		{
			get
			{
				if (_imageXData == null)
					return ImageXFormat.Default;
				return _imageXData.Format;
			}
		}//end:Format

		/// <summary>
		/// The compression of the current image.
		/// </summary>
		public Compression Compression
		{
			get
			{
				if (_imageXData == null)
					return Compression.Unknown;
				return _imageXData.Compression;
			}
		}//end:Compression

		/// <summary>
		/// The color space of the current image.
		/// </summary>
		public ColorSpace ColorSpace
		{
			get
			{
				if (_imageXData == null)
					return ColorSpace.Rgb;
				return _imageXData.ColorSpace;
			}
		}//end:ColorSpace

		/// <summary>
		/// The bit depth of the current image.
		/// </summary>
		/// <remarks>It may take a multiple file to affect the other half of
		/// this image's bit depth.  In this case, this property indicates the sum
		/// of those two halfs.  For a 48 bit image, this property would return
		/// 24 after the first image is loaded and 48 after the second image was loaded.
		/// </remarks>
		public int BitsPerPixel
		{
			get
			{
				if (_imageXData == null)
					return 0;
				return _imageXData.BitsPerPixel;
			}
		}//end:BitsPerPixel

		/// <summary>
		/// Gets the <c>LoadOptions</c> object associated with this image.
		/// </summary>
		public LoadOptions LoadOptions
		{
			get
			{
				return _loadOptions;
			}			
		}//end:LoadOptions
		#endregion //multi-file and page operations		
		#region Imaging Properties
		/// <summary>
		/// Sets or Gets whether Auto Invalidate is enabled.
		/// </summary>
		public bool AutoInvalidate
		{
			get
			{
				// The native value is read back on every access and refreshes the cached field.
				bool value;
				Result result = WorkerImports.IX_GetImageAutoInvalidate(_imagePointer, out value);
				if (result != Result.ErrorNone)
					ErrorHandler.HandleError(this, result);
				_autoInvalidate = value;
				GC.KeepAlive(this);
				return _autoInvalidate;
			}
			set
			{
				Result result = WorkerImports.IX_SetImageAutoInvalidate(_imagePointer, value);
				if (result != Result.ErrorNone)
					ErrorHandler.HandleError(this, result);
				_autoInvalidate = value;
				GC.KeepAlive(this);
			}
		}//end:AutoInvalidate

		/// <summary>
		/// Sets or gets whether undo is enabled.  Undo is enabled for each image every time it is loaded.
		/// </summary>
		public bool UndoEnabled
		{
			get
			{
				bool value;
				Result result = WorkerImports.IX_GetUndoEnabled(_imagePointer, out value);
				if (result != Result.ErrorNone)
					ErrorHandler.HandleError(this, result);
				_undoEnabled = value;
				GC.KeepAlive(this);
				return _undoEnabled;
			}
			set
			{
				Result result = WorkerImports.IX_SetUndoEnabled(_imagePointer, value);
				if (result != Result.ErrorNone)
					ErrorHandler.HandleError(this, result);
				_undoEnabled = value;
				GC.KeepAlive(this);
			}
		}//end:UndoEnabled
		#endregion //imaging properties

		#region Underlying Opperations
		/// <summary>
		/// Goes back one step in the undo process if one <c>undoEnabled</c> is <c>true</c> during the image operation.  
		/// <c>undoEnabled</c> is enabled by default.
		/// </summary>
		public void Undo()
		{
			Result result = WorkerImports.IX_Undo(_imagePointer);
			if (result != Result.ErrorNone)
				ErrorHandler.HandleError(this, result);
			GC.KeepAlive(this);
		}//end:Undo
		#endregion //member functions

		#region File Functions
		/// <summary>
		/// Determine how many pages are in the specified file.
		/// </summary>
		/// <param name="imagXpress">The ISProImagXpress workspace.</param>
		/// <param name="fileName">the full filename of the image file to count pages for</param>
		/// <returns>an integer indicating the number of pages</returns>
		public static int NumPages(ImagXpress imagXpress, string fileName)
		{
			int numPages = -1;
			Result result = WorkerImports.IX_NumPages(imagXpress.Worker, fileName, out numPages);
			if (result != Result.ErrorNone)
				ErrorHandler.HandleError(typeof(ImageX), result);
			return numPages;
		}//end:NumPages

		/// <summary>
		/// Delete the specified page from the specified file.
		/// </summary>
		/// <param name="imagXpress">The ISProImagXpress workspace.</param>
		/// <param name="filename">the full filename of the image file to delete the page from</param>
		/// <param name="pageNumber">the page (0-based) to delete from the file</param>
		public static void DeletePage(ImagXpress imagXpress, string filename, int pageNumber)
		{
			ImageX ImageXObject = null;
			try
			{
				// A temporary image supplies the native buffer for the file operation and is
				// always disposed in the finally block.
				ImageXObject = new ImageX(imagXpress);
				Result result = WorkerImports.IX_DeletePage(ImageXObject._imagePointer, filename, pageNumber);
				if (result != Result.ErrorNone)
					ErrorHandler.HandleError(typeof(ImageX), result);
			}
			catch(Exception)
			{
				throw;
			}
			finally
			{
				if(ImageXObject != null)
					ImageXObject.Dispose();
				GC.KeepAlive(ImageXObject);
			}
		}//end:DeletePage

		/// <summary>
		/// Compact the specified Pic file.
		/// </summary>
		/// <param name="imagXpress">The ISProImagXpress workspace.</param>
		/// <param name="srcFileName">the full filename of the Pic file to compact (delete free space in)</param>
		/// <param name="dstFileName">the full filename of the file to compact into</param>
		/// <remarks>srcFileName and dstFileName may point to the same file</remarks>
		public static void CompactFile(ImagXpress imagXpress, string srcFileName, string dstFileName)
		{
			ImageX ImageXObject = null;
			try
			{
				ImageXObject = new ImageX(imagXpress);
				Result result = WorkerImports.IX_CompactFile(ImageXObject._imagePointer, srcFileName, dstFileName);
				if (result != Result.ErrorNone)
					ErrorHandler.HandleError(typeof(ImageX), result);
			}
			catch(Exception)
			{
				throw;
			}
			finally
			{
				if(ImageXObject != null)
					ImageXObject.Dispose();
				GC.KeepAlive(ImageXObject);
			}
		}//end:CompactFile

		/// <summary>
		/// Insert a page from the specified source file into the destination file.
		/// </summary>
		/// <param name="imagXpress">The ISProImagXpress workspace.</param>
		/// <param name="srcFileName">The full filename of the file to insert a page from</param>
		/// <param name="dstFileName">the full filename of the file to insert the page into</param>
		/// <param name="pageNumber">the page (0-based) to insert into the destination image before
		/// the page specified</param>
		public static void InsertPage(ImagXpress imagXpress, string srcFileName, string dstFileName, int pageNumber)
		{
			ImageX ImageXObject = null;
			try
			{
				ImageXObject = new ImageX(imagXpress);
				Result result = WorkerImports.IX_InsertPage(ImageXObject._imagePointer, srcFileName, dstFileName, pageNumber);
				if (result != Result.ErrorNone)
					ErrorHandler.HandleError(typeof(ImageX), result);
			}
			catch(Exception)
			{
				throw;
			}
			finally
			{
				if(ImageXObject != null)
					ImageXObject.Dispose();
				GC.KeepAlive(ImageXObject);
			}
		}//end:InsertPage
		#endregion //file functions

		#region Metadata
		/// <summary>
		/// Reads TIFF tags from the image and returns an object containing them.
		/// </summary>
		/// <param name="imagXpress">The ISProImagXpress workspace.</param>
		/// <param name="filename"></param>
		/// <param name="pageNumber"></param>
		/// <returns></returns>
		[Obsolete("Please use ReadAllMetaData() instead")]
		public static ImageXTagCollection GetTags(ImagXpress imagXpress, string filename, int pageNumber)
		{
			// The tags are read into a temporary image and handed back. Setting Tags to null
			// afterwards detaches them from that image without marking anything for saving, so
			// disposing the image leaves them intact.
			ImageX newImage;
			ImageXTagCollection tags;
			try
			{
				newImage = new ImageX(imagXpress);
				Result result = WorkerImports.IX_MetaGetPicList(newImage._imagePointer, filename, pageNumber);
				if (result != Result.ErrorNone)
					ErrorHandler.HandleError(typeof(ImageX), result);
			}
			catch (Exception)
			{
				throw;
			}
			
			tags = newImage.Tags;
			newImage.Tags = null;
			newImage.Dispose();
			
			return tags;			
		}

		/// <summary>
		/// Writes TIFF tags to the image.
		/// </summary>
		/// <param name="imagXpress">The ISProImagXpress workspace.</param>
		/// <param name="tagCollection">The the object containing the tags to write.</param>
		/// <param name="filename"></param>
		/// <param name="pageNumber"></param>
		[Obsolete("Please use SaveAllMetaData() instead")]
		public static void SetTags(ImagXpress imagXpress, ImageXTagCollection tagCollection, string filename, int pageNumber)
		{
			try
			{
				// The collection is marked dirty by the setter, so SetWorkerTags writes it to the
				// temporary image before it is stored in the file.
				ImageX newImage = new ImageX(imagXpress);
				newImage.Tags = tagCollection;
				newImage.SetWorkerTags();
				Result result = WorkerImports.IX_MetaSetPicList(newImage._imagePointer, filename, pageNumber);
				newImage.Dispose();
				if (result != Result.ErrorNone)
					ErrorHandler.HandleError(typeof(ImageX), result);
			}
			catch (Exception)
			{
				throw;
			}
		}//end:SetTags

		/// <summary>
		/// Collection of TIFF metatags associated with this image.
		/// </summary>
		public ImageXTagCollection Tags
		{
			// Every access checks the edition through the worker first. The collection is read
			// from the native image only once and then cached until it is saved or cleared.
			get
			{
				Result result = WorkerImports.IX_CheckProfessionalEdition(Workspace.Worker);
				if (result != Result.ErrorNone)
					ErrorHandler.HandleError(this, result);

				if (_tags == null)
				{
					FetchTagsFromCurrentImage(this);
					_dirtyTags = false;
				}
				GC.KeepAlive(this);
				return _tags;
			}
			set
			{
				Result result = WorkerImports.IX_CheckProfessionalEdition(Workspace.Worker);
				if (result != Result.ErrorNone)
					ErrorHandler.HandleError(this, result);

				// Assigning a collection marks it for saving. Assigning null clears the flag, so
				// the next save leaves the native TIFF tags unchanged.
				_tags = value;
				_dirtyTags = (_tags != null);
				GC.KeepAlive(this);
			}//end:set
		}//end:Tags

		/// <summary>
		/// Reads tags at levels 0 through 4 into a new collection. If no tag is found at level 0,
		/// the collection is set to null, and made anew once a tag is found at a higher level.
		/// </summary>
		internal void FetchTagsFromCurrentImage(ImageX image)
		{
			bool initialTag = true;
			object data = new UnknownWrapper(new object());
			_tags = new ImageXTagCollection(); /* start with an empty collection */

			/* iterate through all tags at level 0-4 */
			for (byte i=0; i<5; ++i)
			{
				Result result = WorkerImports.IX_FirstTag(image._imagePointer, i);
				if (result != Result.ErrorNone && initialTag)
				{
					_tags = null;
					data = null;
				}
				initialTag = false;
				while (result == Result.ErrorNone)
				{
					int tagNumber = WorkerImports.IX_GetTagNumber(image._imagePointer);
					TagTypes type = (TagTypes) WorkerImports.IX_GetTagType(image._imagePointer);
					WorkerImports.IX_GetTagDataPtr(image._imagePointer, out data);
					if (_tags == null)
						_tags = new ImageXTagCollection();
					_tags.NewAdd(new ImageXTag(tagNumber, i, data, type));
					result = WorkerImports.IX_NextTag(image._imagePointer);
				}
			}
			GC.KeepAlive(this);
		}//end:FetchTagsFromImage

		/// <summary>
		/// Indication whether tags are dirtiedb (i.e. need to be saved or whether the native library values should be refreshed)
		/// </summary>
		internal bool IsTagsDirty
		{
			get
			{
				bool tagsAreDirty = _dirtyTags;
				if (tagsAreDirty == false)
				{
					if (_tags != null)
						tagsAreDirty = _tags.IsDirty;
				}
				return tagsAreDirty;
			}
		}
		
		/// <summary>
		/// Copy tags, IPTC data, CALS tags, and MODCA tags from the shell to the native libary.
		/// </summary>
		internal void SetWorkerTags()
		{
			// Dirtiness is read before any native deletion, because it also depends on edits made
			// inside the tag collection.
			bool tagsAreDirty = IsTagsDirty;
			if (_dirtyIptcDataSet)
				WorkerImports.IX_IPTCDeleteAllDataSet(_imagePointer);

			if (_dirtyCalsTag)
				WorkerImports.IX_CALSDeleteAllTag(_imagePointer);

			if (tagsAreDirty)
				WorkerImports.IX_DeleteAllTags(_imagePointer);

			if (_dirtyModcaTag)
				WorkerImports.IX_MODCADeleteAllTag(_imagePointer);

			if (_iptcCol != null && _dirtyIptcDataSet)
			{
				foreach (ImageXIptcData iptc in _iptcCol)
				{
					WorkerImports.IX_IPTCAddDataSet(_imagePointer, iptc.Record, iptc.DataSet, (int) iptc.DataSetType, (int) iptc.DataSetLength, iptc.DataField);
				}
				_iptcCol.Clear();
				_dirtyIptcDataSet = false;
				_iptcCol = null;
			}

			if (_calsCol != null && _dirtyCalsTag)
			{
				foreach (ImageCalsTag cals in _calsCol)
				{
					WorkerImports.IX_CALSAddTag(_imagePointer, cals.CalsId, cals.CalsData);
				}

				_calsCol.Clear();
				_calsCol = null;
				_dirtyCalsTag = false;
			}

			if (_modcaCol != null && _dirtyModcaTag)
			{
				foreach (ImageModcaTag modca in _modcaCol)
				{
					WorkerImports.IX_MODCAAddTag(_imagePointer, modca.ModcaId, modca.ModcaDataLength, modca.ModcaDataField);
				}

				_modcaCol.Clear();
				_modcaCol = null;
				_dirtyModcaTag = false;
			}
			
			if (_tags == null)
				return;

			if (!tagsAreDirty)
				return;
			
			foreach (ImageXTag tag in _tags)
			{
				object tagObject = null;
				int tagElementCount = tag.TagElementsCount;
				switch (tag.TagType)
				{
					case TagTypes.Byte:
						tagObject = tag.GetTagBytes();
						break;
					case TagTypes.Ascii:
						tagObject = tag.GetTagBytes();
						break;
					case TagTypes.Short:
						tagObject = tag.GetUInt16Tag();
						break;
					case TagTypes.Long:
						tagObject = tag.GetUint32Tag();
						break;
					case TagTypes.Rational:
						tagObject = tag.GetUint32Tag();
						break;
					case TagTypes.Sbyte:
						tagObject = tag.GetSBytesTag();
						break;
					case TagTypes.Undefine:
						tagObject = tag.GetTagBytes();
						break;
					case TagTypes.Sshort:
						tagObject = tag.GetTagInt16();
						break;
					case TagTypes.Slong:
						tagObject = tag.GetTagInt32();
						break;
					case TagTypes.Srational:
						tagObject = tag.GetTagInt32();
						break;
					case TagTypes.Float:
						tagObject = tag.GetTagFloat();
						break;
					case TagTypes.Double:
						tagObject = tag.GetTagDouble();
						break;
				}
				// The element count comes from the tag itself. The object passed is the typed
				// array chosen above, or null for a type not listed.
				WorkerImports.IX_AddTag(_imagePointer, tag.TagNumber, tag.TagLevel, (short) tag.TagType, tagElementCount, tagObject);
			}

			_tags.Clear(false);
			_dirtyTags = false;
			_tags = null;
			GC.KeepAlive(this);
		}//end:SetWorkerTags


		/// <summary>
		/// Retrieves the number of JPEG comment segments in the file.
		/// </summary>
		/// <returns>The number of JPEG comment segments in the file.</returns>
		public int JpegCommentCount
		{
			get
			{
				int count;
				Result result = WorkerImports.IX_GetJpgCmtCount(_imagePointer, out count);
				if (result != Result.ErrorNone)
				{
					//no HandleError(result), as it may be error -235 if it is not a JPEG.
					return 0;
				}

				return count;
			}
		}

		/// <summary>
		/// Returns the Jpeg Comment string
		/// </summary>
		/// <param name="Index"></param>
		/// <returns></returns>
		public string ReturnJpegComment(int Index)
		{
			try
			{
				IntPtr JpegCommentPointer = IntPtr.Zero;
				Result result = WorkerImports.IX_GetJpegCmt(_imagePointer, Index, out JpegCommentPointer);
				if (result != Result.ErrorNone)
					ErrorHandler.HandleError(this, result);
				// The worker returns the comment as a BSTR pointer.
				string JpegComment = Marshal.PtrToStringBSTR(JpegCommentPointer);
				GC.KeepAlive(this);
				return JpegComment;
			}
			catch
			{
				throw;
			}
		}//end:ReturnJpegComment

		/// <summary>
		/// Deletes the Jpeg comment with the specified Index
		/// </summary>
		/// <param name="Index"></param>
		public void DeleteJpegComment(int Index)
		{
			try
			{
				Result result = WorkerImports.IX_JpegCmtDelete(_imagePointer, Index);
				if (result != Result.ErrorNone)
					ErrorHandler.HandleError(this, result);
			}
			catch
			{
				throw;
			}
			GC.KeepAlive(this);
		}//end:DeleteJpegComment

		/// <summary>
		/// Adds a Jpeg comment at the Index position
		/// </summary>
		/// <param name="Index"></param>
		/// <param name="comment"></param>
		public void AddJpegComment(int Index, String comment)
		{
			try
			{
				Result result = WorkerImports.IX_JpegCmtAdd(_imagePointer, Index, comment);
				if (result != Result.ErrorNone)
					ErrorHandler.HandleError(this, result);
			}
			catch
			{
				throw;
			}
			GC.KeepAlive(this);
		}//end:AddJpegComment

		/// <summary>
		/// Get the IPTC data contained in the image.
		/// </summary>
		public ImageXIptcCollection IptcDataSet
		{
			// The collection stays null when the image has no IPTC data sets.
			get
			{
				Result result = WorkerImports.IX_CheckProfessionalEdition(Workspace.Worker);
				if (result != Result.ErrorNone)
					ErrorHandler.HandleError(this, result);

				if (_iptcCol == null)
				{
					_dirtyIptcDataSet = false;
					byte iptcRecord = 0;
					byte iptcDataSet = 0;
					int iptcDataSetLength = 0;
					int iptcDataSetType = 0;
					object iptcDataSetField = new UnknownWrapper(new object()); 

					result = WorkerImports.IX_IPTCFirstDataSet(_imagePointer);
					if (result == Result.ErrorNone)
						_iptcCol = new ImageXIptcCollection();

					while (result == Result.ErrorNone) 
					{ 
						result = WorkerImports.IX_IPTCGetDataSet(_imagePointer, out iptcRecord, out iptcDataSet, out iptcDataSetLength, out iptcDataSetType, out iptcDataSetField); 
						if (result == Result.ErrorNone) 
						{ 
							_iptcCol.Add(new ImageXIptcData(iptcRecord, iptcDataSet, iptcDataSetLength, iptcDataSetType, iptcDataSetField)); 
							result = WorkerImports.IX_IPTCNextDataSet(_imagePointer); 
						} 
					} 
				}
				GC.KeepAlive(this);
				return _iptcCol;
			}
			set
			{
				Result result = WorkerImports.IX_CheckProfessionalEdition(Workspace.Worker);
				if (result != Result.ErrorNone)
					ErrorHandler.HandleError(this, result);

				// A replaced collection is cleared, which also empties it for any other code that
				// still holds a reference to it.
				if ((_iptcCol != null) && (_iptcCol != value))
				{
					_iptcCol.Clear();
				}
				_iptcCol = value;
				_dirtyIptcDataSet = (_iptcCol != null);
				GC.KeepAlive(this);
			}//end:set
		}//end:IptcDataSet

		/// <summary>
		/// Get the MODCA data contained in the image.
		/// </summary>
		public ImageModcaCollection ModcaTags
		{
			// Returns null when the image has no MODCA tags, and follows the same caching and
			// saving rules as IptcDataSet.
			get
			{
				Result result = WorkerImports.IX_CheckProfessionalEdition(Workspace.Worker);
				if (result != Result.ErrorNone)
					ErrorHandler.HandleError(this, result);

				if (_modcaCol == null)
				{
					_dirtyModcaTag = false;
					int modcaId = 0;
					int modcaDataLength = 0;
					object modcaDataField = new UnknownWrapper(new object()); 

					result = WorkerImports.IX_MODCAFirstTag(_imagePointer);
					if (result == Result.ErrorNone)
						_modcaCol = new ImageModcaCollection();

					while (result == Result.ErrorNone) 
					{ 
						result = WorkerImports.IX_MODCAGetCurrentTag(_imagePointer, out modcaId, out modcaDataLength, out modcaDataField); 
						if (result == Result.ErrorNone) 
						{ 
							_modcaCol.Add(new ImageModcaTag(modcaId, modcaDataLength, modcaDataField)); 
							result = WorkerImports.IX_MODCANextTag(_imagePointer); 
						} 
					} 
				}
				GC.KeepAlive(this);
				return _modcaCol;
			}
			set
			{
				Result result = WorkerImports.IX_CheckProfessionalEdition(Workspace.Worker);
				if (result != Result.ErrorNone)
					ErrorHandler.HandleError(this, result);

				if ((_modcaCol != null) && (_modcaCol != value))
				{
					_modcaCol.Clear();
				}
				_modcaCol = value;
				_dirtyModcaTag = (_modcaCol != null);
				GC.KeepAlive(this);
			}//end:set
		}//end:ModcaTags

		/// <summary>
		/// Reads all tags from the image and returns an object containing them.  This includes TIFF tags,
		/// IPTC data sets, CALS tags, and MODCA tags.
		/// </summary>
		/// <param name="imagXpress">The ISProImagXpress workspace.</param>
		/// <param name="filename">the file from which the tags are being read</param>
		/// <param name="pageNumber">the page (0-based) from which the tags are being read</param>
		/// <returns>the object in which all the tags from the image are placed</returns>
		public static ImageX ReadAllMetaData(ImagXpress imagXpress, string filename, int pageNumber)
		{
			ImageX newImage;
			try
			{
				newImage = new ImageX(imagXpress);
				Result result = WorkerImports.IX_MetaGetPicList(newImage._imagePointer, filename, pageNumber);
				if (result != Result.ErrorNone)
					ErrorHandler.HandleError(typeof(ImageX), result);
			}
			catch (Exception)
			{
				throw;
			}
			
			return newImage;
		}//end:ReadAllMetaData
		
		/// <summary>
		/// Writes all tags from an object to the image.  This includes TIFF tags, IPTC data sets, CALS tags,
		/// and MODCA tags.
		/// </summary>
		/// <param name="imagXpress">The ISProImagXpress workspace.</param>
		/// <param name="dataCollection">The the object containing the tags to write.</param>
		/// <param name="filename">the file to which the tags are being written</param>
		/// <param name="pageNumber">the page (0-based) to which the tags are being written</param>
		public static void SaveAllMetaData(ImagXpress imagXpress, ImageX dataCollection, string filename, int pageNumber)
		{
			// Pending metadata edits on dataCollection are pushed to its native buffer first, so
			// they are what gets written to the file.
			try
			{
				dataCollection.SetWorkerTags();
				Result result = WorkerImports.IX_MetaSetPicList(dataCollection._imagePointer, filename, pageNumber);
				if (result != Result.ErrorNone)
					ErrorHandler.HandleError(typeof(ImageX), result);
			}
			catch (Exception)
			{
				throw;
			}
		}//end:SaveAllMetaData
		#endregion //metadata

		#region CALs

		/// <summary>
		/// Retrieve the CALS tag collection.
		/// </summary>
		public ImageCalsCollection CalTags
		{
			// Returns null when the image has no CALS tags. Unlike the IPTC and MODCA properties,
			// this one does not check the edition.
			get
			{
				if (_calsCol == null)
				{
					_dirtyCalsTag = false;

					Result result = WorkerImports.IX_CALSFirstTag(_imagePointer);
					if (result == Result.ErrorNone)
						_calsCol = new ImageCalsCollection();

					string calsId, calsData;
					while (result == Result.ErrorNone) 
					{ 
						result = WorkerImports.IX_CALSGetCurrentTag(_imagePointer, out calsId, out calsData); 
						if (result == Result.ErrorNone) 
						{ 
							_calsCol.Add(new ImageCalsTag(calsId, calsData)); 
							result = WorkerImports.IX_CALSNextTag(_imagePointer); 
						} 
					} 
				}
				GC.KeepAlive(this);
				return _calsCol;
			}
			set
			{
				if ((_calsCol != null) && (_calsCol != value))
				{
					_calsCol.Clear();
				}
				_calsCol = value;
				_dirtyCalsTag = (_calsCol != null);
				GC.KeepAlive(this);
			}//end:set
		}//end:CalTags

		/// <summary>
		/// Opens a CAD file for later rasterization and sets _isCadFastOpen, which ViewCadFile
		/// requires and CadFileClose resets. The CAD data handle held by the options is closed once
		/// the call has returned.
		/// </summary>
		private void OpenCadFile(string filename, LoadOptions loadOptions)
		{
			ClearTags();
			_fileName = filename;
			_loadOptions = loadOptions;
			if(_loadOptions != null)
			{
				_loadOptions.Update();
				Result result = WorkerImports.IX_CadOpenWithOptions(_imagePointer, filename,
					ref loadOptions.Internet._data,
					ref loadOptions._data,
					ref this.LoadOptions.Cad._data);

				if (result != Result.ErrorNone)
					ErrorHandler.HandleError(this, result);
			}
			else
			{
				Result result = WorkerImports.IX_CadOpen(_imagePointer, filename);

				if (result != Result.ErrorNone)
					ErrorHandler.HandleError(this, result);
			}
			_isCadFastOpen = true;
			if(_loadOptions != null)
			{
				_loadOptions.Cad.CloseCadDataHandle();
			}

			GC.KeepAlive(this);
		}//end: OpenCadFile
		private void ViewCadFile(LoadOptions loadOptions)
		{
			Result result = Result.ErrorCadFileOpenNotCalled;
			// Viewing is reported as ErrorCadFileOpenNotCalled unless OpenCadFile has run and
			// CadFileClose has not run since.
			if(!_isCadFastOpen)
			{
				ErrorHandler.HandleError(this, result);
			}

			_loadOptions = loadOptions;
			if(_loadOptions != null)
			{
				_loadOptions.Update();
				result = WorkerImports.IX_CadViewWithOptions(_imagePointer,
					ref loadOptions._data,
					ref this.LoadOptions.Cad._data);

				if (result != Result.ErrorNone)
					ErrorHandler.HandleError(this, result);
			}
			else
			{
				result = WorkerImports.IX_CadView(_imagePointer);

				if (result != Result.ErrorNone)
					ErrorHandler.HandleError(this, result);
			}
			if(_loadOptions != null)
			{
				_loadOptions.Cad.CloseCadDataHandle();
			}

			GC.KeepAlive(this);
		}//end: ViewCadFile

		/// <summary>
		/// Using this model, you are able to set up the load options once in the ImageX object via the SetLoadOptions
		/// Once these load options are saved in the image; you only have to perform three actions as defined below.
		/// </summary>
		/// <param name="imagXpress">The ISProImagXpress workspace.</param>
		/// <param name="filename">The full file name.</param>
		/// <example>
		/// ImageX.CADFileOpen
		/// ImageX.CADFileView
		/// ImageX.CADFileClosed
		/// </example>
		public static ImageX CadFileOpen(ImagXpress imagXpress, string filename)
		{
			ImageX cadImage = new ImageX(imagXpress);
			cadImage.OpenCadFile( filename, null);
			return cadImage;
		}//end:CadFileOpen

		/// <summary>
		/// Using this model, you are able to set up the load options once in the ImageX object via the SetLoadOptions
		/// Once these load options are saved in the image; you only have to perform three actions as defined below.
		/// </summary>
		/// <param name="imagXpress">The ISProImagXpress workspace.</param>
		/// <param name="filename">The full file name.</param>
		/// <param name="loadOptions">The loadoptions that you want</param>
		/// <example>
		/// ImageX.CADFileOpen
		/// ImageX.CADFileView
		/// ImageX.CADFileClosed
		/// </example>
		public static ImageX CadFileOpen(ImagXpress imagXpress, string filename, LoadOptions loadOptions)
		{
			ImageX cadImage = new ImageX(imagXpress);
			cadImage.OpenCadFile( filename, loadOptions);
			return cadImage;
		}//end:CadFileOpen

		/// <summary>
		/// You can perform the bit by bit rasterization once again.
		/// A limitation of .NET UI prevents apps from doing this so it was not included in the Shell
		/// </summary>
		public void CadFileView()
		{
			ViewCadFile( null);
			GC.KeepAlive(this);
		}//end:CadFileView

		/// <summary>
		/// You can perform the bit by bit rasterization once again.
		/// A limitation of .NET UI prevents apps from doing this so it was not included in the Shell
		/// </summary>
		/// <param name="loadOptions"> new load options that you want to use</param>
		public void CadFileView(LoadOptions loadOptions)
		{
			ViewCadFile( loadOptions);
			GC.KeepAlive(this);
		}//end:CadFileView

		/// <summary>
		/// This will CLOSE the handle holding your CAD data. But it will not close the file handle
		/// because the ImageX.Dispose method will do that for you.
		/// </summary>
		public void CadFileClose()
		{
			// Closing is skipped when no CAD file is open, so calling this more than once, or from
			// Dispose, is harmless.
			if(_isCadFastOpen)
			{
				WorkerImports.IX_CadClose(_imagePointer);
			}
			_isCadFastOpen = false;
			GC.KeepAlive(this);
		}//end:CadFileClose

		#endregion //CALs
	}//end:class ImageX
}//end:namespace
