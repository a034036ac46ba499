// Stand-in for ManagedBass: internet streams (BASS_StreamCreateURL and the calls made on such a stream).
// The stream is fetched over HTTP/ICY here, MPEG audio is decoded with NLayer, and the sound device
// plays it silently: the play position advances in real time while decoded data is at hand.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net.Security;
using System.Net.Sockets;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;

[assembly: InternalsVisibleTo("bassenc")]
[assembly: InternalsVisibleTo("bassenc_mp3")]

namespace ManagedBass
{
    [Flags]
    public enum BassFlags { Default = 0 }

    public enum TagType { HTTP = 3, ICY = 4, META = 5 }

    public enum SyncFlags { MetadataReceived = 4 }

    public enum ChannelAttribute { Frequency = 1, Volume = 2, Bitrate = 12 }

    public delegate void DownloadProcedure(IntPtr Buffer, int Length, IntPtr User);

    public delegate void SyncProcedure(int Handle, int Channel, int Data, IntPtr User);

    public static class Extensions
    {
        /// <summary>Reads a block of zero-terminated ANSI strings that ends with an empty one.</summary>
        public static string[] ExtractMultiStringAnsi(IntPtr Ptr)
        {
            if (Ptr == IntPtr.Zero) return null;
            var Result = new List<string>();
            while (true)
            {
                string S = Marshal.PtrToStringAnsi(Ptr);
                if (string.IsNullOrEmpty(S)) break;
                Result.Add(S);
                Ptr += Encoding.Default.GetByteCount(S) + 1;
            }
            return Result.ToArray();
        }
    }

    public static partial class Bass
    {
        static int _nextStream = 0x10000001;
        static int _nextSync = 1;

        /// <summary>
        /// Offset and Flags are ignored here, unlike BASS, which starts the download at Offset and
        /// applies the flags; and any initialised device is enough here, where BASS needs the
        /// calling thread's current device to be initialised.
        /// </summary>
        public static int CreateStream(string Url, int Offset, BassFlags Flags, DownloadProcedure Procedure, IntPtr User = default)
        {
            lock (InitDevices)
            {
                if (InitDevices.Count == 0) { LastError = Errors.Init; return 0; }
            }
            var S = new NetStream(Procedure, User);
            // NetPreBuffer and NetPlaylist are never read by this stub, unlike BASS, which uses
            // them for pre-buffering and for playlist URLs.
            Errors Err = S.Open(Url, NetProxy, NetBufferLength);
            if (Err != Errors.OK) { S.Free(); LastError = Err; return 0; }
            int Handle;
            lock (Open)
            {
                Handle = _nextStream++;
                S.Handle = Handle;
                Open[Handle] = S;
            }
            LastError = Errors.OK;
            return Handle;
        }

        public static bool StreamFree(int Handle)
        {
            Channel C;
            lock (Open)
            {
                if (!Open.TryGetValue(Handle, out C)) { LastError = Errors.Handle; return false; }
                Open.Remove(Handle);
            }
            C.Free();
            LastError = Errors.OK;
            return true;
        }

        public static bool ChannelPlay(int Handle, bool Restart = false)
        {
            if (!(Find(Handle) is NetStream S)) return false;
            S.Play();
            return true;
        }

        public static bool ChannelStop(int Handle)
        {
            if (!(Find(Handle) is NetStream S)) return false;
            S.Pause();
            return true;
        }

        public static IntPtr ChannelGetTags(int Handle, TagType Tags)
        {
            if (!(Find(Handle) is NetStream S)) return IntPtr.Zero;
            IntPtr P = S.GetTags(Tags);
            if (P == IntPtr.Zero) LastError = Errors.NotAvailable;
            return P;
        }

        public static int ChannelSetSync(int Handle, SyncFlags Type, long Parameter, SyncProcedure Procedure, IntPtr User = default)
        {
            if (!(Find(Handle) is NetStream S)) return 0;
            int Sync = Interlocked.Increment(ref _nextSync);
            S.AddSync(Sync, Type, Procedure, User);
            return Sync;
        }

