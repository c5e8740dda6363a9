/*
 * Draws a QR code as a grid of filled squares. Each of GetActualHeight, GetActualWidth and Render
 * re-encodes the current input with the shared encoder: binaryData when it is set, otherwise Data,
 * sent as UTF-8 bytes behind the UTF-8 preamble when CharacterSet is UTF8 and as text with the
 * chosen character set in any other case. Each size is a count from the resulting symbol times
 * xDimension. Render fills an optional background rectangle, then paints one square per module
 * whose value is 0.
 */
using System;

namespace Mivoza.Pdf.Graphics {
    /// <summary>
    /// Represents QR code barcode. 
    /// </summary>
    public class PdfQrBarcode : Pdf2DBarcode {
        #region Instance variables

        /// <summary>
        /// Created once in the constructor and reused for every encoding.
        /// </summary>
        private Pcl.QrCodeEncoder qrCodeGenerator;
        /// <summary>
        /// Overwritten by each size query and by Render, so it always reflects the input and
        /// settings as of the latest call.
        /// </summary>
        private Pcl.QrCodeSymbol qrCode;
        private PdfQrBarcodeErrorCorrectionLevel errorCorrectionLevel;
        private PdfQrBarcodeCharacterSet characterSet;

        #endregion

        public PdfQrBarcode() {
            errorCorrectionLevel = PdfQrBarcodeErrorCorrectionLevel.L;
            characterSet = PdfQrBarcodeCharacterSet.ISO88591;
            // Starts as a single space rather than empty text.
            data = " ";
            qrCodeGenerator = new Pcl.QrCodeEncoder();
        }

        /// <summary>
        /// Gets or sets error correction level. Default is L.
        /// </summary>
        public PdfQrBarcodeErrorCorrectionLevel ErrorCorrectionLevel {
            get {
                return errorCorrectionLevel;
            }
            set {
                errorCorrectionLevel = value;
            }
        }

        /// <summary>
        /// Gets or sets character set encoding. Default is ISO88591.
        /// </summary>
        public PdfQrBarcodeCharacterSet CharacterSet {
            get {
                return characterSet;
            }
            set {
                characterSet = value;
            }
        }

        protected override double GetActualHeight() {
            if (binaryData != null) {
                qrCode = qrCodeGenerator.DisableActivator(binaryData, errorCorrectionLevel);
            } else {
                if (characterSet == PdfQrBarcodeCharacterSet.UTF8) {
                    byte[] uniData = System.Text.Encoding.UTF8.GetBytes(Data);
                    // The preamble is the three-byte UTF-8 byte order mark, so the text "A"
                    // becomes a four-byte buffer.
                    byte[] byteOrderMark = System.Text.Encoding.UTF8.GetPreamble();
                    byte[] buffer = new byte[byteOrderMark.Length + uniData.Length];
                    Array.Copy(byteOrderMark, buffer, byteOrderMark.Length);
                    Array.Copy(uniData, 0, buffer, byteOrderMark.Length, uniData.Length);
                    qrCode = qrCodeGenerator.DisableActivator(buffer, errorCorrectionLevel);
                } else {
                    qrCode = qrCodeGenerator.DisableActivator(Data, errorCorrectionLevel, characterSet);
                }
            }
            // For example, xDimension 2 and a reported count of 21 give a height of 42.
            return xDimension * qrCode.DisconnectEditor();
        }

        protected override double GetActualWidth() {
            if (binaryData != null) {
                qrCode = qrCodeGenerator.DisableActivator(binaryData, errorCorrectionLevel);
            } else {
                if (characterSet == PdfQrBarcodeCharacterSet.UTF8) {
                    byte[] uniData = System.Text.Encoding.UTF8.GetBytes(Data);
                    byte[] byteOrderMark = System.Text.Encoding.UTF8.GetPreamble();
                    byte[] buffer = new byte[byteOrderMark.Length + uniData.Length];
                    Array.Copy(byteOrderMark, buffer, byteOrderMark.Length);
                    Array.Copy(uniData, 0, buffer, byteOrderMark.Length, uniData.Length);
                    qrCode = qrCodeGenerator.DisableActivator(buffer, errorCorrectionLevel);
                } else {
                    qrCode = qrCodeGenerator.DisableActivator(Data, errorCorrectionLevel, characterSet);
                }
            }
            // Uses the same count that Render uses for the background width.
            return xDimension * qrCode.QuoteOptions();
        }

        protected internal override void Render() {
            if (binaryData != null) {
                qrCode = qrCodeGenerator.DisableActivator(binaryData, errorCorrectionLevel);
            } else {
                if (characterSet == PdfQrBarcodeCharacterSet.UTF8) {
                    byte[] uniData = System.Text.Encoding.UTF8.GetBytes(Data);
                    byte[] byteOrderMark = System.Text.Encoding.UTF8.GetPreamble();
                    byte[] buffer = new byte[byteOrderMark.Length + uniData.Length];
                    Array.Copy(byteOrderMark, buffer, byteOrderMark.Length);
                    Array.Copy(uniData, 0, buffer, byteOrderMark.Length, uniData.Length);
                    qrCode = qrCodeGenerator.DisableActivator(buffer, errorCorrectionLevel);
                } else {
                    qrCode = qrCodeGenerator.DisableActivator(Data, errorCorrectionLevel, characterSet);
                }
            }
            // Rows of the jagged array map to y offsets and entries within a row map to x offsets.
            sbyte[][] modules = qrCode.CleanWindow();
            // Painted before the modules, so the squares are drawn over it; with no background
            // colour the page shows through.
            if (backgroundColor != null) {
                painter.BuildNode(left, top, qrCode.QuoteOptions() * xDimension, qrCode.DisconnectEditor() * xDimension, backgroundColor);
            }
            for (int arrayCounter = 0; arrayCounter < modules.Length; arrayCounter++) {
                for (int moduleCounter = 0; moduleCounter < modules[arrayCounter].Length; moduleCounter++) {
                    // Only modules equal to 0 are painted with barColor; all other values are left
                    // unpainted.
                    if (modules[arrayCounter][moduleCounter] == 0) {
                        // For example, with xDimension 2 the module in row 3, column 5 is drawn as
                        // a 2 by 2 square at left + 10, top + 6.
                        painter.BuildNode(left + (moduleCounter * xDimension), top + (arrayCounter * xDimension), xDimension, xDimension, barColor);
                    }
                }
            }
        }
    }
}
