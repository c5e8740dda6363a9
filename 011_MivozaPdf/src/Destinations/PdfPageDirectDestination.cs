/*
 * A page destination whose element 0 refers to a page object. Page keeps the PdfPage in a field
 * and mirrors it into element 0, either as the page's ContentStreamContainer or as a COS null. Top
 * is flipped against the page height on read. On write it is remapped by page rotation, and the
 * result goes through the base Top and Left.
 */
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Pcl;
using Mivoza.Pdf.Actions;

namespace Mivoza.Pdf.Destinations {
	public class PdfPageDirectDestination : PdfPageDestination {
		/// <summary>
		/// The array constructor does not fill this field, so Page reads null until it is assigned,
		/// whatever element 0 holds.
		/// </summary>
		private PdfPage currentHandler;
		public PdfPageDirectDestination() {
			this.type = PdfDestinationType.PageDestination;
		}

		internal PdfPageDirectDestination(PdfCosArray logID) {  
			this.DestinationArray = logID;
			this.type = PdfDestinationType.PageDestination;
		}

		public PdfPage Page {
			get {
				return this.currentHandler;
			}
			set {
				// Reassigning the same page leaves element 0 untouched.
				if (this.currentHandler != value) {
					this.currentHandler = value;
					if (this.currentHandler == null) {
						this.DestinationArray[0] = new PdfCosNull();
					}
					else {
                        this.DestinationArray[0] = this.currentHandler.ContentStreamContainer;
					}
				}
			}
		}

		public override double Top {
			get {
				// The value is flipped against page height: with a height of 792 and a stored 700,
				// Top reads 92. Without a page the raw value is returned.
				double top = base.Top;

				if (this.Page != null) {
					top = this.Page.Height - top;
				}

				return top;
			}
			set {
				double top;
				// Left is read first so that rotations which do not change it write back the
				// current value.
				double left = this.Left;

				if (this.Page != null) {
                    // Each rotation places the value differently. For 270 with a height of 792, a
                    // value of 100 gives left 692 and top equal to the width. Rotations not listed
                    // store a top of 0.
                    switch (this.Page.Rotation) {
                        case 0: {
                                top = this.Page.Height - value;
                                break;
                            }

                        case 90: {
                                left = value;
                                top = 0;
                                break;
                            }

                        case 180: {
                                left = Page.Width;
                                top = value;
                                break;
                            }

                        case 270: {
                                top = this.Page.Width;
                                left = this.Page.Height - value;
                                break;
                            }

                        default: {
                                top = 0;
                                break;
                            }
                    } 
				}
				else {
					top = value;
				}

				// Both writes depend on the current ZoomMode, so in modes without these slots they
				// are dropped.
				base.Top = top;
				this.Left = left;
			}
		}
	}
}
