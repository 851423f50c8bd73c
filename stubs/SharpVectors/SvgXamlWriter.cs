// Part of the stand-in for SharpVectors (not served): reads an SVG document with a plain XML parser
// and writes the WPF drawing XAML that SharpVectors' converters write and that the callers walk:
//
//   <DrawingGroup xmlns=... xmlns:x=...>                 root (callers: LoadedDrawing / ODG)
//     <DrawingGroup x:Name="DrawingLayer">               Children(0)
//       <DrawingGroup.ClipGeometry>                      the page: viewBox (or width/height) in user units
//         <RectangleGeometry Rect="x,y,w,h" />
//       </DrawingGroup.ClipGeometry>
//       <DrawingGroup x:Name="layer id">                 one per <g>, nested as in the SVG
//         <GeometryDrawing x:Name="shape id" Brush="fill">
//           <GeometryDrawing.Pen><Pen Brush="stroke" Thickness="w" /></GeometryDrawing.Pen>
//           <GeometryDrawing.Geometry>
//             <PathGeometry|RectangleGeometry|EllipseGeometry|LineGeometry ... Transform="m11,m12,m21,m22,dx,dy" />
//
// The callers count the lines that start with "<DrawingGroup" (the first three are the root, the
// layer and its clip) and match them in order with the groups they walk, so every group is one line
// and no other line starts with "<DrawingGroup". They read a transform only from the geometry, so the
// transforms of the enclosing groups are folded into each geometry's Transform (none when identity).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Media;
using System.Xml;
using System.Xml.Linq;
using SharpVectors.Renderers.Wpf;

namespace SharpVectors.Converters
{
    internal sealed partial class SvgXamlWriter
    {
        /// <summary>
        /// Convert parses the stream with DTDs ignored, indexes every id (the first one wins) and
        /// reads every style element's CSS before writing anything. It then walks the root's
        /// children recursively, handing each element its computed style and its own transform
        /// multiplied into the parent's. Groups, use targets and shapes all write through the one
        /// shared XmlWriter, and every x:Name goes through one name set. The id index, rules and
        /// name set fill during Convert and are never cleared.
        /// </summary>
        private const string WpfNs = "http://schemas.microsoft.com/winfx/2006/xaml/presentation";
        private const string XamlNs = "http://schemas.microsoft.com/winfx/2006/xaml";
        private const string SvgNs = "http://www.w3.org/2000/svg";
        private const string XlinkNs = "http://www.w3.org/1999/xlink";
        private static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

        private static readonly HashSet<string> Inherited = new HashSet<string>
        {
            "fill", "stroke", "stroke-width", "fill-opacity", "stroke-opacity", "fill-rule",
            "font-size", "font-family", "font-weight", "font-style", "visibility", "color"
        };

        private readonly WpfDrawingSettings _settings;
        private readonly List<KeyValuePair<string, Dictionary<string, string>>> _cssRules = new List<KeyValuePair<string, Dictionary<string, string>>>();
        private readonly Dictionary<string, XElement> _ids = new Dictionary<string, XElement>();
        private readonly HashSet<string> _usedNames = new HashSet<string>(StringComparer.Ordinal);
        private XmlWriter _w;

        public SvgXamlWriter(WpfDrawingSettings settings)
        {
            _settings = settings;
        }

