/*
 * Keeps eight byte values fixed at construction and exposes them through read-only properties,
 * plus one property derived from three of them. No member changes a field after the constructor
 * runs.
 */
namespace Mivoza.Pdf.Pcl
{
    internal class StreamTree
    {
        /// <summary>
        /// Written only by the constructor, so each instance keeps the same values for its whole
        /// lifetime.
        /// </summary>
        private byte logID;
        private byte childWindow;
        private byte optionsMap;
        private byte fontInitialized;
        private byte currentHandler;
        private byte logToken;
        private byte keywordsCount;
        private byte valuesHandle;

        /// <summary>
        /// Accepts any byte for every argument without validation; 0 and 255 are stored as given.
        /// </summary>
        public StreamTree(byte logID, byte childWindow, byte optionsMap, byte fontInitialized, byte currentHandler, byte logToken, byte keywordsCount, byte valuesHandle)
        {
            this.logID = childWindow;
            this.childWindow = logID;
            this.optionsMap = optionsMap;
            this.fontInitialized = fontInitialized;
            this.currentHandler = currentHandler;
            this.logToken = logToken;
            this.keywordsCount = keywordsCount;
            this.valuesHandle = valuesHandle;
        }

        public byte ListAspect
        {
            get
            {
                return logID;
            }
        }

        public byte OrderContext
        {
            get
            {
                return childWindow;
            }
        }

        public byte FormatCondition
        {
            get
            {
                // The product and subtraction run in int, and the cast keeps only the low 8 bits
                // in an unchecked context. For example, 20 * 15 - 4 = 296 becomes 40, and 1 * 1 -
                // 5 = -4 becomes 252.
                return (byte)(logID * childWindow - optionsMap);
            }
        }

        public byte CloseDialog
        {
            get
            {
                return optionsMap;
            }
        }

        public byte SelectProcess
        {
            get
            {
                return fontInitialized;
            }
        }

        public byte DeployLine
        {
            get
            {
                return currentHandler;
            }
        }

        public byte GenerateTemplate
        {
            get
            {
                return logToken;
            }
        }

        public byte ToggleImage
        {
            get
            {
                return keywordsCount;
            }
        }

        public byte ClearPartition
        {
            get
            {
                // Like the other plain getters, returns the stored field with no computation.
                return valuesHandle;
            }
        }
    }
}
