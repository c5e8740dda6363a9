/*
 * Collects the results of scanning one attachment and returns them as ScannedData from GetResult.
 * The results are the suggested and identified types, an encryption flag, plain text,
 * sub-attachments, a FoundationCode, metadata and extracted data.
 */
using ElveNix.Identification;
using ElveNix.IO;

namespace ElveNix
{
    public interface IScannedDataBuilder
    {
        void SetSuggestedType(FileNameExtension type);

        void SetIdentifiedType(FileNameExtension type);

        void MarkAsEncrypted();

        void SetPlainText(string text);

        void AddSubAttachment(Attachment attachment);

        void SetFoundationCode(FoundationCode code);

        void AddMetaData(MetaData metaData);

        void AddExtractedData(ExtractedDataBase extractedData);

        ScannedData GetResult();
    }
}
