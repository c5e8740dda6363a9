/*
 * Represents a color as three bytes for red, green and blue, each tied to a newly created RGB
 * color space, and supplies a long set of named colors. Every named-color getter builds a new
 * instance through the three-byte constructor. That constructor first chains to the parameterless
 * one, so the base class receives its color space before the bytes are stored. Components can be
 * changed in place through R, G and B, and Equals and GetHashCode compare only those three bytes.
 * GetComponents hands the bytes on as doubles from 0 to 1, the form PdfRgbColorSpace turns back
 * into bytes.
 */
using Mivoza.Pdf.Core;

namespace Mivoza.Pdf.Graphics
{
    public class PdfRgbColor : PdfColor
    {
        /// <summary>
        /// Each channel is a full byte, so every value from 0 to 255 is accepted without any check.
        /// A new instance leaves all three channels at their default of 0, which is black.
        /// </summary>
        private byte red;

        private byte green;

        private byte blue;

        /// <summary>
        /// Creates black, because the three fields keep their default of 0. Each instance receives
        /// its own new PdfRgbColorSpace object rather than a shared one.
        /// </summary>
        public PdfRgbColor() : base(new PdfRgbColorSpace())
        {
        }

        /// <summary>
        /// Chains to the parameterless constructor first, so the base class gets its color space
        /// before the bytes are stored. For example, new PdfRgbColor(100, 149, 237) yields the same
        /// bytes as CornflowerBlue and compares equal to it.
        /// </summary>
        public PdfRgbColor(byte r, byte g, byte b) : this()
        {
            red = r;
            green = g;
            blue = b;
        }

        /// <summary>
        /// The setters change this instance in place. Equals and GetHashCode read these same
        /// fields, so changing a component while the color is a key in a hashed collection leaves
        /// it filed under its old hash.
        /// </summary>
        public byte R
        {
            get
            {
                return red;
            }
            set
            {
                red = value;
            }
        }

        public byte G
        {
            get
            {
                return green;
            }
            set
            {
                green = value;
            }
        }

        public byte B
        {
            get
            {
                return blue;
            }
            set
            {
                blue = value;
            }
        }

        /// <summary>
        /// Two colors are equal when their three bytes match; the color space held by the base
        /// class is not compared. The as cast makes null, or any object that is not a PdfRgbColor,
        /// return false instead of throwing. A type derived from PdfRgbColor is still compared by
        /// its bytes.
        /// </summary>
        public override bool Equals(object obj)
        {
            PdfRgbColor other = obj as PdfRgbColor;

            if (other == null)
            {
                return false;
            }

            return other.R == red && other.G == green && other.B == blue;
        }

        /// <summary>
        /// Packs the bytes into one integer as red times 65536, plus green times 256, plus blue.
        /// The result runs from 0 to 16777215, so no two different colors share a hash. For
        /// CornflowerBlue (100, 149, 237) the sum is 6553600 + 38144 + 237 = 6591981. The largest
        /// possible sum stays far below the int limit, so it never overflows.
        /// </summary>
        public override int GetHashCode()
        {
            return ((red << 16) + (green << 8) + blue).GetHashCode();
        }

        /// <summary>
        /// Returns an independent color with the same bytes and its own new color space. Later
        /// changes to R, G or B on either object do not affect the other.
        /// </summary>
        public override PdfColor Copy()
        {
            PdfRgbColor copy = new PdfRgbColor(red, green, blue);
            return copy;
        }

        /// <summary>
        /// Returns this same instance, not a copy, so setting R, G or B on the result also changes
        /// the original color. Call Copy when an independent object is needed.
        /// </summary>
        public override PdfRgbColor ToRgbColor()
        {
            return this;
        }

