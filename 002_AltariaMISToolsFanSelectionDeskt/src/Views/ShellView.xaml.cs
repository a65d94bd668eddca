using MahApps.Metro.Controls;

namespace Altaria.MIS.Tools.FanSelection.DesktopApp.Views {
    /// <summary>
    /// Interaction logic for ShellView.xaml
    /// </summary>
    public partial class ShellView : MetroWindow {
        /// <summary>
        /// A MetroWindow with an empty grid.
        /// </summary>
        public ShellView() {
            InitializeComponent();
        }
    }
}
