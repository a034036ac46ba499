namespace ManagedBass.Visuals;

using System.Diagnostics.CodeAnalysis;
using System.Drawing;
using System.Drawing.Drawing2D;

/// <summary>
/// Converts a <see cref="SpectrumAnalyzer"/> snapshot into GDI+ drawing operations.
/// </summary>
public class SpectrumRenderer : IDisposable
{
    LinearGradientBrush? _gradient;
    LinearGradientBrush? _gradientMirrorUpper;
    LinearGradientBrush? _gradientMirrorLower;
    Rectangle _gradientFor;
    Pen? _linePen;
    SolidBrush? _peakBrush;

    Color _lowColor = Color.FromArgb(255, 60, 160, 255);
    Color _highColor = Color.FromArgb(255, 255, 80, 40);
    Color _peakColor = Color.White;
    float _lineWidth = 2f;
    bool _inverted;

    #region Style properties

    /// <summary>
    /// Color used at the quiet end of the vertical gradient.
    /// </summary>
    public Color LowColor
    {
        get { return _lowColor; }
        set { _lowColor = value; Invalidate(); }
    }

    /// <summary>
    /// Color used at the loud end of the vertical gradient.
    /// </summary>
    public Color HighColor
    {
        get { return _highColor; }
        set { _highColor = value; Invalidate(); }
    }

    /// <summary>
    /// Color of the peak indicator above each band.
    /// </summary>
    public Color PeakColor
    {
        get { return _peakColor; }
        // Disposing and clearing the brush makes EnsureBrushes build a new one in the new colour
        // on the next Draw.
        set { _peakColor = value; _peakBrush?.Dispose(); _peakBrush = null; }
    }

    /// <summary>
    /// Pen width used when drawing the line style.
    /// </summary>
    public float LineWidth
    {
        get { return _lineWidth; }
        set { _lineWidth = value; _linePen?.Dispose(); _linePen = null; }
    }

    /// <summary>
    /// True to graph the inverse of the spectrum, so zero climbs away from the top edge.
    /// </summary>
    public bool Inverted
    {
        get { return _inverted; }
        set { _inverted = value; Invalidate(); }
    }

    /// <summary>
    /// Pixels of empty space between neighboring bars in bar and block styles.
    /// </summary>
    public int BarSpacing { get; set; } = 1;

    /// <summary>
    /// Height, in pixels, of each block in block style.
    /// </summary>
    public int BlockHeight { get; set; } = 3;

    /// <summary>
    /// Height, in pixels, of the peak indicator. Zero hides the indicator.
    /// </summary>
    public int PeakHeight { get; set; } = 2;

    /// <summary>
    /// Visual representation of the bands.
    /// </summary>
    public SpectrumStyle Style { get; set; } = SpectrumStyle.Bars;

    /// <summary>
    /// True to mirror bars above and below the vertical center instead of rising from the bottom.
    /// </summary>
    public bool Mirror { get; set; }

    /// <summary>
    /// True to draw a separate left and right analyzer, splitting the area vertically with left rising from the center line and right hanging from it.
    /// Only effective against an analyzer whose <see cref="SpectrumAnalyzer.Stereo"/> property is true, otherwise the area falls back to a single analyzer.
    /// </summary>
    public bool Stereo { get; set; }

    #endregion Style properties

    #region Rendering

