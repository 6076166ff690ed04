using System;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Resources;
using System.Globalization;
using System.Drawing;
using Drarivan.Common.Net;

namespace Drarivan.ImagXpressSdk
{
	/// <summary>
	/// ImagXpress Imaging library component.
	/// </summary>
	[ComVisibleAttribute(true)]
	[ToolboxBitmap(typeof(ImagXpress), "ImagXpress.ico")]
	public class ImagXpress : Component
	{
		#region Delegates
		/// <summary>
		/// Callback Function for a Progress or ExtendedProgress Event
		/// </summary>
		/// <remarks>
		/// <para>
		/// The ImagXpress <see cref="ImagXpress.ProgressEvent"/> generates a
		/// callback with this delegate's argument. Use this callback function
		/// to update a progress bar or percent indicator and allow the user
		/// to cancel the load or save operation. As soon as the ProgressEvent
		/// occurs, the ImageX method is stopped until this method returns.
		/// </para>
		/// </remarks>
		/// <param name="sender">The sender that generated the event.</param>
		/// <param name="e">The event arguments.</param>
		public delegate void ProgressEventHandler(Object sender, ProgressEventArgs e);
		/// <summary>
		/// Callback Function for an Image Status Event
		/// </summary>
		/// <remarks>
		/// <para>
		/// The ImagXpress <see cref="ImagXpress.ImageStatusEvent"/> generates a
		/// callback with this delegate's argument. Use this callback function to update
		/// status such as data rate and percent thru a progressive load.
		/// </para>
		/// </remarks>
		/// <param name="sender">The sender that generated the event.</param>
		/// <param name="e">The event arguments.</param>
		public delegate void ImageStatusEventHandler(Object sender, ImageStatusEventArgs e);
		#endregion

		#region Instance variables
		/// <summary>
		/// One lock is shared by every instance, so one instance loading the worker DLL cannot
		/// overlap another unloading it in Dispose.
		/// </summary>
		private static Object dllProtector = new Object();
		/// <summary>
		/// Handle to the XBridge's worker DLL. Initialized by Init.
		/// </summary>
		private IntPtr _worker = IntPtr.Zero;
		/// <summary>
		/// Used only by the XBridge. Passed to Init so the XBridge
		/// can determine if this class is located on a control or form.
		/// </summary>
		internal WorkerImports.DesignRunProc _designRun;
		/// <summary>
		/// License and Redistribution information for ImagXpress
		/// </summary>
		private Licensing _licensing;
		/// <summary>
		/// True if this object has been disposed of.
		/// </summary>
		private bool _disposed = false;
		/// <summary>
		/// Holds a collection of picobjects
		/// </summary>
		private System.Collections.Generic.List<IDisposable> _picObjectsList = null;
		/// <summary>
		/// Used to callback to managed code when a progress event notification occurs.
		/// </summary>
		private ProgressEventHandler progressEventHandlerDelegate;
		/// <summary>
		/// Used to callback to managed code when an image status event notification occurs.
		/// </summary>
		private ImageStatusEventHandler imageStatusEventHandlerDelegate;
		#endregion // Instance variables

		/// <summary>
		/// For use on visible controls. OnDesignRun returns DesignMode
		/// </summary>
		private const int YES_IT_IS_RUNTIME_PARAM = 17;

		#region Constructors
		/// <summary>
		/// Default constructor
		/// </summary>
		public ImagXpress()
		{
			Initialize(null);
		}

		/// <summary>
		/// ImagXpress constructor.
		/// </summary>
		/// <param name="container">The container this is added to.</param>
		public ImagXpress(IContainer container)
		{
			Initialize(container);
		}

