// Stand-in for Windows.Storage.Streams (Windows Runtime) and System.IO.WindowsRuntimeStreamExtensions: stream references for the media thumbnail.
using System;
using System.IO;

namespace Windows.Storage.Streams
{
    /// <summary>
    /// This stub's interface is empty, whereas the real interface has members for reading, writing,
    /// seeking, size and position.
    /// </summary>
    public interface IRandomAccessStream : IDisposable
    {
    }

    // A random-access stream over a .NET stream, as AsRandomAccessStream gives it.
    internal sealed class StreamRandomAccessStream : IRandomAccessStream
    {
        private readonly Stream Inner;

        internal StreamRandomAccessStream(Stream inner)
        {
            Inner = inner ?? throw new ArgumentNullException(nameof(inner));
        }

        public void Dispose() => Inner.Dispose();
    }

    public sealed class RandomAccessStreamReference
    {
        private RandomAccessStreamReference() { }

        public Uri Uri { get; private set; }
        public IRandomAccessStream Stream { get; private set; }

        public static RandomAccessStreamReference CreateFromStream(IRandomAccessStream stream)
        {
            if (stream == null) throw new ArgumentNullException(nameof(stream));
            return new RandomAccessStreamReference { Stream = stream };
        }

        public static RandomAccessStreamReference CreateFromUri(Uri uri)
        {
            if (uri == null) throw new ArgumentNullException(nameof(uri));
            if (!uri.IsAbsoluteUri) throw new ArgumentException("The URI must be absolute.", nameof(uri));
            return new RandomAccessStreamReference { Uri = uri };
        }
    }
}

namespace System.IO
{
    public static class WindowsRuntimeStreamExtensions
    {
        public static global::Windows.Storage.Streams.IRandomAccessStream AsRandomAccessStream(this Stream stream)
        {
            if (stream == null) throw new ArgumentNullException(nameof(stream));
            if (!stream.CanSeek) throw new NotSupportedException("The stream must be seekable.");
            return new global::Windows.Storage.Streams.StreamRandomAccessStream(stream);
        }
    }
}
