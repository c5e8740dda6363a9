using System.IO;
using Mivoza.Pdf.Core;

namespace Mivoza.Pdf.Pcl
{
	internal class PdfTokenizer
	{
		private PdfStream logID;

		internal PdfTokenizer(PdfStream logID)
		{
			this.logID = logID;
		}

		/// <summary>
		/// True for ASCII hex digits in either case.
		/// </summary>
		internal static bool DisableActivator(int logID)
		{
			if ((logID >= '0' && logID <= '9') || (logID >= 'A' && logID <= 'F') || (logID >= 'a' && logID <= 'f'))
			{
				return true;
			}
			return false;
		}

		/// <summary>
		/// Returns the value of a hex digit, e.g. 'c' gives 12; any other byte gives 0.
		/// </summary>
		internal static int DisconnectDockingPane(int logID)
		{
			if (logID >= '0' && logID <= '9')
				return logID - '0';
			if (logID >= 'A' && logID <= 'F')
				return logID - 'A' + 10;
			if (logID >= 'a' && logID <= 'f')
				return logID - 'a' + 10;
			return 0;
		}

		/// <summary>
		/// Maps a bare keyword in the first childWindow bytes to its kind by length and exact
		/// bytes; an empty or unknown word gives the fallback kind. The first byte is read only
		/// when the length is positive.
		/// </summary>
		internal static PdfTokenType BuildNode(byte[] logID, int childWindow)
		{
			if (childWindow > 0)
			{
				switch (logID[0])
				{
					case (byte)'R':
						if ((childWindow == 1) && (logID[0] == 'R'))
							return PdfTokenType.optionsMap;
						break;
					case (byte)'e':
						if ((childWindow == 6) && (logID[0] == 'e') && (logID[1] == 'n') && (logID[2] == 'd')
							 && (logID[3] == 'o') && (logID[4] == 'b') && (logID[5] == 'j'))
							return PdfTokenType.valuesHandle;
						if ((childWindow == 9) && (logID[0] == 'e') && (logID[1] == 'n') && (logID[2] == 'd') && (logID[3] == 's')
							 && (logID[4] == 't') && (logID[5] == 'r') && (logID[6] == 'e') && (logID[7] == 'a') && (logID[8] == 'm')
							 )
							return PdfTokenType.handlerLength;
						break;
					case (byte)'f':
						if ((childWindow == 5) && (logID[0] == 'f') && (logID[1] == 'a') && (logID[2] == 'l')
							 && (logID[3] == 's') && (logID[4] == 'e'))
							return PdfTokenType.currentHandler;
						break;
					case (byte)'n':
						if ((childWindow == 4) && (logID[0] == 'n') && (logID[1] == 'u') && (logID[2] == 'l') && (logID[3] == 'l')
							 )
							return PdfTokenType.activeValues;
						break;
					case (byte)'o':
						if ((childWindow == 3) && (logID[0] == 'o') && (logID[1] == 'b') && (logID[2] == 'j'))
							return PdfTokenType.keywordsCount;
						break;
					case (byte)'s':
						if ((childWindow == 6) && (logID[0] == 's') && (logID[1] == 't') && (logID[2] == 'r') && (logID[3] == 'e')
							 && (logID[4] == 'a') && (logID[5] == 'm'))
							return PdfTokenType.activeQuery;
						if ((childWindow == 9) && (logID[0] == 's') && (logID[1] == 't') && (logID[2] == 'a') && (logID[3] == 'r')
							 && (logID[4] == 't') && (logID[5] == 'x') && (logID[6] == 'r') && (logID[7] == 'e') && (logID[8] == 'f')
							 )
							return PdfTokenType.versionInstance;
						break;
					case (byte)'t':
						if ((childWindow == 4) && (logID[0] == 't') && (logID[1] == 'r') && (logID[2] == 'u') && (logID[3] == 'e')
							 )
							return PdfTokenType.fontInitialized;
						if ((childWindow == 7) && (logID[0] == 't') && (logID[1] == 'r') && (logID[2] == 'a') && (logID[3] == 'i')
							 && (logID[4] == 'l') && (logID[5] == 'e') && (logID[6] == 'r'))
							return PdfTokenType.logToken;
						break;
					case (byte)'x':
						if ((childWindow == 4) && (logID[0] == 'x') && (logID[1] == 'r') && (logID[2] == 'e') && (logID[3] == 'f')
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
		internal void DisconnectEditor()
		{
			int read;
			while (PdfSyntax.IsWhiteSpace(read = logID.ReadByte()))
				;
			if (read != -1)
				logID.Seek(-1, SeekOrigin.Current);
		}

		/// <summary>
		/// Skips a comment up to and including the first CR or LF, or to end of stream.
		/// </summary>
		internal void QuoteOptions()
		{
			int read;
			do
			{
				read = logID.ReadByte();
			} while ((read != '\n') && (read != '\r') && (read != -1));
		}

		/// <summary>
		/// Reads a number token into the buffer: an optional sign or digit, more digits, then an
		/// optional '.' and fraction. The kind switches to the real-number value once a '.'
		/// appears; a lone sign returns length 1.
		/// </summary>
		internal int ExitDrive(byte[] logID, out PdfTokenType childWindow)
		{
			var num = 0;
			childWindow = PdfTokenType.logID;
			var flag = false;
			var flag2 = false;
			var read = this.logID.ReadByte();
			switch (read)
			{
				case -1:
					break;
				// A leading '.' starts a fraction at once, as in ".5".
				case 46:
					logID[num++] = (byte)read;
					childWindow = PdfTokenType.childWindow;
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
					logID[num++] = (byte)read;
					flag2 = true;
					break;
				default:
					this.logID.Seek(-1, SeekOrigin.Current);
					break;
			}
			if (flag2)
			{
				var flag3 = false;
				while (num < logID.Length)
				{
					read = this.logID.ReadByte();
					switch (read)
					{
						case -1:
							flag3 = true;
							break;
						case 46:
							logID[num++] = (byte)read;
							childWindow = PdfTokenType.childWindow;
							flag = true;
							flag3 = true;
							break;
						// A '/' directly after digits ends the number and is left for the next
						// token.
						case 47:
							this.logID.Seek(-1, SeekOrigin.Current);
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
									logID[num++] = (byte)read;
									break;
								default:
									this.logID.Seek(-1, SeekOrigin.Current);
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
				while (num < logID.Length)
				{
					read = this.logID.ReadByte();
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
							logID[num++] = (byte)read;
							break;
						default:
							this.logID.Seek(-1, SeekOrigin.Current);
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
		internal int CleanWindow(byte[] logID)
		{
			var num = 0;
			var flag = false;
			while (num < logID.Length)
			{
				var read = this.logID.ReadByte();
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
						this.logID.Seek(-1, SeekOrigin.Current);
						flag = true;
						break;
					case 35:
					{
						var num2 = 0;
						read = this.logID.ReadByte();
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
								this.logID.Seek(-1, SeekOrigin.Current);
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
									this.logID.Seek(-1, SeekOrigin.Current);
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
						read = this.logID.ReadByte();
						switch (read)
						{
							// At end of stream after one hex digit, only the high nibble is
							// stored, e.g. "#4" stores 0x40.
							case -1:
								logID[num++] = (byte)num2;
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
								this.logID.Seek(-1, SeekOrigin.Current);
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
									this.logID.Seek(-1, SeekOrigin.Current);
									flag = true;
								}
								break;
						}
						if (!flag)
						{
							logID[num++] = (byte)(num2 + read);
						}
						break;
					}
					default:
						logID[num++] = (byte)read;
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
		internal int ListAspect(byte[] logID)
		{
			var num = 0;
			var num2 = 0;
			var num3 = 1;
			var num4 = 0;
			var num5 = 0;
			while (num < logID.Length)
			{
				num5 = this.logID.ReadByte();
				switch (num5)
				{
					case 40:
						num3++;
						logID[num++] = (byte)num5;
						break;
					case 41:
						num3--;
						if (num3 == 0)
						{
							num2 = num;
							// Setting the index to the buffer length ends the loop; the real
							// length is returned from num2. If the buffer fills first, num2 stays
							// 0 and the result is 0.
							num = logID.Length;
						}
						else
						{
							logID[num++] = (byte)num5;
						}
						break;
					case 92:
						num5 = this.logID.ReadByte();
						switch (num5)
						{
							// A backslash before a line end is a line continuation and adds
							// nothing; after CR an optional LF is also consumed.
							case 10:
								break;
							case 13:
								num5 = this.logID.ReadByte();
								if (num5 != 10 && num5 != -1)
								{
									this.logID.Seek(-1, SeekOrigin.Current);
								}
								break;
							case 40:
								logID[num++] = 40;
								break;
							case 41:
								logID[num++] = 41;
								break;
							case 92:
								logID[num++] = 92;
								break;
							case 110:
								logID[num++] = 10;
								break;
							case 114:
								logID[num++] = 13;
								break;
							case 116:
								logID[num++] = 9;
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
								num5 = this.logID.ReadByte();
								if (num5 >= 48 && num5 <= 57)
								{
									num4 = num4 * 8 + (num5 - 48);
									num5 = this.logID.ReadByte();
									if (num5 >= 48 && num5 <= 57)
									{
										num4 = num4 * 8 + (num5 - 48);
									}
									else if (num5 != -1)
									{
										this.logID.Seek(-1, SeekOrigin.Current);
									}
								}
								else if (num5 != -1)
								{
									this.logID.Seek(-1, SeekOrigin.Current);
								}
								logID[num++] = (byte)num4;
								break;
							// Any other escaped byte stands for itself, except 'b' and 'f', which
							// become backspace and form feed.
							default:
								if (num5 == -1)
								{
									num2 = num;
									num = logID.Length;
								}
								else if (num5 == 98)
								{
									logID[num++] = 8;
								}
								else if (num5 == 102)
								{
									logID[num++] = 12;
								}
								else
								{
									logID[num++] = (byte)num5;
								}
								break;
						}
						break;
					default:
						if (num5 == -1)
						{
							num2 = num;
							num = logID.Length;
						}
						else
						{
							logID[num++] = (byte)num5;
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
		internal int OrderContext(byte[] logID)
		{
			var num = 0;
			var result = 0;
			var flag = false;
			var num2 = 0;
			while (num < logID.Length)
			{
				var read = this.logID.ReadByte();
				switch (read)
				{
					case -1:
					case 62:
						result = num;
						num = logID.Length;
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
											logID[num] = (byte)(num2 * 16 + DisconnectDockingPane(read));
											num++;
										}
										else
										{
											num2 = DisconnectDockingPane(read);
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
		internal int FormatCondition(byte[] logID, out PdfTokenType childWindow)
		{
			var num = 0;
			var num2 = 0;
			var flag = true;
			while (flag)
			{
				num2 = this.logID.ReadByte();
				switch (num2)
				{
					case -1:
						childWindow = PdfTokenType.valuesList;
						return num;
					case 0:
					case 9:
					case 10:
					case 12:
					case 13:
					case 32:
						DisconnectEditor();
						continue;
					case 37:
						QuoteOptions();
						continue;
					case 40:
						num = ListAspect(logID);
						childWindow = PdfTokenType.wrapperToken;
						return num;
					case 41:
						childWindow = PdfTokenType.valuesPosition;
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
						this.logID.Seek(-1, SeekOrigin.Current);
						num = ExitDrive(logID, out childWindow);
						return num;
					case 47:
						num = CleanWindow(logID);
						childWindow = PdfTokenType.rootNames;
						return num;
					case 60:
						// "<<" opens a dictionary; otherwise the byte after '<' is pushed back and
						// the hex string is read.
						num2 = this.logID.ReadByte();
						if (num2 == 60)
						{
							childWindow = PdfTokenType.nextOutput;
						}
						else
						{
							this.logID.Seek(-1, SeekOrigin.Current);
							num = OrderContext(logID);
							childWindow = PdfTokenType.wrapperToken;
						}
						return num;
					case 62:
						num2 = this.logID.ReadByte();
						if (num2 == 62)
						{
							childWindow = PdfTokenType.userDataEnabled;
							return num;
						}
						childWindow = PdfTokenType.valuesPosition;
						flag = false;
						continue;
					case 91:
						childWindow = PdfTokenType.childKeywords;
						return num;
					case 93:
						childWindow = PdfTokenType.cancelCache;
						return num;
					case 123:
						childWindow = PdfTokenType.pathDisposed;
						return num;
					case 125:
						childWindow = PdfTokenType.messageCollection;
						return num;
				}
				// Any other byte belongs to a keyword, so it is pushed back and read as part of
				// the word.
				this.logID.Seek(-1, SeekOrigin.Current);
				num = CleanWindow(logID);
				childWindow = BuildNode(logID, num);
				return num;
			}
			childWindow = PdfTokenType.valuesPosition;
			return -1;
		}
	}
}
