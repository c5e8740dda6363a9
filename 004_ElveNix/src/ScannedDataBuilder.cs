/*
 * Gathers the scan results of one attachment into a single ScannedData created by the constructor.
 * Each Set method overwrites one field, and each Add method appends to one list. Calls may come in
 * any order, and a later Set replaces an earlier value. GetResult hands back that same instance,
 * not a copy, so calls made afterwards still change the returned object.
 */
using System.Collections.Generic;
using ElveNix.IO;

namespace ElveNix
{
    /// <summary>
    /// Collects the scan results of one attachment. Until told otherwise the attachment has no
    /// text, an unsupported type and the code success.
    /// </summary>
    public class ScannedDataBuilder : IScannedDataBuilder
    {
        private readonly ScannedData result;

        public ScannedDataBuilder(Attachment attachment)
        {
            // The lists start empty rather than null, so the Add methods work at once and an
            // attachment with no findings yields empty lists. IsEncrypted stays false until
            // MarkAsEncrypted is called.
            result = new ScannedData
            {
                OriginalAttachment = attachment,
                SuggestedExtension = FileNameExtension.Unsupported,
                IdentifiedExtension = FileNameExtension.Unsupported,
                FoundationCode = FoundationCode.success,
                PlainText = string.Empty,
                MetaData = new List<MetaData>(),
                ExtractedData = new List<ExtractedDataBase>(),
                SubAttachments = new List<Attachment>()
            };
        }

        public void SetSuggestedType(FileNameExtension type)
        {
            result.SuggestedExtension = type;
        }

        public void SetIdentifiedType(FileNameExtension type)
        {
            result.IdentifiedExtension = type;
        }

        public void MarkAsEncrypted()
        {
            result.IsEncrypted = true;
        }

        public void SetPlainText(string text)
        {
            // A null text is stored as given, replacing the empty default.
            result.PlainText = text;
        }

        public void AddSubAttachment(Attachment attachment)
        {
            // Duplicates are not checked, so the same attachment added twice appears twice.
            result.SubAttachments.Add(attachment);
        }

        public void SetFoundationCode(FoundationCode code)
        {
            result.FoundationCode = code;
        }

        public void AddMetaData(MetaData metaData)
        {
            result.MetaData.Add(metaData);
        }

        public void AddExtractedData(ExtractedDataBase extractedData)
        {
            result.ExtractedData.Add(extractedData);
        }

        public ScannedData GetResult()
        {
            return result;
        }
    }
}
