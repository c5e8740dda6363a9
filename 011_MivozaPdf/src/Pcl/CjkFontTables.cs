/*
 * Holds fixed font data for eight CJK faces as parallel arrays. BaseFontNames lists four style
 * variants of each face, and each eight-entry table gives one value per face in the same face
 * order, so an entry added or moved in one table must be matched in all the others.
 */
namespace Mivoza.Pdf.Pcl
{
	internal class CjkFontTables
	{
		#region internal
        /// <summary>
        /// Thirty-two names: indexes 4k to 4k+3 are the plain, Bold, Italic and BoldItalic forms of
        /// face k.
        /// </summary>
        internal static string[] BaseFontNames =
		{
			"/HeiseiKakuGo-W5",
			"/HeiseiKakuGo-W5,Bold",
			"/HeiseiKakuGo-W5,Italic",
			"/HeiseiKakuGo-W5,BoldItalic",

			"/HeiseiMin-W3",
			"/HeiseiMin-W3,Bold",
			"/HeiseiMin-W3,Italic",
			"/HeiseiMin-W3,BoldItalic",

			"/KozMinPr6N-Regular",
			"/KozMinPr6N-Regular,Bold",
			"/KozMinPr6N-Regular,Italic",
			"/KozMinPr6N-Regular,BoldItalic",

			"/HYGoThic-Medium",
			"/HYGoThic-Medium,Bold",
			"/HYGoThic-Medium,Italic",
			"/HYGoThic-Medium,BoldItalic",

			"/HYSMyeongJo-Medium",
			"/HYSMyeongJo-Medium,Bold",
			"/HYSMyeongJo-Medium,Italic",
			"/HYSMyeongJo-Medium,BoldItalic",

			"/MHei-Medium",
			"/MHei-Medium,Bold",
			"/MHei-Medium,Italic",
			"/MHei-Medium,BoldItalic",

			"/MSung-Light",
			"/MSung-Light,Bold",
			"/MSung-Light,Italic",
			"/MSung-Light,BoldItalic",

			"/STSong-Light",
			"/STSong-Light,Bold",
			"/STSong-Light,Italic",
			"/STSong-Light,BoldItalic",
		};
        #endregion
        #region internal
        /// <summary>
        /// Each row starts with registry, ordering and supplement; KozMinPr6N uses Japan1
        /// supplement 5, the other Japan1 faces supplement 2.
        /// </summary>
        internal static string[][] CidSystemInfos =
		{
			new[] {"Adobe", "Japan1", "2", ""},
			new[] {"Adobe", "Japan1", "2", ""},
			new[] {"Adobe", "Japan1", "5", ""},
			new[] {"Adobe", "Korea1", "1", ""},
			new[] {"Adobe", "Korea1", "1", ""},
			new[] {"Adobe", "CNS1", "0", ""},
			new[] {"Adobe", "CNS1", "0", ""},
			new[] {"Adobe", "GB1", "2", ""}
		};
        #endregion
        #region internal
        /// <summary>
        /// The third face uses a UTF-16 CMap while the rest use UCS-2 ones.
        /// </summary>
        internal static string[] Encodings =
		{
			"/UniJIS-UCS2-H",
			"/UniJIS-UCS2-H",
			"/UniJIS-UTF16-H",
			"/UniKS-UCS2-H",
			"/UniKS-UCS2-H",
			"/UniCNS-UCS2-H",
			"/UniCNS-UCS2-H",
			"/UniGB-UCS2-H"
		};
        #endregion
        #region internal
        /// <summary>
        /// These use PDF W array syntax: "1 95 500" gives CIDs 1 through 95 a width of 500, and a
        /// code followed by a bracketed list, as in "7712 [ 500 ]", sets widths starting at that
        /// code.
        /// </summary>
        internal static string[] Widths =
		{
			"[ 1 95 500 231 632 500 ]",
			"[ 1 95 500 231 632 500 ]",
			"[ 1 95 500 231 632 500 ]",
			"[ 1 95 500 8094 8190 500 ]",
			"[ 1 95 500 8094 8190 500 ]",
			"[ 1 95 500 13648 13742 500 ]",
			"[ 1 95 500 13648 13742 500 ]",
			"[ 1 95 500 814 939 500 7712 [ 500 ] 7716 [ 500 ] ]"
		};
        #endregion
        #region internal
        /// <summary>
        /// Values follow the PDF font descriptor flags: 4 is Symbolic, 6 adds Serif, and 34 is
        /// Serif with Nonsymbolic.
        /// </summary>
        internal static int[] Flags =
		{
			4,	// Japan1
			6,
			34,	// Japan1
			4,	// Korea1
			6,
			4,	// CNS1
			6,
			6	// GB1
		};
        #endregion
        #region internal
        /// <summary>
        /// Each box is llx, lly, urx, ury in glyph space.
        /// </summary>
        internal static string[] FontBBoxes =
		{
			"[-92 -250 1010 922]",
			"[-123 -257 1001 910]",
			"[-437 -340 1144 1317]",
			"[-6 -145 1003 880]",
			"[0 -148 1001 880]",
			"[-45 -250 1015 887]",
			"[-160 -249 1015 888]",
			"[-25 -254 1000 880]"
		};
        #endregion
        #region internal
        internal static double[][] DescriptorMetrics =
		{
			new double[] {0, 875, -125, 250, 718, 500, 93, 93, 689, 1000, 500},
			new double[] {0, 857, -143, 250, 718, 500, 93, 93, 702, 1000, 500},
			new double[] {0, 1317, -340, 250, 742, 501, 80, 00, 500, 1000, 500},
			new double[] {0, 880, -120, 250, 880, 616, 93, 93, 1000, 1000, 500},
			new double[] {0, 880, -120, 250, 880, 616, 93, 93, 1000, 1000, 500},
			new double[] {0, 880, -120, 250, 880, 616, 93, 93, 1000, 1000, 500},
			new double[] {0, 880, -120, 250, 880, 616, 93, 93, 1000, 1000, 500},
			new double[] {0, 880, -120, 250, 880, 616, 93, 93, 1000, 1000, 500}
		};
        #endregion
    }
}
