/*
 * Declares the enumerations and constant holders that a PDF library's annotation, content, object,
 * encoding, security, destination, form, graphics, font, operator, optional-content and text code
 * use as typed options. It also declares the internal Pcl types, which are enums, constant
 * classes, two interfaces and a delegate. There is no logic here. Every value is either an
 * implicit ordinal counting from zero, or an explicit number that must match an external encoding
 * such as PDF operator characters, font table tags or widget bits. A few enums are marked Flags so
 * that their members combine bitwise.
 */
using System;
using System.ComponentModel;
using System.IO;

namespace Mivoza.Pdf.Annotations {
public enum Pdf3DDeactivationState {
	Uninstantiated,
	Instantiated,
	Live
}
public enum Pdf3DLightingStyle {
	Artwork,
	None,
	White,
	Day,
	Night,
	Hard,
	Primary,
	Blue,
	Red,
	Cube,
	CAD,
	Headlamp
}
public enum Pdf3DProjectionClippingStyle {
	ExplicitNearFar,
	AutomaticNearFar
}
public enum Pdf3DProjectionOrthoScaleStrategy {
	Width,
	Height,
	Min,
	Max,
	Absolute
}
public enum Pdf3DProjectionType {
	Orthographic,
	Perspective
}
public enum Pdf3DRenderingMode {
	Solid,
	SolidWireframe,
	Transparent,
	TransparentWireframe,
	BoundingBox,
	TransparentBoundingBox,
	TransparentBoundingBoxOutline,
	Wireframe,
	ShadedWireframe,
	HiddenWireframe,
	Vertices,
	ShadedVertices,
	Illustration,
	SolidOutline,
	ShadedIllustration
}
/// <summary>
/// Unknown is 0, so an uninitialized field reads as Unknown. The 3D member is spelled _3D because a
/// C# identifier cannot begin with a digit.
/// </summary>
public enum PdfAnnotationType {
	Unknown,
	Text,
	FreeText,
	RubberStamp,
	FileAttachment,
	Square,
	Circle,
	Line,
	Link,
	Ink,
	TextMarkup,
	Widget,
	_3D,
	Screen,
	RichMedia,
	Polyline,
	Polygon,
	Sound,
	Redaction
}
public enum PdfLineEndSymbol {
	Circle,
	OpenArrow,
	ClosedArrow,
	None
}
public enum PdfLinkAnnotationHighlightStyle {
	None,
	Invert,
	Outline,
	Push
}
public enum PdfRichMediaActivationCondition {
	ExplicitActivation,
	PageOpen,
	PageVisible
}
public enum PdfRichMediaDeactivationCondition {
	ExplicitDeactivation,
	PageClose,
	PageInvisible
}
public enum PdfRichMediaType {
	/// <summary>
	/// Unknown comes last with value 4, so default(PdfRichMediaType) is ThreeD, not Unknown.
	/// </summary>
	ThreeD,
	Flash,
	Sound,
	Video,
	Unknown
}
public enum PdfSoundAnnotationDataEncoding {
	Raw,
	Signed,
	MuLaw,
	ALaw
}
/// <summary>
/// NoState (0) and None (7) are separate members. A default-initialized value is NoState.
/// </summary>
public enum PdfTextAnnotationState {
	NoState,
	Marked,
	Unmarked,
	Accepted,
	Rejected,
	Cancelled,
	Completed,
	None
}
public enum PdfTextMarkupAnnotationType {
	Highlight,
	Underline,
	Squiggly,
	StrikeOut
}
}

namespace Mivoza.Pdf.Content {
public enum PdfPathItemType {
	MoveTo,
	LineTo,
	Rectangle,
	CCurveTo,
	VCurveTo,
	YCurveTo,
	CloseSubpath
}
/// <summary>
/// CaseInsensitiveSearch is 0, so it means the CaseSensitiveSearch bit is absent. Because it is 0,
/// HasFlag(CaseInsensitiveSearch) returns true for every value. Options combine bitwise:
/// CaseSensitiveSearch | WholeWordSearch is 3, and adding RegExSearch gives 7.
/// </summary>
[Flags]
public enum PdfTextSearchOptions {
	CaseInsensitiveSearch = 0,
	CaseSensitiveSearch = 1,
	WholeWordSearch = 2,
	RegExSearch = 4,
	IgnoreNewLineSpace = 8
}
public enum PdfVisualImageFormat {
	Raw,
	Jpeg,
	Jpeg2000
}
public enum PdfVisualImageSaveFormat {
	Native,
	Raw,
	Tiff,
	Png
}
public enum PdfVisualObjectType {
	Path,
	Text,
	Image,
	FormXObject,
	Shading
}
}

