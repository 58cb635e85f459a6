/*
 * IEnumerator<string> over a directory. Current is a getter-only property that nothing assigns, so
 * it stays null, MoveNext returns true on every call, and Dispose and Reset do nothing.
 */
namespace nativeapi.model
{
    using System.Collections;
    using System.Collections.Generic;

    public class FilenameEnumerator : IEnumerator<string>
    {
        private string directory;

        /// <summary>
        /// Stores the directory path given.
        /// </summary>
        public FilenameEnumerator(string directory)
        {
            this.directory = directory;
        }

        public string Current
        {
            get;
        }

        object IEnumerator.Current
        {
            get
            {
                return this.Current;
            }
        }

        public void Dispose()
        {
        }

        public bool MoveNext()
        {
            return true;
        }

        public void Reset()
        {
        }
    }
}
