namespace nativeapi.model
{
    /// <summary>
    /// Not read by the code shown.
    /// </summary>
    public class WindowHandle
    {
        public byte[] bytes { get; set; }
    }
}