    /// <summary>
    /// Draws the analyzer state into the given area using the configured style.
    /// </summary>
    /// <param name="Graphics">Target graphics surface.</param>
    /// <param name="Area">Rectangle the spectrum fills.</param>
    /// <param name="Analyzer">Analyzer whose band values are drawn.</param>
    /// <exception cref="ArgumentNullException">
    /// <paramref name="Graphics"/> or <paramref name="Analyzer"/> is null.
    /// </exception>
    public void Draw(Graphics Graphics, Rectangle Area, SpectrumAnalyzer Analyzer)
    {
        if (Graphics is null)
        {
            throw new ArgumentNullException(nameof(Graphics));
        }

        if (Analyzer is null)
        {
            throw new ArgumentNullException(nameof(Analyzer));
        }

        if (Area.Width < 1 || Area.Height < 1)
        {
            return;
        }

        SmoothingMode PreviousSmoothing = Graphics.SmoothingMode;
        // Anti-aliasing is only worth its cost for the diagonal and curved edges of Line, Filled,
        // Wave, Ellipse and Bean. The caller's mode is restored in the finally block.
        Graphics.SmoothingMode = Style is SpectrumStyle.Line or SpectrumStyle.Filled or SpectrumStyle.Wave or SpectrumStyle.Ellipse or SpectrumStyle.Bean ? SmoothingMode.AntiAlias : SmoothingMode.HighSpeed;

        try
        {
            EnsureBrushes(Area);

            int Bands = Analyzer.BandCount;
            // Stereo drawing needs both this flag and an analyzer built for stereo. Otherwise the
            // analyzer's left and right arrays are empty, which would fail on indexing.
            bool UseStereo = Stereo && Analyzer.Stereo;

            // Mirrored and stereo modes split the usable height into an upper and a lower half,
            // either as mirrored copies or as separate left/right channels.
            float Usable = Mirror || UseStereo ? Area.Height / 2f : Area.Height;
            // Bands are laid out by float width so they fill the area exactly. A non-integer width
            // gives fractional bar positions.
            float BarWidth = (float)Area.Width / Bands;

            switch (Style)
            {
                case SpectrumStyle.Line or SpectrumStyle.Filled:
                    // Line and Filled always draw the mono bands, never left and right, and ignore
                    // Mirror for positioning.
                    DrawLine(Graphics, Area, Analyzer, BarWidth, Usable);
                    break;

                case SpectrumStyle.Wave:
                    DrawWave(Graphics, Area, Analyzer, BarWidth, Usable, UseStereo);
                    break;

                case SpectrumStyle.Dots:
                    if (UseStereo)
                    {
                        DrawStereoDots(Graphics, Area, Analyzer, BarWidth, Usable);
                    }
                    else
                    {
                        DrawDots(Graphics, Area, Analyzer, BarWidth, Usable);
                    }

                    break;

                default:
                    if (UseStereo)
                    {
                        DrawStereoBars(Graphics, Area, Analyzer, BarWidth, Usable);
                    }
                    else
                    {
                        DrawBars(Graphics, Area, Analyzer, BarWidth, Usable);
                    }

                    break;
            }
        }
        finally
        {
            Graphics.SmoothingMode = PreviousSmoothing;
        }
    }

    #endregion Rendering

    #region Drawing helpers

    void DrawBars(Graphics g, Rectangle area, SpectrumAnalyzer analyzer, float barWidth, float usable)
    {
        bool Blocky = Style == SpectrumStyle.Blocks;
        float FillWidth = Math.Max(1f, barWidth - BarSpacing);

        for (int Band = 0; Band < analyzer.BandCount; Band++)
        {
            float X = area.Left + (Band * barWidth);
            float Height = analyzer.Bands[Band] * usable;

            // A band at exactly zero is skipped, but a small positive value still draws, because
            // FillBand stretches any bar to at least 1 pixel.
            if (Height < 1f && analyzer.Bands[Band] <= 0f)
            {
                continue;
            }

            if (Blocky)
            {
                // The step is twice the block height, leaving a gap equal to one block. The
                // minimum of 2 keeps the loop moving if BlockHeight is 0 or negative.
                int Step = Math.Max(2, BlockHeight * 2);

                for (float Offset = 0f; Offset < Height; Offset += Step)
                {
                    FillBand(g, area, X, FillWidth, Offset, BlockHeight, usable);
                }
            }
            else
            {
                FillBand(g, area, X, FillWidth, 0f, Height, usable);
            }

            if (PeakHeight > 0 && analyzer.Peaks[Band] > 0f)
            {
                FillPeak(g, area, X, FillWidth, analyzer.Peaks[Band] * usable, usable);
            }
        }
    }

    void DrawDots(Graphics g, Rectangle area, SpectrumAnalyzer analyzer, float barWidth, float usable)
    {
        float DotWidth = Math.Max(1f, barWidth - BarSpacing);
        // The dot size is derived from PeakHeight, not BlockHeight, so setting PeakHeight to 0
        // still gives 1-pixel dots.
        int DotSize = Math.Max(1, PeakHeight * 2);

        for (int Band = 0; Band < analyzer.BandCount; Band++)
        {
            if (analyzer.Bands[Band] <= 0f)
            {
                continue;
            }

            float X = area.Left + (Band * barWidth);
            float Height = analyzer.Bands[Band] * usable;

            // The band value sets the dot's offset from the baseline, not a filled height, so only
            // a dot is drawn at the band level.
            FillBand(g, area, X, DotWidth, Height, DotSize, usable);
        }
    }

