using System.Collections.Generic;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics.Operators;
using Mivoza.Pdf.Transforms;

namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// Represents a page transform that collects all page content operators and keeps only form XObject display operators in the output.
    /// </summary>
    internal class FormXObjectFilterTransform : PdfPageTransform
    {
        /// <summary>
        /// Collects every operator seen, in order, including those that are dropped from the
        /// output.
        /// </summary>
        PdfContentStreamOperatorCollection operators;

        internal FormXObjectFilterTransform()
        {
            operators = new PdfContentStreamOperatorCollection();
        }

        internal PdfContentStreamOperatorCollection DisposeLine
        {
            get
            {
                return operators;
            }
        }

        /// <summary>
        /// Sets up a fresh output stream and operator list, then runs the parser over each stream
        /// in Contents.
        /// </summary>
        internal override void ListAspect()
        {
            transformedStreams.Push(new PdfBlockStream());

            outputOperators = new List<PdfContentStreamOperator>();

            Setup();

            // Contents may be an array of content streams or a single stream. When it is
            // absent, no operators are collected.
            PdfCosArray a = context.ContentStreamContainer[PdfNames.Contents] as PdfCosArray;
            PdfCosStream single = context.ContentStreamContainer[PdfNames.Contents] as PdfCosStream;

            if (a != null)
            {
                PageTransformParser cleaner = new PageTransformParser(this);

                cleaner.Context = context;

                for (int i = 0; i < a.Length; i++)
                {
                    // Array entries that are not streams are skipped.
                    PdfCosStream stm = a[i] as PdfCosStream;

                    if (stm != null)
                    {
                        cleaner.ParseContent(stm.DecodedStream, false, false);
                    }
                }

                cleaner.HandleEndParsing();
            }
            else if (single != null)
            {
                PageTransformParser cleaner = new PageTransformParser(this);

                cleaner.Context = context;

                cleaner.ParseContent(single.DecodedStream, false, false);

                cleaner.HandleEndParsing();
            }

            CleanUp();
        }

        protected override void TransformOperator(PdfContentStreamOperator input, List<PdfContentStreamOperator> output)
        {
            // Only form XObject display operators reach the output. All other operators are kept
            // only in the collection.
            operators.Add(input);

            PdfDisplayFormXObjectOperator displayOp = input as PdfDisplayFormXObjectOperator;

            if (displayOp != null)
            {
                output.Add(displayOp);
            }
        }
    }
}
