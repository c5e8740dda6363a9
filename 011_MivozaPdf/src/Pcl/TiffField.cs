namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// Plain holder of four values; it writes nothing into any dictionary, so its settings reach a
    /// document only through code that copies them out.
    /// </summary>
    internal class TiffField
    {
        private TiffFieldTag tag;

        private TiffFieldType type;

        private uint valueOrOffset;

        private int count;

        internal TiffField()
        {
        }

        internal TiffFieldTag Tag
        {
            get { return tag; }
            set { tag = value; }
        }

        internal TiffFieldType Type
        {
            get { return type; }
            set { type = value; }
        }

        internal uint Value
        {
            get { return valueOrOffset; }
            set { valueOrOffset = value; }
        }

        internal int Count
        {
            get { return count; }
            set { count = value; }
        }
    }
}
