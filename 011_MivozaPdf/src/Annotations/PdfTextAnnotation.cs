/*
 * Builds and edits a PDF text (note) annotation, which is drawn as a fixed 20 by 20 icon. The
 * constructors either fill a new annotation dictionary with defaults or wrap an existing one.
 * CreateAppearance writes a compressed Form XObject into the /AP entry: an optional opacity state,
 * then the outline and interior colours, then one of fifteen fixed path fragments picked by
 * IconName. The InteriorColor and OutlineColor setters, and IconName for names that
 * PdfTextAnnotationName.ShowTemplate accepts, rebuild that stream. Assigning NormalAppearance
 * directly instead installs a caller-supplied form and resizes the annotation rectangle to match
 * it.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using Mivoza.Pdf.Annotations;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Annotations
{
    /// <summary>
    /// Represents a text annotation.
    /// </summary>
    public class PdfTextAnnotation : PdfMarkupAnnotation
    {
        /// <summary>
        /// Creates a new text annotation.
        /// </summary>
        public PdfTextAnnotation() 
        {
            // Defaults for a new note: the Note icon, a 20 by 20 rectangle at the origin and a
            // white /C entry. InteriorColor reads and writes /C, so the icon starts with a white
            // fill.
            CosDict[PdfNames.Subtype] = PdfNames.Text;
            CosDict[PdfNames.Name] = PdfNames.Note;
            // The width and height of 20 match the BBox that CreateAppearance writes and the size
            // that the Location setter uses.
            CosDict[PdfNames.Rect] = new PdfCosArray(new double[] { 0.0, 0.0, 20.0, 20.0 });
            CosDict[PdfNames.C] = new PdfCosArray(new double[] { 1.0, 1.0, 1.0 });
            // annotationType is set here, and also in the dictionary constructor, so both ways of
            // building the object report Text.
            annotationType = PdfAnnotationType.Text;
            this.NoZoom = true;
            this.NoRotate = true;
            this.Print = true;
            // This runs last so the appearance uses the /Name and /C values set above.
            // OutlineColor falls back to black because no outline key exists yet.
            CreateAppearance();
        }

        /// <summary>
        /// Wraps an existing annotation dictionary. No appearance is generated here, so any /AP
        /// entry already in the dictionary is left as it is.
        /// </summary>
        internal PdfTextAnnotation(PdfCosDictionary dictionary) : base(dictionary)
        {
            annotationType = PdfAnnotationType.Text;
        }

        #region Appearance

        /// <summary>
        /// Each of these static strings is a complete content-stream fragment with coordinates
        /// inside the 20 by 20 box. CreateAppearance writes exactly one of them for a recognised
        /// IconName, after the colour operators.
        /// </summary>
        private static string urlHandle = " 0 i 0.60 w 4 M 1 j 0 J []0 d 19.62 7.52 m 19.62 5.72 18.12 4.26 16.28 4.26 c "
                                  + "9.07 4.25 l 4.93 0.32 l 6.03 4.26 l 3.70 4.26 l "
                                  + "1.86 4.26 0.36 5.72 0.36 7.52 c 0.36 14.37 l 0.36 16.17 1.86 17.63 3.70 17.63 c "
                                  + "16.28 17.63 l 18.12 17.63 19.62 16.17 19.62 14.37 c 19.62 7.52 l h B 0 g 3.87 14.41 m "
                                  + "3.70 14.41 3.57 14.28 3.57 14.11 c 3.57 13.95 3.70 13.81 3.87 13.81 c 16.10 13.81 l "
                                  + "16.27 13.81 16.41 13.95 16.41 14.11 c 16.41 14.28 16.27 14.41 16.10 14.41 c 3.87 14.41 l h f 3.87 11.23 m "
                                  + "3.70 11.23 3.57 11.10 3.57 10.93 c 3.57 10.76 3.70 10.63 3.87 10.63 c 16.10 10.63 l "
                                  + "16.27 10.63 16.41 10.76 16.41 10.93 c 16.41 11.10 16.27 11.23 16.10 11.23 c 3.87 11.23 l h f 3.87 8.05 m "
                                  + "3.70 8.05 3.57 7.91 3.57 7.75 c 3.57 7.58 3.70 7.45 3.87 7.45 c 12.84 7.45 l "
                                  + "13.01 7.45 13.15 7.58 13.15 7.75 c 13.15 7.91 13.01 8.05 12.84 8.05 c 3.87 8.05 l h f ";

        private static string categoryCache = " 0 i  15.30 16.62 m 9.51 12.17 6.22 5.87 5.96 5.56 c 5.77 6.06 4.79 8.89 4.73 9.92 c "
                                  + "2.99 9.02 0.31 8.84 y 3.28 5.03 5.87 0.30 v 6.02 0.32 7.64 7.10 18.65 13.45 c 16.32 15.02 15.26 16.59 15.30 16.62 c h f 0 G "
                                  + "0.61 w 4 M 1 j 0 J []0 d  15.30 16.62 m 9.51 12.17 6.22 5.87 5.96 5.56 c 5.77 6.06 4.79 8.89 4.73 9.92 c "
                                  + "2.99 9.02 0.31 8.84 y 3.28 5.03 5.87 0.30 v 6.02 0.32 7.64 7.10 18.65 13.45 c 16.32 15.02 15.26 16.59 15.30 16.62 c h S";

        private static string pathHeader = " 0 i  9.97 19.59 m 4.68 19.59 0.40 15.28 0.40 9.97 c 0.40 4.66 4.68 0.36 9.97 0.36 c "
                                + "15.26 0.36 19.55 4.66 19.55 9.97 c 19.55 15.28 15.26 19.59 9.97 19.59 c 9.97 3.40 m "
                                + "6.36 3.40 3.42 6.34 3.42 9.97 c 3.42 13.60 6.36 16.55 9.97 16.55 c "
                                + "13.59 16.55 16.52 13.60 16.52 9.97 c 16.52 6.34 13.59 3.40 9.97 3.40 c h f 0 G "
                                + "0.60 w 4 M 1 j 0 J []0 d  9.97 19.59 m 4.68 19.59 0.40 15.28 0.40 9.97 c 0.40 4.66 4.68 0.36 9.97 0.36 c "
                                + "15.26 0.36 19.55 4.66 19.55 9.97 c 19.55 15.28 15.26 19.59 9.97 19.59 c 9.97 3.40 m "
                                + "6.36 3.40 3.42 6.34 3.42 9.97 c 3.42 13.60 6.36 16.55 9.97 16.55 c "
                                + "13.59 16.55 16.52 13.60 16.52 9.97 c 16.52 6.34 13.59 3.40 9.97 3.40 c h S ";

        private static string managerEnabled = " 0 i  19.49 17.40 m 17.46 19.43 l 9.98 11.96 l 2.57 19.38 l 0.54 17.35 l 7.95 9.93 l "
                                + "0.53 2.51 l 2.56 0.48 l 9.98 7.90 l 17.45 0.43 l 19.48 2.46 l 12.01 9.93 l 19.49 17.40 l "
                                + "h f 0 G 0.59 w 4 M 0 j 0 J []0 d  19.49 17.40 m 17.46 19.43 l 9.98 11.96 l 2.57 19.38 l 0.54 17.35 l "
                                + "7.95 9.93 l 0.53 2.51 l 2.56 0.48 l 9.98 7.90 l 17.45 0.43 l 19.48 2.46 l 12.01 9.93 l 19.49 17.40 l "
                                + "h S ";

        private static string currentVersion = " 0 i 0.59 w 4 M 1 j 0 J []0 d  19.62 9.96 m 19.62 4.64 15.31 0.33 9.99 0.33 c "
                                  + "4.67 0.33 0.36 4.64 0.36 9.96 c 0.36 15.28 4.67 19.59 9.99 19.59 c "
                                  + "15.31 19.59 19.62 15.28 19.62 9.96 c h B 1 1 1 rg 5.58 12.79 m "
                                  + "5.58 13.36 5.76 13.93 6.12 14.51 c 6.48 15.09 7.01 15.57 7.70 15.95 c "
                                  + "8.40 16.33 9.20 16.52 10.13 16.52 c 10.99 16.52 11.75 16.36 12.40 16.04 c "
                                  + "13.06 15.73 13.57 15.30 13.93 14.75 c 14.29 14.21 14.47 13.61 14.47 12.97 c "
                                  + "14.47 12.47 14.37 12.03 14.16 11.65 c 13.96 11.27 13.71 10.94 13.43 10.67 c "
                                  + "13.15 10.39 12.64 9.93 11.91 9.28 c 11.71 9.09 11.54 8.93 11.42 8.79 c "
                                  + "11.30 8.65 11.21 8.52 11.14 8.41 c 11.09 8.29 11.04 8.18 11.01 8.06 c "
                                  + "10.97 7.95 10.92 7.74 10.86 7.45 c 10.74 6.84 10.39 6.53 9.80 6.53 c "
                                  + "9.49 6.53 9.23 6.63 9.02 6.83 c 8.81 7.03 8.71 7.33 8.71 7.73 c "
                                  + "8.71 8.23 8.78 8.66 8.94 9.02 c 9.09 9.39 9.30 9.71 9.56 9.98 c "
                                  + "9.81 10.26 10.16 10.59 10.59 10.96 c 10.97 11.30 11.25 11.55 11.42 11.72 c "
                                  + "11.59 11.88 11.73 12.07 11.85 12.28 c 11.96 12.49 12.02 12.71 12.02 12.96 c "
                                  + "12.02 13.43 11.84 13.83 11.49 14.16 c 11.14 14.48 10.68 14.64 10.13 14.64 c "
                                  + "9.48 14.64 9.00 14.48 8.69 14.15 c 8.38 13.82 8.12 13.34 7.91 12.69 c "
                                  + "7.71 12.03 7.32 11.69 6.76 11.69 c 6.43 11.69 6.15 11.81 5.92 12.04 c "
                                  + "5.69 12.27 5.58 12.52 5.58 12.79 c 9.90 3.07 m "
                                  + "9.54 3.07 9.22 3.19 8.95 3.42 c 8.68 3.65 8.55 3.98 8.55 4.40 c "
                                  + "8.55 4.77 8.68 5.08 8.94 5.34 c 9.20 5.59 9.52 5.72 9.90 5.72 c "
                                  + "10.27 5.72 10.58 5.59 10.84 5.34 c 11.09 5.08 11.22 4.77 11.22 4.40 c "
                                  + "11.22 3.99 11.09 3.66 10.82 3.42 c 10.55 3.19 10.25 3.07 9.90 3.07 c h B ";

        private static string nextColor = " 0 i 0.59 w 4 M 0 j 0 J []0 d  10.01 0.33 m 0.54 0.33 l 5.27 8.35 l 10.01 16.36 l "
                            + "14.74 8.35 l 19.47 0.33 l 10.01 0.33 l h B ";
        
        private static string versionAvailable = " 0 i  9.17 10.50 m 9.85 11.19 l 9.89 11.43 9.74 11.45 v 9.50 11.48 8.97 11.35 8.61 11.77 c "
                                + "8.03 12.45 10.02 14.27 8.43 15.86 c 7.18 17.11 6.21 16.52 4.78 15.96 c 4.38 16.31 3.22 16.91 1.79 15.54 c "
                                + "0.42 14.11 1.02 12.95 1.37 12.55 c 0.81 11.12 0.22 10.15 1.47 8.89 c 3.06 7.31 4.88 9.30 5.56 8.72 c "
                                + "5.98 8.36 5.85 7.83 5.88 7.59 c 5.90 7.44 6.14 7.47 y 6.83 8.16 l 8.85 6.13 l 9.96 6.18 l 11.19 4.95 l "
                                + "11.48 3.76 l 12.46 2.78 l 13.42 2.89 l 14.19 2.12 l 13.81 1.03 l 14.28 0.55 l 16.61 0.62 l 17.30 1.30 l "
                                + "17.33 2.34 l 9.17 10.50 l 3.61 13.72 m 3.27 13.37 2.76 13.32 2.48 13.61 c 2.20 13.89 2.25 14.40 2.59 14.74 c "
                                + "2.93 15.08 3.44 15.13 3.72 14.85 c 4.01 14.57 3.96 14.06 3.61 13.72 c h f 0.59 w 4 M 1 j 0 J []0 d  9.17 10.50 m "
                                + "9.85 11.19 l 9.89 11.43 9.74 11.45 v 9.50 11.48 8.97 11.35 8.61 11.77 c 8.03 12.45 10.02 14.27 8.43 15.86 c "
                                + "7.18 17.11 6.21 16.52 4.78 15.96 c 4.38 16.31 3.22 16.91 1.79 15.54 c 0.42 14.11 1.02 12.95 1.37 12.55 c "
                                + "0.81 11.12 0.22 10.15 1.47 8.89 c 3.06 7.31 4.88 9.30 5.56 8.72 c 5.98 8.36 5.85 7.83 5.88 7.59 c "
                                + "5.90 7.44 6.14 7.47 y 6.83 8.16 l 8.85 6.13 l 9.96 6.18 l 11.19 4.95 l 11.48 3.76 l 12.46 2.78 l "
                                + "13.42 2.89 l 14.19 2.12 l 13.81 1.03 l 14.28 0.55 l 16.61 0.62 l 17.30 1.30 l 17.33 2.34 l "
                                + "9.17 10.50 l 3.61 13.72 m 3.27 13.37 2.76 13.32 2.48 13.61 c 2.20 13.89 2.25 14.40 2.59 14.74 c "
                                + "2.93 15.08 3.44 15.13 3.72 14.85 c 4.01 14.57 3.96 14.06 3.61 13.72 c h S 1 1 0 RG 9.26 9.04 m "
                                + "8.88 8.66 l 16.55 0.99 l 16.93 1.36 l 9.26 9.04 l h f";


        private static string currentUrl = " 0 i 0.58 w 4 M 0 j 0 J []0 d 6.49 8.83 m 0.58 8.83 l 3.53 14.10 l 6.49 19.37 l "
                                    + "9.44 14.10 l 12.39 8.83 l 6.49 8.83 l h B 1 1 0 RG 0.97 0.12 m 0.97 7.13 l 2.77 7.13 l "
                                    + "4.18 4.56 l 4.58 3.82 4.98 2.95 5.29 2.16 c 5.31 2.16 l 5.22 3.08 5.19 4.03 5.19 5.09 c "
                                    + "5.19 7.13 l 6.60 7.13 l 6.60 0.12 l 4.99 0.12 l 3.54 2.82 l 3.13 3.58 2.68 4.48 2.36 5.30 c "
                                    + "2.32 5.30 l 2.37 4.36 2.39 3.37 2.39 2.23 c 2.39 0.12 l 0.97 0.12 l h f 7.93 7.03 m 8.41 7.12 9.07 7.18 10.01 7.18 c "
                                    + "10.96 7.18 11.64 6.99 12.10 6.61 c 12.53 6.26 12.81 5.68 12.81 5.00 c 12.81 4.30 12.60 3.72 12.20 3.33 c "
                                    + "11.67 2.83 10.89 2.60 9.98 2.60 c 9.78 2.60 9.60 2.61 9.46 2.64 c 9.46 0.12 l 7.93 0.12 l 7.93 7.03 l "
                                    + "9.46 3.85 m 9.59 3.82 9.75 3.81 9.97 3.81 c 10.79 3.81 11.29 4.24 11.29 4.94 c "
                                    + "11.29 5.59 10.87 5.97 10.09 5.97 c 9.78 5.97 9.57 5.95 9.46 5.92 c 9.46 3.85 l h f ";

        private static string lineCount = " 0 i 0.61 w 4 M 0 j 0 J []0 d  11.28 0.54 m 11.70 0.88 11.65 7.15 y "
                                + "17.69 6.79 17.53 6.54 v 17.44 6.41 11.07 0.36 11.28 0.54 c h B 10.97 0.41 m "
                                + "11.48 0.41 11.80 1.25 11.79 2.30 c 11.78 3.98 11.79 5.98 y 14.71 5.98 16.36 6.00 v "
                                + "17.11 6.00 17.61 6.41 17.62 6.84 c 17.62 8.26 17.62 19.65 y 0.38 19.65 l 0.38 0.40 l "
                                + "10.97 0.42 l B 0 g 4.36 15.91 m 4.23 15.91 4.12 15.75 4.12 15.55 c 4.12 15.36 4.23 15.20 4.36 15.20 c "
                                + "13.79 15.20 l 13.92 15.20 14.03 15.36 14.03 15.55 c 14.03 15.75 13.92 15.91 13.79 15.91 c 4.36 15.91 l "
                                + "h f 4.36 12.16 m 4.23 12.16 4.12 12.00 4.12 11.81 c 4.12 11.61 4.23 11.45 4.36 11.45 c "
                                + "13.79 11.45 l 13.92 11.45 14.03 11.61 14.03 11.81 c 14.03 12.00 13.92 12.16 13.79 12.16 c "
                                + "4.36 12.16 l h f 4.36 8.41 m "
                                + "4.23 8.41 4.12 8.25 4.12 8.06 c 4.12 7.86 4.23 7.70 4.36 7.70 c 11.27 7.70 l "
                                + "11.41 7.70 11.51 7.86 11.51 8.06 c 11.51 8.25 11.41 8.41 11.27 8.41 c 4.36 8.41 l h f ";

        private static string logInstance = " 0 i 0.59 w 4 M 1 j 0 J []0 d  0.52 14.81 m 1.36 19.69 6.83 19.71 10.61 19.43 c "
                                  + "10.61 13.02 10.61 6.73 10.61 0.37 c 10.14 0.37 9.67 0.37 9.01 0.37 c "
                                  + "9.01 6.24 9.01 11.54 9.01 17.78 c 8.32 17.78 7.86 17.78 7.20 17.78 c "
                                  + "7.20 11.92 7.20 6.19 7.20 0.37 c 6.69 0.37 6.25 0.37 5.65 0.37 c "
                                  + "5.65 3.29 5.65 5.79 5.65 8.77 c 2.43 8.63 -0.03 11.59 0.52 14.81 c h B ";

        private static string firstName = " 0 i  12.89 13.65 m 9.12 13.65 l 14.45 8.32 l 0.34 8.32 l 0.34 5.65 l "
                                    + "14.45 5.65 l 9.12 0.31 l 12.89 0.31 l 19.56 6.98 l 12.89 13.65 l h f 0 G "
                                    + "0.59 w 4 M 0 j 0 J []0 d  12.89 13.65 m 9.12 13.65 l 14.45 8.32 l 0.34 8.32 l 0.34 5.65 l "
                                    + "14.45 5.65 l 9.12 0.31 l 12.89 0.31 l 19.56 6.98 l 12.89 13.65 l h S ";

        private static string timerInitialized = " 0 i  19.17 8.42 m 0.61 16.25 l 3.93 8.42 l 0.61 0.59 l "
                                     + "19.17 8.42 l h f 0 G 0.59 w 4 M 0 j 0 J []0 d  19.17 8.42 m 0.61 16.25 l 3.93 8.42 l "
                                     + "0.61 0.59 l 19.17 8.42 l h S ";

        private static string lineHeader = " 0 i 0.59 w 4 M 1 j 0 J []0 d  9.96 18.61 m 12.93 12.60 l 19.56 11.64 l 14.76 6.96 l "
                              + "15.89 0.36 l 9.96 3.47 l 4.04 0.36 l 5.17 6.96 l 0.37 11.64 l 7.00 12.60 l 9.96 18.61 l h B ";

        private static string colorAvailable = " 0 i 0.59 w 4 M 1 j 0 J []0 d  0.42 7.29 m 9.38 19.64 l 18.59 7.29 l 12.75 7.84 l "
                                    + "12.75 0.36 l 6.13 0.36 l 6.13 7.84 l 0.42 7.29 l h B ";
        
        private static string urlInitialized =  " 0 i 0.59 w 4 M 1 j 0 J []0 d 2.93 1.36 m 0.41 16.55 l 15.78 14.20 l "
                                        + "11.25 10.47 l 16.61 5.11 l 11.93 0.43 l 6.57 5.79 l 2.93 1.36 l h B";
        
        [SuppressMessage("Microsoft.Performance", "CA1806:DoNotIgnoreMethodResults")]
        internal override void CreateAppearance()
        {
            // The stream is a Form XObject (FormType 1). Its dictionary holds the resources, the
            // BBox and, once compressed, the filter entry.
            PdfCosStream formStream = new PdfCosStream();
            formStream[PdfNames.Type] = PdfNames.XObject;
            formStream[PdfNames.Subtype] = PdfNames.Form;
            formStream[PdfNames.FormType] = new PdfCosNumber(1.0);

            // The ProcSet array lists only PDF, because the fragments contain only path, colour
            // and graphics-state operators.
            PdfCosArray procSetArray = new PdfCosArray();
            procSetArray.Add(PdfNames.PDF);

            PdfCosDictionary resourceDictionary = new PdfCosDictionary();
            resourceDictionary[PdfNames.ProcSet] = procSetArray;

            string gsCommand = "";

            // An ExtGState is added only for opacities from 0 up to but not including 1. For
            // example, at 0.5 both the stroke (CA) and fill (ca) alpha become 0.5 and the stream
            // begins with "/Opacity gs". At 1.0, or outside that range, there is no ExtGState and
            // the prefix stays empty.
            if (this.Opacity < 1.0 && this.Opacity >= 0.0)
            {
                PdfCosDictionaryContainer ca = new PdfCosDictionaryContainer();
                ca[PdfNames.Type] = PdfNames.ExtGState;
                ca[PdfNames.CA] = new PdfCosNumber(this.Opacity);
                ca[PdfNames.ca] = new PdfCosNumber(this.Opacity);

                PdfCosDictionary gsDictionary = new PdfCosDictionary();
                // The resource key "/Opacity" must match the name used by the gs operator written
                // below. Otherwise the operator would refer to a missing resource.
                gsDictionary["/Opacity"] = ca;

                resourceDictionary[PdfNames.ExtGState] = gsDictionary;

                gsCommand = "/Opacity gs\r\n";
            }

            formStream[PdfNames.Resources] = resourceDictionary;

            double[] bbox;

            // A new double array holds zeros, so only the upper corner is set. The result is the
            // box [0 0 20 20] that the icon coordinates are drawn in.
            bbox = new double[4];
            bbox[2] = 20.0;
            bbox[3] = 20.0;

            formStream[PdfNames.BBox] = new PdfCosArray(bbox);

            // Content is written to a fresh uncompressed block stream first. It is Flate-encoded
            // only after all operators are in.
            formStream.InternalStream = new PdfBlockStream();

            // The graphics-state prefix goes first so the opacity applies to every path painted
            // afterwards. When opacity is not set, an empty string is written.
            PdfSyntaxWriter.WriteText(formStream.InternalStream, gsCommand);

            // doubleBuffer is shared scratch space. GetComponents fills it and returns a
            // colour-space id, which WriteDeviceColor uses to choose the operator for that many
            // components.
            int outlineStrokeSpaceID = this.OutlineColor.GetComponents(doubleBuffer, 0);

            PdfSyntaxWriter.WriteDeviceColor(formStream.InternalStream, doubleBuffer, 0, outlineStrokeSpaceID, true);

            // The outline colour is written with the flag true and the interior colour with false.
            // Both precede the icon path, so its paint operators use them. When /C is absent, no
            // interior colour operator is written.
            if (this.InteriorColor != null)
            {
                int interiorFillSpaceID = this.InteriorColor.GetComponents(doubleBuffer, 0);

                PdfSyntaxWriter.WriteDeviceColor(formStream.InternalStream, doubleBuffer, 0, interiorFillSpaceID, false);
            }

            // An IconName with no matching case writes no path at all. The stream then holds only
            // the opacity and colour operators and draws nothing visible.
            switch (this.IconName)
            {
                case "Check":
                    {
                        PdfSyntaxWriter.WriteText(formStream.InternalStream, categoryCache);
                        break;
                    }
                case "Circle":
                    {
                        PdfSyntaxWriter.WriteText(formStream.InternalStream, pathHeader);
                        break;
                    }
                case "Comment":
                    {
                        PdfSyntaxWriter.WriteText(formStream.InternalStream, urlHandle);
                        break;
                    }
                case "Cross":
                    {
                        PdfSyntaxWriter.WriteText(formStream.InternalStream, managerEnabled);
                        break;
                    }
                case "Help":
                    {
                        PdfSyntaxWriter.WriteText(formStream.InternalStream, currentVersion);
                        break;
                    }
                case "Insert":
                    {
                        PdfSyntaxWriter.WriteText(formStream.InternalStream, nextColor);
                        break;
                    }
                case "Key":
                    {
                        PdfSyntaxWriter.WriteText(formStream.InternalStream, versionAvailable);
                        break;
                    }
                case "NewParagraph":
                    {
                        PdfSyntaxWriter.WriteText(formStream.InternalStream, currentUrl);
                        break;
                    }
                case "Note":
                    {
                        PdfSyntaxWriter.WriteText(formStream.InternalStream, lineCount);
                        break;
                    }
                case "Paragraph":
                    {
                        PdfSyntaxWriter.WriteText(formStream.InternalStream, logInstance);
                        break;
                    }
                case "RightArrow":
                    {
                        PdfSyntaxWriter.WriteText(formStream.InternalStream, firstName);
                        break;
                    }
                case "RightPointer":
                    {
                        PdfSyntaxWriter.WriteText(formStream.InternalStream, timerInitialized);
                        break;
                    }
                case "Star":
                    {
                        PdfSyntaxWriter.WriteText(formStream.InternalStream, lineHeader);
                        break;
                    }
                case "UpArrow":
                    {
                        PdfSyntaxWriter.WriteText(formStream.InternalStream, colorAvailable);
                        break;
                    }
                case "UpLeftArrow":
                    {
                        PdfSyntaxWriter.WriteText(formStream.InternalStream, urlInitialized);
                        break;
                    }
            }

            // Compression replaces the stream's data, and /Filter is set to FlateDecode right
            // after, so readers decode it. These two steps must stay together and in this order.
            formStream.InternalStream = StreamFilters.FlateEncode(formStream.InternalStream);
            formStream[PdfNames.Filter] = PdfNames.FlateDecode;

            PdfCosDictionary dict = new PdfCosDictionary();

            // Only the normal (/N) appearance is provided. Any rollover or down appearances that
            // were in /AP are dropped when this new dictionary replaces it.
            dict[PdfNames.N] = formStream;

            CosDict[PdfNames.AP] = dict;

            // The cached appearance object wraps the same stream stored under /AP, so
            // NormalAppearance returns what was just written.
            appearance = new PdfAnnotationAppearance(formStream);
        }
        #endregion

        #region Properties

        /// <summary>
        /// Gets or sets a value indicating a state for this annotation.
        /// </summary>
        public PdfTextAnnotationState State
        {
            get
            {
                // With neither key present, the result is NoState.
                PdfTextAnnotationState returnValue = PdfTextAnnotationState.NoState;

                // The state model is read first to give a default when /State is missing or not
                // recognised. A "Review" model gives None, and a "Marked" model gives Unmarked.
                string stateModel = CosDict.GetKeyValueAsString("/StateModel", "");

                switch (stateModel)
                {
                    case "Review" :
                        returnValue = PdfTextAnnotationState.None;
                        break;
                    case "Marked":
                        returnValue = PdfTextAnnotationState.Unmarked;
                        break;
                }

                // A recognised /State value overrides that default. For example, StateModel
                // "Marked" with no /State gives Unmarked, while StateModel "Review" with State
                // "Accepted" gives Accepted.
                string state = CosDict.GetKeyValueAsString("/State", "");

                switch (state)
                {
                    case "NoState":
                        returnValue = PdfTextAnnotationState.NoState;
                        break;
                    case "Marked":
                        returnValue = PdfTextAnnotationState.Marked;
                        break;
                    case "Unmarked":
                        returnValue = PdfTextAnnotationState.Unmarked;
                        break;
                    case "Accepted":
                        returnValue = PdfTextAnnotationState.Accepted;
                        break;
                    case "Rejected":
                        returnValue = PdfTextAnnotationState.Rejected;
                        break;
                    case "Cancelled":
                        returnValue = PdfTextAnnotationState.Cancelled;
                        break;
                    case "Completed":
                        returnValue = PdfTextAnnotationState.Completed;
                        break;
                    case "None":
                        returnValue = PdfTextAnnotationState.None;
                        break;
                }

                return returnValue;
            } 
            set 
            {
                // Assigning the value the getter already reports changes nothing, so no dictionary
                // keys are touched.
                if (value != this.State)
                {
                    // NoState removes both keys instead of writing them. This matches the getter,
                    // which reports NoState when both keys are absent.
                    if (value == PdfTextAnnotationState.NoState)
                    {
                        CosDict[PdfNames.State] = null;
                        CosDict[PdfNames.StateModel] = null;
                        return;
                    }

                    // The enum member name is written as the /State value, so it has to equal one
                    // of the strings that the getter's switch recognises.
                    CosDict[PdfNames.State] = new PdfCosString(value.ToString());

                    // Marked and Unmarked belong to the "Marked" model, and every other state is
                    // stored under "Review". The getter uses this split to restore a default when
                    // /State cannot be read.
                    if ((value == PdfTextAnnotationState.Marked) || (value == PdfTextAnnotationState.Unmarked))
                    {
                        CosDict[PdfNames.StateModel] = new PdfCosString("Marked");
                    }
                    else
                    {
                        CosDict[PdfNames.StateModel] = new PdfCosString("Review");
                    }
                }
            }
        }

        /// <summary>
        /// Gets or sets an icon name for this annotation
        /// </summary>
        public string IconName
        {
            get 
            {
                // The stored name includes its leading slash, which Substring(1) strips before
                // unescaping. When /Name is missing, the default "/" becomes the empty string.
                string returnValue = CosDict.GetKeyValueAsString("/Name", "/").Substring(1);

                return PdfSyntax.UnescapeName(returnValue);
            }
            set 
            {
                // Null and empty names are both rejected, because the setter always writes a name
                // object.
                if ((value == null) || (value == ""))
                {
                    throw new ArgumentNullException("Name");
                }

                // Setting the current name again does nothing, so the appearance is not rebuilt
                // needlessly.
                if (value != this.IconName)
                {
                    // Names accepted by ShowTemplate are stored unescaped and trigger a rebuild,
                    // which picks the matching fragment if the switch knows the name. Other names
                    // are stored escaped and leave the existing appearance stream unchanged.
                    if (PdfTextAnnotationName.ShowTemplate(value))
                    {
                        CosDict[PdfNames.Name] = new PdfCosName("/" + value);
                        CreateAppearance();
                    }
                    else
                    {
                        CosDict[PdfNames.Name] = new PdfCosName("/" + PdfSyntax.EscapeName(value));
                    }
                }
            }
        }

        /// <summary>
        /// Gets or sets an interior fill color for this annotation.
        /// </summary>
        public PdfColor InteriorColor
        {
            get 
            {
                // InteriorColor returns null when /C is absent or is not an array. The same
                // happens for an array whose length is not 1, 3 or 4.
                PdfColor returnValue = null;

                PdfCosArray colorArray = CosDict[PdfNames.C] as PdfCosArray;

                if (colorArray != null)
                {
                    double[] array = colorArray.ReadArrayData();

                    // The number of components selects the colour space: 1 for gray, 3 for RGB and
                    // 4 for CMYK.
                    switch(array.Length)
                    {
                        case 1:
                            {
                                returnValue = new PdfGrayColor(array[0]);
                                break;
                            }
                        case 3:
                            {
                                // RGB components in the 0 to 1 range are scaled to bytes with
                                // rounding. For example, 0.5 becomes 255 × 0.5 + 0.5 = 128.0,
                                // which is 128.
                                returnValue = new PdfRgbColor((byte) (255 * array[0] + 0.5), (byte) (255 * array[1] + 0.5), (byte) (255 * array[2] + 0.5));
                                break;
                            }
                        case 4:
                            {
                                returnValue = new PdfCmykColor(array[0], array[1], array[2], array[3]);
                                break;
                            }
                    }
                }

                return returnValue;
            } 
            set 
            {
                if (value != null)
                {
                    // Only device gray, RGB and CMYK are accepted, because the getter can rebuild
                    // only those three from a plain component array.
                    if ((value.ColorSpace.Type != PdfColorSpaceType.Gray) && (value.ColorSpace.Type != PdfColorSpaceType.Rgb) && (value.ColorSpace.Type != PdfColorSpaceType.Cmyk))
                    {
                        throw new ArgumentOutOfRangeException("InteriorColor", "InteriorColor must be Gray, RGB or CMYK.");
                    }
                    double[] components = value.Components;
                    CosDict[PdfNames.C] = new PdfCosArray(components);
                }
                else
                {
                    // A null colour removes /C. The next appearance then writes no interior colour
                    // operator.
                    CosDict[PdfNames.C] = null;
                }
                // The appearance is rebuilt for both a set colour and a cleared one, so the icon
                // always reflects the new interior colour.
                this.CreateAppearance();
            }
        }

        /// <summary>
        /// Gets or sets an outline stroke color for this annotation.
        /// </summary>
        public PdfColor OutlineColor
        {
            get 
            {
                // Black is the default when the outline key is missing or its array length is not
                // 1, 3 or 4. That is why OutlineColor never returns null.
                PdfColor returnValue = new PdfRgbColor(0, 0, 0);

                // The outline colour is kept under the custom key "/XFPDF:OC", not under a
                // standard annotation entry. It is decoded the same way as /C.
                PdfCosArray colorArray = CosDict["/XFPDF:OC"] as PdfCosArray;

                if (colorArray != null)
                {
                    double[] array = colorArray.ReadArrayData();

                    switch(array.Length)
                    {
                        case 1:
                            {
                                returnValue = new PdfGrayColor(array[0]);
                                break;
                            }
                        case 3:
                            {
                                returnValue = new PdfRgbColor((byte) (255 * array[0] + 0.5), (byte) (255 * array[1] + 0.5), (byte) (255 * array[2] + 0.5));
                                break;
                            }
                        case 4:
                            {
                                returnValue = new PdfCmykColor(array[0], array[1], array[2], array[3]);
                                break;
                            }
                    }
                }

                return returnValue;
            } 
            set 
            {
                // Unlike InteriorColor, the outline cannot be cleared, because CreateAppearance
                // always writes an outline colour.
                if (value == null)
                {
                    throw new ArgumentNullException("OutlineColor");
                }
                else
                {
                    if ((value.ColorSpace.Type != PdfColorSpaceType.Gray) && (value.ColorSpace.Type != PdfColorSpaceType.Rgb) && (value.ColorSpace.Type != PdfColorSpaceType.Cmyk))
                    {
                        throw new ArgumentOutOfRangeException("OutlineColor", "OutlineColor must be Gray, RGB or CMYK.");
                    }
                    double[] components = value.Components;
                    CosDict["/XFPDF:OC"] = new PdfCosArray(components);
                }
                // This rebuild runs only after the new value has been validated and stored. A
                // rejected colour throws before this point and leaves the appearance untouched.
                this.CreateAppearance();
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether this annotation should be initially displayed open.
        /// </summary>
        public bool Open
        {
            get
            {
                // When the /Open entry is missing, the annotation reads as closed.
                return CosDict.GetKeyValueAsBool("/Open", false);
            }
            set
            {
                CosDict[PdfNames.Open] = new PdfCosBoolean(value);
            }
        }

        /// <summary>
        /// Gets or sets an appearance for this annotation in normal viewing state.
        /// </summary>
        public override PdfAnnotationAppearance NormalAppearance
		{
			get
			{
				return appearance;
			}
			set
			{
				// Assigning the same appearance object again is ignored, so /AP and the rectangle
				// stay unchanged.
				if (appearance != value)
				{
                    appearance = value;

                    // A supplied appearance replaces /AP with a dictionary whose /N is that
                    // appearance's content stream. It does not go through CreateAppearance.
                    if (appearance != null)
                    {
                        PdfCosDictionary dict = new PdfCosDictionary();

                        dict[PdfNames.N] = appearance.ContentStreamContainer;

                        CosDict[PdfNames.AP] = dict;

                        // The flag is cleared because the appearance no longer comes from the
                        // built-in icon fragments.
                        isStandardAppearance = false;

                        // The Width and Height of the returned rectangle are changed directly,
                        // because assigning VisualRectangle on this class throws.
                        PdfVisualRectangle visibleRect = VisualRectangle;

                        if (visibleRect != null)
                        {
                            // The rectangle takes the size of the supplied appearance, so it no
                            // longer necessarily matches the default 20 by 20.
                            visibleRect.Width = appearance.Width;
                            visibleRect.Height = appearance.Height;

                            // /Rect is rewritten only when the annotation is attached to a page,
                            // because PageHelper needs the page to convert the visual rectangle to
                            // page coordinates.
                            if (page != null)
                            {
                                PdfStandardRectangle newVisibleRect = PageHelper.VisualToPage(visibleRect, page);

                                CosDict[PdfNames.Rect] = newVisibleRect.CosArray;
                            }
                        }
                    }
                    else
                    {
                        // Setting null removes /AP but leaves /Rect as it was.
                        CosDict[PdfNames.AP] = null;
                    }
				}
			}
		}

        /// <summary>
        /// Gets or sets a location for this annotation.
        /// </summary>
        public PdfPoint Location
        {
            get 
            {
                // Location is the visual top-left corner. It is null when there is no visual
                // rectangle to read.
                PdfVisualRectangle rect = VisualRectangle;

                if (rect != null)
                {
                    return new PdfPoint(VisualRectangle.Left, VisualRectangle.Top);
                }
                return null;
            }
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException("Location");
                }

                // The base property is used here because this class's VisualRectangle setter
                // always throws. The size is fixed at 20 by 20 to match the icon BBox.
                base.VisualRectangle = new PdfVisualRectangle(value.X, value.Y, 20.0, 20.0);
            }
        }

        /// <summary>
        /// For internal use only
        /// </summary>
        public override PdfVisualRectangle VisualRectangle
        {
            get 
            {
                return base.VisualRectangle;
            }
            set
            {
                // Text annotations have a fixed icon size, so arbitrary rectangles are refused.
                // The Location setter and the NormalAppearance setter change the rectangle through
                // the base property or by adjusting the returned rectangle instead.
                throw new InvalidOperationException("VisualRectangle property cannot be set for text annotations, use the Location property instead.");
            }
        }
		#endregion Properties
    }
}
