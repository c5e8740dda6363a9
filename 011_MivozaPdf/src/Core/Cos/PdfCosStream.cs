/*
 * Keeps a PDF stream object: the dictionary entries it inherits plus raw data in a PdfStream.
 * DecodedStream lines up the /Filter names with a matching list of decode parameters and hands
 * both to StreamFilters.Decode, which yields the decoded bytes. Save encrypts the raw data through
 * the save context's security handler, sets /Length to the encrypted size, and writes the header,
 * dictionary, data and endobj once per save context. Both paths read internalStream and move its
 * position.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.IO;

using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Core.Cos
{
    /// <summary>
    /// Indirect dictionary with a byte stream. A true KeepsPosition flag makes reading continue from
    /// the stored position instead of starting at 0.
    /// </summary>
    public class PdfCosStream : PdfCosDictionaryContainer
    {
        /// <summary>
        /// Backs RebuildTreeNode and is only stored here.
        /// </summary>
        private bool activeQuery;
        private bool keepsPosition;
        /// <summary>
        /// Backs StreamOffset and is only stored here.
        /// </summary>
        private long streamOffset;
        private PdfStream internalStream;

        public PdfCosStream()
        {
        }

        internal PdfCosStream(Dictionary<PdfCosName, PdfCosObject> logID)
            : base(logID)
        {
        }

        internal bool RebuildTreeNode
        {
            get
            {
                return this.activeQuery;
            }

            set
            {
                this.activeQuery = value;
            }
        }

        internal bool KeepsPosition
        {
            get
            {
                return this.keepsPosition;
            }

            set
            {
                this.keepsPosition = value;
            }
        }

        internal long StreamOffset
        {
            get
            {
                return this.streamOffset;
            }

            set
            {
                this.streamOffset = value;
            }
        }

        /// <summary>
        /// Gets or sets internal stream.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public PdfStream InternalStream
        {
            get
            {
                return this.internalStream;
            }

            set
            {
                this.internalStream = value;
            }
        }

        public PdfStream DecodedStream
        {
            get
            {
                // Decoding reads the object returned by Clone. Without KeepsPosition, reading
                // starts at 0.
                PdfStream stream = this.internalStream.Clone();
                if (!this.keepsPosition)
                {
                    stream.Position = 0;
                }

                // /Filter may hold an array or a single name. A name is wrapped in a one-element
                // array, so /Filter /FlateDecode becomes [/FlateDecode], and a missing key gives
                // an empty array.
                PdfCosArray filters = this[PdfNames.Filter] as PdfCosArray;
                PdfCosName name;

                if (filters == null)
                {
                    filters = new PdfCosArray();
                    name = this[PdfNames.Filter] as PdfCosName;
                    if (name != null)
                    {
                        filters.Add(name);
                    }
                }

                PdfCosArray decodeParms = this[PdfNames.DecodeParms] as PdfCosArray;
                PdfCosDictionary decodeDictionary;
                PdfCosArray decodeArray;
                int i;

                if (decodeParms == null)
                {
                    decodeDictionary = this[PdfNames.DecodeParms] as PdfCosDictionary;
                    if (decodeDictionary != null)
                    {
                        decodeParms = new PdfCosArray();
                        decodeParms.Add(decodeDictionary);
                    }
                }
                else
                {
                    // Copies the stored array so that the padding added below does not change the
                    // dictionary's own DecodeParms.
                    decodeArray = new PdfCosArray();
                    for (i = 0; i < decodeParms.Length; i++)
                    {
                        decodeArray.Add(decodeParms[i]);
                    }

                    decodeParms = decodeArray;
                }

                if (decodeParms == null)
                {
                    decodeParms = new PdfCosArray();
                }

                // Appends one null per filter so that decodeParms[i] exists for every filter
                // index. With filters [A, B] and DecodeParms [d], the list becomes [d, null,
                // null]: A gets d and B gets null.
                int j;
                for (j = 0; j < filters.Length; j++)
                {
                    decodeParms.Add(PdfCosNull.Null);
                }

                string filterValue;
                // A DCT filter gets this stream object in place of its decode parameters. With
                // filters [/FlateDecode, /DCTDecode], entry 1 becomes this.
                for (i = 0; i < filters.Length; i++)
                {
                    filterValue = (filters[i] as PdfCosName).Value;
                    if (filterValue == "/DCTDecode" || filterValue == "/DCT")
                    {
                        decodeParms[i] = this;
                    }
                }

                if (this.keepsPosition)
                {
                    stream.Position = this.internalStream.Position;
                }

                PdfBlockStream decodedStream = new PdfBlockStream();
                // The target is passed by ref, so the stream returned is whatever Decode leaves in
                // the variable.
                StreamFilters.Decode(stream, filters, decodeParms, this.keepsPosition, ref decodedStream);
                if (this.keepsPosition)
                {
                    // Copies the end position back so that the next read continues where this one
                    // stopped.
                    this.internalStream.Position = stream.Position;
                }

                return decodedStream;
            }
        }

        public byte[] Stream
        {
            get
            {
                // Returns null when no data is set, otherwise the bytes of the internal stream
                // read as a PdfBlockStream.
                if (this.internalStream == null)
                {
                    return null;
                }

                return (this.internalStream as PdfBlockStream).ToArray();
            }

            set
            {
                // Non-null bytes are written into a new PdfBlockStream and null clears the data.
                // Neither branch changes the dirty flag.
                if (value != null)
                {
                    this.internalStream = new PdfBlockStream();
                    this.internalStream.Write(value, 0, value.Length);
                }
                else
                {
                    this.internalStream = null;
                }
            }
        }

        public override string ToString()
        {
            // Shows the dictionary text with "..." in place of the stream data.
            return string.Format(CultureInfo.InvariantCulture, "{0} {1} obj\r\n{2}\r\nstream\r\n...\r\nendstream\r\nendobj", this.ObjectNumber, this.GenerationNumber, base.ToString());
        }

        internal override void Save(Pdf.Pcl.SaveContext logID, long childWindow)
        {
            // In an incremental save an unchanged stream writes nothing.
            if ((!this.IsDirty) && logID.Incremental)
            {
                return;
            }

            // Runs once per context id, so a second call in the same save writes nothing.
            if (logID.ContextId != this.saveContextID)
            {
                this.saveContextID = logID.ContextId;

                PdfStream stream = this.internalStream;

                if (stream != null)
                {
                    // Rewinds so that encryption reads the data from its start.
                    stream.Position = 0;

                    stream = (logID.SecurityHandler.Encrypt(stream, (int)this.ObjectNumber, 0)) as PdfStream;

                    // /Length is set to the encrypted size, which is what follows the stream
                    // keyword; if Encrypt returns 112 bytes, /Length is 112. Going through the
                    // indexer also marks the dictionary dirty.
                    this["/Length"] = new PdfCosNumber(stream.Length);
                }

                // Records where the object starts in the output, keyed by its object number,
                // before the header is written.
                logID.ObjectOffsets[this.ObjectNumber] = logID.DocumentStream.Position;
                PdfSyntaxWriter.WriteIntegers(logID.DocumentStream, this.ObjectNumber);

                PdfSyntaxWriter.WriteText(logID.DocumentStream, "0 obj\n");

                // Calls SaveDictionary directly because PdfCosDictionaryContainer.Save would find
                // saveContextID already set for this context and write nothing.
                this.SaveDictionary(logID, this.ObjectNumber);

                // With no data, only the dictionary is written and /Length is left as it was.
                if (stream != null)
                {
                    PdfSyntaxWriter.WriteText(logID.DocumentStream, "\nstream\n");
                    stream.WriteTo(logID.DocumentStream);
                    PdfSyntaxWriter.WriteText(logID.DocumentStream, "\nendstream");
                }

                PdfSyntaxWriter.WriteText(logID.DocumentStream, "\nendobj\r\n");
            }
        }
    }
}
