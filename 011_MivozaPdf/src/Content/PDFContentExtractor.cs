using System;
using System.Collections.Generic;
using System.Text;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Pcl;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Core.Encodings;
using Mivoza.Pdf.Transforms;
using Mivoza.Pdf.Graphics.Operators;
using System.Text.RegularExpressions;

namespace Mivoza.Pdf.Content
{
    /// <summary>
    /// Provides tools to extract different types of content from PDF page including text and images.
    /// </summary>
    public class PdfContentExtractor
    {
        PdfPage page;

        PdfEncodingCollection localEncodings;

        //used by text extractor
        double verticalSpacing = 0.3; //line-space / font-size
        /// <summary>
        /// A gap wider than font size times this ratio counts as a word break. Example: at size 10,
        /// a gap over 1.28 inserts a space.
        /// </summary>
        double horizontalSpacing = 0.128;

        /// <summary>
        /// Initializes a new instance of the PdfContentExtractor class. 
        /// </summary>
        /// <param name="page">PdfPage object that holds form xobject in its content</param>
        public PdfContentExtractor(PdfPage page)
        {
            this.page = page;
            localEncodings = new PdfEncodingCollection();
        }

        /// <summary>
        /// Gets the collection of encodings that has been loaded when extracting content from the page. This is merely informational.
        /// </summary>
        public PdfEncodingCollection Encodings
        {
            get { return localEncodings; }
        }

        internal void DisconnectEditor()
        {
            // Only pages whose /Contents is an array are parsed. The same check appears in every
            // extractor below.
            PdfCosArray contents = page.ContentStreamContainer[PdfNames.Contents] as PdfCosArray;

            if (contents != null)
            {
                PdfContentParser parser = new PdfContentParser();

                for (int i = 0; i < contents.Length; i++)
                {
                    PdfCosStream contentStreamItem = contents[i] as PdfCosStream;

                    if (contentStreamItem != null)
                    {
                        parser.ParseContent(contentStreamItem.DecodedStream, false, false);
                    }
                }

                parser.HandleEndParsing();
            }
        }

        /// <summary>
        /// Extracts PdfVisualObject objects that are used within a pdf page. This method can be used to extract text, images, and any object that is defined in PdfVisualObject object.
        /// </summary>
        /// <param name="includeImageData">Indicates whether the image objects contain image data.</param>
        /// <returns>A PdfVisualObjectCollection object that holds the visual objects that are defined in a page.</returns>
        public PdfVisualObjectCollection ExtractVisualObjects(bool includeImageData)
        {
            return ExtractVisualObjects(includeImageData, false);
        }

        /// <summary>
        /// Extracts PdfVisualObject objects that are used within a pdf page. This method can be used to extract text, images, and any object that is defined in PdfVisualObject object.
        /// </summary>
        /// <param name="includeImageData">Indicates whether the image objects contain image data.</param>
        /// <returns>A PdfVisualObjectCollection object that holds the visual objects that are defined in a page.</returns>
        public PdfVisualObjectCollection ExtractVisualObjects(bool includeImageData, bool keepGraphicContainers)
        {
            return ExtractVisualObjects(includeImageData, keepGraphicContainers, new PdfContentExtractionContext());
        }

