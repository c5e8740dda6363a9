using System;
using System.Collections.Generic;
using System.Globalization;
using Mivoza.Pdf.Pcl;
using Mivoza.Pdf.DigitalSignatures;

namespace Mivoza.Pdf.Core.Cos
{
    /// <summary>
    /// Represents PDF array object.
    /// </summary>
    public class PdfCosArray : PdfCosObject
    {

        /// <summary>
        /// Set by every mutating call and by the constructors, so a new array always starts out as
        /// modified until SetDirty(false) or the setter clears it.
        /// </summary>
        private bool dirty;
        private List<PdfCosObject> items;

        /// <summary>
        /// Creates new instance of PdfCosArray.
        /// </summary>
        public PdfCosArray() : this(new List<PdfCosObject>())
        {
        }

        /// <summary>
        /// Creates new instance of PdfCosArray.
        /// </summary>
        /// <param name="items">List of elements.</param>
        internal PdfCosArray(List<PdfCosObject> items)
        {
            // The list is kept by reference, not copied, so later changes made by the caller to it
            // show up in this array.
            if (items == null)
                throw new ArgumentNullException("Items cannot be null");

            this.items = items;
            // A freshly built array counts as modified so it is written out on the next save.
            this.dirty = true;

            this.type = PdfCosObjectType.Array;
        }

        /// <summary>
        /// Creates new instance of PdfCosArray.
        /// </summary>
        /// <param name="numbers">Array of numbers.</param>
        internal PdfCosArray(double[] numbers)
            : this()
        {
            if (numbers == null)
                throw new ArgumentNullException("Items cannot be null");

            // Each element becomes its own PdfCosNumber, so an empty input array gives an empty
            // PDF array.
            for (int i = 0; i < numbers.Length; i++)
                this.items.Add(new PdfCosNumber(numbers[i]));
        }

        /// <summary>
        /// Creates new instance of PdfCosArray.
        /// </summary>
        /// <param name="numbers">Array of numbers.</param>
        internal PdfCosArray(int[] numbers)
            : this()
        {
            if (numbers == null)
                throw new ArgumentNullException("Items cannot be null");

            for (int i = 0; i < numbers.Length; i++)
                this.items.Add(new PdfCosNumber(numbers[i]));
        }

        internal bool IsDirty
        {
            get
            {
                // The array's own flag wins; only when it is clear are nested arrays and
                // dictionaries checked.
                if (this.dirty == true)
                    return this.dirty;

                // Only direct children that are dictionaries or arrays are checked, and each of
                // these recurses, so a change anywhere in the nested tree marks this array as
                // updated.
                for (int i = 0; i < this.items.Count; i++)
                {
                    PdfCosDictionary dictionary = this.items[i] as PdfCosDictionary;
                    if (dictionary != null && dictionary.Type == PdfCosObjectType.Dictionary)
                    {
                        if (dictionary.IsDirty == true)
                            return dictionary.IsDirty;
                    }
                    else
                    {
                        PdfCosArray array = this.items[i] as PdfCosArray;
                        if (array != null && array.IsDirty == true)
                            return array.IsDirty;
                    }
                }

                return false;
            }
            // The setter changes only this array's flag; use SetDirty to reset the nested objects as
            // well.
            set
            {
                this.dirty = value;
            }
        }

        /// <summary>
        /// Sets the modified state of the array and of its nested arrays and dictionaries.
        /// </summary>
        /// <param name="dirty">Modified state to set.</param>
        internal void SetDirty(bool dirty)
        {
            this.dirty = dirty;

            // Pushes the same state down through nested arrays and dictionaries, so SetDirty(false)
            // clears the whole tree.
            for (int i = 0; i < this.items.Count; i++)
            {
                PdfCosDictionary dictionary = this.items[i] as PdfCosDictionary;
                if (dictionary != null)
                {
                    dictionary.SetDirty(dirty);
                }
                else
                {
                    PdfCosArray array = this.items[i] as PdfCosArray;
                    if (array != null)
                        array.SetDirty(dirty);
                }
            }
        }

        /// <summary>
        /// Returns array length.
        /// </summary>
        public int Length
        {
            get { return this.items.Count; }
        }