		private void Initialize(IContainer container)
		{
			lock(dllProtector)
			{	// wrapped in a lock because buffer could get unloaded by another thread while inuse
				new WorkerImports();

				WorkerImports.LoadWorkerDllFromResource();

				// Create a reference off this object so GC won't clean it up
				this._designRun = new WorkerImports.DesignRunProc(OnDesignRun);
				// The worker DLL must be loaded before this call. SetDesignRun and IX_WrkrInit2
				// both need the handle it writes to _worker.
				WorkerImports.IX_WrkrInit(out this._worker, "Drarivan.ImagXpress10.Net.dll", IxControlType.DotNet);
				// The delegate is held in _designRun because native code keeps only a function
				// pointer to it. Without the field the GC could collect it while the worker still
				// calls it.
				WorkerImports.SetDesignRun(_worker, this._designRun , YES_IT_IS_RUNTIME_PARAM);
				WorkerImports.IX_WrkrInit2(this._worker, 0);

				// Registering with the container makes the container dispose this component along
				// with itself.
				if (container != null)
					container.Add(this);

				// Licensing is created last, once _worker holds the initialized handle.
				this._licensing = new Licensing(_worker);
			}	// end lock(dllProtector)
		}

		/// <summary>
		/// Called by <see cref ="PicObject"/> when it is first created.
		/// </summary>
		/// <param name="picObject">PicObject to add to collection</param>
		internal void Add(IDisposable picObject)
		{
			// The list is created even when the argument is null, but null items are never stored.
			if (_picObjectsList == null)
				_picObjectsList = new System.Collections.Generic.List<IDisposable>();

			if (picObject == null)
				return;

			// add it to our list
			_picObjectsList.Add(picObject);
		}

		/// <summary>
		/// Called by <see cref ="ImageX"/> when it is destroyed.
		/// </summary>
		/// <param name="picObject">PicObject to remove from collection</param>
		internal void Remove(IDisposable picObject)
		{
			// There is nothing to remove before the first Add.
			if (_picObjectsList == null || picObject == null)
				return;

			// Remove from our list
			_picObjectsList.Remove(picObject);
		}

		/// <summary>
		/// Called when garbage collected.
		/// </summary>
		~ImagXpress()
		{
			// The finalizer passes false, so tracked pic objects are not disposed from here; only
			// the native workspace is released.
			Dispose(false);
		}
		#endregion

		/// <summary>
		/// Dispose of this object and reclaim resources used.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			lock(dllProtector)
			{
				if (this._disposed) return;

				try
				{
					if (disposing && _picObjectsList != null)
					{
						// dispose all picObjects we created.
						while(_picObjectsList.Count > 0)
						{
							// The last entry is taken and removed after Dispose. If the item's own
							// Dispose already took it out through Remove, the second Remove does
							// nothing and the count still drops, so the loop always ends.
							IDisposable pic = _picObjectsList[_picObjectsList.Count - 1];
							pic.Dispose();
							_picObjectsList.Remove(pic);
						}
					}

					ReleaseUnmanagedResources();
				}
				finally
				{
					// This runs even when the release throws, so the component still leaves its
					// container.
					base.Dispose(disposing);
					// This is set in finally, so a failure during native shutdown still marks the
					// object disposed and a later call does not retry it.
					this._disposed = true;
				}
			}
		}

		private void ReleaseUnmanagedResources()
		{
			if (WorkerImports.IsWorkerDllLoaded())
			{
				// The field is nulled first so the native side is handed a null callback and drops
				// its pointer before the delegate can be collected.
				_designRun = null;
				// A worker that never initialized has no workspace to shut down or free.
				if (IsAttached)
				{
					// Get rid of reference to DesignRun
					WorkerImports.SetDesignRun(_worker, _designRun, YES_IT_IS_RUNTIME_PARAM);
					// Shut the workspace down.
					WorkerImports.IX_WrkrDelete();
					WorkerImports.IX_FreeWorkspace(_worker);
				}

				// Don't reclaim the workspace, worker does it.
				_worker = IntPtr.Zero;
			}
			// This runs whether or not the DLL reports loaded and whether or not a workspace was
			// attached.
			WorkerImports.UnloadWorkerDll();
		}

		/// <summary>
		/// Determines if the control is initialized or not
		/// </summary>
		internal bool IsAttached
		{
			get
			{
				return this._worker != IntPtr.Zero;
			}
		}

		/// <summary>
		/// Displays the about dialog box.
		/// </summary>
		public void AboutBox()
		{
			new AboutBox().ShowDialog();
		}