        public string Convert(Stream svg)
        {
            var readerSettings = new XmlReaderSettings { DtdProcessing = DtdProcessing.Ignore, XmlResolver = null };
            XDocument doc;
            using (var reader = XmlReader.Create(svg, readerSettings))
            {
                doc = XDocument.Load(reader);
            }
            XElement root = doc.Root;
            if (root == null || root.Name.LocalName != "svg") throw new InvalidDataException("The file holds no <svg> element.");

            foreach (var el in root.DescendantsAndSelf())
            {
                var id = (string)el.Attribute("id");
                if (!string.IsNullOrEmpty(id) && !_ids.ContainsKey(id)) _ids.Add(id, el);
                if (el.Name.LocalName == "style") ReadCss(el.Value);
            }
            _usedNames.Add("DrawingLayer");

            var sb = new StringBuilder();
            var ws = new XmlWriterSettings { Indent = true, IndentChars = "  ", OmitXmlDeclaration = true, NewLineOnAttributes = false };
            using (_w = XmlWriter.Create(sb, ws))
            {
                _w.WriteStartElement("DrawingGroup", WpfNs);
                _w.WriteAttributeString("xmlns", "x", null, XamlNs);
                _w.WriteStartElement("DrawingGroup", WpfNs);
                _w.WriteAttributeString("Name", XamlNs, "DrawingLayer");
                _w.WriteStartElement("DrawingGroup.ClipGeometry", WpfNs);
                _w.WriteStartElement("RectangleGeometry", WpfNs);
                _w.WriteAttributeString("Rect", Pts(PageRect(root)));
                _w.WriteEndElement();
                _w.WriteEndElement();

                var rootStyle = Style(root, new Dictionary<string, string>());
                var rootMatrix = Matrix.Identity;
                foreach (var child in root.Elements()) WriteElement(child, rootStyle, rootMatrix, true);

                _w.WriteEndElement();
                _w.WriteEndElement();
            }
            return sb.ToString();
        }

        // ---------------------------------------------------------------- document structure

        private static Rect PageRect(XElement root)
        {
            var vb = (string)root.Attribute("viewBox");
            if (!string.IsNullOrWhiteSpace(vb))
            {
                var n = Numbers(vb);
                if (n.Count == 4) return new Rect(n[0], n[1], Math.Max(0, n[2]), Math.Max(0, n[3]));
            }
            double w = Length((string)root.Attribute("width"), 0);
            double h = Length((string)root.Attribute("height"), 0);
            return new Rect(0, 0, w, h);
        }

        private void WriteElement(XElement el, Dictionary<string, string> parentStyle, Matrix parentMatrix, bool named)
        {
            if (el.Name.NamespaceName != SvgNs && el.Name.NamespaceName != "") return;
            string tag = el.Name.LocalName;
            // Clip paths, masks, markers and images are never applied here, whereas SharpVectors
            // draws images and clips its drawings with clip paths.
            switch (tag)
            {
                case "g": case "a": case "switch": case "svg": case "symbol":
                case "path": case "rect": case "circle": case "ellipse": case "line":
                case "polyline": case "polygon": case "use": case "text":
                    break;
                default:
                    return; // defs, style, metadata, clipPath, gradients, images and the editors' own elements draw nothing
            }
            var style = Style(el, parentStyle);
            if (Prop(style, "display") == "none") return;
            var matrix = Matrix.Multiply(ParseTransform((string)el.Attribute("transform")), parentMatrix);

            if (tag == "g" || tag == "a" || tag == "switch" || tag == "svg" || tag == "symbol")
            {
                if (tag == "svg")
                {
                    var t = Matrix.Identity;
                    t.Translate(Length((string)el.Attribute("x"), 0), Length((string)el.Attribute("y"), 0));
                    matrix = Matrix.Multiply(t, matrix);
                }
                _w.WriteStartElement("DrawingGroup", WpfNs);
                WriteName(el, named);
                foreach (var child in el.Elements()) WriteElement(child, style, matrix, named);
                _w.WriteEndElement();
                return;
            }
            if (tag == "use")
            {
                var href = (string)el.Attribute(XName.Get("href", XlinkNs)) ?? (string)el.Attribute("href");
                XElement target;
                if (href == null || !href.StartsWith("#") || !_ids.TryGetValue(href.Substring(1), out target)) return;
                if (target == el || target.Ancestors().Contains(el)) return;
                var t = Matrix.Identity;
                t.Translate(Length((string)el.Attribute("x"), 0), Length((string)el.Attribute("y"), 0));
                _w.WriteStartElement("DrawingGroup", WpfNs);
                WriteName(el, named);
                WriteElement(target, style, Matrix.Multiply(t, matrix), false);
                _w.WriteEndElement();
                return;
            }
            if (Prop(style, "visibility") == "hidden" || Prop(style, "visibility") == "collapse") return;
            WriteShape(el, tag, style, matrix, named);
        }

