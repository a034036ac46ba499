using ManagedBass;
using ManagedBass.Visuals;
using Xunit;

public class AnalyzerRulesTests
{
    // With 32 bands from 20 Hz to 16 kHz at 44.1 kHz, 1 kHz falls in band 18 and 5 kHz in band 26.
    const int Band1k = 18;
    const int Band5k = 26;

    static int Loudest(float[] Values) => Array.IndexOf(Values, Values.Max());

    static void Run(SpectrumAnalyzer Analyzer, int Handle)
    {
        for (int Frame = 0; Frame < 5; Frame++)
        {
            Assert.True(Analyzer.Update(Handle));
            Thread.Sleep(20);
        }
    }

    [Fact]
    public void TonesLandInTheBandsOfTheirFrequencies()
    {
        using var Tone = new ToneStream();
        var Analyzer = new SpectrumAnalyzer(32, DataFlags.FFT2048);
        Run(Analyzer, Tone.Handle);

        int[] TwoLoudest = Analyzer.Bands.Select((Value, Band) => (Value, Band)).OrderByDescending(b => b.Value).Take(2).Select(b => b.Band).OrderBy(b => b).ToArray();
        Assert.Equal(new[] { Band1k, Band5k }, TwoLoudest);
    }

    [Fact]
    public void StereoSplitsLeftAndRight()
    {
        using var Tone = new ToneStream();
        var Analyzer = new SpectrumAnalyzer(32, DataFlags.FFT2048, true);
        Run(Analyzer, Tone.Handle);

        Assert.Equal(Band1k, Loudest(Analyzer.LeftBands));
        Assert.Equal(Band5k, Loudest(Analyzer.RightBands));

        // A mono stream gives both sides the band that a mono analyzer finds loudest
        using var MonoTone = new ToneStream("tone.mp3");
        var Mono = new SpectrumAnalyzer(32, DataFlags.FFT2048);
        var Both = new SpectrumAnalyzer(32, DataFlags.FFT2048, true);
        Run(Mono, MonoTone.Handle);
        Run(Both, MonoTone.Handle);

        Assert.Equal(Loudest(Mono.Bands), Loudest(Both.LeftBands));
        Assert.Equal(Loudest(Mono.Bands), Loudest(Both.RightBands));
    }

    [Fact]
    public void AttackClosesItsShareOfTheGap()
    {
        using var Tone = new ToneStream();
        var Snap = new SpectrumAnalyzer(32, DataFlags.FFT2048);
        var Half = new SpectrumAnalyzer(32, DataFlags.FFT2048) { AttackSpeed = 0.5f };

        Snap.Update(Tone.Handle);
        Half.Update(Tone.Handle);

        Assert.True(Snap.Bands[Band1k] > 0.5f);
        Assert.Equal(Snap.Bands[Band1k] / 2, Half.Bands[Band1k], 2);
    }

    [Fact]
    public void WithoutDataBandsDecayAndPeaksFallFaster()
    {
        using var Tone = new ToneStream();
        var Analyzer = new SpectrumAnalyzer(32, DataFlags.FFT2048);
        // One frame from rest: the peak sits on the band and is not falling yet
        Assert.True(Analyzer.Update(Tone.Handle));
        float Band = Analyzer.Bands[Band1k];
        float Peak = Analyzer.Peaks[Band1k];
        Assert.True(Band > 0.5f);

        Tone.Free();

        // Bands fall by DecaySpeed per frame; peaks by PeakDecay plus a growing PeakGravity.
        Assert.False(Analyzer.Update(Tone.Handle));
        Assert.Equal(Band - 0.2f, Analyzer.Bands[Band1k], 4);
        Assert.Equal(Peak - 0.0011f, Analyzer.Peaks[Band1k], 4);

        Assert.False(Analyzer.Update(Tone.Handle));
        Assert.Equal(Peak - 0.0011f - 0.0017f, Analyzer.Peaks[Band1k], 4);
    }
}
