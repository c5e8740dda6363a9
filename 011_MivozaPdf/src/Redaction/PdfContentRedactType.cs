/*
 * Flags choosing content to redact; Text | Image gives 3.
 */
using System;

namespace Mivoza.Pdf.Redaction
{
    [Flags]
    public enum PdfContentRedactType
    {
        Text = 0x01,
        Image = 0x02
    }
}
