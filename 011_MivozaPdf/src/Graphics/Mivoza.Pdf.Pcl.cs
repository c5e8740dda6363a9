/*
 * Configures a set of linear barcodes (postal, numeric and GS1-style) and the base of the PDF
 * color model. Each barcode class overrides Initialize to set its allowed characters, accepted
 * lengths and check-digit flags, and some also register bar patterns in firstName. They then
 * override GetCheckSumSymbols, GetBarcodeText and GetBarcodeSymbols so that the printed text and
 * the encoded symbol string carry the same computed check digit. These methods call
 * GetCheckSumSymbols again instead of caching it, so the check digit always follows the current
 * data field. PdfColor reads its components and converts them to RGB through its PdfColorSpace,
 * and CreateFromCosColorSpace maps a PDF color-space name or array to a PdfColorSpace subclass.
 */
using System;
using System.ComponentModel;
using System.Text;
using Mivoza.Pdf.Pcl;
namespace Mivoza.Pdf.Graphics {
/// <summary>
/// Numeric postal barcode whose bars come from the PostalBarcodeCharacter entries registered in
/// Initialize, plus one appended mod-10 check digit.
/// </summary>
public class PdfPostNetBarcode : PdfPostalBarcode {
public PdfPostNetBarcode() {
}
public PdfPostNetBarcode(string data): base(data) {
}
protected override void Initialize() {
base.Initialize();
// The same '*' symbol serves as both start and stop, and its pattern has a single element, while
// each digit has five.
startSymbol=stopSymbol='*';
enableCheckSum=true;
allowedSymbols="0123456789";
// Only 5, 9 or 11 digits are accepted.
requiredLength=new[] {5, 9, 11};
firstName['0'] = new PostalBarcodeCharacter('0', 0, new byte[] {2, 2, 1, 1, 1});
firstName['1'] = new PostalBarcodeCharacter('1', 1, new byte[] {1, 1, 1, 2, 2});
firstName['2'] = new PostalBarcodeCharacter('2', 2, new byte[] {1, 1, 2, 1, 2});
firstName['3'] = new PostalBarcodeCharacter('3', 3, new byte[] {1, 1, 2, 2, 1});
firstName['4'] = new PostalBarcodeCharacter('4', 4, new byte[] {1, 2, 1, 1, 2});
firstName['5'] = new PostalBarcodeCharacter('5', 5, new byte[] {1, 2, 1, 2, 1});
firstName['6'] = new PostalBarcodeCharacter('6', 6, new byte[] {1, 2, 2, 1, 1});
firstName['7'] = new PostalBarcodeCharacter('7', 7, new byte[] {2, 1, 1, 1, 2});
firstName['8'] = new PostalBarcodeCharacter('8', 8, new byte[] {2, 1, 1, 2, 1});
firstName['9'] = new PostalBarcodeCharacter('9', 9, new byte[] {2, 1, 2, 1, 1});
firstName['*'] = new PostalBarcodeCharacter('*', 0, new byte[] {2});
}
/// <summary>
/// Sums the plain digit values with no weighting and returns the digit that brings the total up to
/// the next multiple of 10. It returns null when enableCheckSum is off.
/// </summary>
protected internal override char[] GetCheckSumSymbols() {
if (enableCheckSum) {
var checkSum= new char[1];
var sum = 0;
for (var i = data.Length - 1; i >= 0; i--) {
var digit = data[i] - '0';
sum += digit;
}
if (sum % 10 == 0) {
checkSum[0] = '0';
}
else {
// 48 is the code of '0'. For example, "12345" sums to 15, 15 % 10 = 5, and 48 + (10 - 5) gives
// '5'. A sum such as 20 takes the branch above, because 10 - 0 would give 10, which is not a
// single digit.
checkSum[0] =(char)(48 + (10 - sum % 10));
}
return checkSum;
}
return null;
}
}
/// <summary>
/// Six-digit code built on the Code 39 base, shown with a "PZN-" prefix and a mod-11 check symbol.
/// </summary>
public class PdfPznBarcode : PdfCode39Barcode {
public PdfPznBarcode() {
}
/// <summary>
/// Stores the data through the Data property after the parameterless base constructor runs, instead
/// of passing it to a base constructor.
/// </summary>
public PdfPznBarcode(string data) {
Data = data;
}
protected override void Initialize() {
base.Initialize();
allowedSymbols="0123456789";
requiredLength=new[] {6};
showCheckSum=true;
}
/// <summary>
/// Weights the symbol values read from firstName by 2, 3, 4 and so on, left to right, so six digits
/// use weights 2 to 7. It then reduces the total modulo 11.
/// </summary>
protected internal override char[] GetCheckSumSymbols() {
var sum= 0;
var weight = 2;
var symbols=GetDataToEncode(data);
for (var i = 0; i < symbols.Length; i++) {
var symbol = firstName[symbols[i]];
sum+=symbol.Data * weight;
weight++;
}
sum %= 11;
// A remainder of 10 has no check symbol, and neither does a value for which GetSymbolByValue
// returns the zero character. Both cases return null, so callers must check for null.
if (sum != 10) {
var checkSymbol=GetSymbolByValue(sum);
if (checkSymbol!=0) {
return new[] {checkSymbol};
}
}
return null;
}
protected override string GetBarcodeSymbols() {
var symbols= base.GetBarcodeSymbols();
// Puts a hyphen at index 1 of the base symbol string, right after its first character.
symbols= symbols.Insert(1, "-");
return symbols;
}
protected override string GetBarcodeText() {
var checkDigit= '\0';
if (showCheckSum) {
var checkSum=GetCheckSumSymbols();
if (checkSum != null) {
checkDigit=checkSum[0];
}
}
// The check digit is appended only when showCheckSum is set and a check symbol exists. The zero
// character '\0' marks the case where there is none.
var text="PZN-"+data;
if (checkDigit != 0) {
text+=checkDigit;
}
return text;
}
}
/// <summary>
/// Thirteen-digit code encoded with the Code 128C base. It is shown as "(01)" plus the data and
/// check digit, and is encoded with a leading 'ð' symbol and the digits "01".
/// </summary>
public class PdfScc14Barcode : PdfCode128CBarcode {
public PdfScc14Barcode() {
}
public PdfScc14Barcode(string data) : base(data) {
}
protected override void Initialize() {
base.Initialize();
allowedSymbols="0123456789";
requiredLength=new[] {13};
showCheckSum=true;
enableCheckSum=true;
}
/// <summary>
/// Weights the digits 3, 1, 3, … starting from the rightmost one, and returns the digit that rounds
/// the sum up to a multiple of 10. For "1234567890123" the weighted sum is 109, so the check digit
/// is '1'.
/// </summary>
protected internal override char[] GetCheckSumSymbols() {
if (enableCheckSum) {
var checkSum= new char[1];
var sum = 0;
var tripleWeight=true;
for (var i = data.Length - 1; i >= 0; i--) {
var weight = tripleWeight ? 3 : 1;
var digit = data[i] - '0';
sum+=digit * weight;
tripleWeight=!tripleWeight;
}
if (sum % 10 == 0) {
checkSum[0] = '0';
}
else {
checkSum[0] =(char)(48 + (10 - sum % 10));
}
return checkSum;
}
return null;
}
protected override string GetBarcodeText() {
var checkText= "";
if (showCheckSum) {
var checkSum=GetCheckSumSymbols();
if (checkSum != null) {
checkText = new string(checkSum[0], 1);
}
}
return "(01)"+data+checkText;
}
/// <summary>
/// Expects enableCheckSum to be on: if it is off, GetCheckSumSymbols returns null and checkSum[0]
/// throws.
/// </summary>
protected override string GetBarcodeSymbols() {
var start= startSymbol==0 || !showStartStopCharacters ? "" : new string(startSymbol, 1);
var stop = stopSymbol==0 || !showStartStopCharacters ? "" : new string(stopSymbol, 1);
var fnc1 = new string('ð', 1);
var checkSum = GetCheckSumSymbols();
var checkText = new string(checkSum[0], 1);
// The encoded digits and the symbol from GetFnc1CheckSymbol both use the same string, made of
// "01", the data and the check digit. The 'ð' symbol goes before them and the optional start and
// stop symbols wrap the whole string.
var symbols=start+fnc1+GetDataToEncode("01"+data+checkText)+GetFnc1CheckSymbol("01"+data+checkText)+stop;
return symbols;
}
}
/// <summary>
/// Adds nothing of its own: every setting and method comes from PdfRm4sccBarcode.
/// </summary>
public class PdfSingaporePostBarcode : PdfRm4sccBarcode {
public PdfSingaporePostBarcode() {
}
public PdfSingaporePostBarcode(string data) : base(data) {
}
}
/// <summary>
/// Seventeen-digit code with the same 3-1 weighted check as PdfScc14Barcode. It uses "(00)" for the
/// printed text and "00" in front of the encoded digits.
/// </summary>
public class PdfSscc18Barcode : PdfCode128CBarcode {
public PdfSscc18Barcode() {
}
public PdfSscc18Barcode(string data) : base(data) {
}
protected override void Initialize() {
base.Initialize();
allowedSymbols="0123456789";
requiredLength=new[] {17};
showCheckSum=true;
enableCheckSum=true;
}
/// <summary>
/// With 17 digits the rightmost one gets weight 3 and so does the leftmost, since odd lengths start
/// and end on the same weight.
/// </summary>
protected internal override char[] GetCheckSumSymbols() {
if (enableCheckSum) {
var checkSum= new char[1];
var sum = 0;
var tripleWeight=true;
for (var i = data.Length - 1; i >= 0; i--) {
var weight = tripleWeight ? 3 : 1;
var digit = data[i] - '0';
sum+=digit * weight;
tripleWeight=!tripleWeight;
}
if (sum % 10 == 0) {
checkSum[0] = '0';
}
else {
checkSum[0] =(char)(48 + (10 - sum % 10));
}
return checkSum;
}
return null;
}
protected override string GetBarcodeText() {
var checkText= "";
if (showCheckSum) {
var checkSum=GetCheckSumSymbols();
if (checkSum != null) {
checkText = new string(checkSum[0], 1);
}
}
return "(00)"+data+checkText;
}
protected override string GetBarcodeSymbols() {
var start= startSymbol==0 || !showStartStopCharacters ? "" : new string(startSymbol, 1);
var stop = stopSymbol==0 || !showStartStopCharacters ? "" : new string(stopSymbol, 1);
var fnc1 = new string('ð', 1);
var checkSum = GetCheckSumSymbols();
var checkText = new string(checkSum[0], 1);
var symbols=start+fnc1+GetDataToEncode("00"+data+checkText)+GetFnc1CheckSymbol("00"+data+checkText)+stop;
return symbols;
}
}
/// <summary>
/// Eleven-digit code encoded through the EAN base with an extra leading zero.
/// </summary>
public class PdfUpcaBarcode : PdfEanBarcode {
public PdfUpcaBarcode() {
}
public PdfUpcaBarcode(string data) : base(data) {
}
protected override void Initialize() {
base.Initialize();
separateCheckDigit=true;
splitData=true;
requiredLength=new[] {11};
groupEncodeCount=6;
groupDisplayCount=5;
}
/// <summary>
/// Requires GetCheckSumSymbols to return a non-null array whenever enableCheckSum is set. With the
/// flag off, the text is the 11 data digits alone.
/// </summary>
protected override string GetBarcodeText() {
char[] checkSum = null;
var checkText="";
if (enableCheckSum) {
checkSum=GetCheckSumSymbols();
checkText += checkSum[0];
}
return data+checkText;
}
protected override string GetBarcodeSymbols() {
var start= startSymbol==0 || !showStartStopCharacters ? "" : new string(startSymbol, 1);
var stop = stopSymbol==0 || !showStartStopCharacters ? "" : new string(stopSymbol, 1);
var text = GetBarcodeText();
// Prefixing "0" to the 12-character text (11 digits plus the check digit) gives the base
// GetDataToEncode 13 digits.
var symbols=start+GetDataToEncode("0"+text)+stop;
return symbols;
}
}
/// <summary>
/// Seven-digit compressed code: a leading digit, which must be '0' or '1', then six encoded digits.
/// The check digit is taken from the expanded 11-digit form and is carried only by the parity of
/// the six encoded digits.
/// </summary>
public class PdfUpceBarcode : PdfEanBarcode {
/// <summary>
/// Twenty rows of six entries. Rows 0 to 9 are chosen by the check digit when data starts with '0',
/// and rows 10 to 19 when it starts with '1'.
/// </summary>
private byte[][] parityPatterns;
public PdfUpceBarcode() {
}
public PdfUpceBarcode(string data) : base(data) {
}
protected override void Initialize() {
base.Initialize();
separateCheckDigit=true;
splitData=false;
requiredLength=new[] {7};
parityPatterns=new byte[20][];
parityPatterns[0]=new byte[] {0x10, 0x10, 0x10, 0, 0, 0};
parityPatterns[1]=new byte[] {0x10, 0x10, 0, 0x10, 0, 0};
parityPatterns[2]=new byte[] {0x10, 0x10, 0, 0, 0x10, 0};
parityPatterns[3]=new byte[] {0x10, 0x10, 0, 0, 0, 0x10};
parityPatterns[4]=new byte[] {0x10, 0, 0x10, 0x10, 0, 0};
parityPatterns[5]=new byte[] {0x10, 0, 0, 0x10, 0x10, 0};
parityPatterns[6]=new byte[] {0x10, 0, 0, 0, 0x10, 0x10};
parityPatterns[7]=new byte[] {0x10, 0, 0x10, 0, 0x10, 0};
parityPatterns[8]=new byte[] {0x10, 0, 0x10, 0, 0, 0x10};
parityPatterns[9]=new byte[] {0x10, 0, 0, 0x10, 0, 0x10};
parityPatterns[10]=new byte[] {0, 0, 0, 0x10, 0x10, 0x10};
parityPatterns[11]=new byte[] {0, 0, 0x10, 0, 0x10, 0x10};
parityPatterns[12]=new byte[] {0, 0, 0x10, 0x10, 0, 0x10};
parityPatterns[13]=new byte[] {0, 0, 0x10, 0x10, 0x10, 0};
parityPatterns[14]=new byte[] {0, 0x10, 0, 0, 0x10, 0x10};
parityPatterns[15]=new byte[] {0, 0x10, 0x10, 0, 0, 0x10};
parityPatterns[16]=new byte[] {0, 0x10, 0x10, 0x10, 0, 0};
parityPatterns[17]=new byte[] {0, 0x10, 0, 0x10, 0, 0x10};
parityPatterns[18]=new byte[] {0, 0x10, 0, 0x10, 0x10, 0};
parityPatterns[19]=new byte[] {0, 0x10, 0x10, 0, 0x10, 0};
firstName['ÿ']=new BarcodeCharacter('ÿ', 0, new byte[] {0, 1, 1, 1, 1, 1, 1});
}
/// <summary>
/// The check digit is computed on the expanded form, not on the seven input digits, and is appended
/// to the text: "0123453" prints as eight characters.
/// </summary>
protected override string GetBarcodeText() {
var upca=ExpandToUpca(data);
var checkSum=GetCheckSumSymbols(upca);
var checkText = new string(checkSum);
return data+checkText;
}
protected override string GetBarcodeSymbols() {
var start= startSymbol==0 || !showStartStopCharacters ? "" : new string(startSymbol, 1);
var stop = stopSymbol==0 || !showStartStopCharacters ? "" : new string(stopSymbol, 1);
// The leading digit is dropped from the encoded symbols, so exactly six digits reach
// GetDataToEncode and match the six parity entries.
var symbols=start+GetDataToEncode(data.Substring(1))+stop;
return symbols;
}
/// <summary>
/// Picks the parity row from the field data, not from originalData, so the row always depends on
/// the full seven digits even though only six are passed in.
/// </summary>
protected override string GetDataToEncode(string originalData) {
var encoded= new StringBuilder();
var upca=ExpandToUpca(data);
var checkSum=GetCheckSumSymbols(upca);
var parityIndex = checkSum[0] - '0';
// For example, check digit '3' with leading digit '0' selects row 3, and with leading digit '1' it
// selects row 13.
parityIndex=data[0] == '0' ? parityIndex : parityIndex + 10;
var parity=parityPatterns[parityIndex];
for (var i = 0; i < originalData.Length; i++) {
var digit= originalData[i] - '0';
// Adds the row entry to the digit's value, not to its character code, so under an entry of 0x10 a
// digit 1 becomes character 0x11, and under 0 it stays 0x01. originalData longer than six
// characters would run past the row.
encoded.Append((char) (digit + parity[i]));
}
return encoded.ToString();
}
/// <summary>
/// The seventh input digit decides which digits are padded with zeros. All four branches produce
/// ten characters, which the leading digit makes eleven. For example, "0123453" ends in '3', so it
/// gives "123" + "00000" + "45", returned as "01230000045".
/// </summary>
private string ExpandToUpca(string upceData) {
var expanded="";
if (upceData[6]=='0' || upceData[6]=='1' || upceData[6]=='2') {
expanded=upceData.Substring(1, 2)+upceData.Substring(6, 1)+"0000"+upceData.Substring(3, 3);
}
if (upceData[6]=='3') {
expanded=upceData.Substring(1, 3)+"00000"+upceData.Substring(4, 2);
}
if (upceData[6]=='4') {
expanded=upceData.Substring(1, 4)+"00000"+upceData.Substring(5, 1);
}
if (upceData[6]=='5' || upceData[6]=='6' || upceData[6]=='7' || upceData[6]=='8' || upceData[6]=='9') {
expanded=upceData.Substring(1, 5)+"0000"+upceData.Substring(6, 1);
}
return upceData.Substring(0, 1)+expanded;
}
protected internal override bool ValidateData(string rawData) {
var isValid=base.ValidateData(rawData);
// The extra test reads rawData[0] only when the base check already passed, and it rejects any
// leading digit other than '0' or '1'.
if (isValid && rawData[0]!='0' && rawData[0]!='1') {
isValid=false;
}
return isValid;
}
}
/// <summary>
/// Single-letter barcode drawn from fixed bar patterns, with no text, no check digit and no start
/// or stop symbols.
/// </summary>
public class PdfUspsFimBarcode : Pdf1DBarcode {
public PdfUspsFimBarcode() {
}
public PdfUspsFimBarcode(string data) : base(data) {
}
/// <summary>
/// Does not call base.Initialize: every setting the class relies on is assigned here.
/// requiredLength limits the data to one of the letters A to D.
/// </summary>
protected override void Initialize() {
startSymbol='\0';
stopSymbol='\0';
enableCheckSum=false;
showCheckSum=false;
allowedSymbols="ABCD";
intercharacterGapSize=0;
requiredLength=new[] {1};
barcodeTextPosition=PdfBarcodeTextPosition.None;
firstName['A'] = new BarcodeCharacter('A', 0, new byte[] {1, 1, 1, 5, 1, 5, 1, 1, 1});
firstName['B'] = new BarcodeCharacter('B', 1, new byte[] {1, 3, 1, 1, 1, 3, 1, 1, 1, 3, 1});
firstName['C'] = new BarcodeCharacter('C', 2, new byte[] {1, 1, 1, 3, 1, 3, 1, 3, 1, 1, 1});
firstName['D'] = new BarcodeCharacter('D', 3, new byte[] {1, 1, 1, 1, 1, 3, 1, 3, 1, 1, 1, 1, 1});
}
}
/// <summary>
/// Draws its symbols as horizontal bars stacked from top to bottom, so its width and height are
/// computed the other way round from a normal 1D barcode.
/// </summary>
public class PdfUspsHorizontalBarcode : Pdf1DBarcode {
public PdfUspsHorizontalBarcode() {
}
public PdfUspsHorizontalBarcode(string data) : base(data) {
}
protected override void Initialize() {
// Does not call base.Initialize, and sets all four quiet zones to one unit each. The stop symbol
// 'E' is not in allowedSymbols, so it can only come from the stop position.
QuietZones.Left=QuietZones.Right=QuietZones.Top=QuietZones.Bottom=1;
stopSymbol='E';
barcodeTextPosition=PdfBarcodeTextPosition.None;
allowedSymbols="1";
xDimension=9;
yDimension=72;
intercharacterGapSize=0;
firstName['1']=new BarcodeCharacter('1', 1, new byte[] {1, 1});
firstName['E']=new BarcodeCharacter('E', 1, new byte[] {1});
}
/// <summary>
/// The width is the bar length (yDimension) plus the top and bottom quiet zones in xDimension
/// units. With both zones at 1 and no text this is 72 + 2 × 9 = 90. Text above or below adds the
/// font size only when a font is set.
/// </summary>
protected override double GetActualWidth() {
var actualWidth= yDimension + (QuietZoneTop + QuietZoneBottom) * xDimension;
if (barcodeTextPosition == PdfBarcodeTextPosition.Top || barcodeTextPosition == PdfBarcodeTextPosition.Bottom) {
if (font != null) {
actualWidth+=font.Size;
}
}
return actualWidth;
}
/// <summary>
/// The height scales with GetBarcodeWidth, counted in xDimension steps.
/// </summary>
protected override double GetActualHeight() {
return GetBarcodeWidth() * xDimension;
}
protected internal override void Render() {
var symbols= GetBarcodeSymbols();
var actualWidth = GetActualWidth();
// A zero width makes Render draw nothing, not even the background.
if (actualWidth== 0d) {
return;
}
double textWidth = 0;
double textHeight = 0;
var height = Height;
var width = Width;
var barTop = top + QuietZoneTop * xDimension;
var text = GetBarcodeText();
if (barcodeTextPosition != PdfBarcodeTextPosition.None) {
// Reaching this line requires a non-null font. Initialize sets the text position to None, so it is
// skipped unless the position is changed later.
textWidth=font.GetTextWidth(text);
textHeight = font.Size;
}
if (backgroundColor!=null) {
// The background covers the full Width × Height before any bar is drawn, so the bars paint over
// it.
painter.BuildNode(left, top, width, height, backgroundColor);
}
// The reduced height is used only for placing the text, not for the bars.
height -= (QuietZoneTop + QuietZoneBottom) * xDimension;
if (barcodeTextPosition != PdfBarcodeTextPosition.None) {
if (barcodeTextPosition== PdfBarcodeTextPosition.Top || barcodeTextPosition== PdfBarcodeTextPosition.Bottom) {
if (barcodeTextPosition== PdfBarcodeTextPosition.Top) {
// Top text pushes the first bar down by the font size plus one unit.
barTop=barTop + textHeight + 1;
}
}
}
var barLeft= left + QuietZoneLeft * xDimension;
for (var i = 0; i < symbols.Length; i++) {
// Each symbol becomes one bar of length yDimension and thickness xDimension. The next bar starts
// two xDimension units lower, which leaves a one-unit gap between bars.
painter.BuildNode(barLeft, barTop, yDimension, xDimension, barColor);
barTop+=2 * xDimension;
}
if (barcodeTextPosition != PdfBarcodeTextPosition.None) {
var verticalAlign= (barcodeTextPosition==PdfBarcodeTextPosition.Top || barcodeTextPosition==PdfBarcodeTextPosition.TopEmbedded) ? PdfStringVerticalAlign.Top: PdfStringVerticalAlign.Bottom;
painter.DrawString(text, font, left, top + QuietZoneTop * xDimension, actualWidth, height, textWidth, verticalAlign, textColor, backgroundColor);
}
}
protected override string GetDataToEncode(string originalData) {
// Encodes one '1' fewer than the data length: "111" becomes "11". Empty data makes PadLeft receive
// -1 and throw ArgumentOutOfRangeException.
return "".PadLeft(originalData.Length - 1, '1');
}
}
/// <summary>
/// Numeric Code 128C barcode of 21 or 29 digits. A mod-10 check digit is appended to the data, and
/// the Code 128 check symbol is computed over data plus check digit.
/// </summary>
public class PdfUspsPicBarcode : PdfCode128CBarcode {
public PdfUspsPicBarcode() {
}
public PdfUspsPicBarcode(string data) : base(data) {
}
protected override void Initialize() {
base.Initialize();
allowedSymbols="0123456789";
requiredLength=new[] {21, 29};
showCheckSum=true;
enableCheckSum=true;
}
protected override string GetBarcodeText() {
// GetDataForChecksum returns the input plus one check digit, so a text length of 22 means 21 input
// digits. Any other length is treated as 30 and split 3-5-4-4-4-4-4-2.
var text=GetDataForChecksum();
if (text.Length==22) {
// For a 22-digit result, the groups are 4-4-4-4-4-2.
return text.Substring(0, 4)+' '+text.Substring(4, 4)+' '+text.Substring(8, 4)+' '+text.Substring(12, 4)+' '+text.Substring(16, 4)+' '+text.Substring(20);
}
return text.Substring(0, 3)+' '+text.Substring(3, 5)+' '+text.Substring(8, 4)+' '+text.Substring(12, 4)+' '+text.Substring(16, 4)+' '+text.Substring(20, 4)+' '+text.Substring(24, 4)+' '+text.Substring(28);
}
/// <summary>
/// Returns the full data, including any "420" prefix, followed by the check digit. The check digit
/// itself is computed without that prefix.
/// </summary>
protected internal override string GetDataForChecksum() {
var digits= data;
if (digits.StartsWith("420")) {
// When the data starts with "420", the first eight characters are skipped and only the remaining
// digits count toward the check digit.
digits=digits.Substring(8);
}
var oddSum=0;
var evenSum=0;
for (var i = 0; i < digits.Length; i++) {
if (i % 2==0) {
// Even positions, counted from 0 on the left, are weighted 3 and odd ones 1. For "1234" this gives
// 3 + 2 + 9 + 4 = 18.
evenSum += 3 * (digits[i] - '0');
}
else {
oddSum+=digits[i] - '0';
}
}
var checkDigit=(oddSum+evenSum) % 10;
// Continuing the example, 18 % 10 = 8 and (10 - 8) % 10 = 2. The outer % 10 turns a result of 10
// into 0 when the sum is already a multiple of 10.
checkDigit=(10 - checkDigit) % 10;
var result=data+(char)(checkDigit+'0');
return result;
}
/// <summary>
/// The Code 128 check symbol, counting the FNC1 that leads the data.
/// </summary>
protected internal override char[] GetCheckSumSymbols() {
return new[] {GetFnc1CheckSymbol(GetDataForChecksum())};
}
protected override string GetBarcodeSymbols() {
var start= startSymbol==0 || !showStartStopCharacters ? "" : new string(startSymbol, 1);
var stop = stopSymbol==0 || !showStartStopCharacters ? "" : new string(stopSymbol, 1);
var fnc1 = new string('ð', 1);
var checkSum = GetCheckSumSymbols();
var checksumData=GetDataForChecksum();
// The encoded digits and the check symbol both come from the same GetDataForChecksum result, and
// the 'ð' symbol is placed before the digits.
var symbols=start+fnc1+GetDataToEncode(checksumData)+checkSum[0]+stop;
return symbols;
}
}
/// <summary>
/// Base color: a color space plus component values that each subclass supplies through
/// GetComponents.
/// </summary>
public abstract class PdfColor {
private PdfColorSpace colorSpace;
public PdfColor(PdfColorSpace colorSpace) {
// A null color space is rejected here, so later members can use colorSpace without a null check.
if (colorSpace == null) {
throw new ArgumentNullException("colorSpace", "colorSpace cannot be null.");
}
this.colorSpace=colorSpace;
}
public PdfColorSpace ColorSpace {
get {
return colorSpace;
}
}
internal double[] Components {
get {
// Builds a new array on every access, sized by the color space's component count and filled from
// offset 0.
var values= new double[colorSpace.ColorComponentCount];
GetComponents(values, 0);
return values;
}
}
public override int GetHashCode() {
return base.GetHashCode();
}
/// <summary>
/// Writes this color's components into values starting at offset and returns how many it wrote.
/// PdfCalGrayColor writes one.
/// </summary>
internal abstract int GetComponents(double[] values, int offset);
internal bool MatchesComponents(double[] values) {
var result = false;
return result;
}
public virtual PdfRgbColor ToRgbColor() {
// Converts through the color space, so the result depends on that space's ConvertToRgb override.
return colorSpace.ToRgbColor(Components);
}
public abstract PdfColor Copy();
}
/// <summary>
/// Single-component gray color whose value must stay in the range 0 to 1. The value is 0 until Gray
/// is set.
/// </summary>
public class PdfCalGrayColor : PdfColor {
private double gray;
public PdfCalGrayColor(PdfCalGrayColorSpace colorSpace): base(colorSpace) {
}
public double Gray {
get {
return gray;
}
set {
// Both ends are allowed: 0 and 1 pass, while -0.1 or 1.1 throw ArgumentOutOfRangeException.
if (value < 0 || value > 1) {
throw new ArgumentOutOfRangeException("Gray", "Gray cannot be less than 0 or greater than 1");
}
gray=value;
}
}
/// <summary>
/// Two colors are equal only when their color spaces are equal by Equals and their gray values
/// match exactly. Another type, or null, returns false.
/// </summary>
public override bool Equals(object obj) {
var other= obj as PdfCalGrayColor;
if (other==null) {
return false;
}
if (!ColorSpace.Equals(other.ColorSpace)) {
return false;
}
return other.Gray == Gray;
}
public override int GetHashCode() {
// Hashes the gray value only, which is consistent with Equals because equal colors always have
// equal gray values.
return gray.GetHashCode();
}
public override PdfColor Copy() {
// The constructor only accepts a PdfCalGrayColorSpace, so this cast succeeds. The copy shares the
// same color-space instance.
var copy= new PdfCalGrayColor(ColorSpace as PdfCalGrayColorSpace);
copy.Gray=Gray;
return copy;
}
internal override int GetComponents(double[] values, int offset) {
values[offset]=this.gray;
return 1;
}
}
/// <summary>
/// Base color space. It holds the underlying COS object, a generated resource name, the PDF stroke
/// and fill operators, and a scratch buffer used during RGB conversion.
/// </summary>
public class PdfColorSpace {
protected byte[] workBuffer;
protected string strokeOperator;
protected string fillOperator;
private Mivoza.Pdf.Core.Cos.PdfCosObject cosObject;
protected string name;
protected PdfColorSpaceType type;
internal PdfColorSpace(Mivoza.Pdf.Core.Cos.PdfCosObject cosObject) {
// The COS object may be null. CreateFromCosColorSpace passes the array it was given, and other
// callers may pass nothing.
this.cosObject=cosObject;
type=PdfColorSpaceType.Unknown;
// A new GUID gives every instance a distinct name: "/CS_" followed by 32 uppercase hex digits.
name="/CS_"+Guid.NewGuid().ToString("N").ToUpper();
// SC and sc are the PDF operators that set the stroke and fill color in the current color space.
strokeOperator="SC";
fillOperator="sc";
// This buffer is shared by every ToRgbColor call on this instance. Only its first three
// bytes are read back as R, G, B.
workBuffer=new byte[8];
}
internal string StrokeOperator {
get {
return strokeOperator;
}
}
internal string FillOperator {
get {
return fillOperator;
}
}
internal Mivoza.Pdf.Core.Cos.PdfCosObject CosColorSpace {
get {
return cosObject;
}
set {
cosObject=value;
}
}
public Mivoza.Pdf.Core.Cos.PdfCosObject CosObject {
get {
return cosObject;
}
}
internal virtual string Name {
get {
return name;
}
set {
name=value;
}
}
public PdfColorSpaceType Type {
get {
return type;
}
}
public virtual int ColorComponentCount {
get {
return 1;
}
}
internal virtual PdfColorSpaceType DeviceType {
get {
return PdfColorSpaceType.Gray;
}
}
internal virtual PdfRgbColor ToRgbColor(double[] values) {
// The base ConvertToRgb is empty, so the returned color depends on an override writing the first
// three bytes of workBuffer.
ConvertToRgb(values, 0, workBuffer, 0);
var rgbColor = new PdfRgbColor(workBuffer[0], workBuffer[1], workBuffer[2]);
return rgbColor;
}
[EditorBrowsable(EditorBrowsableState.Never)]
public virtual void ConvertToRgb(double[] color, int colorOffset, byte[] rgb, int rgbOffset) {
}
[EditorBrowsable(EditorBrowsableState.Never)]
public virtual void Init() {
}
/// <summary>
/// Converts color components to the components of the space's device equivalent; a device space
/// copies them as they are.
/// </summary>
internal virtual void ToDeviceComponents(double[] components, int componentsOffset, double[] resultComponents, int resultComponentsOffset) {
Array.Copy(components, componentsOffset, resultComponents, resultComponentsOffset, ColorComponentCount);
}
internal virtual PdfColor CreateColor(double[] values) {
return null;
}
[EditorBrowsable(EditorBrowsableState.Never)]
public static PdfColorSpace CreateFromCosColorSpace(Mivoza.Pdf.Core.Cos.PdfCosObject cosColorSpace) {
PdfColorSpace colorSpace = null;
var cosName=cosColorSpace as Mivoza.Pdf.Core.Cos.PdfCosName;
if (cosName!=null) {
// The name form also accepts the abbreviated names /RGB, /CMYK and /G. An unlisted name, such as
// /Indexed, gives null.
if (cosName.Value=="/DeviceRGB" || cosName.Value=="/RGB") {
colorSpace=new PdfRgbColorSpace();
}
else if (cosName.Value=="/DeviceCMYK" || cosName.Value=="/CMYK") {
colorSpace=new PdfCmykColorSpace();
}
else if (cosName.Value=="/DeviceGray" || cosName.Value=="/G") {
colorSpace=new PdfGrayColorSpace();
}
else if (cosName.Value=="/Pattern") {
// Pattern spaces are built without their COS object, both here and in the array branch below.
colorSpace=new PdfPatternColorSpace(null);
}
}
else {
var cosArray=cosColorSpace as Mivoza.Pdf.Core.Cos.PdfCosArray;
if (cosArray!=null && cosArray.Length > 0) {
// Only element 0 is compared. The device families ignore any further elements, while the
// parameterised families receive the whole array to read their own settings.
var family = cosArray.GetElementAsString(0);
if (family=="/DeviceRGB") {
colorSpace=new PdfRgbColorSpace();
}
else if (family=="/DeviceCMYK") {
colorSpace=new PdfCmykColorSpace();
}
else if (family=="/DeviceGray") {
colorSpace=new PdfGrayColorSpace();
}
else if (family=="/ICCBased") {
colorSpace=new PdfIccColorSpace(cosArray);
}
else if (family=="/Indexed" || family=="/I") {
colorSpace=new PdfIndexedColorSpace(cosArray);
}
else if (family=="/Separation") {
colorSpace=new PdfSeparationColorSpace(cosArray);
}
else if (family=="/Lab") {
colorSpace=new PdfLabColorSpace(cosArray);
}
else if (family=="/CalGray") {
colorSpace=new PdfCalGrayColorSpace(cosArray);
}
else if (family=="/CalRGB") {
colorSpace=new PdfCalRgbColorSpace(cosArray);
}
else if (family=="/DeviceN") {
colorSpace=new PdfDeviceNColorSpace(cosArray);
}
else if (family=="/Pattern") {
colorSpace=new PdfPatternColorSpace(null);
}
else {
// An unrecognised family in array form does not give null: it produces a plain PdfColorSpace that
// keeps the array and has type Unknown.
colorSpace=new PdfColorSpace(cosArray);
}
}
}
return colorSpace;
}
}
}