        /// <summary>
        /// Writes the three channels as doubles scaled to 0..1, starting at offset, and returns 3,
        /// the number of slots it used. A caller filling one array with several colors can advance
        /// its offset by that result. The array must hold at least offset + 3 elements, or an
        /// IndexOutOfRangeException is thrown. For example, CornflowerBlue writes 100/255 ≈ 0.392,
        /// 149/255 ≈ 0.584 and 237/255 ≈ 0.929.
        /// </summary>
        internal override int GetComponents(double[] values, int offset)
        {
            values[offset] = red / 255d;
            values[offset + 1] = green / 255d;
            values[offset + 2] = blue / 255d;
            return 3;
        }

        /// <summary>
        /// Each named color below is a getter that builds a new instance on every call. Callers may
        /// therefore change the returned color without affecting later reads of the same name. Two
        /// reads give objects that are equal by Equals but are not the same reference.
        /// </summary>
        public static PdfRgbColor AliceBlue
        {
            get
            {
                return new PdfRgbColor(240, 248, 255);
            }
        }

        public static PdfRgbColor AntiqueWhite
        {
            get
            {
                return new PdfRgbColor(250, 235, 215);
            }
        }

        /// <summary>
        /// Aqua and Cyan are built from the same bytes (0, 255, 255), so they compare equal and
        /// share the hash 65280 + 255 = 65535.
        /// </summary>
        public static PdfRgbColor Aqua
        {
            get
            {
                return new PdfRgbColor(0, 255, 255);
            }
        }

        public static PdfRgbColor Aquamarine
        {
            get
            {
                return new PdfRgbColor(127, 255, 212);
            }
        }

        public static PdfRgbColor Azure
        {
            get
            {
                return new PdfRgbColor(240, 255, 255);
            }
        }

        public static PdfRgbColor Beige
        {
           get
            {
                return new PdfRgbColor(245, 245, 220);
            }
        }

        public static PdfRgbColor Bisque
        {
            get
            {
                return new PdfRgbColor(255, 228, 196);
            }
        }

        /// <summary>
        /// Has the same bytes as a color made with the parameterless constructor, so the two
        /// compare equal. Its hash is 0, and GetComponents writes 0, 0, 0.
        /// </summary>
        public static PdfRgbColor Black
        {
            get
            {
                return new PdfRgbColor(0, 0, 0);
            }
        }

        public static PdfRgbColor BlanchedAlmond
        {
            get
            {
                return new PdfRgbColor(255, 235, 205);
            }
        }

        /// <summary>
        /// The hash is 255, because only the lowest of the three packed bytes is set; GetComponents
        /// writes 0, 0, 1.
        /// </summary>
        public static PdfRgbColor Blue
        {
            get
            {
                return new PdfRgbColor(0, 0, 255);
            }
        }

        public static PdfRgbColor BlueViolet
        {
            get
            {
                return new PdfRgbColor(138, 43, 226);
            }
        }

        public static PdfRgbColor Brown
        {
            get
            {
                return new PdfRgbColor(165, 42, 42);
            }
        }

        public static PdfRgbColor BurlyWood
        {
            get
            {
                return new PdfRgbColor(222, 184, 135);
            }
        }

        public static PdfRgbColor CadetBlue
        {
            get
            {
                return new PdfRgbColor(95, 158, 160);
            }
        }

        public static PdfRgbColor Chartreuse
        {
            get
            {
                return new PdfRgbColor(127, 255, 0);
            }
        }

        public static PdfRgbColor Chocolate
        {
            get
            {
                return new PdfRgbColor(210, 105, 30);
            }
        }

        public static PdfRgbColor Coral
        {
            get
            {
                return new PdfRgbColor(255, 127, 80);
            }
        }

        /// <summary>
        /// Its bytes (100, 149, 237) are the ones traced in the hash and component examples above,
        /// giving hash 6591981.
        /// </summary>
        public static PdfRgbColor CornflowerBlue
        {
            get
            {
                return new PdfRgbColor(100, 149, 237);
            }
        }

        public static PdfRgbColor Cornsilk
        {
            get
            {
                return new PdfRgbColor(255, 248, 220);
            }
        }

