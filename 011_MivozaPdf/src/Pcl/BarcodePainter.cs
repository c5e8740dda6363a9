using System;
#if (WINDOWS_PHONE || NETFX_CORE)
using Windows.UI.Xaml.Controls;
#endif
#if (WPF || SILVERLIGHT)
using System.Windows;
using System.Windows.Controls;
#endif

using System.Linq;
using System.IO;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Graphics;

namespace Mivoza.Pdf.Pcl
{
    //Draws lines, rectangles and strings on a graphics object
    internal class BarcodePainter
    {
        //Target graphics object
        private PdfGraphics _graphics;

        #region Constructors
        internal BarcodePainter()
        {
        }
        #endregion

        #region Properties

        /// <summary>
        /// Gets or sets graphics object on which the drawing is done.
        /// </summary>
        internal PdfGraphics DisableActivator
        {
            get { return _graphics; }
            set { _graphics = value; }
        }
        #endregion

        #region Drawing

        internal void DrawLine(double x0, double y0, double x1, double y1, PdfColor color)
        {
            PdfPen pen = new PdfPen(color, 0.3f);
            _graphics.DrawLine(pen, x0, y0, x1, y1);
        }

        //Draw a rectangle into given graphics object
        internal void BuildNode(double x, double y, double w, double h, PdfColor color)
        {
            if (w == 0)
            {
                return;
            }
            PdfBrush brush = new PdfBrush(color);
            _graphics.DrawRectangle(null, brush, x, y, w, h);
        }

        //Draw string
        internal void DrawString(string text, PdfFont font, double x, double y, double w, double h, double size, PdfStringVerticalAlign alignV, PdfColor textColor, PdfColor fillColor)
        {
            DrawString(text, font, x, y, w, h, size, PdfStringHorizontalAlign.Center, alignV, textColor, fillColor);
        }
        internal void DrawString(string text, PdfFont font, double x, double y, double w, double h, double size, PdfStringHorizontalAlign alignH, PdfStringVerticalAlign alignV, PdfColor textColor, PdfColor fillColor)
        {
            PdfBrush brush = new PdfBrush(textColor);
            //Draw the background box, with given color
            PdfBrush fillbrush = null;
            if (fillColor != null)
            {
                fillbrush = new PdfBrush(fillColor);
            }
            double fontSize = font.Size;
            PdfStringAppearanceOptions appearance = new PdfStringAppearanceOptions(font, null, brush);
            PdfStringLayoutOptions layout = new PdfStringLayoutOptions();
            layout.HorizontalAlign = alignH;
            layout.VerticalAlign = alignV;
            switch (alignH)
            {
                case PdfStringHorizontalAlign.Right:
                    layout.X = x + w;
                    break;
                case PdfStringHorizontalAlign.Left:
                default:
                    layout.X = x;
                    break;
                case PdfStringHorizontalAlign.Center:
                    layout.X = x + (w / 2);
                    break;
            }
            switch (alignV)
            {
                case PdfStringVerticalAlign.Bottom:
                    {
                        _graphics.DrawRectangle(null, fillbrush, x + (w / 2) - (size / 2), y + h - fontSize, size, fontSize);
                        layout.Y = y + h - (fontSize * 0.1);
                        break;
                    }
                case PdfStringVerticalAlign.Top:
                    {
                        _graphics.DrawRectangle(null, fillbrush, x + (w / 2) - (size / 2), y, size, fontSize);
                        layout.Y = y;
                        break;
                    }
            }
            //Draw the text
            _graphics.DrawString(text, appearance, layout);
        }
        #endregion
    }

    //Base class for DataMatrix data encoders
    internal class DataMatrixEncoder
    {
        public DataMatrixEncoder()
        {
        }

        internal virtual byte[] ToData(byte[] value)
        {
            return null;
        }
    }

    //ASCII encoding
    internal class DataMatrixAsciiEncoder : DataMatrixEncoder
    {
        internal DataMatrixAsciiEncoder()
        {
        }

        internal override byte[] ToData(byte[] data)
        {
            if (data == null)
            {
                return null;
            }

            MemoryStream newdata = new MemoryStream();
            for (int i = 0; i < data.Length; i++)
            {
                if (data[i] < 128)
                {
                    bool foundCombo = false;

                    if (data[i] >= 0x30 && data[i] <= 0x39 &&
                        i + 1 < data.Length && data[i + 1] >= 0x30 && data[i + 1] <= 0x39)
                    {
                        //Optimized numeric encoding
                        byte value = (byte)(130 + ((data[i] - 0x30) * 10 + (data[i + 1] - 0x30)));
                        newdata.WriteByte(value);
                        i++;
                        foundCombo = true;
                    }
                    if (!foundCombo)
                    {
                        newdata.WriteByte((byte)(data[i] + 1));
                    }
                }
                else
                {
                    newdata.WriteByte(235);
                    newdata.WriteByte((byte)(data[i] - 128 + 1));
                }
            }
            return newdata.ToArray();
        }
    }