namespace Mivoza.Pdf.Core.Cos {
/// <summary>
/// IndirectReference is 0, so it is what an uninitialized PdfCosObjectType holds.
/// </summary>
public enum PdfCosObjectType {
	IndirectReference,
	CosContainer,
	Cos,
	Dictionary,
	Array,
	Number,
	String,
	Name,
	Bool,
	Stream,
	Null
}
}

namespace Mivoza.Pdf.Core.Encodings {
public enum PdfFontEncoding {
	None,
	MicrosoftSymbol,
	Unicode,
	ShiftJis,
	GB2312,
	Big5,
	Wansung,
	Johab,
	AdobeStandard,
	AdobeExpert,
	AdobeCustom,
	AdobeLatin1,
	AdobeLatin2,
	MacRoman
}
}

namespace Mivoza.Pdf.Core.Security {
public enum PdfEncryptionAlgorithm {
	/// <summary>
	/// None is 0 and is the default. Unknown is the last member, at 3.
	/// </summary>
	None,
	RC4,
	AES,
	Unknown
}
}

namespace Mivoza.Pdf.Core.Xml {
enum XmlNodeType {
	Element,
	Text
}
}

namespace Mivoza.Pdf.Destinations {
public enum PdfDestinationType {
	PageDestination,
	PageNumberDestination,
	NamedDestination
}
public enum PdfDestinationZoomMode {
	XYZ,
	Fit,
	FitH,
	FitV,
	FitR,
	FitB,
	FitBH,
	FitBV
}
}

namespace Mivoza.Pdf.Forms {
public enum PdfCheckStyle {
	Unknown,
	Check,
	Circle,
	Cross,
	Diamond,
	Square,
	Star
}
public enum PdfFieldType {
	/// <summary>
	/// Unknown is last, at 7, so default(PdfFieldType) is TextBox.
	/// </summary>
	TextBox,
	PushButton,
	CheckBox,
	RadioButton,
	ComboBox,
	ListBox,
	Signature,
	Unknown
}
public enum PdfFieldWidgetVisibility {
	/// <summary>
	/// The values are bit combinations, not ordinals. Hidden is 6 = 4|2 and HiddenPrintable is 36 =
	/// 32|4, so every member except VisibleNonPrintable carries the 4 bit. VisibleNonPrintable is 0
	/// and is therefore also the default value.
	/// </summary>
	Visible=4,
	Hidden=6,
	VisibleNonPrintable=0,
	HiddenPrintable=36
}
public enum PdfFormDataFormat {
	FDF,
	XFDF,
	XML
}
public enum PdfPushButtonHighlightMode {
	None,
	Invert,
	Outline,
	Push
}
public enum PdfPushButtonIconLayout {
	NoIcon,
	IconOnly,
	IconTop,
	IconBottom,
	IconLeft,
	IconRight,
	IconOverlay
}
public enum PdfSignatureLockType {
	All,
	Include,
	Exclude
}
}

