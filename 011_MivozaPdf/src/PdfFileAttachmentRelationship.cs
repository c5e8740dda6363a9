namespace Mivoza.Pdf
{
    /// <summary>
    /// Specifies relationship of the attached file to the content.
    /// </summary>
    public enum PdfFileAttachmentRelationship
	{
		/// <summary>
		/// The file is the original source material for the associated content. 
		/// </summary>
		Source,
		/// <summary>
		/// The file is a container for data with spatial information that can be used to interpret or visualize the data on a map. 
		/// </summary>
		Data,
		/// <summary>
		/// The file is an alternative representation of the contents of the PDF as defined by the associated file. 
		/// </summary>
		Alternative,
		/// <summary>
		/// The file is a translation, transformation, or auxiliary content of the source data. 
		/// </summary>
		Supplement,
		/// <summary>
		/// The relationship between the file and the PDF is unknown. 
		/// </summary>
		Unspecified
	}
}