        private void WriteName(XElement el, bool named)
        {
            if (!named) return;
            var id = (string)el.Attribute("id");
            if (string.IsNullOrEmpty(id)) return;
            _w.WriteAttributeString("Name", XamlNs, UniqueName(id));
        }

        /// <summary>x:Name must be an identifier and unique in the drawing: other characters become '_', repeats get a number.</summary>
        private string UniqueName(string id)
        {
            var sb = new StringBuilder();
            foreach (char c in id) sb.Append(char.IsLetterOrDigit(c) || c == '_' ? c : '_');
            if (sb.Length == 0 || char.IsDigit(sb[0])) sb.Insert(0, '_');
            string name = sb.ToString(), result = name;
            for (int i = 1; _usedNames.Contains(result); i++) result = name + "_" + i.ToString(Inv);
            _usedNames.Add(result);
            return result;
        }

        // ---------------------------------------------------------------- shapes

        private void WriteShape(XElement el, string tag, Dictionary<string, string> style, Matrix matrix, bool named)
        {
            string geoTag;
            var attrs = new List<KeyValuePair<string, string>>();
            switch (tag)
            {
                case "rect":
                    {
                        double x = Length((string)el.Attribute("x"), 0), y = Length((string)el.Attribute("y"), 0);
                        double w = Length((string)el.Attribute("width"), 0), h = Length((string)el.Attribute("height"), 0);
                        if (w <= 0 || h <= 0) return;
                        double rx = Length((string)el.Attribute("rx"), -1), ry = Length((string)el.Attribute("ry"), -1);
                        if (rx < 0) rx = ry;
                        if (ry < 0) ry = rx;
                        geoTag = "RectangleGeometry";
                        attrs.Add(Kv("Rect", Pts(new Rect(x, y, w, h))));
                        if (rx > 0 && ry > 0)
                        {
                            attrs.Add(Kv("RadiusX", Num(Math.Min(rx, w / 2))));
                            attrs.Add(Kv("RadiusY", Num(Math.Min(ry, h / 2))));
                        }
                        break;
                    }
                case "circle":
                case "ellipse":
                    {
                        double cx = Length((string)el.Attribute("cx"), 0), cy = Length((string)el.Attribute("cy"), 0);
                        double rx, ry;
                        if (tag == "circle") rx = ry = Length((string)el.Attribute("r"), 0);
                        else { rx = Length((string)el.Attribute("rx"), 0); ry = Length((string)el.Attribute("ry"), 0); }
                        if (rx <= 0 || ry <= 0) return;
                        geoTag = "EllipseGeometry";
                        attrs.Add(Kv("Center", Num(cx) + "," + Num(cy)));
                        attrs.Add(Kv("RadiusX", Num(rx)));
                        attrs.Add(Kv("RadiusY", Num(ry)));
                        break;
                    }
                case "line":
                    geoTag = "LineGeometry";
                    attrs.Add(Kv("StartPoint", Num(Length((string)el.Attribute("x1"), 0)) + "," + Num(Length((string)el.Attribute("y1"), 0))));
                    attrs.Add(Kv("EndPoint", Num(Length((string)el.Attribute("x2"), 0)) + "," + Num(Length((string)el.Attribute("y2"), 0))));
                    break;
                case "polyline":
                case "polygon":
                    {
                        var n = Numbers((string)el.Attribute("points") ?? "");
                        if (n.Count < 4) return;
                        var sb = new StringBuilder("M" + Num(n[0]) + "," + Num(n[1]));
                        for (int i = 2; i + 1 < n.Count; i += 2) sb.Append(" L" + Num(n[i]) + "," + Num(n[i + 1]));
                        if (tag == "polygon") sb.Append(" z");
                        geoTag = "PathGeometry";
                        attrs.Add(Kv("Figures", sb.ToString()));
                        AddFillRule(attrs, style);
                        break;
                    }
                case "path":
                    {
                        string figures = SvgPathData.ToWpfFigures((string)el.Attribute("d") ?? "");
                        if (figures.Length == 0) return;
                        geoTag = "PathGeometry";
                        attrs.Add(Kv("Figures", figures));
                        AddFillRule(attrs, style);
                        break;
                    }
                case "text":
                    {
                        // With TextAsGeometry off, text is left out entirely here, while
                        // SharpVectors still draws it as glyph drawings.
                        if (!_settings.TextAsGeometry) return;
                        string figures = TextFigures(el, style);
                        if (string.IsNullOrEmpty(figures)) return;
                        geoTag = "PathGeometry";
                        attrs.Add(Kv("Figures", figures));
                        attrs.Add(Kv("FillRule", "Nonzero"));
                        break;
                    }
                default:
                    return;
            }
            if (!matrix.IsIdentity)
                attrs.Add(Kv("Transform", Num(matrix.M11) + "," + Num(matrix.M12) + "," + Num(matrix.M21) + "," + Num(matrix.M22) + "," + Num(matrix.OffsetX) + "," + Num(matrix.OffsetY)));

            // Only the shape's own opacity attribute or inline declaration counts, so an opacity
            // on an enclosing group is dropped, whereas SharpVectors applies it to that group.
            double opacity = Opacity(el, "opacity");
            var fill = Paint(Prop(style, "fill") ?? "black", style, Opacity(style, "fill-opacity") * opacity);
            var stroke = Paint(Prop(style, "stroke") ?? "none", style, Opacity(style, "stroke-opacity") * opacity);
            // A polyline is never filled here, while SVG, and so SharpVectors, fills it as if it
            // were closed whenever it has a fill, black by default.
            if (tag == "line" || tag == "polyline") fill = null; // an open shape fills nothing in a cut
            if (fill == null && stroke == null) return; // neither filled nor stroked: nothing to draw

            _w.WriteStartElement("GeometryDrawing", WpfNs);
            WriteName(el, named);
            if (fill != null) _w.WriteAttributeString("Brush", fill);
            if (stroke != null)
            {
                _w.WriteStartElement("GeometryDrawing.Pen", WpfNs);
                _w.WriteStartElement("Pen", WpfNs);
                _w.WriteAttributeString("Brush", stroke);
                // Only the width is read, so dashes, caps, joins and the miter limit keep WPF's
                // defaults, unlike SharpVectors, which maps stroke-dasharray, stroke-linecap and
                // stroke-linejoin.
                _w.WriteAttributeString("Thickness", Num(Length(Prop(style, "stroke-width"), 1)));
                _w.WriteEndElement();
                _w.WriteEndElement();
            }
            _w.WriteStartElement("GeometryDrawing.Geometry", WpfNs);
            _w.WriteStartElement(geoTag, WpfNs);
            foreach (var a in attrs) _w.WriteAttributeString(a.Key, a.Value);
            _w.WriteEndElement();
            _w.WriteEndElement();
            _w.WriteEndElement();
        }