        public static double ChannelGetAttribute(int Handle, ChannelAttribute Attribute)
        {
            if (!(Find(Handle) is NetStream S)) return 0;
            switch (Attribute)
            {
                case ChannelAttribute.Frequency: return S.Info.Frequency;
                case ChannelAttribute.Bitrate: return S.Bitrate;
                // Volume is always 1 here, as the stub has no way to set it, unlike BASS, which
                // gives the channel's set volume.
                case ChannelAttribute.Volume: return 1.0;
            }
            LastError = Errors.Parameter;
            return 0;
        }
    }

    /// <summary>An internet stream: a reader thread on the connection, a decoder thread and a silent play clock.</summary>
    internal sealed class NetStream : Channel
    {
        readonly DownloadProcedure Procedure;
        readonly IntPtr User;
        public int Handle;

        TcpClient Client;
        Stream Net;
        int MetaInt;
        string[] HttpTags, IcyTags;
        string Meta;
        readonly List<IntPtr> TagMemory = new List<IntPtr>();
        readonly List<Tuple<int, SyncProcedure, IntPtr>> MetaSyncs = new List<Tuple<int, SyncProcedure, IntPtr>>();

        readonly BytePipe Pipe = new BytePipe(64 * 1024);
        Thread Reader, Decoder;
        volatile bool Closed, NetEnded, DecodeEnded;
        readonly ManualResetEventSlim FirstFrame = new ManualResetEventSlim(false);

        // Decoded interleaved samples: Written counts every sample ever stored, Position is the play clock.
        readonly object Clock = new object();
        float[] Ring;
        long Written;
        double Position;
        bool Playing;
        long AheadLimit;
        readonly Stopwatch Watch = new Stopwatch();
        double LastTick;
        int BufferMs;

        public NetStream(DownloadProcedure Procedure, IntPtr User)
        {
            this.Procedure = Procedure;
            this.User = User;
        }

        public double Bitrate
        {
            get
            {
                double Seconds = Info.Frequency > 0 && Info.Channels > 0 ? (double)Interlocked.Read(ref Written) / Info.Frequency / Info.Channels : 0;
                // Bytes the decoder took against the time they decoded to.
                return Seconds > 0 ? Math.Round(Pipe.Position * 8 / Seconds / 1000) : 0;
            }
        }

        public Errors Open(string Url, string Proxy, int BufferLength)
        {
            BufferMs = Math.Max(250, BufferLength);
            Uri Address;
            if (!Uri.TryCreate(Url, UriKind.Absolute, out Address)) return Errors.FileOpen;
            string Status = null;
            var Headers = new List<string>();
            for (int Redirects = 0; ; Redirects++)
            {
                if (Address.Scheme != "http" && Address.Scheme != "https") return Errors.FileOpen;
                Errors Err = Connect(Address, Proxy);
                if (Err != Errors.OK) return Err;
                Headers.Clear();
                try
                {
                    string Line;
                    while ((Line = ReadLine()) != null && Line.Length > 0) Headers.Add(Line);
                }
                catch (IOException) { return Errors.Timeout; }
                if (Headers.Count == 0) return Errors.FileOpen;
                Status = Headers[0];
                string[] Parts = Status.Split(' ');
                int Code = Parts.Length > 1 && int.TryParse(Parts[1], out int C) ? C : 0;
                string Location = Header(Headers, "location");
                if (Code >= 300 && Code < 400 && Location != null && Redirects < 5)
                {
                    Close();
                    Address = new Uri(Address, Location);
                    continue;
                }
                if (Code != 200) return Errors.FileOpen;
                break;
            }
            if (Status.StartsWith("ICY", StringComparison.OrdinalIgnoreCase)) IcyTags = Headers.ToArray();
            else HttpTags = Headers.ToArray();

            int.TryParse(Header(Headers, "icy-metaint") ?? "0", out MetaInt);
            string Type = (Header(Headers, "content-type") ?? "audio/mpeg").ToLowerInvariant();
            if (Type.Contains("aac") || Type.Contains("mp4")) Info.ChannelType = ChannelType.AAC;
            else if (Type.Contains("opus")) Info.ChannelType = ChannelType.OPUS;
            else if (Type.Contains("ogg")) Info.ChannelType = ChannelType.OGG;
            else if (Type.Contains("flac")) Info.ChannelType = ChannelType.FLAC;
            else if (Type.Contains("mpeg") || Type.Contains("mp3") || Type.Contains("octet-stream")) Info.ChannelType = ChannelType.MP3;
            // Only MPEG audio can be decoded by the stand-in.
            else return Errors.FileFormat;
            // OGG streams are refused too, unlike BASS, which decodes Ogg Vorbis without an
            // add-on.
            if (Info.ChannelType != ChannelType.MP3) return Errors.FileFormat;

            Reader = new Thread(ReadLoop) { IsBackground = true, Name = "NetStream reader" };
            Decoder = new Thread(DecodeLoop) { IsBackground = true, Name = "NetStream decoder" };
            Reader.Start();
            Decoder.Start();
            // Like BASS, the call returns once the format of the stream is known.
            if (!FirstFrame.Wait(NetTimeoutMs()) || Info.Frequency == 0) return NetEnded ? Errors.FileFormat : Errors.Timeout;
            return Errors.OK;
        }

