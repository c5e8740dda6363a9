using System.IO;
using Mivoza.Pdf.Core;

namespace Mivoza.Pdf.Pcl
{
	internal class PdfTokenizer
	{
		private PdfStream stream;

		internal PdfTokenizer(PdfStream stream)
		{
			this.stream = stream;
		}

		/// <summary>
		/// True for ASCII hex digits in either case.
		/// </summary>
		internal static bool IsHexDigit(int value)
		{
			if ((value >= '0' && value <= '9') || (value >= 'A' && value <= 'F') || (value >= 'a' && value <= 'f'))
			{
				return true;
			}
			return false;
		}

		/// <summary>
		/// Returns the value of a hex digit, e.g. 'c' gives 12; any other byte gives 0.
		/// </summary>
		internal static int HexValue(int value)
		{
			if (value >= '0' && value <= '9')
				return value - '0';
			if (value >= 'A' && value <= 'F')
				return value - 'A' + 10;
			if (value >= 'a' && value <= 'f')
				return value - 'a' + 10;
			return 0;
		}

		/// <summary>
		/// Maps a bare keyword in the first length bytes to its kind by length and exact
		/// bytes; an empty or unknown word gives the fallback kind. The first byte is read only
		/// when the length is positive.
		/// </summary>
		internal static PdfTokenType KeywordType(byte[] buffer, int length)
		{
			if (length > 0)
			{
				switch (buffer[0])
				{
					case (byte)'R':
						if ((length == 1) && (buffer[0] == 'R'))
							return PdfTokenType.optionsMap;
						break;
					case (byte)'e':
						if ((length == 6) && (buffer[0] == 'e') && (buffer[1] == 'n') && (buffer[2] == 'd')
							 && (buffer[3] == 'o') && (buffer[4] == 'b') && (buffer[5] == 'j'))
							return PdfTokenType.valuesHandle;
						if ((length == 9) && (buffer[0] == 'e') && (buffer[1] == 'n') && (buffer[2] == 'd') && (buffer[3] == 's')
							 && (buffer[4] == 't') && (buffer[5] == 'r') && (buffer[6] == 'e') && (buffer[7] == 'a') && (buffer[8] == 'm')
							 )
							return PdfTokenType.handlerLength;
						break;
					case (byte)'f':
						if ((length == 5) && (buffer[0] == 'f') && (buffer[1] == 'a') && (buffer[2] == 'l')
							 && (buffer[3] == 's') && (buffer[4] == 'e'))
							return PdfTokenType.currentHandler;
						break;
					case (byte)'n':
						if ((length == 4) && (buffer[0] == 'n') && (buffer[1] == 'u') && (buffer[2] == 'l') && (buffer[3] == 'l')
							 )
							return PdfTokenType.activeValues;
						break;
					case (byte)'o':
						if ((length == 3) && (buffer[0] == 'o') && (buffer[1] == 'b') && (buffer[2] == 'j'))
							return PdfTokenType.keywordsCount;
						break;
					case (byte)'s':
						if ((length == 6) && (buffer[0] == 's') && (buffer[1] == 't') && (buffer[2] == 'r') && (buffer[3] == 'e')
							 && (buffer[4] == 'a') && (buffer[5] == 'm'))
							return PdfTokenType.activeQuery;
						if ((length == 9) && (buffer[0] == 's') && (buffer[1] == 't') && (buffer[2] == 'a') && (buffer[3] == 'r')
							 && (buffer[4] == 't') && (buffer[5] == 'x') && (buffer[6] == 'r') && (buffer[7] == 'e') && (buffer[8] == 'f')
							 )
							return PdfTokenType.versionInstance;
						break;
					case (byte)'t':
						if ((length == 4) && (buffer[0] == 't') && (buffer[1] == 'r') && (buffer[2] == 'u') && (buffer[3] == 'e')
							 )
							return PdfTokenType.fontInitialized;
						if ((length == 7) && (buffer[0] == 't') && (buffer[1] == 'r') && (buffer[2] == 'a') && (buffer[3] == 'i')
							 && (buffer[4] == 'l') && (buffer[5] == 'e') && (buffer[6] == 'r'))
							return PdfTokenType.logToken;
						break;
					case (byte)'x':
						if ((length == 4) && (buffer[0] == 'x') && (buffer[1] == 'r') && (buffer[2] == 'e') && (buffer[3] == 'f')
							)
							return PdfTokenType.firstLine;
						break;
				}
			}
			return PdfTokenType.childTimer;
		}

		/// <summary>
		/// Skips bytes while the test passes, then steps back one byte so the first byte that fails
		/// the test is read again; nothing is stepped back at end of stream.
		/// </summary>
		internal void SkipWhiteSpace()
		{
			int read;
			while (PdfSyntax.IsWhiteSpace(read = stream.ReadByte()))
				;
			if (read != -1)
				stream.Seek(-1, SeekOrigin.Current);
		}

