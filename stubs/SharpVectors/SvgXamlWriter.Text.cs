// Part of the stand-in for SharpVectors (not served): text elements as glyph outlines, written when
// WpfDrawingSettings.TextAsGeometry is set (the callers set it).
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Media;
using System.Xml.Linq;

namespace SharpVectors.Converters
{
    internal sealed partial class SvgXamlWriter
    {
        /// <summary>
        /// Outlines the trimmed text as WPF figures, baseline at the first y; only the first x and
        /// y, first font family, "italic" and "bold" count.
        /// </summary>
        private static string TextFigures(XElement el, Dictionary<string, string> style)
        {
            string text = string.Concat(el.DescendantNodes().OfType<XText>().Select(t => t.Value)).Trim();
            if (text.Length == 0) return null;
            var xs = Numbers((string)el.Attribute("x") ?? "0");
            var ys = Numbers((string)el.Attribute("y") ?? "0");
            double x = xs.Count > 0 ? xs[0] : 0, y = ys.Count > 0 ? ys[0] : 0;
            double size = Length(Prop(style, "font-size"), 16);
            string family = (Prop(style, "font-family") ?? "Arial").Split(',')[0].Trim().Trim('\'', '"');
            var typeface = new Typeface(new FontFamily(family),
                Prop(style, "font-style") == "italic" ? FontStyles.Italic : FontStyles.Normal,
                Prop(style, "font-weight") == "bold" ? FontWeights.Bold : FontWeights.Normal, FontStretches.Normal);
#pragma warning disable 618
            var ft = new FormattedText(text, Inv, FlowDirection.LeftToRight, typeface, size, Brushes.Black);
#pragma warning restore 618
            var geo = ft.BuildGeometry(new Point(x, y - ft.Baseline));
            var pg = PathGeometry.CreateFromGeometry(geo);
            return pg.Figures.Count == 0 ? null : pg.Figures.ToString(Inv);
        }
    }
}
