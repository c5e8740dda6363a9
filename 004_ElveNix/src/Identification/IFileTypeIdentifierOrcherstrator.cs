/*
 * Supplies the file type identifier to use for attachments.
 */
using NLog;
using ElveNix.Identification;
using ElveNix.IO;

namespace ElveNix.Identification
{
    public interface IFileTypeIdentifierOrcherstrator
    {
        IFileTypeIdentifier GetTypeIdentifier();

    }
}
