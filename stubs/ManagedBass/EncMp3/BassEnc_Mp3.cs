// Stand-in for BASSenc_MP3 (ManagedBass.Enc.BassEnc_Mp3): copies an MPEG stream's incoming bytes to the
// file (see bassenc); the options (e.g. "-b 128") are not used, the stream keeps its own bitrate.
namespace ManagedBass.Enc
{
    public static class BassEnc_Mp3
    {
        public static int Start(int Handle, string Options, EncodeFlags Flags, string FileName) =>
            BassEnc.Start(Handle, Flags, FileName, ChannelType.MP1, ChannelType.MP2, ChannelType.MP3);
    }
}
