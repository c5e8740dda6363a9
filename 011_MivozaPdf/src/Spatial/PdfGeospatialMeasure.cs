/*
 * Wraps a geospatial measure dictionary and reads or writes its entries on demand. Point arrays
 * are flattened into plain number arrays on set and paired back into points on get. The three
 * preferred display units share one PDU array, with distance in slot 0, area in slot 1 and angle
 * in slot 2. The two coordinate system wrappers are the only state kept apart from the dictionary.
 * They are built from GCS and DCS when an existing dictionary is wrapped, and each setter stores
 * the wrapper and writes its dictionary so the two stay in step.
 */
using System;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics;

namespace Mivoza.Pdf.Spatial
{
	/// <summary>
	/// Represents geospatial measure object.
	/// </summary>
	public class PdfGeospatialMeasure : PdfMeasure
	{
		/// <summary>
		/// Cached wrapper for the GCS entry; the CoordinateSystem getter returns this field instead
		/// of rereading the dictionary, so only the internal constructor and the setter keep the
		/// two aligned.
		/// </summary>
		private PdfCoordinateSystem gcs;
		/// <summary>
		/// Same role for the DCS entry, except that it may be null, in which case the DCS entry is
		/// cleared as well.
		/// </summary>
		private PdfCoordinateSystem dcs;

		/// <summary>
		/// Initializes new instance of geospatial measure.
		/// </summary>
		public PdfGeospatialMeasure()
			: base()
		{
            // Tags the dictionary as a geospatial measure; the internal constructor does not do
            // this and keeps whatever subtype the wrapped dictionary already holds.
            this.cosMeasure[PdfNames.Subtype] = PdfNames.GEO;
		}

		internal PdfGeospatialMeasure(PdfCosDictionary ps)
		{
			// The implicit base() call has already run, so this assignment replaces anything the
			// base constructor left in cosMeasure with the dictionary being wrapped.
			this.cosMeasure = ps;

			// A missing GCS entry, or one that is not a dictionary, leaves gcs null, and
			// CoordinateSystem then reads as null.
			PdfCosDictionary cosGCS = this.cosMeasure[PdfNames.GCS] as PdfCosDictionary;

			if (cosGCS != null)
			{
				gcs = PdfCoordinateSystem.DisableActivator(cosGCS);
			}

			PdfCosDictionary cosDCS = this.cosMeasure[PdfNames.DCS] as PdfCosDictionary;

			if (cosDCS != null)
			{
				dcs = PdfCoordinateSystem.DisableActivator(cosDCS);
			}
		}

		/// <summary>
		/// Gets or sets array of X, Y coordinates (local coordinate system) that denotes the boundary of the rectangular area to which the measurement applies. 
		/// </summary>
		public PdfPoint[] Bounds
		{
			get
			{
				PdfPoint[] points = null;

				PdfCosArray cosArray = this.cosMeasure[PdfNames.Bounds] as PdfCosArray;

				if (cosArray != null)
				{
					// Values are read as one flat list and paired up; integer division drops an
					// odd trailing value, so five numbers give two points and the fifth is
					// ignored. A missing or non-array entry returns null.
					double[] values = cosArray.ReadArrayData();

					points = new PdfPoint[values.Length / 2];

					for (int i = 0; i < points.Length; i++)
					{
						points[i] = new PdfPoint(values[2 * i], values[2 * i + 1]);
					}
				}

				return points;
			}
			set
			{
				if (value != null)
				{
					double[] values = new double[2 * value.Length];

					for (int i = 0; i < value.Length; i++)
					{
						// A null element is not skipped: its slots keep the default 0, so [(1, 2),
						// null] is written as [1 2 0 0] and reads back as two points.
						if (value[i] != null)
						{
							values[2 * i] = value[i].X;
							values[2 * i + 1] = value[i].Y;
						}
					}

					this.cosMeasure[PdfNames.Bounds] = new PdfCosArray(values);
				}
				else
				{
                    // Unlike GeographicPoints, a null array is accepted and clears the entry
                    // instead of throwing.
                    this.cosMeasure[PdfNames.Bounds] = null;
				}
			}
		}

