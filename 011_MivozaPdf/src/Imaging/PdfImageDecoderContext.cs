using System.ComponentModel;
using Mivoza.Pdf.Core;

namespace Mivoza.Pdf.Imaging
{
	/// <summary>
	/// Context data that is used when decoding PDF images.
	/// </summary>
#if !IOS && !MONOANDROID
	[EditorBrowsable(EditorBrowsableState.Never)]
#endif
	public class PdfImageDecoderContext
	{
		private byte[] buffer;
		private bool useBuffer;
		private bool decodeForRendering;
		private bool isNativeJpegSupportAvailable;

		/// <summary>
		/// Creates instance of this class.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public PdfImageDecoderContext()
		{
			buffer = new byte[0];
			decodeForRendering = false;
			isNativeJpegSupportAvailable = false;
		}

		/// <summary>
		/// Gets or sets buffer where decoded images are written.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public byte[] Buffer
		{
			get
			{
				return buffer;
			}
			set
			{
				buffer = value;
			}
		}

		/// <summary>
		/// Gets or sets value indicating whether to use or create new buffers.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public bool UseBuffer
		{
			get
			{
				return useBuffer;
			}
			set
			{
				useBuffer = value;
			}
		}

		/// <summary>
		/// Gets or sets value indicating whether images are decoded for rendering.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public bool DecodeForRendering
		{
			get
			{
				return decodeForRendering;
			}
			set
			{
				decodeForRendering = value;
			}
		}

		/// <summary>
		/// Gets or sets value indicating whether native JPEG format decoder is available
		/// <b>for internal use only</b>
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public bool IsNativeJpegSupportAvailable
		{
			get
			{
				return isNativeJpegSupportAvailable;
			}
			set
			{
				isNativeJpegSupportAvailable = value;
			}
		}
	}
}
