// Stand-in for the Lync 2013 SDK controls (Microsoft.Lync.Controls): MyPresenceChooser, the signed-in user's presence picker that
// MainWindow.xaml places in its window commands. Here a plain WPF control that takes the layout and brushes the markup sets.
using System.Windows.Controls;

namespace Microsoft.Lync.Controls
{
    public class MyPresenceChooser : Control { }
}
