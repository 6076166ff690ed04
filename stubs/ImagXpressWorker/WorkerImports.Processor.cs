// Stand-in for the native imaging engine behind part 001 (Drarivan.ImagXpressSdk): its processors.
// A processor keeps its settings (progress, area, region, contrast method, background colour,
// palette) in a table keyed by the id handed out. The image operations below are declared so the
// part builds and return success, leaving the pixels as they are; doing them is the next step.
using System;
using System.Collections.Generic;
using System.Drawing;

namespace Drarivan.ImagXpressSdk
{
	internal sealed partial class WorkerImports
	{
		private sealed class ProcessorState
		{
			internal Processor.ProcessorEventsDelegate events;
			internal bool progressEnabled, areaEnabled, regionEnabled;
			internal int progressPercent = 10, backgroundColor;
			internal Rectangle area;
			internal List<Point> regionPoints = new List<Point>();
			internal ContrastMethod contrastMethod;
			internal IntPtr logPalette;
		}

		private static readonly Dictionary<int, ProcessorState> processors = new Dictionary<int, ProcessorState>();

		private static ProcessorState Proc(int id)
		{
			lock (sync)
			{
				ProcessorState p;
				return processors.TryGetValue(id, out p) ? p : null;
			}
		}

		internal static Result IX_ProcessorInit(out int id, IntPtr worker)
		{
			id = 0;
			if (Ws(worker) == null) return Result.ErrorInvalidHandle;
			lock (sync)
			{
				id = (int)NewHandle();
				processors[id] = new ProcessorState();
			}
			return Result.Success;
		}

		internal static Result IX_ProcessorDelete(int id) { lock (sync) return processors.Remove(id) ? Result.Success : Result.ErrorInvalidHandle; }
		internal static Result IX_RegisterProcessorEventDelegate(int id, Processor.ProcessorEventsDelegate d) { ProcessorState p = Proc(id); if (p == null) return Result.ErrorInvalidHandle; p.events = d; return Result.Success; }
		internal static Result IX_ReleaseProcessorEventDelegate(int id) { ProcessorState p = Proc(id); if (p == null) return Result.ErrorInvalidHandle; p.events = null; return Result.Success; }
		internal static Result IX_SetProcessorProgressEnabled(int id, bool value) { ProcessorState p = Proc(id); if (p == null) return Result.ErrorInvalidHandle; p.progressEnabled = value; return Result.Success; }
		internal static Result IX_GetProcessorProgressPercent(int id, out int value) { ProcessorState p = Proc(id); value = p == null ? 10 : p.progressPercent; return p == null ? Result.ErrorInvalidHandle : Result.Success; }
		internal static Result IX_SetProcessorProgressPercent(int id, int value) { ProcessorState p = Proc(id); if (p == null) return Result.ErrorInvalidHandle; p.progressPercent = value; return Result.Success; }
		internal static Result IX_SetContrastMethod(int id, ContrastMethod value) { ProcessorState p = Proc(id); if (p == null) return Result.ErrorInvalidHandle; p.contrastMethod = value; return Result.Success; }
		internal static Result IX_SetLogPaletteFile(int id, IntPtr value) { ProcessorState p = Proc(id); if (p == null) return Result.ErrorInvalidHandle; p.logPalette = value; return Result.Success; }
		internal static Result IX_SetBackGroundColor(int id, int color) { ProcessorState p = Proc(id); if (p == null) return Result.ErrorInvalidHandle; p.backgroundColor = color; return Result.Success; }

		// The area and the region exclude each other: enabling one disables the other.
		internal static Result IX_Area(int id, bool enabled, int x, int y, int width, int height) { ProcessorState p = Proc(id); if (p == null) return Result.ErrorInvalidHandle; p.area = new Rectangle(x, y, width, height); return IX_SetIPArea(id, enabled); }
		internal static Result IX_SetIPArea(int id, bool value) { ProcessorState p = Proc(id); if (p == null) return Result.ErrorInvalidHandle; p.areaEnabled = value; if (value) p.regionEnabled = false; return Result.Success; }
		internal static Result IX_GetIPArea(int id, out bool value) { ProcessorState p = Proc(id); value = p != null && p.areaEnabled; return p == null ? Result.ErrorInvalidHandle : Result.Success; }
		internal static Result IX_SetRgnEnabled(int id, bool value) { ProcessorState p = Proc(id); if (p == null) return Result.ErrorInvalidHandle; p.regionEnabled = value; if (value) p.areaEnabled = false; return Result.Success; }
		internal static Result IX_GetRgnEnabled(int id, out bool value) { ProcessorState p = Proc(id); value = p != null && p.regionEnabled; return p == null ? Result.ErrorInvalidHandle : Result.Success; }
		internal static Result IX_RgnAddPoint(int id, int x, int y) { ProcessorState p = Proc(id); if (p == null) return Result.ErrorInvalidHandle; p.regionPoints.Add(new Point(x, y)); return Result.Success; }
		internal static Result IX_RgnCreate(int id) { return IX_SetRgnEnabled(id, true); }
		internal static Result IX_RgnDelete(int id) { ProcessorState p = Proc(id); if (p == null) return Result.ErrorInvalidHandle; p.regionPoints.Clear(); p.regionEnabled = false; return Result.Success; }

