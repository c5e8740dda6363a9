/*
 * Base type for content stream operators: it holds an operator type and maps it to the keyword
 * written in a PDF content stream. A static table built once gives the keyword for each supported
 * type. WriteTo writes that keyword, and subclasses that carry operands write them first and then
 * call the base WriteTo, so the keyword ends up last. The two TypeOfOpCode overloads go the other
 * way, packing the characters of a keyword into an integer that is cast straight to the operator
 * type.
 */
using System;
using System.Collections.Generic;
using System.IO;


using Mivoza.Pdf;

namespace Mivoza.Pdf.Graphics.Operators
{
    /// <summary>
    /// Represents a base primitive content stream operator.
    /// </summary>
    public class PdfContentStreamOperator
    {
        /// <summary>
        /// Shared by all instances and filled only in the static constructor. A type missing from
        /// this table makes OpCode, OpCodeOf and WriteTo throw KeyNotFoundException.
        /// </summary>
        private static Dictionary<PdfContentStreamOperatorType, string> opCodes;

        /// <summary>
        /// Runs once, before the class is first used. BeginImageData maps to ID, while BeginImage
        /// maps to BI. Keywords that differ only in case, such as f and F or q and Q, belong to
        /// distinct types.
        /// </summary>
        static PdfContentStreamOperator()
        {
            opCodes = new Dictionary<PdfContentStreamOperatorType, string>();
            opCodes[PdfContentStreamOperatorType.CloseFillNonZeroStroke] = "b";
            opCodes[PdfContentStreamOperatorType.FillNonZeroStroke] = "B";
            opCodes[PdfContentStreamOperatorType.CloseFillEvenOddStroke] = "b*";
            opCodes[PdfContentStreamOperatorType.FillEvenOddStroke] = "B*";
            opCodes[PdfContentStreamOperatorType.BeginMarkedContentPropertyList] = "BDC";
            opCodes[PdfContentStreamOperatorType.BeginImage] = "BI";
            opCodes[PdfContentStreamOperatorType.BeginMarkedContent] = "BMC";
            opCodes[PdfContentStreamOperatorType.BeginText] = "BT";
            opCodes[PdfContentStreamOperatorType.BeginCompatibilitySection] = "BX";
            opCodes[PdfContentStreamOperatorType.CCurveTo] = "c";
            opCodes[PdfContentStreamOperatorType.ConcatenateMatrix] = "cm";
            opCodes[PdfContentStreamOperatorType.SetFillColorSpace] = "cs";
            opCodes[PdfContentStreamOperatorType.SetStrokeColorSpace] = "CS";
            opCodes[PdfContentStreamOperatorType.SetLineDashPattern] = "d";
            opCodes[PdfContentStreamOperatorType.SetType3GlyphWidth] = "d0";
            opCodes[PdfContentStreamOperatorType.SetType3GlyphWidthAndBoundingBox] = "d1";
            opCodes[PdfContentStreamOperatorType.DisplayXObject] = "Do";
            opCodes[PdfContentStreamOperatorType.DefineMarkedContentPropertyList] = "DP";
            opCodes[PdfContentStreamOperatorType.EndImage] = "EI";
            opCodes[PdfContentStreamOperatorType.EndMarkedContent] = "EMC";
            opCodes[PdfContentStreamOperatorType.EndText] = "ET";
            opCodes[PdfContentStreamOperatorType.EndCompatibilitySection] = "EX";
            opCodes[PdfContentStreamOperatorType.FillNonZero] = "f";
            opCodes[PdfContentStreamOperatorType.FillNonZero2] = "F";
            opCodes[PdfContentStreamOperatorType.FillOddEven] = "f*";
            opCodes[PdfContentStreamOperatorType.SetGrayFill] = "g";
            opCodes[PdfContentStreamOperatorType.SetGrayStroke] = "G";
            opCodes[PdfContentStreamOperatorType.SetGraphicsState] = "gs";
            opCodes[PdfContentStreamOperatorType.CloseSubpath] = "h";
            opCodes[PdfContentStreamOperatorType.SetFlatnessTolerance] = "i";
            opCodes[PdfContentStreamOperatorType.BeginImageData] = "ID";
            opCodes[PdfContentStreamOperatorType.SetLineJoin] = "j";
            opCodes[PdfContentStreamOperatorType.SetLineCap] = "J";
            opCodes[PdfContentStreamOperatorType.SetCmykFill] = "k";
            opCodes[PdfContentStreamOperatorType.SetCmykStroke] = "K";
            opCodes[PdfContentStreamOperatorType.LineTo] = "l";
            opCodes[PdfContentStreamOperatorType.MoveTo] = "m";
            opCodes[PdfContentStreamOperatorType.SetMiterLimit] = "M";
            opCodes[PdfContentStreamOperatorType.DefineMarkedContent] = "MP";
            opCodes[PdfContentStreamOperatorType.EndPath] = "n";
            opCodes[PdfContentStreamOperatorType.SaveGraphicsState] = "q";
            opCodes[PdfContentStreamOperatorType.RestoreGraphicsState] = "Q";
            opCodes[PdfContentStreamOperatorType.Rectangle] = "re";
            opCodes[PdfContentStreamOperatorType.SetRgbFill] = "rg";
            opCodes[PdfContentStreamOperatorType.SetRgbStroke] = "RG";
            opCodes[PdfContentStreamOperatorType.SetRenderingIntent] = "ri";
            opCodes[PdfContentStreamOperatorType.CloseStroke] = "s";
            opCodes[PdfContentStreamOperatorType.Stroke] = "S";
            opCodes[PdfContentStreamOperatorType.SetFillColor] = "sc";
            opCodes[PdfContentStreamOperatorType.SetStrokeColor] = "SC";
            opCodes[PdfContentStreamOperatorType.SetFillColorN] = "scn";
            opCodes[PdfContentStreamOperatorType.SetStrokeColorN] = "SCN";
            opCodes[PdfContentStreamOperatorType.SetShading] = "sh";
            opCodes[PdfContentStreamOperatorType.MoveStartNextTextLine] = "T*";
            opCodes[PdfContentStreamOperatorType.SetCharacterSpacing] = "Tc";
            opCodes[PdfContentStreamOperatorType.MoveTextPosition] = "Td";
            opCodes[PdfContentStreamOperatorType.MoveTextPositionSetLeading] = "TD";
            opCodes[PdfContentStreamOperatorType.SetTextFontAndSize] = "Tf";
            opCodes[PdfContentStreamOperatorType.ShowText] = "Tj";
            opCodes[PdfContentStreamOperatorType.ShowText2] = "TJ";
            opCodes[PdfContentStreamOperatorType.SetTextLeading] = "TL";
            opCodes[PdfContentStreamOperatorType.SetTextMatrix] = "Tm";
            opCodes[PdfContentStreamOperatorType.SetTextRendering] = "Tr";
            opCodes[PdfContentStreamOperatorType.SetTextRise] = "Ts";
            opCodes[PdfContentStreamOperatorType.SetWordSpacing] = "Tw";
            opCodes[PdfContentStreamOperatorType.SetTextHorizontalScaling] = "Tz";
            opCodes[PdfContentStreamOperatorType.VCurveTo] = "v";
            opCodes[PdfContentStreamOperatorType.SetLineWidth] = "w";
            opCodes[PdfContentStreamOperatorType.SetClipNonZero] = "W";
            opCodes[PdfContentStreamOperatorType.SetClipEvenOdd] = "W*";
            opCodes[PdfContentStreamOperatorType.YCurveTo] = "y";
            opCodes[PdfContentStreamOperatorType.ShowText3] = "'";
            opCodes[PdfContentStreamOperatorType.ShowText4] = "\"";
        }

