/*
 * Converts one TIFF image file directory into a PDF image stream, and adds a soft mask when the
 * frame has extra samples. TiffFileReader fills Fields and then calls ReadStrips, ReadColormap,
 * ReadBitsPerSample and ReadExtraSamples, which all seek the one shared EndianReader stream.
 * CreateImage then sets colorSpace, compression and predictor from the fields and hands off to
 * CreateImageStream. Without lazy encoding the strips are decoded now, re-encoded as Flate or
 * CCITT data and stored in the stream. With lazy encoding a CallbackStream is returned, and
 * WriteImageData and WriteMaskData re-read the strips at save time. Those handlers read the fields
 * that CreateImage set, so CreateImage must run first and the source stream must stay open.
 */
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core.Filters;
using Mivoza.Pdf.Imaging.Tiff;
using System;
using System.Collections.Generic;
using System.IO;

namespace Mivoza.Pdf.Pcl
{
	/// <summary>
	/// TIFF frame decoder.
	/// </summary>
	internal class TiffFrameDecoder
	{
		#region Fields

		/// <summary>
		/// Holds whether image data is encoded when the image is written.
		/// </summary>
		private bool lazyEncoding;

		/// <summary>
		/// Holds compression of TIFF image.
		/// </summary>
		private TiffCompression compression;

		/// <summary>
		/// Holds color space of TIFF image.
		/// </summary>
		private TiffPhotometric colorSpace;

		/// <summary>
		/// Holds predictor of TIFF image.
		/// </summary>
		private int predictor;

		/// <summary>
		/// Holds reader of TIFF file.
		/// </summary>
		private EndianReader reader;

		/// <summary>
		/// Holds dictionary of TIFF file fields.
		/// </summary>
		private Dictionary<TiffFieldTag, TiffField> fields;

		/// <summary>
		/// Holds TIFF strip offsets.
		/// </summary>
		private uint[] stripOffsets;

		/// <summary>
		/// Holds TIFF strip byte counts.
		/// </summary>
		private uint[] stripByteCounts;

		/// <summary>
		/// Holds TIFF strip buffers.
		/// </summary>
		private List<byte[]> stripBuffers;

		/// <summary>
		/// Holds TIFF strip mask buffers.
		/// </summary>
		private List<byte[]> stripMaskBuffers;

		/// <summary>
		/// Holds data stream of TIFF Colormap.
		/// </summary>
		private byte[] colormap;

		/// <summary>
		/// Holds bits per sample of TIFF image.
		/// </summary>
		private uint[] bitsPerSample;

		/// <summary>
		/// Holds extra samples of TIFF image.
		/// </summary>
		private uint[] extraSamples;

		/// <summary>
		/// Holds whether any strip written to the mask has transparent pixels.
		/// </summary>
		private bool maskHasTransparency;

		#endregion Fields

		#region Constructors

		/// <summary>
		/// Creates a new instance.
		/// </summary>
		/// <param name="htmlControl">Raw TIFF image file.</param>
		/// <param name="propChangedDelegate">Whether image data is encoded when the image is written.</param>
		internal TiffFrameDecoder(EndianReader htmlControl, bool propChangedDelegate)
		{
			// The reader and its BaseStream are shared with TiffFileReader, so every Read method
			// here moves the same stream position that the directory loop uses. TiffFileReader
			// seeks back to its saved position after calling them.
			this.reader = htmlControl;
			this.lazyEncoding = propChangedDelegate;
			// The caller fills this dictionary after construction. A tag that repeats within a
			// directory replaces the earlier entry, because the reader assigns by key.
			this.fields = new Dictionary<TiffFieldTag, TiffField>();
			this.stripBuffers = new List<byte[]>();
			this.stripMaskBuffers = new List<byte[]>();
		}

		#endregion Constructors

		#region Properties

		/// <summary>
		/// Gets dictionary of TIFF file fields.
		/// </summary>
		internal Dictionary<TiffFieldTag, TiffField> Fields { get { return this.fields; } }

		/// <summary>
		/// Gets TIFF strip buffers.
		/// </summary>
		internal List<byte[]> StripBuffers { get { return this.stripBuffers; } }

		/// <summary>
		/// Gets TIFF strip mask buffers.
		/// </summary>
		internal List<byte[]> StripMaskBuffers { get { return this.stripMaskBuffers; } }

		/// <summary>
		/// Gets or sets data stream of TIFF Colormap.
		/// </summary>
		internal byte[] Colormap { get { return this.colormap; } set { this.colormap = value; } }

		/// <summary>
		/// Gets or sets bits per sample of TIFF image.
		/// </summary>
		internal uint[] BitsPerSample { get { return this.bitsPerSample; } set { this.bitsPerSample = value; } }

		/// <summary>
		/// Gets or sets extra samples of TIFF image.
		/// </summary>
		internal uint[] ExtraSamples { get { return this.extraSamples; } set { this.extraSamples = value; } }

		/// <summary>
		/// Gets width of TIFF image.
		/// </summary>
		internal int ImageWidth
		{
			get
			{
				// Returns -1 when the tag is missing. The stored value is a uint cast to int, so
				// values above int.MaxValue come out negative; for example 0xFFFFFFFF gives -1.
				int length = -1;
				if (this.fields.ContainsKey(TiffFieldTag.optionsMap))
				{
					TiffField @field = this.fields[TiffFieldTag.optionsMap];
					length = (int)@field.Value;
				}
				return length;
			}
		}

		/// <summary>
		/// Gets height of TIFF image.
		/// </summary>
		internal int ImageLength
		{
			get
			{
				// Returns -1 when the tag is missing. The result goes straight into the PDF Height
				// and into the CCITT row arithmetic, so -1 reaches both.
				int length = -1;
				if (this.fields.ContainsKey(TiffFieldTag.fontInitialized))
				{
					TiffField @field = this.fields[TiffFieldTag.fontInitialized];
					length = (int)@field.Value;
				}
				return length;
			}
		}

		/// <summary>
		/// Gets samples per pixel of TIFF image.
		/// </summary>
		internal int SamplesPerPixel
		{
			get
			{
				// Returns -1 when the tag is missing, in the same way as the other size
				// properties.
				int length = -1;
				if (this.fields.ContainsKey(TiffFieldTag.dataCollection))
				{
					TiffField @field = this.fields[TiffFieldTag.dataCollection];
					length = (int)@field.Value;
				}
				return length;
			}
		}

		/// <summary>
		/// Gets rows per strip of TIFF image.
		/// </summary>
		internal int RowsPerStrip
		{
			get
			{
				// Returns -1 when the tag is missing.
				int d = -1;
				if (this.fields.ContainsKey(TiffFieldTag.rootHandler))
				{
					TiffField @field = this.fields[TiffFieldTag.rootHandler];
					d = (int)@field.Value;
				}
				return d;
			}
		}

		#endregion Properties

		#region Methods

