/*
 * Avalonia user control whose constructor loads its markup via InitializeComponent.
 */
using Avalonia.Controls;

namespace $defaultnamespace$;

public partial class $safeitemrootname$ : UserControl
{
    public $safeitemrootname$()
    {
        InitializeComponent();
    }
}
