/*
 * Extracts a Mime value's parts into the given mime data builder.
 */
using ElveNix.IO;

namespace ElveNix.Extraction
{
    public interface IMimeExtractor
    {
        void Extract(IMimeDataBuilder dataBuilder, Mime mime);
    }
}