namespace Mivoza.Pdf.Graphics {
public enum DataMatrixBarcodeSize {
	/// <summary>
	/// Auto is -1, so the sizes count from 0. The 24 square sizes take 0 through 23
	/// (Rows10Columns10 is 0, Rows144Columns144 is 23), and the rectangular sizes follow at 24
	/// through 29. default(DataMatrixBarcodeSize) is therefore Rows10Columns10, not Auto.
	/// </summary>
	Auto=-1,
	Rows10Columns10,
	Rows12Columns12,
	Rows14Columns14,
	Rows16Columns16,
	Rows18Columns18,
	Rows20Columns20,
	Rows22Columns22,
	Rows24Columns24,
	Rows26Columns26,
	Rows32Columns32,
	Rows36Columns36,
	Rows40Columns40,
	Rows44Columns44,
	Rows48Columns48,
	Rows52Columns52,
	Rows64Columns64,
	Rows72Columns72,
	Rows80Columns80,
	Rows88Columns88,
	Rows96Columns96,
	Rows104Columns104,
	Rows120Columns120,
	Rows132Columns132,
	Rows144Columns144,
	Rows8Columns18,
	Rows8Columns32,
	Rows12Columns26,
	Rows12Columns36,
	Rows16Columns36,
	Rows16Columns48
}
public enum DataMatrixEncoding {
	Auto,
	ASCII,
	Base256,
	Numeric
}
public enum Pdf417DataCompactionMode {
	Text,
	Numeric,
	Byte
}
public enum Pdf417ErrorCorrectionLevel {
	Level0,
	Level1,
	Level2,
	Level3,
	Level4,
	Level5,
	Level6,
	Level7,
	Level8
}
public enum Pdf417MicroBarcodeSize {
	/// <summary>
	/// As with the Data Matrix sizes, Auto is -1 and Rows11Columns1 is 0, so a zero-initialized
	/// value selects that size rather than Auto.
	/// </summary>
	Auto=-1,
	Rows11Columns1,
	Rows14Columns1,
	Rows17Columns1,
	Rows20Columns1,
	Rows24Columns1,
	Rows28Columns1,
	Rows8Columns2,
	Rows11Columns2,
	Rows14Columns2,
	Rows17Columns2,
	Rows20Columns2,
	Rows23Columns2,
	Rows26Columns2,
	Rows6Columns3,
	Rows8Columns3,
	Rows10Columns3,
	Rows12Columns3,
	Rows15Columns3,
	Rows20Columns3,
	Rows26Columns3,
	Rows32Columns3,
	Rows38Columns3,
	Rows44Columns3,
	Rows4Columns4,
	Rows6Columns4,
	Rows8Columns4,
	Rows10Columns4,
	Rows12Columns4,
	Rows15Columns4,
	Rows20Columns4,
	Rows26Columns4,
	Rows32Columns4,
	Rows38Columns4,
	Rows44Columns4
}
public enum PdfBarcodeTextPosition {
	None,
	Top,
	TopEmbedded,
	Bottom,
	BottomEmbedded
}
public enum PdfBlendMode {
	/// <summary>
	/// None is 0 and sits before Normal, so a default value is None and Normal is 1.
	/// </summary>
	None,
	Normal,
	Multiply,
	Screen,
	Overlay,
	Darken,
	Lighten,
	ColorDodge,
	ColorBurn,
	HardLight,
	SoftLight,
	Difference,
	Exclusion,
	Hue,
	Saturation, 
	Color,
	Luminosity
}
public enum PdfColorSpaceType {
	Unknown,
	Rgb,
	Cmyk,
	Gray,
	CalGray,
	CalRgb,
	Lab,
	IccBased,
	Indexed,
	Separation,
	DeviceN,
	Pattern
}
public enum PdfFillMode {
	/// <summary>
	/// Neither member is 0, so default(PdfFillMode) matches no named member and ToString prints
	/// "0".
	/// </summary>
	NonZeroWinding = 2,
	EvenOdd = 1
}
/// <summary>
/// Members after NoFlip count on implicitly, so VerticalFlip is 1 and HorizontalFlip is 2. Both
/// together give 3, which has no member of its own. Because of Flags, ToString renders it as
/// "VerticalFlip, HorizontalFlip".
/// </summary>
[Flags]
public enum PdfFlipDirection {
	NoFlip = 0,
	VerticalFlip,
	HorizontalFlip 
}
public enum PdfGraphicAlign {
	Near,
	Center,
	Far
}
public enum PdfHatchBrushStyle {
	BackwardDiagonal,
	ForwardDiagonal,
	Horizontal,
	Vertical,
	Cross,
	DiagonalCross,
	CheckerBoard,
	LargeDiamond,
	SmallDiamond,
	LargeDisc,
	SmallDisc,
	LargeCircle,
	SmallCircle
}
public enum PdfLineCap {
	Flat,
	Round,
	Square
}
public enum PdfLineJoin {
	Miter,
	Round,
	Bevel
}
public enum PdfPageGraphicsPosition {
	UnderExistingPageContent,
	OverExistingPageContent
}
public enum PdfQrBarcodeCharacterSet {
	/// <summary>
	/// The numbers are explicit, so reordering the members does not change the stored values.
	/// </summary>
	Cp437 = 0,
	ShiftJIS = 1,
	ISO88591 = 2,
	UTF8 = 3
}
public enum PdfQrBarcodeErrorCorrectionLevel {
	L,
	M,
	Q,
	H
}
public enum PdfStandardFontFace {
	Helvetica,
	HelveticaBold,
	HelveticaItalic,
	HelveticaBoldItalic,
	TimesRoman,
	TimesRomanBold,
	TimesRomanItalic,
	TimesRomanBoldItalic,
	Courier,
	CourierBold,
	CourierItalic,
	CourierBoldItalic,
	Symbol,
	ZapfDingbats,
	/// <summary>
	/// The first fourteen faces take 0 to 13, in groups of four styles (regular, bold, italic, bold
	/// italic) for Helvetica, Times and Courier. HeiseiKakuGothicW5 restarts at 100, leaving 14 to
	/// 99 unused. The eight CJK families then fill 100 to 131 in the same four-style order, so
	/// (value - 100) / 4 is the family index and (value - 100) % 4 is the style. For example,
	/// KozMinProVIRegularItalic is 100 + 2*4 + 2 = 110.
	/// </summary>
	HeiseiKakuGothicW5 = 100,
	HeiseiKakuGothicW5Bold,
	HeiseiKakuGothicW5Italic,
	HeiseiKakuGothicW5BoldItalic,
	HeiseiMinchoW3,
	HeiseiMinchoW3Bold,
	HeiseiMinchoW3Italic,
	HeiseiMinchoW3BoldItalic,
	KozMinProVIRegular,
	KozMinProVIRegularBold,
	KozMinProVIRegularItalic,
	KozMinProVIRegularBoldItalic,
	HanyangSystemsGothicMedium,
	HanyangSystemsGothicMediumBold,
	HanyangSystemsGothicMediumItalic,
	HanyangSystemsGothicMediumBoldItalic,
	HanyangSystemsShinMyeongJoMedium,
	HanyangSystemsShinMyeongJoMediumBold,
	HanyangSystemsShinMyeongJoMediumItalic,
	HanyangSystemsShinMyeongJoMediumBoldItalic,
	MonotypeHeiMedium,
	MonotypeHeiMediumBold,
	MonotypeHeiMediumItalic,
	MonotypeHeiMediumBoldItalic,
	MonotypeSungLight,
	MonotypeSungLightBold,
	MonotypeSungLightItalic,
	MonotypeSungLightBoldItalic,
	SinoTypeSongLight,
	SinoTypeSongLightBold,
	SinoTypeSongLightItalic,
	SinoTypeSongLightBoldItalic
}
public enum PdfStringHorizontalAlign {
	Left,
	Center,
	Right,
	Justified
}
public enum PdfStringVerticalAlign
{
	Top,
	Middle,
	Bottom
}
}

