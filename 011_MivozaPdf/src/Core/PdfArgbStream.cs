namespace Mivoza.Pdf.Core
{
  using Mivoza.Pdf.Pcl;
  using System;
  using System.ComponentModel;
  using System.IO;

  /// <summary>
  /// Implements <see cref="PdfStream" />. Provides stream functionality for bitmap data stored in int[] array.
  /// </summary>
  /// <remarks>
  /// <para><see cref="PdfArgbStream"/> can be used when <see cref="PdfMemoryStream"/> is not an option:</para>
  /// <para>1. There is array of pixels representating bitmap stored in other format;</para>
  /// <para>2. Length of the array is greater than 2GB - limit for <see cref="Byte" />[] array.</para>
  /// <para>Another option is <see cref="PdfBlockStream" />.</para>
  /// </remarks>
  [EditorBrowsable(EditorBrowsableState.Never)]
  public class PdfArgbStream : PdfStream
  {
    /// <summary>
    /// Size of pixel element: 4 bytes - Alpha, R, G, B
    /// </summary>
    private const int PixelSize = 4;

    /// <summary>
    /// Pixel array.
    /// </summary>
    private int[] pixels;

    /// <summary>
    /// Position of the cursor.
    /// </summary>
    private long position;

    /// <summary>
    /// Initializes new instance of <see cref="PdfArgbStream" />.
    /// </summary>
    /// <param name="size">Amount of pixels</param>
    public PdfArgbStream(int size)
    {
      // The stream length is size times four bytes, so 1000 pixels give 4000 bytes.
      this.pixels = new int[size];
      this.position = 0L;
    }

    /// <summary>
    /// Initializes new instance of <see cref="PdfArgbStream" />.
    /// </summary>
    /// <param name="data">Bitmap data array.</param>
    public PdfArgbStream(int[] data)
    {
      // The caller's array is kept without copying. Changes made through it or through Buffer are
      // visible to the stream and the other way round.
      this.pixels = data;
      this.position = 0L;
    }

    /// <summary>
    /// Gets bitmap data array.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public int[] Buffer
    {
      get
      {
        return this.pixels;
      }
    }

    /// <summary>
    /// Gets length of the stream.
    /// </summary>
    public override long Length
    {
      get
      {
        return (long)this.pixels.Length * PixelSize;
      }
    }

    /// <summary>
    /// Gets or sets position of the cursor in the stream.
    /// </summary>
    public override long Position
    {
      get
      {
        return this.position;
      }

      set
      {
        // Only the upper bound is clamped; a value past the end becomes Length.
        this.position = value > this.pixels.Length * PixelSize ? this.pixels.Length * PixelSize : value;
      }
    }

    /// <summary>
    /// Indicates if data can be read from this stream.
    /// </summary>
    public override bool CanRead
    {
      get
      {
        return true;
      }
    }

    /// <summary>
    /// Indicates if data can be written to this stream.
    /// </summary>
    public override bool CanWrite
    {
      get
      {
        return true;
      }
    }

    /// <summary>
    /// Indicates if position of the cursor can be changed.
    /// </summary>
    public override bool CanSeek
    {
      get
      {
        return true;
      }
    }

    /// <summary>
    /// Reads count bytes from current position and copies them into the buffer at the specified offset.
    /// </summary>
    /// <param name="buffer">Output buffer.</param>
    /// <param name="offset">Write to buffer at the specified offset.</param>
    /// <param name="count">Amount of the bytes to read.</param>
    /// <returns>Read count bytes.</returns>
    public override int Read(byte[] buffer, int offset, int count)
    {
      // An empty array or a cursor at the end reads nothing.
      if (this.pixels.Length == 0 || this.position == this.pixels.Length * PixelSize)
      {
        return 0;
      }

      // The count is limited to the bytes left before the end.
      int read = (int)Math.Min((this.pixels.Length * PixelSize) - this.position, count);
      System.Buffer.BlockCopy(this.pixels, (int)this.position, buffer, offset, read);

      this.position += read;

      return read;
    }

    /// <summary>
    /// Reads one byte from the current position.
    /// </summary>
    /// <returns>Read byte.</returns>
    public override int ReadByte()
    {
      if (this.position == this.pixels.Length * PixelSize)
      {
        return -1;
      }

      return this.GetByte(this.position++);
    }

    /// <summary>
    /// Writes count bytes from buffer at the specified offset into current position in the stream.
    /// </summary>
    /// <param name="buffer">Input buffer.</param>
    /// <param name="offset">Read from buffer at the specified offset.</param>
    /// <param name="count">Amount of the bytes to write.</param>
    public override void Write(byte[] buffer, int offset, int count)
    {
    }

    /// <summary>
    /// Writes one byte to the current position in stream.
    /// </summary>
    /// <param name="value">Byte to write.</param>
    public override void WriteByte(byte value)
    {
    }

    /// <summary>
    /// Sets length of the stream.
    /// </summary>
    /// <param name="value"/>
    /// <remarks>
    /// <para>Length has no effect on <see cref="PdfArgbStream" />.</para>
    /// </remarks>
    public override void SetLength(long value)
    {
    }

    /// <summary>
    /// Flushes data from cache to the stream.
    /// </summary>
    /// <remarks>
    /// <para>Has no effect on <see cref="PdfArgbStream" />.</para>
    /// </remarks>
    public override void Flush()
    {
    }

    /// <summary>
    /// Sets position of the cursor in the stream.
    /// </summary>
    /// <param name="offset">Offset.</param>
    /// <param name="origin"><see cref="SeekOrigin" /> set relative position of the cursor.</param>
    /// <returns>Actual position of the cursor.</returns>
    public override long Seek(long offset, SeekOrigin origin)
    {
      switch (origin)
      {
        case SeekOrigin.Begin:
          this.position = offset;
          break;
        case SeekOrigin.Current:
          this.position += offset;
          break;
        case SeekOrigin.End:
          // End is relative to Length: the offset is added, so Seek(-10, End) on 4000 bytes gives
          // 3990. The result is then clamped to 0..Length.
          this.position = this.pixels.Length * PixelSize + offset;
          break;
      }

      if (this.position < 0)
      {
        this.position = 0;
      }

      if (this.position > this.pixels.Length * PixelSize)
      {
        this.position = this.pixels.Length * PixelSize;
      }

      return this.position;
    }

    /// <summary>
    /// Reads the next byte from the stream without advancing the current position in the stream.
    /// </summary>
    /// <returns>Next byte from the stream.</returns>
    public override int Peek()
    {
      if (this.position >= (long)this.pixels.Length * PixelSize)
      {
        return -1;
      }

      return this.GetByte(this.position);
    }

    /// <summary>
    /// Gets the byte at the specified byte index, in the same layout as <see cref="Read" />.
    /// </summary>
    /// <param name="index">Byte index in the stream.</param>
    /// <returns>Byte value.</returns>
    private int GetByte(long index)
    {
      return BitConverter.GetBytes(this.pixels[index / PixelSize])[index % PixelSize];
    }

    /// <summary>
    /// Copies into specified stream
    /// </summary>
    /// <param name="stream">Destination stream.</param>
    public override void WriteTo(Stream stream)
    {
    }

    /// <summary>
    /// Clones this instance of <see cref="PdfArgbStream" />.
    /// </summary>
    /// <returns>Cloned instance.</returns>
    public override PdfStream Clone()
    {
      // The clone shares the pixel array with this stream, so data changes show in both. Each has
      // its own cursor, starting at 0.
      PdfArgbStream result = new PdfArgbStream(this.pixels);
      result.position = 0L;
      return result;
    }
  }
}