        /// <summary>
        /// Extracts PdfVisualObject objects that are used within a pdf page. This method can be used to extract text, images, and any object that is defined in PdfVisualObject object.
        /// </summary>
        /// <param name="includeImageData">Indicates whether the image objects contain image data.</param>
        /// <param name="context">A PdfPageContentExtractionContext object continaing extraction options.</param>
        /// <returns>A PdfVisualObjectCollection object that holds the visual objects that are defined in a page.</returns>
        public PdfVisualObjectCollection ExtractVisualObjects(bool includeImageData, bool keepGraphicContainers, PdfContentExtractionContext context)
        {
            if (context == null)
            {
                throw new ArgumentNullException("context");
            }

            PdfVisualObjectCollection visualObjects = new PdfVisualObjectCollection(new List<PdfVisualObject>());

            PdfCosArray contents = page.ContentStreamContainer[PdfNames.Contents] as PdfCosArray;

            if (contents != null)
            {
                VisualObjectParser visualParser = new VisualObjectParser();

                context.BuildNode.OrderContext = page.ContentStreamContainer;
                context.BuildNode.SelectProcess = localEncodings;

                context.BuildNode.GenerateTemplate = includeImageData;
                context.BuildNode.ToggleImage = keepGraphicContainers;

                visualParser.Context = context.BuildNode;

                PdfBlockStream tempStream = new PdfBlockStream();

                for (int i = 0; i < contents.Length; i++)
                {
                    PdfCosStream contentStreamItem = contents[i] as PdfCosStream;

                    if (contentStreamItem != null)
                    {
                        // The stream position is saved before decoding and restored after, so the
                        // caller's stream position is left unchanged.
                        long pos = contentStreamItem.InternalStream.Position;

                        contentStreamItem.DecodedStream.WriteTo(tempStream);

                        contentStreamItem.InternalStream.Position = pos;
                        // A newline separates the streams so tokens at the boundaries do not join.
                        tempStream.WriteByte((byte)'\n');
                    }
                }

                tempStream.Position = 0;


                visualParser.ParseContent(tempStream, true, true);

                // Maps the extracted coordinates into the page's visual space before returning
                // them.
                this.QuoteOptions(visualParser.ExtractBitmap);

                visualObjects = new PdfVisualObjectCollection(visualParser.ExtractBitmap);
            }

            return visualObjects;
        }

        /// <summary>
        /// Recurses into form XObjects so nested objects get the same coordinate mapping.
        /// </summary>
        void QuoteOptions(IList<PdfVisualObject> visualObjects)
        {
            for (int i = 0; i < visualObjects.Count; i++)
            {
                if (visualObjects[i].Type == PdfVisualObjectType.Image)
                {
                    PdfImageVisualObject imageVisualObject = visualObjects[i] as PdfImageVisualObject;

                    for (int j = 0; j < imageVisualObject.Image.ImageCorners.Length; j++)
                    {
                        imageVisualObject.Image.ImageCorners[j] = PageHelper.PageToVisual(imageVisualObject.Image.ImageCorners[j], page);
                    }
                }
                else if (visualObjects[i].Type == PdfVisualObjectType.FormXObject)
                {
                    PdfFormXObjectVisualObject formXObjectVisualObject = visualObjects[i] as PdfFormXObjectVisualObject;

                    for (int j = 0; j < formXObjectVisualObject.FormXObjectCorners.Length; j++)
                    {
                        formXObjectVisualObject.FormXObjectCorners[j] = PageHelper.PageToVisual(formXObjectVisualObject.FormXObjectCorners[j], page);
                    }

                    this.QuoteOptions(formXObjectVisualObject.VisualObjects);
                }
                else if (visualObjects[i].Type == PdfVisualObjectType.Text)
                {
                    PdfTextVisualObject textVisualObject = visualObjects[i] as PdfTextVisualObject;

                    PdfTextFragment textFragment = textVisualObject.TextFragment;

                    for (int j = 0; j < textFragment.Glyphs.Count; j++)
                    {
                        PdfTextGlyph glyph = textFragment.Glyphs[j];

                        for (int k = 0; k < glyph.GlyphCorners.Length; k++)
                        {
                            glyph.GlyphCorners[k] = PageHelper.PageToVisual(glyph.GlyphCorners[k], page);
                        }
                    }

                    // Fragment corners are rebuilt from the first and last glyphs, after those
                    // glyphs have been mapped.
                    if (textFragment.Glyphs.Count > 0)
                    {
                        textFragment.FragmentCorners[0] = textFragment.Glyphs[0].GlyphCorners[0];
                        textFragment.FragmentCorners[1] = textFragment.Glyphs[textFragment.Glyphs.Count - 1].GlyphCorners[1];
                        textFragment.FragmentCorners[2] = textFragment.Glyphs[textFragment.Glyphs.Count - 1].GlyphCorners[2];
                        textFragment.FragmentCorners[3] = textFragment.Glyphs[0].GlyphCorners[3];
                    }

                }
                else if (visualObjects[i].Type == PdfVisualObjectType.Path)
                {
                    PdfPathVisualObject pathVisualObject = visualObjects[i] as PdfPathVisualObject;

                    for (int j = 0; j < pathVisualObject.PathItems.Count; j++)
                    {
                        if(pathVisualObject.PathItems[j].Points != null)
                        {
                            for (int k = 0; k < pathVisualObject.PathItems[j].Points.Length; k++)
                            {
                                pathVisualObject.PathItems[j].Points[k] = PageHelper.PageToVisual(pathVisualObject.PathItems[j].Points[k], page);
                            }
                        }
                        
                        // After rotation, a rectangle's two points can end up reversed. Sorting
                        // them keeps Points[0] as the minimum and Points[1] as the maximum.
                        if(pathVisualObject.PathItems[j].Type == PdfPathItemType.Rectangle)
                        {
                            PdfPoint point1 = new PdfPoint(System.Math.Min(pathVisualObject.PathItems[j].Points[0].X, pathVisualObject.PathItems[j].Points[1].X), System.Math.Min(pathVisualObject.PathItems[j].Points[0].Y, pathVisualObject.PathItems[j].Points[1].Y));
                            PdfPoint point2 = new PdfPoint(System.Math.Max(pathVisualObject.PathItems[j].Points[0].X, pathVisualObject.PathItems[j].Points[1].X), System.Math.Max(pathVisualObject.PathItems[j].Points[0].Y, pathVisualObject.PathItems[j].Points[1].Y));

                            pathVisualObject.PathItems[j].Points[0] = point1;
                            pathVisualObject.PathItems[j].Points[1] = point2;
                        }
                    }

                }
            }
        }

