using System.Runtime.InteropServices;

namespace Zenbetra.Common.Extensions
{
    public static class ObjectExtensions
    {
        /// <summary>
        /// Releases the runtime callable wrapper of a COM object. Anything that is not a COM object
        /// (null, or a managed object) is left alone.
        /// </summary>
        public static void ReleaseComObject<T>(this T obj)
        {
            if (obj != null && Marshal.IsComObject(obj))
                Marshal.ReleaseComObject(obj);
        }
    }
}
