// Stand-in for the MahApps.Metro package: only the members SiMon uses.
// MetroWindow is a plain Window here (base of 010 debug windows, pop-out windows of 010/013, dialog owner in 014).
using System.Windows;

namespace MahApps.Metro.Controls
{
    public class MetroWindow : Window
    {
    }
}
