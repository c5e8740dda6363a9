namespace Mivoza.Pdf.Pcl
{
	/// <summary>
	/// PNG chunk type constants.
	/// </summary>
	internal class PngChunkType
	{
		/// <summary>
		/// Image header chunk type = "IHDR".
		/// </summary>
		internal const int logID = 0x49484452;

		/// <summary>
		/// Palette chunk type = "PLTE".
		/// </summary>
		internal const int childWindow = 0x504C5445;

		/// <summary>
		/// Image data chunk type = "IDAT".
		/// </summary>
		internal const int optionsMap = 0x49444154;

		/// <summary>
		/// Image end chunk type = "IEND".
		/// </summary>
		internal const int fontInitialized = 0x49454E44;

		/// <summary>
		/// Transparency chunk type = "tRNS".
		/// </summary>
		internal const int currentHandler = 0x74524E53;
	}
}
