/*
 * Holds a single tint for a separation color space, clamped to [0,1], and exposes it as the
 * color's one component.
 */
namespace Mivoza.Pdf.Graphics
{
  public class PdfSeparationColor : PdfColor
  {
    public PdfSeparationColor(PdfSeparationColorSpace colorSpace) : base(colorSpace)
    {
    }

    /// <summary>
    /// A new color starts at full tint.
    /// </summary>
    private double tint = 1.0;
    public double Tint
    {
      get
      {
        return tint;
      }

      set
      {
        tint = value;

        // Clamps, for example, 1.7 to 1 and -0.2 to 0; NaN fails both tests and is stored
        // unchanged.
        if (tint < 0)
        {
          tint = 0;
        }
        if (tint > 1)
        {
          tint = 1;
        }
      }
    }

    public override bool Equals(object obj)
    {
      var color = obj as PdfSeparationColor;
      if (color == null)
      {
        return false;
      }
      if (this.ColorSpace != color.ColorSpace)
      {
        return false;
      }
      return color.Tint == this.Tint;
    }

    public override int GetHashCode()
    {
      return this.tint.GetHashCode();
    }

    /// <summary>
    /// Writes one component and returns 1 as the count written.
    /// </summary>
    internal override int GetComponents(double[] values, int offset)
    {
      values[offset] = this.tint;

      return 1;
    }

    public override PdfColor Copy()
    {
      var color = new PdfSeparationColor(this.ColorSpace as PdfSeparationColorSpace);
      color.Tint = this.Tint;
      return color;
    }
  }
}
