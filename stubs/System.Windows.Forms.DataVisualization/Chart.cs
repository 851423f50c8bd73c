// Stand-in for the Chart control of System.Windows.Forms.DataVisualization (MS Chart). The .NET
// Framework one is Windows-only; Mono's copy throws NotImplementedException on every collection.
// Only the members 013_ISOVisual calls: chart areas with X/Y axes (Minimum/Maximum, label format,
// scale view zoom, strip lines, pixel-to-value), cursors, and line/point series of X/Y points,
// drawn with GDI+ in OnPaint.
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Globalization;

namespace System.Windows.Forms.DataVisualization.Charting
{
    /// <summary>
    /// Collections attach areas and series to the chart as they are inserted, so axes can read the
    /// data range and any change invalidates the control. OnPaint maps the first area's zoomed or
    /// automatic view linearly onto a fixed plot rectangle.
    /// </summary>
    public enum SeriesChartType { Point = 0, FastPoint = 1, Line = 3, FastLine = 6, Spline = 4 }

    public class ChartNamedElementCollection<T> : Collection<T> where T : class
    {
        private readonly Func<T, string> name;
        internal Chart Owner;
        internal ChartNamedElementCollection(Chart owner, Func<T, string> name) { Owner = owner; this.name = name; }
        public T this[string n]
        {
            get { foreach (T item in this) if (name(item) == n) return item; throw new ArgumentException(n); }
        }
        protected override void InsertItem(int index, T item)
        {
            base.InsertItem(index, item);
            if (item is ChartArea a) a.Attach(Owner);
            if (item is Series s) s.Points.Owner = Owner;
        }
    }

    public class ChartAreaCollection : ChartNamedElementCollection<ChartArea>
    {
        internal ChartAreaCollection(Chart owner) : base(owner, a => a.Name) { }
    }

    public class SeriesCollection : ChartNamedElementCollection<Series>
    {
        internal SeriesCollection(Chart owner) : base(owner, s => s.Name) { }
    }

    public class Chart : Control, ISupportInitialize
    {
        public Chart()
        {
            ChartAreas = new ChartAreaCollection(this);
            Series = new SeriesCollection(this);
            DoubleBuffered = true;
            BackColor = Color.White;
        }

        public ChartAreaCollection ChartAreas { get; private set; }
        public SeriesCollection Series { get; private set; }

        public void BeginInit() { }
        public void EndInit() { }

        /// <summary>The plot rectangle of the first area (the only one drawn).</summary>
        internal Rectangle PlotRect
        {
            // Fixed margins stand in for layout, whereas MS Chart sizes the plot area around its
            // labels, titles and legend.
            get { return new Rectangle(60, 10, Math.Max(1, Width - 75), Math.Max(1, Height - 40)); }
        }

