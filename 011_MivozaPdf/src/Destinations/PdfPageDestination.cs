/*
 * Exposes a PDF destination array, held in DestinationArray, through typed properties. Element 1
 * names the fit mode, and what the later elements mean depends on that mode. Each coordinate
 * property therefore reads ZoomMode first and then uses the slot that mode defines. For a mode
 * with no such slot it returns 0 and drops writes. Setting ZoomMode renames element 1 and calls
 * ListAspect to resize the array, so coordinates should be set after the mode. Zoom is a
 * percentage, while the array stores a factor.
 */
using Mivoza.Pdf.Core;   
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Destinations {
	public abstract class PdfPageDestination : PdfDestination {
		public PdfPageDestination() {
		}

		public PdfDestinationZoomMode ZoomMode {
			get {
                // XYZ is the fallback, so an element 1 that is not a name, or is a name not
                // matched below, reads as XYZ.
                PdfDestinationZoomMode zoomMode = PdfDestinationZoomMode.XYZ;
				PdfCosName cosZoomMode = this.DestinationArray[1] as PdfCosName;
				if (cosZoomMode != null) {
					string name = cosZoomMode.Value;
					// The names are compared with their leading slash, which is the same form the
					// setter writes.
					if (name == "/XYZ") {
                        zoomMode = PdfDestinationZoomMode.XYZ;
					}
					else if (name == "/Fit") {
                        zoomMode = PdfDestinationZoomMode.Fit;
					}
					else if (name == "/FitH") {
                        zoomMode = PdfDestinationZoomMode.FitH;
					}
					else if (name == "/FitV") {
                        zoomMode = PdfDestinationZoomMode.FitV;
					}
					else if (name == "/FitB") {
                        zoomMode = PdfDestinationZoomMode.FitB;
					}
					else if (name == "/FitR") {
                        zoomMode = PdfDestinationZoomMode.FitR;
					}
					else if (name == "/FitBH") {
                        zoomMode = PdfDestinationZoomMode.FitBH;
					}
					else if (name == "/FitBV") {
                        zoomMode = PdfDestinationZoomMode.FitBV;
					}
				}
                return zoomMode;
			}
            set {
                // Assigning the current mode does nothing, so ListAspect runs only on a real
                // change. The new name is the enum member's name with a slash added, for example
                // FitBH becomes "/FitBH".
                if (value != this.ZoomMode) {
                    PdfCosName cosZoomMode = this.DestinationArray[1] as PdfCosName;
                    cosZoomMode.Value = "/" + value.ToString();
                    // Kept slots keep their old values without reinterpretation. Changing [page,
                    // /XYZ, left, top, zoom] to FitH trims the array to three elements, and slot
                    // 2, which held left, is now read as top.
                    this.ListAspect();
                }
            }
		}

		public virtual double Top {
			get {
                double top = 0;

                // Slot layout by mode: XYZ is [page, name, left, top, zoom], FitH and FitBH are
                // [page, name, top], FitR is [page, name, left, bottom, right, top]. Fit, FitB,
                // FitV and FitBV have no top, so they return 0.
                switch (this.ZoomMode) {
                    case PdfDestinationZoomMode.XYZ: {
                            top = this.DestinationArray.GetElementAsNumber(3);
                            break;
                        }
                    case PdfDestinationZoomMode.FitH:
                    case PdfDestinationZoomMode.FitBH: {
                            top = this.DestinationArray.GetElementAsNumber(2);
                            break;
                        }
                    case PdfDestinationZoomMode.FitR: {
                            top = this.DestinationArray.GetElementAsNumber(5);
                            break;
                        }
                }

				return top;
			}
			set {
                // Writes go to the same slot the getter reads, and that slot must already exist.
                // ListAspect provides it after a mode change. In modes without a top the value is
                // dropped.
                switch (this.ZoomMode) {
                    case PdfDestinationZoomMode.XYZ: {
                            this.DestinationArray[3] = new PdfCosNumber(value);
                            break;
                        }
                    case PdfDestinationZoomMode.FitH:
                    case PdfDestinationZoomMode.FitBH: {
                            this.DestinationArray[2] = new PdfCosNumber(value);
                            break;
                        }
                    case PdfDestinationZoomMode.FitR: {
                            this.DestinationArray[5] = new PdfCosNumber(value);
                            break;
                        }
                }
			}
		}

		public double Left {
			get {
                double left = 0.0;

                // Left shares slot 2 across XYZ, FitV, FitR and FitBV. The other modes report 0.
                switch (this.ZoomMode) {
                    case PdfDestinationZoomMode.XYZ:
                    case PdfDestinationZoomMode.FitV:
                    case PdfDestinationZoomMode.FitR:
                    case PdfDestinationZoomMode.FitBV: {
                            left = this.DestinationArray.GetElementAsNumber(2);
                            break;
                        }
                }

                return left;
			}
			set {
                switch (this.ZoomMode) {
                    case PdfDestinationZoomMode.XYZ:
                    case PdfDestinationZoomMode.FitV:
                    case PdfDestinationZoomMode.FitR:
                    case PdfDestinationZoomMode.FitBV: {
                            this.DestinationArray[2] = new PdfCosNumber(value);
                            break;
                        }
                }
			}
		}

		public double Bottom {
			get {
                double bottom = 0.0;

                // Only FitR carries a bottom, in slot 3, so every other mode reads 0 and ignores
                // writes.
                switch (this.ZoomMode) {
                    case PdfDestinationZoomMode.FitR: {
                            bottom = this.DestinationArray.GetElementAsNumber(3);
                            break;
                        }
                }

                return bottom;
			}
			set {
                switch (this.ZoomMode) {
                    case PdfDestinationZoomMode.FitR: {
                            this.DestinationArray[3] = new PdfCosNumber(value);
                            break;
                        }
                }
			}
		}

		public double Right {
			get {
                double right = 0.0;
                switch (this.ZoomMode) {
                    // Only FitR carries a right edge, in slot 4.
                    case PdfDestinationZoomMode.FitR: {
                            right = this.DestinationArray.GetElementAsNumber(4);
                            break;
                        }
                }

                return right;
			}
			set {
                switch (this.ZoomMode) {
                    case PdfDestinationZoomMode.FitR: {
                            this.DestinationArray[4] = new PdfCosNumber(value);
                            break;
                        }
                }
			}
		}

		public double Zoom {
			get {
                double zoom = 0.0;

                // Only XYZ carries a zoom, in slot 4, stored as a factor. A stored 1.5 reads as
                // 150, and any other mode reads 0.
                switch (this.ZoomMode) {
                    case PdfDestinationZoomMode.XYZ: {
                            zoom = this.DestinationArray.GetElementAsNumber(4); 
                            break;
                        }
                }

                return zoom * 100;
			}
            set {
                // Negative percentages are clamped before conversion, so -20 stores 0 and 150
                // stores 1.5.
                if (value < 0) {
                    value = 0;
                }
				switch (this.ZoomMode) {
                    case PdfDestinationZoomMode.XYZ: {
                            this.DestinationArray[4] = new PdfCosNumber(value/100.0);
                            break;
                        }
                }
			}
		}

        /// <summary>
        /// Trims from the end or pads with 0.0 numbers so the length fits the mode: XYZ gets 5, Fit
        /// and FitB get 2, FitH, FitBH, FitV and FitBV get 3. Elements 0 and 1 always survive
        /// because no branch trims below 2.
        /// </summary>
        private void ListAspect() {
			switch (this.ZoomMode) {
				case PdfDestinationZoomMode.XYZ: {
					while (this.DestinationArray.Length > 5) {
                        this.DestinationArray.RemoveAt(this.DestinationArray.Length - 1);
					}

					while (this.DestinationArray.Length < 5) {
                        this.DestinationArray.Add(new PdfCosNumber(0.0));
					}

					break;
				}

				case PdfDestinationZoomMode.Fit:
				case PdfDestinationZoomMode.FitB: {
					while (this.DestinationArray.Length > 2) {
                        this.DestinationArray.RemoveAt(this.DestinationArray.Length - 1);
					}

					break;
				}

				case PdfDestinationZoomMode.FitH:
				case PdfDestinationZoomMode.FitBH:
				case PdfDestinationZoomMode.FitV:
				case PdfDestinationZoomMode.FitBV: {
					while (this.DestinationArray.Length > 3) {
                        this.DestinationArray.RemoveAt(this.DestinationArray.Length - 1);
					}

					while (this.DestinationArray.Length < 3) {
                        this.DestinationArray.Add(new PdfCosNumber(0.0));
					}

					break;
				}

				// FitR is only padded up to 6 and never trimmed, so extra trailing elements stay.
				case PdfDestinationZoomMode.FitR: {
					while (this.DestinationArray.Length < 6) {
                        this.DestinationArray.Add(new PdfCosNumber(0.0));
					}

					break;
				}
			}
		}
	}
}
