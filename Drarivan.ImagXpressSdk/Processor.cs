/*
 * Wraps a native image-processing engine as a designer-aware component that applies filters,
 * colour changes, geometry changes, alpha edits and document clean-up to the ImageX held in
 * _image. Construction or a later Workspace assignment goes through Initialize, which finds a
 * workspace, creates a native processor id and registers a callback; properties set before that
 * are cached in fields and replayed by InitialUpdateProperties. Most image methods follow one
 * sequence: SafetyChecks, range checks reported through ErrorHandler, a single WorkerImports call
 * keyed by the image pointer and ProcessorId, then GC.KeepAlive. Region and area flags are
 * mirrored in fields and refreshed from the engine after each change. Dispose releases the
 * callback before the native processor is deleted.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Drawing.Drawing2D;
using System.Globalization;

using System.ComponentModel;
using System.ComponentModel.Design;
using System.Windows.Forms.Design;

namespace Drarivan.ImagXpressSdk
{
   /// <summary>
   /// The toolbox icon is loaded from a resource named ImagXpress.ico found next to this type.
   /// Deriving from Component supplies the Site, container membership and the Dispose(bool) pattern
   /// that Initialize, CheckForWorkspace and Dispose below depend on.
   /// </summary>
   [ToolboxBitmap(typeof(Processor), "ImagXpress.ico")]
    public class Processor : Component
   {
        /// <summary>
        /// Signature of the callback handed to IX_RegisterProcessorEventDelegate. EventData arrives
        /// by reference, so the engine's structure is read in place; OnProcessorWorkerEvent uses
        /// only its Id and progress fields.
        /// </summary>
        internal delegate void ProcessorEventsDelegate(ref EventData eventData);

        /// <summary>
        /// These defaults serve two roles: InitialUpdateProperties compares the cached fields
        /// against them to decide what to replay, and the DefaultValue attributes use them so the
        /// designer serialises only changed values. Changing one changes both which values are
        /// replayed and which are written into designer code.
        /// </summary>
        private const ContrastMethod DefaultContrastMethodValue = ContrastMethod.DefaultContrast;
        /// <summary>
        /// The starting ProgressPercent, inside the 1 to 100 range that the setter enforces, so the
        /// default never needs to be replayed.
        /// </summary>
        private const int DefaultProgressPercentValue = 10;
        /// <summary>
        /// Area and region both start disabled; InitialUpdateProperties replays a flag only when it
        /// has been switched to true.
        /// </summary>
        private const bool DefaultAreaEnabledValue = false;
        private const bool DefaultRgnEnabledValue = false;

        /// <summary>
        /// Assigned once by Initialize and cleared only by ReleaseManagedResources.
        /// HasValidWorkspace tests it, and the Workspace setter ignores assignments while it is
        /// non-null.
        /// </summary>
        private ImagXpress _workspace;
      /// <summary>
      /// Becomes true only after the native processor and its callback exist, after which later
      /// Initialize calls return without doing anything.
      /// </summary>
      private bool _initialized;
      /// <summary>
      /// The image every operation works on; native calls receive its _imagePointer. This component
      /// does not own it: neither Dispose path releases it.
      /// </summary>
      private ImageX _image;
      /// <summary>
      /// Native handle returned by IX_ProcessorInit, with zero meaning detached. IsAttached reads
      /// it, and the property setters use IsAttached to choose between calling the engine and only
      /// caching the value.
      /// </summary>
      private int ProcessorId;
      /// <summary>
      /// Guards Dispose(bool) so that cleanup runs once, whether the first call comes from
      /// Dispose() or from the finalizer.
      /// </summary>
      private bool disposed;
      /// <summary>
      /// Holds the most recent validation message; each failing check overwrites it before passing
      /// it to ErrorHandler, so it keeps only the last one.
      /// </summary>
      private string errmsg = string.Empty;

      //Error saver
      private Result _error;
            
        //Mode enum for BinarizeMode property of Auto/Manual Binarize 
            private BinarizeMode _mode;
            
        //Low Threshold Value for BinarizeLowThreshold property of Auto/Manual Binarize 
        //LowerLimit=0 and UpperLimit=255
            private int _lowThreshold;

        //High Threshold Value for BinarizeHighThreshold property of Auto/Manual Binarize 
        //LowerLimit=1 and UpperLimit=255
            private int _highThreshold = 1;

        //Grid Angle for BinarizeGridAngle property of Auto/Manual Binarize 
        //LowerLimit=0 and UpperLimit=360
            private int _gridAngle;

        //Eccentricity for BinarizeEccentricity property of Auto/Manual Binarize 
        //LowerLimit=-255 and UpperLimit=255
            private int _eccentricity;

        //Local Contrast Enhancement factor for BinarizeLceFactor property of Auto/Manual Binarize 
        //LowerLimit=0 and UpperLimit=255
            private int _lceFactor;

        //Binarize Blur for BinarizeBlur property of Auto/Manual Binarize
            private BinarizeBlur _blur;
        
        //Grid Pitch for BinarizeGridPitch property of Auto/Manual Binarize 
        //Description:  Used to pass the screen pitch value. 
        //LowerLimit=1 and UpperLimit=32
            private int _gridPitch = 1;
            /// <summary>
            /// Compared with _bkgroundColor by InitialUpdateProperties. It is a field, not a const,
            /// because Color is a struct and a struct value cannot be declared const.
            /// </summary>
            private Color DefaultBkgroundColorValue = Color.Black;
        //Background Color
            private Color _bkgroundColor = Color.Black;

        //collection of Red Eyes
            private RedeyeCollection _redeyes;
        
        //contrast method
            private ContrastMethod _contrastMethod;

        //Progress Event Percent
            private int _progressPercent = DefaultProgressPercentValue;

        //processing area
            private Rectangle _area = new Rectangle(0, 0, 0, 0);


        //IP Area Enabled Property
            private bool _bAreaEnabled = DefaultAreaEnabledValue;

        //IP Region Enabled Property

            private bool _bRgnEnabled = DefaultRgnEnabledValue;

        //the processing region
            private GraphicsPath _region;

        //the log palette
            private IntPtr DefaultLogPaletteValue = IntPtr.Zero;
            /// <summary>
            /// Cached palette handle. A non-zero value is replayed by InitialUpdateProperties once
            /// the native processor exists.
            /// </summary>
            private IntPtr _logPalette = IntPtr.Zero;

            /// <summary>
            /// Null until Initialize reaches callback registration; ReleaseUnmanagedResources uses
            /// that null to skip unregistering for a processor that never registered one.
            /// </summary>
            private ProcessorEventsDelegate _eventsDelegate;

            /// <summary>
            /// Static, so every Processor shares this one monitor. A slow native setup in one
            /// instance therefore holds up construction or disposal of every other instance.
            /// </summary>
            static object dllProtector = new object();

      /// <summary>
      /// Adding a handler switches native progress reporting on, so the engine only raises progress
      /// while at least one handler is attached.
      /// </summary>
      public event ProgressEventHandler ProgressEvent
      {
         // The enable flag is sent on every add, not only the first; adding a second handler
         // simply resends true to the engine.
         add
        {
         progressEventHandlerDelegate += value;
         // Computed from the combined delegate rather than assumed true. Adding a null handler to
         // an empty event leaves the delegate null, so false is sent.
         bool enableProgressEvents = progressEventHandlerDelegate != null;
         Result rc;
         // The handler is already combined when this runs, so if the native call fails and
         // HandleError returns, the handler stays subscribed although the engine may not report
         // progress.
         if ((rc = WorkerImports.IX_SetProcessorProgressEnabled(ProcessorId, enableProgressEvents)) != Result.Success)
            ErrorHandler.HandleError(this, rc);
        }
         remove
        {
         // Removing the last handler leaves the delegate null, which turns native progress
         // reporting off again.
         progressEventHandlerDelegate -= value;
         // Removing a handler that was never added leaves the delegate unchanged, and the current
         // state is simply resent to the engine.
         bool enableProgressEvents = progressEventHandlerDelegate != null;
         Result rc;
         if ((rc = WorkerImports.IX_SetProcessorProgressEnabled(ProcessorId, enableProgressEvents)) != Result.Success)
            ErrorHandler.HandleError(this, rc);
        }
      }
        /// <summary>
        /// Handlers receive this processor as sender and a ProgressEventArgs built from the current
        /// Image and the progress value taken from the engine's event data.
        /// </summary>
        public delegate void ProgressEventHandler(object sender, ProgressEventArgs e);
        /// <summary>
        /// Backing field for the custom add and remove accessors; OnProcessorWorkerEvent invokes it
        /// directly when progress arrives.
        /// </summary>
        private ProgressEventHandler progressEventHandlerDelegate;

      //workspace property
      [Description("Gets or sets the ImagXpress workspace component."), 
      DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden),
      Browsable(false),
      DefaultValue(null)]
      public ImagXpress Workspace
      {
        // Returns the stored reference without triggering any lookup; CheckForWorkspace is what
        // searches the site's container.
        get{return _workspace;}
        // Only the first non-null workspace is taken; once one is attached, later assignments are
        // ignored, including null.
        set
         {
            // While unattached, assigning null reaches Initialize with no container and
            // bFinalCheck set, so it ends in a ProcessorException rather than being ignored.
            if (_workspace != null)
               return;
            //The codedom serializer may invoke this over and over, but it already has _workSpace == value... we don't want to DelayedInit in that case.
            DelayedInitialize(null, value, true);
        }
      }

        /// <summary>
        /// Pushes values that were set while detached down to the native processor once it exists.
        /// Only values that differ from their defaults are sent, so an unset property makes no
        /// native call.
        /// </summary>
        private void InitialUpdateProperties()
        {
            // The colour, contrast and progress replays go through setters that send a value only
            // when IsAttached. If Initialize left the component detached, these calls just store
            // the cached values again.
            if (_bkgroundColor != DefaultBkgroundColorValue)
                this.BackgroundColor = _bkgroundColor;
            if (_contrastMethod != DefaultContrastMethodValue)
                this.ContrastMethod = _contrastMethod;
            if (_progressPercent != DefaultProgressPercentValue)
                this.ProgressPercent = _progressPercent;

         // The region must be enabled before SetRegion runs, because SetRegion reads the area flag
         // back from the engine and so works from the current native state.
         if (_bRgnEnabled == true)
            this.EnableRegion = _bRgnEnabled;
         // SetRegion begins with SafetyChecks, so replaying a cached region also needs an Image
         // assigned at this point; without one, ErrorNoCurrentBuffer is reported.
         if (_region != null)
            this.SetRegion(_region);

         // This tests _bAreaEnabled after SetRegion has refreshed it from the engine, so when a
         // region was replayed the flag replayed here is the engine's, not the one the caller set
         // earlier.
         if (_bAreaEnabled == true)
            this.EnableArea = _bAreaEnabled;
         // Rectangle.Empty means the area was never set; a zero-size area passed to SetArea would
         // instead switch the area off.
         if (_area != Rectangle.Empty)
            this.SetArea(_area);

         // IntPtr.Zero is the default, so only a supplied palette handle reaches the engine.
         if (_logPalette != DefaultLogPaletteValue)
            this.LogPalette = _logPalette;
      }

      /// <summary>
      /// Leaves the component detached: no container, no workspace and ProcessorId 0. A workspace
      /// must come later through Workspace, or CheckForWorkspace will search the site's container
      /// when the first operation runs.
      /// </summary>
      public Processor()
      {
      }

      /// <summary>
      /// Passes bFinalCheck false, so when the container holds no ImagXpress instance the processor
      /// still joins the container and stays detached instead of throwing.
      /// </summary>
      public Processor(System.ComponentModel.IContainer container)
      {
         Initialize(container, null, false);
      }

        /// <summary>
        /// No container and bFinalCheck true: a null imagXpress ends in a ProcessorException, since
        /// there is nowhere else to look.
        /// </summary>
        public Processor(ImagXpress imagXpress)
        {
            Initialize(null, imagXpress, true);
        }

        /// <summary>
        /// The image is stored only after Initialize returns, so a failed initialisation leaves
        /// _image unset. It is assigned directly, bypassing the Image setter's workspace check.
        /// </summary>
        public Processor(ImagXpress imagXpress, ImageX image)
        {
            Initialize(null, imagXpress, true);
            _image = image;
        }

        /// <summary>
        /// Joins the container first. A supplied workspace takes priority over any in the
        /// container, and a null one falls back to searching it; bFinalCheck false means finding
        /// none is not an error.
        /// </summary>
        public Processor(System.ComponentModel.IContainer container, ImagXpress imagXpress) //attach to another Image component
        {
            Initialize(container, imagXpress, false);
        }

        /// <summary>
        /// Same as the two-argument container overload, then stores the image directly without the
        /// Image setter's CheckForWorkspace.
        /// </summary>
        public Processor(System.ComponentModel.IContainer container, ImagXpress imagXpress, ImageX Image)
        {
            Initialize(container, imagXpress, false);
            _image = Image;
        }

        /// <summary>
        /// Component.Dispose() suppresses finalisation, so this runs only for instances that were
        /// never disposed. Passing false skips the managed cleanup, so only the native processor is
        /// released.
        /// </summary>
        ~Processor()
        {
            Dispose(false);
        }

        /// <summary>
        /// Attaches the component to a workspace and creates the native processor. The lock
        /// serialises native setup and teardown across all instances, and _initialized makes repeat
        /// calls do nothing. With bFinalCheck set, a missing workspace is an error; without it, the
        /// component stays detached (ProcessorId 0) until a later call supplies one.
        /// </summary>
        private void Initialize(System.ComponentModel.IContainer container, ImagXpress workspace, bool bFinalCheck)
        {
            lock (dllProtector)
            {
                if (!_initialized)
                {

                    bool foundworkspace = false;

                    if (workspace != null)
                        foundworkspace = (workspace != null);

                    // Joining the container comes first so its other components can be searched
                    // for a workspace when none was passed in.
                    if (container != null)
                    {
                        // A Container sites the component as it adds it, which gives
                        // CheckForWorkspace and the design-time test further down a Site to
                        // inspect.
                        container.Add(this);

                        if (!foundworkspace)
                        {
                            // The first ImagXpress found in the container becomes the workspace;
                            // any others are ignored.
                            foreach (IComponent component in container.Components)
                            {
                                // A type test, so a class derived from ImagXpress also counts as a
                                // workspace.
                                if (component is ImagXpress)
                                {
                                    workspace = (ImagXpress)component;
                                    foundworkspace = true;
                                    break;
                                }
                            }
                        }
                    }

                    if (foundworkspace)
                    {
                        _workspace = workspace;
                        // Registers this processor with the workspace; ReleaseManagedResources
                        // undoes it with Remove when the component is disposed.
                        _workspace.Add(this);
                    }
                    else if (bFinalCheck)
                    {
                        if (container != null)
                        {
                            bool atDesigntime = false;

                            // Design time is recognised by the runtime type name of the designer's
                            // site, so a message box is shown only inside the form designer.
                            if (Site != null && Site.GetType().FullName == "System.ComponentModel.Design.DesignerHost+Site")
                                atDesigntime = true;

                            // The component leaves the container before the exception, so the
                            // container never holds a processor without a workspace.
                            container.Remove(this);

                            if (atDesigntime)
                                System.Windows.Forms.MessageBox.Show("Please drop an ImagXpress component on the form first!");
                        }
                        // Thrown whether or not a container was given; when one was, the component
                        // has already left it.
                        throw new ProcessorException("A valid ImagXpress component must be dropped onto the form first or call the proper constructor with a valid ImagXpress component when creating the Processor component dynamically.");
                    }

               // Native setup happens only with a workspace, because IX_ProcessorInit needs that
               // workspace's Worker.
               if (_workspace != null)
               {

                  Result rc;
                  // The native processor is tied to the workspace's Worker, and the id it returns
                  // is the key for every later native call this instance makes.
                  if ((rc = WorkerImports.IX_ProcessorInit(out ProcessorId, _workspace.Worker)) != Result.Success)
                     ErrorHandler.HandleError(this, rc);

                  // The delegate is kept in a field because native code holds a pointer to it; if
                  // it were only a local, the GC could collect it while callbacks can still
                  // arrive.
                  _eventsDelegate = new ProcessorEventsDelegate(this.OnProcessorWorkerEvent);
                  // Registered only after the id exists, because registration is keyed by
                  // ProcessorId.
                  if ((rc = WorkerImports.IX_RegisterProcessorEventDelegate(ProcessorId, _eventsDelegate)) != Result.Success)
                     ErrorHandler.HandleError(this, rc);

                  // Set only after the native processor exists, so a component whose workspace was
                  // missing can be initialised again later.
                  _initialized = true;
               }
                }
            }
         // Keeps this instance reachable until the native calls above have returned.
         GC.KeepAlive(this);
      }

        /// <summary>
        /// Used when a workspace arrives after construction: the properties set in the meantime are
        /// replayed once the native processor exists.
        /// </summary>
        private void DelayedInitialize(System.ComponentModel.IContainer container, ImagXpress workspace, bool bFinalCheck)
        {
            // Initialize returns early when already initialised, but the replay below still runs
            // on every call, resending the cached values.
            Initialize(container, workspace, bFinalCheck);
            // Runs even when Initialize left the component detached. If a region is cached but no
            // Image is assigned yet, the SetRegion replay reports ErrorNoCurrentBuffer.
            InitialUpdateProperties();
        }


        /// <summary>
        /// A plain pass-through to Component.Site; the design-time test in Initialize inspects the
        /// runtime type of the value stored here.
        /// </summary>
        public override System.ComponentModel.ISite Site
        {
            get
            {
                return base.Site;
            }
            set
            {
                base.Site = value;
            }
        }

        //dispose
        protected override void Dispose(bool disposing)
        {
            // Shares the initialisation lock so the native processor is never torn down while
            // another instance is being set up.
            lock (dllProtector)
            {
                if (!disposed)
                {
                    try
                    {
                        // True only when called through Dispose(); the finalizer passes false, so
                        // other managed objects are left alone on that path.
                        if (disposing) //managed resource cleanup
                        {
                            //free other state (managed objects)
                            ReleaseManagedResources();
                        }

                        //free your own state (unmanaged objects)
                        ReleaseUnmanagedResources();
                    }
                    finally
                    {
                        // Call base class implementation.
                        base.Dispose(disposing);
                        // Set in finally so a second Dispose or the finalizer does not delete the
                        // native processor twice, even if cleanup threw.
                        disposed = true;
                    }
                }
            }
        }

        /// <summary>
        /// Called only from Dispose(true); the finalizer must not touch other managed objects
        /// because they may already be finalised.
        /// </summary>
        private void ReleaseManagedResources()
        {
            // The region is the private copy that SetRegion made, so disposing it never touches a
            // path the caller still holds.
            if (_region != null)
            {
                _region.Dispose();
                _region=null;
            }
            // The collection is disposed even if the caller also holds it through Redeyes or
            // supplied it through the Redeyes setter.
            if (_redeyes != null)
            {
                _redeyes.Dispose();
                _redeyes=null;
            }
            if (_workspace != null)
            {
                // Detaches from the workspace so it no longer holds a reference to this disposed
                // processor.
                _workspace.Remove(this);
                _workspace = null;
            }
        }

        /// <summary>
        /// Native calls are made only while the worker DLL is still loaded and a processor id
        /// exists. The callback delegate is released before the processor is deleted so no event
        /// can arrive for a deleted processor.
        /// </summary>
        private void ReleaseUnmanagedResources()
        {
            if (WorkerImports.IsWorkerDllLoaded() && this.IsAttached)
            {
                // Non-null only when Initialize reached registration, so a processor that failed
                // before that point is deleted without an unregister call.
                if (_eventsDelegate != null)
                   WorkerImports.IX_ReleaseProcessorEventDelegate(ProcessorId);
                WorkerImports.IX_ProcessorDelete(ProcessorId);
            }
            // Zero marks the component as detached; IsAttached and the property setters depend on
            // this.
            ProcessorId = 0;
        }


        /// <summary>
        /// A ProcessorId of zero means no native processor has been created, or it has been
        /// deleted.
        /// </summary>
        internal bool IsAttached
        {
            get{return ProcessorId != 0;}
        }

        /// <summary>
        /// True once any workspace is attached, even if native setup then failed; IsAttached is the
        /// test for a live native processor.
        /// </summary>
        internal bool HasValidWorkspace
        {
            get
            {
                return (_workspace != null);
            }
        }

        /// <summary>
        /// Every image operation calls this first. The workspace is checked before the image
        /// because checking the workspace can still attach one at design time.
        /// </summary>
        private void SafetyChecks()
        {
            CheckForWorkspace();
            CheckForImage();
        }

        /// <summary>
        /// At design time the workspace may not have been attached yet; it is then looked up in the
        /// site's container. Outside a site there is nowhere to look, so a missing workspace is an
        /// error.
        /// </summary>
        private void CheckForWorkspace()
        {
         // In the usual case this returns at once; the lookup below runs only for components that
         // are still unattached.
         if (HasValidWorkspace)
            return;

            // Without a site there is no container to search, so a detached component created in
            // code fails here.
            if (Site == null)
                throw new ProcessorException("A valid ImagXpress workspace component must be attached to this component before calling any properties or methods.");

      //this may happen in design time
      DelayedInitialize(Site.Container, null, true);
   }

      /// <summary>
      /// Runs on the native engine's callback. Only progress events are forwarded, and only when a
      /// handler is attached.
      /// </summary>
      private void OnProcessorWorkerEvent(ref EventData eventData)
      {
         // EventData.Id selects the event kind; any id other than ProgressEvent falls through the
         // switch and is ignored.
         switch (eventData.Id)
         {
            case IxEventId.ProgressEvent:
               {
                  // Checked on each callback because handlers can be removed between callbacks;
                  // with none attached, progress is dropped.
                  if (progressEventHandlerDelegate != null)
                  {
                     // Image is read when the callback arrives, so a handler sees whatever image
                     // is assigned at that moment.
                     ProgressEventArgs e = new ProgressEventArgs(Image, eventData.progress);
                     // Runs on whichever thread the engine uses to raise the callback, so handlers
                     // run synchronously inside the native operation.
                     progressEventHandlerDelegate(this, e);
                  }
               }
               break;
         };
      }

        //Progress Event Percent
        [Description("Gets and sets the ProgressEvent frequency."), 
        Browsable(true), 
        DefaultValue(DefaultProgressPercentValue),
        DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
        public int ProgressPercent
        {
            // While attached, the engine's value is read back into the cached field so both stay
            // in step; while detached, the cached value is returned.
            get
            {
            if(IsAttached)
                {
               Result rc;
               // The out argument writes straight into _progressPercent, so a successful read also
               // refreshes the cache.
               if ((rc = WorkerImports.IX_GetProcessorProgressPercent(ProcessorId, out _progressPercent)) != Result.Success)
                  ErrorHandler.HandleError(this, rc);
                }
                return _progressPercent;
            }
            set
            {
            // The valid range is 1 to 100. If the error handler returns instead of throwing, the
            // value is still stored.
            if ((value < 1) || (value > 100))
            {
               string msg = string.Format(CultureInfo.CurrentUICulture, "Invalid percent: {0}, range is 1 to 100", value);
               ArgumentOutOfRangeException paramException = new ArgumentOutOfRangeException(msg);
               // The ArgumentOutOfRangeException is handed to ErrorHandler together with the
               // message, and ErrorHandler decides whether it is thrown.
               ErrorHandler.HandleError(this, Result.ErrorInvalidOption, msg, paramException);
            }
            if(IsAttached)
            {
               Result rc;
               if ((rc = WorkerImports.IX_SetProcessorProgressPercent(ProcessorId, value)) != Result.Success)
                  ErrorHandler.HandleError(this, rc);
            }
            // Stored even while detached so InitialUpdateProperties can replay it after
            // attachment.
            _progressPercent = value;
                GC.KeepAlive(this);
            }
        }

      /// <summary>
      /// Reports ErrorNoCurrentBuffer when no image is assigned; every native image call
      /// dereferences _image right after SafetyChecks.
      /// </summary>
      private void CheckForImage()
      {
         if(_image == null)
            ErrorHandler.HandleError(this, Result.ErrorNoCurrentBuffer);
      }

      //Image Property
      [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden),
      Browsable(false)]
      public ImageX Image
      {
         // Returns the stored reference without checks, even while no workspace is attached.
         get{return _image;}
         set
        {
            // An image can be assigned only once a workspace exists, or after one can be found at
            // design time.
            CheckForWorkspace();
            // null is accepted. The next image operation then reports ErrorNoCurrentBuffer through
            // CheckForImage.
            _image = value; 
        }
      }

      //AutoConstrast
      public void AutoContrast()
      {
         SafetyChecks();

         // The Result is kept in _error, so the outcome of the last native call stays in the field
         // after the method returns.
         if ((_error = WorkerImports.IX_AutoContrast(_image._imagePointer, ProcessorId)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
        
            GC.KeepAlive(this);  
      }
      //AutoLevel
        public void AutoLevel()
      {
         SafetyChecks();

         // Takes no parameters, so nothing is validated between SafetyChecks and the native call.
         if ((_error = WorkerImports.IX_AutoLevel(_image._imagePointer, ProcessorId)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
         
            GC.KeepAlive(this);  
      }
      //Brightness
      public void Brightness(short intensity)
      {
         // SafetyChecks runs before the range test, so a missing workspace or image is reported
         // ahead of a bad intensity.
         SafetyChecks();

         // Inclusive bounds: -100 and 100 pass, 101 fails.
         if (intensity < -100 || intensity > 100) 
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid intensity: {0}, range is -100 to 100", intensity);
            // Reported as ErrorInvalidOption with an ArgumentException. If HandleError returns,
            // the native call below still runs with the reported value.
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if ((_error = WorkerImports.IX_Brightness(_image._imagePointer, ProcessorId, intensity)) != Result.Success)
            ErrorHandler.HandleError(this, _error);

            GC.KeepAlive(this);  
      }

      //Contrast
        public void Contrast(short intensity)
      {
         // Same checks and range as Brightness, applied to a separate native operation.
         SafetyChecks();

         if (intensity < -100 || intensity > 100)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid intensity: {0}, range is -100 to 100", intensity);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if ((_error = WorkerImports.IX_Contrast(_image._imagePointer, ProcessorId, intensity)) != Result.Success)
            ErrorHandler.HandleError(this, _error);

            GC.KeepAlive(this);  
      }

      //Gamma
      public void Gamma(float gamma)
      {
         SafetyChecks();

         // Inclusive bounds: 0.1 and 10.0 pass, while zero and any negative value fail.
         if (gamma < 0.1 || gamma > 10.0)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid gamma: {0}, range is 0.1 to 10.0", gamma);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if ((_error = WorkerImports.IX_Gamma(_image._imagePointer, ProcessorId, gamma)) != Result.Success)
            ErrorHandler.HandleError(this, _error);

            GC.KeepAlive(this);  
      }

      //ColorDepth
      public void ColorDepth(int bitsPerPixel, PaletteType paletteType, DitherType ditherType)
      {
         SafetyChecks();

         // Only 1, 4, 8 and 24 bits per pixel reach the engine; for any other value the native
         // call is not made.
         switch (bitsPerPixel) //illegal values are invalid option errors
         {
            case 1:
            case 4:
            case 8:
            case 24:
               // paletteType and ditherType are enum values passed on without validation; only the
               // bit depth is checked in C#.
               if ((_error = WorkerImports.IX_ColorDepth(_image._imagePointer, ProcessorId, bitsPerPixel, paletteType, ditherType)) != Result.Success)
                  ErrorHandler.HandleError(this, _error);
               GC.KeepAlive(this);  
               // Returning here keeps the default branch for rejected depths only. For example, 24
               // reaches the engine while 16 or 32 does not.
               return;

            default:
               errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid Bits: {0}, bits must be 1, 4, 8, or 24", bitsPerPixel);
               ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
               // After HandleError returns nothing else happens, so an invalid depth never reaches
               // the engine.
               break;
         }

      }

      //AdjustHSL
      public void AdjustHSL(AdjustType adjustType, int hue, int saturation, int luminance)
      {
         SafetyChecks();

         // The permitted span depends on the adjustment type: ±100 for Relative and ±360 for any
         // other type. For example, hue 200 passes unless the type is Relative.
         int max, min;
         if (adjustType == AdjustType.Relative) 
         {
            max = 100;
            min = -100;
         } 
         else 
         {
            max = 360;
            min = -360;
         }

            // The checks form an else-if chain, so only the first out-of-range value is reported.
            if (hue > max || hue < min)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid hue: {0}, range is {1} to {2}", hue, min, max);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }
            else if (saturation > max || saturation < min)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid saturation: {0}, range is {1} to {2}", saturation, min, max);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }
            else if (luminance > max || luminance < min)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid luminance: {0}, range is {1} to {2}", luminance, min, max);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         // adjustType goes to the engine as well, so the three values are interpreted under the
         // same type that chose the range above.
         if ((_error = WorkerImports.IX_AdjustHSL(_image._imagePointer, ProcessorId, adjustType, hue, saturation, luminance)) != Result.Success)
            ErrorHandler.HandleError(this, _error);

            GC.KeepAlive(this);  
        }

      //AdjustRGB
      public void AdjustRGB(AdjustType adjustType, int red, int green, int blue)
      {
         SafetyChecks();

         // Same rule as AdjustHSL, but the non-relative span is ±255, one colour channel's range.
         int max, min;
         if (adjustType == AdjustType.Relative)
         {
            max = 100;
            min = -100;
         }
         else
         {
            max = 255;
            min = -255;
         }

         // For example, Relative with red 150 is rejected because 150 is above 100, while any
         // other type accepts it up to 255.
         if (red > max || red < min)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid red: {0}, range is {1} to {2}", red, min, max);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }
         else if (green > max || green < min)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid green: {0}, range is {1} to {2}", green, min, max);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }
         else if (blue > max || blue < min)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid blue: {0}, range is {1} to {2}", blue, min, max);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if ((_error = WorkerImports.IX_AdjustRGB(_image._imagePointer, ProcessorId, adjustType, red, green, blue)) != Result.Success)
            ErrorHandler.HandleError(this, _error);

            GC.KeepAlive(this);  
        }
      
      //ApplyGrayscaleTransform -- Standard
      public void ApplyGrayscaleTransform(int brightness, int contrast)
      {
         // This overload checks neither brightness nor contrast; both reach the engine unchanged.
         SafetyChecks();

         if ((_error = WorkerImports.IX_ApplyGrayscaleStandard(_image._imagePointer, ProcessorId, brightness, contrast)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);  
      }

      //ApplyGrayscaleTransform -- Medical
      public void ApplyGrayscaleTransform(Medical medical)
      {
         SafetyChecks();

         // Lookup tables may be null. A null table is passed with count 0, and the count is
         // otherwise the table's length.
         object mt = medical._modalityLookupTable._table;
         int mc = 0;

         object vt = medical._valuesOfInterestLookupTable._table;
         int vc = 0;

         // mt and vt were read before these tests, so a missing table still goes to the engine as
         // a null object reference together with count 0.
         if (medical._modalityLookupTable._table != null)
            mc = medical._modalityLookupTable._table.Length;
         if (medical._valuesOfInterestLookupTable._table != null)
            vc = medical._valuesOfInterestLookupTable._table.Length;

         //Call the Worker DLL

         if ((_error = WorkerImports.IX_ApplyGrayscaleMedical(_image._imagePointer, ProcessorId, ref medical._data,
            ref medical._modalityLookupTable._data, ref mt, mc,
            ref medical._valuesOfInterestLookupTable._data, ref vt, vc)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
         GC.KeepAlive(this);  
      }


      //ColorCount

      public long ColorCount(Color color)
      {
         SafetyChecks();

         // Starts at 0, so if the engine leaves it unwritten and HandleError returns, the method
         // returns 0.
         uint count = 0;
            
            // Colours go to the engine as Win32 COLORREF values, not ARGB.
            if ((_error = WorkerImports.IX_ColorCount(_image._imagePointer, ProcessorId, ColorTranslator.ToWin32(color), ref count)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            // The mask keeps the low 32 bits, so the unsigned count is returned without sign
            // change. For example, a native count of 4294967295 comes back as 4294967295, not -1.
            ulong uCount = Convert.ToUInt64(count) & 0xFFFFFFFF; //vbLong unsigned...

         GC.KeepAlive(this);
         // A value of at most 4294967295 always fits in long, so the result is never negative.
         return Convert.ToInt64(uCount);
      }


      //ColorUnique

      public long UniqueColors()
      {
         // Counts distinct colours and widens the uint result to long the same way ColorCount
         // does.
         SafetyChecks();
            
         uint count = 0;
         if ((_error = WorkerImports.IX_UniqueColors(_image._imagePointer, ProcessorId, ref count)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
         ulong uCount = Convert.ToUInt64(count) & 0xFFFFFFFF; //vbLong unsigned...
                         
            GC.KeepAlive(this);
            return Convert.ToInt64(uCount);
      }

      //CountReplace
      public void ReplaceColors(Color fromColor, Color toColor, Color replacementColor)
      {
         // All three colours are converted with ToWin32. fromColor and toColor go in that order,
         // and no ordering between them is checked.
         SafetyChecks();

            if ((_error = WorkerImports.IX_ReplaceColors(_image._imagePointer, ProcessorId, ColorTranslator.ToWin32(fromColor), ColorTranslator.ToWin32(toColor), ColorTranslator.ToWin32(replacementColor))) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);  
      }

      /// <summary>
      /// Each array has 256 slots, one per 8-bit channel value. The engine fills them, so fresh
      /// arrays are created on every call.
      /// </summary>
      public void RGBColorCount(out int[] redCounts, out int[] greenCounts, out int[] blueCounts)
      {
         SafetyChecks();

         redCounts = new int[256];
         greenCounts = new int[256];
         blueCounts = new int[256];
                
         // If the call fails and HandleError returns, the caller still receives three arrays,
         // zero-filled wherever the engine did not write.
         if ((_error = WorkerImports.IX_RGBColorCount(_image._imagePointer, ProcessorId, redCounts, greenCounts, blueCounts)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
         // Keeps the arrays alive across the native call that writes into them.
         GC.KeepAlive(redCounts);
         GC.KeepAlive(greenCounts);
         GC.KeepAlive(blueCounts);
         GC.KeepAlive(this);
        }


        public void AutoCrop(float percentCrop, System.Drawing.Point border)
        {
            // With an upper bound of int.MaxValue, only negative X or Y can fail these border
            // checks.
            const int minBorderX = 0;
            const int maxBorderX = int.MaxValue;
            const int minBorderY = 0;
            const int maxBorderY = int.MaxValue;

            // percentCrop is a fraction from 0.0 to 1.0, not a percent. For example, 0.1 means ten
            // percent.
            const float minPercentCrop = 0.0F, maxPercentCrop = 1.0F;

            SafetyChecks();

            // For example, 1.5 fails and 1.0 passes, since the bounds are inclusive.
            if (percentCrop > maxPercentCrop || percentCrop < minPercentCrop)
            {
                errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid percentCrop: {0}, range is {1} to {2}", percentCrop, minPercentCrop, maxPercentCrop);
                ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
            }
            else if (border.X > maxBorderX || border.X < minBorderX)
            {
                errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid border.X: {0}, range is {1} to {2}", border.X, minBorderX, maxBorderX);
                ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
            }
            else if (border.Y > maxBorderY || border.Y < minBorderY)
            {
                errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid border.Y: {0}, range is {1} to {2}", border.Y, minBorderY, maxBorderY);
                ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
            }

            // The Point is passed whole; its X and Y are the values checked above.
            if ((_error = WorkerImports.IX_AutoCrop(_image._imagePointer, ProcessorId, percentCrop, border)) != Result.Success)
                ErrorHandler.HandleError(this, _error);
                
                GC.KeepAlive(this);  
        }

      //CropBorder
        public void CropBorder(float percentToCrop, CropType cropType)
      {
         // Same 0.0 to 1.0 fraction as AutoCrop; cropType is passed without checks.
         const float minPercentCrop = 0.0F, maxPercentCrop = 1.0F;

         SafetyChecks();

         if (percentToCrop > maxPercentCrop || percentToCrop < minPercentCrop)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid percentToCrop: {0}, range is {1} to {2}", percentToCrop, minPercentCrop, maxPercentCrop);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if ((_error = WorkerImports.IX_CropBorder(_image._imagePointer, ProcessorId, percentToCrop, cropType)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);  
      }

      //Crop
        public void Crop(System.Drawing.Rectangle cropRectangle)
      {
         // Width and height must be at least 1, and X and Y at least 0. The X+Width and Y+Height
         // sums are computed in int, so they can wrap negative for very large values, and the
         // wrapped value is not above int.MaxValue.
         const int minCropSize = 1, maxCropSize = int.MaxValue;
         const int minCropLoc = 0,  maxCropLoc = int.MaxValue;
            // The engine's ProcessorRect is filled field by field from the Rectangle, copying X,
            // Y, Width and Height.
            ProcessorRect cropIxRect;
         cropIxRect.x = cropRectangle.X;
         cropIxRect.y = cropRectangle.Y;
         cropIxRect.width = cropRectangle.Width;
            cropIxRect.height = cropRectangle.Height;
            
            SafetyChecks();

         // For example, Width 0 is rejected, while X 5 with Width 10 passes because 15 is
         // non-negative and at most int.MaxValue.
         if (cropIxRect.width < minCropSize || cropIxRect.width > maxCropSize)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid cropRectangle.Width: {0}, valid range is from {1} to {2}", cropRectangle.Width, minCropSize, maxCropSize);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }
         else if (cropIxRect.height < minCropSize || cropIxRect.height > maxCropSize)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid cropRectangle.Height: {0}, valid range is from {1} to {2}", cropRectangle.Height, minCropSize, maxCropSize);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }
         else if (cropIxRect.x + cropIxRect.width > maxCropLoc || cropIxRect.x < minCropLoc)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid cropRectangle.X: {0} and/or cropRectangle.Width: {1} - valid range is from {2} to {3} for X to (X + Width)", cropRectangle.X, cropRectangle.Width, minCropLoc, maxCropLoc);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }
         else if (cropIxRect.y + cropIxRect.height > maxCropLoc || cropIxRect.y < minCropLoc )
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid cropRectangle.Y: {0 } and/or cropRectangle.Height: {1} - valid range is from {2} to {3} for Y to (Y + Height)", cropRectangle.Y,cropRectangle.Height, minCropLoc, maxCropLoc);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if ((_error = WorkerImports.IX_Crop(_image._imagePointer, ProcessorId, cropIxRect)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
                
                GC.KeepAlive(this);
        }
        


        //Flip
        public void Flip()
      {
         // Flip, Mirror and Negate take no parameters and differ only in which native call they
         // make.
         SafetyChecks();

         if ((_error = WorkerImports.IX_Flip(_image._imagePointer, ProcessorId)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);      
      }

      //Mirror
      public void Mirror()
      {
         // No parameters, so only SafetyChecks precede the native call.
         SafetyChecks();

         if ((_error = WorkerImports.IX_Mirror(_image._imagePointer, ProcessorId)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);      
      }

      //Negate
      public void Negate()
      {
         // No parameters, so only SafetyChecks precede the native call.
         SafetyChecks();

         if ((_error = WorkerImports.IX_Negate(_image._imagePointer, ProcessorId)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);      
      }

      //Rotate
      public void Rotate(double rotationAngle)
      {
         // Inclusive: -360 and 360 pass. Angles are not normalised, so 450 is rejected rather than
         // reduced to 90.
         const double maxRotationAngle = 360, minRotationAngle = -360;

         SafetyChecks();

         if (rotationAngle > maxRotationAngle || rotationAngle < minRotationAngle)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid rotationAngle: {0}, range is {1} to {2}", rotationAngle, minRotationAngle, maxRotationAngle);
            // An out-of-range angle is reported as ErrorBadAngle rather than ErrorInvalidOption.
            ErrorHandler.HandleError(this, Result.ErrorBadAngle, errmsg, new ArgumentException(errmsg));
         }

         if ((_error = WorkerImports.IX_Rotate(_image._imagePointer, ProcessorId, rotationAngle)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);  
      }

      //Resize
      public void Resize(System.Drawing.Size newSize, ResizeType resizeType)
      {
         // Defaults: no conversion to gray while scaling, and black is not preserved.
         Resize(newSize, resizeType, false, false);
      }

      public void Resize(System.Drawing.Size newSize, ResizeType resizeType, bool scaleResizeToGray, bool scaleResizePreserveBlack)
      {
         // A size of 0 is accepted here. Any further limits are left to the engine.
         const int minSize = 0, maxSize = int.MaxValue;

         SafetyChecks();

         // A negative width or height is the only case rejected here.
         if (newSize.Width > maxSize || newSize.Width < minSize)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid newSize.Width: {0}, range is {1} to {2}", newSize.Width, minSize, maxSize);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }
         else if (newSize.Height > maxSize || newSize.Height < minSize)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid newSize.Height: {0}, range is {1} to {2}", newSize.Height, minSize, maxSize);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         // The Size is passed whole, and the two scaling flags go to the engine unchanged.
         if ((_error = WorkerImports.IX_Resize(_image._imagePointer, ProcessorId, newSize, resizeType, scaleResizeToGray, scaleResizePreserveBlack)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);  
      }


      //Blend
        public void Blend(int blendPercent)
      {
         // Inclusive 0 to 100; only the percent is validated before the native call.
         const int maxBlendPercent = 100, minBlendPercent = 0;

         SafetyChecks();

         if (blendPercent > maxBlendPercent || blendPercent < minBlendPercent)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid blendPercent: {0}, range is {1} to {2}", blendPercent, minBlendPercent, maxBlendPercent);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if ((_error = WorkerImports.IX_Blend(_image._imagePointer, ProcessorId, blendPercent)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);  
      }

      //Buttonize
      public void Buttonize(ButtonStyle style, int bevelWidth, int bevelIntensity)
      {
         // Only bevelIntensity is range-checked (1 to 100); bevelWidth goes to the engine
         // unchecked.
         const int maxSize = 100, minSize = 1;

         SafetyChecks();

         if (bevelIntensity > maxSize || bevelIntensity < minSize)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid bevelIntensity: {0}, range is {1} to {2}", bevelIntensity, minSize, maxSize);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if ((_error = WorkerImports.IX_Buttonize(_image._imagePointer, ProcessorId, style, bevelWidth, bevelIntensity)) != Result.Success)
            ErrorHandler.HandleError(this, _error);

            GC.KeepAlive(this);          
      }

      /// <summary>
      /// Takes no arguments, so only SafetyChecks precede the native call.
      /// </summary>
      public void Blur()
      {
         SafetyChecks();

         if ((_error = WorkerImports.IX_Blur(_image._imagePointer, ProcessorId)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);  
      }

      //Diffuse
        public void Diffuse()
      {
         // Takes no arguments; the same single-call pattern as Blur.
         SafetyChecks();

         if ((_error = WorkerImports.IX_Diffuse(_image._imagePointer, ProcessorId)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);  
      }

      //Dilate
      public void Dilate()
      {
         // Takes no arguments; a failure is reported through ErrorHandler like the others.
         SafetyChecks();

         if ((_error = WorkerImports.IX_Dilate(_image._imagePointer, ProcessorId)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);  
      }

      //Despeckle
      public void Despeckle()
      {
         // Takes no arguments; nothing is validated beyond SafetyChecks.
         SafetyChecks();

         if ((_error = WorkerImports.IX_Despeckle(_image._imagePointer, ProcessorId)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);  
      }

      //Deskew
      public void Deskew(DeskewType deskewType)
      {
         // deskewType is passed to the engine without checks.
         SafetyChecks();

         if ((_error = WorkerImports.IX_Deskew(_image._imagePointer, ProcessorId, deskewType)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);  
      }

      /// <summary>
      /// Same as Deskew(DeskewType.Normal).
      /// </summary>
      public void Deskew()
      {
         // Repeats the typed overload's body instead of calling it, so SafetyChecks still runs
         // just once.
         SafetyChecks();

         if ((_error = WorkerImports.IX_Deskew(_image._imagePointer, ProcessorId, DeskewType.Normal)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);  
      }

      //Emboss
      public void Emboss()
      {
         // Takes no arguments; only SafetyChecks precede the native call.
         SafetyChecks();

         if ((_error = WorkerImports.IX_Emboss(_image._imagePointer, ProcessorId)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);  
      }

        public void Equalize()
		{
			// Takes no arguments; only SafetyChecks precede the native call.
			SafetyChecks();

            if ((_error = WorkerImports.IX_Equalize(_image._imagePointer, ProcessorId)) != Result.Success)
                ErrorHandler.HandleError(this, _error);

            GC.KeepAlive(this);  
		}

      //Erode
      public void Erode()
      {
         // Takes no arguments; only SafetyChecks precede the native call.
         SafetyChecks();

         if ((_error = WorkerImports.IX_Erode(_image._imagePointer, ProcessorId)) != Result.Success)
            ErrorHandler.HandleError(this, _error);

            GC.KeepAlive(this);  
      }

      //Merge
      public void Merge(ref ImageX sourceImage, MergeSize mergeSize, MergeStyle mergeStyle, bool transparent, Color transparentColor, int mergePercentHigh, int mergePercentLow)
      {
         // Only the two percent values are checked, each inclusive 0 to 100, and their relative
         // order is not enforced, so high may lie below low.
         const int maxPercent = 100, minPercent = 0;

         // SafetyChecks covers only Image, not sourceImage, so a null sourceImage fails with a
         // NullReferenceException when its pointer is read.
         SafetyChecks();

         if (mergePercentHigh < minPercent || mergePercentHigh > maxPercent)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid mergePercentHigh: {0}, range is {1} to {2}", mergePercentHigh, minPercent, maxPercent);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if (mergePercentLow < minPercent || mergePercentLow > maxPercent)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid mergePercentLow: {0}, range is {1} to {2}", mergePercentLow, minPercent, maxPercent);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         // The merge transparent colour is converted with ToOle, while ColorCount and
         // ReplaceColors use ToWin32.
         if ((_error = WorkerImports.IX_Merge(_image._imagePointer, sourceImage._imagePointer, ProcessorId, mergeSize, mergeStyle, transparent, ColorTranslator.ToOle(transparentColor), mergePercentHigh, mergePercentLow)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);  
      }

      //MotionBlur
      public void MotionBlur(int intensity, int velocityX, int velocityY)
      {
         // Each velocity is limited to -10 to 10; the two checks are chained, so only the first
         // bad velocity is reported.
         const int defaultMaxV = 10, defaultMinV = -10;
         // Intensity runs 1 to 25 and is checked apart from the velocities, so a bad intensity and
         // a bad velocity are both reported when HandleError returns.
         const int maxIntensity = 25, minIntensity = 1;

         SafetyChecks();

         if (intensity > maxIntensity || intensity < minIntensity)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid intensity: {0}, range is {1} to {2}", intensity, minIntensity, maxIntensity);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if (velocityX > defaultMaxV || velocityX < defaultMinV)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid velocityX: {0}, range is {1} to {2}", velocityX, defaultMinV, defaultMaxV);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }
         else if (velocityY > defaultMaxV || velocityY < defaultMinV)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid velocityY: {0}, range is {1} to {2}", velocityY, defaultMinV, defaultMaxV);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if ((_error = WorkerImports.IX_MotionBlur(_image._imagePointer, ProcessorId, intensity, velocityX, velocityY)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);  
      }

      public void Median()
      {
         // Takes no arguments; only SafetyChecks precede the native call.
         SafetyChecks();

         if ((_error = WorkerImports.IX_Median(_image._imagePointer, ProcessorId)) != Result.Success)
            ErrorHandler.HandleError(this, _error);

            GC.KeepAlive(this);  
      }

      //Mosaic
      public void Mosaic(int blockSize)
      {
         // Block size 1 to 63 inclusive; for example, 64 fails.
         const int maxSize = 63, minSize = 1;

         SafetyChecks();

         if (blockSize > maxSize || blockSize < minSize)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid blockSize: {0}, range is {1} to {2}", blockSize, minSize, maxSize);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if ((_error = WorkerImports.IX_Mosaic(_image._imagePointer, ProcessorId, blockSize)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);  
      }

      //Noise
      public void Noise(int frequency, int intensity)
      {
         // Intensity runs from 1 to 255 and frequency from 1 to 20. Intensity is checked first.
         const int maxIntensityVal = 255, minIntensityVal = 1, maxFrequencyVal = 20, minFrequencyVal = 1;

         SafetyChecks();

         if (intensity > maxIntensityVal || intensity < minIntensityVal)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid intensity: {0}, range is {1} to {2}", intensity, minIntensityVal, maxIntensityVal);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if (frequency > maxFrequencyVal || frequency < minFrequencyVal)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid frequency: {0}, range is {1} to {2}", frequency, minFrequencyVal, maxFrequencyVal);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         // Arguments reach the engine as frequency then intensity, the reverse of the order they
         // are checked in.
         if ((_error = WorkerImports.IX_Noise(_image._imagePointer, ProcessorId, frequency, intensity)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);  
      }

      //Outline
      public void Outline()
      {
         // Takes no arguments; only SafetyChecks precede the native call.
         SafetyChecks();
            
         if ((_error = WorkerImports.IX_Outline(_image._imagePointer, ProcessorId)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);  
      }

      //Parabolic
      public void Parabolic(ParabolicType type)
      {
         // type is passed to the engine without checks.
         SafetyChecks();

         if ((_error = WorkerImports.IX_Parabolic(_image._imagePointer, ProcessorId, type)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);  
      }

      //Perspective
      public void Perspective(PerspectiveType perspectiveType, int percent)
      {
         // Percent inclusive 0 to 100; perspectiveType is passed without checks.
         const int maxPercentValue = 100, minPercentValue = 0;

         SafetyChecks();

         if (percent > maxPercentValue || percent < minPercentValue)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid percent: {0}, range is {1} to {2}", percent, minPercentValue, maxPercentValue);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if ((_error = WorkerImports.IX_Perspective(_image._imagePointer, ProcessorId, perspectiveType, percent)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this); 
        }

      //Pinch
      public void Pinch(int intensity)
      {
         // Negative and positive intensities are both valid, from -100 to 100.
         const int maxValue = 100, minValue = -100;

         SafetyChecks();

         if (intensity > maxValue || intensity < minValue)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid intensity: {0}, range is {1} to {2}", intensity, minValue, maxValue);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if ((_error = WorkerImports.IX_Pinch(_image._imagePointer, ProcessorId, intensity)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);  
      }

      //Posterize
      public void Posterize(int numberOfLevels)
      {
         // At least two levels are needed, up to 255.
         const int maxLevel = 255, minLevel = 2;

         // For example, 1 level fails and 2 passes; 255 is the largest accepted.
         SafetyChecks();

         if (numberOfLevels > maxLevel || numberOfLevels < minLevel)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid numberOfLevels: {0}, range is {1} to {2}", numberOfLevels, minLevel, maxLevel);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if ((_error = WorkerImports.IX_Posterize(_image._imagePointer, ProcessorId, numberOfLevels)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);  
      }

      public void PolynomialWarp(System.Drawing.Point boundingPoint1, System.Drawing.Point boundingPoint2, System.Drawing.Point boundingPoint3, System.Drawing.Point boundingPoint4)
      {
         // Each corner coordinate must be non-negative. The points go to the engine in order 1 to
         // 4.
         const int maxditance = int.MaxValue, minDistance = 0;

         SafetyChecks();

         // One else-if chain runs from point 1 X to point 4 Y, so only the first negative
         // coordinate is reported.
         if (boundingPoint1.X > maxditance || boundingPoint1.X < minDistance)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid boundingPoint1.X: {0}, range is {1} to {2}", boundingPoint1.X, minDistance, maxditance);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }
         else if (boundingPoint1.Y > maxditance || boundingPoint1.Y < minDistance)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid boundingPoint1.Y: {0}, range is {1} to {2}", boundingPoint1.Y, minDistance, maxditance);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }
         else if (boundingPoint2.X > maxditance || boundingPoint2.X < minDistance)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid boundingPoint2.X: {0}, range is {1} to {2}", boundingPoint2.X, minDistance, maxditance);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }
         else if (boundingPoint2.Y > maxditance || boundingPoint2.Y < minDistance)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid boundingPoint2.Y: {0}, range is {1} to {2}", boundingPoint2.Y, minDistance, maxditance);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }
         else if (boundingPoint2.X > maxditance || boundingPoint2.X < minDistance)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid boundingPoint2.X: {0}, range is {1} to {2}", boundingPoint2.X, minDistance, maxditance);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }
         else if (boundingPoint2.Y > maxditance || boundingPoint2.Y < minDistance)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid boundingPoint2.Y: {0}, range is {1} to {2}", boundingPoint2.Y, minDistance, maxditance);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }
         else if (boundingPoint3.X > maxditance || boundingPoint3.X < minDistance)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid boundingPoint3.X: {0}, range is {1} to {2}", boundingPoint3.X, minDistance, maxditance);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }
         else if (boundingPoint3.Y > maxditance || boundingPoint3.Y < minDistance)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid boundingPoint3.Y: {0}, range is {1} to {2}", boundingPoint3.Y, minDistance, maxditance);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }
         else if (boundingPoint4.X > maxditance || boundingPoint4.X < minDistance)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid boundingPoint4.X: {0}, range is {1} to {2}", boundingPoint4.X, minDistance, maxditance);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }
         else if (boundingPoint4.Y > maxditance || boundingPoint4.Y < minDistance)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid boundingPoint4.Y: {0}, range is {1} to {2}", boundingPoint4.Y, minDistance, maxditance);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if ((_error = WorkerImports.IX_PolynomialWarp(_image._imagePointer, ProcessorId, 
                                     boundingPoint1, boundingPoint2, boundingPoint3, boundingPoint4)) != Result.Success)
         ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);  
      }

      //RemoveDust

      public void RemoveDust(int defectThreshold, int defectFilterAdjustment, int defectSmoothingAdjustment, DefectType defectType)
      {
         // The threshold runs from -255 to 255, the filter adjustment from -6 to 2, and smoothing
         // from -5 to 100. RemoveScratches uses the same limits.
         const int defualtMaxThreshV = 255, defualtMinThreshV = -255;
         const int maxDefectFilterAdjustVal = 2, minDefectFilterAdjustVal = -6;
         const int maxDefectSmoothingAdjustVal = 100, minDefectSmoothingAdjustVal = -5;

         SafetyChecks();

         // The three checks are separate ifs, so when HandleError returns each bad value is
         // reported in turn.
         if (defectThreshold > defualtMaxThreshV || defectThreshold < defualtMinThreshV)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid defectThreshold: {0}, range is {1} to {2}", defectThreshold , defualtMinThreshV, defualtMaxThreshV);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if (defectFilterAdjustment > maxDefectFilterAdjustVal || defectFilterAdjustment < minDefectFilterAdjustVal)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid defectFilterAdjustment: {0}, range is {1} to {2}", defectFilterAdjustment, minDefectFilterAdjustVal, maxDefectFilterAdjustVal);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if (defectSmoothingAdjustment > maxDefectSmoothingAdjustVal || defectSmoothingAdjustment < minDefectSmoothingAdjustVal)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid defectSmoothingAdjustment: {0}, range is {1} to {2}", defectSmoothingAdjustment, minDefectSmoothingAdjustVal, maxDefectSmoothingAdjustVal);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         // defectType goes to the engine without checks.
         if ((_error = WorkerImports.IX_RemoveDust(_image._imagePointer, ProcessorId, defectThreshold, defectFilterAdjustment, defectSmoothingAdjustment, defectType)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);  
      }

      //RemoveScratches
      public void RemoveScratches(System.Drawing.Point scratchStartingPoint, System.Drawing.Point scratchEndingPoint, 
         int scratchLineWidth, int scratchThreshold, int scratchFilterAdjustment, 
         int scratchSmoothingAdjustment, DefectType scratchType)
      {
         // Endpoint coordinates must be non-negative, and the line width must be at least 1.
         const int maxDistance = int.MaxValue, minDistance = 0, minLineWidth = 1;
         const int defualtMaxThreshV = 255, defualtMinThreshV = -255;
         const int maxFilterValue = 2, minFilterValue = -6;
         const int maxSmoothingValue = 100, minSmoothingValue = -5;

         SafetyChecks();

         // The endpoint checks form one chain, while width, threshold, filter and smoothing each
         // have their own check.
         if (scratchStartingPoint.X > maxDistance || scratchStartingPoint.X < minDistance)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid scratchStartingPoint.X: {0}, range is {1} to {2}", scratchStartingPoint.X, minDistance, maxDistance);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }
         else if (scratchStartingPoint.Y > maxDistance || scratchStartingPoint.Y < minDistance)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid scratchStartingPoint.Y: {0}, range is {1} to {2}", scratchStartingPoint.Y, minDistance, maxDistance);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }
         else if (scratchEndingPoint.X > maxDistance || scratchEndingPoint.X < minDistance)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid scratchEndingPoint.X: {0}, range is {1} to {2}", scratchEndingPoint.X, minDistance, maxDistance);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }
         else if (scratchEndingPoint.Y > maxDistance || scratchEndingPoint.Y < minDistance)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid scratchEndingPoint.Y: {0}, range is {1} to {2}", scratchEndingPoint.Y, minDistance, maxDistance);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         // For example, width 0 fails and 1 passes.
         if (scratchLineWidth > maxDistance || scratchLineWidth < minLineWidth)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid scratchLineWidth: {0}, range is {1} to {2}", scratchLineWidth, minLineWidth, maxDistance);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if (scratchThreshold > defualtMaxThreshV || scratchThreshold < defualtMinThreshV)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid scratchThreshold: {0}, range is {1} to {2}", scratchThreshold, defualtMinThreshV, defualtMaxThreshV);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if (scratchFilterAdjustment > maxFilterValue || scratchFilterAdjustment < minFilterValue)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid scratchFilterAdjustment: {0}, range is {1} to {2}", scratchFilterAdjustment, minFilterValue, maxFilterValue); ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if (scratchSmoothingAdjustment > maxSmoothingValue || scratchSmoothingAdjustment < minSmoothingValue)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid scratchSmoothingAdjustment: {0}, range is {1} to {2}", scratchSmoothingAdjustment, minSmoothingValue, maxSmoothingValue);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if ((_error = WorkerImports.IX_RemoveScratches(_image._imagePointer, ProcessorId, 
                                                        scratchStartingPoint, scratchEndingPoint, 
                                                        scratchLineWidth, scratchThreshold, scratchFilterAdjustment,
                                                        scratchSmoothingAdjustment, scratchType)) != Result.Success)
         ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);  
      }

      //RemoveRedeye
      public void RemoveRedeye(RedeyePrecision precision, RedeyeShade eyeShade, RedeyeGlare eyeGlare)
      {         
         // Manual variant: only the three enum settings go to the engine, and Redeyes is neither
         // read nor changed.
         SafetyChecks();

         if ((_error = WorkerImports.IX_RemoveRedeye(_image._imagePointer, ProcessorId, precision, eyeShade, eyeGlare)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);  
      }

      //AutoRemoveRedeye
      public void AutoRemoveRedeye(RedeyeShade eyeShade, RedeyeGlare eyeGlare, bool bUseRedeyeRectangles)
      {
         // With bUseRedeyeRectangles set, the rectangles in Redeyes are sent to the engine first,
         // so the collection must exist and hold at least one entry. Without it, the engine finds
         // eyes itself and the results are copied back into Redeyes.
         SafetyChecks();

         if (bUseRedeyeRectangles)
         {
            if (_redeyes != null)
            {
               int count = _redeyes.Count;
               // An empty collection is reported; if HandleError returns, the loop below does
               // nothing and the automatic call still runs.
               if (count == 0)
                ErrorHandler.HandleError(this, Result.ErrorInvalidOption);

               for (int i=0;i<count;i++)
               {
                  RedeyeRectangle redeyerect = _redeyes[i];
                  int xPos = redeyerect.Xposition;
                  int yPos = redeyerect.Yposition;
                  int width = redeyerect.Width;
                  int height = redeyerect.Height;
                  int confidence = redeyerect.Confidence;
               
                  // The index the engine assigns is not used; rectangles are added in collection
                  // order.
                  int iActualIndex;

                  // A failure on one rectangle is reported, and if HandleError returns the loop
                  // carries on with the next.
                  if ((_error = WorkerImports.IX_AddRedeyeRectangle(_image._imagePointer, ProcessorId, out iActualIndex, xPos, yPos, width, height, confidence)) != Result.Success)
                ErrorHandler.HandleError(this, _error);

               }
            }
            else
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption);

         }

         // The same flag goes to the engine along with the shade and glare settings.
         if ((_error = WorkerImports.IX_AutoRemoveRedeye(_image._imagePointer, ProcessorId, eyeShade, eyeGlare, bUseRedeyeRectangles)) != Result.Success)
            ErrorHandler.HandleError(this, _error);

         // When caller rectangles were used, Redeyes is left as the caller supplied it.
         if (bUseRedeyeRectangles)
            return;
           
         // Clears the collection in place rather than replacing it, so references the caller holds
         // to Redeyes see the new results.
         if (_redeyes != null) 
         {
            while (_redeyes.Count > 0)
              _redeyes.RemoveRectangle(0);
         }
         else
            _redeyes = new RedeyeCollection();

         int actualCount;
            // The total covers the rectangles the engine holds after the automatic run; it is read
            // once and used as the loop bound.
            if ((_error = WorkerImports.IX_GetRedeyeTotalCount(_image._imagePointer, ProcessorId, out actualCount)) != Result.Success)
            ErrorHandler.HandleError(this, _error);

         // Indexes run from 0 to count-1. A count of 0 leaves Redeyes empty.
         for (int i=0;i<actualCount;i++)
         {

            // A new RedeyeRectangle is made for each index, so no two entries share an instance.
            RedeyeRectangle redeyerect = new RedeyeRectangle();

            int xPos, yPos, width, height;
            int confidence;

            if ((_error = WorkerImports.IX_GetRedeyeRectangle(_image._imagePointer, ProcessorId, i, out xPos, out yPos, out width, out height, out confidence)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            

            redeyerect.Xposition = xPos;
            redeyerect.Yposition = yPos;            
            redeyerect.Width = width;
            redeyerect.Height = height;
            redeyerect.Confidence = confidence;


            // Added in engine index order, and since the collection started empty, Redeyes[i]
            // corresponds to engine index i.
            _redeyes.Add(redeyerect);
                
         }

            // The engine's rectangle list is cleared after copying, so the next call starts empty.
            // Redeyes keeps the copies.
            if ((_error = WorkerImports.IX_DeleteAllRedeyeRectangles(_image._imagePointer, ProcessorId)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
         
            GC.KeepAlive(this);
      }


      //Redeyes
      [Browsable(false), 
      DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
      public RedeyeCollection Redeyes
      {
         // Returns the live collection, not a copy; AutoRemoveRedeye refills this same instance.
         get
         {
            return  _redeyes;
         }
         // Any collection may be assigned, including null. AutoRemoveRedeye creates one when it
         // finds null after an automatic run, and Dispose(true) disposes whichever one is held.
         set
         {
            _redeyes = value;
         }
      }

      //Ripple
      public void Ripple(int frequency, int intensity, RippleDirection direction)
      {
         // Frequency runs 1 to 100 and intensity -100 to 100; direction is passed without checks.
         const int maxFrequencyVal = 100, minFrequencyVal = 1, maxIntensityVal = 100, minIntensityVal = -100;

         SafetyChecks();

         if (frequency > maxFrequencyVal || frequency < minFrequencyVal)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid frequency: {0}, range is {1} to {2}", frequency, minFrequencyVal, maxFrequencyVal);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if (intensity > maxIntensityVal || intensity < minIntensityVal)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid intensity: {0}, range is {1} to {2}", intensity, minIntensityVal, maxIntensityVal);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         // Arguments go as frequency, intensity, direction, matching the signature order.
         if ((_error = WorkerImports.IX_Ripple(_image._imagePointer, ProcessorId, frequency, intensity, direction)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);  
      }

      //Sharpen
      public void Sharpen(int intensity)
      {
         // This overload always uses SharpenFilter1.
         const SharpenFilter defaultFilter = SharpenFilter.SharpenFilter1;
         // The accepted intensity range is 1 to 10; the same holds for the other Sharpen, Soften
         // and Unsharpen overloads.
         const int maxIntensityVal = 10, minIntensityVal = 1;

         SafetyChecks();

         if (intensity > maxIntensityVal || intensity < minIntensityVal)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid intensity: {0}, range is {1} to {2}", intensity, minIntensityVal, maxIntensityVal);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if ((_error = WorkerImports.IX_Sharpen(_image._imagePointer, ProcessorId, intensity, defaultFilter)) != Result.Success)
                ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);  
      }

      /// <summary>
      /// The caller chooses filter, which is passed without checks.
      /// </summary>
      public void Sharpen(int intensity, SharpenFilter filter)
      {
         const int maxIntensityVal = 10, minIntensityVal = 1;

         SafetyChecks();

         if (intensity > maxIntensityVal || intensity < minIntensityVal)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid intensity: {0}, range is {1} to {2}", intensity, minIntensityVal, maxIntensityVal);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if ((_error = WorkerImports.IX_Sharpen(_image._imagePointer, ProcessorId, intensity, filter)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);  
      }

      //Soften
      public void Soften(int intensity)
      {
         // This overload always uses SoftenFilter0.
         const SoftenFilter defaultFilter = SoftenFilter.SoftenFilter0;
         const int maxIntensityVal = 10, minIntensityVal = 1;

         SafetyChecks();

         if (intensity > maxIntensityVal || intensity < minIntensityVal)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid intensity: {0}, range is {1} to {2}", intensity, minIntensityVal, maxIntensityVal);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if ((_error = WorkerImports.IX_Soften(_image._imagePointer, ProcessorId, intensity, defaultFilter)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);  
      }

      /// <summary>
      /// The caller chooses filter, which is passed without checks.
      /// </summary>
      public void Soften(int intensity, SoftenFilter filter)
      {
         const int maxIntensityVal = 10, minIntensityVal = 1;

         SafetyChecks();

         if (intensity > maxIntensityVal || intensity < minIntensityVal)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid intensity: {0}, range is {1} to {2}", intensity, minIntensityVal, maxIntensityVal);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if ((_error = WorkerImports.IX_Soften(_image._imagePointer, ProcessorId, intensity, filter)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);  
      }

      //Solarize
      public void Solarize(int threshold)
      {
         // Threshold inclusive 0 to 255; for example, 256 fails.
         const int maxThreshVal = 255, minThreshVal = 0;

         SafetyChecks();

         if (threshold > maxThreshVal || threshold < minThreshVal)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid threshold: {0}, range is {1} to {2}", threshold, minThreshVal, maxThreshVal);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if ((_error = WorkerImports.IX_Solarize(_image._imagePointer, ProcessorId, threshold)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);  
      }

      //Swirl
      public void Swirl(double degrees)
      {
         // Accepts only 0 to 360 degrees, so negative angles are rejected, whereas Rotate accepts
         // values down to -360.
         const double maxAngle = 360, minAngle = 0;

         SafetyChecks();

         if (degrees > maxAngle || degrees < minAngle)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid degrees: {0}, range is {1} to {2}", degrees, minAngle, maxAngle);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if ((_error = WorkerImports.IX_Swirl(_image._imagePointer, ProcessorId, degrees)) != Result.Success)
            ErrorHandler.HandleError(this, _error);

            GC.KeepAlive(this);  
      }

      public void Tile(System.Drawing.Size tileSize)
      {
         // Both sides must be at least 1; for example, 0 by 10 is rejected at the width check
         // before the height is examined.
         const int maxValue = int.MaxValue, minValue = 1;

         SafetyChecks();

         if (tileSize.Width > maxValue || tileSize.Width < minValue)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid tileSize.Width: {0}, range is {1} to {2}", tileSize.Width, minValue, maxValue);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }
         else if (tileSize.Height > maxValue || tileSize.Height < minValue)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid  tileSize.Height: {0}, range is {1} to {2}", tileSize.Height, minValue, maxValue);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if ((_error = WorkerImports.IX_Tile(_image._imagePointer, ProcessorId, tileSize)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);
      }

      //Twist
      public void Twist(int blockSize, TwistRotation rotation)
      {
         // Block size 2 to 63, whereas Mosaic accepts a block size of 1.
         const int maxBlocksize = 63, minBlocksize = 2;

         SafetyChecks();

         if (blockSize > maxBlocksize || blockSize < minBlocksize)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid blockSize: {0}, range is {1} to {2}", blockSize, minBlocksize, maxBlocksize);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if ((_error = WorkerImports.IX_Twist(_image._imagePointer, ProcessorId, blockSize, rotation)) != Result.Success)
            ErrorHandler.HandleError(this, _error);

            GC.KeepAlive(this);  
      }

      //Unsharpen
      public void Unsharpen(int intensity)
      {
         // This overload always uses UnsharpenFilter1.
         const UnsharpenFilter defaultFilter = UnsharpenFilter.UnsharpenFilter1;
         const int maxIntensityVal = 10, minIntensityVal = 1;

         SafetyChecks();

         if (intensity > maxIntensityVal || intensity < minIntensityVal)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid intensity: {0}, range is {1} to {2}", intensity, minIntensityVal, maxIntensityVal);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if ((_error = WorkerImports.IX_Unsharpen(_image._imagePointer, ProcessorId, intensity, defaultFilter)) != Result.Success)
                ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);  
      }
      public void Unsharpen(int intensity, UnsharpenFilter filter)
      {
         // Same intensity limits as the single-argument overload; filter is passed without checks.
         const int maxIntensityVal = 10, minIntensityVal = 1;

         SafetyChecks();

         if (intensity > maxIntensityVal || intensity < minIntensityVal)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid intensity: {0}, range is {1} to {2}", intensity, minIntensityVal, maxIntensityVal);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if ((_error = WorkerImports.IX_Unsharpen(_image._imagePointer, ProcessorId, intensity, filter)) != Result.Success)
            ErrorHandler.HandleError(this, _error);

            GC.KeepAlive(this);  
      }

      /// <summary>
      /// A non-null path is copied, closed and flattened into straight segments. Its points are
      /// sent one by one, truncated to whole pixels, and then the native region is built from them.
      /// For example, (10.7, 3.2) becomes (10, 3). A null path deletes the region and disables it.
      /// </summary>
      public void SetRegion(System.Drawing.Drawing2D.GraphicsPath region)
      {
         SafetyChecks();

            if (region != null)
            {
                // Works on a copy so that closing and flattening never change the caller's path,
                // and the caller may dispose theirs.
                // The old copy is disposed only after the new one is made from region, which is
                // that old copy when InitialUpdateProperties replays it.
                GraphicsPath copy = new GraphicsPath(region.PathPoints, region.PathTypes);
                if (this._region != null)
                    this._region.Dispose();
                this._region = copy;
                // CloseFigure joins the last figure back to its start, so the region outline ends
                // where it began.
                this._region.CloseFigure();
                // Flatten replaces curves with line segments, so a curved path yields many
                // straight points before truncation.
                this._region.Flatten();

                PointF[] pf = this._region.PathPoints;
                System.Drawing.Point point = new System.Drawing.Point();

                // Each point is sent as it comes, so neighbouring points that truncate to the same
                // pixel are sent more than once.
                foreach (PointF p in pf)
                {
                    point.X = (int)p.X;
                    point.Y = (int)p.Y;

                    // Points collect on the native side until IX_RgnCreate builds the region from
                    // them, so the whole loop has to finish first.
                    WorkerImports.IX_RgnAddPoint(this.ProcessorId, point.X, point.Y);

                }

                // The cached flag is set to true here without going through IX_SetRgnEnabled.
                this._bRgnEnabled = true;
                WorkerImports.IX_RgnCreate(this.ProcessorId);
            }
            else
            {
                // region is null here, so this clears the cached path.
                this._region = region;
                this._bRgnEnabled = false;
                WorkerImports.IX_RgnDelete(this.ProcessorId);
            }

            // The engine may change the area flag when a region is set, so the cached flag is read
            // back.
            WorkerImports.IX_GetIPArea(this.ProcessorId, out this._bAreaEnabled);

            GC.KeepAlive(this);  
        }

      //DeleteRegion
      public void DeleteRegion()
      {
         // Only the native region is deleted; _region and the enable flag keep their values.
         Result rc;

            // No SafetyChecks, so this can be called without an image; only the native Result is
            // checked.
            if ((rc = WorkerImports.IX_RgnDelete(this.ProcessorId)) != Result.Success)
            ErrorHandler.HandleError(this, rc);
            
            GC.KeepAlive(this);  
      }

      /// <summary>
      /// Coordinates are truncated to int. A zero width or height disables the area instead of
      /// setting it; for example, a width of 0.9 becomes 0 and turns the area off.
      /// </summary>
      public void SetArea(RectangleF boundingArea)
      {
         // No SafetyChecks, so no image is needed. The area is stored before the size test, so a
         // zero-size area is cached as well.
         _area = new Rectangle((int)boundingArea.X, (int)boundingArea.Y, (int)boundingArea.Width, (int)boundingArea.Height);

         // Both sides must be non-zero, and negative sizes pass this test. For example,
         // (0,0,100,50) enables the area and (0,0,100,0) disables it.
         if (_area.Width != 0 && _area.Height != 0)
                {
                    this._bAreaEnabled = true;
                    
                    // The enable flag and the rectangle travel together in one call.
                    WorkerImports.IX_Area(this.ProcessorId, this._bAreaEnabled, _area.X, _area.Y, _area.Width, _area.Height);                                                           
                }
                else
                {
                    this._bAreaEnabled = false;
                    // Only the flag is sent when disabling.
                    WorkerImports.IX_SetIPArea(this.ProcessorId, this._bAreaEnabled);                    
                }
            // Setting an area can change the region flag on the native side, so the cached flag is
            // refreshed.
            WorkerImports.IX_GetRgnEnabled(this.ProcessorId, out _bRgnEnabled);

            GC.KeepAlive(this);  
        }

      //instead of GetRgnEnabled
      [DefaultValue(DefaultRgnEnabledValue),
      DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden),
      Description("Gets and sets whether the region is enabled."),
      Browsable(false)]
      public bool EnableRegion
      {
         // Returns the cached flag without asking the engine; SetRegion, SetArea and EnableArea
         // keep it current.
         get
         {
            return this._bRgnEnabled;
         }
         // The region and area flags affect each other in the engine, so setting one refreshes the
         // cache of the other.
         set
        {
            // Cached first, so the value is kept for replay; the native call is made with whatever
            // ProcessorId currently holds.
            _bRgnEnabled = value;
            WorkerImports.IX_SetRgnEnabled(this.ProcessorId, value);
            
            WorkerImports.IX_GetIPArea(this.ProcessorId, out _bAreaEnabled);

            GC.KeepAlive(this);
        }
      }

      //instead of GetIpArea
      [DefaultValue(DefaultAreaEnabledValue),
      DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden),
      Description("Gets and sets whether the area is enabled."),
      Browsable(false)]
      public bool EnableArea
      {
         // Returns the cached flag; SetArea, EnableRegion and both SetRegion overloads refresh it
         // from the engine.
         get
         {
            return this._bAreaEnabled;
         }
         set
        {
            // Cached before the native call, and the region flag is read back right after, as in
            // EnableRegion.
            _bAreaEnabled = value;
            WorkerImports.IX_SetIPArea(this.ProcessorId, value);
            
            WorkerImports.IX_GetRgnEnabled(this.ProcessorId, out _bRgnEnabled);

            GC.KeepAlive(this);
        }
      }

      // ContrastMethod
      [DefaultValue(DefaultContrastMethodValue),
      DesignerSerializationVisibility(DesignerSerializationVisibility.Visible),
      Description("Gets and sets the contrast method to use."),
      Browsable(true)]
      public ContrastMethod ContrastMethod
      {
         // Returns the cached value, which is the value last set rather than one read back from
         // the engine.
         get
         {
            return _contrastMethod;
         }
         set
        {
            // Cached before the native call so the value can be replayed by
            // InitialUpdateProperties when set while detached.
            _contrastMethod = value;

            // While detached the value is only cached; InitialUpdateProperties sends it once
            // attached if it differs from the default.
            if (this.IsAttached)
            WorkerImports.IX_SetContrastMethod(this.ProcessorId, value);

            GC.KeepAlive(this);
        }
      }

      // LogPalette
      [DefaultValue(typeof(IntPtr), "Zero"),
      DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden),
      Description("Gets and sets the palette for use when the ColorDepth method is called."),
      Browsable(false)]
      public IntPtr LogPalette
      {
         // Returns the handle as last set; IntPtr.Zero until one is assigned.
         get
         {
            return _logPalette;
         }
         set
        {
            // The handle is passed to the engine as given. This component neither copies nor frees
            // it.
            _logPalette = value;

            // While detached the handle is only cached and is replayed after attachment.
            if (this.IsAttached)
                WorkerImports.IX_SetLogPaletteFile(this.ProcessorId, _logPalette);

            GC.KeepAlive(this);
        }
      }

        public void SetRegion(RectangleF boundingArea, RegionType regionType)
      {
         // The rectangle fields are filled from Right and Bottom, so the engine receives edge
         // coordinates here. For example, X=10, Width=20 gives width=30.
         ProcessorRect rect;
         
         rect.x = (int)boundingArea.X;
         rect.y = (int)boundingArea.Y;
         rect.width = (int)boundingArea.Right;
         rect.height = (int)boundingArea.Bottom;

         // regionType is passed with the rectangle. _region is left unchanged, so a later replay
         // uses the cached path, not this rectangle.
         WorkerImports.IX_RgnCreateFromRect(this.ProcessorId, rect, regionType);

            // Both flags are refreshed, since building a region can change either of them.
            WorkerImports.IX_GetRgnEnabled(this.ProcessorId, out _bRgnEnabled);
            WorkerImports.IX_GetIPArea(this.ProcessorId, out _bAreaEnabled);

            GC.KeepAlive(this);  
      }

      //BackgroundColor
      [Description("Gets and sets the background color."),
      DefaultValue(typeof(Color), "Black"), 
      DesignerSerializationVisibility(DesignerSerializationVisibility.Visible),
      Browsable(true)]
      public Color BackgroundColor
      {
         get
         {
            return _bkgroundColor;
         }
         // The colour is cached and sent as a Win32 COLORREF only while attached;
         // InitialUpdateProperties replays it later.
         set
        {
            // Cached first, so BackgroundColor returns the new value even while detached.
            _bkgroundColor = value;
            
            // While detached only the cached value changes; InitialUpdateProperties sends it if it
            // is not black.
            if(IsAttached)
                WorkerImports.IX_SetBackGroundColor(this.ProcessorId, ColorTranslator.ToWin32(value));

            GC.KeepAlive(this);  
        }
      }

      //Matrix
      public void Matrix(short[] nIPMatrixV, short nIPMatrixD, short nIPMatrixI)
      {
         // The kernel must be a 9-element array with lower bound 0 and upper bound 8. Bounds are
         // read before SafetyChecks, so a null array fails there before any other check.
         int minBound = nIPMatrixV.GetLowerBound(0);
         int maxBound = nIPMatrixV.GetUpperBound(0);

         SafetyChecks();

         // For example, nine values have bounds 0 and 8 and pass, while a ten-element array has
         // upper bound 9 and is rejected. nIPMatrixD and nIPMatrixI go to the engine without
         // checks.
         if (minBound != 0 || maxBound != 8) 
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid Array Bounds: {0} to {1}, range is 0 to 8", minBound , maxBound);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         //Call the Worker DLL
         if ((_error = WorkerImports.IX_Matrix(_image._imagePointer, ProcessorId, nIPMatrixV, nIPMatrixD, nIPMatrixI)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);  
      }

      //private helper method
      internal void CheckParameter(string propertyName, int value, int minValue, int maxValue)
      {
         // Unlike the other checks this throws directly instead of going through ErrorHandler.
         // Bounds are inclusive: with 0 and 255, both 0 and 255 pass.
         if (value < minValue || value > maxValue)
         {
            string valueMsg = string.Format(CultureInfo.CurrentUICulture,
               "Value should be greater than or equal to {0} and less than or equal to {1}",
               minValue, maxValue);
            throw new ArgumentOutOfRangeException(propertyName, valueMsg);
         }
      }

            
      //Binarize
      public void Binarize(BinarizeMode mode, int lowThreshold, int highThreshold, int gridAngle, int gridPitch, int eccentricity, int lceFactor, BinarizeBlur blur)
      {
         // The limits match the ranges noted on the backing fields, except that highThreshold is
         // bounded below by lowThreshold instead of 1.
         const int lceFactorMax = 255, lceFactorMin = 0,
            eccentricityMax = 255, eccentricityMin = -255,
            gridAngleMax = 360, gridAngleMin = 0,
            gridPitchMax = 32, gridPitchMin = 1,
            localThresholdMax = 255, localThresholdMin = 0;

         SafetyChecks();

         // Each value is stored right after its own check. If the error handler returns,
         // out-of-range values are still stored and still sent to the engine.
         _mode = mode;
         // Mode and blur are stored before any range check, so they change even when a later check
         // is reported.
         _blur = blur;
         if (lowThreshold < localThresholdMin || lowThreshold > localThresholdMax)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid lowThreshold: {0}, range is {1} to {2}", lowThreshold, localThresholdMin, localThresholdMax);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         _lowThreshold = lowThreshold;
         // The high threshold may not be below the low one. For example, low 100 and high 80 is
         // rejected; 100 and 100 is accepted.
         if (highThreshold < lowThreshold || highThreshold > localThresholdMax)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid highThreshold: {0}, range is {1} to {2}", highThreshold, lowThreshold, localThresholdMax);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         _highThreshold = highThreshold;
         if (lceFactor < lceFactorMin || lceFactor > lceFactorMax)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid lceFactor: {0}, range is {1} to {2}", lceFactor, lceFactorMin, lceFactorMax);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }
         
         _lceFactor = lceFactor;
         if (gridAngle < gridAngleMin || gridAngle > gridAngleMax)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid gridAngle: {0}, range is {1} to {2}", gridAngle, gridAngleMin, gridAngleMax);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         _gridAngle = gridAngle;
         if (gridPitch < gridPitchMin || gridPitch > gridPitchMax)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid gridPitch: {0}, range is {1} to {2}", gridPitch, gridPitchMin, gridPitchMax);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         _gridPitch = gridPitch;
         if (eccentricity < eccentricityMin || eccentricity > eccentricityMax)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid eccentricity: {0}, range is {1} to {2}", eccentricity, eccentricityMin, eccentricityMax);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         _eccentricity = eccentricity;
         // The arguments, not the fields, are sent; at this point both hold the same values.
         if ((_error = WorkerImports.IX_Binarize(_image._imagePointer, ProcessorId, mode, lowThreshold, highThreshold, gridAngle, gridPitch, eccentricity, lceFactor, blur)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);  
            }
      
        //instead of Auto_Binarize
      public void AutoBinarize()
      {
         SafetyChecks();

         // The engine writes the parameters it chose straight into the fields, so the Binarize*
         // properties report them afterwards.
         if ((_error = WorkerImports.IX_AutoBinarize(_image._imagePointer, ProcessorId, out _mode, out _lowThreshold, out _highThreshold, out _gridAngle,
            out _gridPitch, out _eccentricity, out _lceFactor, out _blur)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);  
      }
      
      //AutoBinarize2
      public void AutoBinarize2()
      {
         // Takes no parameters and returns nothing, so only SafetyChecks precede the native call.
         SafetyChecks();

         // Unlike AutoBinarize, this does not update the Binarize* properties.
         if ((_error = WorkerImports.IX_AutoBinarize2(_image._imagePointer, ProcessorId)) != Result.Success)
            ErrorHandler.HandleError(this, _error);

            GC.KeepAlive(this);  
        }

      //BinarizeMode
      [Description("Gets the binarize mode used in AutoBinarize or Binarize."), 
      Browsable(false)]
      public BinarizeMode BinarizeMode
      {
         // Reports the value last stored by Binarize or written by AutoBinarize; before either
         // runs it is the enum's zero value.
         get
         {
            return _mode;
         }
      }

      //BinarizeLowThreshold
      [Description("Gets the low threshold value set by the AutoBinarize or Binarize methods."),
         Browsable(false)]
      public int BinarizeLowThreshold
      {
         // 0 until Binarize or AutoBinarize stores a value.
         get
         {
            return _lowThreshold;
         }
      }

      //BinarizeHighThreshold
      [Description("Gets the high threshold value set by the AutoBinarize or Binarize methods."),
      Browsable(false)]
      public int BinarizeHighThreshold
      {
         // Starts at 1, the field's initial value, until a binarize call stores another.
         get
         {
            return _highThreshold;
         }
      }

      //BinarizeGridAngle
      [Description("Gets the grid angle value set by the AutoBinarize or Binarize methods."), 
      Browsable(false)]
      public int BinarizeGridAngle
      {
         // 0 until Binarize or AutoBinarize stores a value.
         get
         {
            return _gridAngle;
         }
      }

      //BinarizeGridPitch
      [Browsable(false),
      Description("Gets the grid pitch value set by the AutoBinarize or Binarize methods.")]
      public int BinarizeGridPitch
      {
         // Starts at 1, the field's initial value, inside the 1 to 32 range Binarize accepts.
         get
         {
            return _gridPitch;
         }
      }

        
      //BinarizeEccentricity
      [Browsable(false),
      Description("Gets the eccentricity value set by the AutoBinarize or Binarize methods.")]
      public int BinarizeEccentricity
      {
         // 0 until Binarize or AutoBinarize stores a value.
         get
         {
            return _eccentricity;
         }
      }

      //BinarizeLceFactor
      [Browsable(false),
      Description("Gets the local contrast enhancement factor set by AutoBinarize or Binarize methods.")]
      public int BinarizeLceFactor
      {
         // 0 until Binarize or AutoBinarize stores a value.
         get
         {
            return _lceFactor;
         }
      }

      //BinarizeBlur
      [Description("Gets the blur value set by the AutoBinarize or Binarize methods."), 
      Browsable(false)]
      public BinarizeBlur BinarizeBlur
      {
         // Returns the enum's zero value until Binarize or AutoBinarize stores one.
         get
         {
            return _blur; 
        }
      }

      //ColorSeparation
        public void ColorSeparation(SeparationType enumIPSeparationType , out IntPtr hPlane1, out IntPtr hPlane2, out IntPtr hPlane3, out IntPtr hPlane4)
      {
         // The four handles go back to the caller as the engine produced them. This overload frees
         // none of them; the Bitmap overload releases each with IX_DisposeGDIResource after
         // copying it.
         SafetyChecks();

         if ((_error = WorkerImports.IX_ColorSeparation(_image._imagePointer, ProcessorId, enumIPSeparationType, out hPlane1, out hPlane2, out hPlane3, out hPlane4)) != Result.Success)
            ErrorHandler.HandleError(this, _error);

         GC.KeepAlive(this);
      }

        /// <summary>
        /// Each plane handle is copied into a managed Bitmap and then freed, so the caller owns
        /// only the Bitmaps. A fourth plane exists only for Rgba and Cmyk; otherwise bitmap4 is
        /// null and hPlane4 is neither read nor freed.
        /// </summary>
        public void ColorSeparation(SeparationType enumIPSeparationType, out Bitmap bitmap1, out Bitmap bitmap2, out Bitmap bitmap3, out Bitmap bitmap4)
        {
            IntPtr hPlane1, hPlane2, hPlane3, hPlane4;

            // Goes through the handle overload, which runs SafetyChecks and reports native
            // failures.
            this.ColorSeparation(enumIPSeparationType, out hPlane1, out hPlane2, out hPlane3, out hPlane4);

            // FromHbitmap copies the GDI bitmap into a managed Bitmap, which is why the handle can
            // be freed right after.
            bitmap1 = System.Drawing.Image.FromHbitmap(hPlane1);
            WorkerImports.IX_DisposeGDIResource(hPlane1);

            bitmap2 = System.Drawing.Image.FromHbitmap(hPlane2);
            WorkerImports.IX_DisposeGDIResource(hPlane2);

            bitmap3 = System.Drawing.Image.FromHbitmap(hPlane3);
            WorkerImports.IX_DisposeGDIResource(hPlane3);

            // For example, Rgba or Cmyk yields four bitmaps, and any other type yields three with
            // bitmap4 null.
            if (enumIPSeparationType == SeparationType.Rgba || enumIPSeparationType == SeparationType.Cmyk)
            {
                bitmap4 = System.Drawing.Image.FromHbitmap(hPlane4);
                WorkerImports.IX_DisposeGDIResource(hPlane4);
            }
            else
                bitmap4 = null;

            GC.KeepAlive(this);
        }

      
      //ColorJoin
      public void ColorJoin(JoinType nJoinType, IntPtr hPlane1, IntPtr hPlane2, IntPtr hPlane3, IntPtr hPlane4)
      {
         // Three planes are always required; a fourth is required only for Cmyk and Argb joins.
         SafetyChecks();

         // Each zero handle is reported on its own; nothing here checks that the handles refer to
         // bitmaps of matching size.
         if (hPlane1 == IntPtr.Zero)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid parameter hPlane1: {0}", hPlane1);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }
         if (hPlane2 == IntPtr.Zero)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid parameter hPlane2: {0}", hPlane2);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }
         if (hPlane3 == IntPtr.Zero)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid parameter hPlane3: {0}", hPlane3);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }
         if (hPlane4 == IntPtr.Zero)
         { 
            // For example, a three-plane join with hPlane4 zero passes, while a Cmyk join with
            // hPlane4 zero is reported.
            if ((nJoinType == JoinType.Cmyk) || (nJoinType == JoinType.Argb))
            {
                errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid parameter hPlane4: {0}", hPlane4); 
               ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
            }
         }

         // hPlane4 is passed even for three-plane joins. The handles stay the caller's, and
         // nothing here frees them.
         if ((_error = WorkerImports.IX_ColorJoinHandle(_image._imagePointer, ProcessorId, nJoinType, hPlane1, hPlane2, hPlane3, hPlane4)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);  
      }

        /// <summary>
        /// All planes must be 8bpp indexed and the same size as bitmap1. bitmap4 is read only for
        /// Argb and Cmyk, so it may be null for other join types.
        /// </summary>
        public void ColorJoin(JoinType nJoinType, Bitmap bitmap1, Bitmap bitmap2, Bitmap bitmap3, Bitmap bitmap4)
        {
            // Stays IntPtr.Zero for joins without a fourth plane and is passed that way to the
            // engine.
            IntPtr pPlane4 = IntPtr.Zero;
            SafetyChecks();

            if (bitmap1.PixelFormat != PixelFormat.Format8bppIndexed)
            {
                errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid bitmap1 PixelFormat: {0}, should be: {1}", bitmap1.PixelFormat, PixelFormat.Format8bppIndexed);
                ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
            }

            if (bitmap2.PixelFormat != PixelFormat.Format8bppIndexed)
            {
                errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid bitmap2 PixelFormat: {0}, should be: {1}", bitmap2.PixelFormat, PixelFormat.Format8bppIndexed);
                ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
            }
            if (bitmap3.PixelFormat != PixelFormat.Format8bppIndexed)
            {
                errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid bitmap3 PixelFormat: {0}, should be: {1}", bitmap3.PixelFormat, PixelFormat.Format8bppIndexed);
                ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
            }

            // Widths are compared pairwise, first with second and second with third, which
            // together make all three equal.
            if (bitmap1.Width != bitmap2.Width || bitmap2.Width != bitmap3.Width)
            {
                errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid,  Widths are not equal: {0}, {1}, {2}", bitmap1.Width, bitmap2.Width, bitmap3.Width);
                ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
            }

            if (bitmap1.Height != bitmap2.Height || bitmap2.Height != bitmap3.Height)
            {
                errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid,  Heights are not equal: {0}, {1}, {2}", bitmap1.Height, bitmap2.Height, bitmap3.Height);
                ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
            }
            if (nJoinType == JoinType.Argb || nJoinType == JoinType.Cmyk)
            {
                if (bitmap4.PixelFormat != PixelFormat.Format8bppIndexed)
                {
                    errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid bitmap4 PixelFormat: {0}, should be: {1}", bitmap4.PixelFormat, PixelFormat.Format8bppIndexed);
                    ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
                }

                if (bitmap1.Width != bitmap4.Width || bitmap1.Height != bitmap4.Height)
                {
                    errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid,  Width or Heights are not equal: {0}, {1}, {2}, {3}", bitmap1.Width, bitmap4.Width, bitmap1.Height, bitmap4.Height);
                    ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
                }
            }

            BitmapData imgdata4 = null;

            // The locked data of bitmap1 gives the width, height and stride for all planes, so the
            // equal-size checks above are what make the other buffers match.
            Rectangle rect = new Rectangle(0, 0, bitmap1.Width, bitmap1.Height);
            // The planes stay locked until the native call returns, so each Scan0 buffer stays
            // valid while the engine reads it.
            BitmapData imgdata1 = bitmap1.LockBits(rect, ImageLockMode.ReadWrite, PixelFormat.Format8bppIndexed);
            IntPtr pPlane1 = imgdata1.Scan0;
            BitmapData imgdata2 = bitmap2.LockBits(rect, ImageLockMode.ReadWrite, PixelFormat.Format8bppIndexed);
            IntPtr pPlane2 = imgdata2.Scan0;
            BitmapData imgdata3 = bitmap3.LockBits(rect, ImageLockMode.ReadWrite, PixelFormat.Format8bppIndexed);
            IntPtr pPlane3 = imgdata3.Scan0;

            if (nJoinType == JoinType.Argb || nJoinType == JoinType.Cmyk)
            {
                imgdata4 = bitmap4.LockBits(rect, ImageLockMode.ReadWrite, PixelFormat.Format8bppIndexed);
                pPlane4 = imgdata4.Scan0;
            }

            // On failure, the bits are unlocked before the error is reported, so the bitmaps are
            // released even if the handler throws.
            if ((_error = WorkerImports.IX_ColorJoin(_image._imagePointer, ProcessorId, nJoinType, imgdata1.Width, imgdata1.Height, imgdata1.Stride, pPlane1, pPlane2, pPlane3, pPlane4)) != Result.Success)
            {
                bitmap1.UnlockBits(imgdata1);
                bitmap2.UnlockBits(imgdata2);
                bitmap3.UnlockBits(imgdata3);
                if (nJoinType == JoinType.Argb || nJoinType == JoinType.Cmyk)
                {
                    bitmap4.UnlockBits(imgdata4);
                }
                ErrorHandler.HandleError(this, _error);
            }

            // If the handler returned after a failure, these unlocks run a second time on the same
            // data.
            bitmap1.UnlockBits(imgdata1);
            bitmap2.UnlockBits(imgdata2);
            bitmap3.UnlockBits(imgdata3);
            if (nJoinType == JoinType.Argb || nJoinType == JoinType.Cmyk)
            {
                bitmap4.UnlockBits(imgdata4);
            }
            GC.KeepAlive(this);
        }

      //RotationAngle
      [Browsable(false)]
      public double RotationAngle
      {
         // This reads a result of a previous operation from the engine for the current image. The
         // properties below work the same way.
         get
         {
            SafetyChecks();

            double value;
            Result rc;
            // The value is read fresh on each access, so the getter needs an attached workspace
            // and an assigned image.
            if ((rc = WorkerImports.IX_GetIPRotationAngle(_image._imagePointer, ProcessorId, out value)) != Result.Success)
               ErrorHandler.HandleError(this, rc);

            GC.KeepAlive(this);
            return value;
        }
      }

      //Confidence
      [Browsable(false)]
      public short Confidence
      {
         get
         {
            SafetyChecks();

            short value;
            Result rc;
            // Read from the engine on each access; nothing is cached.
            if ((rc = WorkerImports.IX_GetIPConfidence(_image._imagePointer, ProcessorId, out value)) != Result.Success)
               ErrorHandler.HandleError(this, rc);
            
            GC.KeepAlive(this);
            return value;
        }
      }

      //Variation
      [Browsable(false)]
      public short Variation
      {
         get
         {
            SafetyChecks();

            short value;
            Result rc;
            // Read from the engine on each access; nothing is cached.
            if ((rc = WorkerImports.IX_GetIPVariation(_image._imagePointer, ProcessorId, out value)) != Result.Success)
               ErrorHandler.HandleError(this, rc);

            GC.KeepAlive(this);
            return value;
        }
      }

      //ImageWasModified
      [Browsable(false)]
      public bool ImageWasModified
      {
         get
         {
            SafetyChecks();

            bool value;
            Result rc;
            // Read from the engine on each access; a failure is reported and the out value is
            // returned as received.
            if ((rc = WorkerImports.IX_GetIPImageWasModified(_image._imagePointer, ProcessorId, out value)) != Result.Success)
               ErrorHandler.HandleError(this, rc);
            
            GC.KeepAlive(this);
            return value;
        }
      }

      //IPCountLines
      [Browsable(false)]
      public int CountOfLinesFound
      {
         get
         {
            SafetyChecks();

            int value;
            Result rc;
            // Read from the engine on each access; nothing is cached.
            if ((rc = WorkerImports.IX_GetIPCountOfLinesFound(_image._imagePointer, ProcessorId, out value)) != Result.Success)
               ErrorHandler.HandleError(this, rc);

            GC.KeepAlive(this);
            return value;
        }
      }

      //IPCountObjects
      [Browsable(false)]
      public int CountOfObjectsFound
      {
         get
         {
            SafetyChecks();

            int value;
            Result rc;
            // Read from the engine on each access; nothing is cached.
            if ((rc = WorkerImports.IX_GetIPCountOfObjectsFound(_image._imagePointer, ProcessorId, out value)) != Result.Success)
               ErrorHandler.HandleError(this, rc);

            GC.KeepAlive(this);
            return value;
        }
      }

      //IPCountSpecks
      [Browsable(false)]
      public int CountOfSpecsFound
      {
         get
         {
            SafetyChecks();

            int value;
            Result rc;
            // Read from the engine on each access; nothing is cached.
            if ((rc = WorkerImports.IX_GetIPCountOfSpecsFound(_image._imagePointer, ProcessorId, out value)) != Result.Success)
               ErrorHandler.HandleError(this, rc);

            GC.KeepAlive(this);
            return value;
        }
      }

      //IPCheckBlankPage
      [Browsable(false)]
      public bool BlankPageDetected
      {
         get
         {
            SafetyChecks();

            bool value;
            Result rc;
            // Read from the engine on each access; nothing is cached.
            if ((rc = WorkerImports.IX_GetIPBlankPageDetected(_image._imagePointer, ProcessorId, out value)) != Result.Success)
               ErrorHandler.HandleError(this, rc);
            
            GC.KeepAlive(this);
            return value;
        }
      } 

      //DocumentDeskew
      [Obsolete]
      public void DocumentDeskew(double MinimumAngle, short MinimumConfidence, int PadColor, bool MaintainOriginalSize, short Quality)
      {
         // The integer pad colour goes to the engine unchecked; only the angle (0 to 5),
         // confidence (0 to 100) and quality (1 to 100) are validated.
         const double maxAngle = 5, minAngle = 0;
         const short minConfidence = 0, maxConfidence = 100;
         const short minQ = 1, maxQ = 100;

         SafetyChecks();

         // Here confidence is checked first; the Color overload checks the same three ranges,
         // starting with the angle.
         if (MinimumConfidence > maxConfidence || MinimumConfidence < minConfidence)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid MinimumConfidence: {0}, range is {1} to {2}", MinimumConfidence, minConfidence, maxConfidence);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if (Quality > maxQ || Quality < minQ)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid Quality: {0}, range is {1} to {2}", Quality, minQ, maxQ);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if (MinimumAngle < minAngle || MinimumAngle > maxAngle)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid MinimumAngle: {0}, range is {1} to {2}", MinimumAngle, minAngle, maxAngle);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if ((_error = WorkerImports.IX_DocumentDeskew(_image._imagePointer, ProcessorId, MinimumAngle, MinimumConfidence, PadColor, MaintainOriginalSize, Quality)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);  
      }

      public void DocumentDeskew(double MinimumAngle, short MinimumConfidence, Color PadColor, bool MaintainOriginalSize, short Quality)
      {
            // Here SafetyChecks runs first and each limit is declared beside its check, so reports
            // come in the order angle, confidence, colour, quality.
            SafetyChecks();

            const double maxAngle = 5, minAngle = 0;

            if (MinimumAngle < minAngle || MinimumAngle > maxAngle)
            {
                errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid MinimumAngle: {0}, range is {1} to {2}", MinimumAngle, minAngle, maxAngle);
                ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
            }
            const short minConfidence = 0, maxConfidence = 100;

            if (MinimumConfidence > maxConfidence || MinimumConfidence < minConfidence)
            {
                errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid MinimumConfidence: {0}, range is {1} to {2}", MinimumConfidence, minConfidence, maxConfidence);
                ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
            }
            // Only pure White or Black is accepted. The comparison is Color equality, so a colour
            // with the same ARGB value but a different name does not match.
            if (PadColor != Color.White && PadColor != Color.Black)
            {
                errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid Color: {0}, valid values are only {1} and {2}", PadColor.ToString(), Color.White.ToString(), Color.Black.ToString());
                ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
            }

            const short minQ = 1, maxQ = 100;

            if (Quality > maxQ || Quality < minQ)
            {
                errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid Quality: {0}, range is {1} to {2}", Quality, minQ, maxQ);
                ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
            }

            // Black maps to 0. White is the only other accepted colour.
            int padColor = 0; // defaults to Black

            // A colour that was reported but let through by a returning HandleError also ends up
            // as 0.
            if (PadColor == Color.White)
                padColor = int.MaxValue; // white

            if ((_error = WorkerImports.IX_DocumentDeskew(_image._imagePointer, ProcessorId, MinimumAngle, MinimumConfidence, padColor, MaintainOriginalSize, Quality)) != Result.Success)
            {
                ErrorHandler.HandleError(this, _error);
            }

            GC.KeepAlive(this);
        }

      //DocumentDespeckle
      public void DocumentDespeckle(short SpeckWidth, short SpeckHeight)
      {
         // Width and height each run 0 to 100 and are checked independently.
         const short maxSize = 100, minSize = 0;

         SafetyChecks();

         if (SpeckWidth > maxSize || SpeckWidth < minSize)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid SpeckWidth: {0}, range is {1} to {2}", SpeckWidth, minSize, maxSize);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if (SpeckHeight > maxSize || SpeckHeight < minSize)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid SpeckHeight: {0}, range is {1} to {2}", SpeckHeight, minSize, maxSize);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if ((_error = WorkerImports.IX_DocumentDespeckle(_image._imagePointer, ProcessorId, SpeckWidth, SpeckHeight)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);  
      }

      //DocumentLineRemoval
      public void DocumentLineRemoval(int MinLength, short MaxThickness, double MinAspectRatio, short MaxGap, short MaxCharRepairSize)
      {
         // Minimum length runs from 26 to 20000, thickness from 1 to 50, gap from 0 to 20, repair
         // size from 0 to 100, and aspect ratio from 1 to 1000.
         const int maxLength = 20000, minLength = 26;

         SafetyChecks();

         // Checks run in the order length, thickness, gap, repair size, aspect ratio, while the
         // arguments go to the engine in signature order.
         if (MinLength > maxLength || MinLength < minLength)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid MinLength: {0}, range is {1} to {2}", MinLength, minLength, maxLength);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         const int maxThickness = 50, minThickness = 1;

         if (MaxThickness > maxThickness || MaxThickness < minThickness)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid MaxThickness: {0}, range is {1} to {2}", MaxThickness, minThickness, maxThickness);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         const int maxGap = 20, minGap = 0;

         if (MaxGap > maxGap || MaxGap < minGap)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid MaxGap: {0}, range is {1} to {2}", MaxGap, minGap, maxGap);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         const int maxChar = 100, minChar = 0;

         if (MaxCharRepairSize > maxChar || MaxCharRepairSize < minChar)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid MaxCharRepairSize: {0}, range is {1} to {2}", MaxCharRepairSize, minChar, maxChar);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         const double maxAspect = 1000, minAspect = 1;

         if (MinAspectRatio < minAspect || MinAspectRatio > maxAspect)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid MinAspectRatio: {0}, range is {1} to {2}", MinAspectRatio, minAspect, maxAspect);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if ((_error = WorkerImports.IX_DocumentLineRemoval(_image._imagePointer, ProcessorId, MinLength, MaxThickness, MinAspectRatio, MaxGap, MaxCharRepairSize)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);  
      }

      //DocumentDilate
      public void DocumentDilate(short Amount, EnhancementDirection Direction)
      {
         // Amount runs 1 to 500; Direction is passed without checks.
         const short maxAmount = 500, minAmount = 1;

         SafetyChecks();

         if (Amount > maxAmount || Amount < minAmount)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid Amount: {0}, range is {1} to {2}", Amount, minAmount, maxAmount);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if ((_error = WorkerImports.IX_DocumentDilate(_image._imagePointer, ProcessorId, Amount, Direction)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);  
      }

      //DocumentErode
      public void DocumentErode(short Amount, EnhancementDirection Direction)
      {
         // Same limits as DocumentDilate.
         const short maxAmount = 500, minAmount = 1;

         SafetyChecks();

         if (Amount > maxAmount || Amount < minAmount)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid Amount: {0}, range is {1} to {2}", Amount, minAmount, maxAmount);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if ((_error = WorkerImports.IX_DocumentErode(_image._imagePointer, ProcessorId, Amount, Direction)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);  
      }

      //DocumentZoomSmooth
      public void DocumentZoomSmooth()
      {
         // Takes no parameters, so only SafetyChecks precede the native call.
         SafetyChecks();
            
            if ((_error = WorkerImports.IX_DocumentZoomSmooth(_image._imagePointer, ProcessorId)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);  
      }

      //DocumentShear
      public void DocumentShear(double ShearAngle, int PadColor, ShearType ShearType)
      {
         // Angle runs -70 to 70 inclusive. PadColor and ShearType pass unchecked, PadColor as a
         // raw int.
         const double maxShearAngle = 70, minShearAngle = -70;

         SafetyChecks();

         if (ShearAngle < minShearAngle || ShearAngle > maxShearAngle)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid ShearAngle: {0}, range is {1} to {2}", ShearAngle, minShearAngle, maxShearAngle);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if ((_error = WorkerImports.IX_DocumentShear(_image._imagePointer, ProcessorId, ShearAngle, PadColor, ShearType)) != Result.Success)
            ErrorHandler.HandleError(this, _error);

            GC.KeepAlive(this);  
      }

      //DocumentBlobRemoval
      public void DocumentBlobRemoval(Rectangle Area, int MinPixelCount, int MaxPixelCount, short MinDensity)
      {
         // Both pixel counts must be at least 1; their order is not checked here, and the Area
         // rectangle goes to the engine unchecked.
         const int maxPixelCount = int.MaxValue, minPixelCount = 1;

         SafetyChecks();

         // For example, 0 fails and 1 passes for either pixel count.
         if (MinPixelCount > maxPixelCount || MinPixelCount < minPixelCount)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid MinPixelCount: {0}, range is {1} to {2}", MinPixelCount, minPixelCount, maxPixelCount);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if (MaxPixelCount > maxPixelCount || MaxPixelCount < minPixelCount)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid MaxPixelCount: {0}, range is {1} to {2}", MaxPixelCount, minPixelCount, maxPixelCount);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         const short maxDensity = 100, minDensity = 0;

         if (MinDensity > maxDensity || MinDensity < minDensity)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid MinDensity: {0}, range is {1} to {2}", MinDensity, minDensity, maxDensity);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if ((_error = WorkerImports.IX_DocumentBlobRemoval(_image._imagePointer, ProcessorId, Area, MinPixelCount, MaxPixelCount, MinDensity)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);  
      }

      //DocumentBlankPageDetect
      public void DocumentBlankPageDetect(int Margin, int MinObjectDimension, int GapFill, bool IgnoreBorder)
      {
         // Margin and GapFill may be 0; the minimum object size must be at least 1.
         const int maxMargin = int.MaxValue, minMargin = 0;

         SafetyChecks();

         if (Margin > maxMargin || Margin < minMargin)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid Margin: {0}, range is {1} to {2}", Margin, minMargin, maxMargin);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if (GapFill > maxMargin || GapFill < minMargin)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid GapFill: {0}, range is {1} to {2}", GapFill, minMargin, maxMargin);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         const int maxDimension = int.MaxValue, minDimension = 1;

         if (MinObjectDimension > maxDimension || MinObjectDimension < minDimension) 
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid MinObjectDimension: {0}, range is {1} to {2}", MinObjectDimension, minDimension, maxDimension);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if ((_error = WorkerImports.IX_DocumentBlankPageDetect(_image._imagePointer, ProcessorId, Margin, MinObjectDimension, GapFill, IgnoreBorder)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);  
      }

      //DocumentBorderCrop
      public void DocumentBorderCrop()
      {
         // Takes no parameters, so only SafetyChecks precede the native call.
         SafetyChecks();

            if ((_error = WorkerImports.IX_DocumentBorderCrop(_image._imagePointer, ProcessorId)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);
        }

      //AdjustColorBalance
      public void AdjustColorBalance(short color, short red, short green, short blue)
      {
         // color runs 0 to 100, while red, green and blue run -100 to 100; each is reported
         // separately.
         SafetyChecks();

         const short minColor = 0, maxColor = 100;

         if (color > maxColor || color < minColor)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid color: {0}, range is {1} to {2}",color, minColor, maxColor);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }
                        
         const short minRB = -100, maxRB = 100;

         if (red > maxRB || red < minRB)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid red: {0}, range is {1} to {2}",red, minRB, maxRB);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if (green > maxRB || green < minRB)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid green: {0}, range is {1} to {2}",green, minRB, maxRB);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }
         
        if (blue > maxRB || blue < minRB)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid blue: {0}, range is {1} to {2}",blue, minRB, maxRB);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if ((_error = WorkerImports.IX_AdjustColorBalance(_image._imagePointer, ProcessorId, color, red, green, blue)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);  
      }

      //AdjustLightness
      public void AdjustLightness(short shadows, short highlights)
      {
         // Shadows and highlights both run 0 to 100 and are checked independently.
         SafetyChecks();

         const short minShadow = 0, maxShadow = 100;

            if (shadows > maxShadow || shadows < minShadow)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid shadows: {0}, range is {1} to {2}", shadows, minShadow, maxShadow);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }
                
         const short minHighlight = 0, maxHighlight = 100;

         if (highlights > maxHighlight || highlights < minHighlight)
         {
            errmsg = string.Format(CultureInfo.CurrentUICulture, "Invalid highlights: {0}, range is {1} to {2}", highlights, minHighlight, maxHighlight);
            ErrorHandler.HandleError(this, Result.ErrorInvalidOption, errmsg, new ArgumentException(errmsg));
         }

         if ((_error = WorkerImports.IX_AdjustLightness(_image._imagePointer, ProcessorId, shadows, highlights)) != Result.Success)
            ErrorHandler.HandleError(this, _error);

            GC.KeepAlive(this);  
      }

      //AutoColorBalance
      public void AutoColorBalance()
      {
         // Takes no parameters, so only SafetyChecks precede the native call.
         SafetyChecks();

            if ((_error = WorkerImports.IX_AutoColorBalance(_image._imagePointer, ProcessorId)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);
        }

      //AutoLightness
      public void AutoLightness()
      {
         // Takes no parameters, so only SafetyChecks precede the native call.
         SafetyChecks();

            if ((_error = WorkerImports.IX_AutoLightness(_image._imagePointer, ProcessorId)) != Result.Success)
            ErrorHandler.HandleError(this, _error);
            
            GC.KeepAlive(this);  
      }

      // AlphaAdd
      public void AlphaAdd(IntPtr hPlane)
      {			  
            // The handle is neither validated nor freed here; it stays the caller's.
            SafetyChecks();
            
            if ((_error = WorkerImports.IX_AlphaAddHandle(_image._imagePointer, ProcessorId, hPlane)) != Result.Success)
                ErrorHandler.HandleError(this, _error);
                    GC.KeepAlive(this);
      }

      /// <summary>
      /// The plane must be 8bpp indexed; otherwise ErrorInvalidFormat is reported and nothing is
      /// locked.
      /// </summary>
      public void AlphaAdd(Bitmap Plane)
      {
         SafetyChecks();

            if (Plane.PixelFormat != PixelFormat.Format8bppIndexed)
            {
                ErrorHandler.HandleError(this, Result.ErrorInvalidFormat);
            }
            else
            {
                Rectangle rect = new Rectangle(0, 0, Plane.Width, Plane.Height);
                // Locked in the plane's own format, which the check above has established as 8bpp
                // indexed.
                BitmapData imgdata = Plane.LockBits(rect, ImageLockMode.ReadWrite, Plane.PixelFormat);

                // On failure, the bits are unlocked before the error is reported, so the bitmap is
                // released even if the handler throws.
                if ((_error = WorkerImports.IX_AlphaAdd(_image._imagePointer, ProcessorId, Plane.Width, Plane.Height,
                                                         imgdata.Stride, imgdata.Scan0)) != Result.Success)
                {
                    Plane.UnlockBits(imgdata);
                    ErrorHandler.HandleError(this, _error);
                }
                Plane.UnlockBits(imgdata);
            }
            GC.KeepAlive(this);
        }

      /// <summary>
      /// hPlane is set by the engine and handed to the caller, who then owns it.
      /// </summary>
      public void AlphaBitmapReturn(out IntPtr hPlane)
      {
            SafetyChecks();
            // The engine also returns a palette handle, which this overload frees because only the
            // plane handle is given to the caller.
            IntPtr hPal;
			
            if ((_error = WorkerImports.IX_AlphaBitmapReturn(_image._imagePointer, ProcessorId, out hPlane, out hPal)) != Result.Success)
                ErrorHandler.HandleError(this, _error);
			
            WorkerImports.IX_DisposeGDIResource(hPal);
            GC.KeepAlive(this);  
      }

      public void AlphaBitmapReturn(out Bitmap ReturnBitmap)
      {
         SafetyChecks();

            IntPtr hPlane, hPal;
            
            // If this fails and HandleError returns, the handles are still used below exactly as
            // received.
            if ((_error = WorkerImports.IX_AlphaBitmapReturn(_image._imagePointer, ProcessorId, out hPlane, out hPal)) != Result.Success)
                ErrorHandler.HandleError(this, _error);


            // The bitmap is built from the plane and its palette, after which both native handles
            // are freed; the caller owns only the Bitmap.
            ReturnBitmap = System.Drawing.Image.FromHbitmap(hPlane, hPal);

            WorkerImports.IX_DisposeGDIResource(hPlane);
            WorkerImports.IX_DisposeGDIResource(hPal);

            GC.KeepAlive(this);
        }

      /// <summary>
      /// Takes no parameters, so only SafetyChecks precede the native call.
      /// </summary>
      public void AlphaRemove()
      {
         SafetyChecks();

            if ((_error = WorkerImports.IX_AlphaRemove(_image._imagePointer, ProcessorId)) != Result.Success)
                ErrorHandler.HandleError(this, _error);

            GC.KeepAlive(this);
        }

      /// <summary>
      /// x and y go to the engine unchecked; the byte type alone limits the alpha value to 0 to
      /// 255.
      /// </summary>
      public void AlphaSet(int x, int y, byte AlphaValue)
      {
         SafetyChecks();

            if ((_error = WorkerImports.IX_AlphaSet(_image._imagePointer, ProcessorId, x, y, AlphaValue)) != Result.Success)
                ErrorHandler.HandleError(this, _error);

            GC.KeepAlive(this);
        }

      /// <summary>
      /// The alpha value comes back through the out parameter; x and y are not checked here.
      /// </summary>
      public void AlphaGet(int x, int y, out byte pAlphaValue)
      {
         SafetyChecks();

            if ((_error = WorkerImports.IX_AlphaGet(_image._imagePointer, ProcessorId, x, y, out pAlphaValue)) != Result.Success)
                ErrorHandler.HandleError(this, _error);

            GC.KeepAlive(this);

        }

      /// <summary>
      /// Takes no parameters, so only SafetyChecks precede the native call.
      /// </summary>
      public void AlphaInvert()
      {
         SafetyChecks();

            if ((_error = WorkerImports.IX_AlphaInvert(_image._imagePointer, ProcessorId)) != Result.Success)
                ErrorHandler.HandleError(this, _error);

            GC.KeepAlive(this);
        }

      /// <summary>
      /// The byte type limits the fill value to 0 to 255, so no range check is needed.
      /// </summary>
      public void AlphaFill(byte AlphaValue)
      {
         SafetyChecks();

            if ((_error = WorkerImports.IX_AlphaFill(_image._imagePointer, ProcessorId, AlphaValue)) != Result.Success)
                ErrorHandler.HandleError(this, _error);

            GC.KeepAlive(this);
        }

      //AlphaFlatten
      [Obsolete]
      public void AlphaFlatten(int clrColor)
      {
         // The int colour goes to the engine without conversion.
         SafetyChecks();

            if ((_error = WorkerImports.IX_AlphaFlatten(_image._imagePointer, ProcessorId, clrColor)) != Result.Success)
                ErrorHandler.HandleError(this, _error);

            GC.KeepAlive(this);
        }

      public void AlphaFlatten(Color color)
      {
         SafetyChecks();

            // The colour is converted with ToOle; the obsolete overload passes its int to the
            // engine unchanged.
            if ((_error = WorkerImports.IX_AlphaFlatten(_image._imagePointer, ProcessorId, ColorTranslator.ToOle(color))) != Result.Success)
                ErrorHandler.HandleError(this, _error);

            GC.KeepAlive(this);
        }

   }
}
