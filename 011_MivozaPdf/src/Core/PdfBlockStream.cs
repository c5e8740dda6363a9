namespace Mivoza.Pdf.Core
{
  using Mivoza.Pdf.Pcl;
  using System;
  using System.Collections.Generic;
  using System.ComponentModel;
  using System.IO;

  /// <summary>
  /// Implements <see cref="PdfStream" />. Stores data in blocks.
  /// </summary>
  /// <remarks>
  /// <para><see cref="PdfBlockStream" /> does not require contiguous array of bytes.</para>
  /// </remarks>
  [EditorBrowsable(EditorBrowsableState.Never)]
  public class PdfBlockStream : PdfStream
  {
    /// <summary>
    /// Size of one block.
    /// </summary>
    internal const int BlockSize = 1024;

    /// <summary>
    /// Blocks containing bytes.
    /// </summary>
    private List<byte[]> blocks;

    /// <summary>
    /// Stores length of the stream.
    /// </summary>
    private long length;

    /// <summary>
    /// Position of the cursor.
    /// </summary>
    private long position;

    /// <summary>
    /// Initializes new instance of <see cref="PdfBlockStream" />.
    /// </summary>
    public PdfBlockStream()
    {
      // One empty 1024-byte block exists from the start. Length stays 0 until something is
      // written; the blocks are capacity, not data.
      this.blocks = new List<byte[]>();
      this.blocks.Add(new byte[BlockSize]);
      this.position = 0;
      this.length = 0; // length, different from position.
    }

    /// <summary>
    /// Gets internal blocks containing bytes.
    /// </summary>
    internal List<byte[]> Blocks
    {
      get
      {
        return this.blocks;
      }
    }

    /// <summary>
    /// Gets length of the stream.
    /// </summary>
    public override long Length
    {
      get
      {
        return this.length;
      }
    }

    /// <summary>
    /// Gets or sets position of the cursor.
    /// </summary>
    public override long Position
    {
      get
      {
        return this.position;
      }

      set
      {
        // Assignments are ignored while the stream holds no data; otherwise only the upper bound
        // is clamped to Length.
        if (this.length > 0) // position may be set only if there is data in the stream.
        {
          this.position = value > this.length ? this.length : value;
        }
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
      if (this.length == 0 || this.position == this.length)
      {
        return 0;
      }

      // Maps a byte position to a block: position 2500 is block 2, offset 452.
      int blockIndex = (int)(this.position / BlockSize);
      int blockOffset = (int)(this.position - (blockIndex * BlockSize));
      // Never reads past Length, even though the last block may hold more bytes.
      int toRead = (int)Math.Min(this.length - this.position, count);

      // Fast path when the whole read lies in the current block. Otherwise the tail of this block
      // is copied first, then whole or partial following blocks.
      if (toRead <= BlockSize - blockOffset)
      {
        Array.Copy(this.blocks[blockIndex], blockOffset, buffer, offset, toRead);
      }
      else
      {
        Array.Copy(this.blocks[blockIndex], blockOffset, buffer, offset, BlockSize - blockOffset);
        offset += BlockSize - blockOffset;
        blockIndex++;
        int remaining = toRead - (BlockSize - blockOffset);

        while (remaining > 0)
        {
          int chunk = Math.Min(remaining, BlockSize);
          Array.Copy(this.blocks[blockIndex], 0, buffer, offset, chunk);
          offset += chunk;
          blockIndex++;
          remaining -= chunk;
        }
      }

      this.position += toRead;

      return toRead;
    }

    /// <summary>
    /// Reads one byte from the current position.
    /// </summary>
    /// <returns>Read byte.</returns>
    public override int ReadByte()
    {
      if (this.position == this.length)
      {
        return -1;
      }

      int blockIndex = (int)(this.position / BlockSize);
      int blockOffset = (int)(this.position - (blockIndex * BlockSize));
      this.position++;

      return this.blocks[blockIndex][blockOffset];
    }

    /// <summary>
    /// Writes count bytes from buffer at the specified offset into current position in the stream.
    /// </summary>
    /// <param name="buffer">Input buffer.</param>
    /// <param name="offset">Read from buffer at the specified offset.</param>
    /// <param name="count">Amount of the bytes to write.</param>
    public override void Write(byte[] buffer, int offset, int count)
    {
      if (count <= 0)
      {
        return;
      }

      // adjust blocks
      if (this.position + count > this.blocks.Count * BlockSize)
      {
        // Rounds the shortfall up to whole blocks. With one block, position 1000 and count 3000,
        // the shortfall is 2976, so 3 blocks are added, giving 4096 bytes of capacity.
        long missing = (this.position + count) - (this.blocks.Count * BlockSize);
        long newBlocks = (missing + BlockSize - 1) / BlockSize;

        for (int i = 0; i < newBlocks; i++)
        {
          this.blocks.Add(new byte[BlockSize]);
        }
      }

      // blocks are ready to write into.
      int blockIndex = (int)(this.position / BlockSize);
      int blockOffset = (int)(this.position - (blockIndex * BlockSize));

      if (count <= BlockSize - blockOffset)
      {
        Array.Copy(buffer, offset, this.blocks[blockIndex], blockOffset, count);
      }
      else
      {
        Array.Copy(buffer, offset, this.blocks[blockIndex], blockOffset, BlockSize - blockOffset);
        offset += BlockSize - blockOffset;
        blockIndex++;
        int remaining = count - (BlockSize - blockOffset);

        while (remaining > 0)
        {
          int chunk = Math.Min(remaining, BlockSize);
          Array.Copy(buffer, offset, this.blocks[blockIndex], 0, chunk);
          offset += chunk;
          blockIndex++;
          remaining -= chunk;
        }
      }

      this.position += count;
      // Length grows only when writing past it; overwriting existing bytes leaves it unchanged.
      if (this.position > this.length)
      {
        this.length = this.position;
      }
    }

    /// <summary>
    /// Writes one byte to the current position in stream.
    /// </summary>
    /// <param name="value">Byte to write.</param>
    public override void WriteByte(byte value)
    {
      // At the exact end of capacity a new block is appended with the byte in slot 0.
      if (this.position == this.blocks.Count * BlockSize)
      {
        byte[] block = new byte[BlockSize];
        block[0] = value;
        this.blocks.Add(block);
      }
      else
      {
        int blockIndex = (int)(this.position / BlockSize);
        int blockOffset = (int)(this.position - (blockIndex * BlockSize));
        this.blocks[blockIndex][blockOffset] = value;
      }

      this.position++;
      if (this.position > this.length)
      {
        this.length = this.position;
      }
    }

    /// <summary>
    /// Sets length of the stream.
    /// </summary>
    /// <param name="value">Length value.</param>
    /// <remarks>
    /// <para>May cut existing stream.</para>
    /// </remarks>
    public override void SetLength(long value)
    {
      // Number of blocks needed, rounded up: 2049 bytes need 3 blocks and 0 bytes need none. Extra
      // blocks are removed from the end.
      long requiredSize = (value + BlockSize - 1) / BlockSize;

      if (requiredSize >= this.blocks.Count)
      {
        requiredSize -= this.blocks.Count;

        for (int i = 0; i < requiredSize; i++)
        {
          this.blocks.Add(new byte[BlockSize]);
        }
      }
      else
      {
        // cut.
        for (int i = this.blocks.Count - 1; i >= requiredSize; i--)
        {
          this.blocks.RemoveAt(i);
        }
      }

      this.length = value;

      if (this.position > this.length)
      {
        // The cursor is pulled back so it never lies past the new length.
        this.position = this.length;
      }
    }

    /// <summary>
    /// Sets length of the stream.
    /// </summary>
    /// <param name="value">Length value.</param>
    /// <param name="truncate">Truncate memory any trim excess.</param>
    /// <remarks>
    /// <para>May cut existing stream.</para>
    /// </remarks>
    public void SetLength(long value, bool truncate)
    {
      // Without truncate only Length and the cursor change; the allocated blocks stay as they are.
      if (truncate)
      {
        this.SetLength(value);
      }
      else
      {
        this.length = value;

        if (this.position > this.length)
        {
          this.position = this.length;
        }
      }
    }

    /// <summary>
    /// Flushes data from cache to the stream.
    /// </summary>
    /// <remarks>
    /// <para>Has no effect on <see cref="PdfBlockStream" />.</para>
    /// </remarks>
    public override void Flush()
    {
    }

    /// <summary>
    /// Sets position of the cursor in the stream.
    /// </summary>
    /// <param name="offset">Offset.</param>
    /// <param name="origin"><see cref="SeekOrigin" /> sets relative position of the cursor.</param>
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
          // End is relative to Length: the offset is added, then the result is clamped to
          // 0..Length.
          this.position = this.length + offset;
          break;
      }

      if (this.position < 0)
      {
        this.position = 0;
      }

      if (this.position > this.length)
      {
        this.position = this.length;
      }

      return this.position;
    }

    /// <summary>
    /// Reads the next byte from the stream without advancing the current position in the stream.
    /// </summary>
    /// <returns>Next byte from the stream.</returns>
    public override int Peek()
    {
      if (this.position == this.length)
      {
        return -1;
      }

      int blockIndex = (int)(this.position / BlockSize);
      int blockOffset = (int)(this.position - (blockIndex * BlockSize));

      return this.blocks[blockIndex][blockOffset];
    }

    /// <summary>
    /// Copies into specified stream
    /// </summary>
    /// <param name="stream">Destination stream.</param>
    public override void WriteTo(Stream stream)
    {
      // Writes exactly Length bytes from the start in block-sized chunks; the cursor is neither
      // used nor moved.
      int blockIndex = 0;
      long remaining = this.length;

      while (remaining > 0)
      {
        int chunk = (int)Math.Min(remaining, BlockSize);
        stream.Write(this.blocks[blockIndex], 0, chunk);
        blockIndex++;
        remaining -= chunk;
      }
    }

    /// <summary>
    /// Clones this instance of <see cref="PdfBlockStream" />.
    /// </summary>
    /// <returns>Cloned instance.</returns>
    public override PdfStream Clone()
    {
      PdfBlockStream result = new PdfBlockStream();

      // The clone receives its own copy of every block, so writes, and blocks added or removed through
      // either stream, do not affect the other. Length and cursor are tracked separately.
      result.blocks = this.blocks.ConvertAll(block => (byte[])block.Clone());
      result.length = this.length;
      result.position = 0;

      return result;
    }

    /// <summary>
    /// Compacts internal structure, copies all the memory into new allocated array.
    /// </summary>
    /// <returns>Copy of stored data in <see cref="byte" />[] array.</returns>
    internal byte[] ToArray()
    {
      // Copies Length bytes from the start into one contiguous array; the cursor is not moved.
      byte[] result = new byte[this.length];
      int index = 0;
      int blockIndex = 0;
      long remaining = this.length;

      while (remaining > 0)
      {
        int chunk = (int)Math.Min(remaining, BlockSize);
        Array.Copy(this.blocks[blockIndex], 0, result, index, chunk);
        index += chunk;
        remaining -= chunk;
        blockIndex++;
      }

      return result;
    }

    /// <summary>
    /// Copies as much as possible into specified array.
    /// </summary>
    /// <param name="destination">Destination array.</param>
    internal void CopyToArray(byte[] destination)
    {
      int index = 0;
      int blockIndex = 0;
      // Copies from the start of the stream up to the smaller of Length and the destination size;
      // the cursor is ignored.
      long remaining = Math.Min(this.length, destination.Length);

      while (remaining > 0)
      {
        int chunk = (int)Math.Min(remaining, BlockSize);
        Array.Copy(this.blocks[blockIndex], 0, destination, index, chunk);
        index += chunk;
        remaining -= chunk;
        blockIndex++;
      }
    }

    /// <summary>
    /// Reads line into the buffer.
    /// </summary>
    /// <param name="outputBuffer">Buffer receiving the line.</param>
    /// <returns>Amount of bytes written to the buffer.</returns>
    internal int ReadLine(byte[] outputBuffer)
    {
      // Reads one line including its ending: "\n", "\r\n" or a lone "\r", or up to end of stream.
      // The buffer is not bounds-checked, so it must hold the longest line plus two bytes.
      int index = 0;

      for (int value = this.ReadByte(); value != -1; value = this.ReadByte())
      {
        outputBuffer[index++] = (byte)value;

        if (value == '\r')
        {
          value = this.Peek();

          if (value == '\n')
          {
            value = this.ReadByte();
            outputBuffer[index++] = (byte)value;
          }

          // Treating any '\r' as a line end makes the check below stop the loop. After a lone '\r'
          // the next byte is left unread.
          value = (int)'\n';
        }

        if (value == '\n')
        {
          break;
        }
      }

      return index;
    }
  }
}