        /// <summary>Data range of all series of an area on one axis (NaN when there are no points).</summary>
        internal void DataRange(ChartArea area, bool x, out double min, out double max)
        {
            min = double.NaN; max = double.NaN;
            foreach (Series s in Series)
            {
                if (s.ChartArea != null && s.ChartArea != "" && s.ChartArea != area.Name) continue;
                foreach (DataPoint p in s.Points)
                {
                    double v = x ? p.XValue : p.YValues[0];
                    if (double.IsNaN(min) || v < min) min = v;
                    if (double.IsNaN(max) || v > max) max = v;
                }
            }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            if (ChartAreas.Count == 0) return;
            // Only the first area is drawn, whereas MS Chart draws every area.
            ChartArea area = ChartAreas[0];
            Graphics g = e.Graphics;
            Rectangle r = PlotRect;
            double x0 = area.AxisX.ScaleView.ViewMinimum, x1 = area.AxisX.ScaleView.ViewMaximum;
            double y0 = area.AxisY.ScaleView.ViewMinimum, y1 = area.AxisY.ScaleView.ViewMaximum;
            if (!(x1 > x0)) x1 = x0 + 1;
            if (!(y1 > y0)) y1 = y0 + 1;
            Func<double, float> px = v => (float)(r.Left + (v - x0) / (x1 - x0) * r.Width);
            Func<double, float> py = v => (float)(r.Bottom - (v - y0) / (y1 - y0) * r.Height);

            g.DrawRectangle(Pens.Black, r);
            using (Font f = new Font(FontFamily.GenericSansSerif, 7f))
            {
                for (int i = 0; i <= 4; i++)
                {
                    double vx = x0 + (x1 - x0) * i / 4, vy = y0 + (y1 - y0) * i / 4;
                    g.DrawLine(Pens.LightGray, px(vx), r.Top, px(vx), r.Bottom);
                    g.DrawLine(Pens.LightGray, r.Left, py(vy), r.Right, py(vy));
                    g.DrawString(area.AxisX.FormatLabel(vx), f, Brushes.Black, px(vx) - 20, r.Bottom + 2);
                    g.DrawString(area.AxisY.FormatLabel(vy), f, Brushes.Black, 2, py(vy) - 6);
                }
            }

            g.SetClip(r);
            foreach (StripLine sl in area.AxisX.StripLines)
                using (Brush b = new SolidBrush(sl.BackColor))
                    g.FillRectangle(b, px(sl.IntervalOffset), r.Top, Math.Max(1f, px(sl.IntervalOffset + sl.StripWidth) - px(sl.IntervalOffset)), r.Height);
            foreach (StripLine sl in area.AxisY.StripLines)
                using (Brush b = new SolidBrush(sl.BackColor))
                    g.FillRectangle(b, r.Left, py(sl.IntervalOffset + sl.StripWidth), r.Width, Math.Max(1f, py(sl.IntervalOffset) - py(sl.IntervalOffset + sl.StripWidth)));

            g.SmoothingMode = SmoothingMode.AntiAlias;
            foreach (Series s in Series)
            {
                if (s.Points.Count == 0) continue;
                // An unset colour gives blue here, while MS Chart picks it from its palette.
                Color c = s.Color.IsEmpty ? Color.Blue : s.Color;
                // Spline is drawn as straight segments here, not as the curve MS Chart draws.
                bool points = s.ChartType == SeriesChartType.Point || s.ChartType == SeriesChartType.FastPoint;
                using (Pen pen = new Pen(c, s.BorderWidth))
                using (Brush br = new SolidBrush(c))
                {
                    PointF prev = PointF.Empty;
                    for (int i = 0; i < s.Points.Count; i++)
                    {
                        DataPoint p = s.Points[i];
                        PointF q = new PointF(px(p.XValue), py(p.YValues[0]));
                        if (float.IsNaN(q.X) || float.IsNaN(q.Y) || float.IsInfinity(q.X) || float.IsInfinity(q.Y)) continue;
                        q.X = Math.Max(-100000f, Math.Min(100000f, q.X));
                        q.Y = Math.Max(-100000f, Math.Min(100000f, q.Y));
                        if (points)
                        {
                            float m = Math.Max(2, s.MarkerSize);
                            g.FillRectangle(br, q.X - m / 2, q.Y - m / 2, m, m);
                        }
                        else if (i > 0)
                            g.DrawLine(pen, prev, q);
                        prev = q;
                    }
                }
            }
            g.ResetClip();
        }
    }

    public class ChartArea
    {
        public ChartArea() : this("") { }
        public ChartArea(string name)
        {
            Name = name;
            AxisX = new Axis(this, true);
            AxisY = new Axis(this, false);
            CursorX = new Cursor();
            CursorY = new Cursor();
        }
        internal Chart Chart;
        internal void Attach(Chart c) { Chart = c; }
        public string Name { get; set; }
        public Axis AxisX { get; private set; }
        public Axis AxisY { get; private set; }
        public Axis[] Axes { get { return new Axis[] { AxisX, AxisY }; } }
        public Cursor CursorX { get; private set; }
        public Cursor CursorY { get; private set; }
    }

    public class Cursor
    {
        /// <summary>
        /// These flags only hold their value, since nothing here handles the mouse, whereas MS
        /// Chart lets the user move the cursor and select a range.
        /// </summary>
        public bool IsUserEnabled { get; set; }
        public bool IsUserSelectionEnabled { get; set; }
    }

    public class LabelStyle
    {
        public string Format { get; set; }
    }

    public class StripLine
    {
        public double Interval { get; set; }
        public double IntervalOffset { get; set; }
        public double StripWidth { get; set; }
        public Color BackColor { get; set; }
    }

    public class StripLinesCollection : Collection<StripLine>
    {
        private readonly Axis axis;
        internal StripLinesCollection(Axis axis) { this.axis = axis; }
        protected override void InsertItem(int index, StripLine item) { base.InsertItem(index, item); axis.Refresh(); }
        protected override void ClearItems() { base.ClearItems(); axis.Refresh(); }
    }

