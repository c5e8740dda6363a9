/*
 * Returns the type checker for a given file name extension type.
 */
using NLog;
using ElveNix.IO;

namespace ElveNix.Identification
{
    public interface IFileTypeCheckerFactory
    {
        IFileTypeChecker GetFileTypeChecker(FileNameExtension fileType);
    }
}
