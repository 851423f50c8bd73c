// Stand-in for SharpVectors.Converters.SvgViewbox (SharpVectors, not served): the Viewbox that
// EasyBox's MainWindow.4.xaml uses as the frame of its main image; it scales its content like a Viewbox.
using System.Windows.Controls;

namespace SharpVectors.Converters
{
    public class SvgViewbox : Viewbox
    {
    }
}
