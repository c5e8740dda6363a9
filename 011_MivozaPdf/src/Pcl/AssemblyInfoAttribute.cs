/*
 * Attribute whose constructor takes a string and keeps none of it.
 */
using System;

namespace Mivoza.Pdf.Pcl
{
    internal class AssemblyInfoAttribute : Attribute
    {
        public AssemblyInfoAttribute(String str)
        {
        }
    }
}
