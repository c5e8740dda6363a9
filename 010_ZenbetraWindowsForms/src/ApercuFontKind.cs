/*
 * Lists three Apercu font weights: regular, light and medium.
 */
namespace Zenbetra.Windows.Forms
{
    public enum ApercuFontKind
    {
        Regular,
        Light,
        Medium
    }
}