		/// <summary>
		/// Builds strip information.
		/// </summary>
		internal void ReadStrips()
		{
			// Only one of the two tag pairs is used. When propStoreInitialized and syncObject are
			// both present, only the mask buffers are filled and stripBuffers stays empty, so the
			// non-lazy loops in CreateImageStream find zero strips to process.
			if (this.fields.ContainsKey(TiffFieldTag.propStoreInitialized) && this.fields.ContainsKey(TiffFieldTag.syncObject))
			{
				this.ReadStripMaskBuffers();
			}
			else if (this.fields.ContainsKey(TiffFieldTag.valuesPosition) && this.fields.ContainsKey(TiffFieldTag.cancelCache))
			{
				this.ReadStripBuffers();
			}
		}

		/// <summary>
		/// Reads the strip mask buffers.
		/// </summary>
		internal void ReadStripMaskBuffers()
		{
			if (this.fields.ContainsKey(TiffFieldTag.propStoreInitialized) && this.fields.ContainsKey(TiffFieldTag.syncObject))
			{
				TiffField field;
				field = this.fields[TiffFieldTag.propStoreInitialized];
				// A count of 1 means the value sits inline in the field, so only longer lists are
				// range-checked. The check counts two bytes per entry, so a count of 10 at offset
				// 100 needs a stream at least 120 bytes long. A negative count, which the int cast
				// of a large uint gives, fails the length >= 0 test and returns before any array
				// is made.
				if (field.Count != 1 && !this.FitsInStream(field.Value, (long)field.Count * 2)) { return; }
				uint[] offsets = new uint[field.Count];

				// For a single entry, Value holds the offset itself rather than the position of a
				// list.
				if (offsets.Length == 1) { offsets[0] = field.Value; }
				else
				{
					this.reader.BaseStream.Seek(field.Value, SeekOrigin.Begin);
					for (int i = 0; i < offsets.Length; i++)
					{
						// Entries of type optionsMap are read as 32-bit values; every other type
						// is read as 16-bit.
						if (field.Type == TiffFieldType.optionsMap) { offsets[i] = this.reader.ReadUInt32(); }
						else { offsets[i] = this.reader.ReadUInt16(); }
					}
				}

				field = this.fields[TiffFieldTag.syncObject];
				if (field.Count != 1 && !this.FitsInStream(field.Value, (long)field.Count * 2)) { return; }
				uint[] counts = new uint[field.Count];

				if (counts.Length == 1) { counts[0] = field.Value; }
				else
				{
					this.reader.BaseStream.Seek(field.Value, SeekOrigin.Begin);
					for (int i = 0; i < counts.Length; i++)
					{
						if (field.Type == TiffFieldType.optionsMap) { counts[i] = this.reader.ReadUInt32(); }
						else { counts[i] = this.reader.ReadUInt16(); }
					}
				}

				// When the two lists differ in length, nothing is added to stripMaskBuffers.
				if (counts.Length != offsets.Length) { return; }

				// Strips are read in order. The first strip that lies outside the stream or reads
				// short ends the method, and the strips already added stay in the list.
				for (int i = 0; i < offsets.Length; i++)
				{
					if (!this.FitsInStream(offsets[i], counts[i])) { return; }
					byte[] data = new byte[counts[i]];
					this.reader.BaseStream.Seek(offsets[i], SeekOrigin.Begin);
					int length = this.reader.BaseStream.Read(data, 0, data.Length);
					if (length != data.Length) { return; }
					this.stripMaskBuffers.Add(data);
				}
			}
		}

		/// <summary>
		/// Reads the strip offsets and strip byte counts.
		/// </summary>
		private void ReadStripOffsets()
		{
			// Every failure path sets stripOffsets to null, and callers test only that field.
			// stripByteCounts is meaningful only when stripOffsets is non-null.
			if (this.fields.ContainsKey(TiffFieldTag.valuesPosition) && this.fields.ContainsKey(TiffFieldTag.cancelCache))
			{
				TiffField field;
				field = this.fields[TiffFieldTag.valuesPosition];
				// This uses the same inline-or-list rule and the same two-bytes-per-entry range
				// check as ReadStripMaskBuffers.
				if (field.Count != 1 && !this.FitsInStream(field.Value, (long)field.Count * 2)) { this.stripOffsets = null; return; }
				this.stripOffsets = new uint[field.Count];

				if (this.stripOffsets.Length == 1) { this.stripOffsets[0] = field.Value; }
				else
				{
					this.reader.BaseStream.Seek(field.Value, SeekOrigin.Begin);
					for (int i = 0; i < this.stripOffsets.Length; i++)
					{
						if (field.Type == TiffFieldType.optionsMap) { this.stripOffsets[i] = this.reader.ReadUInt32(); }
						else { this.stripOffsets[i] = this.reader.ReadUInt16(); }
					}
				}

				field = this.fields[TiffFieldTag.cancelCache];
				// A count list that fails the range check also nulls stripOffsets, so callers see
				// one failure signal for both lists.
				if (field.Count != 1 && !this.FitsInStream(field.Value, (long)field.Count * 2)) { this.stripOffsets = null; return; }
				this.stripByteCounts = new uint[field.Count];
				if (this.stripByteCounts.Length == 1) { this.stripByteCounts[0] = field.Value; }
				else
				{
					this.reader.BaseStream.Seek(field.Value, SeekOrigin.Begin);
					for (int i = 0; i < this.stripByteCounts.Length; i++)
					{
						if (field.Type == TiffFieldType.optionsMap) { this.stripByteCounts[i] = this.reader.ReadUInt32(); }
						else { this.stripByteCounts[i] = this.reader.ReadUInt16(); }
					}
				}


				// After this check the two arrays have equal length, which the loops below and the
				// write handlers index in parallel.
				if (this.stripByteCounts.Length != this.stripOffsets.Length) { this.stripOffsets = null; return; }
			}
		}

		/// <summary>
		/// Reads the strip buffers.
		/// </summary>
		private void ReadStripBuffers()
		{
			// This fills stripOffsets and stripByteCounts first. A null stripOffsets afterwards
			// means no strip data is read at all.
			this.ReadStripOffsets();
			if (this.stripOffsets != null)
			{
				for (int i = 0; i < this.stripOffsets.Length; i++)
				{
					// Reading stops at the first strip that lies outside the stream or reads
					// short. Strips before it stay in stripBuffers, so the list can hold fewer
					// strips than the file declares.
					if (!this.FitsInStream(this.stripOffsets[i], this.stripByteCounts[i])) { return; }
					byte[] data = new byte[stripByteCounts[i]];
					this.reader.BaseStream.Seek(this.stripOffsets[i], SeekOrigin.Begin);
					int length = this.reader.BaseStream.Read(data, 0, data.Length);
					if (length != data.Length) { return; }
					this.stripBuffers.Add(data);
				}
			}
		}

