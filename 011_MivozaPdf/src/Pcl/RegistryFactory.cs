/*
 * Flags enumeration whose only defined bit is 1, named logID.
 */
using System;

namespace Mivoza.Pdf.Pcl
{
    [Flags]
    internal enum RegistryFactory
    {
        logID = 1
    }
}
