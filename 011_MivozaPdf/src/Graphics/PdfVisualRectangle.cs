/*
 * An axis-aligned rectangle stored as left and top plus a non-negative width and height, with
 * hit-testing and overlap tests. Every test treats the edges as part of the rectangle.
 */
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using System;
using System.Globalization;

namespace Mivoza.Pdf.Graphics
{
	public class PdfVisualRectangle
	{
		private double left;
	
		private double top;
	
		private double width;
	
		private double height;
		public PdfVisualRectangle()
		{
		}
		/// <summary>
		/// Width and Height go through their setters, so negative sizes throw here too; left and
		/// top are taken as given.
		/// </summary>
		public PdfVisualRectangle(double left, double top, double width, double height)
		{
			this.left = left;
			this.top = top;
			this.Width = width;
			this.Height = height;
		}
		/// <summary>
		/// Copies the fields directly, without re-validating the sizes.
		/// </summary>
		public PdfVisualRectangle(PdfVisualRectangle source)
		{
			if (source == null)
			{
				throw new ArgumentNullException("source");
			}
			this.left = source.left;
			this.top = source.top;
			this.width = source.width;
			this.height = source.height;
		}
		public double Left
		{
			get
			{
				return this.left; 
			}
			set
			{
				this.left = value; 
			}
		}
		public double Top
		{
			get
			{
				return this.top; 
			}
			set
			{
				this.top = value; 
			}
		}
		/// <summary>
		/// Zero is allowed, so a rectangle can be a line or a point.
		/// </summary>
		public double Width
		{
			get
			{
				return this.width; 
			}
			set
			{
				if (value < 0)
				{
					throw new ArgumentOutOfRangeException("Width cannot be less than zero.");
				}
				this.width = value; 
			}
		}
		public double Height
		{
			get
			{
				return this.height; 
			}
			set
			{
				if (value < 0)
				{
					throw new ArgumentOutOfRangeException("Height cannot be less than zero.");
				}
				this.height = value; 
			}
		}
		/// <summary>
		/// The comparisons are inclusive, so rectangles that only touch still count. For example,
		/// (0,0,10,10) and (10,0,5,5) give 10 &lt;= 10 and so return true. A null argument gives
		/// false.
		/// </summary>
		public bool IntersectsWith(PdfVisualRectangle visualRectangle)
		{
			bool result = false;
			if (visualRectangle != null)
			{
				result = (visualRectangle.Left <= this.Left + this.Width && (visualRectangle.Left + visualRectangle.Width >= this.Left && (visualRectangle.Top <= this.Top + this.Height && visualRectangle.Top + visualRectangle.Height >= this.Top)));
			}
			return result;
		}
		public bool IsPointInRectangle(PdfPoint point)
		{
			if (point == null)
			{
				throw new ArgumentNullException("point");
			}
			return this.IsPointInRectangle(point.X, point.Y);
		}
		/// <summary>
		/// Both bounds are inclusive: (10,10) lies inside (0,0,10,10).
		/// </summary>
		public bool IsPointInRectangle(double x, double y)
		{
			return x >= this.left && x <= this.left + this.width && y >= this.top && y <= this.top + this.height;
		}
		/// <summary>
		/// Uses the invariant culture and up to six decimals, with no trailing zeros. For example,
		/// left 1.5, top 2, width 10 and height 1/3 give "[L:1.5 T:2 W:10 H:0.333333]".
		/// </summary>
		public override string ToString()
		{
			var invariantCulture = CultureInfo.InvariantCulture;
			var value = "[L:{0:0.######} T:{1:0.######} W:{2:0.######} H:{3:0.######}]";
			var args = new object[4];
			args[0] = this.left;
			args[1] = this.top;
			args[2] = this.width;
			args[3] = this.height;
			return string.Format(invariantCulture, value, args);
		}
	}
}
