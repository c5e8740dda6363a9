/*
 * Wraps a document information dictionary, and exposes its text entries and two dates as
 * properties that read and write that dictionary directly. Dates are stored as PDF date strings
 * through PdfStringHelper. DateTime.MinValue stands for an absent date in both directions, and a
 * null value writes a null entry instead of a string.
 */
using System;

using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core;

namespace Mivoza.Pdf
{
    public class PdfDocumentInformation
    {
        /// <summary>
        /// The single backing dictionary; the public and internal accessors hand out this same
        /// object, so edits made through either are seen by the properties.
        /// </summary>
        private Mivoza.Pdf.Core.Cos.PdfCosDictionaryContainer dictionary;

        /// <summary>
        /// A new dictionary gets Creator and Producer filled with one fixed text, and both dates
        /// set to the current local time.
        /// </summary>
        public PdfDocumentInformation()
            : this(new Mivoza.Pdf.Core.Cos.PdfCosDictionaryContainer())
        {
            Creator = "Mivoza.Pdf (http://www.docmaker.example)";
            Producer = "Mivoza.Pdf (http://www.docmaker.example)";
            CreationDate = DateTime.Now;
            ModifyDate = DateTime.Now;
        }

        /// <summary>
        /// Wraps an existing dictionary without adding any defaults.
        /// </summary>
        internal PdfDocumentInformation(Mivoza.Pdf.Core.Cos.PdfCosDictionaryContainer dictionary)
        {
            this.dictionary = dictionary;
        }

        internal Mivoza.Pdf.Core.Cos.PdfCosDictionaryContainer DisableActivator
        {
            get
            {
                return dictionary;
            }
        }

        public Mivoza.Pdf.Core.Cos.PdfCosDictionary CosDictionary
        {
            get
            {
                return dictionary;
            }
        }

        public string Title
        {
            get
            {
                // The getter reads the literal "/Title" key while the setter writes
                // PdfNames.Title, so the two must name the same key for a value to read back; a
                // missing entry reads as the empty string.
                return dictionary.GetKeyValueAsString("/Title", "");
            }
            set
            {
                SetStringEntry(Mivoza.Pdf.Core.PdfNames.Title, value);
            }
        }

        public string Author
        {
            get
            {
                return dictionary.GetKeyValueAsString("/Author", "");
            }
            set
            {
                SetStringEntry(Mivoza.Pdf.Core.PdfNames.Author, value);
            }
        }

        public string Subject
        {
            get
            {
                return dictionary.GetKeyValueAsString("/Subject", "");
            }
            set
            {
                SetStringEntry(Mivoza.Pdf.Core.PdfNames.Subject, value);
            }
        }

        public string Keywords
        {
            get
            {
                return dictionary.GetKeyValueAsString("/Keywords", "");
            }
            set
            {
                SetStringEntry(Mivoza.Pdf.Core.PdfNames.Keywords, value);
            }
        }

        public string Creator
        {
            get
            {
                return dictionary.GetKeyValueAsString("/Creator", "");
            }
            set
            {
                SetStringEntry(Mivoza.Pdf.Core.PdfNames.Creator, value);
            }
        }

        public string Producer
        {
            get
            {
                return dictionary.GetKeyValueAsString("/Producer", "");
            }
            set
            {
                SetStringEntry(Mivoza.Pdf.Core.PdfNames.Producer, value);
            }
        }

        public DateTime CreationDate
        {
            get
            {
                // An empty or missing date reads as DateTime.MinValue without going to the parser.
                string text = dictionary.GetKeyValueAsString("/CreationDate", "");
                if (text.Length == 0)
                {
                    return DateTime.MinValue;
                }
                return Mivoza.Pdf.Pcl.PdfStringHelper.ParsePdfDate(text);
            }
            set
            {
                // MinValue is not converted; it writes a null entry, the same as clearing the
                // date.
                string information = (value == DateTime.MinValue) ? null : Mivoza.Pdf.Pcl.PdfStringHelper.ToPdfDate(value);
                SetStringEntry(Mivoza.Pdf.Core.PdfNames.CreationDate, information);
            }
        }

        public DateTime ModifyDate
        {
            get
            {
                string text = dictionary.GetKeyValueAsString("/ModDate", "");
                if (text.Length == 0)
                {
                    return DateTime.MinValue;
                }
                return Mivoza.Pdf.Pcl.PdfStringHelper.ParsePdfDate(text);
            }
            set
            {
                string information = (value == DateTime.MinValue) ? null : Mivoza.Pdf.Pcl.PdfStringHelper.ToPdfDate(value);
                SetStringEntry(Mivoza.Pdf.Core.PdfNames.ModDate, information);
            }
        }

        /// <summary>
        /// A null value writes null for the key; any other string, an empty one included, is stored
        /// as a new COS string object.
        /// </summary>
        private void SetStringEntry(Mivoza.Pdf.Core.Cos.PdfCosName name, string value)
        {
            if (value == null)
            {
                this.dictionary[name] = (Mivoza.Pdf.Core.Cos.PdfCosObject)null;
                return;
            }
            this.dictionary[name] = new Mivoza.Pdf.Core.Cos.PdfCosString(value);
        }
    }
}
