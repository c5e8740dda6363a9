using Mivoza.Pdf.Graphics;

namespace Mivoza.Pdf.Pcl
{
    internal class ReedSolomonEncoder
    {
        protected ReedSolomonEncoder()
        {
        }

        /// <summary>
        /// Galois-field product via log/antilog tables; zero has no logarithm, so either zero
        /// operand yields zero directly. Exponents wrap modulo fieldSize - 1, the order of the
        /// multiplicative group.
        /// </summary>
        static int Multiply(int a, int b, int[] logTable, int[] expTable, int fieldSize)
        {
            if (a == 0 || b == 0) return 0;

            return expTable[(logTable[a] + logTable[b]) % (fieldSize - 1)];
        }

        /// <summary>
        /// Computes eccLength Reed-Solomon error-correction codewords over the whole of data.
        /// </summary>
        public static byte[] DisableActivator(byte[] data, int eccLength, int fieldSize, int primitive)
        {
            return DisableActivator(data, data.Length, eccLength, fieldSize, primitive);
        }

        public static byte[] DisableActivator(byte[] data, int length, int eccLength, int fieldSize, int primitive)
        {
            int i, j, t;
            int[] logTable = new int[fieldSize];
            int[] expTable = new int[fieldSize];

            // Log of zero is undefined; this sentinel is never read because Multiply returns early
            // on zero.
            logTable[0] = 1 - fieldSize;
            expTable[0] = 1;

            i = 1;
            for (; i < fieldSize; i++)
            {
                // Each entry is the previous power of the generator 2; once it reaches fieldSize
                // it is reduced by XOR with the primitive polynomial, keeping every entry below
                // fieldSize.
                expTable[i] = expTable[i - 1] * 2;

                if (expTable[i] >= fieldSize)
                    expTable[i] = expTable[i] ^ primitive;

                // Assumes primitive is a primitive polynomial for the field, so every non-zero
                // element appears exactly once and logTable is fully filled.
                logTable[expTable[i]] = i;
            }

            int[] formula = new int[eccLength + 1];
            formula[0] = 1;
            i = 1;
            for (; i <= eccLength; i++)
            {
                formula[i] = 0;
            }

            i = 1;
            // Builds the generator polynomial as the product of (x - 2^i) for i = 1..eccLength;
            // subtraction is XOR in this field. Coefficients are stored lowest degree first.
            for (; i <= eccLength; i++)
            {
                formula[i] = formula[i - 1];

                j = i - 1;
                for (; j >= 1; j--)
                {
                    formula[j] = formula[j - 1] ^ (Multiply(formula[j], expTable[i], logTable, expTable, fieldSize));
                }
                formula[0] = Multiply(formula[0], expTable[i], logTable, expTable, fieldSize);
            }

            // One slot larger than eccLength so results[j + 1] stays in range when j = eccLength -
            // 1; the last slot is never written and stays zero.
            var results = new byte[eccLength + 1];

            i = 0;
            // Polynomial long division of the data by the generator, one symbol at a time, as a
            // shift register; only the first length entries of data are used.
            for (; i < length; i++)
            {
                t = results[0] ^ data[i];

                j = 0;
                for (; j < eccLength; j++)
                {
                    // The cast keeps the low byte, so fieldSize must not exceed 256 for the
                    // codewords to be exact.
                    results[j] = (byte)(results[j + 1] ^ Multiply(t, formula[eccLength - j - 1], logTable, expTable, fieldSize));
                }
            }

            return results;
        }

        /// <summary>
        /// Same algorithm as the byte overload, for fields whose elements need more than 8 bits.
        /// </summary>
        public static short[] DisableActivator(short[] data, int length, int eccLength, int fieldSize, int primitive)
        {
            int i, j, t;
            int[] logTable = new int[fieldSize];
            int[] expTable = new int[fieldSize];

            logTable[0] = 1 - fieldSize;
            expTable[0] = 1;

            i = 1;
            for (; i < fieldSize; i++)
            {
                expTable[i] = expTable[i - 1] * 2;

                if (expTable[i] >= fieldSize)
                    expTable[i] = expTable[i] ^ primitive;

                logTable[expTable[i]] = i;
            }

            int[] formula = new int[eccLength + 1];
            formula[0] = 1;
            i = 1;
            for (; i <= eccLength; i++)
            {
                formula[i] = 0;
            }

            i = 1;
            for (; i <= eccLength; i++)
            {
                formula[i] = formula[i - 1];

                j = i - 1;
                for (; j >= 1; j--)
                {
                    formula[j] = formula[j - 1] ^ (Multiply(formula[j], expTable[i], logTable, expTable, fieldSize));
                }
                formula[0] = Multiply(formula[0], expTable[i], logTable, expTable, fieldSize);
            }

            var results = new short[eccLength + 1];

            i = 0;
            for (; i < length; i++)
            {
                t = results[0] ^ data[i];

                j = 0;
                for (; j < eccLength; j++)
                {
                    results[j] = (short)(results[j + 1] ^ Multiply(t, formula[eccLength - j - 1], logTable, expTable, fieldSize));
                }
            }

            return results;
        }
    }
}