        /// <summary>
        /// Extracts PdfVisualImage objects that are used within a pdf page. This method can be used to extract images.
        /// </summary>
        /// <param name="includeImageData">Indicates whether the visual objects contain image data.</param>
        /// <returns>A PdfVisualImageCollection object that holds the visual image objects that are defined in a page.</returns>
        public PdfVisualImageCollection ExtractImages(bool includeImageData)
        {
            PdfVisualImageCollection images = new PdfVisualImageCollection(new List<PdfVisualImage>());

            PdfCosArray contents = page.ContentStreamContainer[PdfNames.Contents] as PdfCosArray;

            if (contents != null)
            {
                VisualImageParser imageParser = new VisualImageParser();

                imageParser.ParseImages = includeImageData;
                imageParser.Context = page.ContentStreamContainer;

                for (int i = 0; i < contents.Length; i++)
                {
                    PdfCosStream contentStreamItem = contents[i] as PdfCosStream;

                    if (contentStreamItem != null)
                    {
                        long pos = contentStreamItem.InternalStream.Position;

                        imageParser.ParseContent(contentStreamItem.DecodedStream, false, false);

                        contentStreamItem.InternalStream.Position = pos;
                    }
                }

                imageParser.HandleEndParsing();

                for (int i = 0; i < imageParser.VisualImages.Count; i++)
                {
                    for (int j = 0; j < imageParser.VisualImages[i].ImageCorners.Length; j++)
                    {
                        imageParser.VisualImages[i].ImageCorners[j] = PageHelper.PageToVisual(imageParser.VisualImages[i].ImageCorners[j], page);
                    }
                }

                images = new PdfVisualImageCollection(imageParser.VisualImages);
            }

            return images;
        }

