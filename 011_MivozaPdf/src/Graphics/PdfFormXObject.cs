/*
 * Creates or wraps a PDF form XObject, a content stream whose dictionary carries Type, Subtype,
 * BBox and Resources entries plus optional Matrix, Group, Measure and PtData entries. Two
 * constructors build a new stream, either from a size or from an image, and open a PdfGraphics on
 * it for drawing. The third wraps a stream read from a document and rebuilds typed wrappers for
 * the entries it finds. Width and Height are recomputed from BBox on every read, and the property
 * setters write straight into the dictionary so each cached wrapper and its stream entry stay in
 * step. The two coordinate overrides write matrices into the same content the graphics object
 * draws into.
 */
using System;
using System.ComponentModel;
using System.Linq;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Represents form external object (XObjectForm).
    /// </summary>
    public class PdfFormXObject : PdfContentStreamContainer
    {
        /// <summary>
        /// Graphics object bound to this form; every constructor creates it and points its
        /// ContentStream at the form's own dictionary, which is a PdfCosStream.
        /// </summary>
        private PdfGraphics graphics;
        /// <summary>
        /// Cached wrappers for the Measure, PtData and Group entries; each stays null until its
        /// setter is called or the reading constructor finds a dictionary under its key.
        /// </summary>
        private Spatial.PdfMeasure measure;
        private Spatial.PdfPointData pointData;
        private PdfGroupXObject transparencyGroup;

        /// <summary>
        /// Initializes a new instance of the <see cref="PdfFormXObject" /> class.
        /// </summary>
        /// <param name="width">The width.</param>
        /// <param name="height">The height.</param>
        public PdfFormXObject(double width, double height)
            :
            base(new PdfCosStream())
        {
            // A newly built form gets both Type /XObject and Subtype /Form so that a reader treats
            // it as a form XObject.
            contentStreamContainer[PdfNames.Type] = PdfNames.XObject;
            contentStreamContainer[PdfNames.Subtype] = PdfNames.Form;

            // BBox starts at the origin, so Width and Height later read back exactly the given
            // values; for example, 200 by 100 gives [0 0 200 100].
            PdfCosArray bbox = new PdfCosArray(new double[4] { 0.0d, 0.0d, width, height });
            contentStreamContainer[PdfNames.BBox] = bbox;

            // Resources starts with only a ProcSet array; the base class Register methods later
            // add XObject, Font and other sub-dictionaries to this same dictionary as drawing
            // needs them.
            PdfCosArray procSet = new PdfCosArray();
            procSet.Add( new PdfCosName( "/PDF" ) );
            procSet.Add( new PdfCosName( "/Text" ) );
            procSet.Add( new PdfCosName( "/ImageB" ) );
            procSet.Add( new PdfCosName( "/ImageC" ) );

            PdfCosDictionary resources = new PdfCosDictionary();
            resources[PdfNames.ProcSet] = procSet;
            contentStreamContainer[PdfNames.Resources] = resources;

            //Create graphics.
            graphics = new PdfGraphics( this );
            // The cast succeeds because the base was given a new PdfCosStream; the graphics then
            // writes into a fresh PdfBlockStream held as that stream's internal data.
            graphics.ContentStream = contentStreamContainer as PdfCosStream;
            graphics.ContentStream.InternalStream = new PdfBlockStream();

            // The initial setup is written over the box (0, 0, width, height) with rotation 0,
            // which is the same call RestoreVisualCoordinateSystem later makes with the stored
            // BBox.
            ContentStreamBuilder.RotateToPage( graphics.ContentStream.InternalStream, 0.0d, 0.0d, width, height, 0 );
        }

        
        /// <summary>
        /// Minimal initializer, used when reading external object from document.
        /// </summary>
		/// <param name="cosFormXObject">Cos form external object.</param>
        [EditorBrowsable( EditorBrowsableState.Never )]
        public PdfFormXObject( PdfCosStream cosFormXObject )
            :
            base( cosFormXObject )
        {
            // Subtype is forced to Form, while Type, BBox and the stream data are left as they
            // were read.
            contentStreamContainer[PdfNames.Subtype] = PdfNames.Form;

            //Create graphics.
            graphics = new PdfGraphics( this );
            // No new PdfBlockStream is assigned here, so the graphics works on whatever internal
            // stream the read stream already has.
            graphics.ContentStream = contentStreamContainer as PdfCosStream;

            //Parse transparency group.
            PdfCosDictionary groupDictionary = contentStreamContainer[PdfNames.Group] as PdfCosDictionary;
            // The group is wrapped only when Group holds a dictionary; if the entry is missing or
            // has another type, TransparencyGroup stays null.
            if( groupDictionary != null )
            {
                transparencyGroup = PdfGroupXObject.CreateFromCosDictionary( groupDictionary );
            }

            // The measure and point data dictionaries are wrapped, so Measure and PointData read
            // what the stream holds.
            PdfCosDictionary measureDictionary = contentStreamContainer[PdfNames.Measure] as PdfCosDictionary;
            if( measureDictionary != null )
            {
                measure = Spatial.PdfMeasure.OrderContext( measureDictionary );
            }

            PdfCosDictionary pointDataDictionary = contentStreamContainer[PdfNames.PtData] as PdfCosDictionary;
            if( pointDataDictionary != null )
            {
                pointData = new Spatial.PdfPointData( pointDataDictionary );
            }
        }

        /// <summary>
        /// Image initializer.
        /// </summary>
        /// <param name="image">Image to use.</param>
        internal PdfFormXObject( PdfImage image )
            :
            base( new PdfCosStream() )
        {
            contentStreamContainer[PdfNames.Type] = PdfNames.XObject;

            contentStreamContainer[PdfNames.Subtype] = PdfNames.Form;

            // The box is sized from OrientedWidth and OrientedHeight rather than the raw image
            // size, and each case below places the drawing within that box.
            double width = image.OrientedWidth;
            double height = image.OrientedHeight;

            PdfCosArray bbox = new PdfCosArray( new double[4] { 0.0d, 0.0d, width, height } );
            contentStreamContainer[PdfNames.BBox] = bbox;

            PdfCosArray procSet = new PdfCosArray();
            procSet.Add( new PdfCosName( "/PDF" ) );
            procSet.Add( new PdfCosName( "/Text" ) );
            procSet.Add( new PdfCosName( "/ImageB" ) );
            procSet.Add( new PdfCosName( "/ImageC" ) );

            PdfCosDictionary resources = new PdfCosDictionary();
            resources[PdfNames.ProcSet] = procSet;
            contentStreamContainer[PdfNames.Resources] = resources;


            this.graphics = new PdfGraphics( this );
            this.graphics.ContentStream = contentStreamContainer as PdfCosStream;
            this.graphics.ContentStream.InternalStream = new PdfBlockStream();

            ContentStreamBuilder.RotateToPage( this.graphics.ContentStream.InternalStream, 0.0d, 0.0d, width, height, 0 );

            // The image's orientation is saved and set to logID for the draw calls, then restored
            // afterwards, so the caller's image keeps the orientation it had.
            Pcl.ImageOrientation orientation = image.Orientation;            
            image.Orientation = Pcl.ImageOrientation.logID;

            // Each case picks an anchor point, a rotation in degrees and an optional horizontal
            // flip; the rotated cases anchor at a corner other than the origin, such as (width,
            // height) for 180 degrees.
            switch( orientation )
            {
                case Pcl.ImageOrientation.logID:
                    this.graphics.DrawImage( image, 0.0d, 0.0d, width, height );
                    break;

                case Pcl.ImageOrientation.childWindow:
                    this.graphics.DrawImage( image, 0.0d, 0.0d, width, height, 0.0d, PdfFlipDirection.HorizontalFlip );
                    break;

                case Pcl.ImageOrientation.optionsMap:
                    this.graphics.DrawImage( image, width, height, width, height, 180.0d );
                    break;

                case Pcl.ImageOrientation.fontInitialized:
                    // A vertical flip is a horizontal flip turned 180 degrees, placed like the
                    // 180-degree case.
                    this.graphics.DrawImage( image, width, height, width, height, 180.0d, PdfFlipDirection.HorizontalFlip );
                    break;

                case Pcl.ImageOrientation.currentHandler:
                    this.graphics.DrawImage( image, width, 0.0d, width, height, -90.0d, PdfFlipDirection.HorizontalFlip );
                    break;

                // Unlike the other cases, this one passes the draw size as height, width (swapped)
                // while turning by -90 degrees from the anchor (width, 0).
                case Pcl.ImageOrientation.logToken:
                    this.graphics.DrawImage( image, width, 0.0d, height, width, -90.0d );
                    break;

                case Pcl.ImageOrientation.keywordsCount:
                    this.graphics.DrawImage( image, 0.0d, height, width, height, 90.0d, PdfFlipDirection.HorizontalFlip );
                    break;

                case Pcl.ImageOrientation.valuesHandle:
                    this.graphics.DrawImage( image, 0.0d, height, width, height, 90.0d );
                    break;

                // Any orientation not listed is drawn like logID: at the origin, unrotated and
                // unflipped.
                default:
                    this.graphics.DrawImage( image, 0.0d, 0.0d, width, height );
                    break;
            }

            image.Orientation = orientation;
        }

        /// <summary>
        /// Writes two matrices so that later drawing uses a top-left origin with y growing
        /// downward. Applied in order, they map (x, y) to (x, Height - y), so with Height 100 the
        /// point (10, 10) lands at (10, 90). The translation is written first; in the reverse order
        /// the shift would be flipped to -Height and the drawing would fall below the box.
        /// </summary>
        internal override void ResetPdfCoordinateSystem()
        {
            ContentStreamBuilder.ConcatenateMatrix( graphics.ContentStream.InternalStream, 1, 0, 0, 1, 0, Height );
            ContentStreamBuilder.ConcatenateMatrix( graphics.ContentStream.InternalStream, 1, 0, 0, -1, 0, 0 );
        }

        /// <summary>
        /// Returns drawing to the form's own coordinates by calling RotateToPage with the four BBox
        /// numbers and rotation 0, mirroring what the sized constructors write at creation.
        /// </summary>
        internal override void RestoreVisualCoordinateSystem()
        {
            PdfCosArray bbox = contentStreamContainer[PdfNames.BBox] as PdfCosArray;
            double x0 = bbox.GetElementAsNumber( 0 );
            double y0 = bbox.GetElementAsNumber( 1 );
            double x1 = bbox.GetElementAsNumber( 2 );
            double y1 = bbox.GetElementAsNumber( 3 );

            ContentStreamBuilder.RotateToPage( graphics.ContentStream.InternalStream, x0, y0, x1, y1, 0 );
        }


        /// <summary>
        /// Gets the dictionary of the form external object.
        /// </summary>
        /// <value>The dictionary of the form external object.</value>
        public PdfCosDictionary CosDictionary
        {
            get
            {
                // Returns the same dictionary object the form writes into, so edits made through
                // it change the form directly.
                return contentStreamContainer;
            }
        }

        /// <summary>
        /// Gets the width of the form external object.
        /// </summary>
        /// <value>The width of the form external object.</value>
        public virtual double Width
        {
            get
            {
                // Width is recomputed from BBox on each read as x1 - x0, so the box [10 20 110 70]
                // gives 100; nothing is cached, so replacing BBox changes the result at once.
                PdfCosArray bbox = contentStreamContainer[PdfNames.BBox] as PdfCosArray;
                double x0 = bbox.GetElementAsNumber( 0 );
                double x1 = bbox.GetElementAsNumber( 2 );

                return ( x1 - x0 );
            }
        }

        /// <summary>
        /// Gets the height of the form external object.
        /// </summary>
        /// <value>The height of the form external object.</value>
        public virtual double Height
        {
            get
            {
                // Height is y1 - y0 from the same array, so [10 20 110 70] gives 50;
                // ResetPdfCoordinateSystem uses this value for its shift.
                PdfCosArray bbox = contentStreamContainer[PdfNames.BBox] as PdfCosArray;
                double y0 = bbox.GetElementAsNumber( 1 );
                double y1 = bbox.GetElementAsNumber( 3 );

                return ( y1 - y0 );
            }
        }

        /// <summary>
        /// Gets the document drawing graphics.
        /// </summary>
        /// <value>The document graphics.</value>
        public PdfGraphics Graphics
        {
            get
            {
                return graphics;
            }
        }

        /// <summary>
        /// Gets or sets the measurement dictionary.
        /// </summary>
        /// <value>The measurement dictionary for PdfMeasure.</value>
        public Spatial.PdfMeasure Measure
        {
            get
            {
                return measure;
            }
            set
            {
                // The field is set first and then the dictionary entry; a measure is stored as its
                // ListAspect object, and null stores null under Measure.
                measure = value;
                if( measure != null )
                {
                    contentStreamContainer[PdfNames.Measure] = measure.ListAspect;
                }
                else
                {
                    contentStreamContainer[PdfNames.Measure] = null;
                }
            }
        }

        /// <summary>
        /// Gets or sets geospatial point data dictionary.
        /// </summary>
        /// <value>The geospatial point data dictionary.</value>
        public Spatial.PdfPointData PointData
        {
            get
            {
                return pointData;
            }
            set
            {
                // Same pattern as Measure: the entry receives the wrapper's CosDictionary, and
                // null stores null under PtData.
                pointData = value;
                if( pointData != null )
                {
                    contentStreamContainer[PdfNames.PtData] = pointData.CosDictionary;
                }
                else
                {
                    contentStreamContainer[PdfNames.PtData] = null;
                }
            }
        }

        /// <summary>
        /// Gets or sets the transparency group dictionary.
        /// </summary>
        /// <value>The transparency group dictionary.</value>
        public PdfGroupXObject TransparencyGroup
        {
            get
            {
                return transparencyGroup;
            }
            set
            {
                // The field and the Group entry are set together, so TransparencyGroup and the
                // stream never disagree after a set; null stores null under Group.
                transparencyGroup = value;
                if( transparencyGroup != null )
                {
                    contentStreamContainer[PdfNames.Group] = transparencyGroup.CosDictionary;
                }
                else
                {
                    contentStreamContainer[PdfNames.Group] = null;
                }
            }
        }

        /// <summary>
        /// Gets or sets the form xobject matrix.
        /// </summary>
        /// <value>The form xobject matrix.</value>
        public PdfMatrix Matrix
        {
            get
            {
                PdfMatrix matrix = null;

                // Read fresh from the entry on each call; the result is null unless the entry is
                // an array of exactly six elements, so an array of any other length counts as
                // absent.
                PdfCosArray cosMatrix = contentStreamContainer[PdfNames.Matrix] as PdfCosArray;
                if( cosMatrix != null && cosMatrix.Length == 6 )
                {
                    matrix = new PdfMatrix(cosMatrix.ReadArrayData());
                }

                return matrix;
            }
            set
            {
                if( value != null )
                {
                    // The six values are written in the order a PDF matrix array uses, a b c d e
                    // f, taken from M11, M12, M21, M22, TX and TY.
                    contentStreamContainer[PdfNames.Matrix] = new PdfCosArray( new double[6] { value.M11, value.M12, value.M21, value.M22, value.TX, value.TY } );
                }
                else
                {
                    contentStreamContainer[PdfNames.Matrix] = null;
                }
            }
        }

    }

}
