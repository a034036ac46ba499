// Stand-in for BASSenc_MP3 (ManagedBass.Enc.BassEnc_Mp3): copies an MPEG stream's incoming bytes to the
// file from the first frame header on (see bassenc); the options (e.g. "-b 128") are not used, the stream keeps its own bitrate.
namespace ManagedBass.Enc
{
    public static class BassEnc_Mp3
    {
        public static int Start(int Handle, string Options, EncodeFlags Flags, string FileName) =>
            BassEnc.Start(Handle, Flags, FileName, FirstFrame, ChannelType.MP1, ChannelType.MP2, ChannelType.MP3);

        /// <summary>The file starts at an MPEG frame header: sync bits, a layer, a bitrate and a sample rate that are valid.</summary>
        static int FirstFrame(byte[] Buffer, int Length)
        {
            for (int i = 0; i + 3 < Length; i++)
            {
                if (Buffer[i] != 0xFF || (Buffer[i + 1] & 0xE0) != 0xE0) continue;
                if ((Buffer[i + 1] & 0x18) == 0x08 || (Buffer[i + 1] & 0x06) == 0) continue;
                if ((Buffer[i + 2] & 0xF0) == 0xF0 || (Buffer[i + 2] & 0x0C) == 0x0C) continue;
                return i;
            }
            return -1;
        }
    }
}
