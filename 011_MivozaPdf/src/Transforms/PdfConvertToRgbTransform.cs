/*
 * Rewrites page content so that colours are given in DeviceRGB. Each operator passes through
 * TransformOperator, which keeps stacks of the current stroke and fill colour spaces in step with
 * q and Q. It converts colour operands to RGB through ConvertToRgb, which writes components of 0
 * to 255 into the inherited workBuffer that are then scaled to 0 to 1. Named colour spaces are
 * looked up in the resources of the container being processed and cached per container. Inline
 * images and image XObjects are converted through ConvertImage. Setup and CleanUp bracket each
 * stream: a top-level stream resets the stacks, and a nested one pushes an entry that CleanUp
 * later pops.
 */
using System.Collections.Generic;
using Mivoza.Pdf.Content;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Graphics.Operators;
using Mivoza.Pdf.Imaging;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Transforms
{
	/// <summary>
	/// Represents a simple transform for page content that replaces all colorspaces in page content with Device RGB colorspace.
	/// </summary>
	public class PdfConvertToRgbTransform : PdfPageTransform
	{
		/// <summary>
		/// Stack of fill colour spaces whose last entry is the current one. It starts with gray
		/// because the initial graphics state colour space is DeviceGray.
		/// </summary>
		List<PdfColorSpace> fillColorSpace;
		List<PdfColorSpace> strokeColorSpace;
		/// <summary>
		/// Keyed by container because the same resource name can mean different colour spaces in
		/// different resource dictionaries. Within one container, each name is parsed only once.
		/// </summary>
		Dictionary<PdfContentStreamContainer, Dictionary<PdfCosName, PdfColorSpace>> colorSpaceCache;
		/// <summary>
		/// Set again by Setup for every top-level stream, and cleared after the first operator of
		/// that stream.
		/// </summary>
		bool writeInitialColors;

		/// <summary>
		/// Creates new instance of PdfConvertToRGBTransform class.
		/// </summary>
		public PdfConvertToRgbTransform()
		{
			// Each stack must hold at least one entry, because every colour branch reads or
			// replaces the last element.
			strokeColorSpace = new List<PdfColorSpace>();
			strokeColorSpace.Add(new PdfGrayColorSpace());

			fillColorSpace = new List<PdfColorSpace>();
			fillColorSpace.Add(new PdfGrayColorSpace());

			colorSpaceCache = new Dictionary<PdfContentStreamContainer, Dictionary<PdfCosName, PdfColorSpace>>();

			writeInitialColors = true;
		}

		protected override void TransformOperator(PdfContentStreamOperator input, List<PdfContentStreamOperator> output)
		{
			// The four initial operators are written once a page, ahead of its first operator, so
			// DeviceRGB black is set explicitly from the start of the rewritten content.
			if (writeInitialColors)
			{
				PdfSetStrokeColorSpaceOperator setStrokeColorSpace = new PdfSetStrokeColorSpaceOperator(PdfNames.DeviceRGB);
				output.Add(setStrokeColorSpace);

				PdfSetStrokeColorOperator setStrokeColor = new PdfSetStrokeColorOperator(new double[] { 0.0, 0.0, 0.0 });
				output.Add(setStrokeColor);

				PdfSetFillColorSpaceOperator setFillColorSpace = new PdfSetFillColorSpaceOperator(PdfNames.DeviceRGB);
				output.Add(setFillColorSpace);

				PdfSetFillColorOperator setFillColor = new PdfSetFillColorOperator(new double[] { 0.0, 0.0, 0.0 });
				output.Add(setFillColor);

				writeInitialColors = false;
			}

			// q duplicates the top of both stacks, and Q pops it, so after Q the colour spaces
			// active before the matching q are current again.
			if (input.Type == PdfContentStreamOperatorType.SaveGraphicsState)
			{
				strokeColorSpace.Add(strokeColorSpace[strokeColorSpace.Count - 1]);
				fillColorSpace.Add(fillColorSpace[fillColorSpace.Count - 1]);
			}
			else if (input.Type == PdfContentStreamOperatorType.RestoreGraphicsState)
			{
				strokeColorSpace.RemoveAt(strokeColorSpace.Count - 1);
				fillColorSpace.RemoveAt(fillColorSpace.Count - 1);
			}
			else if (input.Type == PdfContentStreamOperatorType.SetStrokeColorSpace || input.Type == PdfContentStreamOperatorType.SetFillColorSpace)
			{
				PdfColorSpace csobj = null;
				PdfCosName cScobjName = null;

				// The operator is either the stroke or the fill variant, so when the stroke cast
				// fails the fill cast is used to read the colour space name.
				PdfSetStrokeColorSpaceOperator scs = input as PdfSetStrokeColorSpaceOperator;
				PdfSetFillColorSpaceOperator fcs;

				if (scs != null)
				{
					cScobjName = scs.ColorSpaceID;
				}
				else
				{
					fcs = input as PdfSetFillColorSpaceOperator;
					cScobjName = fcs.ColorSpaceID;
				}

				if (!colorSpaceCache.ContainsKey(this.Context))
				{
					colorSpaceCache[this.Context] = new Dictionary<PdfCosName, PdfColorSpace>();
				}

				Dictionary<PdfCosName, PdfColorSpace> intialized = colorSpaceCache[this.Context];

				// Lookup order is the cache first, then the three device families created directly
				// from their name, then the ColorSpace dictionary of the container's resources. If
				// none yields a colour space, csobj stays null, and both the operator and the
				// stacks are left unchanged.
				if (intialized.ContainsKey(cScobjName))
				{
					csobj = intialized[cScobjName];
				}
				else if (cScobjName.Value == "/DeviceRGB" || cScobjName.Value == "/DeviceCMYK" ||
					 cScobjName.Value == "/DeviceGray")
				{
					csobj = PdfColorSpace.CreateFromCosColorSpace(cScobjName);
				}
				else
				{
					PdfCosDictionary resDict = this.Context.ContentStreamContainer[PdfNames.Resources] as PdfCosDictionary;
					if (resDict != null)
					{
						PdfCosDictionary colDict = resDict[PdfNames.ColorSpace] as PdfCosDictionary;
						if (colDict != null)
						{
							PdfCosObject cScobj = colDict[cScobjName];
							if (cScobj != null)
							{
								csobj = PdfColorSpace.CreateFromCosColorSpace(cScobj);
							}
						}
					}
				}

				if (csobj != null)
				{
					// An Indexed space is prepared here, before it is cached and used to convert
					// later operands.
					if (csobj.Type == PdfColorSpaceType.Indexed)
					{
						csobj.Init();
					}

					// The stack keeps the original space so that later SC or SCN operands are
					// converted from it, while the emitted operator is switched to DeviceRGB. A
					// Pattern space is emitted unchanged because its operands name a pattern
					// rather than colour components.
					if (input.Type == PdfContentStreamOperatorType.SetStrokeColorSpace)
					{
						strokeColorSpace[strokeColorSpace.Count - 1] = csobj;

						if (csobj.Type != PdfColorSpaceType.Pattern)
						{
							input = new PdfSetStrokeColorSpaceOperator(PdfNames.DeviceRGB);
						}
					}
					else
					{
						fillColorSpace[fillColorSpace.Count - 1] = csobj;

						if (csobj.Type != PdfColorSpaceType.Pattern)
						{
							input = new PdfSetFillColorSpaceOperator(PdfNames.DeviceRGB);
						}
					}

					// Only a colour space that was actually resolved is cached, so a missing name
					// is looked up again the next time it appears.
					intialized[cScobjName] = csobj;
				}
			}
			else if (input.Type == PdfContentStreamOperatorType.SetStrokeColor)
			{
				// Operands are converted only when the current space is not RGB. For example, if
				// ConvertToRgb leaves 0, 128 and 255 in workBuffer, the new operands are 0, about
				// 0.502 and 1.0.
				if (strokeColorSpace[strokeColorSpace.Count - 1].Type != PdfColorSpaceType.Rgb)
				{
					PdfSetStrokeColorOperator scolor = input as PdfSetStrokeColorOperator;
					strokeColorSpace[strokeColorSpace.Count - 1].ConvertToRgb(scolor.ColorComponents, 0, workBuffer, 0);

					double[] colorComp = new double[3];

					for (int i = 0; i < 3; i++)
					{
						colorComp[i] = workBuffer[i] / 255.0d;
					}

					input = new PdfSetStrokeColorOperator(colorComp);
				}
			}
			else if (input.Type == PdfContentStreamOperatorType.SetFillColor)
			{
				if (fillColorSpace[fillColorSpace.Count - 1].Type != PdfColorSpaceType.Rgb)
				{
					PdfSetFillColorOperator fcolor = input as PdfSetFillColorOperator;
					fillColorSpace[fillColorSpace.Count - 1].ConvertToRgb(fcolor.ColorComponents, 0, workBuffer, 0);

					double[] colorComp = new double[3];

					for (int i = 0; i < 3; i++)
					{
						colorComp[i] = workBuffer[i] / 255.0d;
					}

					input = new PdfSetFillColorOperator(colorComp);
				}
			}
			else if (input.Type == PdfContentStreamOperatorType.SetStrokeColorN)
			{
				// SCN under a Pattern space is left unchanged because its operands include a
				// pattern name. Other SCN operators are emitted as plain SC, because the colour
				// space operator was already rewritten to DeviceRGB.
				if (strokeColorSpace[strokeColorSpace.Count - 1].Type != PdfColorSpaceType.Rgb &&
					strokeColorSpace[strokeColorSpace.Count - 1].Type != PdfColorSpaceType.Pattern)
				{
					PdfSetStrokeColorNOperator scolorn = input as PdfSetStrokeColorNOperator;
					strokeColorSpace[strokeColorSpace.Count - 1].ConvertToRgb(scolorn.ColorComponents, 0, workBuffer, 0);

					double[] colorComp = new double[3];

					for (int i = 0; i < 3; i++)
					{
						colorComp[i] = workBuffer[i] / 255.0d;
					}

					input = new PdfSetStrokeColorOperator(colorComp);
				}
			}
			else if (input.Type == PdfContentStreamOperatorType.SetFillColorN)
			{
				if (fillColorSpace[fillColorSpace.Count - 1].Type != PdfColorSpaceType.Pattern && fillColorSpace[fillColorSpace.Count - 1].Type != PdfColorSpaceType.Rgb)
				{
					PdfSetFillColorNOperator fcolorn = input as PdfSetFillColorNOperator;
					fillColorSpace[fillColorSpace.Count - 1].ConvertToRgb(fcolorn.ColorComponents, 0, workBuffer, 0);

					double[] colorComp = new double[3];

					for (int i = 0; i < 3; i++)
					{
						colorComp[i] = workBuffer[i] / 255.0d;
					}

					input = new PdfSetFillColorOperator(colorComp);
				}
			}
			else if (input.Type == PdfContentStreamOperatorType.SetGrayStroke)
			{
				// Gray becomes an equal RGB triple, so 0.5 G is emitted as 0.5 0.5 0.5 RG. The
				// stack records gray so that a later SC with one operand is still converted from
				// gray.
				PdfSetGrayStrokeOperator gstroke = input as PdfSetGrayStrokeOperator;
				strokeColorSpace[strokeColorSpace.Count - 1] = new PdfGrayColorSpace();
				input = new PdfSetRgbStrokeOperator(gstroke.G, gstroke.G, gstroke.G);
			}
			else if (input.Type == PdfContentStreamOperatorType.SetGrayFill)
			{
				PdfSetGrayFillOperator gFill = input as PdfSetGrayFillOperator;
				fillColorSpace[fillColorSpace.Count - 1] = new PdfGrayColorSpace();
				input = new PdfSetRgbFillOperator(gFill.G, gFill.G, gFill.G);
			}
			else if (input.Type == PdfContentStreamOperatorType.SetCmykStroke)
			{
				PdfSetCmykStrokeOperator cmykStroke = input as PdfSetCmykStrokeOperator;
				// The four K-family operands are packed into an array, because ConvertToRgb takes
				// a component array.
				double[] cmyk = new double[] { cmykStroke.C, cmykStroke.M, cmykStroke.Y, cmykStroke.K };
				PdfCmykColorSpace colorSpace = new PdfCmykColorSpace();
				colorSpace.ConvertToRgb(cmyk, 0, workBuffer, 0);

				double[] colorComp = new double[3];

				for (int i = 0; i < 3; i++)
				{
					colorComp[i] = workBuffer[i] / 255.0d;
				}
				strokeColorSpace[strokeColorSpace.Count - 1] = colorSpace;
				input = new PdfSetRgbStrokeOperator(colorComp[0], colorComp[1], colorComp[2]);
			}
			else if (input.Type == PdfContentStreamOperatorType.SetCmykFill)
			{
				PdfSetCmykFillOperator cmykFill = input as PdfSetCmykFillOperator;
				double[] cmyk = new double[] { cmykFill.C, cmykFill.M, cmykFill.Y, cmykFill.K };
				PdfCmykColorSpace colorSpace = new PdfCmykColorSpace();
				colorSpace.ConvertToRgb(cmyk, 0, workBuffer, 0);

				double[] colorComp = new double[3];

				for (int i = 0; i < 3; i++)
				{
					colorComp[i] = workBuffer[i] / 255.0d;
				}
				fillColorSpace[fillColorSpace.Count - 1] = colorSpace;
				input = new PdfSetRgbFillOperator(colorComp[0], colorComp[1], colorComp[2]);
			}
			else if (input.Type == PdfContentStreamOperatorType.SetRgbStroke)
			{
				// RG and rg operands are already RGB, so only the tracked space changes, which
				// stops later SC operands from being converted.
				strokeColorSpace[strokeColorSpace.Count - 1] = new PdfRgbColorSpace();
			}
			else if (input.Type == PdfContentStreamOperatorType.SetRgbFill)
			{
				fillColorSpace[fillColorSpace.Count - 1] = new PdfRgbColorSpace();
			}
			else if (input.Type == PdfContentStreamOperatorType.BeginImageData)
			{
				// An inline image's colour space is read from its own dictionary instead of the
				// resources. Gray images, and images without data, are left as they are.
				PdfBeginImageDataOperator imageData = input as PdfBeginImageDataOperator;

				PdfColorSpace cs = PdfColorSpace.CreateFromCosColorSpace(imageData.ImageDictionary[PdfNames.ColorSpace]);

				if (cs != null && cs.Type != PdfColorSpaceType.Gray && imageData.ImageData != null)
				{
					// The inline bytes are wrapped in a stream that carries the image dictionary's
					// entries, so ConvertImage can treat them like an image XObject.
					PdfCosStream imageStream = new PdfCosStream((imageData.ImageDictionary.Items));
					imageStream.InternalStream = new PdfBlockStream();
					imageStream.InternalStream.Write(imageData.ImageData, 0, imageData.ImageData.Length);

					PdfCosStream converted = ConvertImage(imageStream, cs, false);

					// The converted data is read back decoded and the Filter entry is removed,
					// because ConvertImage is called here with flatten false and so returns
					// uncompressed samples.
					imageData.ImageData = ((PdfBlockStream)converted.DecodedStream).ToArray();

					imageData.ImageDictionary[PdfNames.ColorSpace] = converted[PdfNames.ColorSpace];
					imageData.ImageDictionary[PdfNames.BitsPerComponent] = converted[PdfNames.BitsPerComponent];
					imageData.ImageDictionary[PdfNames.Filter] = null;
				}
			}
			else if (input.Type == PdfContentStreamOperatorType.DisplayXObject)
			{
				// Only image XObjects listed in the current container's XObject resources are
				// considered. The converted image is stored under the same name, so the Do
				// operator itself is emitted unchanged.
				PdfDisplayImageXObjectOperator op = input as PdfDisplayImageXObjectOperator;
				if (op != null)
				{
					PdfCosDictionary res = this.Context.ContentStreamContainer[PdfNames.Resources] as PdfCosDictionary;
					if (res != null)
					{
						PdfCosDictionary xobjs = res[PdfNames.XObject] as PdfCosDictionary;
						if (xobjs != null)
						{
							PdfCosStream imageXObj = xobjs[op.ImageID] as PdfCosStream;
							if (imageXObj != null)
							{
								PdfColorSpace cs =
								   PdfColorSpace.CreateFromCosColorSpace(imageXObj[PdfNames.ColorSpace]);

								// Gray and RGB images are kept as they are, and every other colour
								// space goes through ConvertImage.
								if (cs != null && cs.Type != PdfColorSpaceType.Gray && cs.Type != PdfColorSpaceType.Rgb)
								{

									PdfCosStream img = ConvertImage(imageXObj, cs, false);

									xobjs[op.ImageID] = img;
								}
							}
						}
					}
				}
			}

			output.Add(input);
		}



		protected override void Setup()
		{
			// A page starts from the initial graphics state: its initial colours are written again
			// and the stacks hold only gray. A nested form or pattern goes on from the state where
			// it is drawn, saved as by q; CleanUp restores that state after it, as a form's colour
			// spaces do not outlast it.
			if (this.transformedStreams.Count == 1)
			{
				writeInitialColors = true;
				strokeColorSpace = new List<PdfColorSpace> { new PdfGrayColorSpace() };
				fillColorSpace = new List<PdfColorSpace> { new PdfGrayColorSpace() };
			}
			else
			{
				strokeColorSpace.Add(strokeColorSpace[strokeColorSpace.Count - 1]);
				fillColorSpace.Add(fillColorSpace[fillColorSpace.Count - 1]);
			}
		}

		protected override void CleanUp()
		{
			PdfCosDictionary res = this.Context.ContentStreamContainer[PdfNames.Resources] as PdfCosDictionary;
			// After a nested form or pattern, the state saved when it started is restored.
			if (this.transformedStreams.Count > 0)
			{
				strokeColorSpace.RemoveAt(strokeColorSpace.Count - 1);
				fillColorSpace.RemoveAt(fillColorSpace.Count - 1);
			}
		}

        /// <summary>
        /// Converts an image to the RGB colorspace.
        /// </summary>
        /// <param name="img">An instance of the <see cref="PdfCosStream"/> class representing the original image.</param>
        /// <param name="cs">An instance of the <see cref="PdfColorSpace"/> class representing the corresponding color space</param>
        /// <param name="flatten">True to compress the converted image data, false otherwise.</param>
        /// <returns>An instance of the <see cref="PdfCosStream"/> class representing the converted image.</returns>
        PdfCosStream ConvertImage(PdfCosStream img, PdfColorSpace cs, bool flatten)
		{
			// CalGray and CalRgb images are only relabelled with the device space of the same
			// component count, so their samples stay the same and the same stream object is
			// returned.
			if (cs.Type == PdfColorSpaceType.CalGray)
			{
				img[PdfNames.ColorSpace] = PdfNames.DeviceGray;
			}
			else if (cs.Type == PdfColorSpaceType.CalRgb)
			{
				img[PdfNames.ColorSpace] = PdfNames.DeviceRGB;
			}
			else if (cs.Type == PdfColorSpaceType.Indexed)
			{
				// For an Indexed image, only the palette is rewritten when its base is neither
				// gray nor RGB. The samples are palette indices, so they stay valid once the table
				// is replaced with its RGB equivalent.
				PdfIndexedColorSpace csi = cs as PdfIndexedColorSpace;

				if (csi.BaseColorSpace.Type != PdfColorSpaceType.Gray && csi.BaseColorSpace.Type != PdfColorSpaceType.Rgb)
				{
					csi.Init();
					byte[] colorTable = csi.RgbColorTable;
					csi.BaseColorSpace = new PdfRgbColorSpace();
					csi.ColorTable = colorTable;
				}
			}
			else
			{
				// Any other colour space is decoded and rebuilt as a new 8-bit DeviceRGB stream.
				PdfVisualImage rawImage = PdfImageDecoder.ShowTemplate(img, true);
				img = CreateRgbImage(rawImage, flatten);
			}

			return img;
		}


		/// <summary>
		/// Samples at 1, 2, 4 or 16 bits per component are widened to 8 bits first, so the image is
		/// converted at any depth.
		/// </summary>
		private PdfCosStream CreateRgbImage(PdfVisualImage image, bool flatten)
		{
			WidenSamplesTo8Bits(image);
			PdfBlockStream output = new PdfBlockStream();

			// Samples are handled one pixel at a time, and the loop ends at the first short read.
			// For example, a CMYK pixel of 0, 0, 0, 255 becomes 0, 0, 0, 1.0 before conversion and
			// is written out as three bytes.
			int bypc = image.ColorSpace.ColorComponentCount;

			double[] colorComp;

            if (image.BitsPerComponent == 8)
			{
				colorComp = new double[bypc];

				while (image.ImageStream.Read(workBuffer, 0, bypc) == bypc)
				{
					for (int i = 0; i < bypc; i++)
					{
						colorComp[i] = workBuffer[i] / 255.0d;
					}

					// workBuffer serves first as the read buffer and then as the RGB output, so
					// each pixel is converted before the next read overwrites it.
					image.ColorSpace.ConvertToRgb(colorComp, 0, workBuffer, 0);

					output.Write(workBuffer, 0, 3);
				}
			}
			
			// Rewound so that the encoder or a later reader starts at the first sample.
			output.Position = 0;

			// The dictionary is built from scratch, so only Type, Subtype, Width, Height,
			// ColorSpace, BitsPerComponent and, when flattening, Filter are present on the
			// returned image.
			PdfCosStream imageXObject = new PdfCosStream();
			imageXObject[PdfNames.Type] = PdfNames.XObject;
			imageXObject[PdfNames.Subtype] = PdfNames.Image;
			imageXObject[PdfNames.Width] = new PdfCosNumber(image.Width);
			imageXObject[PdfNames.Height] = new PdfCosNumber(image.Height);
			imageXObject[PdfNames.ColorSpace] = PdfNames.DeviceRGB;
			imageXObject[PdfNames.BitsPerComponent] = new PdfCosNumber(8);
			// Both calls in this class pass false, so these images are returned unfiltered.
			if (flatten)
			{
				imageXObject[PdfNames.Filter] = PdfNames.FlateDecode;
				imageXObject.InternalStream = StreamFilters.FlateEncode(output);
			}
			else
			{
				imageXObject.InternalStream = output;
			}

			return imageXObject;
		}
	}
}