        public static PdfRgbColor Crimson
        {
            get
            {
                return new PdfRgbColor(220, 20, 60);
            }
        }

        /// <summary>
        /// Has the same bytes as Aqua, so either name can be used and Equals treats the two as one
        /// color.
        /// </summary>
        public static PdfRgbColor Cyan
        {
            get
            {
                return new PdfRgbColor(0, 255, 255);
            }
        }

        public static PdfRgbColor DarkBlue
        {
            get
            {
                return new PdfRgbColor(0, 0, 139);
            }
        }

        public static PdfRgbColor DarkCyan
        {
            get
            {
                return new PdfRgbColor(0, 139, 139);
            }
        }

        public static PdfRgbColor DarkGoldenrod
        {
            get
            {
                return new PdfRgbColor(184, 134, 11);
            }
        }

        /// <summary>
        /// Its channels, 169 each, are higher than Gray's 128, so DarkGray comes out lighter than
        /// Gray. The numbers decide the result, not the name.
        /// </summary>
        public static PdfRgbColor DarkGray
        {
            get
            {
                return new PdfRgbColor(169, 169, 169);
            }
        }

        public static PdfRgbColor DarkGreen
        {
            get
            {
                return new PdfRgbColor(0, 100, 0);
            }
        }

        public static PdfRgbColor DarkKhaki
        {
            get
            {
                return new PdfRgbColor(189, 183, 107);
            }
        }

        public static PdfRgbColor DarkMagenta
        {
            get
            {
                return new PdfRgbColor(139, 0, 139);
            }
        }

        public static PdfRgbColor DarkOliveGreen
        {
            get
            {
                return new PdfRgbColor(85, 107, 47);
            }
        }

        public static PdfRgbColor DarkOrange
        {
            get
            {
                return new PdfRgbColor(255, 140, 0);
            }
        }

        public static PdfRgbColor DarkOrchid
        {
            get
            {
                return new PdfRgbColor(153, 50, 204);
            }
        }

        /// <summary>
        /// Green and blue are 0, so the hash is just 139 times 65536 = 9109504.
        /// </summary>
        public static PdfRgbColor DarkRed
        {
           get
            {
                return new PdfRgbColor(139, 0, 0);
            }
        }

        public static PdfRgbColor DarkSalmon
        {
            get
            {
                return new PdfRgbColor(233, 150, 122);
            }
        }

        public static PdfRgbColor DarkSeaGreen
        {
            get
            {
                return new PdfRgbColor(143, 188, 139);
            }
        }

        public static PdfRgbColor DarkSlateBlue
        {
            get
            {
                return new PdfRgbColor(72, 61, 139);
            }
        }

        public static PdfRgbColor DarkSlateGray
        {
            get
            {
                return new PdfRgbColor(47, 79, 79);
            }
        }

        public static PdfRgbColor DarkTurquoise
        {
            get
            {
                return new PdfRgbColor(0, 206, 209);
            }
        }

        public static PdfRgbColor DarkViolet
        {
            get
            {
                return new PdfRgbColor(148, 0, 211);
            }
        }

        public static PdfRgbColor DeepPink
        {
            get
            {
                return new PdfRgbColor(255, 20, 147);
            }
        }

        public static PdfRgbColor DeepSkyBlue
        {
            get
            {
                return new PdfRgbColor(0, 191, 255);
            }
        }

        /// <summary>
        /// All three channels are 105, darker than both Gray (128) and DarkGray (169).
        /// GetComponents writes 105/255 ≈ 0.412 three times.
        /// </summary>
        public static PdfRgbColor DimGray
        {
            get
            {
                return new PdfRgbColor(105, 105, 105);
            }
        }

        public static PdfRgbColor DodgerBlue
        {
            get
            {
                return new PdfRgbColor(30, 144, 255);
            }
        }