        /// <summary>
        /// Fixed at 5000 ms in this stub, unlike BASS, whose net timeout is a setting with 5000 ms
        /// as its default.
        /// </summary>
        static int NetTimeoutMs() => 5000;

        Errors Connect(Uri Address, string Proxy)
        {
            string Host = Address.Host;
            int Port = Address.Port;
            string ProxyAuth = null;
            bool ViaProxy = !string.IsNullOrEmpty(Proxy);
            if (ViaProxy)
            {
                // BASS proxy format: [user:pass@]server:port
                string P = Proxy;
                int At = P.LastIndexOf('@');
                if (At >= 0) { ProxyAuth = Convert.ToBase64String(Encoding.UTF8.GetBytes(P.Substring(0, At))); P = P.Substring(At + 1); }
                int Colon = P.LastIndexOf(':');
                Host = Colon > 0 ? P.Substring(0, Colon) : P;
                Port = Colon > 0 && int.TryParse(P.Substring(Colon + 1), out int Pp) ? Pp : 80;
            }
            try
            {
                Client = new TcpClient();
                var Ar = Client.BeginConnect(Host, Port, null, null);
                if (!Ar.AsyncWaitHandle.WaitOne(NetTimeoutMs())) { Close(); return Errors.Timeout; }
                Client.EndConnect(Ar);
                Client.ReceiveTimeout = NetTimeoutMs();
                Net = Client.GetStream();
                bool Tls = Address.Scheme == "https";
                if (Tls && ViaProxy)
                {
                    Send("CONNECT " + Address.Host + ":" + Address.Port + " HTTP/1.0\r\n" + (ProxyAuth != null ? "Proxy-Authorization: Basic " + ProxyAuth + "\r\n" : "") + "\r\n");
                    string Answer = ReadLine();
                    if (Answer == null || Answer.Split(' ').Length < 2 || Answer.Split(' ')[1] != "200") { Close(); return Errors.FileOpen; }
                    while (!string.IsNullOrEmpty(ReadLine())) { }
                }
                if (Tls)
                {
                    var Ssl = new SslStream(Net, false);
                    Ssl.AuthenticateAsClient(Address.Host);
                    Net = Ssl;
                }
                string Target = ViaProxy && !Tls ? Address.AbsoluteUri : Address.PathAndQuery;
                var Req = new StringBuilder();
                Req.Append("GET ").Append(Target).Append(" HTTP/1.0\r\n");
                Req.Append("Host: ").Append(Address.Authority).Append("\r\n");
                // A fixed agent string, unlike BASS, whose User-Agent comes from its net agent
                // setting.
                Req.Append("User-Agent: BASS/2.4\r\n");
                Req.Append("Accept: */*\r\n");
                Req.Append("Icy-MetaData: 1\r\n");
                if (ViaProxy && !Tls && ProxyAuth != null) Req.Append("Proxy-Authorization: Basic ").Append(ProxyAuth).Append("\r\n");
                Req.Append("Connection: close\r\n\r\n");
                Send(Req.ToString());
                return Errors.OK;
            }
            catch (Exception)
            {
                Close();
                return Errors.FileOpen;
            }
        }

        void Send(string Text)
        {
            byte[] B = Encoding.ASCII.GetBytes(Text);
            Net.Write(B, 0, B.Length);
            Net.Flush();
        }

