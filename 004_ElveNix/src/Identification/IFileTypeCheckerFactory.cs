using ElveNix.Core;
using NLog;
using ElveNix.Checkers.Factory;
using ElveNix.IO;

namespace ElveNix.Identification
{
    /// <summary>
    /// Returns the checker for one file type.
    /// </summary>
    public interface IFileTypeCheckerFactory
    {
        IFileTypeChecker GetFileTypeChecker(FileNameExtension fileType);
    }
}
