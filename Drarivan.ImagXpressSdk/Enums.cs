namespace Drarivan.ImagXpressSdk {

/// <summary>How much the engine tells the user on error; the workspace accepts 0 to 2.</summary>
public enum DebugErrorLevel { Production = 0 }

internal enum IxControlType { DotNet = 1 }

/// <summary>How the unlicensed (evaluation) engine presents itself.</summary>
public enum EvaluationMode { None = 0, Dialog = 1, Watermark = 2 }

public enum LicenseStatus { Evaluation = 0, Licensed = 1 }

public enum LicenseEditionType { ImagXpressStandard = 0, ImagXpressProfessional = 1 }

internal enum InternalLicenseEditionType { ImagXpressStandard = 0, ImagXpressProfessional = 1 }

public enum FtpMode { Active = 0, Passive = 1 }

/// <summary>File formats the engine reads and writes. Default lets the file name's extension decide.</summary>
public enum ImageXFormat { Default = 0, Bmp, Gif, Jpeg, Png, Tiff }

public enum Compression { Unknown = 0, NoCompression, Rle, Group3, Group4, Lzw, Jpeg, Deflate, PackBits }

public enum ColorSpace { Rgb = 0 }

/// <summary>The TIFF field types, numbered as in a TIFF file.</summary>
public enum TagTypes { Byte = 1, Ascii, Short, Long, Rational, Sbyte, Undefine, Sshort, Slong, Srational, Float, Double }

public enum AutoResizeType { CropImage = 0, ResizeImage, BestFit, FitWidth, FitHeight }

// Processor's argument types, with the members its code names.
public enum ContrastMethod { DefaultContrast = 0 }
public enum AdjustType { Relative = 0 }
public enum SeparationType { Rgba = 0, Cmyk }
public enum JoinType { Argb = 0, Cmyk }
public enum DeskewType { Normal = 0 }
public enum SharpenFilter { SharpenFilter1 = 1 }
public enum SoftenFilter { SoftenFilter0 = 0 }
public enum UnsharpenFilter { UnsharpenFilter1 = 1 }
public enum BinarizeMode { }
public enum BinarizeBlur { }
public enum ResizeType { }
public enum RedeyeShade { }
public enum RedeyeGlare { }
public enum RedeyePrecision { }
public enum EnhancementDirection { }
public enum DefectType { }
public enum TwistRotation { }
public enum ShearType { }
public enum RippleDirection { }
public enum RegionType { }
public enum PerspectiveType { }
public enum ParabolicType { }
public enum PaletteType { }
public enum DitherType { }
public enum MergeStyle { }
public enum MergeSize { }
public enum CropType { }
public enum ButtonStyle { }
}