		/// <summary>
		/// Reads the TIFF Colormap.
		/// </summary>
		internal void ReadColormap()
		{
			// The color map stores all red entries, then all green, then all blue, each as 16
			// bits. The three loops interleave them into RGB triples. For example, a count of 768
			// gives 256 colors, needs 1536 bytes in range, and fills 768 bytes of colormap.
			if (this.fields.ContainsKey(TiffFieldTag.parentCaption))
			{
				TiffField field = this.fields[TiffFieldTag.parentCaption];
				if (!this.FitsInStream(field.Value, (long)field.Count * 2)) { return; }
				this.colormap = new byte[field.Count];
				// If the count is not a multiple of three, the last one or two bytes of colormap
				// stay zero.
				int length = field.Count / 3;
				this.reader.BaseStream.Seek(field.Value, SeekOrigin.Begin);
				for (int i = 0; i < length; i++)
				{
					short c = this.reader.ReadInt16();
					// The cast to ushort recovers the unsigned sample, so -1 becomes 65535. That
					// sample is then scaled to 0..255 and rounded: 65535 gives 255, 32768 gives
					// 128, and 0 gives 0.
					this.colormap[3 * i] = (byte)(255 * (ushort)c / 65535d + 0.5);
				}
				for (int i = 0; i < length; i++)
				{
					short c = this.reader.ReadInt16();
					this.colormap[3 * i + 1] = (byte)(255 * (ushort)c / 65535d + 0.5);
				}
				for (int i = 0; i < length; i++)
				{
					short c = this.reader.ReadInt16();
					this.colormap[3 * i + 2] = (byte)(255 * (ushort)c / 65535d + 0.5);
				}
			}
		}

		/// <summary>
		/// Reads the bits per sample.
		/// </summary>
		internal void ReadBitsPerSample()
		{
			// A single value sits inline. Longer lists are read from the offset, as 16-bit values
			// when the type is childWindow and as 32-bit values otherwise; this is the opposite
			// type test from the strip lists.
			if (this.fields.ContainsKey(TiffFieldTag.currentHandler))
			{
				TiffField field = this.fields[TiffFieldTag.currentHandler];
				if (field.Count == 1)
				{
					this.bitsPerSample = new uint[1];
					this.bitsPerSample[0] = field.Value;
				}
				else
				{
					// If the list lies outside the stream, bitsPerSample stays null, and
					// CreateImageStream then falls back to its compression-based rule.
					if (!this.FitsInStream(field.Value, (long)field.Count * 2)) { return; }
					this.reader.BaseStream.Seek(field.Value, SeekOrigin.Begin);
					this.bitsPerSample = new uint[field.Count];
					for (int i = 0; i < field.Count; i++)
					{
						if (field.Type == TiffFieldType.childWindow) { this.bitsPerSample[i] = this.reader.ReadUInt16(); }
						else { this.bitsPerSample[i] = this.reader.ReadUInt32(); }
					}
				}
			}
		}

		/// <summary>
		/// Reads the extra samples.
		/// </summary>
		internal void ReadExtraSamples()
		{
			// Whether extraSamples is non-null is the only thing CreateImageStream and both write
			// handlers check to split out alpha and build a soft mask. The values themselves are
			// not read anywhere here.
			if (this.fields.ContainsKey(TiffFieldTag.addressToken))
			{
				TiffField field = this.fields[TiffFieldTag.addressToken];
				if (field.Count == 1)
				{
					this.extraSamples = new uint[1];
					this.extraSamples[0] = field.Value;
				}
				else
				{
					if (!this.FitsInStream(field.Value, (long)field.Count * 2)) { return; }
					this.reader.BaseStream.Seek(field.Value, SeekOrigin.Begin);
					this.extraSamples = new uint[field.Count];
					for (int i = 0; i < field.Count; i++)
					{
						if (field.Type == TiffFieldType.childWindow) { this.extraSamples[i] = this.reader.ReadUInt16(); }
						else { this.extraSamples[i] = this.reader.ReadUInt32(); }
					}
				}
			}
		}

		/// <summary>
		/// Checks whether a region lies within the TIFF file stream.
		/// </summary>
		/// <param name="offset">Start of the region.</param>
		/// <param name="length">Length of the region in bytes.</param>
		private bool FitsInStream(long offset, long length)
		{
			// The uint offsets widen to long. Comparing length with streamLength - offset avoids
			// overflowing offset + length. With a 1000-byte stream and offset 900, a length of 100
			// fits and 101 does not.
			long streamLength = this.reader.BaseStream.Length;
			return offset >= 0 && length >= 0 && offset <= streamLength && length <= streamLength - offset;
		}

		/// <summary>
		/// Creates the PDF image for the TIFF frame.
		/// </summary>
		/// <param name="inverseMask">Whether the mask is inverted.</param>
		internal PdfCosStream CreateImage(bool inverseMask)
		{
			// The starting colorSpace value is overwritten from the required tag below. When that
			// tag is missing, the method throws instead.
			TiffField field = null;
			this.colorSpace = TiffPhotometric.logID;
			if (!this.fields.ContainsKey(TiffFieldTag.keywordsCount)) { throw new TiffDecodeException("Invalid TIFF frame, unknown colorspace."); }
			field = this.fields[TiffFieldTag.keywordsCount];
			// The value is cast without a range check. A value that matches none of the switch
			// cases below leaves the image with no ColorSpace entry.
			this.colorSpace = (TiffPhotometric)field.Value;
			// Compression defaults to logID and predictor defaults to 1 when their tags are
			// missing.
			this.compression = TiffCompression.logID;
			if (this.fields.ContainsKey(TiffFieldTag.logToken)) { field = this.fields[TiffFieldTag.logToken]; this.compression = (TiffCompression)field.Value; }
			this.predictor = 1;
			if (this.fields.ContainsKey(TiffFieldTag.lineHeader)) { field = this.fields[TiffFieldTag.lineHeader]; this.predictor = (int)field.Value; }

			// These three fields must be set before this call, because the lazy write handlers
			// read this.compression and this.colorSpace only when the document is saved.
			PdfCosStream image = this.CreateImageStream(this.compression, this.predictor, this.colorSpace, inverseMask);
			switch (this.colorSpace)
			{
				case TiffPhotometric.logID:
				case TiffPhotometric.childWindow:
					// logID and childWindow both map to gray. Only logID without CCITT data gets a
					// Decode array of 1 0, which inverts the samples.
					image[PdfNames.ColorSpace] = PdfNames.DeviceGray;
					// White is zero: the CCITT branch takes it into account (BlackIs1); other data is decoded inverted.
					if (this.colorSpace == TiffPhotometric.logID && image[PdfNames.Filter] != PdfNames.CCITTFaxDecode) { image[PdfNames.Decode] = new PdfCosArray(new double[] { 1, 0 }); }
					break;
				case TiffPhotometric.optionsMap:
					image[PdfNames.ColorSpace] = PdfNames.DeviceRGB;
					break;
				case TiffPhotometric.fontInitialized:
					// Without a color map, palette data is written as plain gray.
					if (this.colormap != null)
					{
						// The lookup table is stored as a Flate-compressed stream of RGB triples.
						PdfCosStream lookup = new PdfCosStream();
						lookup[PdfNames.Filter] = PdfNames.FlateDecode;
						lookup.InternalStream = StreamFilters.FlateEncode(new MemoryStream(this.colormap));

						PdfCosArray indexed = new PdfCosArray();
						indexed.Add(PdfNames.Indexed);
						indexed.Add(PdfNames.DeviceRGB);
						// The highest palette index is the entry count minus one; a 768-byte color
						// map gives 256 colors and a value of 255.
						indexed.Add(new PdfCosNumber((double)((this.colormap.Length / 3) - 1)));
						indexed.Add(lookup);

						image[PdfNames.ColorSpace] = indexed;
					}
					else { image[PdfNames.ColorSpace] = PdfNames.DeviceGray; }
					break;
				case TiffPhotometric.logToken:
					image[PdfNames.ColorSpace] = PdfNames.DeviceCMYK;
					break;
			}

			return image;
		}

