/*
 * Checks two SpectrumAnalyzer rules that need no playing stream: Update on a handle that gives no
 * data returns false and leaves every band at zero, and Resolution refuses a flag that is not an
 * FFT size.
 */
using ManagedBass;
using ManagedBass.Visuals;
using Xunit;

public class SpectrumAnalyzerTests
{
    [Fact]
    public void WithoutDataBandsStayAtRest()
    {
        var Analyzer = new SpectrumAnalyzer(16, DataFlags.FFT2048);
        Assert.Equal(16, Analyzer.BandCount);
        Assert.False(Analyzer.Update(12345));
        Assert.All(Analyzer.Bands, b => Assert.Equal(0f, b));
    }

    [Fact]
    public void ResolutionMustBeAnFftSize()
    {
        var Analyzer = new SpectrumAnalyzer();
        Assert.Throws<ArgumentException>(() => Analyzer.Resolution = DataFlags.Float);
    }
}
