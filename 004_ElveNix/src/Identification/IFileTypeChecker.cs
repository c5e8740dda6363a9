/*
 * Tests whether an attachment is of the one file type that the checker reports.
 */
using NLog;
using ElveNix;
using ElveNix.IO;


namespace ElveNix.Identification
{
    public interface IFileTypeChecker
    {
        FileNameExtension FileType { get; }

        bool CheckType(Attachment attachment);
    }
}
