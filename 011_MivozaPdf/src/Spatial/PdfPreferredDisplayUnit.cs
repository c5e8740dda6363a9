/*
 * Display units numbered in blocks by hundred: distance from 1, area from 101, angle from 201.
 */
namespace Mivoza.Pdf.Spatial
{
    public enum PdfPreferredDisplayUnit
    {
        //Distance units
        Metre = 1,
        Kilometre,
        Foot,
        USFoot,
        Mile,
        NauticalMile,
        //Area units
        SquareMetre = 101,
        Hectare,
        SquareKilometre,
        SquareUSFoot,
        Acre,
        /// <summary>
        /// Implicit numbering from SquareMetre makes SquareMile 106.
        /// </summary>
        SquareMile,
        //Angle units
        Degree = 201,
        Grad
    }
}