        /// <summary>
        /// Extracts the PdfContentStream object that holds the optional content of given optional content group.
        /// </summary>
        /// <param name="ocgName">Optional content group name</param>
        /// <returns>A PdfOptionalContentStream object</returns>
        public PdfPageOptionalContent ExtractOptionalContentGroup(string ocgName)
        {
            PdfPageOptionalContent contentStream = null;

            PdfCosArray contents = page.ContentStreamContainer[PdfNames.Contents] as PdfCosArray;

            if (contents != null)
            {
                OptionalContentExtractor ocgParser = new OptionalContentExtractor();

                ocgParser.JoinDirectory = ocgName;
                ocgParser.Context = page.ContentStreamContainer;

                for (int i = 0; i < contents.Length; i++)
                {
                    PdfCosStream contentStreamItem = contents[i] as PdfCosStream;

                    if (contentStreamItem != null)
                    {
                        long pos = contentStreamItem.InternalStream.Position;

                        ocgParser.ParseContent(contentStreamItem.DecodedStream, false, false);

                        contentStreamItem.InternalStream.Position = pos;

                    }
                }

                ocgParser.HandleEndParsing();

                // Returns null when the named group produced no content.
                if (ocgParser.OpenNode.Length > 0)
                {
                    // The stream is rewound so CleanWindow reads the collected content from the
                    // start.
                    ocgParser.OpenNode.Position = 0;

                    PdfCosStream newContentStream = new PdfCosStream();
                    newContentStream.InternalStream = StreamFilters.FlateEncode(ocgParser.OpenNode);
                    newContentStream[PdfNames.Filter] = PdfNames.FlateDecode;

                    PdfCosDictionary newPageDictionary = new PdfCosDictionary();

                    newPageDictionary[PdfNames.Contents] = newContentStream;
                    newPageDictionary[PdfNames.Resources] = ocgParser.CopyView;
                    newPageDictionary[PdfNames.MediaBox] = page.ContentStreamContainer[PdfNames.MediaBox];
                    newPageDictionary[PdfNames.CropBox] = page.ContentStreamContainer[PdfNames.CropBox];
                    newPageDictionary[PdfNames.Rotate] = page.ContentStreamContainer[PdfNames.Rotate];

                    contentStream = new PdfPageOptionalContent(newPageDictionary);
                }
            }

            return contentStream;
        }

        /// <summary>
        /// Extracts all text fragments that are used within a pdf page.
        /// </summary>
        /// <returns>A PdfTextFragmentCollection object that holds all text fragments that are defined in a page.</returns>
        public PdfTextFragmentCollection ExtractTextFragments()
        {
            return ExtractTextFragments(new PdfContentExtractionContext());
        }

        /// <summary>
        /// Extracts all text fragments that are used within a pdf page.
        /// </summary>
        /// <param name="context">A PdfPageContentExtractionContext object continaing extraction options.</param>
        /// <returns>A PdfTextFragmentCollection object that holds all text fragments that are defined in a page.</returns>
        public PdfTextFragmentCollection ExtractTextFragments(PdfContentExtractionContext context)
        {
            if (context == null)
            {
                throw new ArgumentNullException("context");
            }

            return ExitDrive<StyledTextFragmentParser>(context);
        }

