// Stand-in for SharpVectors.Renderers.Wpf.WpfDrawingSettings (SharpVectors, not served):
// the conversion options that SmartCut, EasyBox, ImageCut and Create set before FileSvgConverter.
namespace SharpVectors.Renderers.Wpf
{
    public sealed class WpfDrawingSettings
    {
        public WpfDrawingSettings()
        {
            IncludeRuntime = true;
            TextAsGeometry = false;
            OptimizePath = true;
        }

        /// <summary>When true, the written XAML may name runtime types; this stand-in writes plain WPF types either way.</summary>
        public bool IncludeRuntime { get; set; }

        /// <summary>When true, text elements are written as their glyph outlines (PathGeometry).</summary>
        public bool TextAsGeometry { get; set; }

        /// <summary>When false, every path keeps its own segments; this stand-in never merges or simplifies paths.</summary>
        public bool OptimizePath { get; set; }
    }
}
