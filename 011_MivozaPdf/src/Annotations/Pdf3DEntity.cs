/*
 * Abstract base holding the dictionary that a 3D entity such as Pdf3DActivation reads and writes
 * through DisableActivator. The public constructor creates a new PdfCosDictionaryContainer, the
 * internal one adopts a parsed dictionary, and the setter can swap it later.
 */
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Annotations
{
    /// <summary>
    /// Represents 3D entity
    /// </summary>
    public abstract class Pdf3DEntity
    {
        private PdfCosDictionary cosDictionary;
        
        /// <summary>
        /// Creates new instance of Pdf3DEntity
        /// </summary>
        public Pdf3DEntity() 
        {
            this.cosDictionary = new PdfCosDictionaryContainer();
        }

        internal Pdf3DEntity(PdfCosDictionary cosDictionary) 
        {
            this.cosDictionary = cosDictionary;
        }

        internal PdfCosDictionary DisableActivator 
        {
            get 
            {
                return this.cosDictionary;
            }
            set
            {
                this.cosDictionary = value;
            }
        }
    }
}