        /// <summary>
        /// Gets ot sets element at particular index position.
        /// </summary>
        public PdfCosObject this[int index]
        {
            get
            {
                if (index < 0 || index >= this.items.Count)
                    throw new ArgumentOutOfRangeException("index");

                return this.items[index];
            }
            set
            {
                if (index < 0 || index >= this.items.Count)
                    throw new ArgumentOutOfRangeException("index");

                // A null value is accepted here, unlike Add and Insert.
                this.items[index] = value;
                this.dirty = true;
            }
        }

        /// <summary>
        /// Adds element.
        /// </summary>
        /// <param name="item">Value of the element I.e. PDF COS object.</param>
        public void Add(PdfCosObject item)
        {
            if (item == null)
                throw new ArgumentNullException("item", "item cannot be null.");

            this.items.Add(item);
            this.dirty = true;
        }

        /// <summary>
        /// Inserts element at particular index position.
        /// </summary>
        /// <param name="index">Element index.</param>
        /// <param name="item">Value of the element I.e. PDF COS object.</param>
        public void Insert(int index, PdfCosObject item)
        {
            if (item == null)
                throw new ArgumentNullException("item", "item cannot be null.");

            // List.Insert allows an index equal to Length, which appends, and it throws for any
            // index outside 0..Length.
            this.items.Insert(index, item);
            this.dirty = true;
        }

        /// <summary>
        /// Clears array.
        /// </summary>
        public void Clear()
        {
            this.items.Clear();
            this.dirty = true;
        }

        /// <summary>
        /// Removes element at particular index position.
        /// </summary>
        /// <param name="index">Element index.</param>
        public void RemoveAt(int index)
        {
            if (index < 0 || index >= this.items.Count)
                throw new ArgumentOutOfRangeException("index");

            this.items.RemoveAt(index);
            this.dirty = true;
        }

        /// <summary>
        /// Removes element with particular value.
        /// </summary>
        /// <param name="obj">Value of the element to remove.</param>
        public void Remove(PdfCosObject obj)
        {
            // The array is marked modified even when obj is not present and nothing is removed.
            this.items.Remove(obj);
            this.dirty = true;
        }

        /// <summary>
        /// Returns index of specified element.
        /// </summary>
        /// <param name="obj">Value of the element.</param>
        public int IndexOf(PdfCosObject obj)
        {
            return this.items.IndexOf(obj);
        }

        /// <summary>
        /// Shared range-checked read that the typed getters below build on.
        /// </summary>
        internal PdfCosObject GetElement(int index)
        {
            if (index < 0 || index >= this.items.Count)
                throw new ArgumentOutOfRangeException("index");

            return this.items[index];
        }

        /// <summary>
        /// Returns element at specified position as number.
        /// </summary>
        /// <param name="index">Element index.</param>
        /// <returns>Number or 0.</returns>
        public double GetElementAsNumber(int index)
        {
            // A missing number never throws for a valid index: any non-number element reads as 0.
            PdfCosNumber number = this.GetElement(index) as PdfCosNumber;
            if (number == null)
                return 0;

            return number.Value;
        }

        internal int GetElementAsInteger(int index)
        {
            PdfCosNumber number = this.GetElement(index) as PdfCosNumber;
            if (number == null)
                return 0;

            // The cast truncates toward zero, so 2.9 gives 2 and -2.9 gives -2.
            return (int)number.Value;
        }

        /// <summary>
        /// Returns element at specified position.
        /// </summary>
        /// <param name="index">Element index.</param>
        /// <returns>String or null.</returns>
        public string GetElementAsString(int index)
        {
            // Element text comes from ToString, so a name reads as "/Name" and a binary string as
            // "<hex>".
            PdfCosObject element = this.GetElement(index);
            if (element != null)
                return element.ToString();

            return null;
        }

        /// <summary>
        /// Returns element at specified position as boolean value.
        /// </summary>
        /// <param name="index">Element index.</param>
        /// <returns>Boolean.</returns>
        public bool GetElementAsBool(int index)
        {
            PdfCosBoolean boolean = this.GetElement(index) as PdfCosBoolean;
            if (boolean == null)
                return false;

            return boolean.Value;
        }

