// Stand-in for ManagedBass (the BASS audio wrapper), which no registry serves and which needs the
// native bass library. Only the members the program calls; the sound device plays silently.
using System;
using System.Collections.Generic;

namespace ManagedBass
{
    public enum Errors { OK = 0, Memory = 1, FileOpen = 2, Driver = 3, Handle = 5, Init = 8, Start = 9, Already = 14, Parameter = 20, Device = 23, Create = 33, NotAvailable = 37, Timeout = 40, FileFormat = 41, Codec = 44, Unknown = -1 }

    [Flags]
    public enum DeviceInitFlags { Default = 0 }

    [Flags]
    public enum DataFlags : int
    {
        Available = 0,
        FFTIndividual = 0x10,
        Float = 0x40000000,
        FFT256 = unchecked((int)0x80000000),
        FFT512 = unchecked((int)0x80000001),
        FFT1024 = unchecked((int)0x80000002),
        FFT2048 = unchecked((int)0x80000003),
        FFT4096 = unchecked((int)0x80000004),
        FFT8192 = unchecked((int)0x80000005),
        FFT16384 = unchecked((int)0x80000006),
        FFT32768 = unchecked((int)0x80000007),
    }

    public enum ChannelType
    {
        Unknown = 0,
        OGG = 0x10002,
        MP1 = 0x10003,
        MP2 = 0x10004,
        MP3 = 0x10005,
        FLAC = 0x10900,
        AAC = 0x10b00,
        OPUS = 0x11200,
    }

    public enum PlaybackState { Stopped = 0, Playing = 1, Stalled = 2, Paused = 3 }

    public struct ChannelInfo
    {
        public int Frequency { get; internal set; }
        public int Channels { get; internal set; }
        public ChannelType ChannelType { get; internal set; }
    }

    public struct DeviceInfo
    {
        public string Name { get; internal set; }
        public string Driver { get; internal set; }
        public bool IsEnabled { get; internal set; }
        public bool IsDefault { get; internal set; }
    }

    public static partial class Bass
    {
        /// <summary>
        /// A fixed pair of devices in this stub, unlike BASS, which reports the output devices the
        /// system has.
        /// </summary>
        static readonly DeviceInfo[] Devices =
        {
            new DeviceInfo { Name = "No sound", Driver = "", IsEnabled = true },
            new DeviceInfo { Name = "Default", Driver = "default", IsEnabled = true, IsDefault = true },
        };
        static readonly HashSet<int> InitDevices = new HashSet<int>();
        static readonly Dictionary<int, string> Plugins = new Dictionary<int, string>();
        static int _nextPlugin = 1;

        public static Errors LastError { get; internal set; }
        public static int CurrentDevice { get; set; } = -1;
        public static int GlobalStreamVolume { get; set; } = 10000;
        public static int NetBufferLength { get; set; } = 5000;
        public static int NetPlaylist { get; set; }
        public static int NetPreBuffer { get; set; } = 75;
        public static string NetProxy { get; set; }

        public static bool GetDeviceInfo(int Device, out DeviceInfo Info)
        {
            if (Device < 0 || Device >= Devices.Length) { Info = default; LastError = Errors.Device; return false; }
            Info = Devices[Device];
            LastError = Errors.OK;
            return true;
        }

        /// <summary>
        /// Frequency, Flags, Win and ClsID are ignored in this stub, unlike BASS, which sets up the
        /// output with them.
        /// </summary>
        public static bool Init(int Device = -1, int Frequency = 44100, DeviceInitFlags Flags = DeviceInitFlags.Default, IntPtr Win = default, IntPtr ClsID = default)
        {
            if (Device == -1) Device = 1;
            if (Device < 0 || Device >= Devices.Length) { LastError = Errors.Device; return false; }
            if (!InitDevices.Add(Device)) { LastError = Errors.Already; return false; }
            CurrentDevice = Device;
            LastError = Errors.OK;
            return true;
        }

        public static bool Free()
        {
            // Every open stream is freed here, whatever device it was made on, unlike BASS, which
            // frees only the streams of the device being freed.
            if (!InitDevices.Remove(CurrentDevice)) { LastError = Errors.Init; return false; }
            // Freeing the device frees the streams made on it.
            Channel[] Streams;
            lock (Open) { Streams = new List<Channel>(Open.Values).ToArray(); Open.Clear(); }
            foreach (Channel C in Streams) C.Free();
            if (InitDevices.Count == 0) CurrentDevice = -1;
            LastError = Errors.OK;
            return true;
        }

        /// <summary>Loads an add-on: the stand-in only checks that the file is there.</summary>
        public static int PluginLoad(string FilePath)
        {
            if (!System.IO.File.Exists(FilePath)) { LastError = Errors.FileOpen; return 0; }
            int Handle = _nextPlugin++;
            Plugins[Handle] = FilePath;
            LastError = Errors.OK;
            return Handle;
        }

        public static bool PluginFree(int Handle)
        {
            bool Ok = Plugins.Remove(Handle);
            LastError = Ok ? Errors.OK : Errors.Handle;
            return Ok;
        }
    }
}

namespace ManagedBass.Flac { public static class BassFlac { } }
namespace ManagedBass.Opus { public static class BassOpus { } }