		/// <summary>
		/// Builds the image dictionary and, unless encoding is lazy, its data for the given
		/// compression. In lazy mode the returned CallbackStream carries only dictionary entries,
		/// and WriteImageData and WriteMaskData supply the data when the document is saved.
		/// </summary>
		private PdfCosStream CreateImageStream(TiffCompression compression, int predictor, TiffPhotometric colorSpace, bool inverseMask)
		{
			PdfCosStream image = null;
			if (!this.lazyEncoding) { image = new PdfCosStream(); }
			else
			{
				// The inverseMask flag goes to the image stream only when there are no extra
				// samples; otherwise it goes only to the soft mask stream built below.
				CallbackStream jpeg = new CallbackStream(this.reader.BaseStream, this.extraSamples != null ? false : inverseMask);
				jpeg.writeData += new ClientLayout(this.WriteImageData);
				image = jpeg;
			}
			image[PdfNames.Subtype] = PdfNames.Image;
			image[PdfNames.Width] = new PdfCosNumber(this.ImageWidth);
			image[PdfNames.Height] = new PdfCosNumber(this.ImageLength);

			// Only the first entry is used, so a list of 8, 8, 8, 8 gives a BitsPerComponent of 8.
			if (this.bitsPerSample != null) { image[PdfNames.BitsPerComponent] = new PdfCosNumber(this.bitsPerSample[0]); }
			else
			{
				// Without bits per sample, only the optionsMap and fontInitialized compressions
				// get 1 bit; every other compression throws here. That guarantees bitsPerSample is
				// non-null in the valuesHandle, activeValues and currentHandler branches below.
				switch (compression)
				{
					case TiffCompression.optionsMap:
					case TiffCompression.fontInitialized:
						image[PdfNames.BitsPerComponent] = new PdfCosNumber(1);
						break;
					default:
						throw new TiffDecodeException("BitsPerComponent cannot be determined for TIFF image.");
				}
			}

			PdfBlockStream sMaskData = null;
			// Reset on each call, because SplitAlpha only ever sets the flag to true.
			this.maskHasTransparency = false;
			// A mask buffer exists only when the frame has extra samples. It collects alpha bytes
			// from every strip in order.
			if (this.extraSamples != null) { sMaskData = new PdfBlockStream(); }
			PdfBlockStream imageData = new PdfBlockStream();
			switch (compression)
			{
				// The raw strip bytes are concatenated, split when there is alpha, and compressed
				// into one Flate stream.
				case TiffCompression.logID:
					if (!this.lazyEncoding)
					{
						if (this.extraSamples != null)
						{
							for (int i = 0; i < this.stripBuffers.Count; i++)
							{
								PdfBlockStream stripData = this.SplitAlpha(new MemoryStream(this.stripBuffers[i]), colorSpace, sMaskData);
								stripData.WriteTo(imageData);
							}
						}
						else
						{
							// Without alpha, each strip buffer is copied unchanged.
							for (int i = 0; i < this.stripBuffers.Count; i++) { imageData.Write(this.stripBuffers[i], 0, this.stripBuffers[i].Length); }
						}

						imageData.Position = 0;
						image.InternalStream = StreamFilters.FlateEncode(imageData);
					}

					image[PdfNames.Filter] = PdfNames.FlateDecode;
					break;
				// Each strip is inflated on its own, because each strip is a separate stream.
				// Predictor 2 is undone with Colors set to the sample count and Columns set to the
				// image width; for example, bits per sample 8, 8, 8 gives Colors 3. The results
				// are joined and deflated again as one stream.
				case TiffCompression.valuesHandle:
				case TiffCompression.activeValues:
					if (!this.lazyEncoding)
					{
						PdfCosDictionary predictorParms = new PdfCosDictionary();
						predictorParms[PdfNames.Colors] = new PdfCosNumber(this.bitsPerSample.Length);
						predictorParms[PdfNames.BitsPerComponent] = new PdfCosNumber(this.bitsPerSample[0]);
						predictorParms[PdfNames.Columns] = image[PdfNames.Width];
						predictorParms[PdfNames.Predictor] = new PdfCosNumber(2);
						for (int i = 0; i < this.stripBuffers.Count; i++)
						{
							PdfBlockStream stripData = StreamFilters.FlateDecode(new MemoryStream(this.stripBuffers[i]));
							// Predictor 2 is undone per strip, so each strip's first row starts
							// from zero.
							if (predictor == 2)
							{
								PdfBlockStream predictorStripData = new PdfBlockStream();
								StreamFilters.UndoPredictor(stripData, predictorParms, predictorStripData);
								stripData = predictorStripData;
							}
							if (this.extraSamples != null) { stripData = this.SplitAlpha(stripData, colorSpace, sMaskData); }
							stripData.WriteTo(imageData);
						}

						imageData.Position = 0;
						image.InternalStream = StreamFilters.FlateEncode(imageData);
					}

					image[PdfNames.Filter] = PdfNames.FlateDecode;
					break;
				case TiffCompression.currentHandler:
					if (!this.lazyEncoding)
					{
						PdfCosDictionary compressionParms = new PdfCosDictionary();
						compressionParms[PdfNames.Colors] = new PdfCosNumber(this.bitsPerSample.Length);
						compressionParms[PdfNames.BitsPerComponent] = new PdfCosNumber(this.bitsPerSample[0]);
						compressionParms[PdfNames.Columns] = image[PdfNames.Width];
						compressionParms[PdfNames.Predictor] = new PdfCosNumber(2);

						// One decoder is reused, and Initialize runs before each strip because
						// each strip starts a new LZW code stream.
						LzwDecoder decoder = new LzwDecoder(null);
						for (int i = 0; i < this.stripBuffers.Count; i++)
						{
							decoder.Initialize(null, false);

							PdfBlockStream stripData = decoder.Decode(new MemoryStream(this.stripBuffers[i]));
							if (predictor == 2)
							{
								PdfBlockStream predictorStripData = new PdfBlockStream();
								StreamFilters.UndoPredictor(stripData, compressionParms, predictorStripData);
								stripData = predictorStripData;
							}

							if (this.extraSamples != null) { stripData = this.SplitAlpha(stripData, colorSpace, sMaskData); }
							stripData.WriteTo(imageData);
						}

						imageData.Position = 0;
						image.InternalStream = StreamFilters.FlateEncode(imageData);
					}

					image[PdfNames.Filter] = PdfNames.FlateDecode;
					break;
				// K is 0 for optionsMap, 1 for childWindow and -1 for fontInitialized. BlackIs1 is
				// added only for the logID color space.
				case TiffCompression.childWindow:
				case TiffCompression.optionsMap:
				case TiffCompression.fontInitialized:
					PdfCosDictionary codecParms = new PdfCosDictionary();
					codecParms[PdfNames.Columns] = new PdfCosNumber(this.ImageWidth);
					codecParms[PdfNames.K] = new PdfCosNumber(compression == TiffCompression.optionsMap ? 0 : compression == TiffCompression.childWindow ? 1 : -1);
					if (colorSpace == TiffPhotometric.logID) { codecParms[PdfNames.BlackIs1] = new PdfCosBoolean(true); }

					if (!this.lazyEncoding)
					{
						// fontInitialized data goes through TiffFaxDecoder over the whole image
						// height. Tag childKeywords, default 0, becomes its rows per strip, where
						// 0 means the remaining rows. Tag handlerLength, default 1, becomes its
						// fill-order value, and 2 reverses the bits of each strip before decoding.
						if (compression == TiffCompression.fontInitialized)
						{
							int tag = 0;
							int option = 1;
							if (this.fields.ContainsKey(TiffFieldTag.childKeywords)) { tag = (int)this.fields[TiffFieldTag.childKeywords].Value; }
							if (this.fields.ContainsKey(TiffFieldTag.handlerLength)) { option = (int)this.fields[TiffFieldTag.handlerLength].Value; }
							TiffFaxDecoder decoder = new TiffFaxDecoder(compression, this.ImageWidth, this.ImageLength, tag, this.stripBuffers, option);
							imageData = decoder.DetachTextFile(colorSpace == TiffPhotometric.logID);
						}
						else
						{
							// A value of 0 means the tag is missing, and then Rows is left out.
							// With a height of 100 and 32 rows per strip, the four strips get Rows
							// of 32, 32, 32 and 4.
							long stripRows = this.fields.ContainsKey(TiffFieldTag.childKeywords) ? this.fields[TiffFieldTag.childKeywords].Value : 0;
							for (int i = 0; i < this.stripBuffers.Count; i++)
							{
								// Each strip holds RowsPerStrip rows, the last one what is left of the image.
								if (stripRows > 0) { codecParms[PdfNames.Rows] = new PdfCosNumber(Math.Min(stripRows, this.ImageLength - (i * stripRows))); }
								CcittFaxDecoder decoder = new CcittFaxDecoder(codecParms);
								PdfBlockStream stripData = new PdfBlockStream();
								decoder.Decode(new MemoryStream(this.stripBuffers[i]), stripData);
								stripData.WriteTo(imageData);
								// Reset runs after each strip even though a new decoder is created
								// on the next pass.
								decoder.Reset();
							}
							// Rows is cleared because codecParms later becomes the image's
							// DecodeParms, where the row count of a single strip does not apply.
							codecParms[PdfNames.Rows] = null;
						}

						imageData.Position = 0;
						// The decoded bits of all strips are encoded again as one CCITT stream
						// that covers the whole image.
						CcittEncoder encoder = new CcittEncoder(this.ImageWidth, this.ImageLength, imageData);
						image.InternalStream = encoder.Encode();
					}

					// These entries are written in lazy mode as well. K is set to -1 and BlackIs1
					// to false, whatever the source's K and BlackIs1 were.
					image[PdfNames.Filter] = PdfNames.CCITTFaxDecode;
					codecParms[PdfNames.K] = new PdfCosNumber(-1);
					codecParms[PdfNames.BlackIs1] = new PdfCosBoolean(false);

					image[PdfNames.DecodeParms] = codecParms;
					break;
			}

			// When no strip had a non-opaque alpha byte, the mask is emptied so that no SMask is
			// attached. In lazy mode transparency cannot be known yet, so the condition below
			// attaches a mask whenever extra samples exist.
			if (sMaskData != null && !this.maskHasTransparency) { sMaskData.SetLength(0); }
			if ((sMaskData != null && sMaskData.Length > 0) || this.lazyEncoding && this.extraSamples != null)
			{
				PdfCosStream sMask = null;
				if (this.lazyEncoding)
				{
					CallbackStream jpeg = new CallbackStream(this.reader.BaseStream, inverseMask);
					jpeg.writeData += new ClientLayout(this.WriteMaskData);
					sMask = jpeg;
				}
				else { sMask = new PdfCosStream(); }
				sMask[PdfNames.Width] = new PdfCosNumber(this.ImageWidth);
				sMask[PdfNames.Height] = new PdfCosNumber(this.ImageLength);
				// The soft mask is 8-bit gray, one alpha byte per pixel, compressed with Flate.
				sMask[PdfNames.BitsPerComponent] = new PdfCosNumber(8);
				sMask[PdfNames.Subtype] = PdfNames.Image;
				sMask[PdfNames.ColorSpace] = PdfNames.DeviceGray;
				sMask[PdfNames.Filter] = PdfNames.FlateDecode;
				// In lazy mode the mask has no data yet; WriteMaskData supplies it when the
				// document is saved.
				if (!this.lazyEncoding) { sMask.InternalStream = StreamFilters.FlateEncode(sMaskData); }
				image[PdfNames.SMask] = sMask;
			}

			return image;
		}

