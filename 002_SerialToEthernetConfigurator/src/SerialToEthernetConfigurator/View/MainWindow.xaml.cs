/*
 * Builds the window from its markup, then sets a fresh MainWindowViewModel as the data context for
 * its bindings.
 */
using System.Windows;
using SerialToEthernetConfigurator.ViewModel;

namespace SerialToEthernetConfigurator.View
{
    /// <summary>
    /// Interaction logic for MainWindow.xaml
    /// </summary>
    public partial class MainWindow : Window
    {
        public MainWindow()
        {
            InitializeComponent();
            DataContext = new MainWindowViewModel();
        }
    }
}
