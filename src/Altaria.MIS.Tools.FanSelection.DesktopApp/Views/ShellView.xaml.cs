using MahApps.Metro.Controls;

namespace Altaria.MIS.Tools.FanSelection.DesktopApp.Views {
    /// <summary>
    /// Interaction logic for ShellView.xaml
    /// </summary>
    public partial class ShellView : MetroWindow {
        /// <summary>
        /// A MetroWindow that shows the entry screen.
        /// </summary>
        public ShellView() {
            InitializeComponent();
        }
    }
}