        /// <summary>
        /// Set only through the internal Context setter; the constructor leaves it null.
        /// </summary>
        private PdfContentStreamContainer context;
        private PdfContentStreamOperatorType type;

        /// <summary>
        /// Initializes a new instance of the PdfContentStreamOperator class with the specified operator type.
        /// </summary>
        public PdfContentStreamOperator(PdfContentStreamOperatorType type)
        {
            this.type = type;
        }

        /// <summary>
        /// Gets the container this operator belongs to.
        /// </summary>
        public PdfContentStreamContainer Context
        {
            get
            {
                return this.context;
            }
            internal set
            {
                this.context = value;
            }
        }

        /// <summary>
        /// Gets or sets content stream operator type.
        /// </summary>
        public PdfContentStreamOperatorType Type
        {
            get
            {
                return this.type;
            }
            // Changing the type changes the keyword that OpCode and WriteTo produce from then on.
            set
            {
                this.type = value;
            }
        }

        /// <summary>
        /// Gets the operator char sequence.
        /// </summary>
        public string OpCode
        {
            get
            {
                // Looks the keyword up in the static table; for example, ConcatenateMatrix yields
                // cm.
                return opCodes[this.type];
            }
        }

        /// <summary>
        /// Writes only the keyword, with no whitespace of its own. The marked-content overrides
        /// write their operands, each followed by a space, before calling this method.
        /// </summary>
        internal virtual void WriteTo(Stream stream)
        {
            Pcl.PdfSyntaxWriter.WriteText(stream, opCodes[this.type]);
        }

        //interprets character sequences as content type enumeration
        internal static PdfContentStreamOperatorType TypeOfOpCode(string opCode)
        {
            // Treats the keyword as a base-256 number with the last character as the lowest byte.
            // For cm, c is 99 and m is 109, so v = 109 + 99 × 256 = 25453. The result is cast
            // without any check, so it names an enum member only when that member's numeric value
            // equals this packing.
            int v = 0;
            int gh = 1;
            for (int o = opCode.Length - 1; o >= 0; o--)
            {
                v += opCode[o] * gh;
                // gh grows by a factor of 256 per character, so four characters fill all 32 bits
                // of the int. The longest keywords in the table, such as BDC or EMC, have three
                // characters.
                gh *= 256;
            }

            return (PdfContentStreamOperatorType)v;
        }

        //interprets content type enumeration as operator char sequence
        internal static string OpCodeOf(PdfContentStreamOperatorType type)
        {
            // Same lookup as OpCode, but static, for callers that hold only a type.
            return PdfContentStreamOperator.opCodes[type];
        }

        //interprets characters sequences as content type enumeration 
        internal static PdfContentStreamOperatorType TypeOfOpCode(byte[] buffer, int length)
        {
            // Same packing as the string overload, but it reads the first length bytes of a
            // buffer, so bytes read from a stream need no string conversion. For the bytes of Tf,
            // 84 × 256 + 102 gives 21606.
            int v = 0;
            int gh = 1;
            for (int o = length - 1; o >= 0; o--)
            {
                v += buffer[o] * gh;
                gh *= 256;
            }
            return (PdfContentStreamOperatorType)v;
        }
    }
}
