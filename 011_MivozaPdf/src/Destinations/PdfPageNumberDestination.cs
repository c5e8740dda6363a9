/*
 * A page destination whose element 0 holds a page number as a PdfCosNumber instead of a page
 * reference. PageNumber reads it as an int and creates it on first write.
 */
using System;
using Mivoza.Pdf.Core;   
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Destinations {
	public class PdfPageNumberDestination : PdfPageDestination {
		public PdfPageNumberDestination() {
			this.type = PdfDestinationType.PageNumberDestination;
		}

		internal PdfPageNumberDestination(PdfCosArray logID)
        {  
			this.DestinationArray = logID;
			this.type = PdfDestinationType.PageNumberDestination;
		}

		public int PageNumber {
			get {
				PdfCosNumber page = this.DestinationArray[0] as PdfCosNumber;
				// The getter truncates the stored number, so 3.9 reads as 3.
				return (int)page.Value;
			}
			set {
				// Negative numbers are rejected, while 0 is accepted.
				if (value < 0) {
					throw new ArgumentOutOfRangeException("PageNumber", "PageNumber cannot be less than 0.");
				}

                PdfCosNumber page = this.DestinationArray[0] as PdfCosNumber;

                // If element 0 is not a number, a new PdfCosNumber replaces it.
                if (page == null) {
                    page = new PdfCosNumber();
                    this.DestinationArray[0] = page;
                }

                page.Value = value;
			}
		}
	}
}