namespace Mivoza.Pdf.Graphics.Fonts.TrueType {
/// <summary>
/// EditorBrowsable(Never) hides this enum from IDE completion lists; it has no effect on
/// compilation.
/// </summary>
[EditorBrowsable(EditorBrowsableState.Never)]
public enum PdfTrueTypeTags {
	/// <summary>
	/// Each value packs a four-character tag into an int, with the first character in the highest
	/// byte. For example, Head is 0x68656164: the bytes 0x68, 0x65, 0x61 and 0x64 are 'h', 'e', 'a'
	/// and 'd'. Cff ends in 0x20, a space that pads its three letters to four bytes.
	/// </summary>
	Ttcf = 0x74746366,
	Otto = 0x4F54544F,
	True = 0x74727565,
	Typ1 = 0x74797031,
	Head = 0x68656164,
	Maxp = 0x6D617870,
	Cmap = 0x636D6170,
	Name = 0x6E616D65,
	Post = 0x706F7374,
	Hhea = 0x68686561,
	Hmtx = 0x686D7478,
	Os2 = 0x4F532F32,
	Loca = 0x6C6F6361,
	Glyf = 0x676C7966,
	Cff = 0x43464620
}
}

namespace Mivoza.Pdf.Graphics.FormattedContent {
public enum PdfFormattedParagraphLineSpacing {
	Single,
	Exact,
	Multiple
}
}