    public class Axis
    {
        private readonly ChartArea area;
        private readonly bool isX;
        private double minimum = double.NaN, maximum = double.NaN;

        internal Axis(ChartArea area, bool isX)
        {
            this.area = area;
            this.isX = isX;
            LabelStyle = new LabelStyle();
            ScaleView = new AxisScaleView(this);
            StripLines = new StripLinesCollection(this);
        }

        /// <summary>Fixed lower end of the axis; NaN (the default) takes it from the data.</summary>
        public double Minimum { get { return double.IsNaN(minimum) ? Auto(true) : minimum; } set { minimum = value; Refresh(); } }
        public double Maximum { get { return double.IsNaN(maximum) ? Auto(false) : maximum; } set { maximum = value; Refresh(); } }
        public LabelStyle LabelStyle { get; set; }
        public AxisScaleView ScaleView { get; private set; }
        public StripLinesCollection StripLines { get; private set; }

        private double Auto(bool min)
        {
            // The automatic range is the bare data range, while MS Chart widens it to round
            // interval values.
            double lo = 0, hi = 1;
            if (area.Chart != null)
            {
                area.Chart.DataRange(area, isX, out lo, out hi);
                if (double.IsNaN(lo)) { lo = 0; hi = 1; }
                if (!double.IsNaN(minimum)) lo = minimum;
                if (!double.IsNaN(maximum)) hi = maximum;
                if (hi <= lo) hi = lo + 1;
            }
            return min ? lo : hi;
        }

        internal string FormatLabel(double v)
        {
            string f = LabelStyle.Format;
            if (string.IsNullOrEmpty(f)) return v.ToString("0.##", CultureInfo.CurrentCulture);
            return f.Contains("{") ? string.Format(CultureInfo.CurrentCulture, f, v) : v.ToString(f, CultureInfo.CurrentCulture);
        }

        internal void Refresh()
        {
            if (area.Chart != null) area.Chart.Invalidate();
        }

        /// <summary>The axis value under a pixel position of the chart control.</summary>
        public double PixelPositionToValue(double position)
        {
            Rectangle r = area.Chart != null ? area.Chart.PlotRect : new Rectangle(0, 0, 1, 1);
            double v0 = ScaleView.ViewMinimum, v1 = ScaleView.ViewMaximum;
            if (isX) return v0 + (position - r.Left) / r.Width * (v1 - v0);
            return v1 - (position - r.Top) / r.Height * (v1 - v0);
        }

        public class AxisScaleView
        {
            private readonly Axis axis;
            private double from = double.NaN, to = double.NaN;
            internal AxisScaleView(Axis axis) { this.axis = axis; }
            public bool IsZoomed { get { return !double.IsNaN(from); } }
            public double ViewMinimum { get { return IsZoomed ? from : axis.Minimum; } }
            public double ViewMaximum { get { return IsZoomed ? to : axis.Maximum; } }
            public void Zoom(double viewStart, double viewEnd) { from = viewStart; to = viewEnd; axis.Refresh(); }
            public void ZoomReset() { from = to = double.NaN; axis.Refresh(); }
        }
    }

    public class DataPoint
    {
        public DataPoint(double x, double y) { XValue = x; YValues = new double[] { y }; }
        public double XValue { get; set; }
        public double[] YValues { get; set; }
    }

    public class DataPointCollection : Collection<DataPoint>
    {
        internal Chart Owner;
        public int AddXY(object xValue, params object[] yValue)
        {
            // Only the first Y value is kept, while MS Chart stores each given Y value.
            Add(new DataPoint(Convert.ToDouble(xValue), Convert.ToDouble(yValue[0])));
            return Count - 1;
        }
        protected override void InsertItem(int index, DataPoint item) { base.InsertItem(index, item); if (Owner != null) Owner.Invalidate(); }
        protected override void ClearItems() { base.ClearItems(); if (Owner != null) Owner.Invalidate(); }
    }

    public class Series
    {
        public Series() : this("") { }
        public Series(string name) { Name = name; Points = new DataPointCollection(); BorderWidth = 1; MarkerSize = 5; ChartType = SeriesChartType.Line; }
        public string Name { get; set; }
        public string ChartArea { get; set; }
        public SeriesChartType ChartType { get; set; }
        public Color Color { get; set; }
        public int BorderWidth { get; set; }
        public int MarkerSize { get; set; }
        public DataPointCollection Points { get; private set; }
    }
}