		/// <summary>
		/// Skips a comment up to and including the first CR or LF, or to end of stream.
		/// </summary>
		internal void SkipComment()
		{
			int read;
			do
			{
				read = stream.ReadByte();
			} while ((read != '\n') && (read != '\r') && (read != -1));
		}

		/// <summary>
		/// Reads a number token into the buffer: an optional sign or digit, more digits, then an
		/// optional '.' and fraction. The kind switches to the real-number value once a '.'
		/// appears; a lone sign returns length 1.
		/// </summary>
		internal int ReadNumber(byte[] buffer, out PdfTokenType type)
		{
			var num = 0;
			type = PdfTokenType.logID;
			var flag = false;
			var flag2 = false;
			var read = this.stream.ReadByte();
			switch (read)
			{
				case -1:
					break;
				// A leading '.' starts a fraction at once, as in ".5".
				case 46:
					buffer[num++] = (byte)read;
					type = PdfTokenType.childWindow;
					flag = true;
					break;
				case 43:
				case 45:
				case 48:
				case 49:
				case 50:
				case 51:
				case 52:
				case 53:
				case 54:
				case 55:
				case 56:
				case 57:
					buffer[num++] = (byte)read;
					flag2 = true;
					break;
				default:
					this.stream.Seek(-1, SeekOrigin.Current);
					break;
			}
			if (flag2)
			{
				var flag3 = false;
				while (num < buffer.Length)
				{
					read = this.stream.ReadByte();
					switch (read)
					{
						case -1:
							flag3 = true;
							break;
						case 46:
							buffer[num++] = (byte)read;
							type = PdfTokenType.childWindow;
							flag = true;
							flag3 = true;
							break;
						// A '/' directly after digits ends the number and is left for the next
						// token.
						case 47:
							this.stream.Seek(-1, SeekOrigin.Current);
							flag3 = true;
							break;
						default:
							switch (read)
							{
								case 48:
								case 49:
								case 50:
								case 51:
								case 52:
								case 53:
								case 54:
								case 55:
								case 56:
								case 57:
									buffer[num++] = (byte)read;
									break;
								default:
									this.stream.Seek(-1, SeekOrigin.Current);
									flag3 = true;
									break;
							}
							break;
					}
					if (flag3)
					{
						break;
					}
				}
			}
			if (flag)
			{
				var flag4 = false;
				while (num < buffer.Length)
				{
					read = this.stream.ReadByte();
					switch (read)
					{
						case -1:
							flag4 = true;
							break;
						case 48:
						case 49:
						case 50:
						case 51:
						case 52:
						case 53:
						case 54:
						case 55:
						case 56:
						case 57:
							buffer[num++] = (byte)read;
							break;
						default:
							this.stream.Seek(-1, SeekOrigin.Current);
							flag4 = true;
							break;
					}
					if (flag4)
					{
						break;
					}
				}
			}
			return num;
		}

