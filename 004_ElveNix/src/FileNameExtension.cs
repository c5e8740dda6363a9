using System;
using System.Linq;
using NLog;
using System.IO;

namespace ElveNix
{
    /// <summary>
    /// Represents a file name extension which will be used to find an appropriate type checker.
    /// 
    /// The purpose of this class is to map a file name extension which could be represented in many different
    /// ways into a single easy to use type that can be directly compared. 
    /// 
    /// Example: a PNG file name can end in '.png' or '.PNG'. CreateFromFileName maps both 
    /// to 'png' and uses this mapping consistently so FileTypeCheckerFactory.GetFileTypeChecker() can successfully get the appropriate type checker
    /// for any of these variations.
    /// </summary>
    public class FileNameExtension
    {
        private static readonly Logger logger = LogManager.GetCurrentClassLogger();

        public static readonly FileNameExtension Unsupported = new FileNameExtension("");
        public static readonly FileNameExtension CompoundBinary = new FileNameExtension("compoundbinary");
        public static readonly FileNameExtension Pdf = new FileNameExtension("pdf");
        public static readonly FileNameExtension Rtf = new FileNameExtension("rtf");
        public static readonly FileNameExtension Doc = new FileNameExtension("doc");
        public static readonly FileNameExtension Xls = new FileNameExtension("xls");
        public static readonly FileNameExtension Ppt = new FileNameExtension("ppt");
        public static readonly FileNameExtension Docx = new FileNameExtension("docx");
        public static readonly FileNameExtension Xlsx = new FileNameExtension("xlsx");
        public static readonly FileNameExtension Pptx = new FileNameExtension("pptx");
        public static readonly FileNameExtension Zip = new FileNameExtension("zip");
        public static readonly FileNameExtension GZip = new FileNameExtension("gz");
        public static readonly FileNameExtension SevenZip = new FileNameExtension("7z");
        public static readonly FileNameExtension EncryptedOpenXml = new FileNameExtension("encryptedopenxml");
        public static readonly FileNameExtension Tar = new FileNameExtension("tar");
        public static readonly FileNameExtension Txt = new FileNameExtension("txt");

        private String extension;

        public static FileNameExtension CreateFromFileName(String fileName)
        {
            if(fileName == null) 
            { 
                throw new ArgumentNullException(); 
            }

            // "Report.PDF" gives "pdf"; "archive.tar.gz" gives only "gz", and a name without an
            // extension gives the empty extension.
            return new FileNameExtension(Path.GetExtension(fileName).TrimStart(new []{'.'}));
        }

        /// <summary>
        /// Any extension containing a non-letter or non-digit, such as "tar.gz", collapses to
        /// empty, which equals Unsupported.
        /// </summary>
        public FileNameExtension(String extension)
        {
            if(extension == null)
            {
                extension = String.Empty;
            }
            if(!ValidFileName(extension))
            {
                extension = String.Empty;
            }
            // ToLower uses the current culture, so the stored text can depend on the machine's
            // locale.
            this.extension = extension.ToLower();
        }

        /// <summary>
        /// Equality is by normalised text, so a new instance made from "PNG" equals one made from
        /// "png" and both hash alike for dictionary lookups.
        /// </summary>
        public override bool Equals(Object obj)
        {
            if(ReferenceEquals(this, obj)) return true;
            var other = obj as FileNameExtension;
            if(ReferenceEquals(other, null)) return false;
            return this.extension.Equals(other.extension);
        }

        public static bool operator ==(FileNameExtension obj1, FileNameExtension obj2)
        {
            return ReferenceEquals(obj1, null) ? ReferenceEquals(obj2, null) : obj1.Equals(obj2);
        }

        public static bool operator !=(FileNameExtension obj1, FileNameExtension obj2)
        {
            return !(obj1 == obj2);
        }

        public override int GetHashCode()
        {
            return extension.GetHashCode();
        }

        public override String ToString()
        {
            return extension;
        }

        private static bool ValidFileName(String fileName)
        {
            // An empty string passes, since All is true for no characters.
            return fileName.All(Char.IsLetterOrDigit);
        }
    }
}
