/*
 * Produces the PowerPoint variant of the OOXML extractor: it reports the package as pptx and
 * builds plain text by flattening every slide part with the base class's text helper. Metadata
 * comes unchanged from the base class.
 */
using System.Xml.Linq;
using System.Linq;
using System.Text;

using ElveNix.IO;

namespace ElveNix.Extraction.Extractors.OOXML
{
    public class PPTXExtractor : OOXMLExtractor
    {
        public const string POWERPOINT_SLIDE_PREFIX = "ppt/slides/slide";

        public PPTXExtractor(SyncData syncData) : base(syncData)
        {
        }

        public override void SetIdentifiedType(IScannedDataBuilder responseBuilder)
        {
            responseBuilder.SetIdentifiedType(FileNameExtension.Pptx);
        }

        public override void ExtractPlainText(IScannedDataBuilder responseBuilder)
        {
            // The prefix matches slide parts such as ppt/slides/slide1.xml but not
            // ppt/slides/_rels/…; the slides are joined in archive entry order, not by slide
            // number.
            var slides = entries.Where(e => e.Key.StartsWith(POWERPOINT_SLIDE_PREFIX));
            if (slides != null)
            {
                StringBuilder stringBuilder = new StringBuilder();
                foreach (var slide in slides)
                {
                    XElement slideRootElement = GetXElement(slide);
                    string slideString = ExtractStringFromXElement(slideRootElement);
                    // Each slide's text is followed by a line break, so slides stay separated in
                    // the final text.
                    stringBuilder.AppendLine(slideString);
                }
                responseBuilder.SetPlainText(stringBuilder.ToString());
            }
        }
    }
}
