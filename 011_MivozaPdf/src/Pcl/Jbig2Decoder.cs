namespace Mivoza.Pdf.Pcl
{
    using System;
    using System.IO;
    using Mivoza.Pdf.Core;
    using Mivoza.Pdf.Core.Cos;
    using Mivoza.Pdf.Core.Exceptions;
    using UglyToad.PdfPig.Filters;
    using UglyToad.PdfPig.Filters.Jbig2.PdfboxJbig2;
    using UglyToad.PdfPig.Tokens;

    /// <summary>
    /// JBIG2 (/JBIG2Decode) decoder of the stream filters, over the pdfbox JBIG2 decoder of
    /// PdfPig.Filters.Jbig2.PdfboxJbig2: the segments of the stream, after those of the /JBIG2Globals stream, make
    /// page 1, given as rows of one bit per pixel with 0 for black (as DeviceGray shows it).
    /// </summary>
    internal class Jbig2Decoder
    {
        private readonly byte[] globals;

        internal Jbig2Decoder(PdfCosDictionary decodeParams)
        {
            PdfCosStream globalsStream = decodeParams != null ? decodeParams["/JBIG2Globals"] as PdfCosStream : null;
            if (globalsStream != null)
            {
                MemoryStream data = new MemoryStream();
                globalsStream.DecodedStream.CopyTo(data);
                this.globals = data.ToArray();
            }
        }

        internal void Decode(Stream input, PdfBlockStream output)
        {
            MemoryStream data = new MemoryStream();
            input.CopyTo(data);
            byte[] rows;
            try
            {
                DictionaryToken parameters = DictionaryToken.Empty;
                if (this.globals != null)
                {
                    parameters = parameters.With(NameToken.Jbig2Globals, new StreamToken(DictionaryToken.Empty, this.globals));
                }

                DictionaryToken dictionary = DictionaryToken.Empty.With(NameToken.Filter, NameToken.Jbig2Decode).With(NameToken.DecodeParms, parameters);
                rows = new PdfboxJbig2DecodeFilter().Decode(data.ToArray(), dictionary, DefaultFilterProvider.Instance, 0).ToArray();
            }
            catch (Exception e)
            {
                throw new PdfInvalidDataException("Invalid JBIG2 data: " + e.Message);
            }

            output.Write(rows, 0, rows.Length);
        }
    }
}
