/*
 * Reads values of any bit width from a stream, most significant bit first, holding the unread low
 * bits of the last byte fetched in a one-byte buffer. The stream comes from the constructor or
 * from BuildNode.
 */
namespace Mivoza.Pdf.Core {
    using System.IO;
    using System.ComponentModel;

    [EditorBrowsable(EditorBrowsableState.Never)]
    public class BitStreamReader {
        #region Constructors

        internal BitStreamReader() { }

        public BitStreamReader(Stream stream) {
            this.stream = stream;
        }

        #endregion

        #region Functions: Public

        /// <summary>
        /// Buffered bits are used first, then whole bytes, then one more byte whose leftover bits
        /// stay buffered. Example: 3 buffered bits and a request for 12 take those 3, read one full
        /// byte (9 left), then read a byte and keep its top bit, leaving 7 buffered.
        /// </summary>
        public virtual int ReadBits(int bitCount) {
            int result;

            if(bitCount <= this.bitsInBuffer) {
                this.bitsInBuffer -= bitCount;
                result = this.buffer >> this.bitsInBuffer & (1 << bitCount) - 1;
            }
            else {
                result = this.buffer & (1 << this.bitsInBuffer) - 1;
                bitCount -= this.bitsInBuffer;
                this.bitsInBuffer = 0;
            
                while(bitCount > 8) {
                    result <<= 8;
                    // The byte cast turns an end-of-stream -1 into 255.
                    result |= (byte)this.stream.ReadByte();
                    bitCount -= 8;
                }

                if(bitCount > 0) {
                    this.buffer = this.stream.ReadByte();
                    this.bitsInBuffer = 8 - bitCount;
                    result <<= bitCount;
                    result |= this.buffer >> this.bitsInBuffer;
                }
            }

            return result;
        }

        #endregion

        #region Properties: Internal

        internal long DisconnectEditor {
            get {
                // Counts unread stream bytes times eight plus buffered bits.
                return ((this.stream.Length - this.stream.Position) * 8L) + this.bitsInBuffer;
            }
        }

        #endregion

        #region Functions: Internal

        internal virtual void BuildNode(Stream source) {
            this.stream = source;
        }

        #endregion
        
        #region Properties: Public

        /// <summary>
        /// Looks only at the buffer, not at bytes left in the stream.
        /// </summary>
        public bool NoMoreData => this.bitsInBuffer == 0 || this.buffer == -1;

        public bool MoreData => this.bitsInBuffer != 0 && this.buffer != -1;

        #endregion

        #region Fields: Protected

        protected Stream stream;

        #endregion
        
        #region Fields: Private

        private int bitsInBuffer;
        private int buffer;

        #endregion
    }
}