		/// <summary>
		/// Gets or sets geographic coordinate system object that defines the relationship between the GeospatialDictionary coordinate system and the FixedPrint coordinate system. 
		/// </summary>
		public PdfCoordinateSystem CoordinateSystem
		{
			get
			{
				return this.gcs;
			}
			set
			{
				if (value == null)
				{
					// The geographic system is required, whereas DisplayCoordinateSystem accepts
					// null.
					throw new ArgumentNullException("CoordinateSystem");
				}

				this.gcs = value;
                // Writing the wrapper's ShowTemplate keeps the GCS entry matching the cached field
                // that the getter returns.
                this.cosMeasure[PdfNames.GCS] = this.gcs.ShowTemplate;
			}
		}

		/// <summary>
		/// Gets or sets 2D coordinate system that defines the following: Interpretation of the unit system in the geospatial feature's coordinate system. Orientation of the map with respect to cardinal directions. Any projection of the two-dimensional coordinate values onto another surface for display in a viewport (such as conical or cylindrical projection). 
		/// </summary>
		public PdfCoordinateSystem DisplayCoordinateSystem
		{
			get
			{
				return this.dcs;
			}
			set
			{
				this.dcs = value;

				if (this.dcs != null)
				{
                    this.cosMeasure[PdfNames.DCS] = this.dcs.ShowTemplate;
				}
				else
				{
                    // A null system clears DCS, so the dictionary and the null field agree.
                    this.cosMeasure[PdfNames.DCS] = null;
				}
			}
		}

		/// <summary>
		/// Gets or sets preferred measurement unit for distance or length. 
		/// </summary>
		public PdfPreferredDisplayUnit PreferredDistanceDisplayUnit
		{
			get
			{
				// Metre is returned when PDU is missing or empty, or when slot 0 holds a name not
				// matched below; for example, [/KM /SQM /DEG] yields Kilometre.
				PdfPreferredDisplayUnit result = PdfPreferredDisplayUnit.Metre;

                PdfCosArray cosPsArray = this.cosMeasure[PdfNames.PDU] as PdfCosArray;

				if ((cosPsArray != null) && (cosPsArray.Length > 0))
				{
					// The comparisons below expect each name with its leading slash.
					string v = cosPsArray.GetElementAsString(0);

					if (v == "/M")
					{
						result = PdfPreferredDisplayUnit.Metre;
					}
					else if (v == "/KM")
					{
						result = PdfPreferredDisplayUnit.Kilometre;
					}
					else if (v == "/FT")
					{
						result = PdfPreferredDisplayUnit.Foot;
					}
					else if (v == "/USFT")
					{
						result = PdfPreferredDisplayUnit.USFoot;
					}
					else if (v == "/MI")
					{
						result = PdfPreferredDisplayUnit.Mile;
					}
					else if (v == "/NM")
					{
						result = PdfPreferredDisplayUnit.NauticalMile;
					}
				}

				return (result);
			}
			set
			{
				// The check relies on enum order: values outside the Metre to NauticalMile range,
				// inclusive, are rejected.
				if ((value < PdfPreferredDisplayUnit.Metre) || (value > PdfPreferredDisplayUnit.NauticalMile))
				{
					throw new ArgumentOutOfRangeException("PreferredDistanceDisplayUnit");
				}

                PdfCosArray cosPsArray = this.cosMeasure[PdfNames.PDU] as PdfCosArray;

				if (cosPsArray == null)
				{
					// A missing PDU array is created with M, SQM and DEG, so the two slots not set
					// here read back as their getters' defaults.
					cosPsArray = new PdfCosArray();
					cosPsArray.Add(PdfNames.M);
					cosPsArray.Add(PdfNames.SQM);
					cosPsArray.Add(PdfNames.DEG);
                    this.cosMeasure[PdfNames.PDU] = cosPsArray;
				}

				// An existing shorter array is padded with nulls so that all three slots exist;
				// for example, [/KM] becomes [/KM null null] before the write.
				while (cosPsArray.Length < 3)
				{
					cosPsArray.Add(PdfCosNull.Null);
				}

				// A value that passes the range check but matches none of the branches below is
				// written as null.
				PdfCosObject v = PdfCosNull.Null;

				if (value == PdfPreferredDisplayUnit.Metre)
				{
					v = PdfNames.M;
				}				
				else if (value == PdfPreferredDisplayUnit.Kilometre)
				{
					v = PdfNames.KM;
				}
				else if (value == PdfPreferredDisplayUnit.Foot)
				{
					v = PdfNames.FT;
				}
				else if (value == PdfPreferredDisplayUnit.USFoot)
				{
					v = PdfNames.USFT;
				}
				else if (value == PdfPreferredDisplayUnit.Mile)
				{
					v = PdfNames.MI;
				}
				else if (value == PdfPreferredDisplayUnit.NauticalMile)
				{
					v = PdfNames.NM;
				}

				// Only slot 0 changes; the area and angle slots are left as they were.
				cosPsArray[0] = v;
			}
		}

