/*
 * Writes a network to a file when constructed, reads it back from that file on each LoadFromCache
 * call, and deletes the file on Dispose or finalization. After disposal the file is gone, so
 * loading no longer finds it.
 */
using System.IO;

namespace GalneVio
{
    public class NetworkCache : System.IDisposable
    {
        private string _fileName;

        public NetworkCache(Network network, string fileName)
        {
            FileName = fileName;
            NetworkStore.WriteNetwork(network, fileName);
        }

        /// <summary>
        /// The temporary file name is passed to the main constructor, which writes the network into
        /// that file.
        /// </summary>
        public NetworkCache(Network network)
            : this(network, Path.GetTempFileName())
        {
        }

        public string FileName
        {
            get { return _fileName; }
            private set { _fileName = value; }
        }

        public Network LoadFromCache()
        {
            return NetworkStore.ReadNetwork(FileName);
        }

        private bool disposed = false;

        protected virtual void Dispose(bool disposing)
        {
            // The flag limits deletion to one attempt, however often Dispose is called.
            if (!disposed)
            {
                try
                {
                    // Any exception from the delete is caught, so disposal does not throw.
                    File.Delete(FileName);
                }
                catch { }
                disposed = true;
            }
        }

        ~NetworkCache()
        {
            Dispose(false);
        }

        public void Dispose()
        {
            Dispose(true);
            // The file is already handled, so the finalizer is skipped.
            System.GC.SuppressFinalize(this);
        }
    }
}
