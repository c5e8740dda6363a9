/*
 * Wraps a point data dictionary whose Names array labels each column and whose XPTS array holds
 * one number array per point. Both properties rebuild their result from the dictionary on each get
 * and replace the array on each set, so nothing is cached in the object. New instances are typed
 * PtData with the Cloud subtype.
 */
using System;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Spatial
{
	/// <summary>
	/// Represents the point data dictionary object.
	/// </summary>
	public class PdfPointData
	{
		private PdfCosDictionary cosPtData;

		/// <summary>
		/// Initializes a new instance of PdfPointData object.
		/// </summary>
		public PdfPointData()
			: base()
		{
			this.cosPtData = new PdfCosDictionaryContainer();
			this.cosPtData[PdfNames.Type] = PdfNames.PtData;
			this.cosPtData[PdfNames.Subtype] = PdfNames.Cloud;
		}

		internal PdfPointData(PdfCosDictionary ptData)
		{
			this.cosPtData = ptData;
		}

		internal PdfCosDictionary CosDictionary
		{
			get
			{
				return (this.cosPtData);
			}
		}

		/// <summary>
		/// Gets or sets type of point data.
		/// </summary>
		public PdfPointDataType[] PointTypes
		{
			get
			{
				PdfPointDataType[] result = null;

				PdfCosArray dataArray = this.cosPtData[PdfNames.Names] as PdfCosArray;

				if (dataArray != null)
				{
					result = new PdfPointDataType[dataArray.Length];

					for (int i = 0; i < result.Length; i++)
					{
						string name = dataArray.GetElementAsString(i);

						// An unrecognized name leaves its slot at the enum's default value, so the
						// result always has one entry per stored name.
						if (name == "/LAT")
						{
							result[i] = PdfPointDataType.Latitude;
						}
						else if (name == "/LON")
						{
							result[i] = PdfPointDataType.Longitude;
						}
						else if (name == "/ALT")
						{
							result[i] = PdfPointDataType.Altitude;
						}
					}
				}

				return (result);
			}
			set
			{
				if (value == null)
				{
					throw new ArgumentNullException("PointTypes");
				}

				PdfCosArray dataArray = new PdfCosArray();

				for (int i = 0; i < value.Length; i++)
				{
					// Values other than the three below are skipped, so the stored array can be
					// shorter than the input and later columns shift left.
					if (value[i] == PdfPointDataType.Latitude)
					{
						dataArray.Add(PdfNames.LAT);
					}
					else if (value[i] == PdfPointDataType.Longitude)
					{
						dataArray.Add(PdfNames.LON);
					}
					else if (value[i] == PdfPointDataType.Altitude)
					{
						dataArray.Add(PdfNames.ALT);
					}
				}

				this.cosPtData[PdfNames.Names] = dataArray;
			}
		}

		/// <summary>
		/// Gets or sets values of the extended properties.
		/// </summary>
		public double[][] ExtendedPoints
		{
			get
			{
				double[][] result = null;

				PdfCosArray pointsArray = this.cosPtData[PdfNames.XPTS] as PdfCosArray;

				if (pointsArray != null)
				{
					result = new double[pointsArray.Length][];

					for (int i = 0; i < pointsArray.Length; i++)
					{
						PdfCosArray item = pointsArray[i] as PdfCosArray;

						// A row that is not an array stays null in the result.
						if (item != null)
						{
							result[i] = item.ReadArrayData();
						}
					}
				}

				return (result);
			}
			set
			{
				if (value == null)
				{
					throw new ArgumentNullException("ExtendedPoints");
				}

				PdfCosArray pointsArray = new PdfCosArray(); ;

				// The new array is attached before it is filled. Null rows are skipped, so [[1,
				// 2], null, [3]] stores two rows and reads back with length 2.
				this.cosPtData[PdfNames.XPTS] = pointsArray;

				for (int i = 0; i < value.Length; i++)
				{
					double[] item = value[i];

					if (item != null)
					{
						pointsArray.Add(new PdfCosArray(item));
					}
				}
			}
		}
	}
}
