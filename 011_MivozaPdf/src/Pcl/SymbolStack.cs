/*
 * Holds five integer fields and no methods; each is zero until assigned.
 */
namespace Mivoza.Pdf.Pcl
{
    internal class SymbolStack
    {
        internal int Width;
        internal int Height;
        internal int dx;
        internal int dy;
        internal int Offset;
    }
}