        public static PdfRgbColor Firebrick
        {
            get
            {
                return new PdfRgbColor(178, 34, 34);
            }
        }

        public static PdfRgbColor FloralWhite
        {
            get
            {
                return new PdfRgbColor(255, 250, 240);
            }
        }

        public static PdfRgbColor ForestGreen
        {
            get
            {
                return new PdfRgbColor(34, 139, 34);
            }
        }

        /// <summary>
        /// Fuchsia and Magenta share the bytes (255, 0, 255) and so are equal. Their hash is
        /// 16711680 + 255 = 16711935.
        /// </summary>
        public static PdfRgbColor Fuchsia
        {
            get
            {
                return new PdfRgbColor(255, 0, 255);
            }
        }

        public static PdfRgbColor Gainsboro
        {
            get
            {
                return new PdfRgbColor(220, 220, 220);
            }
        }

        public static PdfRgbColor GhostWhite
        {
            get
            {
                return new PdfRgbColor(248, 248, 255);
            }
        }

        public static PdfRgbColor Gold
        {
            get
            {
                return new PdfRgbColor(255, 215, 0);
            }
        }

        public static PdfRgbColor Goldenrod
        {
            get
            {
                return new PdfRgbColor(218, 165, 32);
            }
        }

        /// <summary>
        /// With 128 in each channel, GetComponents writes 128/255 ≈ 0.50196.
        /// PdfRgbColorSpace.ConvertToRgb turns that back into 0.50196 × 255 + 0.5 = 128.5, and the
        /// byte cast truncates it to 128, so the byte survives the round trip.
        /// </summary>
        public static PdfRgbColor Gray
        {
            get
            {
                return new PdfRgbColor(128, 128, 128);
            }
        }

        /// <summary>
        /// Green puts 128 in the green channel, while Lime uses the full 255. The two names give
        /// different colors, so choose by value.
        /// </summary>
        public static PdfRgbColor Green
        {
            get
            {
                return new PdfRgbColor(0, 128, 0);
            }
        }

        public static PdfRgbColor GreenYellow
        {
            get
            {
                return new PdfRgbColor(173, 255, 47);
            }
        }

        public static PdfRgbColor Honeydew
        {
            get
            {
                return new PdfRgbColor(240, 255, 240);
            }
        }

        public static PdfRgbColor HotPink
        {
            get
            {
                return new PdfRgbColor(255, 105, 180);
            }
        }

        public static PdfRgbColor IndianRed
        {
            get
            {
                return new PdfRgbColor(205, 92, 92);
            }
        }

        public static PdfRgbColor Indigo
        {
            get
            {
                return new PdfRgbColor(75, 0, 130);
            }
        }

        public static PdfRgbColor Ivory
        {
            get
            {
                return new PdfRgbColor(255, 255, 240);
            }
        }

        public static PdfRgbColor Khaki
        {
            get
            {
                return new PdfRgbColor(240, 230, 140);
            }
        }

        public static PdfRgbColor Lavender
        {
            get
            {
                return new PdfRgbColor(230, 230, 250);
            }
        }

        public static PdfRgbColor LavenderBlush
        {
            get
            {
                return new PdfRgbColor(255, 240, 245);
            }
        }

        public static PdfRgbColor LawnGreen
        {
            get
            {
                return new PdfRgbColor(124, 252, 0);
            }
        }

        public static PdfRgbColor LemonChiffon
        {
            get
            {
                return new PdfRgbColor(255, 250, 205);
            }
        }

        public static PdfRgbColor LightBlue
        {
            get
            {
                return new PdfRgbColor(173, 216, 230);
            }
        }

        public static PdfRgbColor LightCoral
        {
            get
            {
                return new PdfRgbColor(240, 128, 128);
            }
        }

        public static PdfRgbColor LightCyan
        {
            get
            {
                return new PdfRgbColor(224, 255, 255);
            }
        }

