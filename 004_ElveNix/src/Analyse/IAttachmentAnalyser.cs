/*
 * Declares analysis that turns ScannedData for an attachment into a ParsedAttachment.
 */
using NLog;
using ElveNix.IO;

namespace ElveNix.Analyse
{
    public interface IAttachmentAnalyser
    {
        ParsedAttachment Analyse(ScannedData data);
    }
}