        string ReadLine()
        {
            var Line = new List<byte>();
            while (true)
            {
                int B = Net.ReadByte();
                if (B < 0) return Line.Count > 0 ? Encoding.Default.GetString(Line.ToArray()) : null;
                if (B == '\n') break;
                if (B != '\r') Line.Add((byte)B);
                if (Line.Count > 8192) break;
            }
            return Encoding.Default.GetString(Line.ToArray());
        }

        static string Header(List<string> Headers, string Name)
        {
            for (int i = 1; i < Headers.Count; i++)
            {
                int Colon = Headers[i].IndexOf(':');
                if (Colon > 0 && string.Equals(Headers[i].Substring(0, Colon).Trim(), Name, StringComparison.OrdinalIgnoreCase))
                    return Headers[i].Substring(Colon + 1).Trim();
            }
            return null;
        }

        void ReadLoop()
        {
            byte[] Buf = new byte[8192];
            IntPtr Native = Marshal.AllocHGlobal(Buf.Length);
            int AudioLeft = MetaInt;
            try
            {
                while (!Closed)
                {
                    int Want = MetaInt > 0 ? Math.Min(Buf.Length, AudioLeft) : Buf.Length;
                    int N = Net.Read(Buf, 0, Want);
                    if (N <= 0) break;
                    if (Procedure != null)
                    {
                        Marshal.Copy(Buf, 0, Native, N);
                        Procedure(Native, N, User);
                    }
                    RaiseAudio(Buf, N);
                    Pipe.Write(Buf, 0, N);
                    if (MetaInt > 0)
                    {
                        AudioLeft -= N;
                        if (AudioLeft == 0)
                        {
                            int Len = Net.ReadByte();
                            if (Len < 0) break;
                            if (Len > 0) ReadMeta(Len * 16);
                            AudioLeft = MetaInt;
                        }
                    }
                }
            }
            catch (Exception)
            {
                // A dropped connection ends the download like the end of the stream.
            }
            finally
            {
                Marshal.FreeHGlobal(Native);
                NetEnded = true;
                Pipe.Complete();
                if (Procedure != null && !Closed) Procedure(IntPtr.Zero, 0, User);
            }
        }

        void ReadMeta(int Length)
        {
            byte[] B = new byte[Length];
            int Got = 0;
            while (Got < Length)
            {
                int N = Net.Read(B, Got, Length - Got);
                if (N <= 0) throw new EndOfStreamException();
                Got += N;
            }
            string Text = Encoding.UTF8.GetString(B).TrimEnd('\0');
            if (Text.Length == 0 || Text == Meta) return;
            Meta = Text;
            Tuple<int, SyncProcedure, IntPtr>[] Syncs;
            lock (MetaSyncs) Syncs = MetaSyncs.ToArray();
            foreach (var S in Syncs) S.Item2(S.Item1, Handle, 0, S.Item3);
        }

        void DecodeLoop()
        {
            try
            {
                var Mpeg = new NLayer.MpegFile(Pipe);
                int Chans = Mpeg.Channels;
                lock (Clock)
                {
                    Info.Frequency = Mpeg.SampleRate;
                    Info.Channels = Chans;
                    AheadLimit = (long)Mpeg.SampleRate * Chans * BufferMs / 1000;
                    // Room for the buffered part plus 32768 frames already played, for FFT reads.
                    Ring = new float[AheadLimit + 32768L * Chans + 1152 * Chans];
                }
                FirstFrame.Set();
                float[] Chunk = new float[1152 * Chans];
                while (!Closed)
                {
                    int N = Mpeg.ReadSamples(Chunk, 0, Chunk.Length);
                    if (N <= 0) break;
                    Store(Chunk, N);
                }
            }
            catch (Exception)
            {
                // Data that does not decode ends the stream.
            }
            finally
            {
                DecodeEnded = true;
                FirstFrame.Set();
                lock (Clock) Monitor.PulseAll(Clock);
            }
        }

        void Store(float[] Chunk, int N)
        {
            lock (Clock)
            {
                // The decoder waits while the buffer is full, as BASS stops reading when its buffer is.
                while (!Closed && Written + N - (long)Position > AheadLimit)
                {
                    Monitor.Wait(Clock, 50);
                    Advance();
                }
                for (int i = 0; i < N; i++) Ring[(Written + i) % Ring.Length] = Chunk[i];
                Written += N;
            }
        }

