using System;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core;

namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// Wraps an embedded-file dictionary whose /F entry holds the file stream.
    /// </summary>
    internal class EmbeddedFileDictionary
    {
        private Mivoza.Pdf.Core.Cos.PdfCosDictionary dictionary;

        private EmbeddedFile embeddedFile;

        internal EmbeddedFileDictionary()
        {
            dictionary = new Mivoza.Pdf.Core.Cos.PdfCosDictionary();
        }

        internal EmbeddedFileDictionary(Mivoza.Pdf.Core.Cos.PdfCosDictionary dictionary)
        {
            this.dictionary = dictionary;
            Mivoza.Pdf.Core.Cos.PdfCosStream pdfCosStream = dictionary[Mivoza.Pdf.Core.PdfNames.F] as Mivoza.Pdf.Core.Cos.PdfCosStream;
            // When /F is absent or not a stream, the wrapped file stays null.
            if (pdfCosStream != null)
            {
                embeddedFile = new Mivoza.Pdf.Pcl.EmbeddedFile(pdfCosStream);
            }
        }

        internal Mivoza.Pdf.Core.Cos.PdfCosDictionary DisconnectDockingPane
        {
            get
            {
                return dictionary;
            }
        }

        internal Mivoza.Pdf.Pcl.EmbeddedFile BuildNode
        {
            get
            {
                return embeddedFile;
            }
            // Setting null removes /F so the dictionary and the wrapper never disagree.
            set
            {
                embeddedFile = value;
                if (embeddedFile != null)
                {
                    dictionary[Mivoza.Pdf.Core.PdfNames.F] = (Mivoza.Pdf.Core.Cos.PdfCosObject)embeddedFile.DisableActivator;
                    return;
                }
                dictionary[Mivoza.Pdf.Core.PdfNames.F] = (Mivoza.Pdf.Core.Cos.PdfCosObject)null;
            }
        }
    }

    internal class EmbeddedFile
    {
        private Mivoza.Pdf.Core.Cos.PdfCosStream stream;

        internal EmbeddedFile()
        {
            stream = new Mivoza.Pdf.Core.Cos.PdfCosStream();
        }

        internal EmbeddedFile(Mivoza.Pdf.Core.Cos.PdfCosStream stream)
        {
            this.stream = stream;
        }

        internal Mivoza.Pdf.Core.Cos.PdfCosStream DisableActivator
        {
            get
            {
                return stream;
            }
        }

        internal byte[] DisconnectDockingPane
        {
            get
            {
                // Reads the decoded stream; throws if the decoded stream is not a PdfBlockStream.
                byte[] array = (stream.DecodedStream as Mivoza.Pdf.Core.PdfBlockStream).ToArray();
                return array;
            }
            set
            {
                // Null is rejected; an empty array is accepted and stores a zero-length file.
                if (value == null)
                {
                    throw new ArgumentNullException("fileData", "fileData cannot be null.");
                }
                // The content is compressed before storing, which is why /Filter is set to
                // FlateDecode next.
                stream.InternalStream = Mivoza.Pdf.Pcl.StreamFilters.FlateEncode(new System.IO.MemoryStream(value));
                stream[Mivoza.Pdf.Core.PdfNames.Filter] = Mivoza.Pdf.Core.PdfNames.FlateDecode;
                // The uncompressed length goes into both /DL and /Params /Size, so both report the
                // original byte count, not the compressed one.
                stream[Mivoza.Pdf.Core.PdfNames.DL] = new Mivoza.Pdf.Core.Cos.PdfCosNumber(value.Length);
                Mivoza.Pdf.Core.Cos.PdfCosDictionary pdfCosDictionary = stream[Mivoza.Pdf.Core.PdfNames.Params] as Mivoza.Pdf.Core.Cos.PdfCosDictionary;
                if (pdfCosDictionary == null)
                {
                    pdfCosDictionary = new Mivoza.Pdf.Core.Cos.PdfCosDictionary();
                    stream[Mivoza.Pdf.Core.PdfNames.Params] = (Mivoza.Pdf.Core.Cos.PdfCosObject)pdfCosDictionary;
                }
                pdfCosDictionary[Mivoza.Pdf.Core.PdfNames.Size] = (Mivoza.Pdf.Core.Cos.PdfCosObject)new Mivoza.Pdf.Core.Cos.PdfCosNumber(value.Length);
                // Replacing the content also stamps the modification date with the current local
                // time.
                QuoteOptions = DateTime.Now;
            }
        }

        internal string BuildNode
        {
            get
            {
                // /Subtype is stored as a name with a leading "/", which is dropped before
                // decoding.
                string text = stream.GetKeyValueAsString("/Subtype", "");
                if (text.Length > 0)
                {
                    text = Mivoza.Pdf.Pcl.PdfSyntax.UnescapeName(text.Substring(1));
                }
                return text;
            }
            set
            {
                // The value is passed on before being stored; a null value would fail at the "/"
                // concatenation.
                Mivoza.Pdf.Pcl.PdfSyntax.EscapeName(value);
                stream[Mivoza.Pdf.Core.PdfNames.Subtype] = new Mivoza.Pdf.Core.Cos.PdfCosName("/" + value);
            }
        }

        internal DateTime DisconnectEditor
        {
            get
            {
                DateTime result = DateTime.MinValue;
                Mivoza.Pdf.Core.Cos.PdfCosDictionary pdfCosDictionary = stream[Mivoza.Pdf.Core.PdfNames.Params] as Mivoza.Pdf.Core.Cos.PdfCosDictionary;
                if (pdfCosDictionary != null)
                {
                    string text = pdfCosDictionary.GetKeyValueAsString("/CreationDate", "");
                    if (text != "")
                    {
                        result = Mivoza.Pdf.Pcl.PdfStringHelper.ParsePdfDate(text);
                    }
                }
                return result;
            }
            set
            {
                Mivoza.Pdf.Core.Cos.PdfCosDictionary pdfCosDictionary = stream[Mivoza.Pdf.Core.PdfNames.Params] as Mivoza.Pdf.Core.Cos.PdfCosDictionary;
                // /Params is created on demand, so setting a date on a stream without one never
                // fails.
                if (pdfCosDictionary == null)
                {
                    pdfCosDictionary = new Mivoza.Pdf.Core.Cos.PdfCosDictionary();
                    stream[Mivoza.Pdf.Core.PdfNames.Params] = (Mivoza.Pdf.Core.Cos.PdfCosObject)pdfCosDictionary;
                }
                pdfCosDictionary[Mivoza.Pdf.Core.PdfNames.CreationDate] = (Mivoza.Pdf.Core.Cos.PdfCosObject)new Mivoza.Pdf.Core.Cos.PdfCosString(Mivoza.Pdf.Pcl.PdfStringHelper.ToPdfDate(value));
            }
        }

        public DateTime QuoteOptions
        {
            get
            {
                DateTime result = DateTime.MinValue;
                Mivoza.Pdf.Core.Cos.PdfCosDictionary pdfCosDictionary = stream[Mivoza.Pdf.Core.PdfNames.Params] as Mivoza.Pdf.Core.Cos.PdfCosDictionary;
                if (pdfCosDictionary != null)
                {
                    string text = pdfCosDictionary.GetKeyValueAsString("/ModDate", "");
                    if (text != "")
                    {
                        result = Mivoza.Pdf.Pcl.PdfStringHelper.ParsePdfDate(text);
                    }
                }
                return result;
            }
            set
            {
                Mivoza.Pdf.Core.Cos.PdfCosDictionary pdfCosDictionary = stream[Mivoza.Pdf.Core.PdfNames.Params] as Mivoza.Pdf.Core.Cos.PdfCosDictionary;
                if (pdfCosDictionary == null)
                {
                    pdfCosDictionary = new Mivoza.Pdf.Core.Cos.PdfCosDictionary();
                    stream[Mivoza.Pdf.Core.PdfNames.Params] = (Mivoza.Pdf.Core.Cos.PdfCosObject)pdfCosDictionary;
                }
                pdfCosDictionary[Mivoza.Pdf.Core.PdfNames.ModDate] = (Mivoza.Pdf.Core.Cos.PdfCosObject)new Mivoza.Pdf.Core.Cos.PdfCosString(Mivoza.Pdf.Pcl.PdfStringHelper.ToPdfDate(value));
            }
        }
    }

    /// <summary>
    /// Wraps a file specification dictionary; its /EF entry holds the embedded files.
    /// </summary>
    internal class FileSpecification
    {
        private Mivoza.Pdf.Core.Cos.PdfCosDictionary dictionary;

        private EmbeddedFileDictionary embeddedFiles;

        internal FileSpecification()
            : this((Mivoza.Pdf.Core.Cos.PdfCosDictionary)new Mivoza.Pdf.Core.Cos.PdfCosDictionaryContainer())
        {
            // Only newly created specs are tagged /Type /Filespec; wrapped ones are left as they
            // are.
            dictionary[Mivoza.Pdf.Core.PdfNames.Type] = (Mivoza.Pdf.Core.Cos.PdfCosObject)Mivoza.Pdf.Core.PdfNames.Filespec;
        }

        internal FileSpecification(Mivoza.Pdf.Core.Cos.PdfCosDictionary dictionary)
        {
            this.dictionary = dictionary;
            Mivoza.Pdf.Core.Cos.PdfCosDictionary pdfCosDictionary = dictionary[Mivoza.Pdf.Core.PdfNames.EF] as Mivoza.Pdf.Core.Cos.PdfCosDictionary;
            if (pdfCosDictionary != null)
            {
                embeddedFiles = new Mivoza.Pdf.Pcl.EmbeddedFileDictionary(pdfCosDictionary);
            }
        }

        internal Mivoza.Pdf.Core.Cos.PdfCosDictionary DisconnectDockingPane
        {
            get
            {
                return dictionary;
            }
        }

        internal string BuildNode
        {
            get
            {
                // /UF is preferred and /F is the fallback; an empty /UF is still returned since
                // only a missing one falls through.
                string text = dictionary.GetKeyValueAsString("/UF", null);
                if (text == null)
                {
                    text = dictionary.GetKeyValueAsString("/F", "");
                }
                return text;
            }
            set
            {
                // A name is required; both /F and /UF are written so either lookup finds it.
                if (string.IsNullOrEmpty(value))
                {
                    throw new ArgumentNullException("FileName");
                }
                dictionary[Mivoza.Pdf.Core.PdfNames.F] = new Mivoza.Pdf.Core.Cos.PdfCosString(value);
                dictionary[Mivoza.Pdf.Core.PdfNames.UF] = new Mivoza.Pdf.Core.Cos.PdfCosString(value);
            }
        }

        internal string DisconnectEditor
        {
            get
            {
                return dictionary.GetKeyValueAsString("/Desc", "");
            }
            set
            {
                // Null removes /Desc; an empty string is stored as an empty entry.
                if (value != null)
                {
                    dictionary[Mivoza.Pdf.Core.PdfNames.Desc] = new Mivoza.Pdf.Core.Cos.PdfCosString(value);
                    return;
                }
                dictionary[Mivoza.Pdf.Core.PdfNames.Desc] = (Mivoza.Pdf.Core.Cos.PdfCosObject)null;
            }
        }

        internal Mivoza.Pdf.Pcl.EmbeddedFileDictionary QuoteOptions
        {
            get
            {
                return embeddedFiles;
            }
            set
            {
                embeddedFiles = value;
                if (embeddedFiles != null)
                {
                    dictionary[Mivoza.Pdf.Core.PdfNames.EF] = (Mivoza.Pdf.Core.Cos.PdfCosObject)embeddedFiles.DisconnectDockingPane;
                    return;
                }
                dictionary[Mivoza.Pdf.Core.PdfNames.EF] = (Mivoza.Pdf.Core.Cos.PdfCosObject)null;
            }
        }
    }
}
