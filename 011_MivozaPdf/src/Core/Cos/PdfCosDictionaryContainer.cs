using System.Collections.Generic;
using System.ComponentModel;

using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Core.Cos
{
    /// <summary>
    /// Dictionary that can be written as an indirect object with an object number.
    /// </summary>
    public class PdfCosDictionaryContainer : PdfCosDictionary, Pdf.Pcl.IIndirectObject
    {
        private long objectNumber;
        private long generationNumber;
        private long parsedObjectNumber;
        private long originalObjectNumber;

        protected int setObjectNumberContextID;
        protected int saveContextID;

        public PdfCosDictionaryContainer()
        {
            this.parsedObjectNumber = 0;
            this.type = PdfCosObjectType.Cos;
        }


        internal PdfCosDictionaryContainer(Dictionary<PdfCosName, PdfCosObject> logID)
            : base(logID)
        {
            this.parsedObjectNumber = 0;
            this.type = PdfCosObjectType.Cos;
        }

        /// <summary>
        /// Converts dictionary to container.
        /// </summary>
        /// <param name="dictionary">Dictionary.</param>
        public PdfCosDictionaryContainer(PdfCosDictionary dictionary)
        {
            this.parsedObjectNumber = 0;
            this.type = PdfCosObjectType.Cos;

            string[] dictionaryKeys = dictionary.Keys;
            for (int i = 0; i < dictionaryKeys.Length; i++)
            {
                this[dictionaryKeys[i]] = dictionary[dictionaryKeys[i]];
            }

            // Copying entries marks the new container dirty, so the flag is cleared here and the
            // copy starts clean.
            this.IsDirty = false;
        }

        /// <summary>
        /// Retrieves or sets object number in indirect object.
        /// </summary>
        /// <remarks>Do not access this property unless you know what you are doing.</remarks>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public long Number
        {
            get
            {
                return this.objectNumber;
            }

            // The setter does nothing; numbers are only changed by the internal property or during
            // number assignment.
            set
            {
            }
        }

        internal long ObjectNumber
        {
            get
            {
                return this.objectNumber;
            }

            set
            {
                this.objectNumber = value;
            }
        }

        internal long GenerationNumber
        {
            get
            {
                return this.generationNumber;
            }

            set
            {
                this.generationNumber = value;
            }
        }

        internal long ParsedObjectNumber
        {
            get
            {
                return this.parsedObjectNumber;
            }

            set
            {
                this.parsedObjectNumber = value;
            }
        }

        public long OriginalObjectNumber
        {
            get
            {
                return this.originalObjectNumber;
            }

            internal set
            {
                this.originalObjectNumber = value;
            }
        }

        /// <summary>
        /// Clears the shared item map, which also empties any other object built over the same map.
        /// </summary>
        internal override void Release()
        {
            this.Items.Clear();
        }

        /// <summary>
        /// Assigns a number at most once per context id. In incremental mode (Incremental) an
        /// object that already has a number in ParsedObjectNumber keeps it, so only new objects take
        /// the next counter value. For example, ParsedObjectNumber 12 with counter 40 gives 12 and
        /// returns 40.
        /// </summary>
        internal virtual long SetObjectNumber(Pdf.Pcl.SaveContext logID, long childWindow)
        {
            if (logID.ContextId != this.setObjectNumberContextID)
            {
                this.setObjectNumberContextID = logID.ContextId;

                if (!logID.Incremental)
                {
                    this.objectNumber = childWindow;
                    childWindow++;
                }
                else
                {
                    if (this.parsedObjectNumber == 0)
                    {
                        this.objectNumber = childWindow;
                        childWindow++;
                    }
                    else
                    {
                        this.objectNumber = this.parsedObjectNumber;
                    }
                }
            }

            return childWindow;
        }

        /// <summary>
        /// Assigns object number for indirect object. Do not call this method unless you know what you are doing.
        /// </summary>
        /// <param name="saveContext">Indirect object save context.</param>
        /// <param name="objectNumber">Object number.</param>
        /// <returns>Next available object number.</returns>
        /// <remarks>Do not access this method unless you know what you are doing.</remarks>
        [EditorBrowsableAttribute(EditorBrowsableState.Never)]
        public long AssignObjectNumber(object saveContext, long objectNumber)
        {
            return this.SetObjectNumber(saveContext as Pdf.Pcl.SaveContext, objectNumber);
        }

        internal override void Save(Pdf.Pcl.SaveContext logID, long childWindow)
        {
            // In incremental mode, unchanged objects are skipped and keep their earlier copy in
            // the file.
            if ((!this.IsDirty) && logID.Incremental)
            {
                return;
            }

            if (logID.ContextId != this.saveContextID)
            {
                this.saveContextID = logID.ContextId;

                // The xref offset is recorded before the header is written, so it points at "N 0
                // obj".
                logID.ObjectOffsets[this.objectNumber] = logID.DocumentStream.Position;
                PdfSyntaxWriter.WriteIntegers(logID.DocumentStream, this.objectNumber);

                PdfSyntaxWriter.WriteText(logID.DocumentStream, "0 obj\n");

                // The dictionary body is written under this container's own number.
                base.Save(logID, this.objectNumber);

                PdfSyntaxWriter.WriteText(logID.DocumentStream, "\nendobj\r\n");
            }
        }

        /// <summary>
        /// Writes indirect object. Do not call this method unless you know what you are doing.
        /// </summary>
        /// <param name="saveContext">Indirect object save context.</param>
        /// <param name="objectNumber">Object number.</param>
        /// <remarks>Do not access this method unless you know what you are doing.</remarks>
        [EditorBrowsableAttribute(EditorBrowsableState.Never)]
        public void Write(object saveContext, long objectNumber)
        {
            this.Save(saveContext as SaveContext, objectNumber);
        }
    }
}