        /// <summary>Moves the play clock on by the time passed, never past the decoded data.</summary>
        void Advance()
        {
            double Now = Watch.Elapsed.TotalSeconds;
            if (Playing && Info.Frequency > 0)
            {
                Position += (Now - LastTick) * Info.Frequency * Info.Channels;
                if (Position > Written) Position = Written;
            }
            LastTick = Now;
        }

        public void Play()
        {
            lock (Clock)
            {
                Watch.Start();
                LastTick = Watch.Elapsed.TotalSeconds;
                Playing = true;
            }
        }

        public void Pause()
        {
            lock (Clock)
            {
                Advance();
                Playing = false;
            }
        }

        public override PlaybackState State
        {
            get
            {
                lock (Clock)
                {
                    Advance();
                    if (!Playing) return PlaybackState.Stopped;
                    if (Position < Written) return PlaybackState.Playing;
                    return DecodeEnded ? PlaybackState.Stopped : PlaybackState.Stalled;
                }
            }
        }

        public override int GetData(float[] Buffer, int Length)
        {
            lock (Clock)
            {
                Advance();
                if (Ring == null) { Bass.LastError = Errors.NotAvailable; return -1; }
                int Chans = Math.Max(1, Info.Channels);
                long End = (long)Position;
                if ((Length & unchecked((int)0x80000000)) != 0)
                {
                    int Size = 256 << (Length & 7);
                    bool Individual = (Length & (int)DataFlags.FFTIndividual) != 0 && Chans > 1;
                    int Outputs = Individual ? Chans : 1;
                    var Re = new double[Size];
                    var Im = new double[Size];
                    for (int c = 0; c < Outputs; c++)
                    {
                        for (int i = 0; i < Size; i++)
                        {
                            long Frame = End / Chans - Size + i;
                            double V = 0;
                            if (Frame >= 0 && Frame * Chans >= Written - Ring.Length)
                            {
                                if (Individual) V = Ring[(Frame * Chans + c) % Ring.Length];
                                else { for (int k = 0; k < Chans; k++) V += Ring[(Frame * Chans + k) % Ring.Length]; V /= Chans; }
                            }
                            // Hann window, as BASS applies by default.
                            Re[i] = V * (0.5 - 0.5 * Math.Cos(2 * Math.PI * i / (Size - 1)));
                            Im[i] = 0;
                        }
                        Fft(Re, Im);
                        for (int i = 0; i < Size / 2 && i * Outputs + c < Buffer.Length; i++)
                            Buffer[i * Outputs + c] = (float)(Math.Sqrt(Re[i] * Re[i] + Im[i] * Im[i]) * 2 / Size);
                    }
                    Bass.LastError = Errors.OK;
                    return Size * Chans * 4;
                }
                // Samples are always written as floats, with DataFlags.Float ignored, unlike BASS,
                // which gives the channel's own sample format without that flag; and
                // DataFlags.Available, which is zero, gets 0 here, where BASS reports how many
                // bytes are buffered.
                int Count = Math.Min(Buffer.Length, (Length & 0x0FFFFFFF) / 4);
                Count -= Count % Chans;
                long Start = Math.Max(Math.Max(0, Written - Ring.Length), End - Count);
                int Got = (int)(End - Start);
                for (int i = 0; i < Got; i++) Buffer[i] = Ring[(Start + i) % Ring.Length];
                Bass.LastError = Errors.OK;
                return Got * 4;
            }
        }

        static void Fft(double[] Re, double[] Im)
        {
            int N = Re.Length;
            for (int i = 1, j = 0; i < N; i++)
            {
                int Bit = N >> 1;
                for (; (j & Bit) != 0; Bit >>= 1) j ^= Bit;
                j ^= Bit;
                if (i < j)
                {
                    double T = Re[i]; Re[i] = Re[j]; Re[j] = T;
                    T = Im[i]; Im[i] = Im[j]; Im[j] = T;
                }
            }
            for (int Len = 2; Len <= N; Len <<= 1)
            {
                double Ang = -2 * Math.PI / Len;
                double WRe = Math.Cos(Ang), WIm = Math.Sin(Ang);
                for (int i = 0; i < N; i += Len)
                {
                    double CRe = 1, CIm = 0;
                    for (int k = 0; k < Len / 2; k++)
                    {
                        int A = i + k, B = i + k + Len / 2;
                        double TRe = Re[B] * CRe - Im[B] * CIm;
                        double TIm = Re[B] * CIm + Im[B] * CRe;
                        Re[B] = Re[A] - TRe; Im[B] = Im[A] - TIm;
                        Re[A] += TRe; Im[A] += TIm;
                        double NRe = CRe * WRe - CIm * WIm;
                        CIm = CRe * WIm + CIm * WRe;
                        CRe = NRe;
                    }
                }
            }
        }