        PdfTextFragmentCollection ExitDrive<T>(PdfContentExtractionContext context) where T : TextFragmentParser, new()           
        {
            PdfTextFragmentCollection textFragments = new PdfTextFragmentCollection(new List<PdfTextFragment>());

            PdfCosArray contents = page.ContentStreamContainer[PdfNames.Contents] as PdfCosArray;

            if (contents != null)
            {
                // The visual bounds are converted to page coordinates before parsing starts.
                if (context.DisconnectDockingPane.DeployLine != null && context.DisconnectDockingPane.DeployLine.VisualExtractionBounds != null)
                {
                    context.DisconnectDockingPane.DeployLine.BuildNode = PageHelper.VisualToPage(context.DisconnectDockingPane.DeployLine.VisualExtractionBounds, page);
                }

                T textParser = new T();

                context.DisconnectDockingPane.OrderContext = page.ContentStreamContainer;
                context.DisconnectDockingPane.SelectProcess = localEncodings;

                textParser.Context = context.DisconnectDockingPane;

                PdfBlockStream tempStream = new PdfBlockStream();

                for (int i = 0; i < contents.Length; i++)
                {
                    PdfCosStream contentStreamItem = contents[i] as PdfCosStream;

                    if (contentStreamItem != null)
                    {
                        long pos = contentStreamItem.InternalStream.Position;

                        contentStreamItem.DecodedStream.WriteTo(tempStream);

                        contentStreamItem.InternalStream.Position = pos;
                        tempStream.WriteByte((byte)'\n');
                    }
                }

                tempStream.Position = 0;

                textParser.ParseContent(tempStream, true, true);

                if (context.DisconnectDockingPane.DeployLine != null && context.DisconnectDockingPane.DeployLine.VisualExtractionBounds != null)
                {
                    // This runs in reverse so RemoveAt does not skip entries. Fragments left with
                    // no glyphs by the bounds filter are dropped.
                    for (int i = textParser.OpenPage.Count - 1; i >= 0; i--)
                    {
                        if (textParser.OpenPage[i].Glyphs.Count == 0)
                        {
                            textParser.OpenPage.RemoveAt(i);
                        }
                    }
                }

                textFragments = new PdfTextFragmentCollection(textParser.OpenPage);

                PdfStandardRectangle cropBox = this.page.CropBox;

                if (cropBox == null)
                {
                    cropBox = this.page.MediaBox;
                }

                int rotation = this.page.Rotation;

                double cropBoxLLX = cropBox.LLX;
                double cropBoxLLY = cropBox.LLY;
                double cropBoxURX = cropBox.URX;
                double cropBoxURY = cropBox.URY;

                for (int i = 0; i < textFragments.Count; i++)
                {
                    PdfTextFragment textFragment = textFragments[i];

                    for (int j = 0; j < textFragment.Glyphs.Count; j++)
                    {
                        PdfTextGlyph glyph = textFragment.Glyphs[j];

                        for (int k = 0; k < glyph.GlyphCorners.Length; k++)
                        {
                            // Maps glyph corners into the rotated crop box space. The page values
                            // are read once, before the loop.
                            PageHelper.PageToVisual(glyph.GlyphCorners[k], cropBoxLLX, cropBoxLLY, cropBoxURX, cropBoxURY, rotation);
                        }
                    }

                    textFragment.CloseDialog();
                }
            }

            return textFragments;
        }

        /// <summary>
        /// Extracts all text including spaces that are used within a pdf page.
        /// </summary>
        /// <returns>A string that holds all text in a pdf page.</returns>
        public string ExtractText()
        {
            return ExtractText(new PdfContentExtractionContext());
        }

        /// <summary>
        /// Extracts all text including spaces that are used within a pdf page.
        /// </summary>
        /// <param name="context">A PdfPageContentExtractionContext object continaing extraction options.</param>
        /// <returns>A string that holds all text in a pdf page.</returns>
        public string ExtractText(PdfContentExtractionContext context)
        {
            if (context == null)
            {
                throw new ArgumentNullException("context");
            }

            StringBuilder text = new StringBuilder();

            PdfTextFragmentCollection textFragments = ExitDrive<TextFragmentParser>(context);

            for (int i = 0; i < textFragments.Count; i++)
            {
                if (i > 0)
                {
                    // A vertical offset greater than 0.3 times the font size starts a new line.
                    // Otherwise a large horizontal gap inserts a single space, unless the fragment
                    // already begins with one.
                    if (System.Math.Abs(textFragments[i - 1].FragmentCorners[0].Y - textFragments[i].FragmentCorners[0].Y) > textFragments[i].TransformedFontSize * verticalSpacing)
                    {
                        text.Append("\r\n");
                    }
                    else if (System.Math.Abs(textFragments[i].FragmentCorners[0].X - textFragments[i - 1].FragmentCorners[2].X) > textFragments[i].TransformedFontSize * horizontalSpacing)
                    {
                        if (textFragments[i].Text.Length == 0 || textFragments[i].Text[0] != ' ')
                        {
                            text.Append(" ");
                        }
                    }
                }

                text.Append(textFragments[i].Text);
            }

            return text.ToString();
        }

