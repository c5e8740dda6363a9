namespace Mivoza.Pdf.Pcl {
    /// <summary>
    /// Exception type for the Pcl namespace, with or without a message.
    /// </summary>
    internal sealed class PclException : System.Exception {
        internal PclException() {
        }

        internal PclException(string message)
            : base(message) {
        }
    }
}
