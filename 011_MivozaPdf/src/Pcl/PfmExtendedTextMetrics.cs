#if PCL || NETSTANDARD1_3 || NET45
namespace Mivoza.Pdf.Pcl
{
    internal class PfmExtendedTextMetrics
    {
        internal ushort size;
        internal byte[] scaleData;
        internal ushort capHeight;
        internal ushort xHeight;
        internal ushort lowerCaseAscent;
        internal ushort lowerCaseDescent;
        internal short slant;
        internal short superScript;
        internal short subScript;
        internal short superScriptSize;
        internal short subScriptSize;
        internal short underlineOffset;
        internal short underlineWidth;
    }
}
#endif
