// Stand-in for Windows.Media (Windows Runtime): the system media transport controls of a window.
using System;
using System.Collections.Generic;
using Windows.Foundation;
using Windows.Storage.Streams;

namespace Windows.Media
{
    public enum MediaPlaybackStatus
    {
        Closed = 0,
        Changing = 1,
        Stopped = 2,
        Playing = 3,
        Paused = 4,
    }

    public enum MediaPlaybackType
    {
        Unknown = 0,
        Music = 1,
        Video = 2,
        Image = 3,
    }

    public enum SystemMediaTransportControlsButton
    {
        Play = 0,
        Pause = 1,
        Stop = 2,
        Record = 3,
        FastForward = 4,
        Rewind = 5,
        Next = 6,
        Previous = 7,
        ChannelUp = 8,
        ChannelDown = 9,
    }

    public sealed class MusicDisplayProperties
    {
        public string Title { get; set; } = "";
        public string Artist { get; set; } = "";
        public string AlbumArtist { get; set; } = "";
        public string AlbumTitle { get; set; } = "";
    }

    public sealed class SystemMediaTransportControlsButtonPressedEventArgs
    {
        internal SystemMediaTransportControlsButtonPressedEventArgs(SystemMediaTransportControlsButton button)
        {
            Button = button;
        }

        public SystemMediaTransportControlsButton Button { get; }
    }

    // Pending values are shown (copied to the Displayed* members) only on Update, as on Windows.
    public sealed class SystemMediaTransportControlsDisplayUpdater
    {
        public MediaPlaybackType Type { get; set; } = MediaPlaybackType.Unknown;
        public MusicDisplayProperties MusicProperties { get; private set; } = new MusicDisplayProperties();
        public RandomAccessStreamReference Thumbnail { get; set; }

        public MediaPlaybackType DisplayedType { get; private set; } = MediaPlaybackType.Unknown;
        public MusicDisplayProperties DisplayedMusicProperties { get; private set; } = new MusicDisplayProperties();
        public RandomAccessStreamReference DisplayedThumbnail { get; private set; }

        public void Update()
        {
            DisplayedType = Type;
            DisplayedMusicProperties = new MusicDisplayProperties
            {
                Title = MusicProperties.Title,
                Artist = MusicProperties.Artist,
                AlbumArtist = MusicProperties.AlbumArtist,
                AlbumTitle = MusicProperties.AlbumTitle,
            };
            DisplayedThumbnail = Thumbnail;
        }

        public void ClearAll()
        {
            Type = MediaPlaybackType.Unknown;
            MusicProperties = new MusicDisplayProperties();
            Thumbnail = null;
        }
    }

    public sealed class SystemMediaTransportControls
    {
        internal SystemMediaTransportControls() { }

        public SystemMediaTransportControlsDisplayUpdater DisplayUpdater { get; } = new SystemMediaTransportControlsDisplayUpdater();

        public bool IsEnabled { get; set; }
        public bool IsPlayEnabled { get; set; }
        public bool IsPauseEnabled { get; set; }
        public bool IsStopEnabled { get; set; }
        public bool IsPreviousEnabled { get; set; }
        public bool IsNextEnabled { get; set; }
        public bool IsRewindEnabled { get; set; }
        public bool IsFastForwardEnabled { get; set; }
        public MediaPlaybackStatus PlaybackStatus { get; set; } = MediaPlaybackStatus.Closed;

        public event TypedEventHandler<SystemMediaTransportControls, SystemMediaTransportControlsButtonPressedEventArgs> ButtonPressed;

        public bool HasButtonPressedHandler => ButtonPressed != null;

        // What the user does on the overlay or a media key: Windows raises ButtonPressed only while the
        // controls are enabled and the button is enabled. Returns whether the press was delivered.
        public bool PressButton(SystemMediaTransportControlsButton button)
        {
            if (!IsEnabled || !IsButtonEnabled(button)) return false;
            var handler = ButtonPressed;
            if (handler == null) return false;
            // In this stub the handler runs right away on the thread that calls PressButton,
            // whereas Windows raises ButtonPressed on a thread other than the UI thread.
            handler(this, new SystemMediaTransportControlsButtonPressedEventArgs(button));
            return true;
        }

        private bool IsButtonEnabled(SystemMediaTransportControlsButton button)
        {
            switch (button)
            {
                case SystemMediaTransportControlsButton.Play: return IsPlayEnabled;
                case SystemMediaTransportControlsButton.Pause: return IsPauseEnabled;
                case SystemMediaTransportControlsButton.Stop: return IsStopEnabled;
                case SystemMediaTransportControlsButton.Next: return IsNextEnabled;
                case SystemMediaTransportControlsButton.Previous: return IsPreviousEnabled;
                case SystemMediaTransportControlsButton.Rewind: return IsRewindEnabled;
                case SystemMediaTransportControlsButton.FastForward: return IsFastForwardEnabled;
                // Record, ChannelUp and ChannelDown presses are never delivered in this stub,
                // which has no switch for them, while Windows delivers them when IsRecordEnabled,
                // IsChannelUpEnabled or IsChannelDownEnabled is set.
                default: return false;
            }
        }
    }

    public static class SystemMediaTransportControlsInterop
    {
        private static readonly Dictionary<IntPtr, SystemMediaTransportControls> ByWindow =
            new Dictionary<IntPtr, SystemMediaTransportControls>();

        // One instance per window, as Windows keeps it.
        public static SystemMediaTransportControls GetForWindow(IntPtr windowHandle)
        {
            if (windowHandle == IntPtr.Zero) throw new ArgumentException("Invalid window handle.", nameof(windowHandle));
            lock (ByWindow)
            {
                if (!ByWindow.TryGetValue(windowHandle, out var controls))
                {
                    controls = new SystemMediaTransportControls();
                    ByWindow.Add(windowHandle, controls);
                }
                return controls;
            }
        }
    }
}
