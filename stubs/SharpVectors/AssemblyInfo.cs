// Stand-in for the XAML namespace URI that SharpVectors maps to its converter controls
// (xmlns:sharpVectors="http://sharpvectors.codeplex.com/svgc/" in EasyBox's MainWindow.4.xaml).
using System.Windows.Markup;

[assembly: XmlnsDefinition("http://sharpvectors.codeplex.com/svgc/", "SharpVectors.Converters")]
[assembly: XmlnsPrefix("http://sharpvectors.codeplex.com/svgc/", "svgc")]
