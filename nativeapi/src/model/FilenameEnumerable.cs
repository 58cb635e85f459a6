/*
 * Class with only an empty constructor; it holds no state.
 */
namespace nativeapi.model
{
    class FilenameEnumerable
    {
        public FilenameEnumerable()
        {
        }
    }
}
