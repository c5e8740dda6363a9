/*
 * Decodes a text attachment after choosing an encoding from its leading bytes: byte-order-mark
 * matchers come first, then a strict UTF-8 check, then code page 1252. Every chosen encoding uses
 * exception fallbacks, so undecodable bytes raise DecoderFallbackException, which leaves empty
 * text and the Unsupported type. A null encoding gives the same result without decoding, and any
 * other failure also sets corrupt_file.
 */
using System;
using System.Text;
using ElveNix.Identification.Matchers;
using ElveNix.IO;

namespace ElveNix.Extraction.Extractors {
    public class TXTExtractor : IFileExtractor {
        private readonly SyncData syncData;

        /// <summary>
        /// Each matcher compares its bytes at offset 0, the byte-order mark named by the field.
        /// </summary>
        private ExactByteMatcher utf32BEMatcher = new ExactByteMatcher(new byte[] { 0x00, 0x00, 0xFE, 0xFF }, 0);
        private ExactByteMatcher utf32LEMatcher = new ExactByteMatcher(new byte[] { 0xFF, 0xFE, 0x00, 0x00 }, 0);
        private ExactByteMatcher utf16BEMatcher = new ExactByteMatcher(new byte[] { 0xFE, 0xFF }, 0);
        private ExactByteMatcher utf16LEMatcher = new ExactByteMatcher(new byte[] { 0xFF, 0xFE }, 0);
        private ExactByteMatcher utf7Matcher1 = new ExactByteMatcher(new byte[] { 0x2B, 0x2F, 0x76, 0x38 }, 0);
        private ExactByteMatcher utf7Matcher2 = new ExactByteMatcher(new byte[] { 0x2B, 0x2F, 0x76, 0x39 }, 0);
        private ExactByteMatcher utf7Matcher3 = new ExactByteMatcher(new byte[] { 0x2B, 0x2F, 0x76, 0x2B }, 0);
        private ExactByteMatcher utf7Matcher4 = new ExactByteMatcher(new byte[] { 0x2B, 0x2F, 0x76, 0x2F }, 0);

        public TXTExtractor(SyncData syncData) {
            this.syncData = syncData;
        }

        public void Extract(IScannedDataBuilder responseBuilder, Attachment attachment) {
            try {
                Encoding bestEncoding = GetEncoding(attachment.Bytes);
                if (bestEncoding != null) {
                    try {
                        // Decoding happens only with attachment scanning on; otherwise no text or
                        // type is set here.
                        if (syncData.HasAttachmentScanning) {
                            string result = bestEncoding.GetString(attachment.Bytes, 0, attachment.Bytes.Length);
                            responseBuilder.SetPlainText(result);
                        }
                    } catch (DecoderFallbackException) {
                        responseBuilder.SetPlainText(String.Empty);
                        responseBuilder.SetIdentifiedType(FileNameExtension.Unsupported);
                    } catch {
                        // Rethrows anything other than a decoder fallback to the outer catch,
                        // which adds corrupt_file.
                        throw;
                    }
                } else {
                    responseBuilder.SetPlainText(String.Empty);
                    responseBuilder.SetIdentifiedType(FileNameExtension.Unsupported);
                }
            } catch(Exception e) {
                responseBuilder.SetPlainText(String.Empty);
                responseBuilder.SetIdentifiedType(FileNameExtension.Unsupported);
                responseBuilder.SetFoundationCode(FoundationCode.corrupt_file);
            }
        }

        /// <summary>
        /// Order matters: UTF-32 LE starts with the same two bytes as UTF-16 LE, so it must be
        /// tested first.
        /// </summary>
        private Encoding GetEncoding(byte[] bytes) {
            if (utf32BEMatcher.Matches(bytes, true)) {
                return null;
            }

            if (utf32LEMatcher.Matches(bytes, true)) {
                return Encoding.GetEncoding("utf-32", new EncoderExceptionFallback(),  new DecoderExceptionFallback()); 
            }

            if (utf16BEMatcher.Matches(bytes, true)) {
                return Encoding.GetEncoding("utf-16BE", new EncoderExceptionFallback(),  new DecoderExceptionFallback()); 
            }

            if (utf16LEMatcher.Matches(bytes, true)) {
                return Encoding.GetEncoding("utf-16", new EncoderExceptionFallback(),  new DecoderExceptionFallback()); 
            }

            if(utf7Matcher1.Matches(bytes, true) || utf7Matcher2.Matches(bytes, true) || 
               utf7Matcher3.Matches(bytes, true) || utf7Matcher4.Matches(bytes, true)) {
                return Encoding.GetEncoding("utf-7", new EncoderExceptionFallback(),  new DecoderExceptionFallback());
            }

            if (ValidateUTF8(bytes)) {
                return Encoding.GetEncoding("utf-8", new EncoderExceptionFallback(), new DecoderExceptionFallback());
            }

            return Encoding.GetEncoding(1252, new EncoderExceptionFallback(), new DecoderExceptionFallback());
        }

        /// <summary>
        /// Walks the bytes as UTF-8 sequences by lead byte: below 128 stands alone, below 224 needs
        /// one continuation, below 240 two, otherwise three, each continuation being 10xxxxxx.
        /// Leads 128 to 193 are rejected, covering stray continuations and overlong two-byte forms,
        /// and a sequence cut off at the end returns false.
        /// </summary>
        private bool ValidateUTF8(byte[] bytes) {
            int i = 0;
            while (i < bytes.Length) {
                byte c = bytes[i++];
                if (c < 128) continue;

                if (c < 224) {
                    // Expect an additional byte in the 80..bf range
                    if (i == bytes.Length)
                        return false;
                    if (c < 194 || (bytes[i++] & 0xC0) != 0x80)
                        return false;
                } else if (c < 240) {
                    // Expect two additional bytes in the 80..bf range
                    if (i + 1 >= bytes.Length)
                        return false;
                    byte c2 = bytes[i++];
                    // Rejects E0 followed by less than A0, an overlong form, and ED followed by A0
                    // or more, which encodes UTF-16 surrogates.
                    if ((c2 & 0xC0) != 0x80 || c == 224 && c2 < 160 || c == 237 && 160 <= c2 || (bytes[i++] & 0xC0) != 0x80)
                        return false;
                } else {
                    // Expect three additional bytes in the 80..bf range
                    if (i + 2 >= bytes.Length)
                        return false;
                    byte c2 = bytes[i++];
                    // The shift puts the lead's low four bits at the top of an int; adding c2 -
                    // 144 leaves the top two bits zero only for F0 with c2 at least 90, F1 to F3,
                    // or F4 with c2 below 90. For F4 90 the sum is 0x40000000, which shifts to 1
                    // and is rejected.
                    if ((c2 & 0xC0) != 0x80 || (c << 28) + (c2 - 144) >> 30 != 0 || (bytes[i++] & 0xC0) != 0x80 || (bytes[i++] & 0xC0) != 0x80)
                        return false;
                }
            }
            return true;
        }
    }
}
