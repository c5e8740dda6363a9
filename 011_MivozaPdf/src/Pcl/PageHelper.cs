using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics;
using System;

namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// Maps between PDF page space (origin lower left, y up) and visual space (origin top left, y
    /// down) under the page rotation.
    /// </summary>
    internal class PageHelper
    {
        internal static PdfPoint PageToVisual(PdfPoint point, PdfPage page)
        {
            // CropBox is preferred over MediaBox because it defines the visible area.
            PdfStandardRectangle mediaBox = page.CropBox;
            if (mediaBox == null) mediaBox = page.MediaBox;

            PdfPoint result = new PdfPoint(point.X, point.Y);

            PageToVisual(result, mediaBox.LLX, mediaBox.LLY, mediaBox.URX, mediaBox.URY, page.Rotation);

            return result;
        }

        /// <summary>
        /// Converts the point in place from page space to visual space; rotations outside the
        /// multiples of 90 listed here give (0, 0).
        /// </summary>
        internal static void PageToVisual(PdfPoint point, double llx, double lly, double urx, double ury, int rotation)
        {
            double x = 0;
            double y = 0;

            switch (rotation)
            {
                // Negative rotations use the same formulas as the opposite positive angle, so -270
                // matches 90.
                case -270:
                    x = (point.Y - lly);
                    y = (point.X - llx);
                    break;
                case -180:
                    x = (urx - point.X);
                    y = (point.Y - lly);
                    break;
                case -90:
                    x = (ury - point.Y);
                    y = (urx - point.X);
                    break;
                case 0:
                    // At rotation 0 with box 0,0,612,792, page point (10, 20) becomes visual (10,
                    // 772).
                    x = (point.X - llx);
                    y = (ury - point.Y);
                    break;
                case 90:
                    x = (point.Y - lly);
                    y = (point.X - llx);
                    break;
                case 180:
                    x = (urx - point.X);
                    y = (point.Y - lly);
                    break;
                case 270:
                    x = (ury - point.Y);
                    y = (urx - point.X);
                    break;
            }

            point.X = x;
            point.Y = y;
        }

        internal static PdfPoint VisualToPage(PdfPoint point, PdfPage page)
        {
            PdfStandardRectangle mediaBox = page.CropBox;
            if (mediaBox == null) mediaBox = page.MediaBox;

            double llx = mediaBox.LLX;
            double lly = mediaBox.LLY;
            double urx = mediaBox.URX;
            double ury = mediaBox.URY;
            int rotation = page.Rotation;

            PdfPoint result = PageHelper.VisualToPage(point, llx, lly, urx, ury, rotation);

            return result;
        }

        /// <summary>
        /// Inverse of the in-place conversion: turns a visual point back into page space for the
        /// same box and rotation.
        /// </summary>
        internal static PdfPoint VisualToPage(PdfPoint point, double llx, double lly, double urx, double ury, int rotation)
        {
            double d = 0.0;
            double d2 = 0.0;

            PdfPoint result;

            switch (rotation)
            {
                case -270:
                d = llx + point.Y;
                d2 = lly + point.X;
                break;
                case -180:
                d = urx - point.X;
                d2 = lly + point.Y;
                break;
                case -90:
                d = urx - point.Y;
                d2 = ury - point.X;
                break;
                case 0:
                // At rotation 0 with box 0,0,612,792, visual (10, 772) becomes page (10, 20).
                d = llx + point.X;
                d2 = ury - point.Y;
                break;
                case 90:
                d = llx + point.Y;
                d2 = lly + point.X;
                break;
                case 180:
                d = urx - point.X;
                d2 = lly + point.Y;
                break;
                case 270:
                d = urx - point.Y;
                d2 = ury - point.X;
                break;
            }

            result = new PdfPoint(d, d2);

            return result;
        }

        /// <summary>
        /// Corners are normalised with Min and Abs because rotation can swap which corner is upper
        /// left.
        /// </summary>
        internal static PdfVisualRectangle PageToVisual(PdfStandardRectangle rectangle, PdfPage page)
        {
            PdfPoint point = PageHelper.PageToVisual(rectangle.LL, page);
            PdfPoint point2 = PageHelper.PageToVisual(rectangle.UR, page);
            double left = Math.Min(point.X, point2.X);
            double top = Math.Min(point.Y, point2.Y);
            double width = Math.Abs(point2.X - point.X);
            double height = Math.Abs(point2.Y - point.Y);
            PdfVisualRectangle result = new PdfVisualRectangle(left, top, width, height);

            return result;
        }

        /// <summary>
        /// The result corners are not reordered, so LL may end up above or to the right of UR under
        /// rotation.
        /// </summary>
        internal static PdfStandardRectangle VisualToPage(PdfVisualRectangle rectangle, PdfPage page)
        {
            PdfPoint point = PageHelper.VisualToPage(new PdfPoint(rectangle.Left, rectangle.Top), page);
            PdfPoint point2 = PageHelper.VisualToPage(new PdfPoint(rectangle.Left + rectangle.Width, rectangle.Top + rectangle.Height), page);
            PdfStandardRectangle result = new PdfStandardRectangle(point.X, point.Y, point2.X, point2.Y);
            return result;
        }

        /// <summary>
        /// Embeds finished font subsets for every font in the resources, then recurses into form
        /// XObjects.
        /// </summary>
        internal static void EmbedFontSubsets(PdfCosDictionary resources)
        {
            // The marker stops endless recursion when forms share or cycle back to the same
            // resource dictionary.
            if (resources["/SubsetInProgress"] != null)
            {
                return;
            }
            resources["/SubsetInProgress"] = new PdfCosBoolean(true);
            var fonts = (resources[PdfNames.Font] as PdfCosDictionary);
            if (fonts != null)
            {
                foreach (string current in fonts.Keys)
                {
                    PdfCosName matchingName = PdfNames.GetMatchingName(current);
                    var font = (fonts[matchingName] as PdfCosDictionary);
                    if (font != null)
                    {
                        // Only fonts that still carry the in-progress subset object are processed.
                        var fontScope = (font["/XFPDF:P"] as PendingFontProgram);
                        if (fontScope != null)
                        {
                            var ttfFontSubsetCreator = fontScope.SortComponent as TrueTypeFontEmbedder;
                            string encoding = font.GetKeyValueAsString("/Encoding", "");
                            // Identity-H fonts need a ToUnicode map so text stays extractable
                            // after subsetting.
                            if (encoding == "/Identity-H")
                            {
                                font["/ToUnicode"] = ttfFontSubsetCreator.CreateToUnicode();
                            }
                            PdfBlockStream fontData = ttfFontSubsetCreator.CreateFontProgram();
                            bool keepBaseFontName = ttfFontSubsetCreator.KeepSubsetTag;
                            PdfBlockStream cidSetData = ttfFontSubsetCreator.CidSetData;
                            string baseFont = font.GetKeyValueAsString("/BaseFont", "");
                            // Removes a subset tag such as six letters plus '+' from the start of
                            // a name; the offset 8 also skips the leading slash and the '+'.
                            if (!keepBaseFontName && baseFont.IndexOf("+") != -1)
                            {
                                baseFont = "/" + baseFont.Substring(8);
                                font[PdfNames.BaseFont] = new PdfCosName(baseFont);
                            }
                            var fontDescriptor = (font[PdfNames.FontDescriptor] as PdfCosDictionary);
                            // For composite fonts, the descriptor is found on the first descendant
                            // font.
                            if (fontDescriptor == null)
                            {
                                var descendantFonts = (font[PdfNames.DescendantFonts] as PdfCosArray);
                                if (descendantFonts != null)
                                {
                                    var descendantFont = (descendantFonts[0] as PdfCosDictionary);
                                    if (descendantFont != null)
                                    {
                                        fontDescriptor = (descendantFont[PdfNames.FontDescriptor] as PdfCosDictionary);
                                    }
                                }
                            }
                            if (fontDescriptor != null)
                            {
                                fontDescriptor[PdfNames.FontName] = new PdfCosName(baseFont);
                                PdfCosStream fontFile = new PdfCosStream();
                                fontFile.InternalStream = StreamFilters.FlateEncode(fontData);
                                fontFile[PdfNames.Filter] = PdfNames.FlateDecode;
                                // Length1 records the uncompressed font size, which the FontFile2
                                // stream requires.
                                fontFile[PdfNames.Length1] = new PdfCosNumber((double)fontData.Length);
                                fontDescriptor[PdfNames.FontFile2] = fontFile;
                                if (cidSetData != null)
                                {
                                    PdfCosStream cidSet = new PdfCosStream();
                                    cidSet.InternalStream = StreamFilters.FlateEncode(cidSetData);

                                    cidSet[PdfNames.Filter] = PdfNames.FlateDecode;

                                    fontDescriptor[PdfNames.CIDSet] = cidSet;
                                }
                            }

                            // Removes the in-progress subset object so the font is not embedded a
                            // second time.
                            font["/XFPDF:P"] = null;
                        }
                    }
                }
            }

            PdfCosDictionary pageResources = resources[PdfNames.XObject] as PdfCosDictionary;

            if (pageResources != null)
            {
                var allResourceNames = pageResources.Keys;

                PdfCosName resourceKey = null;

                for (int i = 0; i < allResourceNames.Length; i++)
                {
                    resourceKey = PdfNames.GetMatchingName(allResourceNames[i]);
                    PdfCosDictionary xObject = pageResources[resourceKey] as PdfCosDictionary;
                    if (xObject != null)
                    {
                        string subType = xObject.GetKeyValueAsString("/Subtype", "");
                        if (subType == "/Form")  
                        {
                            PdfCosDictionary form = xObject[PdfNames.Resources] as PdfCosDictionary;
                            if (form != null)
                            {
                                PageHelper.EmbedFontSubsets(form);
                            }
                        }
                    }
                }
            }
            // The marker is removed again once the whole tree has been handled.
            resources.RemoveKey("/SubsetInProgress");
            resources.IsDirty = false;
        }

        /// <summary>
        /// Merges the resource categories of two dictionaries; on a key clash within a category the
        /// second source wins, because it is copied last.
        /// </summary>
        internal static PdfCosDictionary MergeResources(PdfCosDictionary firstResources, PdfCosDictionary secondResources)
        {
            PdfCosDictionary mergedResources = new PdfCosDictionary();
            PageHelper.MergeCategory("/Font", mergedResources, firstResources);
            PageHelper.MergeCategory("/XObject", mergedResources, firstResources);
            PageHelper.MergeCategory("/ExtGState", mergedResources, firstResources);
            PageHelper.MergeCategory("/Shading", mergedResources, firstResources);
            PageHelper.MergeCategory("/Pattern", mergedResources, firstResources);
            PageHelper.MergeCategory("/Properties", mergedResources, firstResources);
            PageHelper.MergeCategory("/ColorSpace", mergedResources, firstResources);
            PageHelper.MergeCategory("/Font", mergedResources, secondResources);
            PageHelper.MergeCategory("/XObject", mergedResources, secondResources);
            PageHelper.MergeCategory("/ExtGState", mergedResources, secondResources);
            PageHelper.MergeCategory("/Shading", mergedResources, secondResources);
            PageHelper.MergeCategory("/Pattern", mergedResources, secondResources);
            PageHelper.MergeCategory("/Properties", mergedResources, secondResources);
            PageHelper.MergeCategory("/ColorSpace", mergedResources, secondResources);
            PdfCosArray procSet = new PdfCosArray();
            procSet.Add(new PdfCosName("/Pdf"));
            procSet.Add(new PdfCosName("/Text"));
            procSet.Add(new PdfCosName("/ImageB"));
            procSet.Add(new PdfCosName("/ImageC"));
            mergedResources["/ProcSet"] = procSet;
            return mergedResources;
        }

        /// <summary>
        /// Copies entries of one category from source into target, creating the target category
        /// when it is missing.
        /// </summary>
        private static void MergeCategory(string category, PdfCosDictionary target, PdfCosDictionary source)
        {
            if (source == null || source[category] == null)
            {
                return;
            }
            PdfCosName matchingName = PdfNames.GetMatchingName(category);
            var targetEntries = (target[matchingName] as PdfCosDictionary);
            if (targetEntries == null)
            {
                targetEntries = new PdfCosDictionary();
                target[category] = targetEntries;
            }
            source = (source[matchingName] as PdfCosDictionary);
            if (source != null)
            {
                string[] keys = source.Keys;
                for (int i = 0; i < keys.Length; i++)
                {
                    string key = keys[i];
                    targetEntries[key] = source[key];
                }
            }
        }

        /// <summary>
        /// Looks up a key on the dictionary and then up the Parent chain, like inherited page
        /// attributes.
        /// </summary>
        internal static PdfCosObject GetInherited(PdfCosDictionary dictionary, PdfCosName key)
        {
            PdfCosDictionary parent = null;
            PdfCosObject value = dictionary[key];
            if (value == null)
            {
                parent = (dictionary[PdfNames.Parent] as PdfCosDictionary);
                while (parent != null)
                {
                    value = parent[key];
                    if (value != null)
                    {
                        break;
                    }
                    PdfCosDictionary nextParent = parent[PdfNames.Parent] as PdfCosDictionary;
                    // A dictionary that is its own parent would loop forever, so the search stops
                    // there; longer cycles are not detected.
                    if (nextParent == parent)
                    {
                        value = null;
                        break;
                    }
                    parent = nextParent;
                }
            }
            return value;
        }
    }
}
