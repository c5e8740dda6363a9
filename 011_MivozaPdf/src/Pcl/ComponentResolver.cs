namespace Mivoza.Pdf.Pcl {
    /// <summary>
    /// Exception type for the Pcl namespace, with or without a message.
    /// </summary>
    internal sealed class ComponentResolver : System.Exception {
        internal ComponentResolver() {
        }

        internal ComponentResolver(string message)
            : base(message) {
        }
    }
}
