namespace nativeapi.model
{
    /// <summary>
    /// Serialized to stderr by Program.Reject.
    /// </summary>
    class ErrorResponse
        /*
          * Response object for any kind of exception
         */
    {
        public string Message { get; set; }
    }
}
