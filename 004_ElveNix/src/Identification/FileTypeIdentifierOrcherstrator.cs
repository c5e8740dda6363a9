/*
 * Builds a new identifier chain on each call. Order sets priority: the name-based TXT check runs
 * after every signature check, and Unsupported, which always matches, comes last.
 */
using ElveNix.Identification.Identifiers;

namespace ElveNix.Identification
{
    public class FileTypeIdentifierOrcherstrator : IFileTypeIdentifierOrcherstrator
    {
        public IFileTypeIdentifier GetTypeIdentifier()
        {
            return new PDFIdentifier(new CompoundBinaryIdentifier(new ZIPIdentifier(new GZIPIdentifier(new SevenZIPIdentifier(new RTFIdentifier(new TXTIdentifier(new UnsupportedIdentifier())))))));
        }
    }
}
