// Stand-in for BASSenc (ManagedBass.Enc): an encoder here copies the channel's incoming audio bytes to
// its file, so a recording of a stream in the encoder's own format plays as the stream did. It does no
// re-encoding: a channel of another format is refused with a codec error.
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("bassenc_mp3")]

namespace ManagedBass.Enc
{
    [Flags]
    public enum EncodeFlags { Default = 0, AutoFree = 0x40000 }

    public static class BassEnc
    {
        static readonly Dictionary<int, Encoder> Encoders = new Dictionary<int, Encoder>();
        static int _nextEncoder = 0x20000001;

        public static bool EncodeStop(int Handle)
        {
            Encoder E;
            lock (Encoders)
            {
                if (!Encoders.TryGetValue(Handle, out E)) { Bass.LastError = Errors.Handle; return false; }
                Encoders.Remove(Handle);
            }
            E.Close();
            Bass.LastError = Errors.OK;
            return true;
        }

        /// <summary>Starts a copy of the channel's data to FileName when the channel is of one of the Accepted types.</summary>
        internal static int Start(int Handle, EncodeFlags Flags, string FileName, params ChannelType[] Accepted) => Start(Handle, Flags, FileName, null, Accepted);

        /// <summary>FirstFrame, when given, finds where the first whole frame starts in a block; data before it is left out.</summary>
        internal static int Start(int Handle, EncodeFlags Flags, string FileName, Func<byte[], int, int> FirstFrame, params ChannelType[] Accepted)
        {
            Channel C = Bass.Find(Handle);
            if (C == null) return 0;
            if (Array.IndexOf(Accepted, C.Info.ChannelType) < 0) { Bass.LastError = Errors.Codec; return 0; }
            FileStream File;
            try { File = new FileStream(FileName, FileMode.Create, FileAccess.Write, FileShare.Read); }
            catch (Exception) { Bass.LastError = Errors.Create; return 0; }
            int EncHandle;
            var E = new Encoder(C, File, FirstFrame);
            lock (Encoders)
            {
                EncHandle = _nextEncoder++;
                Encoders[EncHandle] = E;
            }
            if ((Flags & EncodeFlags.AutoFree) != 0) C.Freed += () => EncodeStop(EncHandle);
            Bass.LastError = Errors.OK;
            return EncHandle;
        }

        sealed class Encoder
        {
            readonly Channel Source;
            FileStream File;
            Func<byte[], int, int> FirstFrame;

            public Encoder(Channel Source, FileStream File, Func<byte[], int, int> FirstFrame)
            {
                this.Source = Source;
                this.File = File;
                this.FirstFrame = FirstFrame;
                Source.Audio += Write;
            }

            void Write(byte[] Buffer, int Length)
            {
                lock (this)
                {
                    int Start = 0;
                    if (FirstFrame != null)
                    {
                        Start = FirstFrame(Buffer, Length);
                        if (Start < 0) return;
                        FirstFrame = null;
                    }
                    File?.Write(Buffer, Start, Length - Start);
                }
            }

            public void Close()
            {
                Source.Audio -= Write;
                lock (this)
                {
                    File?.Dispose();
                    File = null;
                }
            }
        }
    }

    public static class BassEnc_Ogg
    {
        public static int Start(int Handle, string Options, EncodeFlags Flags, string FileName) => BassEnc.Start(Handle, Flags, FileName, ChannelType.OGG);
    }

    public static class BassEnc_Flac
    {
        public static int Start(int Handle, string Options, EncodeFlags Flags, string FileName) => BassEnc.Start(Handle, Flags, FileName, ChannelType.FLAC);
    }

    public static class BassEnc_Opus
    {
        public static int Start(int Handle, string Options, EncodeFlags Flags, string FileName) => BassEnc.Start(Handle, Flags, FileName, ChannelType.OPUS);
    }
}