		/// <summary>
		/// Reads a name body after its '/' into the buffer, decoding "#xx" escapes, until a
		/// delimiter, whitespace or end of stream; returns the number of bytes stored, capped at
		/// the buffer length.
		/// </summary>
		internal int ReadName(byte[] buffer)
		{
			var num = 0;
			var flag = false;
			while (num < buffer.Length)
			{
				var read = this.stream.ReadByte();
				switch (read)
				{
					case -1:
						flag = true;
						break;
					case 0:
					case 9:
					case 10:
					case 12:
					case 13:
					case 32:
					case 37:
					case 40:
					case 41:
					case 47:
					case 60:
					case 62:
					case 91:
					case 93:
					case 123:
					case 125:
						this.stream.Seek(-1, SeekOrigin.Current);
						flag = true;
						break;
					case 35:
					{
						var num2 = 0;
						read = this.stream.ReadByte();
						switch (read)
						{
							case -1:
								flag = true;
								break;
							case 48:
							case 49:
							case 50:
							case 51:
							case 52:
							case 53:
							case 54:
							case 55:
							case 56:
							case 57:
								// The first hex digit supplies the high nibble, e.g. "#4" gives
								// 0x40; the second digit is added below, so "#41" stores 0x41.
								num2 = (read - 48 << 4);
								break;
							case 58:
							case 59:
							case 60:
							// Bytes ':' through '@' sit between '9' and 'A' in ASCII, so they
							// would wrongly pass a range test; they end the name, and the byte is
							// pushed back for the next token.
							case 61:
							case 62:
							case 63:
							case 64:
								this.stream.Seek(-1, SeekOrigin.Current);
								flag = true;
								break;
							default:
								if (read >= 65 && read <= 70)
								{
									num2 = (read - 65 + 10 << 4);
								}
								else if (read >= 97 && read <= 102)
								{
									num2 = (read - 97 + 10 << 4);
								}
								else
								{
									this.stream.Seek(-1, SeekOrigin.Current);
									flag = true;
								}
								break;
						}
						// A '#' not followed by a hex digit ends the name without storing anything
						// for the escape, and the digit-less byte stays in the stream.
						if (flag)
						{
							break;
						}
						read = this.stream.ReadByte();
						switch (read)
						{
							// At end of stream after one hex digit, only the high nibble is
							// stored, e.g. "#4" stores 0x40.
							case -1:
								buffer[num++] = (byte)num2;
								flag = true;
								break;
							case 48:
							case 49:
							case 50:
							case 51:
							case 52:
							case 53:
							case 54:
							case 55:
							case 56:
							case 57:
								read -= 48;
								break;
							case 58:
							case 59:
							case 60:
							case 61:
							case 62:
							case 63:
							case 64:
								this.stream.Seek(-1, SeekOrigin.Current);
								flag = true;
								break;
							default:
								if (read >= 97 && read <= 102)
								{
									// Subtracting 87 maps 'a'..'f' to 10..15, and subtracting 55
									// maps 'A'..'F' to 10..15.
									read -= 87;
								}
								else if (read >= 65 && read <= 70)
								{
									read -= 55;
								}
								else
								{
									this.stream.Seek(-1, SeekOrigin.Current);
									flag = true;
								}
								break;
						}
						if (!flag)
						{
							buffer[num++] = (byte)(num2 + read);
						}
						break;
					}
					default:
						buffer[num++] = (byte)read;
						break;
				}
				if (flag)
				{
					break;
				}
			}
			return num;
		}

		/// <summary>
		/// Reads a literal string after its opening '(' and returns its decoded length. The depth
		/// starts at 1, so balanced inner parentheses are kept and only the matching ')' ends the
		/// string.
		/// </summary>
		internal int ReadLiteralString(byte[] buffer)
		{
			var num = 0;
			var num2 = 0;
			var num3 = 1;
			var num4 = 0;
			var num5 = 0;
			while (num < buffer.Length)
			{
				num5 = this.stream.ReadByte();
				switch (num5)
				{
					case 40:
						num3++;
						buffer[num++] = (byte)num5;
						break;
					case 41:
						num3--;
						if (num3 == 0)
						{
							num2 = num;
							// Setting the index to the buffer length ends the loop; the real
							// length is returned from num2. If the buffer fills first, num2 stays
							// 0 and the result is 0.
							num = buffer.Length;
						}
						else
						{
							buffer[num++] = (byte)num5;
						}
						break;
					case 92:
						num5 = this.stream.ReadByte();
						switch (num5)
						{
							// A backslash before a line end is a line continuation and adds
							// nothing; after CR an optional LF is also consumed.
							case 10:
								break;
							case 13:
								num5 = this.stream.ReadByte();
								if (num5 != 10 && num5 != -1)
								{
									this.stream.Seek(-1, SeekOrigin.Current);
								}
								break;
							case 40:
								buffer[num++] = 40;
								break;
							case 41:
								buffer[num++] = 41;
								break;
							case 92:
								buffer[num++] = 92;
								break;
							case 110:
								buffer[num++] = 10;
								break;
							case 114:
								buffer[num++] = 13;
								break;
							case 116:
								buffer[num++] = 9;
								break;
							case 48:
							case 49:
							case 50:
							case 51:
							case 52:
							case 53:
							case 54:
							case 55:
							case 56:
							case 57:
								// Up to three octal digits are read, e.g. "\101" gives 65. The
								// test accepts '8' and '9', which are folded in with weight 8, and
								// the value is truncated to a byte.
								num4 = num5 - 48;
								num5 = this.stream.ReadByte();
								if (num5 >= 48 && num5 <= 57)
								{
									num4 = num4 * 8 + (num5 - 48);
									num5 = this.stream.ReadByte();
									if (num5 >= 48 && num5 <= 57)
									{
										num4 = num4 * 8 + (num5 - 48);
									}
									else if (num5 != -1)
									{
										this.stream.Seek(-1, SeekOrigin.Current);
									}
								}
								else if (num5 != -1)
								{
									this.stream.Seek(-1, SeekOrigin.Current);
								}
								buffer[num++] = (byte)num4;
								break;
							// Any other escaped byte stands for itself, except 'b' and 'f', which
							// become backspace and form feed.
							default:
								if (num5 == -1)
								{
									num2 = num;
									num = buffer.Length;
								}
								else if (num5 == 98)
								{
									buffer[num++] = 8;
								}
								else if (num5 == 102)
								{
									buffer[num++] = 12;
								}
								else
								{
									buffer[num++] = (byte)num5;
								}
								break;
						}
						break;
					default:
						if (num5 == -1)
						{
							num2 = num;
							num = buffer.Length;
						}
						else
						{
							buffer[num++] = (byte)num5;
						}
						break;
				}
			}
			return num2;
		}

