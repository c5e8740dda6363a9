namespace Mivoza.Pdf.Pcl
{    
    using System;
    using System.Collections.Generic;
    using Mivoza.Pdf.Graphics.FormattedContent;

    /// <summary>
    /// Represents a formatted block made of several text blocks.
    /// </summary>
    internal class TextBlockGroup : PdfFormattedBlock
    {
        /// <summary>
        /// This list is created in the constructor and never replaced, so the text and value
        /// getters can rely on it not being null.
        /// </summary>
        private List<PdfFormattedTextBlock> textBlocks;

        /// <summary>
        /// Constructs a new empty block.
        /// </summary>
        internal TextBlockGroup()
            : base()
        {
            this.textBlocks = new List<PdfFormattedTextBlock>();
        }

        /// <summary>
        /// Gets the list of text blocks.
        /// </summary>                
        internal List<PdfFormattedTextBlock> PrintConnection
        {
            // This hands out the live list, so blocks added or removed through it change the
            // combined text and the summed value straight away.
            get { return this.textBlocks; }
        }

        /// <summary>
        /// Returns the combined text of the text blocks.
        /// </summary>
        internal string CloneXmlFile
        {
            get
            {
                var js = String.Empty;
                // With a single block its text is returned as it is; a null text then stays null
                // instead of becoming an empty string.
                if (this.textBlocks.Count == 1)
                    js = this.textBlocks[0].Text;
                else
                {                    
                    // With no blocks the loop does not run and the result is an empty string.
                    // Repeated += copies the string each time, so cost grows with the number of
                    // blocks.
                    for (int i = 0; i < this.textBlocks.Count; i++)
                    {
                        js += this.textBlocks[i].Text;
                    }
                }
                return js;
            }
        }
        
        /// <summary>
        /// Gets the sum of the text blocks' values.
        /// </summary>
        internal override double Width
        {
            get 
            {
                // With no blocks the sum is 0. For example, blocks worth 2.5 and 4 give 6.5.
                double result = 0;
                for (int i = 0; i < this.textBlocks.Count; i++)
                    result += this.textBlocks[i].Width;
                return result;
            }
        }

        /// <summary>
        /// Returns the combined text of the text blocks.
        /// </summary>
        /// <returns></returns>
        public virtual string ViewDirectory()
        {
            return this.CloneXmlFile;
        }
    }
}