		/// <summary>
		/// Gets or sets preferred measurement unit for area. 
		/// </summary>
		public PdfPreferredDisplayUnit PreferredAreaDisplayUnit
		{
			get
			{
				PdfPreferredDisplayUnit result = PdfPreferredDisplayUnit.SquareMetre;

                PdfCosArray cosPsArray = this.cosMeasure[PdfNames.PDU] as PdfCosArray;

				if ((cosPsArray != null) && (cosPsArray.Length > 0))
				{
					// Area reads slot 1; SquareMetre is returned when the name there matches none
					// of the branches.
					string v = cosPsArray.GetElementAsString(1);

					if (v == "/SQM")
					{
						result = PdfPreferredDisplayUnit.SquareMetre;
					}
					else if (v == "/HA")
					{
						result = PdfPreferredDisplayUnit.Hectare;
					}
					else if (v == "/SQKM")
					{
						result = PdfPreferredDisplayUnit.SquareKilometre;
					}
					else if (v == "/SQFT")
					{
						result = PdfPreferredDisplayUnit.SquareUSFoot;
					}
					else if (v == "/A")
					{
						result = PdfPreferredDisplayUnit.Acre;
					}
					else if (v == "/SQMI")
					{
						result = PdfPreferredDisplayUnit.SquareMile;
					}
				}

				return (result);
			}
			set
			{
				// Same enum-order range check as the distance unit, bounded by SquareMetre and
				// SquareMile.
				if ((value < PdfPreferredDisplayUnit.SquareMetre) || (value > PdfPreferredDisplayUnit.SquareMile))
				{
					throw new ArgumentOutOfRangeException("PreferredAreaDisplayUnit");
				}

                PdfCosArray cosPsArray = this.cosMeasure[PdfNames.PDU] as PdfCosArray;

				if (cosPsArray == null)
				{
					cosPsArray = new PdfCosArray();
					cosPsArray.Add(PdfNames.M);
					cosPsArray.Add(PdfNames.SQM);
					cosPsArray.Add(PdfNames.DEG);
                    this.cosMeasure[PdfNames.PDU] = cosPsArray;
				}

				while (cosPsArray.Length < 3)
				{
					cosPsArray.Add(PdfCosNull.Null);
				}

				PdfCosObject v = PdfCosNull.Null;

				if (value == PdfPreferredDisplayUnit.SquareMetre)
				{
					v = PdfNames.SQM;
				}
				else if (value == PdfPreferredDisplayUnit.Hectare)
				{
					v = PdfNames.HA;
				}
				else if (value == PdfPreferredDisplayUnit.SquareKilometre)
				{
					v = PdfNames.SQKM;
				}
				else if (value == PdfPreferredDisplayUnit.SquareUSFoot)
				{
					v = PdfNames.SQFT;
				}
				else if (value == PdfPreferredDisplayUnit.Acre)
				{
					v = PdfNames.A;
				}
				else if (value == PdfPreferredDisplayUnit.SquareMile)
				{
					v = PdfNames.SQMI;
				}

				// Only slot 1 changes, so a distance unit set earlier survives.
				cosPsArray[1] = v;
			}
		}

