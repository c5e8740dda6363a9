/*
 * Rewrites the content of a page, form XObject or tiling pattern by parsing it one operator at a
 * time, passing each operator through an overridable transform and writing the result into a new
 * stream that replaces the old content. ListAspect handles one container: it pushes a fresh output
 * buffer, hands this instance to a PageTransformParser, then pops the buffer and stores it back.
 * OrderContext writes one operator's output into the buffer on top of the stack. When a form or
 * tiling pattern is used, OrderContext recurses through ListNestedAspect so that nested content is
 * rewritten into its own buffer. A static helper widens image samples to 8 bits.
 */
using System.Collections.Generic;
using Mivoza.Pdf.Content;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics.Operators;
using Mivoza.Pdf.Pcl;
using Mivoza.Pdf.Graphics;

namespace Mivoza.Pdf.Transforms
{
    /// <summary>
    /// The PdfPageTransform class.
    /// </summary>
    public class PdfPageTransform
    {
        #region Protected Fields

        /// <summary>
        /// The current context.
        /// </summary>
        protected PdfContentStreamContainer context;

        /// <summary>
        /// The current output operators.
        /// </summary>
        protected List<PdfContentStreamOperator> outputOperators;

        /// <summary>
        /// The current transformed streams.
        /// </summary>
        protected Stack<PdfBlockStream> transformedStreams;

        /// <summary>
        /// The current work buffer.
        /// </summary>
        protected byte[] workBuffer;

        #endregion

        /// <summary>
        /// Containers of the forms and patterns now being rewritten, outermost first; one already
        /// present is skipped, so a form or pattern that refers back to itself does not recurse
        /// without end.
        /// </summary>
        private readonly List<object> nestedStreams = new List<object>();

        #region Constructors

        /// <summary>
        /// Initializes a new instance of the PdfPageTransform class.
        /// </summary>
        public PdfPageTransform()
        {
            // One buffer per container being rewritten; a nested call pushes above the caller's
            // buffer, so their outputs never mix.
            this.transformedStreams = new Stack<PdfBlockStream>();
            // 4096 bytes.
            this.workBuffer = new byte[1024 * 4];
        }

        #endregion

        /// <summary>
        /// Gets the context.
        /// </summary>
        /// <value>The context.</value>

        public PdfContentStreamContainer Context
        {
            get
            {
                return this.context;
            }
            internal set
            {
                this.context = value;
            }
        }

        /// <summary>
        /// Lists the aspect.
        /// </summary>
        internal virtual void ListAspect()
        {
            // This buffer stays on top while this container's operators are written and is popped
            // once parsing ends.
            transformedStreams.Push(new PdfBlockStream());
            // A new list on every call; after a nested call returns, the caller keeps using the
            // nested list, which OrderContext clears after each operator.
            this.outputOperators = new List<PdfContentStreamOperator>();
            // Setup here and CleanUp at the end run for every container, nested ones included.
            this.Setup();
            PdfCosArray contents = this.context.ContentStreamContainer[PdfNames.Contents] as PdfCosArray;
            // Without a Contents array, the container itself is taken as the only stream to parse,
            // as for a form or pattern stream.
            if (contents == null)
            {
                contents = new PdfCosArray();
                contents.Add(this.Context.ContentStreamContainer);
            }
            PageTransformParser aParser;
            int index;
            PdfCosStream item;

            if (contents != null)
            {
                aParser = new PageTransformParser(this);
                aParser.Context = this.context;
                for (index = 0; index < contents.Length; index++)
                {
                    item = contents[index] as PdfCosStream;
                    if (item != null)
                    {
                        // The streams are parsed in order, so the operators of all of them land in
                        // one output buffer.
                        aParser.ParseContent(item.DecodedStream, false, false);
                    }
                }

                aParser.HandleEndParsing();
            }

            PdfBlockStream newStream = transformedStreams.Pop();
            PdfCosName filter = null;
            // Output of 16 bytes or less stays uncompressed with no filter; for example, a 10-byte
            // result is stored raw and Filter is set to null.
            if (newStream.Length > 16)
            {
                newStream = StreamFilters.FlateEncode(newStream);
                filter = PdfNames.FlateDecode;
            }

            // A container with a Contents entry gets one new stream in place of what was there,
            // whether a single stream or an array; the context is then treated as a PdfPage for
            // ConnectPackage.
            if (this.context.ContentStreamContainer[PdfNames.Contents] != null)
            {
                PdfCosStream cosStream = new PdfCosStream();
                cosStream[PdfNames.Filter] = filter;
                cosStream.InternalStream = newStream;
                this.context.ContentStreamContainer[PdfNames.Contents] = cosStream;

                (this.context as PdfPage).ConnectPackage();
            }
            else
            {
                (this.context.ContentStreamContainer as PdfCosStream).InternalStream = newStream;
                // Otherwise the container is itself the stream: its data is replaced in place, and
                // DecodeParms is cleared because the old parameters belonged to the old encoding.
                this.context.ContentStreamContainer[PdfNames.Filter] = filter;
                this.context.ContentStreamContainer[PdfNames.DecodeParms] = null;
            }
            this.CleanUp();
        }

