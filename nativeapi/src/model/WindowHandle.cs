namespace nativeapi.model
{
    /// <summary>
    /// Not read by this program.
    /// </summary>
    public class WindowHandle
    {
        public byte[] bytes { get; set; }
    }
}