		/// <summary>
		/// Splits the color samples from the alpha samples.
		/// </summary>
		/// <param name="inputStream">Decoded strip data.</param>
		/// <param name="colorSpace">Color space of the image.</param>
		/// <param name="maskStream">Stream that receives the alpha samples.</param>
		private PdfBlockStream SplitAlpha(Stream inputStream, TiffPhotometric colorSpace, Stream maskStream)
		{
			// Reads one row at a time. Only the optionsMap color space sets row sizes:
			// bitsPerSample.Length * width input bytes and 3 * width output bytes. For any other
			// color space both buffers are empty, the first Read returns 0, and the result is
			// empty.
			PdfBlockStream result = new PdfBlockStream();
			int sourceStripLength = 0;
			int sMaskLength = 0;
			int width = (int)this.ImageWidth;
			bool hasTransparency = false;

			if (colorSpace == TiffPhotometric.optionsMap)
			{
				sourceStripLength = this.bitsPerSample.Length * width;
				sMaskLength = 3 * width;
			}

			byte[] sourceStrip = new byte[sourceStripLength];
			byte[] sMask = new byte[sMaskLength];

			while (inputStream.Read(sourceStrip, 0, sourceStrip.Length) > 0)
			{
				// Copies the first three bytes of each pixel. For width 2 with 4 samples, the
				// 8-byte row RGBA RGBA becomes 6 bytes RGB RGB.
				for (int i = 0; i < width; i++) { Array.Copy(sourceStrip, i * this.bitsPerSample.Length, sMask, 3 * i, 3); }

				if (maskStream != null)
				{
					for (int i = 0; i < width; i++)
					{
						// The alpha byte is taken at 4 * i + 3, a fixed 4-byte pixel layout, and
						// 255 counts as opaque.
						maskStream.WriteByte(sourceStrip[(4 * i) + 3]);
						if (sourceStrip[(4 * i) + 3] != 255) { hasTransparency = true; }
					}
				}

				result.Write(sMask, 0, sMask.Length);
			}

			// One transparent row in any strip marks the whole image as having transparency.
			if (hasTransparency) { this.maskHasTransparency = true; }

			return result;
		}

