/*
 * Code-behind for the entry screen. It sets a new EntryViewModel as its DataContext and, once
 * initialized outside the designer, routes the Loaded event and the OK, Cancel and Print buttons
 * to the view model's Load, RunSelection, Cancel and Print methods. It also shows or hides the
 * wheel-width note whenever the view model reports a new PercentageWidth.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using Microsoft.Win32;
using Altaria.MIS.Tools.FanSelection.DesktopApp.ViewModels;

namespace Altaria.MIS.Tools.FanSelection.DesktopApp.Views {
    /// <summary>
    /// Interaction logic for EntryView.xaml
    /// </summary>
    public partial class EntryView {
        public EntryView() {
            // Set before InitializeComponent, at whose end OnInitialized runs and wires the handlers.
            DataContext = new EntryViewModel();
            InitializeComponent();
        }

        /// <summary>
        /// Yields null if the DataContext holds anything other than an EntryViewModel, and
        /// OnInitialized then attaches no handlers.
        /// </summary>
        public EntryViewModel ViewModel => DataContext as EntryViewModel;

        protected override void OnInitialized(EventArgs e) {
            base.OnInitialized(e);

            if (ViewModel == null) {
                return;
            }

            // In the designer no handlers are attached, so Load never runs there.
            if (DesignerProperties.GetIsInDesignMode(this)) {
                return;
            }

            Loaded += OnLoaded;
            OkButton.Click += OkButtonOnClick;
            CancelButton.Click += CancelButtonOnClick;
            CloseButton.Click += CloseButtonOnClick;
            PrintButton.Click += PrintButtonOnClick;
            ViewModel.PropertyChanged += ViewModelOnPropertyChanged;
        }

        private void ViewModelOnPropertyChanged(object sender, PropertyChangedEventArgs e) {
            if (e.PropertyName == nameof(EntryViewModel.PercentageWidth)) {
                // A null width counts as 0, so the note stays visible. For example, 100 hides it,
                // while 99.5 shows it; Hidden still keeps its layout space.
                var percentageWidth = ViewModel.PercentageWidth == null ? 0 : ViewModel.PercentageWidth.Value;
                var visibility = percentageWidth.Equals(100) ? Visibility.Hidden : Visibility.Visible;
                WheelWidthNoteTextBlock.Visibility = visibility;
            }
        }

        private async void OnLoaded(object sender, RoutedEventArgs e) {
            // In an async void handler, an exception from Load is rethrown on the UI dispatcher,
            // where App's handler shows it.
            await ViewModel.Load();
        }

        private async void OkButtonOnClick(object sender, RoutedEventArgs e) {
            await ViewModel.RunSelection();
        }

        private void CancelButtonOnClick(object sender, RoutedEventArgs e) {
            ViewModel.Cancel();
        }

        private void CloseButtonOnClick(object sender, RoutedEventArgs e) {
            var window = Window.GetWindow(this);
            // GetWindow returns null when the view is not hosted in a window, and then nothing
            // closes.
            window?.Close();
        }

        private async void PrintButtonOnClick(object sender, RoutedEventArgs e) {
            var dialog = new SaveFileDialog { AddExtension = true, Filter = "PDF Document (*.pdf)|*.pdf" };
            var result = dialog.ShowDialog();

            // ShowDialog returns a nullable bool, and only true, meaning the user confirmed a file
            // name, leads to printing.
            if (result.HasValue && result.Value) {
                string path = dialog.FileName;
                await ViewModel.Print(path);
            }
        }
    }
}