namespace Mivoza.Pdf.Graphics.Operators {
/// <summary>
/// Each value packs the ASCII characters of a content-stream operator, with the first character in
/// the highest byte. Because &lt;&lt; binds tighter than |, 66&lt;&lt;8|84 means (66&lt;&lt;8)|84,
/// which is 16980, the bytes 'B' and 'T'. Three-character operators use the shift by 16:
/// SetFillColorN is 115&lt;&lt;16|99&lt;&lt;8|110 = 7562094, for "scn". Case matters: SetGrayFill
/// is 103 ('g') while SetGrayStroke is 71 ('G').
/// </summary>
public enum PdfContentStreamOperatorType {
	CloseFillNonZeroStroke=98,
	FillNonZeroStroke=66,
	CloseFillEvenOddStroke=98<<8|42,
	FillEvenOddStroke=66<<8|42,
	BeginMarkedContentPropertyList=66<<16|68<<8|67,
	BeginImage=66<<8|73,
	BeginMarkedContent=66<<16|77<<8|67,
	BeginText=66<<8|84,
	BeginCompatibilitySection=66<<8|88,
	CCurveTo=99,
	ConcatenateMatrix=99<<8|109,
	SetFillColorSpace=99<<8|115,
	SetStrokeColorSpace=67<<8|83,
	SetLineDashPattern=100,
	SetType3GlyphWidth=100<<8|48,
	SetType3GlyphWidthAndBoundingBox=100<<8|49,
	DisplayXObject=68<<8|111,
	DefineMarkedContentPropertyList=68<<8|80,
	EndImage=69<<8|73,
	EndMarkedContent=69<<16|77<<8|67,
	EndText=69<<8|84,
	EndCompatibilitySection=69<<8|88,
	FillNonZero=102,
	FillNonZero2=70,
	FillOddEven=102<<8|42,
	SetGrayFill=103,
	SetGrayStroke=71,
	SetGraphicsState=103<<8|115,
	CloseSubpath=104,
	SetFlatnessTolerance=105,
	BeginImageData=73<<8|68,
	SetLineJoin=106,
	SetLineCap=74,
	SetCmykFill=107,
	SetCmykStroke=75,
	LineTo=108,
	MoveTo=109,
	SetMiterLimit=77,
	DefineMarkedContent=77<<8|80,
	EndPath=110,
	SaveGraphicsState=113,
	RestoreGraphicsState=81,
	Rectangle=114<<8|101,
	SetRgbFill=114<<8|103,
	SetRgbStroke=82<<8|71,
	SetRenderingIntent=114<<8|105,
	CloseStroke=115,
	Stroke=83,
	SetFillColor=115<<8|99,
	SetStrokeColor=83<<8|67,
	SetFillColorN=115<<16|99<<8|110,
	SetStrokeColorN=83<<16|67<<8|78,
	SetShading=115<<8|104,
	MoveStartNextTextLine=84<<8|42,
	SetCharacterSpacing=84<<8|99,
	MoveTextPosition=84<<8|100,
	MoveTextPositionSetLeading=84<<8|68,
	SetTextFontAndSize=84<<8|102,
	ShowText=84<<8|106,
	ShowText2=84<<8|74,
	SetTextLeading=84<<8|76,
	SetTextMatrix=84<<8|109,
	SetTextRendering=84<<8|114,
	SetTextRise=84<<8|115,
	SetWordSpacing=84<<8|119,
	SetTextHorizontalScaling=84<<8|122,
	VCurveTo=118,
	SetLineWidth=119,
	SetClipNonZero=87,
	SetClipEvenOdd=87<<8|42,
	YCurveTo=121,
	/// <summary>
	/// The two single-character operators are a quote character: 39 is the apostrophe and 34 is the
	/// double quote.
	/// </summary>
	ShowText3=39,
	ShowText4=34
}
}

namespace Mivoza.Pdf.Graphics.OptionalContent {
public enum PdfOptionalContentGroupDefaultState {
	/// <summary>
	/// None is last, at 2, so default(PdfOptionalContentGroupDefaultState) is On.
	/// </summary>
	On,
	Off,
	None
}
public enum PdfOptionalContentGroupExportState {
	ExportWhenVisible,
	AlwaysExport,
	NeverExport
}
public enum PdfOptionalContentGroupPrintState {
	PrintWhenVisible,
	AlwaysPrint,
	NeverPrint
}
public enum PdfOptionalContentGroupVisibilityState {
	VisibleWhenOn,
	AlwaysVisible,
	NeverVisible
}
}
namespace Mivoza.Pdf.Graphics.Text {
public enum PdfTextRenderingMode {
	/// <summary>
	/// Default is -1, so FillText through ClipText take 0 to 7. That lines up with the numeric
	/// operand of the PDF text rendering mode operator.
	/// </summary>
	Default = -1,
	FillText,
	StrokeText,
	FillStrokeText,
	NoFillNoStrokeText,
	FillAndClipText,
	StrokeAndClipText,
	FillStrokeAndClipText,
	ClipText
}
}