		/// <summary>
		/// Called from the emitted native dll. Returns false so the native dll
		/// will not attempt to display a message box stating it cant find a form to
		/// connect to. Also returns if in design mode.
		/// </summary>
		/// <returns>Design Mode.</returns>
		internal bool OnDesignRun(int dwID)
		{
			// dwID is not used; only the design-mode flag is returned.
			return DesignMode;
		}
		#region Properties

		/// <summary>
		/// Software Licensing and Redistribution infomation.
		/// </summary>
		[Browsable(false)]
		public Licensing Licensing { get { return this._licensing; } }

		/// <summary>
		/// The ID of this object
		/// </summary>
		internal IntPtr Worker
		{
			get
			{
				// _worker is zero until Initialize has set it and after a disposal that released
				// the workspace, so any use at those times throws here.
				if (this._worker == IntPtr.Zero)
				{
					throw new ImagXpressException("An instance of the ImagXpress class must be initialized before you perform this operation.");
				}
				return this._worker;
			}
		}

		/// <summary>
		/// Turns debugging on and off. Setting Debug to true
		/// causes ImagXpressException to show a dialog box to the user
		/// with specific error messages and source file and line number
		/// where the error occured.
		/// Default value is false.
		/// </summary>
		[BrowsableAttribute(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public bool Debug
		{
			get
			{
				bool retVal = false;
				// When not attached, the getter returns false and the setter is ignored without
				// error.
				if (this.IsAttached)
				{
					Result result;
					if ((result = WorkerImports.IX_GetDebug( _worker, out retVal)) != Result.Success) ErrorHandler.HandleError(this, result);
				}
				// This keeps the object alive until the native call returns, so the finalizer
				// cannot free the workspace in the middle of the call.
				GC.KeepAlive( this );
				return retVal;
			}
			set
			{
				if (this.IsAttached)
				{
					Result result;
					if ((result = WorkerImports.IX_SetDebug(_worker, value)) != Result.Success) ErrorHandler.HandleError(this, result);
				}
				GC.KeepAlive( this );
			}
		}

		/// <summary>
		/// The path and filename of an optional log file to be used by the system for debugging purposes. For use with the free evaluation software.
		/// </summary>
		[BrowsableAttribute(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public string DebugLogFile
		{
			get
			{
				IntPtr logFilePointer = IntPtr.Zero;
				string retVal = String.Empty;
				if (this.IsAttached)
				{
					Result result;
					if ((result = WorkerImports.IX_GetDebugLogFile(_worker, out logFilePointer)) != Result.Success) ErrorHandler.HandleError(this, result);

					// If the native call leaves the pointer zero, PtrToStringUni yields null
					// rather than String.Empty.
					retVal = Marshal.PtrToStringUni(logFilePointer);
				}
				GC.KeepAlive(this);
				return retVal;
			}
			set
			{
				if (this.IsAttached)
				{
					Result result;
					if ((result = WorkerImports.IX_SetDebugLogFile(_worker, value)) != Result.Success) ErrorHandler.HandleError(this, result);
				}
				GC.KeepAlive( this );
			}
		}

		/// <summary>
		/// Control when dialog boxes are shown to the user on error.
		/// </summary>
		/// <example>
		/// <code>
		/// System.Diagnostics.Trace.WriteLine(
		///    "Debug Level is " + imagXpress10.DebugErrorLevel);
		/// </code>
		/// </example>
		[BrowsableAttribute(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public DebugErrorLevel DebugErrorLevel
		{
			get
			{
				// This value is returned unchanged when not attached.
				DebugErrorLevel retVal = DebugErrorLevel.Production;
				if (this.IsAttached)
				{
					Result result;
					if ((result = WorkerImports.IX_GetErrorLevel(_worker, out retVal)) != Result.Success) ErrorHandler.HandleError(this, result);
				}
				GC.KeepAlive( this );
				return retVal;
			}
			set
			{
				// Only the numeric values 0 to 2 are accepted. The check comes before the attached
				// test, so an out-of-range cast throws even on a detached instance.
				if ((int)value >= 0 && (int)value <= 2)
				{
					if (this.IsAttached)
					{
						Result result;
						if ((result = WorkerImports.IX_SetErrorLevel(_worker, value)) != Result.Success) ErrorHandler.HandleError(this, result);
					}
					GC.KeepAlive( this );
					return;
				}
				throw new System.ComponentModel.InvalidEnumArgumentException("DebugErrorLevel", (int)value, typeof(DebugErrorLevel));
			}
		}

		/// <summary>
		/// Determines how often the progress event is fired.  This
		/// property holds a value representing what percentage of the work should be completed
		/// before the progress event is raised.
		/// </summary>
		[DefaultValue(10)]
		[Description("Gets or sets how often the progress event will fire.")]
		[Browsable(true)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
		public int ProgressPercent
		{
			get
			{
				int pVal = 10;
				WorkerImports.IX_GetProgressPercent(_worker, out pVal);
				return pVal;
			}
			set
			{
				// The valid range is 1 to 100. For example, 0 or 101 is reported through
				// HandleError as ErrorInvalidOption.
				if (value < 1 || value > 100)
				{
					string message = string.Format(CultureInfo.CurrentUICulture, "Invalid percent: {0}, range is 1 to 100", new object[] {value});
					ArgumentOutOfRangeException ex = new ArgumentOutOfRangeException(message);
					ErrorHandler.HandleError(this, Result.ErrorInvalidOption, message, ex);
				}
				WorkerImports.IX_SetProgressPercent(_worker, value);
			}
		}
		#endregion

		#region Events
		/// <summary>
		/// This event is NOT raised if an operation fails, or is canceled.
		/// </summary>
		public event ProgressEventHandler ProgressEvent
		{
			add
			{
				this.progressEventHandlerDelegate += value;
				// Native progress notifications stay enabled only while at least one handler is
				// subscribed; removing the last handler turns them off.
				WorkerImports.IX_SetProgressEnabled(_worker, (progressEventHandlerDelegate != null));
			}
			remove
			{
				this.progressEventHandlerDelegate -= value;
				WorkerImports.IX_SetProgressEnabled(_worker, (progressEventHandlerDelegate != null));
			}
		}

		/// <summary>
		/// Fires when the <see ref="ProgressEventArgs"/> class when the ProgressEvent is raised
		/// during many operations.
		/// </summary>
		/// <param name="image">The ImageX object that the operation had been performed on.</param>
		/// <param name="progressEventInfo">Information about what operation is in progress.</param>
		internal void FireProgressEvent(ImageX image, ProgressEventInfo progressEventInfo)
		{
			// With no subscriber nothing is raised. Handlers run synchronously on the calling
			// thread, so the reporting operation waits for them.
			if (progressEventHandlerDelegate == null)
				return;

			// Call delegate
			progressEventHandlerDelegate(this, new ProgressEventArgs(image, progressEventInfo));
		}

		/// <summary>
		/// This event is NOT raised if an operation fails, or is cancelled.
		/// </summary>
		public event ImageStatusEventHandler ImageStatusEvent
		{
			add
			{
				this.imageStatusEventHandlerDelegate += value;
				// Native image-status notifications follow the same rule as ProgressEvent: they
				// stay enabled only while a handler is attached.
				WorkerImports.IX_SetImageStatusEnabled(_worker, (imageStatusEventHandlerDelegate != null));
			}
			remove
			{
				this.imageStatusEventHandlerDelegate -= value;
				WorkerImports.IX_SetImageStatusEnabled(_worker, (imageStatusEventHandlerDelegate != null));
			}
		}

		/// <summary>
		/// Fires when the <see ref="ImageStatusEventArgs"/> class when the ImageStatusEvent is raised
		/// during many operations.
		/// </summary>
		/// <param name="image">The ImageX object that the operation had been performed on.</param>
		/// <param name="imageStatusEventInfo">Image Status Information</param>
		internal void FireImageStatusEvent(ImageX image, ImageStatusEventInfo imageStatusEventInfo)
		{
			if (imageStatusEventHandlerDelegate == null)
				return;

			// Call delegate
			imageStatusEventHandlerDelegate(this, new ImageStatusEventArgs(image, imageStatusEventInfo));
		}
		#endregion// Events
	}
}
