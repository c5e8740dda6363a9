namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// The CJK standard fonts, in the order of PdfStandardFontFace from HeiseiKakuGothicW5 on: each
    /// value is the PdfStandardFontFace value less 100.
    /// </summary>
    internal enum PclStandardFontFace
    {
        HeiseiKakuGothicW5,
        HeiseiKakuGothicW5Bold,
        HeiseiKakuGothicW5Italic,
        HeiseiKakuGothicW5BoldItalic,
        HeiseiMinchoW3,
        HeiseiMinchoW3Bold,
        HeiseiMinchoW3Italic,
        HeiseiMinchoW3BoldItalic,
        KozMinProVIRegular,
        KozMinProVIRegularBold,
        KozMinProVIRegularItalic,
        KozMinProVIRegularBoldItalic,
        HanyangSystemsGothicMedium,
        HanyangSystemsGothicMediumBold,
        HanyangSystemsGothicMediumItalic,
        HanyangSystemsGothicMediumBoldItalic,
        HanyangSystemsShinMyeongJoMedium,
        HanyangSystemsShinMyeongJoMediumBold,
        HanyangSystemsShinMyeongJoMediumItalic,
        HanyangSystemsShinMyeongJoMediumBoldItalic,
        MonotypeHeiMedium,
        MonotypeHeiMediumBold,
        MonotypeHeiMediumItalic,
        MonotypeHeiMediumBoldItalic,
        MonotypeSungLight,
        MonotypeSungLightBold,
        MonotypeSungLightItalic,
        MonotypeSungLightBoldItalic,
        SinoTypeSongLight,
        SinoTypeSongLightBold,
        SinoTypeSongLightItalic,
        SinoTypeSongLightBoldItalic
    }
}
