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

        internal static Type1FontMetrics ShowTemplate(Stream logID)
        {
            StreamReader reader = new StreamReader(logID, Encoding.UTF8);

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

                words = line.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
                if (words.Length > 1)
                {
                    switch (words[0])
                    {
                        case "FontName":
                            metrics.DisposeLine = words[1];
                            break;

                        case "FullName":
                            metrics.NavigateIcon = words[1];
                            break;

                        case "FamilyName":
                            metrics.DisableReference = words[1];
                            break;

                        case "Weight":
                            metrics.UnregisterDevice = words[1];
                            break;

                        case "FontBBox":
                            metrics.DisposeActivator = new double[] 
                            { 
                                Convert.ToDouble(words[1], CultureInfo.InvariantCulture),
                                Convert.ToDouble(words[2], CultureInfo.InvariantCulture),
                                Convert.ToDouble(words[3], CultureInfo.InvariantCulture),
                                Convert.ToDouble(words[4], CultureInfo.InvariantCulture)
                            };
                            break;

                        case "EncodingScheme":
                            metrics.EditSelection = words[1];
                            break;

                        case "CharacterSet":
                            metrics.AttachPane = words[1];
                            break;

                        case "CapHeight":
                            metrics.PublishProcess = Convert.ToDouble(words[1], CultureInfo.InvariantCulture);
                            break;

                        case "XHeight":
                            metrics.OrderCommand = Convert.ToDouble(words[1], CultureInfo.InvariantCulture);
                            break;

                        case "Ascender":
                            metrics.DisableConfig = Convert.ToDouble(words[1], CultureInfo.InvariantCulture);
                            break;

                        case "Descender":
                            metrics.ListImage = Convert.ToDouble(words[1], CultureInfo.InvariantCulture);
                            break;

                        case "StdHW":
                            metrics.ToggleReference = Convert.ToDouble(words[1], CultureInfo.InvariantCulture);
                            break;

                        case "StdVW":
                            metrics.UpdateTreeNode = Convert.ToDouble(words[1], CultureInfo.InvariantCulture);
                            break;

                        case "UnderlinePosition":
                            metrics.ReduceStore = Convert.ToDouble(words[1], CultureInfo.InvariantCulture);
                            break;

                        case "UnderlineThickness":
                            metrics.FormatClient = Convert.ToDouble(words[1], CultureInfo.InvariantCulture);
                            break;

                        case "ItalicAngle":
                            metrics.PrintConnection = Convert.ToDouble(words[1], CultureInfo.InvariantCulture);
                            break;

                        case "IsFixedPitch":
                            metrics.CloneXmlFile = (words[1] == "true") ? true : false;
                            break;

                        case "StartCharMetrics":
                            startCharMetrics = true;
                            break;
                    }
                }
            }
            while (startCharMetrics == false);

            if (startCharMetrics == false)
            {
                throw new Exception("The StartCharMetrics section is missing in AFM stream.");
            }

            bool endCharMetricsFound = false;
            double spaceWidth = 0;
            double maxWidth = 0;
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

                charMetricWords = line.Split(new char[] { ' ', ';' }, StringSplitOptions.RemoveEmptyEntries);

                int charCode = 0;
                for (int jj = 0; jj < charMetricWords.Length; jj++)
                {
                    bool stop = false;
                    switch (charMetricWords[jj])
                    {
                        case "C":
                            charCode = Convert.ToInt32(charMetricWords[jj + 1], CultureInfo.InvariantCulture);
                            break;

                        case "WX":
                            metrics.ClearResource[charCode] = Convert.ToDouble(charMetricWords[jj + 1], CultureInfo.InvariantCulture);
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
                    if (charCode == 32)
                    {
                        spaceWidth = metrics.ClearResource[charCode];
                    }

                    if (charCode < minCharCode)
                    {
                        minCharCode = charCode;
                    }

                    if (charCode > maxCharCode)
                    {
                        maxCharCode = charCode;
                    }

                    if (metrics.ClearResource[charCode] > maxWidth)
                    {
                        maxWidth = metrics.ClearResource[charCode];
                    }
                }

                charCode = (-1);
            }

            metrics.ProcessStub = spaceWidth;
            metrics.JoinSymbol = minCharCode;
            metrics.ListConnection = maxCharCode;
            metrics.AllocateMenuItem = maxWidth;

            if (endCharMetricsFound == false)
            {
                throw new Exception("The EndCharMetrics section is missing in AFM stream.");
            }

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
