/*
 * Parses an Adobe Font Metrics text stream into a Type1FontMetrics object in three passes over one
 * StreamReader: header keys up to StartCharMetrics, per-character widths up to EndCharMetrics,
 * then a scan for EndFontMetrics. The header pass fills named properties. The character pass fills
 * Widths and derives the space width, the widest glyph and the first and last character codes. A
 * missing section marker raises a plain Exception, so a truncated stream never returns metrics.
 */
namespace Mivoza.Pdf.Pcl
{
    using System;
    using System.Globalization;
    using System.IO;
    using System.Text;

    internal class AfmReader
    {
        public AfmReader()
        {
        }

        /// <summary>
        /// Reads from the stream's current position; the first line must begin with
        /// StartFontMetrics or nothing else is parsed.
        /// </summary>
        internal static Type1FontMetrics Read(Stream stream)
        {
            StreamReader reader = new StreamReader(stream, Encoding.UTF8);

            string line = reader.ReadLine();

            if (line == null)
            {
                throw new Exception("The AFM stream is empty.");
            }

            if (!line.StartsWith("StartFontMetrics"))
            {
                throw new Exception("The AFM Stream is not valid because it does not starts with StartFontMetrics tag.");
            }

            Type1FontMetrics metrics = new Type1FontMetrics();

            bool startCharMetrics = false;
            string[] words;
            do
            {
                line = reader.ReadLine();
                if (line == null)
                {
                    break;
                }

                // Tokens are split on spaces only, so a line such as CapHeight 718 yields two
                // words; blank lines and lone keywords fail the length check and are skipped.
                words = line.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
                if (words.Length > 1)
                {
                    switch (words[0])
                    {
                        // String values keep only the first word after the key, so a value
                        // containing spaces is cut at its first space.
                        case "FontName":
                            metrics.FontName = words[1];
                            break;

                        case "FullName":
                            metrics.FullName = words[1];
                            break;

                        case "FamilyName":
                            metrics.FamilyName = words[1];
                            break;

                        case "Weight":
                            metrics.Weight = words[1];
                            break;

                        // FontBBox expects four numbers after the key; a line with fewer makes the
                        // index access throw.
                        case "FontBBox":
                            metrics.FontBBox = new double[] 
                            { 
                                Convert.ToDouble(words[1], CultureInfo.InvariantCulture),
                                Convert.ToDouble(words[2], CultureInfo.InvariantCulture),
                                Convert.ToDouble(words[3], CultureInfo.InvariantCulture),
                                Convert.ToDouble(words[4], CultureInfo.InvariantCulture)
                            };
                            break;

                        case "EncodingScheme":
                            metrics.EncodingScheme = words[1];
                            break;

                        case "CharacterSet":
                            metrics.CharacterSet = words[1];
                            break;

                        case "CapHeight":
                            // Numbers are parsed with the invariant culture, so a decimal point is
                            // read the same under any locale.
                            metrics.CapHeight = Convert.ToDouble(words[1], CultureInfo.InvariantCulture);
                            break;

                        case "XHeight":
                            metrics.XHeight = Convert.ToDouble(words[1], CultureInfo.InvariantCulture);
                            break;

                        case "Ascender":
                            metrics.Ascender = Convert.ToDouble(words[1], CultureInfo.InvariantCulture);
                            break;

                        case "Descender":
                            metrics.Descender = Convert.ToDouble(words[1], CultureInfo.InvariantCulture);
                            break;

                        case "StdHW":
                            metrics.StdHW = Convert.ToDouble(words[1], CultureInfo.InvariantCulture);
                            break;

                        case "StdVW":
                            metrics.StdVW = Convert.ToDouble(words[1], CultureInfo.InvariantCulture);
                            break;

                        case "UnderlinePosition":
                            metrics.UnderlinePosition = Convert.ToDouble(words[1], CultureInfo.InvariantCulture);
                            break;

                        case "UnderlineThickness":
                            metrics.UnderlineThickness = Convert.ToDouble(words[1], CultureInfo.InvariantCulture);
                            break;

                        case "ItalicAngle":
                            metrics.ItalicAngle = Convert.ToDouble(words[1], CultureInfo.InvariantCulture);
                            break;

                        case "IsFixedPitch":
                            // Only the exact lowercase token true sets the flag; any other value
                            // gives false.
                            metrics.IsFixedPitch = (words[1] == "true") ? true : false;
                            break;

                        // StartCharMetrics is recognised only with a second token, normally the
                        // glyph count, and that count is itself ignored.
                        case "StartCharMetrics":
                            startCharMetrics = true;
                            break;
                    }
                }
            }
            while (startCharMetrics == false);

            // Reached when the stream ends before StartCharMetrics, since the loop above stops
            // early only on a null line.
            if (startCharMetrics == false)
            {
                throw new Exception("The StartCharMetrics section is missing in AFM stream.");
            }

            bool endCharMetricsFound = false;
            double spaceWidth = 0;
            double maxWidth = 0;
            // Starting at 999 and 0 lets the first character lower and raise these bounds; with no
            // character lines, FirstChar stays 999 and LastChar stays 0.
            int minCharCode = 999;
            int maxCharCode = 0;
            string[] charMetricWords;
            while (true)
            {
                line = reader.ReadLine();
                if (line == null)
                {
                    break;
                }

                if (line.StartsWith("EndCharMetrics"))
                {
                    endCharMetricsFound = true;
                    break;
                }

                // Example: C 32 ; WX 250 ; N space ; splits on spaces and semicolons into C, 32,
                // WX, 250, N, space, which gives code 32 and width 250.
                charMetricWords = line.Split(new char[] { ' ', ';' }, StringSplitOptions.RemoveEmptyEntries);

                int charCode = 0;
                // The scan stops at WX, so tokens after the width, such as N, are not read; a C
                // must come before WX, or else the width is stored under code 0.
                for (int jj = 0; jj < charMetricWords.Length; jj++)
                {
                    bool stop = false;
                    switch (charMetricWords[jj])
                    {
                        case "C":
                            charCode = Convert.ToInt32(charMetricWords[jj + 1], CultureInfo.InvariantCulture);
                            break;

                        case "WX":
                            metrics.Widths[charCode] = Convert.ToDouble(charMetricWords[jj + 1], CultureInfo.InvariantCulture);
                            stop = true;
                            break;
                    }

                    if (stop == true)
                    {
                        break;
                    }
                }

                if (charCode != (-1))
                {
                    // Code 32 is the space glyph, so its width becomes SpaceWidth; without a code
                    // 32 entry, SpaceWidth stays 0.
                    if (charCode == 32)
                    {
                        spaceWidth = metrics.Widths[charCode];
                    }

                    if (charCode < minCharCode)
                    {
                        minCharCode = charCode;
                    }

                    if (charCode > maxCharCode)
                    {
                        maxCharCode = charCode;
                    }

                    if (metrics.Widths[charCode] > maxWidth)
                    {
                        maxWidth = metrics.Widths[charCode];
                    }
                }

                charCode = (-1);
            }

            // The derived values are stored before the EndCharMetrics check, but a missing marker
            // still throws, so they are never returned.
            metrics.SpaceWidth = spaceWidth;
            metrics.FirstChar = minCharCode;
            metrics.LastChar = maxCharCode;
            metrics.MaxWidth = maxWidth;

            if (endCharMetricsFound == false)
            {
                throw new Exception("The EndCharMetrics section is missing in AFM stream.");
            }

            // Everything between EndCharMetrics and EndFontMetrics, such as kerning data, is read
            // and discarded.
            bool endFontMetricsFound = false;
            while (true)
            {
                line = reader.ReadLine();
                if (line == null)
                {
                    break;
                }

                if (line.StartsWith("EndFontMetrics"))
                {
                    endFontMetricsFound = true;
                    break;
                }
            }

            if (endFontMetricsFound == false)
            {
                throw new Exception("The EndFontMetrics section is missing in AFM stream.");
            }

            return metrics;
        }
    }
}
