namespace ManagedBass.Visuals;

using ManagedBass;

/// <summary>
/// Converts raw FFT data from an audio channel into smoothed, logarithmically spaced frequency bands.
/// </summary>
public class SpectrumAnalyzer
{
    readonly float[] _bands;
    readonly float[] _peaks;
    readonly float[] _peakVelocity;
    readonly int[] _bandStart;
    readonly int[] _bandEnd;
    readonly bool _stereo;
    readonly float[] _leftBands;
    readonly float[] _rightBands;
    readonly float[] _leftPeaks;
    readonly float[] _rightPeaks;
    readonly float[] _leftPeakVelocity;
    readonly float[] _rightPeakVelocity;
    DataFlags _resolution;
    int _fftSize;
    int _sampleRate;
    float[] _fft = [];
    int _channels = 2;

    /// <summary>
    /// Speed at which bands rise toward a higher target value. 0 is frozen, 1 snaps instantly.
    /// </summary>
    public float AttackSpeed { get; set; } = 1f;

    /// <summary>
    /// Speed at which bands fall toward a lower target value. 0 is frozen, 1 snaps instantly.
    /// </summary>
    public float DecaySpeed { get; set; } = 0.2f;

    /// <summary>
    /// Keeps a peak indicator above each band that falls slowly back down.
    /// </summary>
    public bool PeakHold { get; set; } = true;

    /// <summary>
    /// How far a peak indicator falls between frames when not accelerating.
    /// </summary>
    public float PeakDecay { get; set; } = 0.0005f;

    /// <summary>
    /// How strongly a peak indicator accelerates its fall between frames.
    /// </summary>
    public float PeakGravity { get; set; } = 0.0006f;

    /// <summary>
    /// True to remap raw amplitudes onto a decibel-like scale so quiet content is still visible.
    /// </summary>
    public bool Decibels { get; set; } = true;

    /// <summary>
    /// Lower decibel limit used when <see cref="Decibels"/> is enabled, in dBFS.
    /// </summary>
    public float DecibelFloor { get; set; } = -60f;

    /// <summary>
    /// Multiplier applied to every band before clamping to 0..1.
    /// </summary>
    public float Gain { get; set; } = 1f;

    /// <summary>
    /// True to draw from the per-channel FFT, giving <see cref="LeftBands"/> and <see cref="RightBands"/>.
    /// </summary>
    public bool Stereo => _stereo;

    /// <summary>
    /// Lowest frequency, in Hertz, used when building the logarithmic band map.
    /// </summary>
    public float MinimumFrequency { get; set; } = 20f;

    /// <summary>
    /// Highest frequency, in Hertz, used when building the logarithmic band map.
    /// </summary>
    public float MaximumFrequency { get; set; } = 16000f;

    /// <summary>
    /// Creates a spectrum analyzer that reads <paramref name="BandCount"/> frequency bands from a channel.
    /// </summary>
    /// <param name="BandCount">Number of output frequency bands, from 1 through 512.</param>
    /// <param name="Resolution">FFT resolution flag requested from BASS_ChannelGetData.</param>
    /// <param name="Stereo">True to read the per-channel FFT, driving <see cref="LeftBands"/> and <see cref="RightBands"/>.</param>
    /// <exception cref="ArgumentOutOfRangeException">
    /// <paramref name="BandCount"/> is out of range.
    /// </exception>
    public SpectrumAnalyzer(int BandCount = 32, DataFlags Resolution = DataFlags.FFT2048, bool Stereo = false)
    {
        if (BandCount is < 1 or > 512)
        {
            throw new ArgumentOutOfRangeException(nameof(BandCount), "BandCount must be between 1 and 512.");
        }

        _stereo = Stereo;

        _bands = new float[BandCount];
        _peaks = new float[BandCount];
        _peakVelocity = new float[BandCount];
        _bandStart = new int[BandCount];
        _bandEnd = new int[BandCount];

        if (_stereo)
        {
            _leftBands = new float[BandCount];
            _rightBands = new float[BandCount];
            _leftPeaks = new float[BandCount];
            _rightPeaks = new float[BandCount];
            _leftPeakVelocity = new float[BandCount];
            _rightPeakVelocity = new float[BandCount];
        }
        else
        {
            _leftBands = [];
            _rightBands = [];
            _leftPeaks = [];
            _rightPeaks = [];
            _leftPeakVelocity = [];
            _rightPeakVelocity = [];
        }

        SetResolution(Resolution);
    }