		/// <summary>
		/// Gets or sets preferred measurement unit for angle.
		/// </summary>
		public PdfPreferredDisplayUnit PreferredAngularDisplayUnit
		{
			get
			{
				PdfPreferredDisplayUnit result = PdfPreferredDisplayUnit.Degree;

                PdfCosArray cosPsArray = this.cosMeasure[PdfNames.PDU] as PdfCosArray;

				if ((cosPsArray != null) && (cosPsArray.Length > 0))
				{
					// Angle reads slot 2; only DEG and GRD are recognized, and anything else gives
					// Degree.
					string v = cosPsArray.GetElementAsString(2);

					if (v == "/DEG")
					{
						result = PdfPreferredDisplayUnit.Degree;
					}
					else if (v == "/GRD")
					{
						result = PdfPreferredDisplayUnit.Grad;
					}					
				}

				return (result);
			}
			set
			{
				if ((value < PdfPreferredDisplayUnit.Degree) || (value > PdfPreferredDisplayUnit.Grad))
				{
					throw new ArgumentOutOfRangeException("PreferredAngularDisplayUnit");
				}

                PdfCosArray cosPsArray = this.cosMeasure[PdfNames.PDU] as PdfCosArray;

				if (cosPsArray == null)
				{
					cosPsArray = new PdfCosArray();
					cosPsArray.Add(PdfNames.M);
					cosPsArray.Add(PdfNames.SQM);
					cosPsArray.Add(PdfNames.DEG);
                    this.cosMeasure[PdfNames.PDU] = cosPsArray;
				}

				while (cosPsArray.Length < 3)
				{
					cosPsArray.Add(PdfCosNull.Null);
				}

				PdfCosObject v = PdfCosNull.Null;

				if (value == PdfPreferredDisplayUnit.Degree)
				{
					v = PdfNames.DEG;
				}
				else if (value == PdfPreferredDisplayUnit.Grad)
				{
					v = PdfNames.GRD;
				}

				// Only slot 2 changes.
				cosPsArray[2] = v;
			}
		}

		/// <summary>
		/// Gets or sets array of lat, lon coordinates (geographic coordinate system) that denotes the boundary of the rectangular area to which the measurement applies. 
		/// </summary>
		public PdfPoint[] GeographicPoints
		{
			get
			{
				PdfPoint[] points = null;

                PdfCosArray cosArray = this.cosMeasure[PdfNames.GPTS] as PdfCosArray;

				if (cosArray != null)
				{
					// Pairs are stored latitude first, so each one is swapped into a point: stored
					// [40 -75] gives X = -75 and Y = 40. An odd trailing value is dropped.
					double[] values = cosArray.ReadArrayData();

					points = new PdfPoint[values.Length / 2];

					for (int i = 0; i < points.Length; i++)
					{
						points[i] = new PdfPoint(values[2 * i + 1], values[2 * i]);
					}
				}

				return points;
			}
			set
			{
				if (value == null)
				{
					// Unlike Bounds and LocalPoints, null throws instead of clearing GPTS.
					throw new ArgumentNullException("GeographicPoints");
				}

				double[] values = new double[2 * value.Length];

				for (int i = 0; i < value.Length; i++)
				{
					if (value[i] != null)
					{
						// Y is written before X, the reverse of the getter's pairing, so a point
						// set here reads back unchanged; null elements are written as 0 0.
						values[2 * i] = value[i].Y;
						values[2 * i + 1] = value[i].X;
					}
				}

                this.cosMeasure[PdfNames.GPTS] = new PdfCosArray(values);
			}
		}

		/// <summary>
		/// Gets or sets array of X, Y coordinates (local coordinate system) that denotes the boundary of the rectangular area to which the measurement applies. 
		/// </summary>
		public PdfPoint[] LocalPoints
		{
			get
			{
				PdfPoint[] points = null;

                PdfCosArray cosArray = this.cosMeasure[PdfNames.LPTS] as PdfCosArray;

				if (cosArray != null)
				{
					// Same pairing as Bounds, with no swap; an odd trailing value is dropped.
					double[] values = cosArray.ReadArrayData();

					points = new PdfPoint[values.Length / 2];

					for (int i = 0; i < points.Length; i++)
					{
						points[i] = new PdfPoint(values[2 * i], values[2 * i + 1]);
					}
				}

				return points;
			}
			set
			{
				if (value != null)
				{
					double[] values = new double[2 * value.Length];

					for (int i = 0; i < value.Length; i++)
					{
						if (value[i] != null)
						{
							values[2 * i] = value[i].X;
							values[2 * i + 1] = value[i].Y;
						}
					}

                    this.cosMeasure[PdfNames.LPTS] = new PdfCosArray(values);
				}
				else
				{
                    // A null array clears LPTS instead of throwing.
                    this.cosMeasure[PdfNames.LPTS] = null;
				}
			}
		}
	}
}