    //Base 256 encoding
    internal class DataMatrixBase256Encoder : DataMatrixEncoder
    {
        internal DataMatrixBase256Encoder()
        {
        }

        private byte Randomize(int data, int position)
        {
            int encodingShift = ((149 * (position + 1)) % 255) + 1;
            int tmp = data + encodingShift;
            if (tmp <= 255)
            {
                return (byte)tmp;
            }
            else
            {
                return (byte)(tmp - 256);
            }
        }

        internal override byte[] ToData(byte[] data)
        {
            if (data == null)
            {
                return null;
            }

            int lengthbits = 1;

            //Length takes two bytes for longer data
            if (data.Length > 249)
            {
                lengthbits++;
            }

            //Allcoate memory for new values
            byte[] values = new byte[1 + lengthbits + data.Length];

            values[0] = 0xE7;
            //If length less the 250, one byte contains length otherwise length takes 2 bytes
            if (data.Length <= 249)
            {
                values[1] = (byte)data.Length;
            }
            else
            {
                values[1] = (byte)((data.Length / 250) + 249);
                values[2] = (byte)((data.Length % 250));
            }

            //Insert data and randomize it
            System.Array.Copy(data, 0, values, 1 + lengthbits, data.Length);
            for (int i = 1; i < values.Length; i++)
            {
                values[i] = Randomize(values[i], i);
            }
            return values;
        }
    }

    //DataMatrix module placement table
    internal class DataMatrixPlacement
    {

        private int _width;
        private int _height;
        private int[] _fields;

        internal DataMatrixPlacement ()
        {

        }

        private void PlaceModule(int x, int y, int position, int change)
        {
            //Start patching in correct reletaive location
            if (x < 0)
            {
                x += _width;
                y = y + 4 - (_width + 4) % 8;
            }
            if (y < 0)
            {
                y += _height;
                x = x + 4 - (_height + 4) % 8;
            }
            _fields[x * _height + y] = position * 10 + change;
        }

        private void PlaceUtah(int x, int y, int position)
        {
            PlaceModule(x - 2, y - 2, position, 1);
            PlaceModule(x - 2, y - 1, position, 2);
            PlaceModule(x - 1, y - 2, position, 3);
            PlaceModule(x - 1, y - 1, position, 4);
            PlaceModule(x - 1, y, position, 5);
            PlaceModule(x, y - 2, position, 6);
            PlaceModule(x, y - 1, position, 7);
            PlaceModule(x, y, position, 8);

        }

        //Following functions are context patches for special parts
        private void PlaceCornerA(int position)
        {
            PlaceModule(_width - 1, 0, position, 1);
            PlaceModule(_width - 1, 1, position, 2);
            PlaceModule(_width - 1, 2, position, 3);
            PlaceModule(0, _height - 2, position, 4);
            PlaceModule(0, _height - 1, position, 5);
            PlaceModule(1, _height - 1, position, 6);
            PlaceModule(2, _height - 1, position, 7);
            PlaceModule(3, _height - 1, position, 8);
        }

        private void PlaceCornerB(int position)
        {
            PlaceModule(_width - 3, 0, position, 1);
            PlaceModule(_width - 2, 0, position, 2);
            PlaceModule(_width - 1, 0, position, 3);
            PlaceModule(0, _height - 4, position, 4);
            PlaceModule(0, _height - 3, position, 5);
            PlaceModule(0, _height - 2, position, 6);
            PlaceModule(0, _height - 1, position, 7);
            PlaceModule(1, _height - 1, position, 8);
        }

        private void PlaceCornerC(int position)
        {
            PlaceModule(_width - 3, 0, position, 1);
            PlaceModule(_width - 2, 0, position, 2);
            PlaceModule(_width - 1, 0, position, 3);
            PlaceModule(0, _height - 2, position, 4);
            PlaceModule(0, _height - 1, position, 5);
            PlaceModule(1, _height - 1, position, 6);
            PlaceModule(2, _height - 1, position, 7);
            PlaceModule(3, _height - 1, position, 8);
        }

        private void PlaceCornerD(int position)
        {
            PlaceModule(_width - 1, 0, position, 1);
            PlaceModule(_width - 1, _height - 1, position, 2);
            PlaceModule(0, _height - 3, position, 3);
            PlaceModule(0, _height - 2, position, 4);
            PlaceModule(0, _height - 1, position, 5);
            PlaceModule(1, _height - 3, position, 6);
            PlaceModule(1, _height - 2, position, 7);
            PlaceModule(1, _height - 1, position, 8);
        }

