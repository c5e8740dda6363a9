namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// One encodable barcode character: its symbol, its numeric value for check sums, and its
    /// pattern of alternating bar and space widths in narrow-module units.
    /// </summary>
    class BarcodeCharacter
    {
        protected char symbol;

        protected int data;

        protected byte[] pattern;

        internal BarcodeCharacter()
        {
        }

        internal BarcodeCharacter(char symbol, int data, byte[] pattern)
        {
            this.symbol = symbol;
            this.data = data;
            this.pattern = pattern;
        }

        internal char Symbol
        {
            get { return symbol; }
            set { symbol = value; }
        }

        internal int Data
        {
            get { return data; }
            set { data = value; }
        }

        internal byte[] Pattern
        {
            get { return pattern; }
            set { pattern = value; }
        }

        /// <summary>
        /// With a multiplier of 1 the stored widths are summed as is; otherwise every element wider
        /// than 1 counts as multiply modules and every other element as one. For example, pattern
        /// {1,1,2} with multiply 3 gives 1 + 1 + 3 = 5.
        /// </summary>
        internal virtual double GetWidth(double multiply)
        {
            double width = 0;
            double coef = 1;
            
            if (pattern != null)
            {
                if (multiply == 1)
                {
                    for (int i = 0; i < pattern.Length; i++)
                        width += pattern[i];
                }
                else
                {
                    for (int i = 0; i < pattern.Length; i++)
                    {
                        if (pattern[i] > 1)
                            width += multiply * coef;
                        else
                            width += coef;
                    }
                }
            }

            return width;
        }
    }

    class PostalBarcodeCharacter : BarcodeCharacter
    {
        internal PostalBarcodeCharacter()
        {
        }

        internal PostalBarcodeCharacter(char symbol, int data, byte[] pattern)
            : base(symbol, data, pattern)
        {
        }

        /// <summary>
        /// Width ignores the stored values: n elements alternate with n - 1 one-module gaps, so a
        /// 4-element pattern is 7 modules wide.
        /// </summary>
        internal override double GetWidth(double multiply)
        {
            double width = 0;

            if (pattern != null)
            {
                width = 2 * pattern.Length - 1;
            }

            return width;
        }
    }
}