        /// <summary>
        /// Orders the context.
        /// </summary>
        /// <param name="op">The op.</param>
        internal void OrderContext(PdfContentStreamOperator op)
        {
            // During recursion this is the nested container, so the operator resolves resources
            // against the form or pattern.
            op.Context = this.context;
            this.TransformOperator(op, this.outputOperators);
            PdfBlockStream stream = transformedStreams.Peek();
            foreach (var item in this.outputOperators)
            {
                item.WriteTo(stream);
                // Each written operator ends with a line feed so adjacent operators stay
                // separated.
                stream.WriteByte(0x0a);
            }
            PdfDisplayFormXObjectOperator xobjectOp = op as PdfDisplayFormXObjectOperator;
            PdfContentStreamContainer oldContext;

            // A form is rewritten only if the transform kept some output for its Do operator; an
            // operator dropped entirely leaves the form untouched.
            if (xobjectOp != null && this.outputOperators.Count > 0)
            {
                this.outputOperators.Clear();

                this.ListNestedAspect(xobjectOp.FormXObject);
            }

            PdfSetStrokeColorNOperator changeStrokeColorOperator = op as PdfSetStrokeColorNOperator;

            // Applies only when the transform passed this very operator object through and it
            // names a pattern; non-tiling patterns fail the cast below and are left unchanged.
            if (changeStrokeColorOperator != null && this.outputOperators.IndexOf(changeStrokeColorOperator) != -1 && changeStrokeColorOperator.PatternID != null)
            {
                PdfCosDictionary pattern = null;
                PdfTilingPattern patternNode = null;
                pattern = this.context.GetPatternResource(changeStrokeColorOperator.PatternID);
                patternNode = PdfPattern.CreateFromCosDictionary(pattern) as PdfTilingPattern;
                if (patternNode != null)
                {
                    this.outputOperators.Clear();

                    this.ListNestedAspect(patternNode.PatternContainer as PdfContentStreamContainer);
                }
            }

            PdfSetFillColorNOperator changeFillColorOperator = op as PdfSetFillColorNOperator;
            // Same rule as the stroke case above, for fill colour.
            if (changeFillColorOperator != null && this.outputOperators.IndexOf(changeFillColorOperator) != -1 && changeFillColorOperator.PatternID != null)
            {
                PdfCosDictionary pattern = null;
                PdfTilingPattern patternNode = null;
                pattern = this.context.GetPatternResource(changeFillColorOperator.PatternID);
                patternNode = PdfPattern.CreateFromCosDictionary(pattern) as PdfTilingPattern;
                if (patternNode != null)
                {
                    this.outputOperators.Clear();

                    this.ListNestedAspect(patternNode.PatternContainer as PdfContentStreamContainer);
                }
            }

            // Leaves the list empty for the next operator.
            this.outputOperators.Clear();
        }

        private void ListNestedAspect(PdfContentStreamContainer nested)
        {
            // The container's dictionary is the key, so the same form reached through different
            // operators is recognized.
            object key = nested == null ? null : (object)nested.ContentStreamContainer;
            if (key != null && this.nestedStreams.Contains(key))
            {
                return;
            }

            // Context and key are restored in the finally block, so the caller's state is
            // unchanged even if the nested rewrite throws.
            PdfContentStreamContainer oldContext = this.context;
            this.nestedStreams.Add(key);
            try
            {
                this.context = nested;
                this.ListAspect();
            }
            finally
            {
                // Removes the entry added above; nested calls add and remove in last-in, first-out
                // order.
                this.nestedStreams.RemoveAt(this.nestedStreams.Count - 1);
                this.context = oldContext;
            }
        }

        /// <summary>
        /// Widens the samples of a decoded image at 1, 2, 4 or 16 bits per component to one byte
        /// each, scaled from 0..maxValue to 0..255, so that the image conversions, which read 8-bit
        /// samples, read it too. Each row starts on a byte boundary, so each gets a reader of its own.
        /// </summary>
        internal static void WidenSamplesTo8Bits(PdfVisualImage image)
        {
            int bpc = image.BitsPerComponent;
            // 8-bit images are already in the target layout and are left unchanged.
            if (bpc == 8)
            {
                return;
            }

            // For example, with 4 bits maxValue is 15 and a sample of 10 becomes 10*255/15 = 170;
            // with 1 bit, 1 maps to 255; with 16 bits, 65535*255 still fits in an int.
            int maxValue = (1 << bpc) - 1;
            // Width times components; for example, 10 RGB pixels give 30 samples per row.
            int rowSamples = image.Width * image.ColorSpace.ColorComponentCount;
            PdfBlockStream samples = new PdfBlockStream();
            for (int row = 0; row < image.Height; row++)
            {
                BitStreamReader reader = new BitStreamReader(image.ImageStream);
                for (int i = 0; i < rowSamples; i++)
                {
                    samples.WriteByte((byte)((reader.ReadBits(bpc) & maxValue) * 255 / maxValue));
                }
            }

            // Rewound so later readers start at the first sample.
            samples.Position = 0;
            image.ImageStream = samples;
            image.BitsPerComponent = 8;
        }

        /// <summary>
        /// Transforms the operator.
        /// </summary>
        /// <param name="input">The input.</param>
        /// <param name="output">The output.</param>
        protected virtual void TransformOperator(PdfContentStreamOperator input, List<PdfContentStreamOperator> output)
        {
            // The default passes each operator through unchanged; overrides may drop it, replace
            // it or add several operators to output.
            output.Add(input);
        }

        /// <summary>
        /// Setups this instance.
        /// </summary>
        protected virtual void Setup()
        {
        }

        /// <summary>
        /// Cleans up.
        /// </summary>
        protected virtual void CleanUp()
        {
        }
    }
}
