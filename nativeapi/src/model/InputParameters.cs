namespace nativeapi.model
{
    /// <summary>
    /// The JSON deserialized from the first argument. command's prefix selects image, scan or
    /// connector handling.
    /// </summary>
    public class InputParameters
    /*
     * Input parameters received from the calling process
     * as the first command line argument
     */
    {
        public string command
        {
            get;
            set;
        }

        public string logFile
        {
            get;
            set;
        }

        /// <summary>
        /// When true, the root level is Debug; otherwise it is Info.
        /// </summary>
        public bool logDebug
        {
            get;
            set;
        }
	    
        public bool logToConsole
        {
            get;
            set;
        }
    }
}