        public IntPtr GetTags(TagType Type)
        {
            string[] Lines;
            switch (Type)
            {
                case TagType.HTTP: Lines = HttpTags; break;
                case TagType.ICY: Lines = IcyTags; break;
                case TagType.META: Lines = Meta == null ? null : new[] { Meta }; break;
                default: Lines = null; break;
            }
            if (Lines == null) return IntPtr.Zero;
            // META is one string, the others a block of strings ending with an empty one.
            var Bytes = new List<byte>();
            foreach (string L in Lines) { Bytes.AddRange(Encoding.Default.GetBytes(L)); Bytes.Add(0); }
            Bytes.Add(0);
            IntPtr P = Marshal.AllocHGlobal(Bytes.Count);
            Marshal.Copy(Bytes.ToArray(), 0, P, Bytes.Count);
            // The memory stays valid until the stream is freed, as with BASS.
            lock (TagMemory) TagMemory.Add(P);
            return P;
        }

        public void AddSync(int Sync, SyncFlags Type, SyncProcedure Procedure, IntPtr User)
        {
            if (Type == SyncFlags.MetadataReceived)
                lock (MetaSyncs) MetaSyncs.Add(Tuple.Create(Sync, Procedure, User));
        }

        void Close()
        {
            try { Net?.Dispose(); } catch { }
            try { Client?.Close(); } catch { }
            Net = null;
            Client = null;
        }

        public override void Free()
        {
            Closed = true;
            lock (Clock) { Playing = false; Monitor.PulseAll(Clock); }
            Pipe.Complete();
            var C = Client;
            try { C?.Close(); } catch { }
            Reader?.Join(2000);
            Decoder?.Join(2000);
            Close();
            lock (TagMemory)
            {
                foreach (IntPtr P in TagMemory) Marshal.FreeHGlobal(P);
                TagMemory.Clear();
            }
            base.Free();
        }
    }

    /// <summary>A bounded byte queue between the reader and the decoder; Read blocks until data or the end.</summary>
    internal sealed class BytePipe : Stream
    {
        readonly byte[] Buf;
        int Head, Count;
        long Total;
        bool Done;

        public BytePipe(int Capacity) { Buf = new byte[Capacity]; }

        public void Complete()
        {
            lock (Buf) { Done = true; Monitor.PulseAll(Buf); }
        }

        public override void Write(byte[] Buffer, int Offset, int Length)
        {
            lock (Buf)
            {
                while (Length > 0)
                {
                    while (Count == Buf.Length && !Done) Monitor.Wait(Buf);
                    if (Done) return;
                    int N = Math.Min(Length, Buf.Length - Count);
                    for (int i = 0; i < N; i++) Buf[(Head + Count + i) % Buf.Length] = Buffer[Offset + i];
                    Count += N; Offset += N; Length -= N;
                    Monitor.PulseAll(Buf);
                }
            }
        }

        public override int Read(byte[] Buffer, int Offset, int Length)
        {
            lock (Buf)
            {
                while (Count == 0 && !Done) Monitor.Wait(Buf);
                int N = Math.Min(Length, Count);
                for (int i = 0; i < N; i++) Buffer[Offset + i] = Buf[(Head + i) % Buf.Length];
                Head = (Head + N) % Buf.Length;
                Count -= N;
                Total += N;
                Monitor.PulseAll(Buf);
                return N;
            }
        }

        public override bool CanRead => true;
        public override bool CanSeek => false;
        public override bool CanWrite => true;
        public override long Length => throw new NotSupportedException();
        // NLayer reads the position of a stream it cannot seek: the count of bytes read so far.
        public override long Position { get { lock (Buf) return Total; } set => throw new NotSupportedException(); }
        public override void Flush() { }
        public override long Seek(long Offset, SeekOrigin Origin) => throw new NotSupportedException();
        public override void SetLength(long Value) => throw new NotSupportedException();
    }
}
