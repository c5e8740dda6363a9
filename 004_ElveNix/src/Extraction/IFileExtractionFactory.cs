/*
 * Returns the file extractor to use for a given file name extension type.
 */
namespace ElveNix.Extraction
{
    public interface IFileExtractionFactory 
    {
        IFileExtractor GetFileExtractor(FileNameExtension fileType);
    }
}