        public static PdfRgbColor LightGoldenrodYellow
        {
            get
            {
                return new PdfRgbColor(250, 250, 210);
            }
        }

        public static PdfRgbColor LightGreen
        {
           get
            {
                return new PdfRgbColor(144, 238, 144);
            }
        }

        public static PdfRgbColor LightGray
        {
            get
            {
                return new PdfRgbColor(211, 211, 211);
            }
        }

        public static PdfRgbColor LightPink
        {
            get
            {
                return new PdfRgbColor(255, 182, 193);
            }
        }

        public static PdfRgbColor LightSalmon
        {
            get
            {
                return new PdfRgbColor(255, 160, 122);
            }
        }

        public static PdfRgbColor LightSeaGreen
        {
            get
            {
                return new PdfRgbColor(32, 178, 170);
            }
        }

        public static PdfRgbColor LightSkyBlue
        {
            get
            {
                return new PdfRgbColor(135, 206, 250);
            }
        }

        public static PdfRgbColor LightSlateGray
        {
            get
            {
                return new PdfRgbColor(119, 136, 153);
            }
        }

        public static PdfRgbColor LightSteelBlue
        {
            get
            {
                return new PdfRgbColor(176, 196, 222);
            }
        }

        public static PdfRgbColor LightYellow
        {
            get
            {
                return new PdfRgbColor(255, 255, 224);
            }
        }

        /// <summary>
        /// Lime is green at 255 only, with hash 255 × 256 = 65280, unlike Green at 128.
        /// </summary>
        public static PdfRgbColor Lime
        {
            get
            {
                return new PdfRgbColor(0, 255, 0);
            }
        }

        public static PdfRgbColor LimeGreen
        {
            get
            {
                return new PdfRgbColor(50, 205, 50);
            }
        }

        public static PdfRgbColor Linen
        {
            get
            {
                return new PdfRgbColor(250, 240, 230);
            }
        }

        /// <summary>
        /// Has the same bytes as Fuchsia, so the two compare equal and hash alike.
        /// </summary>
        public static PdfRgbColor Magenta
        {
            get
            {
                return new PdfRgbColor(255, 0, 255);
            }
        }

        /// <summary>
        /// Only red is set, at 128, so the hash is 128 × 65536 = 8388608 and GetComponents writes
        /// about 0.502, 0, 0.
        /// </summary>
        public static PdfRgbColor Maroon
        {
            get
            {
                return new PdfRgbColor(128, 0, 0);
            }
        }

        public static PdfRgbColor MediumAquamarine
        {
            get
            {
                return new PdfRgbColor(102, 205, 170);
            }
        }

        public static PdfRgbColor MediumBlue
        {
            get
            {
                return new PdfRgbColor(0, 0, 205);
            }
        }

        public static PdfRgbColor MediumOrchid
        {
            get
            {
                return new PdfRgbColor(186, 85, 211);
            }
        }

        public static PdfRgbColor MediumPurple
        {
            get
            {
                return new PdfRgbColor(147, 112, 219);
            }
        }

        public static PdfRgbColor MediumSeaGreen
        {
            get
            {
                return new PdfRgbColor(60, 179, 113);
            }
        }

        public static PdfRgbColor MediumSlateBlue
        {
            get
            {
                return new PdfRgbColor(123, 104, 238);
            }
        }

        public static PdfRgbColor MediumSpringGreen
        {
            get
            {
                return new PdfRgbColor(0, 250, 154);
            }
        }

        public static PdfRgbColor MediumTurquoise
        {
            get
            {
                return new PdfRgbColor(72, 209, 204);
            }
        }

        public static PdfRgbColor MediumVioletRed
        {
            get
            {
                return new PdfRgbColor(199, 21, 133);
            }
        }

        public static PdfRgbColor MidnightBlue
        {
            get
            {
                return new PdfRgbColor(25, 25, 112);
            }
        }

        public static PdfRgbColor MintCream
        {
            get
            {
                return new PdfRgbColor(245, 255, 250);
            }
        }

