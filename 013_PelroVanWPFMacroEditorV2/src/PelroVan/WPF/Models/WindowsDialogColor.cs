using System.Windows.Media;
using SiMon_Common.Models;

namespace PelroVan.WPF.Models
{
    /// <summary>
    /// A <see cref="DialogColor"/> made from a WPF colour
    /// </summary>
    public record WindowsDialogColor : DialogColor
    {
        public WindowsDialogColor(Color color) : base(color.A, color.R, color.G, color.B)
        {
        }
    }
}
