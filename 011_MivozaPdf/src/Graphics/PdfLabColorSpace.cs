/*
 * Models a PDF Lab color space, stored as a two-entry COS array: a name followed by a parameter
 * dictionary. It also converts Lab colors to RGB. The point and range properties read and write
 * arrays in that dictionary at index 1. Both conversion methods share one formula and differ only
 * in whether they produce bytes or doubles in [0,1].
 */
using System;
using System.ComponentModel;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Graphics
{
  public class PdfLabColorSpace : PdfColorSpace
  {
    /// <summary>
    /// Wraps an array already parsed from a document; every property reads its entry 1 as the
    /// parameter dictionary.
    /// </summary>
    internal PdfLabColorSpace(PdfCosArray cosArray) : base(cosArray)
    {
      this.type = PdfColorSpaceType.Lab;
    }

    public PdfLabColorSpace()
      : base(new PdfCosArray())
    {
      // Entries are added in this order so that index 1 exists before the WhitePoint setter below
      // writes into it.
      this.CosArray.Add(PdfNames.Lab);
      this.CosArray.Add(new PdfCosDictionary());
      this.WhitePoint = new[] { 0.9505, 1.0, 1.0890 };

      this.type = PdfColorSpaceType.Lab;
    }

    internal PdfCosArray CosArray
    {
      get
      {
        return this.CosColorSpace as PdfCosArray;
      }
    }

    /// <summary>
    /// The getter returns null when the dictionary has no WhitePoint array; the setter rejects null
    /// and any length other than three.
    /// </summary>
    public double[] WhitePoint
    {
      get
      {
        double[] whitepoint = null;
        PdfCosDictionary d = this.CosArray[1] as PdfCosDictionary;
        PdfCosArray wp = d[PdfNames.WhitePoint] as PdfCosArray;
        if (wp != null)
        {
          whitepoint = wp.ReadArrayData();
        }

        return whitepoint;
      }

      set
      {
        if (value == null || value.Length != 3)
        {
          throw new ArgumentOutOfRangeException("WhitePoint", "WhitePoint array must have 3 elements.");
        }

        PdfCosDictionary d = this.CosArray[1] as PdfCosDictionary;
        d[PdfNames.WhitePoint] = new PdfCosArray(value);
      }
    }

    /// <summary>
    /// Unlike WhitePoint, null is accepted here and assigns null to the entry, while a non-null
    /// array must hold exactly three numbers.
    /// </summary>
    public double[] BlackPoint
    {
      get
      {
        double[] blackpoint = null;
        PdfCosDictionary d = this.CosArray[1] as PdfCosDictionary;
        PdfCosArray wp = d[PdfNames.BlackPoint] as PdfCosArray;
        if (wp != null)
        {
          blackpoint = wp.ReadArrayData();
        }

        return blackpoint;
      }

      set
      {
        if (value != null && value.Length != 3)
        {
          throw new ArgumentOutOfRangeException("BlackPoint", "BlackPoint array must have 3 elements.");
        }

        PdfCosDictionary d = this.CosArray[1] as PdfCosDictionary;
        if (value != null)
        {
          d[PdfNames.BlackPoint] = new PdfCosArray(value);
        }
        else
        {
          d[PdfNames.BlackPoint] = null;
        }
      }
    }

    /// <summary>
    /// Same pattern as BlackPoint, but a non-null array must hold exactly four numbers.
    /// </summary>
    public double[] Range
    {
      get
      {
        double[] range = null;
        PdfCosDictionary d = this.CosArray[1] as PdfCosDictionary;
        PdfCosArray wp = d[PdfNames.Range] as PdfCosArray;
        if (wp != null)
        {
          range = wp.ReadArrayData();
        }

        return range;
      }

      set
      {
        if (value != null && value.Length != 4)
        {
          throw new ArgumentOutOfRangeException("Range", "Range array must have 4 elements.");
        }

        PdfCosDictionary d = this.CosArray[1] as PdfCosDictionary;
        if (value != null)
        {
          d[PdfNames.Range] = new PdfCosArray(value);
        }
        else
        {
          d[PdfNames.Range] = null;
        }
      }
    }

    public override int ColorComponentCount
    {
      get
      {
        return 3;
      }
    }

    /// <summary>
    /// Device components for this space are RGB, filled in by ToDeviceComponents.
    /// </summary>
    internal override PdfColorSpaceType DeviceType
    {
      get
      {
        return PdfColorSpaceType.Rgb;
      }
    }

    [EditorBrowsable(EditorBrowsableState.Advanced)]
    public override void ConvertToRgb(double[] color, int colorOffset, byte[] rgb, int rgbOffset)
    {
      double L = color[colorOffset];
      double a = color[colorOffset + 1];
      double b = color[colorOffset + 2];

      double x;
      double y;
      double z;

      // Lab goes to three f values; for L=100, a=0, b=0 all three equal 1.
      double fy = (L + 16.0) / 116.0;
      double fx = fy + a / 500.0;
      double fz = fy - b / 200.0;

      // At or above the threshold the value is cubed, below it a linear segment is used, so L=0
      // with a=b=0 gives f=16/116 and x, y, z of 0, which ends as black.
      double x3 = fx >= 0.20689655172413793 ? fx * fx * fx : 0.12841854934601665 * (fx - 16.0 / 116.0);
      double y3 = fy >= 0.20689655172413793 ? fy * fy * fy : 0.12841854934601665 * (fy - 16.0 / 116.0);
      double z3 = fz >= 0.20689655172413793 ? fz * fz * fz : 0.12841854934601665 * (fz - 16.0 / 116.0);

      x = x3;
      y = y3;
      z = z3;

      // Each channel is a linear mix of x, y and z times a per-channel factor; with x=y=z=1 each
      // sum comes to about 1.0000, for example red is 1.204782 times 0.830026.
      double dr = (+3.2404490 * x - 1.5371360 * y - 0.4985310 * z) * 0.8300260;
      double dg = (-0.9692650 * x + 1.8760110 * y + 0.04155600070953369 * z) * 1.0545200;
      double db = (+0.0556430 * x - 0.2040260 * y + 1.0572290 * z) * 1.1003000;

      // Clamping to [0,1] before the square root keeps results in [0,1]; scaling by 255 and adding
      // 0.5 before the truncating cast rounds to nearest, so white becomes 255, 255, 255.
      rgb[rgbOffset] = (byte)(Math.Sqrt(dr < 0.0 ? 0.0 : dr > 1.0 ? 1.0 : dr) * 255.0 + 0.5);
      rgb[rgbOffset + 1] = (byte)(Math.Sqrt(dg < 0.0 ? 0.0 : dg > 1.0 ? 1.0 : dg) * 255.0 + 0.5);
      rgb[rgbOffset + 2] = (byte)(Math.Sqrt(db < 0.0 ? 0.0 : db > 1.0 ? 1.0 : db) * 255.0 + 0.5);
    }

    /// <summary>
    /// Same math as ConvertToRgb, but it stores the clamped, square-rooted values as doubles in
    /// [0,1] with no byte scaling.
    /// </summary>
    internal override void ToDeviceComponents(double[] color, int colorOffset, double[] rgb, int rgbOffset)
    {
      double L = color[colorOffset];
      double a = color[colorOffset + 1];
      double b = color[colorOffset + 2];

      double x;
      double y;
      double z;

      double fy = (L + 16.0) / 116.0;
      double fx = fy + a / 500.0;
      double fz = fy - b / 200.0;

      double x3 = fx >= 0.20689655172413793 ? fx * fx * fx : 0.12841854934601665 * (fx - 16.0 / 116.0);
      double y3 = fy >= 0.20689655172413793 ? fy * fy * fy : 0.12841854934601665 * (fy - 16.0 / 116.0);
      double z3 = fz >= 0.20689655172413793 ? fz * fz * fz : 0.12841854934601665 * (fz - 16.0 / 116.0);

      x = x3;
      y = y3;
      z = z3;

      double dr = (+3.2404490 * x - 1.5371360 * y - 0.4985310 * z) * 0.8300260;
      double dg = (-0.9692650 * x + 1.8760110 * y + 0.04155600070953369 * z) * 1.0545200;
      double db = (+0.0556430 * x - 0.2040260 * y + 1.0572290 * z) * 1.1003000;

      rgb[rgbOffset] = Math.Sqrt(dr < 0.0 ? 0.0 : dr > 1.0 ? 1.0 : dr);
      rgb[rgbOffset + 1] = Math.Sqrt(dg < 0.0 ? 0.0 : dg > 1.0 ? 1.0 : dg);
      rgb[rgbOffset + 2] = Math.Sqrt(db < 0.0 ? 0.0 : db > 1.0 ? 1.0 : db);
    }

    /// <summary>
    /// Reads values[0], values[1] and values[2] as L, a and b, so the array needs at least three
    /// entries.
    /// </summary>
    internal override PdfColor CreateColor(double[] values)
    {
      PdfLabColor color = new PdfLabColor(this);

      color.L = values[0];
      color.A = values[1];
      color.B = values[2];

      return color;
    }
  }
}
