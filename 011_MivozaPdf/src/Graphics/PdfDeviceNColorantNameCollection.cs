/*
 * Exposes the colorant names of a DeviceN space as plain strings while keeping its backing COS
 * array in step. Each insert, replace, remove or clear on the collection is repeated on the array
 * at the same index, with names escaped and prefixed by a slash.
 */
using System.Collections.ObjectModel;

using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Represents a collection of <see cref="PdfDeviceNColorSpace"/> colorant names.
    /// </summary>
    public class PdfDeviceNColorantNameCollection : Collection<string>
    {
        #region Internal Fields

        private PdfCosArray array;

        #endregion Internal Fields

        #region Construction

        internal PdfDeviceNColorantNameCollection(PdfCosArray array)
        {
            this.array = array;

            int b = 0;
            for (int i = 0; i < array.Length; i++)
            {
                // Entries that are not names are skipped, and b counts only the names kept, so
                // they receive consecutive indices.
                PdfCosName colorantName = array.GetElement(i) as PdfCosName;

                if (colorantName != null)
                {
                    // Drops the leading slash and unescapes the rest of the name.
                    string name = PdfSyntax.UnescapeName(colorantName.Value.Substring(1));

                    // Calls the base insert directly, so loading does not write each name back
                    // into the array it came from.
                    base.InsertItem(b, name);
                    b++;
                }
            }
        }

        #endregion Construction

        #region Methods

        #region Protected Methods

        protected override void InsertItem(int index, string newItem)
        {
            base.InsertItem(index, newItem);
            // Stores the name in PDF syntax: escaped and prefixed with a slash.
            array.Insert(index, new PdfCosName("/" + PdfSyntax.EscapeName(newItem)));
        }

        protected override void SetItem(int index, string newItem)
        {
            base.SetItem(index, newItem);
            array[index] = new PdfCosName("/" + PdfSyntax.EscapeName(newItem));
        }

        protected override void RemoveItem(int index)
        {
            base.RemoveItem(index);
            array.RemoveAt(index);
        }

        protected override void ClearItems()
        {
            base.ClearItems();
            array.Clear();
        }
        #endregion Protected Methods

        #endregion Methods
    }
}
