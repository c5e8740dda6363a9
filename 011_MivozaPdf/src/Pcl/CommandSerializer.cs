namespace Mivoza.Pdf.Pcl
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using Mivoza.Pdf.Graphics.Fonts.TrueType;

    internal class CommandSerializer : TrueTypeFontEmbedder
    {
        private int pathDisposed;

        /// <summary>
        /// Initializes a new instance with the font stream.
        /// </summary>
        internal CommandSerializer(Stream logID)
        {
            childWindow = logID;
        }

        /// <summary>
        /// Gets or sets the index of the font in the font collection.
        /// </summary>
        /// <value>The font collection index of the font to load. Set to zero to load the first font in the collection. Set to 1 for the second font in the collection, etc.</value>
        internal int DeletePackage
        {
            get
            {
                return pathDisposed;
            }

            set
            {
                pathDisposed = value;
            }
        }

        /// <summary>
        /// Parses the font binary data.
        /// </summary>
        protected override void PrintMethod()
        {
            bool result = true;
            if (childWindow != null)
            {
                optionsMap = new BinaryReader(childWindow);

                uint ttc1Tag = 0x74746366;  // ttcf

                uint macintoshTag = 0x74727565; // true
                uint openTypeTag = 0x4F54544F;  // OTTO

                uint fontTag = RegisterDialog(optionsMap);
                if (fontTag == ttc1Tag)
                {
                    // this is a font collection.
                    RegisterDialog(optionsMap); // skip version 
                    uint numFonts = RegisterDialog(optionsMap);
                    if ((this.pathDisposed < 0) || (this.pathDisposed >= numFonts))
                    {
                        throw new ArgumentOutOfRangeException("fontIndex", "Font index cannot be less than zero or greater than number of fonts in the collection.");
                    }

                    uint[] tableDirectoryOffsets = new uint[numFonts];
                    for (int ii = 0; ii < numFonts; ii++)
                    {
                        tableDirectoryOffsets[ii] = RegisterDialog(optionsMap);
                    }

                    optionsMap.BaseStream.Seek(tableDirectoryOffsets[this.pathDisposed], SeekOrigin.Begin);
                    fontTag = RegisterDialog(optionsMap);
                }

                this.logToken = new OffsetTable();

                this.logToken.SfntVersion = (float)fontTag / 0x00010000;
                if (this.logToken.SfntVersion == 1.0f || fontTag == macintoshTag || fontTag == openTypeTag)
                {                   
                    this.logToken.NumTables = SortMethod(optionsMap);
                    this.logToken.SearchRange = SortMethod(optionsMap);
                    this.logToken.EntryRange = SortMethod(optionsMap);
                    this.logToken.RangeShift = SortMethod(optionsMap);

                    this.activeValues = new Dictionary<string, DirectoryEntry>();
                    for (int ii = 0; ii < this.logToken.NumTables; ii++)
                    {
                        DirectoryEntry oneEntry = new DirectoryEntry();

                        oneEntry.Tag = RegisterDialog(optionsMap);
                        oneEntry.CheckSum = RegisterDialog(optionsMap);
                        oneEntry.Offset = RegisterDialog(optionsMap);
                        oneEntry.Length = RegisterDialog(optionsMap);

                        this.PrintConnection[oneEntry.TagName] = oneEntry;
                    }
                }
                else
                {
                    result = false; // fontFormatOrTag is neither TrueType version 1.0, nor true, nor OTTO : invalid font
                }
            }

            if (result == true)
            {
                this.ProcessStub();
                optionsMap = null;
            }
        }

        /// <summary>
        /// Gets a <see cref="DirectoryEntry"/> object form the font directory.
        /// </summary>
        /// <param name="logID">The table name.</param>
        /// <returns>A <see cref="DirectoryEntry"/> instance.</returns>
        protected override DirectoryEntry DisposeLine(string logID)
        {
            DirectoryEntry entry = null;
            if (this.PrintConnection.ContainsKey(logID) == true)
            {
                entry = this.PrintConnection[logID];
            }

            return entry;
        }
    }
}
