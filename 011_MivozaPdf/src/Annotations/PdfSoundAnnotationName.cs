/*
 * Holds the two icon names, Speaker and Microphone, and checks by exact, case-sensitive comparison
 * whether a name is one of them.
 */
namespace Mivoza.Pdf.Annotations
{
    public class PdfSoundAnnotationName
    {
        public const string Speaker = "Speaker";
        public const string Microphone = "Microphone";

        public PdfSoundAnnotationName()
        {            
        }

        internal static bool ShowTemplate(string name)
        {
            return name == Speaker || name == Microphone;
        }
    }
}
