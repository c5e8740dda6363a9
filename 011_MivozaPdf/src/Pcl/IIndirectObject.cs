namespace Mivoza.Pdf.Pcl
{
    internal interface IIndirectObject
    {
        /// <summary>
        /// Number is settable, so an implementer must keep it consistent with numbers handed out by
        /// AssignObjectNumber.
        /// </summary>
        long Number { get; set; }

        /// <summary>
        /// Returns a long object number for the given save context and requested number.
        /// </summary>
        long AssignObjectNumber(object saveContext, long objectNumber);
        void Write(object saveContext, long objectNumber);
    }
}
