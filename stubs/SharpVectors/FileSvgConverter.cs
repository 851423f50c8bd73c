// Stand-in for SharpVectors.Converters.FileSvgConverter (SharpVectors, not served):
// converts an SVG file into a XAML file holding a WPF DrawingGroup, which the callers read back
// with XamlReader and walk (see SvgXamlWriter for the shape of the written XAML).
using System;
using System.IO;
using SharpVectors.Renderers.Wpf;

namespace SharpVectors.Converters
{
    public sealed class FileSvgConverter
    {
        private readonly WpfDrawingSettings _settings;

        public FileSvgConverter(WpfDrawingSettings settings)
        {
            _settings = settings ?? new WpfDrawingSettings();
        }

        /// <summary>Writes the drawing of svgFileName into xamlFileName. Throws when the SVG cannot be read.</summary>
        public bool Convert(string svgFileName, string xamlFileName)
        {
            if (string.IsNullOrEmpty(svgFileName)) throw new ArgumentNullException("svgFileName");
            if (string.IsNullOrEmpty(xamlFileName)) throw new ArgumentNullException("xamlFileName");
            string xaml;
            using (var stream = File.OpenRead(svgFileName))
            {
                xaml = new SvgXamlWriter(_settings).Convert(stream);
            }
            File.WriteAllText(xamlFileName, xaml);
            return true;
        }
    }
}
