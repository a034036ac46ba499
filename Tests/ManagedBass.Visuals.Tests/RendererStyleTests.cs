using System.Drawing;
using ManagedBass.Visuals;
using Xunit;

public class RendererStyleTests
{
    // 8 bands in 80 x 100 pixels: each band is 10 pixels wide, 9 of them filled.
    static Bitmap Draw(SpectrumStyle Style, params float[] Bands)
    {
        var Analyzer = new SpectrumAnalyzer(Bands.Length);
        Bands.CopyTo(Analyzer.Bands, 0);

        using var Renderer = new SpectrumRenderer { Style = Style, LowColor = Color.Red, HighColor = Color.Red, PeakHeight = 0 };
        var Picture = new Bitmap(80, 100);

        using (Graphics G = Graphics.FromImage(Picture))
        {
            G.Clear(Color.Black);
            Renderer.Draw(G, new Rectangle(0, 0, 80, 100), Analyzer);
        }

        return Picture;
    }

    static bool Lit(Bitmap Picture, int X, int Y) => Picture.GetPixel(X, Y).R > 100;

    [Fact]
    public void EllipseFillsAnEllipseOfTheBandHeight()
    {
        using Bitmap Picture = Draw(SpectrumStyle.Ellipse, 0f, 0f, 0.8f, 0f, 0f, 0f, 0f, 0f);

        // The band spans x 20..29 and y 20..100
        Assert.True(Lit(Picture, 24, 60));
        Assert.True(Lit(Picture, 24, 22));
        Assert.False(Lit(Picture, 20, 30));
        Assert.False(Lit(Picture, 20, 21));
        // A band at zero draws nothing
        Assert.False(Lit(Picture, 4, 99));
    }

    [Fact]
    public void BeanIsABarWithRoundEnds()
    {
        using Bitmap Picture = Draw(SpectrumStyle.Bean, 0f, 0f, 0.8f, 0f, 0f, 0f, 0f, 0f);

        Assert.True(Lit(Picture, 24, 60));
        // Straight sides below the cap, unlike an ellipse
        Assert.True(Lit(Picture, 20, 30));
        // Round top, unlike a bar
        Assert.False(Lit(Picture, 20, 21));
        Assert.False(Lit(Picture, 4, 99));
    }

    [Fact]
    public void WaveRunsThroughTheBandTops()
    {
        using Bitmap Picture = Draw(SpectrumStyle.Wave, 0.2f, 0.4f, 0.6f, 0.8f, 0.6f, 0.4f, 0.2f, 0.2f);

        // Band 3 has its centre at x 35 and its top at y 20; below the line stays dark
        Assert.True(Lit(Picture, 35, 20));
        Assert.True(Lit(Picture, 15, 60));
        Assert.False(Lit(Picture, 35, 60));
    }
}