    /// <summary>
    /// Number of output frequency bands.
    /// </summary>
    public int BandCount => _bands.Length;

    /// <summary>
    /// Current band values, already smoothed to their target states, ranging from 0 through 1.
    /// </summary>
    public float[] Bands => _bands;

    /// <summary>
    /// Held peak values for each band, ranging from 0 through 1.
    /// </summary>
    public float[] Peaks => _peaks;

    /// <summary>
    /// Smoothed left channel band values. Empty unless <see cref="Stereo"/> is true.
    /// </summary>
    public float[] LeftBands => _leftBands;

    /// <summary>
    /// Smoothed right channel band values. Empty unless <see cref="Stereo"/> is true.
    /// </summary>
    public float[] RightBands => _rightBands;

    /// <summary>
    /// Held left channel peak values. Empty unless <see cref="Stereo"/> is true.
    /// </summary>
    public float[] LeftPeaks => _leftPeaks;

    /// <summary>
    /// Held right channel peak values. Empty unless <see cref="Stereo"/> is true.
    /// </summary>
    public float[] RightPeaks => _rightPeaks;

    /// <summary>
    /// Current FFT resolution flag.
    /// </summary>
    public DataFlags Resolution { get => _resolution; set => SetResolution(value); }

    /// <summary>
    /// Pulls a new FFT frame from <paramref name="Handle"/> and updates every band and peak.
    /// </summary>
    /// <param name="Handle">Bass channel handle.</param>
    /// <returns>True when BASS_ChannelGetData succeeded and fresh FFT data was used.</returns>
    public bool Update(int Handle)
    {
        // In stereo mode FFTIndividual interleaves the bins of every channel, which is why the
        // buffer is sized at the bin count times the channel count.
        if (_stereo)
        {
            _channels = Bass.ChannelGetInfo(Handle, out ChannelInfo Info) && Info.Channels > 0 ? Info.Channels : 2;

            if (_fft.Length < _fftSize * _channels)
            {
                _fft = new float[_fftSize * _channels];
            }
        }

        DataFlags Flags = _stereo ? (_resolution | DataFlags.FFTIndividual) : _resolution;

        // A zero or negative return means no fresh data; bands then fall by DecaySpeed per frame
        // instead of freezing at their last values.
        bool Updated = Bass.ChannelGetData(Handle, _fft, (int)Flags) > 0;

        if (Updated)
        {
            // Deferred until the first successful read so the map uses the channel's real sample
            // rate; SetResolution and Reset clear _sampleRate to force a rebuild.
            EnsureBandMap(Handle);

            if (_stereo)
            {
                FillStereoBands();
            }
            else
            {
                FillBands(_fft, 1, 0, _bands);
            }
        }
        else
        {
            if (_stereo)
            {
                DecayTowardZero(_leftBands);
                DecayTowardZero(_rightBands);
            }
            else
            {
                DecayTowardZero(_bands);
            }
        }

        // Peaks follow whatever the bands hold after this frame, including bands decaying after a
        // failed read. In stereo mode the mono _peaks array is never touched.
        if (PeakHold)
        {
            if (_stereo)
            {
                UpdatePeaks(_leftBands, _leftPeaks, _leftPeakVelocity);
                UpdatePeaks(_rightBands, _rightPeaks, _rightPeakVelocity);
            }
            else
            {
                UpdatePeaks(_bands, _peaks, _peakVelocity);
            }
        }

        return Updated;
    }

