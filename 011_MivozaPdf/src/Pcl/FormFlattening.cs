namespace Mivoza.Pdf.Pcl
{
    using System.Collections.Generic;
    using Mivoza.Pdf.Core.Cos;

    /// <summary>
    /// Helpers of form flattening.
    /// </summary>
    internal static class FormFlattening
    {
        /// <summary>
        /// Field entries, which a widget annotation that is no longer a field drops.
        /// </summary>
        private static readonly string[] fieldKeys = { "/FT", "/Parent", "/Kids", "/T", "/TU", "/TM", "/Ff", "/V", "/DV", "/Opt", "/TI", "/I", "/MaxLen", "/Lock", "/SV" };

        /// <summary>
        /// The widget part of a merged field and widget dictionary: a new annotation dictionary
        /// with every entry but the field entries.
        /// </summary>
        internal static PdfCosDictionary CreateFormRenderingObject(PdfCosDictionary fieldDictionary)
        {
            PdfCosDictionaryContainer widget = new PdfCosDictionaryContainer();
            foreach (string key in fieldDictionary.Keys)
            {
                if (System.Array.IndexOf(fieldKeys, key) < 0)
                {
                    widget[key] = fieldDictionary[key];
                }
            }

            return widget;
        }
    }
}