        /// <summary>
        /// Extracts all words that are used within a pdf page.
        /// </summary>
        /// <returns>A PdfTextWordCollection object that holds all words in a pdf page.</returns>
        public PdfTextWordCollection ExtractWords()
        {
            return ExtractWords(new PdfContentExtractionContext());
        }

        /// <summary>
        /// Extracts all words that are used within a pdf page.
        /// </summary>
        /// <param name="context">A PdfPageContentExtractionContext object continaing extraction options.</param>
        /// <returns>A PdfTextWordCollection object that holds all words in a pdf page.</returns>
        public PdfTextWordCollection ExtractWords(PdfContentExtractionContext context)
        {
            if (context == null)
            {
                throw new ArgumentNullException("context");
            }

            // Bounds are cleared for the search itself and restored afterward. Word filtering then
            // uses whole word corners instead of trimmed fragments.
            PdfTextExtractionOptions tempOptions = context.TextExtractionOptions;
            context.TextExtractionOptions = null;

            // Each run of non-space characters between word boundaries becomes one word.
            PdfTextSearchResultCollection searchResults = SearchText(@"(\b[^\s]+\b)", PdfTextSearchOptions.RegExSearch, context);

            context.TextExtractionOptions = tempOptions;

            List<PdfTextWord> words = new List<PdfTextWord>();

            for (int i = 0; i < searchResults.Count; i++)
            {
                PdfTextWord word = new PdfTextWord(searchResults[i].Text);
                word.TextFragments = searchResults[i].TextFragments;
                words.Add(word);
            }

            if (context.TextExtractionOptions != null && context.TextExtractionOptions.VisualExtractionBounds != null)
            {
                PdfVisualRectangle rectangle = context.TextExtractionOptions.VisualExtractionBounds;
                
                int pointsInRectangle = 0;

                for (int i = words.Count - 1; i >= 0; i--)
                {
                    pointsInRectangle = 0;

                    for (int j = 0; j < words[i].WordCorners.Length; j++)
                    {
                        if (rectangle.IsPointInRectangle(words[i].WordCorners[j]))
                        {
                            pointsInRectangle++;

                            // With partial matches on, one corner inside the rectangle is enough
                            // to keep the word. Otherwise all four corners must be inside.
                            if(context.TextExtractionOptions.IncludePartialMatches)
                            {
                                break;
                            }
                        }
                    }

                    if (pointsInRectangle > 0 && context.TextExtractionOptions.IncludePartialMatches == true)
                    {

                    }
                    else if(pointsInRectangle != 4)
                    {
                        words.RemoveAt(i);
                    }
                }

            }

            return new PdfTextWordCollection(words);

        }

        /// <summary>
        /// Extracts all content stream operators that are used within a pdf page.
        /// </summary>
        /// <returns>A PdfContentStreamOperatorCollection object that holds all content stream operators in a pdf page.</returns>
        public PdfContentStreamOperatorCollection ExtractContentStreamOperators()
        {
            FormXObjectFilterTransform parser = new FormXObjectFilterTransform();

            PdfPageTransformer transformer = new PdfPageTransformer(page);
            transformer.ApplyTransform(parser);

            return parser.DisposeLine;
        }

        /// <summary>
        /// Searches for the specified text and returns PdfTextSearchResultCollection object. The search by default is case insensitive.
        /// </summary>
        /// <param name="text">The text to search for.</param>
        /// <returns>A PdfTextSearchResultCollection that gets information about the search results if the specifed text is found on the page, otherwise it returns an empty collection.</returns>
        public PdfTextSearchResultCollection SearchText(string text)
        {
            return SearchText(text, PdfTextSearchOptions.CaseInsensitiveSearch);
        }

