// Stand-in for SharpVectors.Converters.SvgImageExtension (SharpVectors, not served): the markup
// extension {SvgImage Source=...} (SmartCut's frmSmartCutpool.xaml, a GroupBox header). It converts
// the SVG into a DrawingImage; where the target is no ImageSource it hands an Image showing it.
using System;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using System.Windows.Media;

namespace SharpVectors.Converters
{
    [MarkupExtensionReturnType(typeof(object))]
    public class SvgImageExtension : MarkupExtension
    {
        public SvgImageExtension() { }

        public SvgImageExtension(string source) { Source = source; }

        public string Source { get; set; }

        public override object ProvideValue(IServiceProvider serviceProvider)
        {
            var image = Load();
            var target = serviceProvider == null ? null : serviceProvider.GetService(typeof(IProvideValueTarget)) as IProvideValueTarget;
            var property = target == null ? null : target.TargetProperty as DependencyProperty;
            if (image == null || (property != null && typeof(ImageSource).IsAssignableFrom(property.PropertyType))) return image;
            return new Image { Source = image, Stretch = Stretch.Uniform };
        }

        private DrawingImage Load()
        {
            if (string.IsNullOrEmpty(Source)) return null;
            Stream stream = null;
            try
            {
                var uri = new Uri(Source, UriKind.RelativeOrAbsolute);
                if (!uri.IsAbsoluteUri || uri.Scheme == "pack")
                {
                    var info = Application.GetResourceStream(uri.IsAbsoluteUri ? uri : new Uri(Source.TrimStart('/'), UriKind.Relative));
                    if (info != null) stream = info.Stream;
                }
                if (stream == null)
                {
                    string path = uri.IsAbsoluteUri && uri.IsFile ? uri.LocalPath
                        : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Source.TrimStart('/', '\\'));
                    if (!File.Exists(path)) return null;
                    stream = File.OpenRead(path);
                }
                string xaml = new SvgXamlWriter(new Renderers.Wpf.WpfDrawingSettings { TextAsGeometry = true }).Convert(stream);
                var drawing = (Drawing)XamlReader.Parse(xaml);
                return new DrawingImage(drawing);
            }
            catch (IOException)
            {
                return null;
            }
            finally
            {
                if (stream != null) stream.Dispose();
            }
        }
    }
}
