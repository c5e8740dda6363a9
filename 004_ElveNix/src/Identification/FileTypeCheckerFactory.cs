/*
 * Maps a file name extension to a checker for one format. Docx, Xlsx and Pptx are checked as ZIP,
 * and Doc, Xls and Ppt as compound binary.
 */
using System.Collections.Generic;
using ElveNix.Identification.Identifiers;

namespace ElveNix.Identification
{
    public class FileTypeCheckerFactory : IFileTypeCheckerFactory
    {
        /// <summary>
        /// Each checker is built with no next identifier, so CheckType tests one format only and
        /// never falls through to another.
        /// </summary>
        readonly Dictionary<FileNameExtension, IFileTypeChecker> checkers = new Dictionary<FileNameExtension, IFileTypeChecker>() {
            { FileNameExtension.Pdf, new PDFIdentifier() },
            { FileNameExtension.Rtf, new RTFIdentifier() },
            { FileNameExtension.Zip, new ZIPIdentifier() },
            { FileNameExtension.Docx, new ZIPIdentifier() },
            { FileNameExtension.Xlsx, new ZIPIdentifier() },
            { FileNameExtension.Pptx, new ZIPIdentifier() },
            { FileNameExtension.Doc, new CompoundBinaryIdentifier() },
            { FileNameExtension.Xls, new CompoundBinaryIdentifier() },
            { FileNameExtension.Ppt, new CompoundBinaryIdentifier() },
            { FileNameExtension.GZip, new GZIPIdentifier() },
            { FileNameExtension.SevenZip, new SevenZIPIdentifier() },
        };

        public IFileTypeChecker GetFileTypeChecker(FileNameExtension fileType)
        {
            // Extensions without an entry, such as Txt or Tar, return null, so callers must handle
            // a missing checker.
            if (checkers.ContainsKey(fileType))
                return checkers[fileType];
            else
                return null;
        }
    }
}
