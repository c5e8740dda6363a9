using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// Helpers that copy a page dictionary so its Annots and Contents arrays can be changed without
    /// touching the dictionary they came from.
    /// </summary>
    internal class PageDictionaryCopier
    {
        /// <summary>
        /// Order matters: the dictionary is copied first, and the array copies are then put into
        /// the copy, not into the caller's dictionary.
        /// </summary>
        internal static PdfCosDictionary ShowTemplate(PdfCosDictionary dictionary)
        {
            dictionary = PageDictionaryCopier.DisableActivator(dictionary);
            PageDictionaryCopier.DisconnectDockingPane(dictionary);
            PageDictionaryCopier.BuildNode(dictionary);
            return dictionary;
        }

        internal static PdfCosDictionary DisableActivator(PdfCosDictionary dictionary)
        {
            // The container subtype is kept so the copy behaves like the source; entries are
            // copied by reference, so nested objects are still shared.
            PdfCosDictionary copy = dictionary is PdfCosDictionaryContainer ? new PdfCosDictionaryContainer() : new PdfCosDictionary();
            foreach (System.Collections.Generic.KeyValuePair<PdfCosName, PdfCosObject> entry in dictionary.Items)
            {
                copy[entry.Key] = entry.Value;
            }
            return copy;
        }

        internal static void DisconnectDockingPane(PdfCosDictionary dictionary)
        {
            PdfCosArray annotations = dictionary[PdfNames.Annots] as PdfCosArray;
            if (annotations != null)
            {
                PdfCosArray copy = new PdfCosArray();
                for (int i = 0; i < annotations.Length; i++)
                {
                    // Direct annotation dictionaries are copied; indirect references are kept as
                    // they are, and entries of any other kind are left out.
                    PdfCosDictionary annotation = annotations[i] as PdfCosDictionary;
                    if (annotation != null)
                    {
                        annotation = DisableActivator(annotation);
                        copy.Add(annotation);
                    }
                    else
                    {
                        PdfCosIndirectReference reference = annotations[i] as PdfCosIndirectReference;
                        if (reference != null)
                        {
                            copy.Add(reference);
                        }
                    }
                }
                dictionary[PdfNames.Annots] = copy;
            }
        }

        internal static void BuildNode(PdfCosDictionary dictionary)
        {
            // Only a Contents array is copied; a single content stream, or no Contents entry,
            // leaves the dictionary unchanged.
            PdfCosArray contents = dictionary[PdfNames.Contents] as PdfCosArray;
            if (contents != null)
            {
                PdfCosArray copy = new PdfCosArray();
                for (int i = 0; i < contents.Length; i++)
                {
                    copy.Add(contents[i]);
                }
                dictionary[PdfNames.Contents] = copy;
            }
        }
    }
}