    void DrawStereoBars(Graphics g, Rectangle area, SpectrumAnalyzer analyzer, float barWidth, float usable)
    {
        bool Blocky = Style == SpectrumStyle.Blocks;
        float FillWidth = Math.Max(1f, barWidth - BarSpacing);

        for (int Band = 0; Band < analyzer.BandCount; Band++)
        {
            float X = area.Left + (Band * barWidth);
            float Left = analyzer.LeftBands[Band] * usable;
            float Right = analyzer.RightBands[Band] * usable;

            if (Blocky)
            {
                int Step = Math.Max(2, BlockHeight * 2);

                for (float Offset = 0f; Offset < Left; Offset += Step)
                {
                    FillBandStereo(g, area, X, FillWidth, Offset, BlockHeight, true);
                }

                for (float Offset = 0f; Offset < Right; Offset += Step)
                {
                    FillBandStereo(g, area, X, FillWidth, Offset, BlockHeight, false);
                }
            }
            else
            {
                if (analyzer.LeftBands[Band] > 0f)
                {
                    FillBandStereo(g, area, X, FillWidth, 0f, Left, true);
                }

                if (analyzer.RightBands[Band] > 0f)
                {
                    FillBandStereo(g, area, X, FillWidth, 0f, Right, false);
                }
            }

            if (PeakHeight > 0)
            {
                if (analyzer.LeftPeaks[Band] > 0f)
                {
                    FillPeakStereo(g, area, X, FillWidth, analyzer.LeftPeaks[Band] * usable, true);
                }

                if (analyzer.RightPeaks[Band] > 0f)
                {
                    FillPeakStereo(g, area, X, FillWidth, analyzer.RightPeaks[Band] * usable, false);
                }
            }
        }
    }

    void DrawStereoDots(Graphics g, Rectangle area, SpectrumAnalyzer analyzer, float barWidth, float usable)
    {
        float DotWidth = Math.Max(1f, barWidth - BarSpacing);
        int DotSize = Math.Max(1, PeakHeight * 2);

        for (int Band = 0; Band < analyzer.BandCount; Band++)
        {
            float X = area.Left + (Band * barWidth);

            if (analyzer.LeftBands[Band] > 0f)
            {
                FillBandStereo(g, area, X, DotWidth, analyzer.LeftBands[Band] * usable, DotSize, true);
            }

            if (analyzer.RightBands[Band] > 0f)
            {
                FillBandStereo(g, area, X, DotWidth, analyzer.RightBands[Band] * usable, DotSize, false);
            }
        }
    }

    void DrawLine(Graphics g, Rectangle area, SpectrumAnalyzer analyzer, float barWidth, float usable)
    {
        int Bands = analyzer.BandCount;
        // Filled adds two corner points on the baseline to close the polygon under the curve.
        PointF[] Points = new PointF[Bands + (Style == SpectrumStyle.Filled ? 2 : 0)];

        for (int Band = 0; Band < Bands; Band++)
        {
            // Points sit at the horizontal centre of each band slot.
            float X = area.Left + (Band * barWidth) + (barWidth / 2f);
            float Y = Inverted ? area.Top + (analyzer.Bands[Band] * usable) : area.Bottom - (analyzer.Bands[Band] * usable);

            Points[Band] = new PointF(X, Y);
        }

        if (Style == SpectrumStyle.Filled)
        {
            float Baseline = Inverted ? area.Top : area.Bottom;

            Points[Bands] = new PointF(area.Right, Baseline);
            Points[Bands + 1] = new PointF(area.Left, Baseline);

            g.FillPolygon(_gradient!, Points);
        }
        else if (Bands > 1)
        {
            g.DrawLines(_linePen!, Points);
        }
    }

    /// <summary>
    /// A smooth curve through the band tops. Mirror draws it above and below the centre line,
    /// stereo draws the left channel above it and the right channel below it.
    /// </summary>
    void DrawWave(Graphics g, Rectangle area, SpectrumAnalyzer analyzer, float barWidth, float usable, bool stereo)
    {
        int Bands = analyzer.BandCount;

        // A curve needs at least two points.
        if (Bands < 2)
        {
            return;
        }

        float Center = area.Top + (area.Height / 2f);

        if (stereo)
        {
            g.DrawCurve(_linePen!, WavePoints(area, analyzer.LeftBands, barWidth, Center, -usable), 0.5f);
            g.DrawCurve(_linePen!, WavePoints(area, analyzer.RightBands, barWidth, Center, usable), 0.5f);
        }
        else if (Mirror)
        {
            g.DrawCurve(_linePen!, WavePoints(area, analyzer.Bands, barWidth, Center, -usable), 0.5f);
            g.DrawCurve(_linePen!, WavePoints(area, analyzer.Bands, barWidth, Center, usable), 0.5f);
        }
        else
        {
            float Baseline = Inverted ? area.Top : area.Bottom;

            g.DrawCurve(_linePen!, WavePoints(area, analyzer.Bands, barWidth, Baseline, Inverted ? usable : -usable), 0.5f);
        }
    }

