namespace Mivoza.Pdf.Graphics.Fonts.TrueType
{
    using System.ComponentModel;
    using System.Globalization;

    /// <summary>
    /// Represents an entry n the directory table.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public class DirectoryEntry
    {
        /// <summary>
        /// Table name.
        /// </summary>
        public uint Tag;

        /// <summary>
        /// Table check sum.
        /// </summary>
        public uint CheckSum;

        /// <summary>
        /// Offset from beginning of file.
        /// </summary>
        public uint Offset;

        /// <summary>
        /// Length of the table in bytes.
        /// </summary>
        public uint Length;

        /// <summary>
        /// Table data.
        /// </summary>
        public byte[] TableData;

        /// <summary>
        /// Return the tag name.
        /// </summary>
        public string TagName
        {
            get
            {
                return string.Format("{0}{1}{2}{3}", (char)((this.Tag >> 24) & 0xff), (char)((this.Tag >> 16) & 0xff), (char)((this.Tag >> 8) & 0xff), (char)((this.Tag >> 0) & 0xff));
            }
        }

        /// <summary>
        /// Returns a string that represents the DirectoryEntry.
        /// </summary>
        /// <returns>A strng that represents the DirectoryEntry.</returns>
        public override string ToString()
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}; Tag: {1}; Offset: {2}; Length: {3}", this.TagName, this.Tag, this.Offset, this.Length);
        }
    }
}
