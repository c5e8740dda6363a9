using System;
using Mivoza.Pdf.Pcl;
using Mivoza.Pdf.DigitalSignatures;

namespace Mivoza.Pdf.Core.Cos
{
    /// <summary>
    /// Represents PDF Cos boolean object.
    /// </summary>
    public class PdfCosBoolean : PdfCosObject
    {
        private bool booleanValue;

        /// <summary>
        /// Creates new instance of PdfCosBoolean.
        /// </summary>
        public PdfCosBoolean()
        {
            this.type = PdfCosObjectType.Bool;
        }

        /// <summary>
        /// Creates new instance of PdfCosBoolean.
        /// </summary>
        /// <param name="value">Value to store.</param>
        public PdfCosBoolean(bool value)
            : this()
        {
            this.booleanValue = value;
        }

        /// <summary>
        /// Shared instances; Value has a public setter, so changing one of them changes every user
        /// of True or False.
        /// </summary>
        private static PdfCosBoolean _true = new PdfCosBoolean(true);
        private static PdfCosBoolean _false = new PdfCosBoolean(false);

        /// <summary>
        /// Gets cached true object.
        /// </summary>
        public static PdfCosBoolean True
        {
            get
            {
                // This check only runs if the static field has been set to null somewhere else.
                if (_true == null)
                    _true = new PdfCosBoolean(true);

                return _true;
            }
        }

        /// <summary>
        /// Gets cached false object.
        /// </summary>
        public static PdfCosBoolean False
        {
            get
            {
                if (_false == null)
                    _false = new PdfCosBoolean(false);

                return _false;
            }
        }

        /// <summary>
        /// Gets or sets the boolean value.
        /// </summary>
        public bool Value
        {
            get { return this.booleanValue; }
            set { this.booleanValue = value; }
        }

        /// <summary>
        /// Returns string representation of the object.
        /// </summary>
        /// <returns>String representing value of the object.</returns>
        public override string ToString()
        {
            return (this.booleanValue == false) ? "false" : "true";
        }

        internal override void Save(SaveContext output, long objectIndex)
        {
            // should be acsii.
            PdfSyntaxWriter.WriteText(output.DocumentStream, (this.booleanValue == false) ? "false" : "true");
        }

        protected internal override bool IsLogicalMatch(PdfCosObject objectToMatch)
        {
            PdfCosBoolean b2 = objectToMatch as PdfCosBoolean;

            if (b2 == null)
                return false;

            // Matches only another boolean that holds the same value.
            return b2.Value == this.Value;
        }

        internal override PdfCosObject Clone()
        {
            return new PdfCosBoolean(this.booleanValue);
        }
    }
}