    /// <summary>
    /// One point per band at the centre of its slot, moved from the baseline by the band value
    /// times <paramref name="scale"/>; a negative scale goes up.
    /// </summary>
    static PointF[] WavePoints(Rectangle area, float[] values, float barWidth, float baseline, float scale)
    {
        PointF[] Points = new PointF[values.Length];

        for (int Band = 0; Band < values.Length; Band++)
        {
            Points[Band] = new PointF(area.Left + (Band * barWidth) + (barWidth / 2f), baseline + (values[Band] * scale));
        }

        return Points;
    }

    /// <summary>
    /// Fills one band's rectangle in the shape of the style: an ellipse, a bean (a bar with round
    /// ends) or, for every other style, the rectangle itself.
    /// </summary>
    void FillShape(Graphics g, Brush brush, float x, float y, float width, float height)
    {
        switch (Style)
        {
            case SpectrumStyle.Ellipse:
                g.FillEllipse(brush, x, y, width, height);
                break;

            case SpectrumStyle.Bean:
                // The ends are half ellipses as wide as the band; a band lower than it is wide
                // becomes a plain ellipse.
                float Cap = Math.Min(width, height);

                using (GraphicsPath Bean = new())
                {
                    Bean.AddArc(x, y, width, Cap, 180f, 180f);
                    Bean.AddArc(x, y + height - Cap, width, Cap, 0f, 180f);
                    Bean.CloseFigure();
                    g.FillPath(brush, Bean);
                }

                break;

            default:
                g.FillRectangle(brush, x, y, width, height);
                break;
        }
    }

    void FillBand(Graphics g, Rectangle area, float x, float width, float offset, float height, float usable)
    {
        // Enforces a 1-pixel minimum so any bar the caller decided to draw stays visible.
        if (height < 1f)
        {
            height = 1f;
        }

        if (Mirror)
        {
            // Mirror gradients are only built by EnsureBrushes when Mirror or Stereo is set, so
            // this check covers brushes not yet created.
            if (_gradientMirrorUpper is null || _gradientMirrorLower is null)
            {
                return;
            }

            float Center = area.Top + (area.Height / 2f);

            // Offset is measured outward from the centre, so the upper copy extends up from Center
            // - offset and the lower copy down from Center + offset.
            FillShape(g, _gradientMirrorUpper, x, Center - offset - height, width, height);
            FillShape(g, _gradientMirrorLower, x, Center + offset, width, height);
        }
        else
        {
            if (_gradient is null)
            {
                return;
            }

            // Inverted bars hang from the top edge; otherwise they rise from the bottom edge.
            float Y = Inverted ? area.Top + offset : area.Bottom - offset - height;

            FillShape(g, _gradient, x, Y, width, height);
        }
    }

    void FillPeak(Graphics g, Rectangle area, float x, float width, float peak, float usable)
    {
        if (Mirror)
        {
            float Center = area.Top + (area.Height / 2f);

            // Mirrored peaks sit just outside the bar on each side, at the same distance from the
            // centre as the peak.
            g.FillRectangle(_peakBrush!, x, Center - peak - PeakHeight, width, PeakHeight);
            g.FillRectangle(_peakBrush!, x, Center + peak, width, PeakHeight);
        }
        else
        {
            float Y = Inverted ? area.Top + peak : area.Bottom - peak - PeakHeight;

            g.FillRectangle(_peakBrush!, x, Y, width, PeakHeight);
        }
    }

    /// <summary>
    /// Draws a bar growing away from the center line. <paramref name="Upper"/> selects the half above center,
    /// otherwise the half below. Only the matching cached gradient is used.
    /// </summary>
    void FillBandStereo(Graphics g, Rectangle area, float x, float width, float offset, float height, bool Upper)
    {
        if (height < 1f)
        {
            height = 1f;
        }

        LinearGradientBrush? Gradient = Upper ? _gradientMirrorUpper : _gradientMirrorLower;

        if (Gradient is null)
        {
            return;
        }

        float Center = area.Top + (area.Height / 2f);
        float Y = Upper ? Center - offset - height : Center + offset;

        FillShape(g, Gradient, x, Y, width, height);
    }

    void FillPeakStereo(Graphics g, Rectangle area, float x, float width, float peak, bool Upper)
    {
        float Center = area.Top + (area.Height / 2f);
        float Y = Upper ? Center - peak - PeakHeight : Center + peak;

        g.FillRectangle(_peakBrush!, x, Y, width, PeakHeight);
    }