        private static void AddFillRule(List<KeyValuePair<string, string>> attrs, Dictionary<string, string> style)
        {
            attrs.Add(Kv("FillRule", Prop(style, "fill-rule") == "evenodd" ? "EvenOdd" : "Nonzero"));
        }

        // ---------------------------------------------------------------- style

        private void ReadCss(string css)
        {
            css = Regex.Replace(css, @"/\*.*?\*/", "", RegexOptions.Singleline);
            foreach (Match m in Regex.Matches(css, @"([^{}]+)\{([^{}]*)\}"))
            {
                var decl = Declarations(m.Groups[2].Value);
                foreach (var sel in m.Groups[1].Value.Split(','))
                {
                    var s = sel.Trim();
                    if (s.Length > 0) _cssRules.Add(new KeyValuePair<string, Dictionary<string, string>>(s, decl));
                }
            }
        }

        private static Dictionary<string, string> Declarations(string text)
        {
            var d = new Dictionary<string, string>();
            foreach (var part in text.Split(';'))
            {
                int i = part.IndexOf(':');
                if (i <= 0) continue;
                d[part.Substring(0, i).Trim().ToLowerInvariant()] = part.Substring(i + 1).Replace("!important", "").Trim();
            }
            return d;
        }

        /// <summary>The element's properties: the inherited ones, then presentation attributes, CSS rules (tag, class, id) and the style attribute.</summary>
        private Dictionary<string, string> Style(XElement el, Dictionary<string, string> parent)
        {
            var s = new Dictionary<string, string>();
            foreach (var kv in parent)
                if (Inherited.Contains(kv.Key)) s[kv.Key] = kv.Value;
            foreach (var a in el.Attributes())
                if (a.Name.NamespaceName == "" && a.Name.LocalName != "style" && a.Name.LocalName != "transform")
                    s[a.Name.LocalName] = a.Value.Trim();
            string tag = el.Name.LocalName;
            var classes = ((string)el.Attribute("class") ?? "").Split(new[] { ' ', '\t', '\n', '\r' }, StringSplitOptions.RemoveEmptyEntries);
            string id = (string)el.Attribute("id");
            // Only bare tag, .class, tag.class, #id and tag#id selectors match, applied in that
            // fixed order. Descendant, child, attribute and universal selectors never match here,
            // though SharpVectors' CSS handling matches general selectors.
            foreach (int pass in new[] { 0, 1, 2 })
            {
                foreach (var rule in _cssRules)
                {
                    string sel = rule.Key;
                    bool hit = pass == 0 ? sel == tag
                        : pass == 1 ? classes.Any(c => sel == "." + c || sel == tag + "." + c)
                        : id != null && (sel == "#" + id || sel == tag + "#" + id);
                    if (hit) foreach (var kv in rule.Value) s[kv.Key] = kv.Value;
                }
            }
            var inline = (string)el.Attribute("style");
            if (!string.IsNullOrEmpty(inline)) foreach (var kv in Declarations(inline)) s[kv.Key] = kv.Value;
            foreach (var key in s.Keys.ToList())
                if (s[key] == "inherit") { string v; if (parent.TryGetValue(key, out v)) s[key] = v; else s.Remove(key); }
            return s;
        }