		/// <summary>
		/// Reads a hex string after its '&lt;' up to '&gt;' or end of stream, skipping whitespace
		/// and other non-hex bytes and packing digit pairs, e.g. "4 1" gives 0x41. A trailing odd
		/// digit is dropped, and the returned length is 0 if the buffer fills before '&gt;'.
		/// </summary>
		internal int ReadHexString(byte[] buffer)
		{
			var num = 0;
			var result = 0;
			var flag = false;
			var num2 = 0;
			while (num < buffer.Length)
			{
				var read = this.stream.ReadByte();
				switch (read)
				{
					case -1:
					case 62:
						result = num;
						num = buffer.Length;
						break;
					default:
						switch (read)
						{
							case 0:
							case 9:
							case 10:
							case 11:
							case 12:
							case 13:
							case 32:
							case 58:
							case 59:
							case 60:
							case 61:
							case 63:
							case 64:
								break;
							default:
								switch (read)
								{
									case 48:
									case 49:
									case 50:
									case 51:
									case 52:
									case 53:
									case 54:
									case 55:
									case 56:
									case 57:
									case 65:
									case 66:
									case 67:
									case 68:
									case 69:
									case 70:
									case 97:
									case 98:
									case 99:
									case 100:
									case 101:
									case 102:
										if (flag)
										{
											buffer[num] = (byte)(num2 * 16 + HexValue(read));
											num++;
										}
										else
										{
											num2 = HexValue(read);
										}
										flag = !flag;
										break;
								}
								break;
						}
						break;
				}
			}
			return result;
		}

		/// <summary>
		/// Returns the next token's length and kind, skipping whitespace and comments first.
		/// Delimiters return length 0, a stray ')' or a single '&gt;' gives the kind set by that
		/// branch and -1, and any other byte starts a keyword.
		/// </summary>
		internal int NextToken(byte[] buffer, out PdfTokenType type)
		{
			var num = 0;
			var num2 = 0;
			var flag = true;
			while (flag)
			{
				num2 = this.stream.ReadByte();
				switch (num2)
				{
					case -1:
						type = PdfTokenType.valuesList;
						return num;
					case 0:
					case 9:
					case 10:
					case 12:
					case 13:
					case 32:
						SkipWhiteSpace();
						continue;
					case 37:
						SkipComment();
						continue;
					case 40:
						num = ReadLiteralString(buffer);
						type = PdfTokenType.wrapperToken;
						return num;
					case 41:
						type = PdfTokenType.valuesPosition;
						flag = false;
						continue;
					case 43:
					case 45:
					case 46:
					case 48:
					case 49:
					case 50:
					case 51:
					case 52:
					case 53:
					case 54:
					case 55:
					case 56:
					case 57:
						// The first byte is pushed back so the number reader sees the sign, digit
						// or '.' itself.
						this.stream.Seek(-1, SeekOrigin.Current);
						num = ReadNumber(buffer, out type);
						return num;
					case 47:
						num = ReadName(buffer);
						type = PdfTokenType.rootNames;
						return num;
					case 60:
						// "<<" opens a dictionary; otherwise the byte after '<' is pushed back and
						// the hex string is read.
						num2 = this.stream.ReadByte();
						if (num2 == 60)
						{
							type = PdfTokenType.nextOutput;
						}
						else
						{
							this.stream.Seek(-1, SeekOrigin.Current);
							num = ReadHexString(buffer);
							type = PdfTokenType.wrapperToken;
						}
						return num;
					case 62:
						num2 = this.stream.ReadByte();
						if (num2 == 62)
						{
							type = PdfTokenType.userDataEnabled;
							return num;
						}
						type = PdfTokenType.valuesPosition;
						flag = false;
						continue;
					case 91:
						type = PdfTokenType.childKeywords;
						return num;
					case 93:
						type = PdfTokenType.cancelCache;
						return num;
					case 123:
						type = PdfTokenType.pathDisposed;
						return num;
					case 125:
						type = PdfTokenType.messageCollection;
						return num;
				}
				// Any other byte belongs to a keyword, so it is pushed back and read as part of
				// the word.
				this.stream.Seek(-1, SeekOrigin.Current);
				num = ReadName(buffer);
				type = KeywordType(buffer, num);
				return num;
			}
			type = PdfTokenType.valuesPosition;
			return -1;
		}
	}
}
