/*
 * Adds, reads and removes per-page Bates numbers. WriteBatesNumber draws each page's text inside
 * an /Artifact marked-content section whose property list has Subtype /BatesN and the text as
 * /Contents, and it also records a PieceInfo entry marked /Private /BatesN. ReadBatesNumber runs a
 * BatesNumberParser over a page's content streams and returns the last text the parser collected.
 * RemoveBatesNumber rewrites the content streams through the same parser. It then clears each
 * PieceInfo entry carrying the /BatesN marker, on the page and, recursively, on its form XObjects.
 */
using System;
using System.Text;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Content
{
    public class PdfBatesNumber
    {
        internal PdfBatesNumber()
        {
        }

        public static void WriteBatesNumber(PdfFixedDocument document, PdfBatesNumberProvider batesNumberProvider, PdfBatesNumberAppearance batesNumberAppearance)
        {
            if (document == null)
            {
                throw new ArgumentNullException("document");
            }
            if (batesNumberProvider == null)
            {
                throw new ArgumentNullException("batesNumberProvider");
            }
            if (batesNumberAppearance == null)
            {
                throw new ArgumentNullException("batesNumberAppearance");
            }

            // One property dictionary serves every page, and only its /Contents is overwritten on
            // each pass.
            PdfCosDictionary batesPropertyDictionary = new PdfCosDictionary();
            batesPropertyDictionary[PdfNames.Type] = PdfNames.Pagination;
            batesPropertyDictionary[PdfNames.Subtype] = PdfNames.BatesN;

            // Computed once and written as /DocSettings on every page.
            string batesProvider = batesNumberProvider.DisconnectEditor();

            for (int i = 0; i < document.Pages.Count; i++)
            {
                // Text comes from the provider by zero-based page index, so the first page asks
                // for index 0.
                string batesText = batesNumberProvider.QuoteOptions(i);

                // Appearance and layout options are rebuilt for each page from the same appearance
                // settings: font and brush for the look, and Location X, Y and the two alignments
                // for the layout.
                PdfStringAppearanceOptions appearance = new PdfStringAppearanceOptions(batesNumberAppearance.Font, null, batesNumberAppearance.Brush);

                PdfStringLayoutOptions layoutOptions = new PdfStringLayoutOptions();
                layoutOptions.X = batesNumberAppearance.Location.X;
                layoutOptions.Y = batesNumberAppearance.Location.Y;
                layoutOptions.HorizontalAlign = batesNumberAppearance.HorizontalAlign;
                layoutOptions.VerticalAlign = batesNumberAppearance.VerticalAlign;

                batesPropertyDictionary[PdfNames.Contents] = new PdfCosString(batesText);

                // BeginMarkedContent and EndMarkedContent bracket DrawString, so the text lands in
                // one /Artifact section tagged with this property list.
                document.Pages[i].Graphics.BeginMarkedContent("/Artifact", batesPropertyDictionary);
                document.Pages[i].Graphics.DrawString(batesText, appearance, layoutOptions);
                document.Pages[i].Graphics.EndMarkedContent();

                PdfCosDictionary pieceDictionary = document.Pages[i].CosDictionary[PdfNames.PieceInfo] as PdfCosDictionary;

                // A page without a PieceInfo dictionary gets a new one.
                if (pieceDictionary == null)
                {
                    pieceDictionary = new PdfCosDictionary();
                    document.Pages[i].CosDictionary[PdfNames.PieceInfo] = pieceDictionary;
                }

                PdfCosDictionary DocumentDictionary = new PdfCosDictionary();

                // The fixed key means a second write replaces the earlier entry on that page.
                // /Private /BatesN is the marker RemoveBatesNumberPieceInfo looks for, and
                // /LastModified takes the local clock in PDF date form.
                pieceDictionary["/MIVOZAPDF:BatesNumber"] = DocumentDictionary;
                DocumentDictionary["/LastModified"] = new PdfCosString(PdfStringHelper.ToPdfDate(DateTime.Now));
                DocumentDictionary["/Private"] = new PdfCosName("/BatesN");
                DocumentDictionary["/DocSettings"] = new PdfCosString(batesProvider);
            }
        }

        public static string ReadBatesNumber(PdfPage page)
        {
            string batesText = "";

            // Only a /Contents array is read; any other form leaves the result empty.
            PdfCosArray contentsArray = page.ContentStreamContainer[PdfNames.Contents] as PdfCosArray;

            if (contentsArray != null)
            {
                // One parser handles every stream in order, so its state carries across stream
                // boundaries until HandleEndParsing runs.
                BatesNumberParser manager = new BatesNumberParser();
                manager.Context = page.ContentStreamContainer;

                for (int i = 0; i < contentsArray.Length; i++)
                {
                    PdfCosStream contentStream = contentsArray[i] as PdfCosStream;

                    if (contentStream != null)
                    {
                        // The InternalStream position is saved before parsing and put back
                        // afterwards, so the next reader of the stream starts from the same place.
                        long position = contentStream.InternalStream.Position;

                        manager.ParseContent(contentStream.DecodedStream, false, false);

                        contentStream.InternalStream.Position = position;
                    }
                }

                manager.HandleEndParsing();

                // When the parser collected several texts, the last one wins; with two, the one at
                // index 1 is returned.
                if (manager.ReplaceForm.Count > 0)
                {
                    batesText = manager.ReplaceForm[manager.ReplaceForm.Count - 1];
                }
            }
            return batesText;
        }

        public static void RemoveBatesNumber(PdfPage page)
        {
            // Content is rewritten before the PieceInfo entries are cleared.
            RemoveBatesNumberContent(page);
            RemoveBatesNumberPieceInfo(page.CosDictionary);
        }

        private static void RemoveBatesNumberContent(PdfPage page)
        {
            PdfCosArray contentsArray = page.ContentStreamContainer[PdfNames.Contents] as PdfCosArray;

            if (contentsArray != null)
            {
                // Unlike in ReadBatesNumber, this parser has RegisterDialog set to true, and each
                // parse writes its output to a fresh SortComponent.
                BatesNumberParser manager = new BatesNumberParser();
                manager.Context = page.ContentStreamContainer;
                manager.RegisterDialog = true;

                PdfBlockStream all = new PdfBlockStream();
                // firstIndex walks the array. notBates holds the start index of the pending run of
                // streams whose RebuildTreeNode is false, or -1 when there is none. batesLength
                // counts the streams in that run, whose decoded bytes build up in all.
                int firstIndex = 0, notBates = -1, batesLength = 0;

                do
                {
                    var stream = contentsArray[firstIndex] as PdfCosStream;

                    if (stream != null)
                    {
                        // Consecutive streams with RebuildTreeNode false are only joined here;
                        // they are parsed together as one once the run ends.
                        if (!stream.RebuildTreeNode)
                        {
                            if (notBates == -1)
                            {
                                notBates = firstIndex;
                            }

                            stream.DecodedStream.WriteTo(all);
                            batesLength++;
                        }
                        else if (all.Position > 0)
                        {
                            // Reaching here means a run is pending and the current stream ended
                            // it. The position goes back to 0 because WriteTo left it at the end.
                            all.Position = 0;

                            manager.SortComponent = new PdfBlockStream();

                            manager.ParseContent(all, true, true);
                            // Resetting the output position lets FlateEncode read SortComponent
                            // from its start.
                            manager.SortComponent.Position = 0;

                            stream = new PdfCosStream();
                            stream[PdfNames.Filter] = PdfNames.FlateDecode;
                            stream.InternalStream = StreamFilters.FlateEncode(manager.SortComponent);

                            // Deletes the run's streams one at a time at its start index, then
                            // puts the merged stream in their place; the loop goes on with the
                            // standalone stream that ended the run, now just after it.
                            for (; batesLength > 0; batesLength--)
                            {
                                contentsArray.RemoveAt(notBates);
                            }
                            contentsArray.Insert(notBates, stream);
                            // For [A, B, C] with A and B forming a run, both removals happen at 0
                            // and the merged stream goes in at 0, giving [M, C]. firstIndex then
                            // becomes 0, and 1 after the increment, which is C.
                            firstIndex = notBates;
                            notBates = -1;
                            // Emptying all resets its position to 0, which the all.Position > 0
                            // test reads as no run pending.
                            all.SetLength(0);
                        }
                        else
                        {
                            // A stream with RebuildTreeNode true and no pending run is parsed
                            // alone and rewritten in place.
                            manager.SortComponent = new PdfBlockStream();

                            manager.ParseContent(stream.DecodedStream, true, true);
                            manager.SortComponent.Position = 0;

                            // Filtered streams are re-encoded with Flate whatever their original
                            // filter was, and their Filter and DecodeParms say so; unfiltered
                            // ones receive the output as is.
                            if (stream[PdfNames.Filter] != null)
                            {
                                stream[PdfNames.Filter] = PdfNames.FlateDecode;
                                stream[PdfNames.DecodeParms] = null;
                                stream.InternalStream = StreamFilters.FlateEncode(manager.SortComponent);
                            }
                            else
                            {
                                stream.InternalStream = manager.SortComponent;
                            }
                        }
                    }

                    firstIndex++;
                } while (firstIndex < contentsArray.Length);

                // A run that reaches the end of the array is merged and replaced the same way.
                if (all.Position > 0)
                {
                    // Follows the same steps as the merge inside the loop; no index update is
                    // needed because the walk is over.
                    all.Position = 0;

                    manager.SortComponent = new PdfBlockStream();

                    manager.ParseContent(all, true, true);
                    manager.SortComponent.Position = 0;

                    PdfCosStream stream = new PdfCosStream();
                    stream[PdfNames.Filter] = PdfNames.FlateDecode;
                    stream.InternalStream = StreamFilters.FlateEncode(manager.SortComponent);

                    for (; batesLength > 0; batesLength--)
                    {
                        contentsArray.RemoveAt(notBates);
                    }
                    contentsArray.Insert(notBates, stream);
                }
            }
        }

        private static void RemoveBatesNumberPieceInfo(PdfCosDictionary page)
        {
            PdfCosDictionary pieceDictionary = page[PdfNames.PieceInfo] as PdfCosDictionary;

            if (pieceDictionary != null)
            {
                // The key array is taken before any entry is set to null, and the loop runs over
                // that array.
                string[] keys = pieceDictionary.Keys;

                foreach (string key in keys)
                {
                    PdfCosDictionary value = pieceDictionary[key] as PdfCosDictionary;

                    if (value != null)
                    {
                        // Only dictionary entries whose /Private reads "/BatesN", the marker
                        // WriteBatesNumber sets, are cleared; other PieceInfo entries stay.
                        string Private = value.GetKeyValueAsString("/Private", "");

                        if (Private == "/BatesN")
                        {
                            pieceDictionary[key] = null;
                        }
                    }
                }
            }
            PdfCosDictionary resourcesDictionary = page[PdfNames.Resources] as PdfCosDictionary;

            if (resourcesDictionary != null)
            {
                PdfCosDictionary xObjectDictionary = resourcesDictionary[PdfNames.XObject] as PdfCosDictionary;

                if (xObjectDictionary != null)
                {
                    string[] keys = xObjectDictionary.Keys;

                    foreach (string key in keys)
                    {
                        PdfCosDictionary xObject = xObjectDictionary[key] as PdfCosDictionary;

                        if (xObject != null)
                        {
                            string type = xObject.GetKeyValueAsString("/Subtype", "");

                            // Each form XObject gets the same treatment, including its own
                            // /Resources, so nested forms are reached at any depth.
                            if (type == "/Form")
                            {
                                RemoveBatesNumberPieceInfo(xObject);
                            }
                        }
                    }
                }
            }
        }
    }
}
