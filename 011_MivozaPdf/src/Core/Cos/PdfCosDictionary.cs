/*
 * Holds the entries of a PDF dictionary keyed by PdfCosName and writes them in PDF syntax. String
 * keys go through PdfNames.GetMatchingName to the same name-keyed storage. The typed getters fall
 * back to a caller default. Every change made through the indexers marks the dictionary dirty.
 * IsDirty also looks into nested plain dictionaries and arrays, while SetDirty pushes a flag down
 * to them. Saving writes the entries in turn: indirect objects as references, other values inline
 * through their own Save.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;

using Mivoza.Pdf;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Core.Cos
{
    public class PdfCosDictionary : PdfCosObject
    {
        /// <summary>
        /// This object's own change flag; IsDirty combines it with the state of nested values.
        /// </summary>
        private bool dirty;

        /// <summary>
        /// AsContainer and AsStream hand this same map instance to the objects they create, so
        /// their entries stay shared with this dictionary.
        /// </summary>
        protected Dictionary<PdfCosName, PdfCosObject> items;

        /// <summary>
        /// Starts dirty, and containers built on this constructor inherit that, so an incremental
        /// save does not skip them.
        /// </summary>
        public PdfCosDictionary()
        {
            this.items = new Dictionary<PdfCosName, PdfCosObject>();
            this.dirty = true;
            this.type = PdfCosObjectType.Dictionary;
        }

        /// <summary>
        /// Uses the given map as is, without copying it, and starts clean; null gives an empty map.
        /// </summary>
        internal PdfCosDictionary(Dictionary<PdfCosName, PdfCosObject> logID)
        {
            this.items = logID != null ? logID : new Dictionary<PdfCosName, PdfCosObject>();
            this.dirty = false;
            this.type = PdfCosObjectType.Dictionary;
        }

        public PdfCosObject this[string key]
        {
            get
            {
                PdfCosName matchingName = PdfNames.GetMatchingName(key);
                return this[matchingName];
            }
            // Validation runs only when the key is not yet present. An existing key is replaced
            // without a check, while a new key written without a leading slash throws.
            set
            {
                if (this[key] == null)
                {
                    this.ValidateKey(key);
                }

                PdfCosName matchingName = PdfNames.GetMatchingName(key);
                this[matchingName] = value;
            }
        }

        /// <summary>
        /// Null or "" throw ArgumentNullException; "/" alone or "Type" throw ArgumentException;
        /// "/Type" passes.
        /// </summary>
        private void ValidateKey(string logID)
        {
            if (logID == null || logID.Length == 0)
            {
                throw new ArgumentNullException("Dictionary key cannot be null or empty.");
            }

            if (!logID.StartsWith("/") || logID.Length == 1)
            {
                throw new ArgumentException("Dictionary key must start with /.");
            }
        }

        /// <summary>
        /// Like every GetKeyValueAs method, returns the caller's default both when the key is
        /// missing and when the stored value has another type. Here only a PdfCosString yields
        /// bytes, through BinaryValue.
        /// </summary>
        internal byte[] GetKeyValueAsBytes(string logID, byte[] childWindow)
        {
            PdfCosString keyValueAsPdfObject = this[logID] as PdfCosString;
            if (keyValueAsPdfObject != null)
            {
                return keyValueAsPdfObject.BinaryValue;
            }

            return childWindow;
        }

        internal PdfCosArray GetKeyValueAsArray(string logID, PdfCosArray childWindow)
        {
            PdfCosArray keyValueAsPdfObject = this[logID] as PdfCosArray;
            if (keyValueAsPdfObject != null)
            {
                return keyValueAsPdfObject;
            }

            return childWindow;
        }

        /// <summary>
        /// PdfCosStream derives from PdfCosDictionaryContainer, so a stream stored under the key is
        /// returned here too.
        /// </summary>
        internal PdfCosDictionaryContainer GetKeyValueAsContainer(string logID, PdfCosDictionaryContainer childWindow)
        {
            PdfCosDictionaryContainer keyValueAsPdfObject = this[logID] as PdfCosDictionaryContainer;
            if (keyValueAsPdfObject != null)
            {
                return keyValueAsPdfObject;
            }

            return childWindow;
        }

        internal double GetKeyValueAsNumber(string logID, double childWindow)
        {
            PdfCosNumber keyValueAsPdfObject = this[logID] as PdfCosNumber;
            if (keyValueAsPdfObject != null)
            {
                return keyValueAsPdfObject.Value;
            }

            return childWindow;
        }

        /// <summary>
        /// Gets value from dictionary by key as number.
        /// </summary>
        /// <param name="key">Dictionary key.</param>
        /// <param name="defaultValue">Default number value.</param>
        /// <returns>Number value from dictionary by key if key exists in dictionary, otherwise - default number value.</returns>
        public double GetKeyValueAsNumber(PdfCosName key, double defaultValue)
        {
            PdfCosNumber cosNumber = this[key] as PdfCosNumber;
            if (cosNumber != null)
            {
                return cosNumber.Value;
            }

            return defaultValue;
        }

        /// <summary>
        /// The cast truncates toward zero: a stored 3.7 gives 3 and -2.5 gives -2.
        /// </summary>
        internal int GetKeyValueAsInteger(string logID, int childWindow)
        {
            PdfCosNumber keyValueAsPdfObject = this[logID] as PdfCosNumber;
            if (keyValueAsPdfObject != null)
            {
                return (int)keyValueAsPdfObject.Value;
            }

            return childWindow;
        }

        internal int GetKeyValueAsInteger(PdfCosName logID, int childWindow)
        {
            PdfCosNumber keyValueAsPdfObject = this[logID] as PdfCosNumber;
            if (keyValueAsPdfObject != null)
            {
                return (int)keyValueAsPdfObject.Value;
            }

            return childWindow;
        }

        /// <summary>
        /// Any stored value is converted with ToString, so a number, name or array yields its text;
        /// the default is used only when the key is missing.
        /// </summary>
        internal string GetKeyValueAsString(string logID, string childWindow)
        {
            PdfCosObject keyValueAsPdfObject = this[logID];
            if (keyValueAsPdfObject != null)
            {
                return keyValueAsPdfObject.ToString();
            }

            return childWindow;
        }

        /// <summary>
        /// Gets value from dictionary by key as string.
        /// </summary>
        /// <param name="key">Dictionary key.</param>
        /// <param name="defaultValue">Default string value.</param>
        /// <returns>String value from dictionary by key if key exists in dictionary, otherwise - default string value.</returns>
        public string GetKeyValueAsString(PdfCosName key, string defaultValue)
        {
            PdfCosObject cosObject = this[key];
            if (cosObject != null)
            {
                return cosObject.ToString();
            }

            return defaultValue;
        }

        internal bool GetKeyValueAsBool(string logID, bool childWindow)
        {
            PdfCosBoolean keyValueAsPdfObject = this[logID] as PdfCosBoolean;
            if (keyValueAsPdfObject != null)
            {
                return keyValueAsPdfObject.Value;
            }

            return childWindow;
        }

        /// <summary>
        /// Gets value from dictionary by key as bool.
        /// </summary>
        /// <param name="key">Dictionary key.</param>
        /// <param name="defaultValue">Default bool value.</param>
        /// <returns>Bool value from dictionary by key if key exists in dictionary, otherwise - default bool value.</returns>
        public bool GetKeyValueAsBool(PdfCosName key, bool defaultValue)
        {
            PdfCosBoolean cosBoolean = this[key] as PdfCosBoolean;
            if (cosBoolean != null)
            {
                return cosBoolean.Value;
            }

            return defaultValue;
        }

        /// <summary>
        /// Unlike the string indexer's setter, this always validates, even for a present key. It
        /// also marks the dictionary dirty even when the key was absent.
        /// </summary>
        internal void RemoveKey(string logID)
        {
            this.ValidateKey(logID);

            PdfCosName name = PdfNames.GetMatchingName(logID);
            this[name] = null;
            this.dirty = true;
        }

        /// <summary>
        /// The new object shares this map and starts not dirty, whatever this dictionary's state;
        /// AsStream gives the same result as a stream.
        /// </summary>
        internal PdfCosDictionaryContainer AsContainer()
        {
            return new PdfCosDictionaryContainer(this.items);
        }

        internal PdfCosStream AsStream()
        {
            return new PdfCosStream(this.items);
        }

        /// <summary>
        /// Nested values count only if they are plain dictionaries (type Dictionary) or arrays, and
        /// the check recurses through those dictionaries. Containers and streams have type Cos and
        /// are skipped; SaveEntries writes them only as references. The setter changes only this
        /// object's flag.
        /// </summary>
        internal bool IsDirty
        {
            get
            {
                if (this.dirty)
                {
                    return this.dirty;
                }

                PdfCosDictionary dictionary;
                PdfCosArray array;
                foreach (KeyValuePair<PdfCosName, PdfCosObject> kvp in this.items)
                {
                    dictionary = kvp.Value as PdfCosDictionary;
                    if (dictionary != null && dictionary.Type == PdfCosObjectType.Dictionary)
                    {
                        if (!dictionary.IsDirty)
                        {
                            continue;
                        }

                        return dictionary.IsDirty;
                    }

                    array = kvp.Value as PdfCosArray;
                    if (array != null && array.IsDirty)
                    {
                        return array.IsDirty;
                    }
                }

                return false;
            }

            set
            {
                this.dirty = value;
            }
        }

        /// <summary>
        /// Live map: edits made through it do not touch the dirty flag.
        /// </summary>
        internal Dictionary<PdfCosName, PdfCosObject> Items
        {
            get
            {
                return this.items;
            }
        }

        /// <summary>
        /// Retrieves count of dictionary keys.
        /// </summary>
        public int Count
        {
            get
            {
                return this.items.Count;
            }
        }

        /// <summary>
        /// Retrieves collection of dictionary keys.
        /// </summary>
        public string[] Keys
        {
            get
            {
                string[] result = new string[this.Count];
                int i = 0;
                foreach (KeyValuePair<PdfCosName, PdfCosObject> kvp in this.items)
                {
                    result[i] = kvp.Key.Value;
                    i++;
                }

                return result;
            }
        }

        /// <summary>
        /// A missing key reads as null. Writing null removes the key and marks the dictionary dirty
        /// only if the key was present, so an entry can never hold null.
        /// </summary>
        public PdfCosObject this[PdfCosName key]
        {
            get
            {
                if (this.items.ContainsKey(key))
                {
                    return this.items[key];
                }
                return null;
            }
            set
            {
                if (value != null)
                {
                    this.items[key] = value;
                    this.dirty = true;
                }
                else if (this.items.ContainsKey(key))
                {
                    this.items.Remove(key);
                    this.dirty = true;
                }
            }
        }

        /// <summary>
        /// Text for display, one entry per line between &lt;&lt; and &gt;&gt;. Containers and
        /// streams appear as references, not inline.
        /// </summary>
        public override string ToString()
        {
            StringBuilder sb = new StringBuilder();
            sb.Append("<<\n");

            PdfCosDictionaryContainer hostBean;
            foreach (KeyValuePair<PdfCosName, PdfCosObject> kvp in this.items)
            {
                hostBean = kvp.Value as PdfCosDictionaryContainer;
                if (hostBean != null)
                {
                    // Indirect values are shown as references. The assigned number is used first;
                    // if it is 0, the number kept in ParsedObjectNumber is used instead.
                    sb.AppendFormat(CultureInfo.InvariantCulture, "{0} {1} 0 R\n", kvp.Key, hostBean.ObjectNumber != 0 ? hostBean.ObjectNumber : hostBean.ParsedObjectNumber);
                }
                else
                {
                    sb.AppendFormat(CultureInfo.InvariantCulture, "{0} {1}\n", kvp.Key, kvp.Value.ToString());
                }
            }

            sb.Append(">>");
            return sb.ToString();
        }

        /// <summary>
        /// Unlike the IsDirty setter, sets the flag on every nested dictionary and array,
        /// containers and streams included, and from there further down.
        /// </summary>
        internal void SetDirty(bool logID)
        {
            this.dirty = logID;

            PdfCosDictionary dictionary;
            PdfCosArray array;
            foreach (KeyValuePair<PdfCosName, PdfCosObject> kvp in this.items)
            {
                dictionary = kvp.Value as PdfCosDictionary;
                if (dictionary != null)
                {
                    dictionary.SetDirty(logID);
                    continue;
                }

                array = kvp.Value as PdfCosArray;
                if (array != null)
                {
                    array.SetDirty(logID);
                }
            }
        }

        /// <summary>
        /// The second argument carries the number of the enclosing indirect object and is passed
        /// unchanged to nested values.
        /// </summary>
        internal override void Save(Pdf.Pcl.SaveContext logID, long childWindow)
        {
            this.SaveDictionary(logID, childWindow);
        }

        /// <summary>
        /// Writes only the &lt;&lt; entries &gt;&gt; body; PdfCosDictionaryContainer.Save and
        /// PdfCosStream.Save write the object header and endobj around it.
        /// </summary>
        internal void SaveDictionary(Pdf.Pcl.SaveContext logID, long childWindow)
        {
            PdfSyntaxWriter.WriteText(logID.DocumentStream, "<<");
            this.SaveEntries(logID, childWindow);
            PdfSyntaxWriter.WriteText(logID.DocumentStream, ">>");
        }

        internal void SaveEntries(Pdf.Pcl.SaveContext logID, long childWindow)
        {
            Pdf.Pcl.IIndirectObject indObject;
            foreach (KeyValuePair<PdfCosName, PdfCosObject> keyValuePair in this.items)
            {
                PdfSyntaxWriter.WriteText(logID.DocumentStream, PdfSyntax.EscapeName(keyValuePair.Key.Value, true));
                logID.DocumentStream.WriteByte((byte)' ');

                // Containers and streams implement IIndirectObject. Such a value is written as its
                // Number followed by 0 R, so it should already have a number from SetObjectNumber
                // when this runs.
                indObject = keyValuePair.Value as Pdf.Pcl.IIndirectObject;
                if (indObject != null)
                {
                    PdfSyntaxWriter.WriteIntegers(logID.DocumentStream, indObject.Number);
                    PdfSyntaxWriter.WriteText(logID.DocumentStream, "0 R");
                    continue;
                }

                // Any other value writes itself inline, recursing through nested dictionaries and
                // arrays.
                keyValuePair.Value.Save(logID, childWindow);
            }
        }
    }
}
