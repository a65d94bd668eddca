using MahApps.Metro.Controls;

namespace Altaria.MIS.Tools.FanSelection.DesktopApp.Views {
    /// <summary>
    /// Interaction logic for EmptyView.xaml
    /// </summary>
    public partial class EmptyView : MetroWindow {
        /// <summary>
        /// A window with an empty grid. It sets no data context and wires no events.
        /// </summary>
        public EmptyView() {
            InitializeComponent();
        }
    }
}