        /// <summary>
        /// Every element must be a PdfCosNumber; any other element gives a null number here, and
        /// reading its value throws.
        /// </summary>
        internal int[] ToIntArray()
        {
            int[] retArr = new int[this.items.Count];

            for (int i = 0; i < retArr.Length; i++)
            {
                PdfCosNumber number = this.items[i] as PdfCosNumber;
                // Fractions are truncated by the int cast, for example 3.7 becomes 3.
                retArr[i] = (int)number.Value;
            }

            return retArr;
        }

        internal double[] ReadArrayData()
        {
            double[] retArr = new double[this.items.Count];

            for (int i = 0; i < retArr.Length; i++)
            {
                // Unlike AcquireLayout, non-number elements are tolerated and stay 0 in the
                // result.
                PdfCosNumber number = this.items[i] as PdfCosNumber;

                if (number != null)
                    retArr[i] = number.Value;
            }

            return retArr;
        }

        internal override void Save(SaveContext output, long objectIndex)
        {
            PdfSyntaxWriter.WriteText(output.DocumentStream, "[");

            for (int i = 0; i < this.items.Count; i++)
            {
                // Container objects are written as indirect references ("N 0 R"), never inline, so
                // each one must already have its object number.
                PdfCosDictionaryContainer dictionaryContainer = this.items[i] as PdfCosDictionaryContainer;

                if (dictionaryContainer != null)
                {
                    PdfSyntaxWriter.WriteIntegers(output.DocumentStream, dictionaryContainer.ObjectNumber);
                    PdfSyntaxWriter.WriteText(output.DocumentStream, "0 R ");
                }
                else
                {
                    // Each inline element is followed by a space, so "[1 2]" is written as "[1 2
                    // ]".
                    this.items[i].Save(output, objectIndex);
                    PdfSyntaxWriter.WriteText(output.DocumentStream, " ");
                }
            }

            PdfSyntaxWriter.WriteText(output.DocumentStream, "]");
        }

        /// <summary>
        /// Children are released before the list is emptied, so the array is empty afterwards and
        /// cannot be reused as it was.
        /// </summary>
        internal override void Release()
        {
            for (int i = 0; i < this.items.Count; i++)
            {
                this.items[i].Release();
            }

            this.items.Clear();
        }

        /// <summary>
        /// Creates a deep copy of the array.
        /// </summary>
        internal override PdfCosObject Clone()
        {
            // deep cloning.

            PdfCosArray array = new PdfCosArray();

            // Each child is copied through its own Clone, so the depth of the copy depends on each
            // element type.
            for (int i = 0; i < this.items.Count; i++)
            {
                array.Add(this.items[i].Clone());
            }

            return array;
        }

        protected internal override bool IsLogicalMatch(PdfCosObject objectToMatch)
        {
            PdfCosArray array = objectToMatch as PdfCosArray;

            if (array == null)
                return false;

            // Arrays of different length never match, whatever their contents are.
            if (array.Length != this.Length)
                return false;

            for (int i = 0; i < this.Length; i++)
            {
                PdfCosObject x1 = array.GetElement(i);
                PdfCosObject x2 = this.GetElement(i);

                // Elements are compared in order, so the same items in a different order do not
                // match.
                if (x2.IsLogicalMatch(x1) == false)
                    return false;
            }

            return true;
        }

        /// <summary>
        /// Returns string representation of the object.
        /// </summary>
        /// <returns>String representing value of the object.</returns>
        public override string ToString()
        {
            System.Text.StringBuilder builder = new System.Text.StringBuilder();

            builder.Append('[');

            for (int i = 0; i < this.items.Count; i++)
            {
                PdfCosDictionaryContainer dictionaryContainer = this.items[i] as PdfCosDictionaryContainer;

                if (dictionaryContainer != null)
                {
                    // DomainValue is used when it is set; a value of 0 falls back to RefValue.
                    builder.AppendFormat(CultureInfo.InvariantCulture, "{0} 0 R ", (dictionaryContainer.ObjectNumber != 0) ? dictionaryContainer.ObjectNumber : dictionaryContainer.ParsedObjectNumber);
                }
                else
                {
                    // separated by white space.
                    builder.AppendFormat(CultureInfo.InvariantCulture, "{0} ", this.items[i].ToString());
                }
            }

            builder.Append(']');

            return builder.ToString();
        }
    }
}