    /// <summary>
    /// Zeros every band value and peak, forcing the band map to rebuild on the next update.
    /// </summary>
    public void Reset()
    {
        Array.Clear(_bands, 0, _bands.Length);
        Array.Clear(_peaks, 0, _peaks.Length);
        Array.Clear(_peakVelocity, 0, _peakVelocity.Length);

        if (_stereo)
        {
            Array.Clear(_leftBands, 0, _leftBands.Length);
            Array.Clear(_rightBands, 0, _rightBands.Length);
            Array.Clear(_leftPeaks, 0, _leftPeaks.Length);
            Array.Clear(_rightPeaks, 0, _rightPeaks.Length);
            Array.Clear(_leftPeakVelocity, 0, _leftPeakVelocity.Length);
            Array.Clear(_rightPeakVelocity, 0, _rightPeakVelocity.Length);
        }

        // Zero marks the band map as stale, so the next successful Update recomputes bin ranges
        // for the channel it reads.
        _sampleRate = 0;
    }

    #region Setup helpers

    void SetResolution(DataFlags Value)
    {
        int Size = FftLength(Value);

        // FftLength returns 0 for any flag outside the FFT sizes, including combined flags, so
        // only a single plain FFT flag gets through.
        if (Size is 0)
        {
            throw new ArgumentException("Resolution must be one of the DataFlags.FFT values.", nameof(Value));
        }

        _resolution = Value;
        _fftSize = Size;
        // Reallocated on every resolution change. Stereo needs two values per bin, for example
        // FFT2048 gives 1024 bins and 2048 floats.
        _fft = new float[_stereo ? Size * 2 : Size];
        _sampleRate = 0;
    }

    /// <summary>
    /// Bin count is half the FFT size, since BASS returns only the non-mirrored half of the
    /// spectrum.
    /// </summary>
    static int FftLength(DataFlags Flag) => Flag switch
    {
        DataFlags.FFT256 => 128,
        DataFlags.FFT512 => 256,
        DataFlags.FFT1024 => 512,
        DataFlags.FFT2048 => 1024,
        DataFlags.FFT4096 => 2048,
        DataFlags.FFT8192 => 4096,
        DataFlags.FFT16384 => 8192,
        DataFlags.FFT32768 => 16384,

        _ => 0
    };

    void EnsureBandMap(int Handle)
    {
        if (_sampleRate > 0)
        {
            return;
        }

        // Used when channel info cannot be read or reports no frequency.
        int SampleRate = 44100;

        if (Bass.ChannelGetInfo(Handle, out ChannelInfo Info) && Info.Frequency > 0)
        {
            SampleRate = Info.Frequency;
        }

        _sampleRate = SampleRate;

        float Nyquist = SampleRate / 2f;
        // Clamped to at least 1 Hz because Math.Log of zero or a negative value is not finite.
        float Low = Math.Max(1f, MinimumFrequency);
        float High = Math.Min(MaximumFrequency, Nyquist);

        // Covers a maximum below the minimum or above Nyquist. For example, Low 20 and High 10
        // gives 10 to Nyquist instead.
        if (High <= Low)
        {
            High = Nyquist;
        }

        double LogLow = Math.Log(Low);
        double LogHigh = Math.Log(High);
        // Converts Hertz to bin index. At 44100 Hz with 1024 bins, Scale is 1024 / 22050, about
        // 0.0464, so 1000 Hz maps near bin 46.
        float Scale = _fftSize / Nyquist;

        int PreviousEnd = 0;

        for (int Band = 0; Band < _bands.Length; Band++)
        {
            // The upper edge of each band is evenly spaced in log frequency. For 32 bands from 20
            // to 16000 Hz, each edge is about 1.23 times the previous one.
            int End = (int)Math.Round(Math.Exp(LogLow + (LogHigh - LogLow) * (Band + 1) / _bands.Length) * Scale);

            if (End > _fftSize - 1)
            {
                End = _fftSize - 1;
            }

            // Low bands can round onto the same bin. Forcing End past the previous edge keeps
            // every band at least one bin wide while room remains.
            if (End <= PreviousEnd)
            {
                End = PreviousEnd + 1;
            }

            // Clamped again because the bump above can pass the last bin. Once the bins run out,
            // trailing bands all collapse onto that final bin.
            if (End > _fftSize - 1)
            {
                End = _fftSize - 1;
            }

            // Neighbouring bands share their boundary bin, since Start equals the previous End.
            _bandStart[Band] = Math.Min(PreviousEnd, _fftSize - 1);
            _bandEnd[Band] = End;
            PreviousEnd = End;
        }
    }