        /// <summary>
        /// Searches for the specified text and returns PdfTextSearchResultCollection object. The search is case insensitive.
        /// </summary>
        /// <param name="text">The text to search.</param>
        /// <param name="searchOptions">The options for the search including regex search.</param>
        /// <returns>A PdfTextSearchResultCollection that gets information about the search results if the specifed text is found on the page, otherwise it returns an empty collection.</returns>
        public PdfTextSearchResultCollection SearchText(string text, PdfTextSearchOptions searchOptions)
        {
            return SearchText(text, searchOptions, new PdfContentExtractionContext());
        }

        /// <summary>
        /// Searches for the specified text and returns PdfTextSearchResultCollection object. The search is case insensitive.
        /// </summary>
        /// <param name="text">The text to search.</param>
        /// <param name="searchOptions">The options for the search including regex search.</param>
        /// <param name="context">A PdfPageContentExtractionContext object continaing extraction options.</param>
        /// <returns>A PdfTextSearchResultCollection that gets information about the search results if the specifed text is found on the page, otherwise it returns an empty collection.</returns>
        public PdfTextSearchResultCollection SearchText(string text, PdfTextSearchOptions searchOptions, PdfContentExtractionContext context)
        {
            if (context == null)
            {
                throw new ArgumentNullException("context");
            }

            List<PdfTextSearchResult> searchResults = new List<PdfTextSearchResult>();

            StringBuilder allText = new StringBuilder();

            PdfTextFragmentCollection textFragments = ExtractTextFragments(context);


            // Holds the start offset of each fragment in the joined text, plus one sentinel slot
            // at the end.
            int[] textIndex = new int[textFragments.Count + 1];

            int i = 0;

            for (i = 0; i < textFragments.Count; i++)
            {
                if (i > 0)
                {
                    if (System.Math.Abs(textFragments[i - 1].FragmentCorners[0].Y - textFragments[i].FragmentCorners[0].Y) > textFragments[i].TransformedFontSize * verticalSpacing)
                    {
                        // A line break becomes a single space, so searches can match across lines,
                        // unless IgnoreNewLineSpace is set.
                        if ((searchOptions & PdfTextSearchOptions.IgnoreNewLineSpace) == 0)
                        {
                            allText.Append(" ");
                        }
                    }
                    else if (System.Math.Abs(textFragments[i].FragmentCorners[0].X - textFragments[i - 1].FragmentCorners[2].X) > textFragments[i].TransformedFontSize * horizontalSpacing)
                    {
                        if (textFragments[i].Text.Length == 0 || textFragments[i].Text[0] != ' ')
                        {
                            allText.Append(" ");
                        }
                    }
                }

                textIndex[i] = allText.Length;

                allText.Append(textFragments[i].Text);
            }

            // This sentinel exceeds every match offset, so the scan below always stops.
            textIndex[i] = 999999999;

            string allTextString = allText.ToString();

            List<string> matches = new List<string>();
            List<int> matchIndex = new List<int>();

            GetMatches(allTextString, text, searchOptions, matches, matchIndex);

            int x = 0;

            string allTextStringLowerCase = "";

            for (int j = 0; j < matches.Count; j++)
            {
                x = matchIndex[j];

                text = matches[j];

                allTextStringLowerCase = text.ToLower();

                i = 0;

                // Finds the fragment that contains the match start: the last one whose start
                // offset is at or before it.
                while (x >= textIndex[i])
                {
                    i++;
                }

                int currentFragmentIndex = i - 1;

                int beg = x - textIndex[currentFragmentIndex];

                int glyphBeg = 0;

                // When a glyph maps to more than one character, the glyph index is found by
                // summing glyph text lengths until they reach the character offset.
                if (textFragments[currentFragmentIndex].Glyphs.Count != textFragments[currentFragmentIndex].Text.Length && beg > 0)
                {
                    StringBuilder firstPortion = new StringBuilder();

                    PdfTextGlyphCollection glyphs = textFragments[currentFragmentIndex].Glyphs;

                    for (glyphBeg = 0; glyphBeg < glyphs.Count; glyphBeg++)
                    {
                        if (beg == firstPortion.Length)
                        {
                            break;
                        }

                        firstPortion.Append(glyphs[glyphBeg].Text);
                    }
                }
                else
                {
                    glyphBeg = beg;
                }

                // A match that starts on a space inserted between fragments begins in the next
                // fragment.
                if (glyphBeg >= textFragments[currentFragmentIndex].Glyphs.Count)
                {
                    currentFragmentIndex++;
                    glyphBeg = 0;
                }

                int start = glyphBeg;

                int indexString = 0;

                List<PdfTextFragment> textFragmentSections = new List<PdfTextFragment>();

                // Advances glyph by glyph through the match, moving into the next fragment when
                // the current one runs out, and keeps one section per fragment it touches.
                while (indexString < text.Length)
                {
                    string tempGlyphs = textFragments[currentFragmentIndex].Glyphs[glyphBeg].Text.ToLower();

                    indexString = allTextStringLowerCase.IndexOf(tempGlyphs, indexString) + tempGlyphs.Length;

                    glyphBeg += 1;

                    if (glyphBeg >= textFragments[currentFragmentIndex].Glyphs.Count)
                    {
                        PdfTextFragment currentTextFragment = textFragments[currentFragmentIndex].FormatCondition(start, glyphBeg - start);
                        textFragmentSections.Add(currentTextFragment);

                        currentFragmentIndex++;

                        start = 0;

                        glyphBeg = 0;
                    }
                }

                if (start != glyphBeg)
                {
                    PdfTextFragment currentTextFragment = textFragments[currentFragmentIndex].FormatCondition(start, glyphBeg - start);
                    textFragmentSections.Add(currentTextFragment);
                }

                PdfTextSearchResult textSearchResult = new PdfTextSearchResult(text);
                textSearchResult.TextFragments = new PdfTextFragmentCollection(textFragmentSections);
                searchResults.Add(textSearchResult);
            }

            return new PdfTextSearchResultCollection(searchResults);
        }