        private static string Prop(Dictionary<string, string> style, string name)
        {
            string v;
            return style.TryGetValue(name, out v) ? v : null;
        }

        private static double Opacity(Dictionary<string, string> style, string name)
        {
            return Opacity(Prop(style, name));
        }

        private static double Opacity(XElement el, string name)
        {
            var inline = (string)el.Attribute("style");
            string v = null;
            if (!string.IsNullOrEmpty(inline)) Declarations(inline).TryGetValue(name, out v);
            return Opacity(v ?? (string)el.Attribute(name));
        }

        private static double Opacity(string v)
        {
            if (string.IsNullOrEmpty(v)) return 1;
            double d;
            bool pct = v.EndsWith("%");
            if (!double.TryParse(v.TrimEnd('%'), NumberStyles.Float, Inv, out d)) return 1;
            if (pct) d /= 100;
            return Math.Max(0, Math.Min(1, d));
        }

        /// <summary>A paint as a WPF colour text (#AARRGGBB), or null for none and for paints that are no plain colour.</summary>
        private static string Paint(string value, Dictionary<string, string> style, double opacity)
        {
            if (value == null) return null;
            value = value.Trim();
            // Gradient and pattern paints give null, so such a shape loses that fill or stroke
            // (and is skipped when both are lost), while SharpVectors writes gradient brushes.
            if (value == "none" || value.StartsWith("url(")) return null;
            if (value == "currentColor") value = Prop(style, "color") ?? "black";
            Color c;
            var m = Regex.Match(value, @"^rgba?\(\s*([\d.]+)(%?)\s*[, ]\s*([\d.]+)(%?)\s*[, ]\s*([\d.]+)(%?)\s*(?:[,/]\s*([\d.]+%?)\s*)?\)$");
            if (m.Success)
            {
                Func<int, byte> ch = g =>
                {
                    double d = double.Parse(m.Groups[g].Value, Inv);
                    if (m.Groups[g + 1].Value == "%") d = d * 255 / 100;
                    return (byte)Math.Max(0, Math.Min(255, Math.Round(d)));
                };
                c = Color.FromRgb(ch(1), ch(3), ch(5));
                if (m.Groups[7].Success) opacity *= Opacity(m.Groups[7].Value);
            }
            else if (Regex.IsMatch(value, "^#[0-9a-fA-F]{3}$"))
            {
                c = (Color)ColorConverter.ConvertFromString("#" + value[1] + value[1] + value[2] + value[2] + value[3] + value[3]);
            }
            else
            {
                try { c = (Color)ColorConverter.ConvertFromString(value); }
                catch (FormatException) { return null; }
            }
            c.A = (byte)Math.Round(c.A * opacity);
            return c.ToString(Inv);
        }

