/*
 * Stores document-level JavaScript as script actions, and keeps a list of them in step with one
 * flat array of name/action pairs taken from the document's JavaScript name tree. Each block owns
 * an action dictionary whose /JS entry holds the script as a stream, and it holds its name as a
 * COS string that the pair array can share. The collection flattens the tree once in its
 * constructor, then copies each list edit into the array, with item i at slots 2i and 2i+1.
 * DisconnectEditor sorts the list by name; UpdateCosDictionary sorts the array itself by ordinal
 * key and replaces it.
 */
using System;

using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf
{
    public class PdfJavaScriptBlock
    {
        /// <summary>
        /// Action dictionary whose /JS holds the script; the collection places this same object in
        /// its pair array.
        /// </summary>
        private Mivoza.Pdf.Core.Cos.PdfCosDictionary action;
        /// <summary>
        /// When the block is inserted with a non-empty name, the collection puts this same object
        /// in its array, so later Name changes edit that key in place.
        /// </summary>
        private Mivoza.Pdf.Core.Cos.PdfCosString nameString;

        /// <summary>
        /// Builds a fresh JavaScript action with an empty /JS stream and an empty name.
        /// </summary>
        public PdfJavaScriptBlock()
        {
            Mivoza.Pdf.Core.Cos.PdfCosStream pdfCosStream = new Mivoza.Pdf.Core.Cos.PdfCosStream();
            action = new Mivoza.Pdf.Core.Cos.PdfCosDictionaryContainer();
            action[Mivoza.Pdf.Core.PdfNames.S] = Mivoza.Pdf.Core.PdfNames.JavaScript;
            action[Mivoza.Pdf.Core.PdfNames.JS] = pdfCosStream;
            nameString = new Mivoza.Pdf.Core.Cos.PdfCosString();
        }

        public PdfJavaScriptBlock(string javaScript)
            : this()
        {
            SourceCode = javaScript;
        }

        /// <summary>
        /// Runs the default constructor first so that a name string exists, then adopts the given
        /// dictionary in place of the fresh action. A missing /JS gets an empty stream; a stream or
        /// any other object is written back unchanged.
        /// </summary>
        internal PdfJavaScriptBlock(Mivoza.Pdf.Core.Cos.PdfCosDictionary dictionary)
            : this()
        {
            this.action = dictionary;
            Mivoza.Pdf.Core.Cos.PdfCosObject pdfCosObject = dictionary[Mivoza.Pdf.Core.PdfNames.JS];
            if (pdfCosObject == null)
            {
                pdfCosObject = new Mivoza.Pdf.Core.Cos.PdfCosStream();
                this.action[Mivoza.Pdf.Core.PdfNames.JS] = pdfCosObject;
                return;
            }
            // A string script is copied into a fresh stream, and the action's /JS points to
            // that stream.
            Mivoza.Pdf.Core.Cos.PdfCosString pdfCosString = pdfCosObject as Mivoza.Pdf.Core.Cos.PdfCosString;
            if (pdfCosString != null)
            {
                pdfCosObject = new Mivoza.Pdf.Core.Cos.PdfCosStream();
                this.action[Mivoza.Pdf.Core.PdfNames.JS] = pdfCosObject;
                SourceCode = pdfCosString.Value;
                return;
            }
            this.action[Mivoza.Pdf.Core.PdfNames.JS] = pdfCosObject;
        }

        internal Mivoza.Pdf.Core.Cos.PdfCosDictionary DisconnectDockingPane
        {
            get
            {
                return action;
            }
        }

        internal Mivoza.Pdf.Core.Cos.PdfCosString BuildNode
        {
            get
            {
                return nameString;
            }
            set
            {
                nameString = value;
            }
        }

        public string Name
        {
            get
            {
                return nameString.Value;
            }
            set
            {
                // Null and empty names both throw, so once a name is set it cannot be cleared
                // through this property.
                if (string.IsNullOrEmpty(value))
                {
                    throw new ArgumentNullException("Name");
                }
                nameString.Value = value;
            }
        }

        public string SourceCode
        {
            get
            {
                string text = "";
                // /JS must be a stream whose decoded form is a PdfBlockStream; its bytes are
                // decoded as a PDF text string.
                Mivoza.Pdf.Core.Cos.PdfCosStream pdfCosStream = action[Mivoza.Pdf.Core.PdfNames.JS] as Mivoza.Pdf.Core.Cos.PdfCosStream;
                byte[] array = (pdfCosStream.DecodedStream as Mivoza.Pdf.Core.PdfBlockStream).ToArray();
                text = Mivoza.Pdf.Pcl.PdfStringHelper.DecodeTextString(array, 0, array.Length);
                return text;
            }
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException("Script", "script cannot be null.");
                }
                // A null script throws before the stream is touched; text is encoded with
                // PdfDocEncoding before it is stored.
                byte[] buffer = Mivoza.Pdf.Pcl.PdfDocEncoding.Instance.GetBytes(value);
                Mivoza.Pdf.Core.PdfBlockStream pdfBlockStream = new Mivoza.Pdf.Core.PdfBlockStream();
                pdfBlockStream.Write(buffer, 0, buffer.Length);
                Mivoza.Pdf.Core.Cos.PdfCosStream pdfCosStream = action[Mivoza.Pdf.Core.PdfNames.JS] as Mivoza.Pdf.Core.Cos.PdfCosStream;
                // Above 32 bytes the data is Flate-compressed and /Filter is set to FlateDecode;
                // at 32 bytes or fewer it is stored raw and /Filter is cleared. A 40-byte script
                // is compressed; a 32-byte one is not.
                if (pdfBlockStream.Length > 32L)
                {
                    pdfBlockStream = Mivoza.Pdf.Pcl.StreamFilters.FlateEncode(pdfBlockStream);
                    pdfCosStream[Mivoza.Pdf.Core.PdfNames.Filter] = (Mivoza.Pdf.Core.Cos.PdfCosObject)Mivoza.Pdf.Core.PdfNames.FlateDecode;
                }
                else
                {
                    pdfCosStream[Mivoza.Pdf.Core.PdfNames.Filter] = null;
                }
                pdfCosStream.InternalStream = pdfBlockStream;
            }
        }
    }

    public class PdfJavaScriptBlockCollection : System.Collections.ObjectModel.Collection<Mivoza.Pdf.PdfJavaScriptBlock>
    {
        /// <summary>
        /// Flat pair array with the name string at slot 2i and the action dictionary at 2i+1 for
        /// list item i; it is never null, but UpdateCosDictionary swaps in a new array object.
        /// </summary>
        private Mivoza.Pdf.Core.Cos.PdfCosArray namesArray;

        /// <summary>
        /// No /Names or /JavaScript entry leaves an empty array and an empty list. Each pair is
        /// added with the base InsertItem, which bypasses the override, so nothing is written into
        /// the array a second time.
        /// </summary>
        internal PdfJavaScriptBlockCollection(Mivoza.Pdf.Core.Cos.PdfCosDictionary catalog)
        {
            Mivoza.Pdf.Core.Cos.PdfCosDictionary pdfCosDictionary = catalog[Mivoza.Pdf.Core.PdfNames.Names] as Mivoza.Pdf.Core.Cos.PdfCosDictionary;
            if (pdfCosDictionary != null)
            {
                Mivoza.Pdf.Core.Cos.PdfCosDictionary pdfCosDictionary2 = pdfCosDictionary[Mivoza.Pdf.Core.PdfNames.JavaScript] as Mivoza.Pdf.Core.Cos.PdfCosDictionary;
                if (pdfCosDictionary2 != null)
                {
                    this.namesArray = FlattenNameTree(pdfCosDictionary2);
                }
            }
            if (this.namesArray == null)
            {
                this.namesArray = new Mivoza.Pdf.Core.Cos.PdfCosArray();
            }
            for (int i = 0; i < this.namesArray.Length; i += 2)
            {
                // The wrapper edits the action dictionary read here, so the names array stays
                // in step with it.
                Mivoza.Pdf.Core.Cos.PdfCosDictionary scriptAction = this.namesArray[i + 1] as Mivoza.Pdf.Core.Cos.PdfCosDictionary;
                Mivoza.Pdf.PdfJavaScriptBlock pdfJavaScriptBlock = new Mivoza.Pdf.PdfJavaScriptBlock(scriptAction);
                // The array's own key object becomes the block's name, so renaming the block edits
                // the key that is already in the array.
                pdfJavaScriptBlock.BuildNode = (this.namesArray[i] as Mivoza.Pdf.Core.Cos.PdfCosString);
                base.InsertItem(i / 2, pdfJavaScriptBlock);
            }
        }

        /// <summary>
        /// Callers holding this array must read it again after UpdateCosDictionary, which replaces
        /// it.
        /// </summary>
        internal Mivoza.Pdf.Core.Cos.PdfCosArray DisableActivator
        {
            get
            {
                return namesArray;
            }
        }

        /// <summary>
        /// Sorts the name/script pairs by name, as a name tree's /Names array requires.
        /// </summary>
        internal void UpdateCosDictionary()
        {
            // Only even slots that have a partner are listed, so a trailing unpaired entry is
            // dropped. For keys "b" and "a" at slots 0 and 2, the order becomes [2, 0] and the new
            // array holds the a-pair, then the b-pair. Only the array is reordered; the list of
            // blocks keeps its order.
            System.Collections.Generic.List<int> order = new System.Collections.Generic.List<int>();
            for (int i = 0; i + 1 < this.namesArray.Length; i += 2)
            {
                order.Add(i);
            }

            order.Sort((x, y) => string.CompareOrdinal(this.namesArray.GetElementAsString(x), this.namesArray.GetElementAsString(y)));
            Mivoza.Pdf.Core.Cos.PdfCosArray sorted = new Mivoza.Pdf.Core.Cos.PdfCosArray();
            foreach (int i in order)
            {
                sorted.Add(this.namesArray[i]);
                sorted.Add(this.namesArray[i + 1]);
            }

            this.namesArray = sorted;
        }

        private Mivoza.Pdf.Core.Cos.PdfCosArray FlattenNameTree(Mivoza.Pdf.Core.Cos.PdfCosDictionary root)
        {
            Mivoza.Pdf.Core.Cos.PdfCosArray pdfCosArray = new Mivoza.Pdf.Core.Cos.PdfCosArray();
            CollectNames(pdfCosArray, root);
            return pdfCosArray;
        }

        private void CollectNames(Mivoza.Pdf.Core.Cos.PdfCosArray target, Mivoza.Pdf.Core.Cos.PdfCosDictionary node)
        {
            CollectNames(target, node, new System.Collections.Generic.List<Mivoza.Pdf.Core.Cos.PdfCosDictionary>());
        }

        /// <summary>
        /// An identity test, so distinct nodes with equal content are each read once.
        /// </summary>
        private static bool ContainsNode(System.Collections.Generic.List<Mivoza.Pdf.Core.Cos.PdfCosDictionary> visited, Mivoza.Pdf.Core.Cos.PdfCosDictionary node)
        {
            for (int i = 0; i < visited.Count; i++)
            {
                if (object.ReferenceEquals(visited[i], node))
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Depth first: a node's /Names pairs come before its /Kids, and the children are visited
        /// in array order; the visited list stops a node met twice, as in a /Kids loop, from being
        /// read again.
        /// </summary>
        private void CollectNames(Mivoza.Pdf.Core.Cos.PdfCosArray target, Mivoza.Pdf.Core.Cos.PdfCosDictionary node, System.Collections.Generic.List<Mivoza.Pdf.Core.Cos.PdfCosDictionary> visited)
        {
            if (node == null || ContainsNode(visited, node))
            {
                return;
            }
            visited.Add(node);
            Mivoza.Pdf.Core.Cos.PdfCosArray pdfCosArray = node[Mivoza.Pdf.Core.PdfNames.Names] as Mivoza.Pdf.Core.Cos.PdfCosArray;
            if (pdfCosArray != null)
            {
                // Integer division drops a trailing unpaired entry, so a /Names array of 5 entries
                // gives 2 pairs.
                int num = pdfCosArray.Length / 2;
                for (int i = 0; i < num; i++)
                {
                    Mivoza.Pdf.Core.Cos.PdfCosString pdfCosString = pdfCosArray[2 * i] as Mivoza.Pdf.Core.Cos.PdfCosString;
                    Mivoza.Pdf.Core.Cos.PdfCosDictionary pdfCosDictionary = pdfCosArray[2 * i + 1] as Mivoza.Pdf.Core.Cos.PdfCosDictionary;
                    if (pdfCosString != null && pdfCosDictionary != null)
                    {
                        target.Add(pdfCosString);
                        target.Add(pdfCosDictionary);
                    }
                }
            }
            Mivoza.Pdf.Core.Cos.PdfCosArray pdfCosArray2 = node[Mivoza.Pdf.Core.PdfNames.Kids] as Mivoza.Pdf.Core.Cos.PdfCosArray;
            if (pdfCosArray2 != null)
            {
                for (int j = 0; j < pdfCosArray2.Length; j++)
                {
                    Mivoza.Pdf.Core.Cos.PdfCosDictionary kid = pdfCosArray2[j] as Mivoza.Pdf.Core.Cos.PdfCosDictionary;
                    CollectNames(target, kid, visited);
                }
            }
        }

        /// <summary>
        /// A block the list already finds by IndexOf is not added again. An unnamed block gets a
        /// key made of the current tick count followed by the new count, but that string is a new
        /// object, so the block's own Name stays empty. A named block shares its name object with
        /// the array.
        /// </summary>
        protected override void InsertItem(int index, Mivoza.Pdf.PdfJavaScriptBlock newItem)
        {
            if (base.IndexOf(newItem) == -1)
            {
                base.InsertItem(index, newItem);
                if (string.IsNullOrEmpty(newItem.Name))
                {
                    namesArray.Insert(index * 2, new Mivoza.Pdf.Core.Cos.PdfCosString(System.DateTime.Now.Ticks.ToString() + base.Count.ToString()));
                }
                else
                {
                    namesArray.Insert(index * 2, newItem.BuildNode);
                }
                namesArray.Insert(index * 2 + 1, newItem.DisconnectDockingPane);
            }
        }

        protected override void SetItem(int index, Mivoza.Pdf.PdfJavaScriptBlock newItem)
        {
            base.SetItem(index, newItem);
            // Unlike InsertItem, the generated key here ends with the index, not the count.
            if (string.IsNullOrEmpty(newItem.Name))
            {
                namesArray[index * 2] = new Mivoza.Pdf.Core.Cos.PdfCosString(System.DateTime.Now.Ticks.ToString() + index.ToString());
            }
            else
            {
                namesArray[index * 2] = newItem.BuildNode;
            }
            namesArray[index * 2 + 1] = newItem.DisconnectDockingPane;
        }

        protected override void RemoveItem(int index)
        {
            base.RemoveItem(index);
            // The odd slot is removed first so that slot 2i still holds this item's key when it is
            // removed.
            namesArray.RemoveAt(index * 2 + 1);
            namesArray.RemoveAt(index * 2);
        }

        protected override void ClearItems()
        {
            namesArray.Clear();
            base.ClearItems();
        }

        /// <summary>
        /// Bubble-sorts the list by Name with culture-aware CompareTo, not ordinal comparison,
        /// until a pass makes no swap. Each indexer swap goes through SetItem, which moves the
        /// pairs in the array too. Names "b" and "a" swap once, and one more pass confirms the
        /// order.
        /// </summary>
        internal void DisconnectEditor()
        {
            bool flag = false;
            while (!flag)
            {
                flag = true;
                for (int i = 0; i < base.Count - 1; i++)
                {
                    if (base[i].Name.CompareTo(base[i + 1].Name) > 0)
                    {
                        Mivoza.Pdf.PdfJavaScriptBlock pdfJavaScriptBlock = base[i];
                        base[i] = base[i + 1];
                        base[i + 1] = pdfJavaScriptBlock;
                        flag = false;
                    }
                }
            }
        }

        /// <summary>
        /// The script is set before the block is added, so a null script throws and nothing is
        /// added. base.Add goes through the InsertItem override, which gives the block a generated
        /// key at the end of the array.
        /// </summary>
        public void Add(string javaScript)
        {
            Mivoza.Pdf.PdfJavaScriptBlock javaScriptBlock = new Mivoza.Pdf.PdfJavaScriptBlock();
            javaScriptBlock.SourceCode = javaScript;
            base.Add(javaScriptBlock);
        }

        /// <summary>
        /// Returns the first block whose Name matches exactly, or null.
        /// </summary>
        public Mivoza.Pdf.PdfJavaScriptBlock this[string name]
        {
            get
            {
                Mivoza.Pdf.PdfJavaScriptBlock result = null;
                for (int i = 0; i < base.Count; i++)
                {
                    if (base[i].Name == name)
                    {
                        result = base[i];
                        break;
                    }
                }
                return result;
            }
        }
    }
}
