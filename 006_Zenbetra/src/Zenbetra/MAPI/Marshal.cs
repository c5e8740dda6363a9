namespace Zenbetra.MAPI
{
    /// <summary>
    /// Releases only COM objects: a managed object (such as a host stand-in) has nothing to release, where
    /// the framework's ReleaseComObject would throw. Inside this namespace the manager's calls bind here.
    /// </summary>
    internal static class Marshal
    {
        public static int ReleaseComObject(object o) =>
            System.Runtime.InteropServices.Marshal.IsComObject(o) ? System.Runtime.InteropServices.Marshal.ReleaseComObject(o) : 0;
    }
}