		/// <summary>
		/// Writes the image data when the image is saved.
		/// </summary>
		/// <param name="inputStream">TIFF file stream.</param>
		/// <param name="jpegOptions">Output options.</param>
		/// <param name="position">Output position.</param>
		private void WriteImageData(Stream inputStream, SaveContext jpegOptions, long position)
		{
			// The offsets are read here because lazy mode skips ReadStrips. A null result writes
			// nothing, not even BeginParts.
			this.ReadStripOffsets();
			if (this.stripOffsets == null) { return; }

			// Strip bytes are read in 1 MiB chunks. The fixed 5 MiB readBuffer receives the
			// compressed output. outputStream.Position is set back to 0 before each write, so
			// readBuffer holds exactly the new bytes up to Position, and those are handed to
			// WritePart.
			byte[] tempBuffer = new byte[1048576];
			byte[] buffer = new byte[1048576];
			byte[] readBuffer = new byte[5242880];
			MemoryStream outputStream = new MemoryStream(readBuffer);
			ZlibCoder encoder = new ZlibCoder(outputStream, ZlibMode.logID, ZlibLevel.activeValues);

			int bytesWritten = 0;
			int bytesRead = 0;

			switch (this.compression)
			{
				case TiffCompression.logID:
					{
						// The output goes out in this order: BeginParts, one WritePart per chunk,
						// the flushed tail, then EndParts.
						jpegOptions.SecurityHandler.BeginParts((int)position, 0);
						for (int i = 0; i < this.stripOffsets.Length; i++)
						{
							// StreamRegion limits reads to this strip's byte count, starting from
							// the offset just sought.
							inputStream.Seek(this.stripOffsets[i], SeekOrigin.Begin);
							StreamRegion region = new StreamRegion(inputStream, this.stripByteCounts[i]);

							bytesRead = region.Read(tempBuffer, 0, tempBuffer.Length);
							while (bytesRead > 0)
							{
								if (this.extraSamples != null)
								{
									bytesWritten = 0;
									// Drops every fourth byte, so an 8-byte chunk RGBA RGBA
									// becomes 6 bytes RGB RGB.
									for (int j = 0; j < bytesRead; j += 4)
									{
										buffer[bytesWritten++] = tempBuffer[j];
										buffer[bytesWritten++] = tempBuffer[j + 1];
										buffer[bytesWritten++] = tempBuffer[j + 2];
									}
									outputStream.Position = 0;
									encoder.Write(buffer, 0, bytesWritten);
									jpegOptions.SecurityHandler.WritePart(readBuffer, 0, (int)outputStream.Position, jpegOptions.DocumentStream);
								}
								else
								{
									outputStream.Position = 0;
									encoder.Write(tempBuffer, 0, bytesRead);
									jpegOptions.SecurityHandler.WritePart(readBuffer, 0, (int)outputStream.Position, jpegOptions.DocumentStream);
								}

								bytesRead = region.Read(tempBuffer, 0, tempBuffer.Length);
							}
						}

						// Finish and Flush push out the remaining compressed bytes. The position
						// is reset first so that only that tail is written.
						outputStream.Position = 0;
						encoder.Finish();
						encoder.Flush();
						jpegOptions.SecurityHandler.WritePart(readBuffer, 0, (int)outputStream.Position, jpegOptions.DocumentStream);
						jpegOptions.SecurityHandler.EndParts(jpegOptions.DocumentStream);
					}
					break;
				// Each chunk of strip bytes passes through segmentEncoder, a ZlibCoder in mode
				// childWindow writing into segmentDataStream. Whatever it has produced so far is
				// taken from the stream's buffer up to its position and then sent through the
				// outer encoder.
				case TiffCompression.valuesHandle:
				case TiffCompression.activeValues:
					{
						byte[] segmentDeflatedBuffer = null;
						long segmentDeflatedBufferLength = 0;
						PdfMemoryStream segmentDataStream = new PdfMemoryStream(8388608);
						ZlibCoder segmentEncoder = new ZlibCoder(segmentDataStream, ZlibMode.childWindow, ZlibLevel.activeValues);

						jpegOptions.SecurityHandler.BeginParts((int)position, 0);
						for (int i = 0; i < this.stripOffsets.Length; i++)
						{
							inputStream.Seek(this.stripOffsets[i], SeekOrigin.Begin);
							StreamRegion region = new StreamRegion(inputStream, this.stripByteCounts[i]);

							bytesRead = region.Read(tempBuffer, 0, tempBuffer.Length);
							while (bytesRead > 0)
							{
								segmentDataStream.Position = 0;
								segmentEncoder.Write(tempBuffer, 0, bytesRead);
								segmentDeflatedBuffer = segmentDataStream.Buffer;
								segmentDeflatedBufferLength = segmentDataStream.Position;
								// The j + 1 and j + 2 guards keep a short final group inside the
								// produced length. Each full group of four keeps its first three
								// bytes.
								if (this.extraSamples != null)
								{
									bytesWritten = 0;
									for (int j = 0; j < segmentDeflatedBufferLength; j += 4)
									{
										buffer[bytesWritten++] = segmentDeflatedBuffer[j];
										if (j + 1 < segmentDeflatedBufferLength) { buffer[bytesWritten++] = segmentDeflatedBuffer[j + 1]; }
										if (j + 2 < segmentDeflatedBufferLength) { buffer[bytesWritten++] = segmentDeflatedBuffer[j + 2]; }
									}
									outputStream.Position = 0;
									encoder.Write(buffer, 0, bytesWritten);
									jpegOptions.SecurityHandler.WritePart(readBuffer, 0, (int)outputStream.Position, jpegOptions.DocumentStream);
								}
								else
								{
									outputStream.Position = 0;
									encoder.Write(segmentDeflatedBuffer, 0, (int)segmentDeflatedBufferLength);
									jpegOptions.SecurityHandler.WritePart(readBuffer, 0, (int)outputStream.Position, jpegOptions.DocumentStream);
								}

								bytesRead = region.Read(tempBuffer, 0, tempBuffer.Length);
							}

							// At the end of each strip segmentEncoder is finished, and its
							// remaining output goes through the same alpha handling as the chunks.
							segmentDataStream.Position = 0;
							segmentEncoder.Finish();
							segmentEncoder.Flush();
							segmentDeflatedBuffer = segmentDataStream.Buffer;
							segmentDeflatedBufferLength = segmentDataStream.Position;
							if (segmentDeflatedBufferLength > 0)
							{
								if (this.extraSamples != null)
								{
									bytesWritten = 0;
									for (int j = 0; j < segmentDeflatedBufferLength; j += 4)
									{
										buffer[bytesWritten++] = segmentDeflatedBuffer[j];
										if (j + 1 < segmentDeflatedBufferLength) { buffer[bytesWritten++] = segmentDeflatedBuffer[j + 1]; }
										if (j + 2 < segmentDeflatedBufferLength) { buffer[bytesWritten++] = segmentDeflatedBuffer[j + 2]; }
									}
									outputStream.Position = 0;
									encoder.Write(buffer, 0, bytesWritten);
									jpegOptions.SecurityHandler.WritePart(readBuffer, 0, (int)outputStream.Position, jpegOptions.DocumentStream);
								}
								else
								{
									outputStream.Position = 0;
									encoder.Write(segmentDeflatedBuffer, 0, (int)segmentDeflatedBufferLength);
									jpegOptions.SecurityHandler.WritePart(readBuffer, 0, (int)outputStream.Position, jpegOptions.DocumentStream);
								}
							}
						}

						outputStream.Position = 0;
						encoder.Finish();
						encoder.Flush();
						jpegOptions.SecurityHandler.WritePart(readBuffer, 0, (int)outputStream.Position, jpegOptions.DocumentStream);
						jpegOptions.SecurityHandler.EndParts(jpegOptions.DocumentStream);
					}
					break;
				case TiffCompression.currentHandler:
					{
						byte[] segmentDeflatedBuffer = null;
						long segmentDeflatedBufferLength = 0;
						MemoryStream decoderStream = new MemoryStream(tempBuffer);
						// Decoded bytes land in predictorStream, and its Buffer up to Position is
						// the data for the current chunk.
						PdfMemoryStream predictorStream = new PdfMemoryStream(8388608);
						LzwDecoder decoder = new LzwDecoder(null, true);
						int[] predictor = new int[4];
						int colorComp = 0;
						int remainder = 0;
						// The component count is 1 by default, 3 for optionsMap and 4 for
						// logToken, plus one when there are extra samples; RGB with alpha gives 4.
						int noComps = 1;
						switch (this.colorSpace)
						{
							case TiffPhotometric.optionsMap: noComps = 3; break;
							case TiffPhotometric.logToken: noComps = 4; break;
						}
						if (this.extraSamples != null) { noComps++; }

						int width = (int)this.ImageWidth;

						jpegOptions.SecurityHandler.BeginParts((int)position, 0);
						for (int i = 0; i < this.stripOffsets.Length; i++)
						{
							// The predictor state and the LZW decoder are reset at each strip,
							// because every strip begins a new row and a new code stream.
							predictor[0] = predictor[1] = predictor[2] = predictor[3] = 0;
							colorComp = 0;
							remainder = 0;

							decoder.Initialize(null, true);
							decoder.InternalReset();

							inputStream.Seek(this.stripOffsets[i], SeekOrigin.Begin);
							StreamRegion region = new StreamRegion(inputStream, this.stripByteCounts[i]);

							bytesRead = region.Read(tempBuffer, 0, tempBuffer.Length);
							while (bytesRead > 0)
							{
								// decoderStream wraps tempBuffer, so the decoder reads the bytes
								// just copied in from the region.
								decoderStream.Position = 0;
								predictorStream.Position = 0;
								decoder.Reset();
								decoder.Decode(decoderStream, predictorStream);

								segmentDeflatedBuffer = predictorStream.Buffer;
								segmentDeflatedBufferLength = predictorStream.Position;
								if (this.predictor == 2)
								{
									// Undoes horizontal differencing: each byte adds the previous
									// byte of the same component. The remainder counter resets the
									// running values at the end of each row of width * noComps
									// bytes. With 3 components and width 2, the row 10 20 30 5 5 5
									// becomes 10 20 30 15 25 35.
									for (int j = 0; j < segmentDeflatedBufferLength; j++)
									{
										colorComp = j % noComps;

										segmentDeflatedBuffer[j] = (byte)((segmentDeflatedBuffer[j] + predictor[colorComp]) % 256);
										predictor[colorComp] = segmentDeflatedBuffer[j];

										remainder++;
										remainder %= width * noComps;

										if (remainder == 0)
										{
											predictor[0] = predictor[1] = predictor[2] = predictor[3] = 0;
											remainder = 0;
											colorComp = 0;
										}
									}
								}

								if (this.extraSamples != null)
								{
									bytesWritten = 0;
									for (int j = 0; j < segmentDeflatedBufferLength; j += 4)
									{
										buffer[bytesWritten++] = segmentDeflatedBuffer[j];
										if (j + 1 < segmentDeflatedBufferLength) { buffer[bytesWritten++] = segmentDeflatedBuffer[j + 1]; }
										if (j + 2 < segmentDeflatedBufferLength) { buffer[bytesWritten++] = segmentDeflatedBuffer[j + 2]; }
									}
									outputStream.Position = 0;
									encoder.Write(buffer, 0, bytesWritten);
									jpegOptions.SecurityHandler.WritePart(readBuffer, 0, (int)outputStream.Position, jpegOptions.DocumentStream);
								}
								else
								{
									outputStream.Position = 0;
									encoder.Write(segmentDeflatedBuffer, 0, (int)segmentDeflatedBufferLength);
									jpegOptions.SecurityHandler.WritePart(readBuffer, 0, (int)outputStream.Position, jpegOptions.DocumentStream);
								}
								bytesRead = region.Read(tempBuffer, 0, tempBuffer.Length);
							}
						}

						outputStream.Position = 0;
						encoder.Finish();
						encoder.Flush();
						jpegOptions.SecurityHandler.WritePart(readBuffer, 0, (int)outputStream.Position, jpegOptions.DocumentStream);
						jpegOptions.SecurityHandler.EndParts(jpegOptions.DocumentStream);
					}
					break;
			}
		}