		internal static Result IX_RgnCreateFromRect(int id, ProcessorRect rect, RegionType regionType)
		{
			ProcessorState p = Proc(id);
			if (p == null) return Result.ErrorInvalidHandle;
			p.regionPoints.Clear();
			p.regionPoints.AddRange(new[] { new Point(rect.x, rect.y), new Point(rect.width, rect.y), new Point(rect.width, rect.height), new Point(rect.x, rect.height) });
			return IX_SetRgnEnabled(id, true);
		}

		#region Image operations (succeed without changing the pixels for now)
		internal static Result IX_AutoContrast(IntPtr image, int id) { return Result.Success; }
		internal static Result IX_AutoLevel(IntPtr image, int id) { return Result.Success; }
		internal static Result IX_Brightness(IntPtr image, int id, short intensity) { return Result.Success; }
		internal static Result IX_Contrast(IntPtr image, int id, short intensity) { return Result.Success; }
		internal static Result IX_Gamma(IntPtr image, int id, float gamma) { return Result.Success; }
		internal static Result IX_ColorDepth(IntPtr image, int id, int bitsPerPixel, PaletteType paletteType, DitherType ditherType) { return Result.Success; }
		internal static Result IX_AdjustHSL(IntPtr image, int id, AdjustType adjustType, int hue, int saturation, int luminance) { return Result.Success; }
		internal static Result IX_AdjustRGB(IntPtr image, int id, AdjustType adjustType, int red, int green, int blue) { return Result.Success; }
		internal static Result IX_ApplyGrayscaleStandard(IntPtr image, int id, int brightness, int contrast) { return Result.Success; }
		internal static Result IX_ApplyGrayscaleMedical(IntPtr image, int id, ref WorkerRecord medical, ref WorkerRecord modality, ref object modalityTable, int modalityCount, ref WorkerRecord valuesOfInterest, ref object valuesOfInterestTable, int valuesOfInterestCount) { return Result.Success; }
		internal static Result IX_ColorCount(IntPtr image, int id, int color, ref uint count) { return Result.Success; }
		internal static Result IX_UniqueColors(IntPtr image, int id, ref uint count) { return Result.Success; }
		internal static Result IX_ReplaceColors(IntPtr image, int id, int fromColor, int toColor, int replacementColor) { return Result.Success; }
		internal static Result IX_RGBColorCount(IntPtr image, int id, int[] redCounts, int[] greenCounts, int[] blueCounts) { return Result.Success; }
		internal static Result IX_AutoCrop(IntPtr image, int id, float percentCrop, Point border) { return Result.Success; }
		internal static Result IX_CropBorder(IntPtr image, int id, float percentToCrop, CropType cropType) { return Result.Success; }
		internal static Result IX_Crop(IntPtr image, int id, ProcessorRect rect) { return Result.Success; }
		internal static Result IX_Flip(IntPtr image, int id) { return Result.Success; }
		internal static Result IX_Mirror(IntPtr image, int id) { return Result.Success; }
		internal static Result IX_Negate(IntPtr image, int id) { return Result.Success; }
		internal static Result IX_Rotate(IntPtr image, int id, double angle) { return Result.Success; }
		internal static Result IX_Resize(IntPtr image, int id, Size newSize, ResizeType resizeType, bool scaleToGray, bool preserveBlack) { return Result.Success; }
		internal static Result IX_Blend(IntPtr image, int id, int blendPercent) { return Result.Success; }
		internal static Result IX_Buttonize(IntPtr image, int id, ButtonStyle style, int bevelWidth, int bevelIntensity) { return Result.Success; }
		internal static Result IX_Blur(IntPtr image, int id) { return Result.Success; }
		internal static Result IX_Diffuse(IntPtr image, int id) { return Result.Success; }
		internal static Result IX_Dilate(IntPtr image, int id) { return Result.Success; }
		internal static Result IX_Despeckle(IntPtr image, int id) { return Result.Success; }
		internal static Result IX_Deskew(IntPtr image, int id, DeskewType deskewType) { return Result.Success; }
		internal static Result IX_Emboss(IntPtr image, int id) { return Result.Success; }
		internal static Result IX_Equalize(IntPtr image, int id) { return Result.Success; }
		internal static Result IX_Erode(IntPtr image, int id) { return Result.Success; }
		internal static Result IX_Merge(IntPtr image, IntPtr source, int id, MergeSize mergeSize, MergeStyle mergeStyle, bool transparent, int transparentColor, int percentHigh, int percentLow) { return Result.Success; }
		internal static Result IX_MotionBlur(IntPtr image, int id, int intensity, int velocityX, int velocityY) { return Result.Success; }
		internal static Result IX_Median(IntPtr image, int id) { return Result.Success; }
		internal static Result IX_Mosaic(IntPtr image, int id, int blockSize) { return Result.Success; }
		internal static Result IX_Noise(IntPtr image, int id, int frequency, int intensity) { return Result.Success; }
		internal static Result IX_Outline(IntPtr image, int id) { return Result.Success; }
		internal static Result IX_Parabolic(IntPtr image, int id, ParabolicType type) { return Result.Success; }
		internal static Result IX_Perspective(IntPtr image, int id, PerspectiveType type, int percent) { return Result.Success; }
		internal static Result IX_Pinch(IntPtr image, int id, int intensity) { return Result.Success; }
		internal static Result IX_Posterize(IntPtr image, int id, int levels) { return Result.Success; }
		internal static Result IX_PolynomialWarp(IntPtr image, int id, Point point1, Point point2, Point point3, Point point4) { return Result.Success; }
		internal static Result IX_RemoveDust(IntPtr image, int id, int threshold, int filterAdjustment, int smoothingAdjustment, DefectType defectType) { return Result.Success; }
		internal static Result IX_RemoveScratches(IntPtr image, int id, Point start, Point end, int lineWidth, int threshold, int filterAdjustment, int smoothingAdjustment, DefectType defectType) { return Result.Success; }
		internal static Result IX_RemoveRedeye(IntPtr image, int id, RedeyePrecision precision, RedeyeShade shade, RedeyeGlare glare) { return Result.Success; }
		internal static Result IX_AutoRemoveRedeye(IntPtr image, int id, RedeyeShade shade, RedeyeGlare glare, bool useRectangles) { return Result.Success; }
		internal static Result IX_AddRedeyeRectangle(IntPtr image, int id, out int index, int x, int y, int width, int height, int confidence) { index = 0; return Result.Success; }
		internal static Result IX_GetRedeyeTotalCount(IntPtr image, int id, out int count) { count = 0; return Result.Success; }
		internal static Result IX_GetRedeyeRectangle(IntPtr image, int id, int index, out int x, out int y, out int width, out int height, out int confidence) { x = y = width = height = confidence = 0; return Result.Success; }
		internal static Result IX_DeleteAllRedeyeRectangles(IntPtr image, int id) { return Result.Success; }
		internal static Result IX_Ripple(IntPtr image, int id, int frequency, int intensity, RippleDirection direction) { return Result.Success; }
		internal static Result IX_Sharpen(IntPtr image, int id, int intensity, SharpenFilter filter) { return Result.Success; }
		internal static Result IX_Soften(IntPtr image, int id, int intensity, SoftenFilter filter) { return Result.Success; }
		internal static Result IX_Solarize(IntPtr image, int id, int threshold) { return Result.Success; }
		internal static Result IX_Swirl(IntPtr image, int id, double degrees) { return Result.Success; }
		internal static Result IX_Tile(IntPtr image, int id, Size tileSize) { return Result.Success; }
		internal static Result IX_Twist(IntPtr image, int id, int blockSize, TwistRotation rotation) { return Result.Success; }
		internal static Result IX_Unsharpen(IntPtr image, int id, int intensity, UnsharpenFilter filter) { return Result.Success; }
		internal static Result IX_Matrix(IntPtr image, int id, short[] matrix, short divisor, short bias) { return Result.Success; }
		internal static Result IX_Binarize(IntPtr image, int id, BinarizeMode mode, int lowThreshold, int highThreshold, int gridAngle, int gridPitch, int eccentricity, int lceFactor, BinarizeBlur blur) { return Result.Success; }
		internal static Result IX_AutoBinarize(IntPtr image, int id, out BinarizeMode mode, out int lowThreshold, out int highThreshold, out int gridAngle, out int gridPitch, out int eccentricity, out int lceFactor, out BinarizeBlur blur) { mode = 0; blur = 0; lowThreshold = highThreshold = gridAngle = gridPitch = eccentricity = lceFactor = 0; return Result.Success; }
		internal static Result IX_AutoBinarize2(IntPtr image, int id) { return Result.Success; }
		internal static Result IX_ColorSeparation(IntPtr image, int id, SeparationType type, out IntPtr plane1, out IntPtr plane2, out IntPtr plane3, out IntPtr plane4) { plane1 = plane2 = plane3 = plane4 = IntPtr.Zero; return Result.Success; }
		internal static Result IX_ColorJoinHandle(IntPtr image, int id, JoinType type, IntPtr plane1, IntPtr plane2, IntPtr plane3, IntPtr plane4) { return Result.Success; }
		internal static Result IX_ColorJoin(IntPtr image, int id, JoinType type, int width, int height, int stride, IntPtr plane1, IntPtr plane2, IntPtr plane3, IntPtr plane4) { return Result.Success; }
		internal static Result IX_GetIPRotationAngle(IntPtr image, int id, out double value) { value = 0; return Result.Success; }
		internal static Result IX_GetIPConfidence(IntPtr image, int id, out short value) { value = 0; return Result.Success; }
		internal static Result IX_GetIPVariation(IntPtr image, int id, out short value) { value = 0; return Result.Success; }
		internal static Result IX_GetIPImageWasModified(IntPtr image, int id, out bool value) { value = false; return Result.Success; }
		internal static Result IX_GetIPCountOfLinesFound(IntPtr image, int id, out int value) { value = 0; return Result.Success; }
		internal static Result IX_GetIPCountOfObjectsFound(IntPtr image, int id, out int value) { value = 0; return Result.Success; }
		internal static Result IX_GetIPCountOfSpecsFound(IntPtr image, int id, out int value) { value = 0; return Result.Success; }
		internal static Result IX_GetIPBlankPageDetected(IntPtr image, int id, out bool value) { value = false; return Result.Success; }
		internal static Result IX_DocumentDeskew(IntPtr image, int id, double minimumAngle, short minimumConfidence, int padColor, bool maintainOriginalSize, short quality) { return Result.Success; }
		internal static Result IX_DocumentDespeckle(IntPtr image, int id, short speckWidth, short speckHeight) { return Result.Success; }
		internal static Result IX_DocumentLineRemoval(IntPtr image, int id, int minLength, short maxThickness, double minAspectRatio, short maxGap, short maxCharRepairSize) { return Result.Success; }
		internal static Result IX_DocumentDilate(IntPtr image, int id, short amount, EnhancementDirection direction) { return Result.Success; }
		internal static Result IX_DocumentErode(IntPtr image, int id, short amount, EnhancementDirection direction) { return Result.Success; }
		internal static Result IX_DocumentZoomSmooth(IntPtr image, int id) { return Result.Success; }
		internal static Result IX_DocumentShear(IntPtr image, int id, double angle, int padColor, ShearType shearType) { return Result.Success; }
		internal static Result IX_DocumentBlobRemoval(IntPtr image, int id, Rectangle area, int minPixelCount, int maxPixelCount, short minDensity) { return Result.Success; }
		internal static Result IX_DocumentBlankPageDetect(IntPtr image, int id, int margin, int minObjectDimension, int gapFill, bool ignoreBorder) { return Result.Success; }
		internal static Result IX_DocumentBorderCrop(IntPtr image, int id) { return Result.Success; }
		internal static Result IX_AdjustColorBalance(IntPtr image, int id, short color, short red, short green, short blue) { return Result.Success; }
		internal static Result IX_AdjustLightness(IntPtr image, int id, short shadows, short highlights) { return Result.Success; }
		internal static Result IX_AutoColorBalance(IntPtr image, int id) { return Result.Success; }
		internal static Result IX_AutoLightness(IntPtr image, int id) { return Result.Success; }
		internal static Result IX_AlphaAddHandle(IntPtr image, int id, IntPtr plane) { return Result.Success; }
		internal static Result IX_AlphaAdd(IntPtr image, int id, int width, int height, int stride, IntPtr scan0) { return Result.Success; }
		internal static Result IX_AlphaBitmapReturn(IntPtr image, int id, out IntPtr plane, out IntPtr palette) { plane = palette = IntPtr.Zero; return Result.Success; }
		internal static Result IX_AlphaRemove(IntPtr image, int id) { return Result.Success; }
		internal static Result IX_AlphaSet(IntPtr image, int id, int x, int y, byte value) { return Result.Success; }
		internal static Result IX_AlphaGet(IntPtr image, int id, int x, int y, out byte value) { value = 0; return Result.Success; }
		internal static Result IX_AlphaInvert(IntPtr image, int id) { return Result.Success; }
		internal static Result IX_AlphaFill(IntPtr image, int id, byte value) { return Result.Success; }
		internal static Result IX_AlphaFlatten(IntPtr image, int id, int color) { return Result.Success; }
		#endregion
	}
}
