#region Using Directives


#endregion


namespace Mivoza.Pdf.Pcl
{
    internal class ConnectionEventArgs
    {

        /// <summary>
        /// Version strings; they are constants and take no part in behaviour shown here.
        /// </summary>
        private const string shortVersion = "8.3.3";
        internal const string childWindow="8.3.3.0";
        internal const string optionsMap = "8.3.3";
        #region Constructors

		/// <summary>
		/// Initializes a new instance of the ConnectionEventArgs class.
		/// </summary>
        public ConnectionEventArgs()
		{
		}



        #endregion
    }
}