		/// <summary>
		/// Writes the soft mask data when the image is saved.
		/// </summary>
		/// <param name="inputStream">TIFF file stream.</param>
		/// <param name="jpegOptions">Output options.</param>
		/// <param name="position">Output position.</param>
		private void WriteMaskData(Stream inputStream, SaveContext jpegOptions, long position)
		{
			// The offsets are read only if WriteImageData has not already left them set.
			if (this.stripOffsets == null) { this.ReadStripOffsets(); }
			if (this.stripOffsets == null) { return; }

			// The mask uses 64 KiB chunks, and readBuffer is 90000 bytes for the compressed
			// output.
			byte[] tempBuffer = new byte[65536];
			byte[] buffer = new byte[65536];
			int bytesWritten = 0;
			byte[] readBuffer = new byte[90000];
			MemoryStream outputStream = new MemoryStream(readBuffer);
			ZlibCoder encoder = new ZlibCoder(outputStream, ZlibMode.logID, ZlibLevel.activeValues);

			int bytesRead = 0;

			switch (this.compression)
			{
				case TiffCompression.logID:
					{
						jpegOptions.SecurityHandler.BeginParts((int)position, 0);
						for (int i = 0; i < this.stripOffsets.Length; i++)
						{
							inputStream.Seek(this.stripOffsets[i], SeekOrigin.Begin);
							StreamRegion region = new StreamRegion(inputStream, this.stripByteCounts[i]);

							bytesRead = region.Read(tempBuffer, 0, tempBuffer.Length);
							while (bytesRead > 0)
							{
								bytesWritten = 0;
								// Keeps the byte at j + 3 of each 4-byte pixel, so a full
								// 65536-byte chunk yields 16384 alpha bytes.
								for (int j = 0; j < bytesRead; j += 4) { buffer[bytesWritten++] = tempBuffer[j + 3]; }

								outputStream.Position = 0;
								encoder.Write(buffer, 0, bytesWritten);
								jpegOptions.SecurityHandler.WritePart(readBuffer, 0, (int)outputStream.Position, jpegOptions.DocumentStream);

								bytesRead = region.Read(tempBuffer, 0, tempBuffer.Length);
							}
						}

						outputStream.Position = 0;
						encoder.Finish();
						encoder.Flush();
						jpegOptions.SecurityHandler.WritePart(readBuffer, 0, (int)outputStream.Position, jpegOptions.DocumentStream);
						jpegOptions.SecurityHandler.EndParts(jpegOptions.DocumentStream);
					}
					break;
				case TiffCompression.valuesHandle:
				case TiffCompression.activeValues:
					{
						byte[] segmentDeflatedBuffer = null;
						long segmentDeflatedBufferLength = 0;
						PdfMemoryStream segmentDataStream = new PdfMemoryStream(8388608);
						ZlibCoder segmentEncoder = new ZlibCoder(segmentDataStream, ZlibMode.childWindow, ZlibLevel.activeValues);

						jpegOptions.SecurityHandler.BeginParts((int)position, 0);
						for (int i = 0; i < this.stripOffsets.Length; i++)
						{
							inputStream.Seek(this.stripOffsets[i], SeekOrigin.Begin);
							StreamRegion region = new StreamRegion(inputStream, this.stripByteCounts[i]);

							bytesRead = region.Read(tempBuffer, 0, tempBuffer.Length);
							while (bytesRead > 0)
							{
								segmentDataStream.Position = 0;
								segmentEncoder.Write(tempBuffer, 0, bytesRead);
								segmentDeflatedBuffer = segmentDataStream.Buffer;
								segmentDeflatedBufferLength = segmentDataStream.Position;

								bytesWritten = 0;
								for (int j = 0; j < segmentDeflatedBufferLength; j += 4)
								{
									// Only a complete group of four yields an alpha byte. The
									// buffer is written out whenever it fills, because the segment
									// output can be larger than the buffer.
									if (j + 3 < segmentDeflatedBufferLength) { buffer[bytesWritten++] = segmentDeflatedBuffer[j + 3]; }
									if (bytesWritten == buffer.Length)
									{
										outputStream.Position = 0;
										encoder.Write(buffer, 0, bytesWritten);
										jpegOptions.SecurityHandler.WritePart(readBuffer, 0, (int)outputStream.Position, jpegOptions.DocumentStream);
										bytesWritten = 0;
									}
								}

								// Writes whatever alpha bytes are left over from this chunk after
								// the in-loop writes.
								outputStream.Position = 0;
								encoder.Write(buffer, 0, bytesWritten);
								jpegOptions.SecurityHandler.WritePart(readBuffer, 0, (int)outputStream.Position, jpegOptions.DocumentStream);

								bytesRead = region.Read(tempBuffer, 0, tempBuffer.Length);
							}

							segmentDataStream.Position = 0;
							segmentEncoder.Finish();
							segmentEncoder.Flush();
							segmentDeflatedBuffer = segmentDataStream.Buffer;
							segmentDeflatedBufferLength = segmentDataStream.Position;
							// The finished tail of segmentEncoder for each strip is scanned for
							// alpha bytes in the same way.
							if (segmentDeflatedBufferLength > 0)
							{
								bytesWritten = 0;
								for (int j = 0; j < segmentDeflatedBufferLength; j += 4)
								{
									if (j + 3 < segmentDeflatedBufferLength) { buffer[bytesWritten++] = segmentDeflatedBuffer[j + 3]; }
									if (bytesWritten == buffer.Length)
									{
										outputStream.Position = 0;
										encoder.Write(buffer, 0, bytesWritten);
										jpegOptions.SecurityHandler.WritePart(readBuffer, 0, (int)outputStream.Position, jpegOptions.DocumentStream);
										bytesWritten = 0;
									}
								}

								outputStream.Position = 0;
								encoder.Write(buffer, 0, bytesWritten);
								jpegOptions.SecurityHandler.WritePart(readBuffer, 0, (int)outputStream.Position, jpegOptions.DocumentStream);
							}
						}

						outputStream.Position = 0;
						encoder.Finish();
						encoder.Flush();
						jpegOptions.SecurityHandler.WritePart(readBuffer, 0, (int)outputStream.Position, jpegOptions.DocumentStream);
						jpegOptions.SecurityHandler.EndParts(jpegOptions.DocumentStream);
					}
					break;
				case TiffCompression.currentHandler:
					{
						byte[] segmentDeflatedBuffer = null;
						long segmentDeflatedBufferLength = 0;
						MemoryStream decoderStream = new MemoryStream(tempBuffer);
						PdfMemoryStream predictorStream = new PdfMemoryStream(8388608);
						LzwDecoder decoder = new LzwDecoder(null, true);
						int[] predictor = new int[4];
						int colorComp = 0;
						int remainder = 0;
						// The component count here is 3, or 4 with extra samples, whatever the
						// color space, unlike WriteImageData.
						int noComps = 3;
						if (this.extraSamples != null) { noComps = 4; }

						int width = (int)this.ImageWidth;

						jpegOptions.SecurityHandler.BeginParts((int)position, 0);
						for (int i = 0; i < this.stripOffsets.Length; i++)
						{
							predictor[0] = predictor[1] = predictor[2] = predictor[3] = 0;
							colorComp = 0;
							remainder = 0;

							decoder.Initialize(null, true);
							decoder.InternalReset();

							inputStream.Seek(this.stripOffsets[i], SeekOrigin.Begin);
							StreamRegion region = new StreamRegion(inputStream, this.stripByteCounts[i]);

							bytesRead = region.Read(tempBuffer, 0, tempBuffer.Length);
							while (bytesRead > 0)
							{
								decoderStream.Position = 0;
								predictorStream.Position = 0;
								decoder.Decode(decoderStream, predictorStream);

								segmentDeflatedBuffer = predictorStream.Buffer;
								segmentDeflatedBufferLength = predictorStream.Position;
								// The same per-row differencing undo as in WriteImageData, so the
								// alpha byte read below is the reconstructed value.
								if (this.predictor == 2)
								{
									for (int j = 0; j < segmentDeflatedBufferLength; j++)
									{
										colorComp = j % noComps;

										segmentDeflatedBuffer[j] = (byte)((segmentDeflatedBuffer[j] + predictor[colorComp]) % 256);
										predictor[colorComp] = segmentDeflatedBuffer[j];

										remainder++;
										remainder %= width * noComps;

										if (remainder == 0)
										{
											predictor[0] = predictor[1] = predictor[2] = predictor[3] = 0;
											remainder = 0;
											colorComp = 0;
										}
									}
								}
								bytesWritten = 0;
								// Takes the fourth byte of each complete 4-byte group as the alpha
								// value.
								for (int j = 0; j < segmentDeflatedBufferLength; j += 4) { if (j + 3 < segmentDeflatedBufferLength) { buffer[bytesWritten++] = segmentDeflatedBuffer[j + 3]; } }

								outputStream.Position = 0;
								encoder.Write(buffer, 0, bytesWritten);
								jpegOptions.SecurityHandler.WritePart(readBuffer, 0, (int)outputStream.Position, jpegOptions.DocumentStream);

								bytesRead = region.Read(tempBuffer, 0, tempBuffer.Length);
							}
						}

						// Sends the final compressed tail, then closes the parts opened by
						// BeginParts.
						outputStream.Position = 0;
						encoder.Finish();
						encoder.Flush();
						jpegOptions.SecurityHandler.WritePart(readBuffer, 0, (int)outputStream.Position, jpegOptions.DocumentStream);
						jpegOptions.SecurityHandler.EndParts(jpegOptions.DocumentStream);
					}
					break;
			}
		}

		#endregion Methods
	}
}