        internal int[] GetPlacement(int width, int height)
        {
            //Fill first part of array with positions
            _width = width;
            _height = height;
            _fields = new int[width * height];
            int i;
            int k;
            for (i = 0; i < width; i++)
            {
                for (k = 0; k < height; k++)
                {
                    _fields[i * height + k] = 0;
                }
            }

            int position = 1;
            i = 4; //x
            k = 0; //y
            do
            {
                //Check corners
                if ((i == width) && (k == 0))
                {
                    PlaceCornerA(position++);
                }
                if ((i == width - 2) && (k == 0) && ((height % 4) != 0))
                {
                    PlaceCornerB(position++);
                }
                if ((i == width - 2) && (k == 0) && ((height % 8) == 4))
                {
                    PlaceCornerC(position++);
                }
                if ((i == width + 4) && (k == 2) && ((height % 8) == 0))
                {
                    PlaceCornerD(position++);
                }
                // Sweep upward diagonaly
                do
                {
                    if ((i < width) && (k >= 0) && _fields[i * height + k] == 0)
                    {
                        PlaceUtah(i, k, position++);
                    }
                    i -= 2;
                    k += 2;
                }
                while ((i >= 0) && (k < height));
                i = i + 1;
                k = k + 3;
                // Sweep downward diagonaly
                do
                {
                    if ((i >= 0) && (k < height) && (_fields[(i * height) + k] == 0))
                    {
                        PlaceUtah(i, k, position++);
                    }
                    i += 2;
                    k -= 2;
                }
                while ((i < width) && (k >= 0));
                i = i + 3;
                k = k + 1;
            }
            while ((i < width) || (k < height));

            //Lower rignt corner
            if (_fields[width * height - 1] == 0)
            {
                _fields[width * height - 1] = 1;
                _fields[width * height - height - 2] = 1;
            }


            //Finaly mapping table filled with diliv path
            return _fields;
        }
    }

    //Implements numeric mode for datamatrix
    internal class DataMatrixNumericEncoder : DataMatrixEncoder
    {
        internal DataMatrixNumericEncoder()
        {
        }

        internal override byte[] ToData(byte[] data)
        {
            if (data == null)
            {
                return null;
            }

            byte[] fixedData = data;

            //Numeric data - two numbers go to one byte. A and B are the first two numbers in the block an are added as following: 
            //               CodeWord = (A*10) + B + 130
            //An odd last number goes alone as its ASCII codeword (character + 1)
            byte[] barcode2D = new byte[(fixedData.Length + 1) / 2];
            for (int i = 0; i < barcode2D.Length; i++)
            {
                if (fixedData[2 * i] < 0x30 || fixedData[2 * i] > 0x39)
                {
                    throw new PdfBarcodeException("Data can not be encoded using DataMatrix Numeric encoding because it contains an invalid character in position " + (2 * i));
                }
                if (2 * i + 1 == fixedData.Length)
                {
                    barcode2D[i] = (byte)(fixedData[2 * i] + 1);
                    break;
                }
                if (fixedData[2 * i + 1] < 0x30 || fixedData[2 * i + 1] > 0x39)
                {
                    throw new PdfBarcodeException("Data can not be encoded using DataMatrix Numeric encoding because it contains an invalid character in position " + (2 * i + 1));
                }
                barcode2D[i] = (byte)(((fixedData[2 * i] - 0x30) * 10) + (fixedData[2 * i + 1] - 0x30) + 130);
            }
            return barcode2D;
        }
    }

    internal class DataMatrixDescriptionElement
    {
        int _x;
        int _y;
        int _dx;
        int _dy;
        int _flip;
        int _stack;
        int _rleft;
        int _widths;

        internal DataMatrixDescriptionElement(int x, int y, int theDX, int theDY, int flip, int stack, int rleft, int width)
        {
            _x = x;
            _y = y;
            _dx = theDX;
            _dy = theDY;
            _flip = flip;
            _stack = stack;
            _rleft = rleft;
            _widths = width;
        }

        internal int Rows
        {
            get { return _x; }
        }

        internal int Columns
        {
            get { return _y; }
        }

        internal int CellRows
        {
            get { return ((_x - (2 * _dy)) / _dy); }
        }

        internal int CellColumns
        {
            get { return ((_y - (2 * _dx)) / _dx); }
        }

        internal int VerticalDataRegions
        {
            get { return _dx; }
        }

        internal int HorizontalDataRegions
        {
            get { return _dy; }
        }

        internal int SymbolRows
        {
            get { return (CellRows * _dy); }
        }

        internal int SymbolColumns
        {
            get { return (CellColumns * _dx); }
        }

        internal int DataCapacity
        {
            get { return _flip; }
        }

        internal int ErrorCorrectionBlockSize
        {
            get { return _stack; }
        }

        internal int InterleavedBlocks
        {
            get { return _rleft; }
        }

        internal int InterleavedData
        {
            get { return _widths; }
        }
    }

}
