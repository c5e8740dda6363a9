namespace Mivoza.Pdf.Pcl {
    using System.IO;
    using Core;

    /// <summary>
    /// A bit reader that can continue into a second stream once the first runs out.
    /// </summary>
    internal class ChainedBitReader : BitStreamReader {
        internal ChainedBitReader() {}

        public ChainedBitReader(Stream stream) : base(stream) {}

        internal override void BuildNode(Stream source) {
            // The first stream supplied becomes current. Later streams are only queued as the
            // continuation.
            if(this.stream == null) {
                this.stream = source;
                this.nextStream = null;
                return;
            }

            this.nextStream = source;
        }
        
        public override int ReadBits(int bitCount) {
            int r;
            
            if(bitCount <= this.bitsInBuffer) {
                this.bitsInBuffer -= bitCount;
                r = (this.buffer >> this.bitsInBuffer) & ((1 << bitCount) - 1);
            }
            else {
                long remaining = ((this.stream.Length - this.stream.Position) * 8) + this.bitsInBuffer;
            
                // Returns -1 without consuming anything when the request exceeds the remaining
                // bits and there is no continuation.
                if(bitCount > remaining && this.nextStream == null) {
                    r = -1;
                }
                else {
                    r = this.buffer & ((1 << this.bitsInBuffer) - 1);
                    bitCount -= this.bitsInBuffer;
                    this.bitsInBuffer = 0;

                    while(bitCount > 8) {
                        int v = this.stream.ReadByte();

                        // At end of the current stream, reading switches to the queued stream and
                        // takes the byte from there.
                        if(v == -1) {
                            this.stream = this.nextStream;
                            this.nextStream = null;
                            v = this.stream.ReadByte();
                        }
                        
                        r <<= 8;
                        r |= (byte)v;
                        bitCount -= 8;
                    }

                    if(bitCount > 0) {
                        this.buffer = this.stream.ReadByte();
                        
                        if(this.buffer == -1) {
                            this.stream = this.nextStream;
                            this.nextStream = null;
                            this.buffer = this.stream.ReadByte();
                        }

                        this.bitsInBuffer = 8 - bitCount;
                        r <<= bitCount;
                        r |= this.buffer >> this.bitsInBuffer;
                    }
                }
            }
            
            return r;
        }

        private int bitsInBuffer;
        private Stream nextStream;

        private int buffer;
    }
}
