// Stand-in for ManagedBass: channel queries. Streams are registered by the stream part of this stand-in.
using System;
using System.Collections.Generic;

namespace ManagedBass
{
    /// <summary>What the stand-in knows of one open channel.</summary>
    internal abstract class Channel
    {
        public ChannelInfo Info;
        public abstract PlaybackState State { get; }
        /// <summary>Fills Buffer with sample or FFT data as BASS_ChannelGetData does; returns the count of bytes, or -1.</summary>
        public abstract int GetData(float[] Buffer, int Length);

        /// <summary>The channel's incoming audio bytes, as they arrive (encoders listen here).</summary>
        public event Action<byte[], int> Audio;
        /// <summary>Raised once when the channel is freed.</summary>
        public event Action Freed;

        protected void RaiseAudio(byte[] Buffer, int Length) => Audio?.Invoke(Buffer, Length);

        public virtual void Free()
        {
            Freed?.Invoke();
            Freed = null;
            Audio = null;
        }
    }

    public static partial class Bass
    {
        internal static readonly Dictionary<int, Channel> Open = new Dictionary<int, Channel>();

        internal static Channel Find(int Handle)
        {
            lock (Open)
            {
                if (Open.TryGetValue(Handle, out Channel C)) { LastError = Errors.OK; return C; }
            }
            LastError = Errors.Handle;
            return null;
        }

        public static int ChannelGetData(int Handle, float[] Buffer, int Length)
        {
            Channel C = Find(Handle);
            return C == null ? -1 : C.GetData(Buffer, Length);
        }

        public static bool ChannelGetInfo(int Handle, out ChannelInfo Info)
        {
            Channel C = Find(Handle);
            Info = C == null ? default : C.Info;
            return C != null;
        }

        public static PlaybackState ChannelIsActive(int Handle)
        {
            Channel C = Find(Handle);
            return C == null ? PlaybackState.Stopped : C.State;
        }
    }
}
