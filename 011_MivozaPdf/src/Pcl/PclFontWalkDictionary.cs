/*
 * Collects the font programs reachable from a dictionary by walking its object graph depth-first
 * with an explicit stack instead of the call stack. Both methods run the same loop: arrays and
 * plain dictionaries are expanded, Cos containers are expanded once and recorded, and CosContainer
 * objects are recorded as leaves without being entered. The returned dictionary also serves as the
 * visited set, so it holds the containers passed through as well as the fonts. The second method
 * starts from a given page dictionary, stops at page and page-tree nodes, and overwrites that
 * page's Type entry while it runs.
 */
using System;
using System.Collections.Generic;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Pcl;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.DigitalSignatures;
using Mivoza.Pdf.Core.Fonts;
using Mivoza.Pdf.Core.Primitives;

namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// A dictionary container that adds two walks collecting the fonts used below a dictionary.
    /// </summary>
    internal class PclFontWalkDictionary : PdfCosDictionaryContainer
    {
        internal PclFontWalkDictionary()
        {
        }

        /// <summary>
        /// Wraps an existing dictionary by handing it to the base container.
        /// </summary>
        internal PclFontWalkDictionary(Mivoza.Pdf.Core.Cos.PdfCosDictionary dict)
            : base(dict)
        {
        }

        /// <summary>
        /// Walks the object graph without recursion, with a stack; the result's keys act as a set
        /// of visited containers and fonts.
        /// </summary>
        internal Dictionary<PdfCosTrueTypeFont, bool> DictionaryCollectFontRecursive()
        {
            // Objects still to be expanded; with a stack, deep nesting in the file does not deepen
            // the call stack.
            Stack<PdfCosObject> collector = new Stack<PdfCosObject>();

            collector.Push(this);

            Dictionary<PdfCosTrueTypeFont, bool> fontCollection = new Dictionary<PdfCosTrueTypeFont, bool>();

            // The loop ends when every pushed object has been popped; children are popped in
            // reverse order of their keys.
            while (collector.Count > 0)
            {
                PdfCosObject obj = collector.Pop();

                // Only four object types are handled; names, numbers, strings and other leaves are
                // never pushed, so there is no default branch.
                switch (obj.Type)
                {
                    case PdfCosObjectType.CosContainer:
                        {
                            PdfCosFontProgram font = obj as PdfCosFontProgram;

                            // The cast throws if a CosContainer object is not a
                            // PdfCosTrueTypeFont.
                            if (fontCollection.ContainsKey((PdfCosTrueTypeFont)font) == false)
                            {
                                // The value is always true; only the keys carry information.
                                fontCollection[(PdfCosTrueTypeFont)font] = true;
                            }
                        }
                        break;

                    case PdfCosObjectType.Cos:
                        {
                            PdfCosDictionaryContainer container = obj as PdfCosDictionaryContainer;

                            // A container goes into the visited set before its children are
                            // pushed, so cycles between containers end.
                            if (fontCollection.ContainsKey((PdfCosTrueTypeFont)container) == false)
                            {
                                fontCollection[(PdfCosTrueTypeFont)container] = true;

                                // Keys are copied to an array first, so the loop reads a fixed
                                // list of entries.
                                string[] keys = container.Keys;

                                for (int i = 0; i < keys.Length; i++)
                                {
                                    // The loop variable obj is reused for the child; the popped
                                    // object is no longer needed.
                                    obj = container[keys[i]];

                                    PdfCosObjectType t = obj.Type;

                                    // Arrays and plain dictionaries are not remembered as visited,
                                    // so a cycle made only of them would never end.
                                    if (t == PdfCosObjectType.Array || t == PdfCosObjectType.CosContainer || t == PdfCosObjectType.Dictionary)
                                    {
                                        // These types are pushed without a visited check, so an
                                        // array or dictionary shared by two parents is walked
                                        // twice.
                                        collector.Push(obj);
                                    }
                                    else if (t == PdfCosObjectType.Cos && fontCollection.ContainsKey((PdfCosTrueTypeFont)(obj as PdfCosDictionaryContainer)) == false)
                                    {
                                        // The check here only keeps the stack small; a container
                                        // pushed twice before it is popped is caught by the check
                                        // after the pop.
                                        collector.Push(obj);
                                    }
                                }
                            }
                        }
                        break;

                    case PdfCosObjectType.Dictionary:
                        {
                            // Plain dictionaries are never added to the result; only their
                            // children are looked at.
                            Mivoza.Pdf.Core.Cos.PdfCosDictionary dictionary = obj as Mivoza.Pdf.Core.Cos.PdfCosDictionary;

                            string[] keys = dictionary.Keys;

                            for (int i = 0; i < keys.Length; i++)
                            {
                                obj = dictionary[keys[i]];

                                PdfCosObjectType t = obj.Type;

                                if (t == PdfCosObjectType.Array || t == PdfCosObjectType.CosContainer || t == PdfCosObjectType.Dictionary)
                                {
                                    collector.Push(obj);
                                }
                                else if (t == PdfCosObjectType.Cos && fontCollection.ContainsKey((PdfCosTrueTypeFont)(obj as PdfCosDictionaryContainer)) == false)
                                {
                                    collector.Push(obj);
                                }
                            }
                        }
                        break;

                    case PdfCosObjectType.Array:
                        {
                            // Array elements follow the same push rules as dictionary values.
                            PdfCosArray array = obj as PdfCosArray;

                            for (int i = 0; i < array.Length; i++)
                            {
                                obj = array[i];

                                PdfCosObjectType t = obj.Type;

                                if (t == PdfCosObjectType.Array || t == PdfCosObjectType.CosContainer || t == PdfCosObjectType.Dictionary)
                                {
                                    collector.Push(obj);
                                }
                                else if (t == PdfCosObjectType.Cos && fontCollection.ContainsKey((PdfCosTrueTypeFont)(obj as PdfCosDictionaryContainer)) == false)
                                {
                                    collector.Push(obj);
                                }
                            }
                        }
                        break;
                }
            }

            // Holds font programs mixed with every Cos container entered, the starting object
            // included when its type is Cos.
            return fontCollection;
        }

        /// <summary>
        /// Same walk as DictionaryCollectFontRecursive, except that page and page-tree nodes are
        /// not entered.
        /// </summary>
        internal Dictionary<PdfCosTrueTypeFont, bool> CollectFontRecursive(Mivoza.Pdf.Core.Cos.PdfCosDictionary parent)
        {
            // This instance's own entries play no part; the walk starts from parent.
            Stack<PdfCosObject> collector = new Stack<PdfCosObject>();

            // Pushing before Type is cleared is harmless, because the type test runs only when an
            // object is popped.
            collector.Push(parent);

            // Type is cleared so the starting dictionary is not skipped as a page; it is set back
            // at the end.
            parent[PdfNames.Type] = null;

            // Same dual role as in the first walk: keys are both the collected fonts and the
            // visited containers.
            Dictionary<PdfCosTrueTypeFont, bool> fontCollection = new Dictionary<PdfCosTrueTypeFont, bool>();

            while (collector.Count > 0)
            {
                PdfCosObject obj = collector.Pop();

                // Identical to the first walk except for the page test in the Cos case.
                switch (obj.Type)
                {
                    case PdfCosObjectType.CosContainer:
                        {
                            PdfCosFontProgram font = obj as PdfCosFontProgram;

                            if (fontCollection.ContainsKey((PdfCosTrueTypeFont)font) == false)
                            {
                                // Fonts are still collected when reached from inside the page,
                                // even though pages themselves are skipped.
                                fontCollection[(PdfCosTrueTypeFont)font] = true;
                            }
                        }
                        break;

                    case PdfCosObjectType.Cos:
                        {
                            PdfCosDictionaryContainer container = obj as PdfCosDictionaryContainer;

                            // Page and pages containers are skipped, so the walk does not go into
                            // the parent or sibling pages.
                            string lType = container.GetKeyValueAsString("/Type", "");

                            // A skipped container is not recorded as visited, so each time it is
                            // reached it is popped, tested and dropped again; for example a Parent
                            // entry pointing at the page-tree node is pushed but never expanded.
                            if (lType != "/Page" && lType != "/Pages")
                            {
                                if (fontCollection.ContainsKey((PdfCosTrueTypeFont)container) == false)
                                {
                                    // Recorded before its keys are read, so a container reached
                                    // again through its own children is not expanded a second
                                    // time.
                                    fontCollection[(PdfCosTrueTypeFont)container] = true;

                                    string[] keys = container.Keys;

                                    for (int i = 0; i < keys.Length; i++)
                                    {
                                        obj = container[keys[i]];

                                        PdfCosObjectType t = obj.Type;

                                        // Children are pushed whatever their type value, so a page
                                        // node below an array is dropped only when it is popped.
                                        if (t == PdfCosObjectType.Array || t == PdfCosObjectType.CosContainer || t == PdfCosObjectType.Dictionary)
                                        {
                                            collector.Push(obj);
                                        }
                                        else if (t == PdfCosObjectType.Cos && fontCollection.ContainsKey((PdfCosTrueTypeFont)(obj as PdfCosDictionaryContainer)) == false)
                                        {
                                            collector.Push(obj);
                                        }
                                    }
                                }
                            }
                        }
                        break;

                    case PdfCosObjectType.Dictionary:
                        {
                            // Plain dictionaries have no page test, so a page stored as a plain
                            // dictionary rather than a Cos container is entered.
                            Mivoza.Pdf.Core.Cos.PdfCosDictionary dictionary = obj as Mivoza.Pdf.Core.Cos.PdfCosDictionary;

                            string[] keys = dictionary.Keys;

                            for (int i = 0; i < keys.Length; i++)
                            {
                                obj = dictionary[keys[i]];

                                PdfCosObjectType t = obj.Type;

                                if (t == PdfCosObjectType.Array || t == PdfCosObjectType.CosContainer || t == PdfCosObjectType.Dictionary)
                                {
                                    // Shared arrays and dictionaries are pushed again each time
                                    // they are met, as in the first walk.
                                    collector.Push(obj);
                                }
                                else if (t == PdfCosObjectType.Cos && fontCollection.ContainsKey((PdfCosTrueTypeFont)(obj as PdfCosDictionaryContainer)) == false)
                                {
                                    collector.Push(obj);
                                }
                            }
                        }
                        break;

                    case PdfCosObjectType.Array:
                        {
                            PdfCosArray array = obj as PdfCosArray;

                            // Array elements are read by index, in order from first to last.
                            for (int i = 0; i < array.Length; i++)
                            {
                                obj = array[i];

                                PdfCosObjectType t = obj.Type;

                                if (t == PdfCosObjectType.Array || t == PdfCosObjectType.CosContainer || t == PdfCosObjectType.Dictionary)
                                {
                                    collector.Push(obj);
                                }
                                else if (t == PdfCosObjectType.Cos && fontCollection.ContainsKey((PdfCosTrueTypeFont)(obj as PdfCosDictionaryContainer)) == false)
                                {
                                    collector.Push(obj);
                                }
                            }
                        }
                        break;
                }
            }

            // Type is always restored as Page, whatever value it had before the walk.
            parent[PdfNames.Type] = PdfNames.Page;

            // Returned after Type has been written back, so the parent dictionary carries Page
            // again whenever this method returns normally.
            return fontCollection;
        }
    }
}
