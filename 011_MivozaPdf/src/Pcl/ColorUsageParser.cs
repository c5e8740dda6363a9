using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics.Operators;
using Mivoza.Pdf.Content;
using System.Collections.Generic;

namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// Processes file content graphic instructions.
    /// </summary>
    internal class ColorUsageParser : PdfContentParser
    {
        private bool rgb;

        private bool cmyk;

        private bool gray;

        /// <summary>
        /// Holds the forms now being parsed; nested parsers share it so that a form which draws
        /// itself is not parsed again.
        /// </summary>
        private HashSet<PdfCosStream> openForms = new HashSet<PdfCosStream>();

        /// <summary>
        /// Construct new instance.
        /// </summary>
        internal ColorUsageParser()
        {

        }

        internal bool CleanStream
        {
            get
            {
                return rgb;
            }
        }

        internal bool CopyDialog
        {
            get
            {
                return cmyk;
            }
        }

        internal bool DeleteDialog
        {
            get
            {
                return gray;
            }
        }

        public override void HandleOperator(PdfContentStreamOperatorType op, double[] doubleOperands, List<PdfCosObject> objectOperands)
        {
            // A form XObject is parsed with its own parser, and its colour flags are added into
            // this one.
            if (op == PdfContentStreamOperatorType.DisplayXObject)
            {
                PdfCosName xobjectName = objectOperands[0] as PdfCosName;
                PdfCosStream xobjectStream = FindXObjectInResources(context as PdfCosDictionary, xobjectName);

                if (xobjectStream != null)
                {
                    string subtype = xobjectStream.GetKeyValueAsString("/Subtype", "");
                    // Add returns false when the form is already open, which stops recursion on
                    // cycles.
                    if (subtype == "/Form" && openForms.Add(xobjectStream))
                    {
                        ColorUsageParser formParser = new ColorUsageParser();
                        formParser.openForms = openForms;
                        // The parent link lets lookups inside the form fall back to the calling
                        // resources; it is cleared again afterwards.
                        xobjectStream[PdfNames.Parent] = context as PdfCosDictionary;
                        formParser.Context = xobjectStream;
                        try
                        {
                            formParser.ParseContent(xobjectStream.DecodedStream, false, true);
                        }
                        finally
                        {
                            // Removed in finally so a failed parse does not leave the form marked
                            // as open.
                            openForms.Remove(xobjectStream);
                        }
                        xobjectStream[PdfNames.Parent] = null;
                        // The flags are only ever OR-ed, so once set they stay set.
                        rgb = rgb || formParser.CleanStream;
                        cmyk = cmyk || formParser.CopyDialog;
                        gray = gray || formParser.DeleteDialog;
                    }
                }
            }
            else if (op == PdfContentStreamOperatorType.BeginImage)
            {
                //skip image contents
                logID.ParseDictionary(workBuffer, 0L, 0);

                int byteValue = logID.Stream.ReadByte();

				// trim eol marker 
				if (byteValue == '\r')
				{
					if (logID.Stream.Peek() == '\n')
						byteValue = logID.Stream.ReadByte();
				}

				int prevByteValue = 0;

                while (byteValue != -1)
                {
                    if (byteValue == 'E')
                    {
                        byteValue = logID.Stream.ReadByte();

                        // EI counts only when followed by a delimiter and preceded by a delimiter
                        // or '>', so the same bytes inside image data are passed over.
                        if (byteValue == 'I' && PdfSyntax.IsWhiteSpace(logID.Stream.Peek()))
                        {
                            if (PdfSyntax.IsWhiteSpace(prevByteValue) || prevByteValue == '>')
                            {
                                break;
                            }
                            else if (prevByteValue == '~')
                            {
                                // EI preceded by '~' ends handling of this operator at once.
                                return;
                            }
                        }
                    }

                    prevByteValue = byteValue;
                    byteValue = logID.Stream.ReadByte();
                }
            }
            else if (op == PdfContentStreamOperatorType.SetStrokeColorSpace)
            {
                PdfCosName colorSpaceName = objectOperands[0] as PdfCosName;
                // Only device colour spaces named directly are counted; other names set no flag.
                rgb = rgb || colorSpaceName.Value == "/DeviceRGB";
                cmyk = cmyk || colorSpaceName.Value == "/DeviceCMYK";
                gray = gray || colorSpaceName.Value == "/DeviceGray";
            }
            else if (op == PdfContentStreamOperatorType.SetFillColorSpace)
            {
                PdfCosName colorSpaceName = objectOperands[0] as PdfCosName;
                rgb = rgb || colorSpaceName.Value == "/DeviceRGB";
                cmyk = cmyk || colorSpaceName.Value == "/DeviceCMYK";
                gray = gray || colorSpaceName.Value == "/DeviceGray";
            }
            else if (op == PdfContentStreamOperatorType.SetRgbStroke || op == PdfContentStreamOperatorType.SetRgbFill)
            {
                // The rg and RG operators imply DeviceRGB even without a cs or CS operator.
                rgb = true;
            }
            else if (op == PdfContentStreamOperatorType.SetCmykStroke || op == PdfContentStreamOperatorType.SetCmykFill)
            {
                cmyk = true;
            }
            else if (op == PdfContentStreamOperatorType.SetGrayStroke || op == PdfContentStreamOperatorType.SetGrayFill)
            {
                gray = true;
            }
        }

    }

}