        public static PdfRgbColor MistyRose
        {
            get
            {
                return new PdfRgbColor(255, 228, 225);
            }
        }

        public static PdfRgbColor Moccasin
        {
            get
            {
                return new PdfRgbColor(255, 228, 181);
            }
        }

        public static PdfRgbColor NavajoWhite
        {
            get
            {
                return new PdfRgbColor(255, 222, 173);
            }
        }

        /// <summary>
        /// Only blue is set, at 128, so the hash is 128 and GetComponents writes 0, 0 and about
        /// 0.502.
        /// </summary>
        public static PdfRgbColor Navy
        {
            get
            {
                return new PdfRgbColor(0, 0, 128);
            }
        }

        public static PdfRgbColor OldLace
        {
            get
            {
                return new PdfRgbColor(253, 245, 230);
            }
        }

        public static PdfRgbColor Olive
        {
            get
            {
                return new PdfRgbColor(128, 128, 0);
            }
        }

        public static PdfRgbColor OliveDrab
        {
            get
            {
                return new PdfRgbColor(107, 142, 35);
            }
        }

        public static PdfRgbColor Orange
        {
            get
            {
                return new PdfRgbColor(255, 165, 0);
            }
        }

        public static PdfRgbColor OrangeRed
        {
            get
            {
                return new PdfRgbColor(255, 69, 0);
            }
        }

        public static PdfRgbColor Orchid
        {
            get
            {
                return new PdfRgbColor(218, 112, 214);
            }
        }

        public static PdfRgbColor PaleGoldenrod
        {
            get
            {
                return new PdfRgbColor(238, 232, 170);
            }
        }

        public static PdfRgbColor PaleGreen
        {
            get
            {
                return new PdfRgbColor(152, 251, 152);
            }
        }

        public static PdfRgbColor PaleTurquoise
        {
            get
            {
                return new PdfRgbColor(175, 238, 238);
            }
        }

        public static PdfRgbColor PaleVioletRed
        {
            get
            {
                return new PdfRgbColor(219, 112, 147);
            }
        }

        public static PdfRgbColor PapayaWhip
        {
            get
            {
                return new PdfRgbColor(255, 239, 213);
            }
        }

        public static PdfRgbColor PeachPuff
        {
            get
            {
                return new PdfRgbColor(255, 218, 185);
            }
        }

        public static PdfRgbColor Peru
        {
            get
            {
                return new PdfRgbColor(205, 133, 63);
            }
        }

        public static PdfRgbColor Pink
        {
            get
            {
                return new PdfRgbColor(255, 192, 203);
            }
        }

        public static PdfRgbColor Plum
        {
            get
            {
                return new PdfRgbColor(221, 160, 221);
            }
        }

        public static PdfRgbColor PowderBlue
        {
            get
            {
                return new PdfRgbColor(176, 224, 230);
            }
        }

        /// <summary>
        /// Red and blue are both 128, giving hash 8388608 + 128 = 8388736.
        /// </summary>
        public static PdfRgbColor Purple
        {
            get
            {
                return new PdfRgbColor(128, 0, 128);
            }
        }

        /// <summary>
        /// The hash is 255 × 65536 = 16711680, and GetComponents writes 1, 0, 0.
        /// </summary>
        public static PdfRgbColor Red
        {
            get
            {
                return new PdfRgbColor(255, 0, 0);
            }
        }

        public static PdfRgbColor RosyBrown
        {
            get
            {
                return new PdfRgbColor(188, 143, 143);
            }
        }

        public static PdfRgbColor RoyalBlue
        {
            get
            {
                return new PdfRgbColor(65, 105, 225);
            }
        }

        public static PdfRgbColor SaddleBrown
        {
            get
            {
                return new PdfRgbColor(139, 69, 19);
            }
        }

        public static PdfRgbColor Salmon
        {
            get
            {
                return new PdfRgbColor(250, 128, 114);
            }
        }