        // ---------------------------------------------------------------- numbers and transforms

        private static Matrix ParseTransform(string text)
        {
            var result = Matrix.Identity;
            if (string.IsNullOrWhiteSpace(text)) return result;
            foreach (Match m in Regex.Matches(text, @"(matrix|translate|scale|rotate|skewX|skewY)\s*\(([^)]*)\)"))
            {
                var n = Numbers(m.Groups[2].Value);
                var t = Matrix.Identity;
                switch (m.Groups[1].Value)
                {
                    case "matrix":
                        if (n.Count == 6) t = new Matrix(n[0], n[1], n[2], n[3], n[4], n[5]);
                        break;
                    case "translate":
                        if (n.Count > 0) t.Translate(n[0], n.Count > 1 ? n[1] : 0);
                        break;
                    case "scale":
                        if (n.Count > 0) t.Scale(n[0], n.Count > 1 ? n[1] : n[0]);
                        break;
                    case "rotate":
                        if (n.Count == 3) t.RotateAt(n[0], n[1], n[2]);
                        else if (n.Count > 0) t.Rotate(n[0]);
                        break;
                    case "skewX":
                        if (n.Count > 0) t.M21 = Math.Tan(n[0] * Math.PI / 180);
                        break;
                    case "skewY":
                        if (n.Count > 0) t.M12 = Math.Tan(n[0] * Math.PI / 180);
                        break;
                }
                // "A B" applies B first, then A: in WPF's row-vector order that is B * A.
                result = Matrix.Multiply(t, result);
            }
            return result;
        }

        internal static List<double> Numbers(string text)
        {
            var list = new List<double>();
            foreach (Match m in Regex.Matches(text ?? "", @"[-+]?(?:\d+\.?\d*|\.\d+)(?:[eE][-+]?\d+)?"))
                list.Add(double.Parse(m.Value, Inv));
            return list;
        }

        /// <summary>A length in user units (px); absolute units are turned into px at 96 per inch.</summary>
        private static double Length(string text, double fallback)
        {
            if (string.IsNullOrWhiteSpace(text)) return fallback;
            var m = Regex.Match(text.Trim(), @"^([-+]?(?:\d+\.?\d*|\.\d+)(?:[eE][-+]?\d+)?)\s*([a-zA-Z%]*)$");
            if (!m.Success) return fallback;
            double v = double.Parse(m.Groups[1].Value, Inv);
            switch (m.Groups[2].Value.ToLowerInvariant())
            {
                case "mm": return v * 96 / 25.4;
                case "cm": return v * 96 / 2.54;
                case "in": return v * 96;
                case "pt": return v * 96 / 72;
                case "pc": return v * 16;
                // "%", "em" and "ex" fall here and keep the bare number, where SharpVectors
                // resolves them against the viewport or the font size.
                default: return v;
            }
        }

        internal static string Num(double v)
        {
            return v.ToString("R", Inv);
        }

        private static string Pts(Rect r)
        {
            return Num(r.X) + "," + Num(r.Y) + "," + Num(r.Width) + "," + Num(r.Height);
        }

        private static KeyValuePair<string, string> Kv(string k, string v)
        {
            return new KeyValuePair<string, string>(k, v);
        }
    }
}