    #endregion Setup helpers

    #region Update helpers

    void FillStereoBands()
    {
        FillBands(_fft, _channels, 0, _leftBands);
        FillBands(_fft, _channels, Math.Min(1, _channels - 1), _rightBands);
    }

    /// <summary>
    /// Each band takes the loudest bin in its range instead of an average, so narrow peaks stay
    /// visible in wide high-frequency bands.
    /// </summary>
    void FillBands(float[] Source, int Stride, int Offset, float[] Destination)
    {
        for (int Band = 0; Band < Destination.Length; Band++)
        {
            int Start = _bandStart[Band];
            int End = _bandEnd[Band];
            float Magnitude = 0f;

            for (int Bin = Start; Bin <= End && Bin < _fftSize; Bin++)
            {
                // Stride is the channel count; offset 0 or 1 selects the left or right channel
                // from the interleaved data.
                int Index = (Bin * Stride) + Offset;

                if (Index < Source.Length && Source[Index] > Magnitude)
                {
                    Magnitude = Source[Index];
                }
            }

            float Target = Decibels ? ToDecibelScale(Magnitude) : Magnitude;
            Target *= Gain;

            if (Target < 0f)
            {
                Target = 0f;
            }

            if (Target > 1f)
            {
                Target = 1f;
            }

            float Current = Destination[Band];
            // This is exponential smoothing. With DecaySpeed 0.2, a band at 1 moving toward 0
            // drops to 0.8, then 0.64, closing 20% of the remaining gap each frame.
            Destination[Band] = Target > Current
                ? Current + ((Target - Current) * Clamp01(AttackSpeed))
                : Current + ((Target - Current) * Clamp01(DecaySpeed));
        }
    }

    void DecayTowardZero(float[] Values)
    {
        for (int Band = 0; Band < Values.Length; Band++)
        {
            // Falls linearly by DecaySpeed, not proportionally. At 0.2, a full band reaches zero
            // in five missed frames.
            Values[Band] = Math.Max(0f, Values[Band] - DecaySpeed);
        }
    }

    float ToDecibelScale(float Magnitude)
    {
        if (Magnitude <= 0f)
        {
            return 0f;
        }

        // 20*log10 is the amplitude decibel form, so 0 dB is full scale and 0.001 gives -60 dB.
        float Db = (float)(20d * Math.Log10(Magnitude));

        if (Db <= DecibelFloor)
        {
            return 0f;
        }

        if (Db >= 0f)
        {
            return 1f;
        }

        // Maps the floor-to-0 dB range linearly onto 0..1. With a floor of -60, -30 dB gives 0.5.
        // DecibelFloor must be negative for this to run.
        return 1f - (Db / DecibelFloor);
    }

    void UpdatePeaks(float[] Bands, float[] Peaks, float[] PeakVelocity)
    {
        for (int Band = 0; Band < Bands.Length; Band++)
        {
            if (Bands[Band] >= Peaks[Band])
            {
                Peaks[Band] = Bands[Band];
                PeakVelocity[Band] = 0f;
            }
            else
            {
                // Velocity builds while a peak falls, so the marker speeds up like gravity. Each
                // frame it drops by PeakDecay plus the velocity so far.
                PeakVelocity[Band] += PeakGravity;
                Peaks[Band] -= PeakDecay + PeakVelocity[Band];

                // The peak never drops below its band. Catching the band resets velocity so the
                // next fall starts slowly.
                if (Peaks[Band] < Bands[Band])
                {
                    Peaks[Band] = Bands[Band];
                    PeakVelocity[Band] = 0f;
                }
            }
        }
    }

    static float Clamp01(float Value) => Value < 0f ? 0f : Value > 1f ? 1f : Value;

    #endregion Update helpers
}
