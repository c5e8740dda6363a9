using System;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// Wraps a rendition dictionary; every property reads and writes its entries directly, so the
    /// wrapped dictionary is always the current state.
    /// </summary>
    internal class RenditionDictionary
    {
        private PdfCosDictionaryContainer logID;

        private MediaClipDictionary childWindow;

        /// <summary>
        /// Only this constructor stamps Type and the MR subtype, attaches an empty clip and sets
        /// the controls flag; the other wraps an existing dictionary unchanged.
        /// </summary>
        internal RenditionDictionary() : this(new PdfCosDictionaryContainer())
        {
            logID[PdfNames.Type] = PdfNames.Rendition;
            logID[PdfNames.S] = PdfNames.MR;

            DisconnectEditor = new MediaClipDictionary();
            // The old value is already false, so this assignment returns before creating any P or
            // BE dictionary.
            QuoteOptions = false;
        }

        internal RenditionDictionary(PdfCosDictionaryContainer logID)
        {
            this.logID = logID;
        }

        internal PdfCosDictionaryContainer DisconnectDockingPane
        {
            get { return logID; }
        }

        internal string BuildNode
        {
            get { return logID.GetKeyValueAsString("/N", ""); }
            set
            {
                if (value != null)
                {
                    logID[PdfNames.N] = new PdfCosString(value);
                }
                else
                {
                    logID[PdfNames.N] = null;
                }
            }
        }

        /// <summary>
        /// The clip is stored as C; setting null sets the C entry to null.
        /// </summary>
        internal MediaClipDictionary DisconnectEditor
        {
            get { return childWindow; }
            set
            {
                childWindow = value;
                if (childWindow != null)
                {
                    logID[PdfNames.C] = childWindow.DisconnectDockingPane;
                }
                else
                {
                    logID[PdfNames.C] = null;
                }
            }
        }

        /// <summary>
        /// Reads P/BE/C; a missing P, BE or C reads as false.
        /// </summary>
        internal bool QuoteOptions
        {
            get
            {
                bool retVal = false;
                PdfCosDictionary screenAnnotParams = logID[PdfNames.P] as PdfCosDictionary;
                if (screenAnnotParams != null)
                {
                    PdfCosDictionary behaviorDict = screenAnnotParams[PdfNames.BE] as PdfCosDictionary;
                    if (behaviorDict != null)
                    {
                        retVal = behaviorDict.GetKeyValueAsBool("/C", false);
                    }
                }
                return retVal;
            }
            set
            {
                // Skipping an unchanged value keeps P and BE from being created just to hold the
                // default.
                if (value != QuoteOptions)
                {
                    PdfCosDictionary screenAnnotParams = logID[PdfNames.P] as PdfCosDictionary;
                    if (screenAnnotParams == null)
                    {
                        screenAnnotParams = new PdfCosDictionary();
                        logID[PdfNames.P] = screenAnnotParams;
                    }

                    PdfCosDictionary behaviorDict = screenAnnotParams[PdfNames.BE] as PdfCosDictionary;
                    if (behaviorDict == null)
                    {
                        behaviorDict = new PdfCosDictionary();
                        screenAnnotParams[PdfNames.BE] = behaviorDict;
                    }

                    behaviorDict[PdfNames.C] = new PdfCosBoolean(value);
                }
            }
        }

        /// <summary>
        /// Duration in P/BE/D: -1 means no D dictionary, 0 means subtype F, and any other value is
        /// stored under T/V with subtype T.
        /// </summary>
        internal double ExitDrive
        {
            get
            {
                double retVal = -1.0;

                PdfCosDictionary screenAnnotParams = logID[PdfNames.P] as PdfCosDictionary;
                if (screenAnnotParams != null)
                {
                    PdfCosDictionary behaviorDict = screenAnnotParams[PdfNames.BE] as PdfCosDictionary;
                    if (behaviorDict != null)
                    {
                        PdfCosDictionary extDict = behaviorDict[PdfNames.D] as PdfCosDictionary;
                        if (extDict != null)
                        {
                            string subType = extDict.GetKeyValueAsString("/S", "");
                            if (subType == "/T")
                            {
                                PdfCosDictionary transDict = extDict[PdfNames.T] as PdfCosDictionary;
                                if (transDict != null)
                                {
                                    // A T subtype without a T dictionary, or one missing V, reads
                                    // as -1.
                                    retVal = transDict.GetKeyValueAsNumber("/V", -1.0);
                                }
                            }
                            else if (subType == "/F")
                            {
                                retVal = 0.0;
                            }
                        }
                    }
                }

                return retVal;
            }
            set
            {
                // -1 is the only negative value allowed; -0.5 throws, while -1 removes D.
                if (value < 0 && value != -1) throw new ArgumentOutOfRangeException("Duration", "Duration cannot be less than 0.");

                if (value != ExitDrive)
                {
                    PdfCosDictionary screenAnnotParams = logID[PdfNames.P] as PdfCosDictionary;
                    if (screenAnnotParams == null)
                    {
                        screenAnnotParams = new PdfCosDictionary();
                        logID[PdfNames.P] = screenAnnotParams;
                    }

                    PdfCosDictionary behaviorDict = screenAnnotParams[PdfNames.BE] as PdfCosDictionary;
                    if (behaviorDict == null)
                    {
                        behaviorDict = new PdfCosDictionary();
                        screenAnnotParams[PdfNames.BE] = behaviorDict;
                    }

                    PdfCosDictionary extDict = behaviorDict[PdfNames.D] as PdfCosDictionary;
                    if (extDict == null)
                    {
                        // Setting -1 when D is absent adds nothing, though P and BE may still be
                        // created above.
                        if (value != -1)
                        {
                            extDict = new PdfCosDictionary();
                            behaviorDict[PdfNames.D] = extDict;
                        }
                    }
                    else
                    {
                        if (value == -1)
                        {
                            extDict = null;
                            // Removing D through the behavior dictionary also makes the next read
                            // return -1.
                            behaviorDict.RemoveKey("/D");
                        }
                    }

                    if (extDict != null)
                    {
                        if (value == 0)
                        {
                            extDict[PdfNames.S] = PdfNames.F;
                            // Clearing T keeps a stale timed value from outliving the switch to
                            // subtype F.
                            extDict[PdfNames.T] = null;
                        }
                        else
                        {
                            extDict[PdfNames.S] = PdfNames.T;
                            PdfCosDictionary transDict = extDict[PdfNames.T] as PdfCosDictionary;
                            // An existing T dictionary is reused, so only V changes, e.g. 5.0 then
                            // 12.5 rewrites just V.
                            if (transDict == null)
                            {
                                transDict = new PdfCosDictionary();
                                transDict[PdfNames.S] = PdfNames.S;
                                extDict[PdfNames.T] = transDict;
                            }

                            transDict[PdfNames.V] = new PdfCosNumber(value);
                        }
                    }
                }
            }
        }
    }
}