        void GetMatches(string input, string pattern, PdfTextSearchOptions options, List<string> matches, List<int> indexes)
        {
            if ((options & PdfTextSearchOptions.RegExSearch) == PdfTextSearchOptions.RegExSearch)
            {
                Regex expression = new Regex(pattern);

                MatchCollection resultMatches = expression.Matches(input);

                for (int ctr = 0; ctr < resultMatches.Count; ctr++)
                {
                    matches.Add(resultMatches[ctr].Value);
                    indexes.Add(resultMatches[ctr].Index);
                }
            }
            else
            {
                // A match carries the page's text, also when the search ignores case.
                string pageText = input;
                if ((options & PdfTextSearchOptions.CaseSensitiveSearch) == 0)
                {
                    input = input.ToLower();
                    pattern = pattern.ToLower();
                }

                // An empty pattern gives no matches instead of looping forever.
                int foundIndex = pattern.Length > 0 ? input.IndexOf(pattern) : -1;
                bool isMatch = true;

                while (foundIndex != -1)
                {
                    isMatch = true;

                    if ((options & PdfTextSearchOptions.WholeWordSearch) == PdfTextSearchOptions.WholeWordSearch)
                    {
                        if (foundIndex > 0)
                        {
                            // A whole-word match needs no letter or digit directly before or after
                            // it.
                            isMatch = isMatch && !char.IsLetterOrDigit(input[foundIndex - 1]);
                        }
                        if ((foundIndex + pattern.Length) < input.Length)
                        {
                            isMatch = isMatch && !char.IsLetterOrDigit(input[foundIndex + pattern.Length]);
                        }
                    }

                    if (isMatch)
                    {
                        matches.Add(pageText.Substring(foundIndex, pattern.Length));
                        indexes.Add(foundIndex);
                    }

                    // The search continues after the end of the match, so overlapping matches are
                    // skipped.
                    foundIndex = input.IndexOf(pattern, foundIndex + pattern.Length);
                }
            }
        }
    }
}
