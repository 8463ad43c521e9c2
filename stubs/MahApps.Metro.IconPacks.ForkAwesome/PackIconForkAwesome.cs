// Stand-in for the MahApps.Metro.IconPacks.ForkAwesome package: only the members SiMon uses.
// PackIconForkAwesome (Kind), the markup extensions {iconPacks:ForkAwesome Kind=..} and {iconPacks:PackIconForkAwesome Kind=..},
// and PackIconForkAwesomeKind with the icon names 010 and 013 use (code also casts other numbers to the enum).
// No icon geometry is drawn.
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;

[assembly: XmlnsDefinition("http://metro.mahapps.com/winfx/xaml/iconpacks", "MahApps.Metro.IconPacks")]
[assembly: XmlnsPrefix("http://metro.mahapps.com/winfx/xaml/iconpacks", "iconPacks")]

namespace MahApps.Metro.IconPacks
{
    public enum PackIconForkAwesomeKind
    {
        None,
        Activitypub,
        ArrowLeft,
        ArrowRight,
        CaretDown,
        CaretUp,
        ChainBroken,
        Circle,
        Code,
        Database,
        Download,
        Expand,
        FaceMeh,
        FileExcelOutline,
        FileO,
        FileTextO,
        FlagCheckered,
        FolderOpenO,
        Minus,
        NewspaperO,
        Pencil,
        Play,
        Plus,
        Refresh,
        Save,
        SearchObjects,
        Sort,
        SpellCheck,
        Square,
        Times,
        Undo
    }

    public class PackIconForkAwesome : Control
    {
        public static readonly DependencyProperty KindProperty =
            DependencyProperty.Register(nameof(Kind), typeof(PackIconForkAwesomeKind), typeof(PackIconForkAwesome), new PropertyMetadata(PackIconForkAwesomeKind.None));

        public PackIconForkAwesome()
        {
        }

        public PackIconForkAwesome(PackIconForkAwesomeKind kind)
        {
            Kind = kind;
        }

        public PackIconForkAwesomeKind Kind
        {
            get => (PackIconForkAwesomeKind)GetValue(KindProperty);
            set => SetValue(KindProperty, value);
        }
    }

    /// <summary>{iconPacks:ForkAwesome Kind=...}: an icon as property value.</summary>
    [MarkupExtensionReturnType(typeof(PackIconForkAwesome))]
    public class ForkAwesomeExtension : MarkupExtension
    {
        public ForkAwesomeExtension()
        {
        }

        public ForkAwesomeExtension(PackIconForkAwesomeKind kind)
        {
            Kind = kind;
        }

        [ConstructorArgument("kind")]
        public PackIconForkAwesomeKind Kind { get; set; }

        public override object ProvideValue(System.IServiceProvider serviceProvider) => new PackIconForkAwesome(Kind);
    }

    /// <summary>{iconPacks:PackIconForkAwesome Kind=...}: same as ForkAwesomeExtension.</summary>
    [MarkupExtensionReturnType(typeof(PackIconForkAwesome))]
    public class PackIconForkAwesomeExtension : ForkAwesomeExtension
    {
        public PackIconForkAwesomeExtension()
        {
        }

        public PackIconForkAwesomeExtension(PackIconForkAwesomeKind kind) : base(kind)
        {
        }
    }
}