    [MemberNotNull(nameof(_gradient), nameof(_linePen), nameof(_peakBrush))]
    void EnsureBrushes(Rectangle area)
    {
        // Gradient brushes are tied to the rectangle they were built for, so a new area rebuilds
        // them. Mirror brushes are dropped too so both halves match the new size.
        if (_gradient is null || _gradientFor != area)
        {
            _gradient?.Dispose();

            Rectangle Full = new(area.Left, area.Top, Math.Max(1, area.Width), Math.Max(1, area.Height));

            // HighColor sits at the top of the rectangle because loud bars reach upward. Inverted
            // swaps the ends so loud bars reaching down end in HighColor.
            _gradient = new LinearGradientBrush(Full, Inverted ? LowColor : HighColor, Inverted ? HighColor : LowColor, LinearGradientMode.Vertical);
            _gradientFor = area;

            // Rebuild mirrored gradients for the new area the next time they are needed.
            _gradientMirrorUpper?.Dispose();
            _gradientMirrorUpper = null;

            _gradientMirrorLower?.Dispose();
            _gradientMirrorLower = null;
        }

        // Rebuilt based on the renderer's own Stereo flag, so these brushes exist even if the
        // analyzer turns out to be mono.
        if (Mirror || Stereo)
        {
            if (_gradientMirrorUpper is null || _gradientMirrorLower is null)
            {
                // Odd heights give the extra pixel to the lower half, so the two halves together
                // cover the whole area.
                int HalfHeight = Math.Max(1, area.Height / 2);

                Rectangle UpperRect = new(area.Left, area.Top, Math.Max(1, area.Width), HalfHeight);
                Rectangle LowerRect = new(area.Left, area.Top + HalfHeight, Math.Max(1, area.Width), Math.Max(1, area.Height - HalfHeight));

                _gradientMirrorUpper?.Dispose();
                _gradientMirrorUpper = new LinearGradientBrush(UpperRect, Inverted ? LowColor : HighColor, Inverted ? HighColor : LowColor, LinearGradientMode.Vertical);

                _gradientMirrorLower?.Dispose();
                // The lower half uses reversed colours so both halves turn loud as they move away
                // from the centre.
                _gradientMirrorLower = new LinearGradientBrush(LowerRect, Inverted ? HighColor : LowColor, Inverted ? LowColor : HighColor, LinearGradientMode.Vertical);
            }
        }

        // Null-coalescing assignment recreates the pen or brush only after a property setter or
        // Invalidate has disposed and cleared it.
        _linePen ??= new Pen(HighColor, LineWidth);
        _peakBrush ??= new SolidBrush(PeakColor);
    }

    /// <summary>
    /// The peak brush is left alone here because it does not depend on LowColor or HighColor;
    /// PeakColor clears it on its own.
    /// </summary>
    void Invalidate()
    {
        _gradient?.Dispose();
        _gradient = null;

        _gradientMirrorUpper?.Dispose();
        _gradientMirrorUpper = null;

        _gradientMirrorLower?.Dispose();
        _gradientMirrorLower = null;

        _linePen?.Dispose();
        _linePen = null;
    }

    #endregion Drawing helpers

    #region IDisposable

    /// <summary>
    /// Releases all gradient and pen resources.
    /// </summary>
    public void Dispose()
    {
        _gradient?.Dispose();
        _gradient = null;

        _gradientMirrorUpper?.Dispose();
        _gradientMirrorUpper = null;

        _gradientMirrorLower?.Dispose();
        _gradientMirrorLower = null;

        _linePen?.Dispose();
        _linePen = null;

        _peakBrush?.Dispose();
        _peakBrush = null;

        // There is no finalizer here, so this only prevents finalization by a derived type that
        // adds one.
        GC.SuppressFinalize(this);
    }

    #endregion IDisposable
}

/// <summary>
/// Visual representation of the analyzer bands.
/// </summary>
public enum SpectrumStyle
{
    /// <summary>
    /// Traditional vertical bars that rise from the baseline.
    /// </summary>
    Bars,

    /// <summary>
    /// Stacked blocks, graphic-equalizer style.
    /// </summary>
    Blocks,

    /// <summary>
    /// Connected line graph of the spectrum.
    /// </summary>
    Line,

    /// <summary>
    /// Solid silhouette under the spectrum line.
    /// </summary>
    Filled,

    /// <summary>
    /// Discrete dots at the band height.
    /// </summary>
    Dots,

    /// <summary>
    /// Smooth wave through the band tops.
    /// </summary>
    Wave,

    /// <summary>
    /// Each band drawn as an ellipse of its height.
    /// </summary>
    Ellipse,

    /// <summary>
    /// Each band drawn as a bar with rounded ends.
    /// </summary>
    Bean
}