namespace Mivoza.Pdf.Pcl {
enum ActivityFactory {
	logID,
	childWindow,
	optionsMap,
	fontInitialized,
	currentHandler
}
/// <summary>
/// Although it is marked Flags, the members are sequential ordinals from 0 to 6, not distinct bits.
/// A bitwise combination can therefore equal another member: childWindow | optionsMap is 1 | 2 = 3,
/// which is fontInitialized.
/// </summary>
[Flags]
enum ActivityManager {
	logID,
	childWindow,
	optionsMap,
	fontInitialized,
	currentHandler,
	logToken,
	keywordsCount
}
enum AspectContext {
	logID,
	childWindow,
	optionsMap
}
enum BookmarkTree {
	logID,
	childWindow,
	optionsMap,
	fontInitialized,
	currentHandler
}
/// <summary>
/// logID is -1, so childWindow is 0 and is the value of an uninitialized BuilderSet.
/// </summary>
enum BuilderSet {
	logID=-1,
	childWindow,
	optionsMap,
	fontInitialized,
	currentHandler,
	logToken,
	keywordsCount,
	valuesHandle
}
/// <summary>
/// The delegate takes the source stream, a SaveContext and a long object number.
/// </summary>
delegate void ClientLayout(Stream sourceStream,SaveContext saveContext, long objectNumber);
/// <summary>
/// Each member is a single bit, so combinations are unambiguous sums. For example, logID |
/// optionsMap is 5, and adding valuesHandle gives 4101. keywordsCount and childTimer hold the same
/// bit, 33554432, so a test for either one succeeds for both.
/// </summary>
[Flags]
enum CommandLayout {
	logID=1,
	childWindow=2,
	optionsMap=4,
	fontInitialized=16384,
	currentHandler=32768,
	logToken=65536,
	keywordsCount=33554432,
	valuesHandle=4096,
	activeValues=8192,
	activeQuery=1048576,
	handlerLength=4194304,
	versionInstance=8388608,
	firstLine=16777216,
	childTimer=33554432,
	valuesList=131072,
	valuesPosition=262144,
	nextOutput=524288,
	userDataEnabled = 2097152,
	childKeywords=67108864,
}
/// <summary>
/// These are const fields, so the compiler substitutes each value at its point of use. logID and
/// childWindow both equal 15.
/// </summary>
static class CommandService {
	internal const int logID=15;
	internal const int childWindow=15;
	internal const int optionsMap=0;
	internal const int fontInitialized=1;
	internal const int currentHandler=2;
	internal const int logToken=-2;
	internal const int keywordsCount=-3;
	internal const int valuesHandle=-5;
	internal const int activeValues=16384;
	internal const int activeQuery=1024;
}
enum ConditionToken {
	logID,
	childWindow
}
enum ContextAttribute {
	logID,
	childWindow,
	optionsMap,
	fontInitialized,
	currentHandler
}
/// <summary>
/// The interface only declares its members. It has two read-only int properties, several
/// parameterless methods that return byte, short, int, long or double, and single-argument void
/// methods. Implementations supply all of the behavior.
/// </summary>
interface Control {
	int OrderContext {
		get;
	}
	int FormatCondition {
		get;
	}
	byte CloseDialog();
	byte SelectProcess();
	short DeployLine();
	int GenerateTemplate();
	int ToggleImage();
	long ClearPartition();
	long DisableView();
	double ViewDirectory();
	double TestPciture();
	int PrintMethod(int logID);
	void DisposeLine(int logID);
	void NavigateIcon(int logID);
	void DisableReference(int logID);
	void UnregisterDevice(long logID);
	void PrintConnection(double logID);
	void CloneXmlFile(double logID);
	void AttachPane();
	void DisposeActivator();
	int ReduceStore();
	void FormatClient(int logID);
	byte EditSelection();
	void PublishProcess(byte[] logID,int childWindow,int optionsMap);
	void OrderCommand(byte logID);
}
/// <summary>
/// The numbers are explicit and non-sequential, so comparisons must use the named members. Ordinal
/// arithmetic does not apply here.
/// </summary>
enum ControlScope {
	logID=9,
	childWindow=12,
	optionsMap=4096,
	fontInitialized=256,
	currentHandler=257,
	logToken=258,
	keywordsCount=4097,
}
/// <summary>
/// This struct is used only as a holder of const fields. Consts are implicitly static, so no
/// instance is needed to read them. keywordsCount, handlerLength and nextOutput are all 0.
/// </summary>
struct DatabaseSite {
	internal const int logID=1651532643;
	internal const int childWindow=1919251299;
	internal const int optionsMap=1667523942;
	internal const int fontInitialized=1668246642;
	internal const int currentHandler=1668112752;
	internal const int logToken=1785737827;
	internal const int keywordsCount=0;
	internal const int valuesHandle=17;
	internal const int activeValues=16;
	internal const int activeQuery=1;
	internal const int handlerLength=0;
	internal const int versionInstance=1919251300;
	internal const int firstLine=1718909296;
	internal const int childTimer=1785737760;
	internal const int valuesList=1768449138;
	internal const int valuesPosition=7;
	internal const int nextOutput=0;
	internal const int userDataEnabled=1;
	internal const int childKeywords=256;
	internal const int cancelCache=1685074537;
	internal const int pathDisposed=1785737832;
	internal const int messageCollection=1783636000;
	internal const int rootNames=1885564018;
	internal const int wrapperToken=1920099697;
	internal const int dataCount=1919251232;
	internal const int outputCache=1970433056;
	internal const int captionCache=1970628964;
	internal const int rootCaption=1969843814;
	internal const int syncObjectToken=1969451892;
	internal const int urlHandle=2020437024;
}
/// <summary>
/// The first seven members count from 0 to 6, then valuesHandle jumps to 8, so no member has the
/// value 7.
/// </summary>
enum TiffPhotometric {
	logID,
	childWindow,
	optionsMap,
	fontInitialized,
	currentHandler,
	logToken,
	keywordsCount,
	valuesHandle=8
}
/// <summary>
/// Every member has an explicit value, mostly ascending with gaps, and lockLength sits far above
/// the rest at 33432. Reordering the members is harmless, but changing any number changes the value
/// it represents.
/// </summary>
enum TiffFieldTag {
	logID=254,
	childWindow=255,
	optionsMap=256,
	fontInitialized=257,
	currentHandler=258,
	logToken=259,
	keywordsCount=262,
	valuesHandle=263,
	activeValues=264,
	activeQuery=265,
	handlerLength=266,
	versionInstance=269,
	firstLine=270,
	childTimer=271,
	valuesList=272,
	valuesPosition=273,
	nextOutput=274,
	userDataEnabled=277,
	childKeywords=278,
	cancelCache=279,
	pathDisposed=280,
	messageCollection=281,
	rootNames=282,
	wrapperToken=283,
	dataCount=284,
	outputCache=285,
	captionCache=286,
	rootCaption=287,
	syncObjectToken=288,
	urlHandle=289,
	categoryCache=290,
	pathHeader=291,
	managerEnabled=292,
	currentVersion=293,
	nextColor=296,
	versionAvailable=297,
	currentUrl=301,
	lineCount=305,
	logInstance=306,
	firstName=315,
	timerInitialized=316,
	lineHeader=317,
	colorAvailable=318,
	urlInitialized=319,
	parentCaption=320,
	reasonCount=321,
	dataCollection=322,
	rootHandler=323,
	propStoreInitialized=324,
	syncObject=325,
	dataEnabled=332,
	cancelLength=333,
	syncObjectEnabled=334,
	versionHandle=336,
	captionCollection=337,
	addressToken=338,
	rootReason=339,
	lastFilter=340,
	colorHeader=341,
	activeUri=342,
	windowCount=512,
	activeLock=513,
	cancelSet=514,
	colorDisposed=515,
	optionsHandle=517,
	keywordsCollection=518,
	propStoreCount=519,
	windowInitialized=520,
	currentLock=521,
	activeAddress=529,
	windowHandle=530,
	previousGenerator=531,
	uriToken=532,
	lockLength=33432,
}
enum ZlibMode {
	logID,
	childWindow
}
/// <summary>
/// The negative constants fit in short. handlerLength, versionInstance and userDataEnabled are
/// UInt16.MaxValue, which is 65535 and above short's limit of 32767, so they are declared as int.
/// </summary>
struct DriveTable {
	internal const short logID=-173;
	internal const short childWindow=-174;
	internal const short optionsMap=-156;
	internal const short fontInitialized=-157;
	internal const short currentHandler=-39;
	internal const short logToken=-110;
	internal const short keywordsCount=2;
	internal const int valuesHandle=2;
	internal const int activeValues=1;
	internal const int activeQuery=38;
	internal const int handlerLength=UInt16.MaxValue;
	internal const int versionInstance=UInt16.MaxValue;
	internal const short firstLine=-169;
	internal const short childTimer=-168;
	internal const short valuesList=-161;
	internal const short valuesPosition=-160;
	internal const short nextOutput=-159;
	internal const int userDataEnabled=UInt16.MaxValue;
	internal const short childKeywords=-163;
	internal const short cancelCache=-164;
	internal const short pathDisposed=1;
	internal const short messageCollection=-162;
	internal const int rootNames=0;
	internal const int wrapperToken=1;
	internal const int dataCount=2;
	internal const int outputCache=8;
	internal const int captionCache=1;
	internal const int rootCaption=4;
	internal const int syncObjectToken=2;
	internal const int urlHandle=16;
	internal const short categoryCache=-175;
	internal const short pathHeader=-177;
	internal const short managerEnabled=-109;
	internal const short currentVersion=-111;
	internal const short nextColor=6;
	internal const short versionAvailable=-112;
	internal const int currentUrl=31;
	internal const int lineCount=3;
	internal const int logInstance=7;
	internal const int firstName=5;
	internal const int timerInitialized=0;
	internal const int lineHeader=1;
	internal const int colorAvailable=2;
	internal const int urlInitialized=0;
	internal const int parentCaption=7;
	internal const short reasonCount=-171;
}
/// <summary>
/// The first thirty members count from 0, with categoryCache at 30. pathHeader is then set
/// explicitly to 21, the same value messageCollection gets by counting, so converting 21 back to a
/// name can produce either one.
/// </summary>
enum EditorContext {
	logID,
	childWindow,
	optionsMap,
	fontInitialized,
	currentHandler,
	logToken,
	keywordsCount,
	valuesHandle,
	activeValues,
	activeQuery,
	handlerLength,
	versionInstance,
	firstLine,
	childTimer,
	valuesList,
	valuesPosition,
	nextOutput,
	userDataEnabled,
	childKeywords,
	cancelCache,
	pathDisposed,
	messageCollection,
	rootNames,
	wrapperToken,
	dataCount,
	outputCache,
	captionCache,
	rootCaption,
	syncObjectToken,
	urlHandle,
	categoryCache,
	pathHeader=21
}
enum FormEventArgs {
	logID,
	childWindow,
	optionsMap,
	fontInitialized,
	currentHandler,
	logToken
}
enum FormTable {
	logID,
	childWindow,
	optionsMap,
	fontInitialized
}
/// <summary>
/// The first eight members are 1 to 8, and the last two jump to 32946 and 32773. No member is 0, so
/// default(TiffCompression) matches no name.
/// </summary>
enum TiffCompression {
	logID=1,
	childWindow=2,
	optionsMap=3,
	fontInitialized=4,
	currentHandler=5,
	logToken=6,
	keywordsCount=7,
	valuesHandle=8,
	activeValues=32946,
	activeQuery=32773
}
enum MethodQueue {
	logID,
	childWindow,
	optionsMap,
	fontInitialized,
	currentHandler,
	logToken
}
/// <summary>
/// The interface declares two ExitTextFile overloads. One takes and returns a MenuItemSet; the
/// other takes nothing and returns an int. Callers pick between them by their arguments.
/// </summary>
interface MethodService {
	int ShowEditor {
		get;
	}
	int HideDomain {
		get;
	}
	int DeletePage {
		get;
	}
	int GenerateDrive {
		get;
	}
	int FindEmulator {
		get;
	}
	int ProcessVector {
		get;
	}
	int CopyBookmark(int logID);
	int PrintContext(int logID);
	int IncreasePath(int logID);
	int SaveQueue(int logID);
	int OpenActivator(int logID);
	int CloseStub(int logID);
	int UnregisterSelection(int logID,int childWindow,int optionsMap);
	int DetachActivator(int logID,int childWindow,int optionsMap);
	int LoadServer(int logID,int childWindow);
	int ResolveForm(int logID,int childWindow);
	void ListComponent(int logID,int childWindow);
	void ReduceActivator();
	MenuItemSet DetachGroup(MenuItemSet logID);
	int NavigatePciture(int logID,int childWindow);
	int DisableXmlFile(int logID,int childWindow);
	int AddSelection(int logID);
	int SplitRegistry(int logID);
	MenuItemSet ExitTextFile(MenuItemSet logID);
	int ExitTextFile();
	DialogContext PrintCommand(int logID,int childWindow);
}
/// <summary>
/// logID is 0 implicitly and childWindow is set to 0 explicitly. Several other pairs also share
/// values: optionsMap and fontInitialized are 1, activeValues and activeQuery are 6, and firstLine
/// and childTimer are 9. All values lie between 0 and 9.
/// </summary>
enum ZlibLevel {
	logID,
	childWindow=0,
	optionsMap=1,
	fontInitialized=1,
	currentHandler=2,
	logToken=3,
	keywordsCount=4,
	valuesHandle=5,
	activeValues=6,
	activeQuery=6,
	handlerLength=7,
	versionInstance=8,
	firstLine=9,
	childTimer=9
}
}