        public static PdfRgbColor SandyBrown
        {
            get
            {
                return new PdfRgbColor(244, 164, 96);
            }
        }

        public static PdfRgbColor SeaGreen
        {
            get
            {
                return new PdfRgbColor(46, 139, 87);
            }
        }

        public static PdfRgbColor SeaShell
        {
            get
            {
                return new PdfRgbColor(255, 245, 238);
            }
        }

        public static PdfRgbColor Sienna
        {
            get
            {
                return new PdfRgbColor(160, 82, 45);
            }
        }

        /// <summary>
        /// All channels are 192, which places it between Gray (128) and LightGray (211).
        /// </summary>
        public static PdfRgbColor Silver
        {
            get
            {
                return new PdfRgbColor(192, 192, 192);
            }
        }

        public static PdfRgbColor SkyBlue
        {
            get
            {
                return new PdfRgbColor(135, 206, 235);
            }
        }

        public static PdfRgbColor SlateBlue
        {
            get
            {
                return new PdfRgbColor(106, 90, 205);
            }
        }

        public static PdfRgbColor SlateGray
        {
            get
            {
                return new PdfRgbColor(112, 128, 144);
            }
        }

        public static PdfRgbColor Snow
        {
            get
            {
                return new PdfRgbColor(255, 250, 250);
            }
        }

        public static PdfRgbColor SpringGreen
        {
            get
            {
                return new PdfRgbColor(0, 255, 127);
            }
        }

        public static PdfRgbColor SteelBlue
        {
            get
            {
                return new PdfRgbColor(70, 130, 180);
            }
        }

        public static PdfRgbColor Tan
        {
            get
            {
                return new PdfRgbColor(210, 180, 140);
            }
        }

        /// <summary>
        /// Green and blue are both 128, giving hash 32768 + 128 = 32896.
        /// </summary>
        public static PdfRgbColor Teal
        {
            get
            {
                return new PdfRgbColor(0, 128, 128);
            }
        }

        public static PdfRgbColor Thistle
        {
            get
            {
                return new PdfRgbColor(216, 191, 216);
            }
        }

        public static PdfRgbColor Tomato
        {
            get
            {
                return new PdfRgbColor(255, 99, 71);
            }
        }

        public static PdfRgbColor Turquoise
        {
            get
            {
                return new PdfRgbColor(64, 224, 208);
            }
        }

        public static PdfRgbColor Violet
        {
            get
            {
                return new PdfRgbColor(238, 130, 238);
            }
        }

        public static PdfRgbColor Wheat
        {
            get
            {
                return new PdfRgbColor(245, 222, 179);
            }
        }

        /// <summary>
        /// All channels are 255, giving the largest hash any color can have, 16777215.
        /// GetComponents writes 1, 1, 1.
        /// </summary>
        public static PdfRgbColor White
        {
            get
            {
                return new PdfRgbColor(255, 255, 255);
            }
        }

        /// <summary>
        /// All channels are 245, a gray just below White. Equal channels mark every gray in this
        /// list, such as Gainsboro (220) and LightGray (211).
        /// </summary>
        public static PdfRgbColor WhiteSmoke
        {
           get
            {
                return new PdfRgbColor(245, 245, 245);
            }
        }

        /// <summary>
        /// Red and green at 255 with blue at 0 give hash 16711680 + 65280 = 16776960.
        /// </summary>
        public static PdfRgbColor Yellow
        {
            get
            {
                return new PdfRgbColor(255, 255, 0);
            }
        }

        /// <summary>
        /// Like every getter above, it returns a fresh instance that can be changed. Here the bytes
        /// are (154, 205, 50), whose hash is 10092544 + 52480 + 50 = 10145074.
        /// </summary>
        public static PdfRgbColor YellowGreen
        {
            get
            {
                return new PdfRgbColor(154, 205, 50);
            }
        }
    }
}
