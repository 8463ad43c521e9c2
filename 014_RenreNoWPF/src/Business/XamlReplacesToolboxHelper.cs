/*
 * Returns a new list on each call with five toolbox entries, so a caller can change its copy
 * without affecting later calls. Each entry pairs a replace type with a title, a description and
 * the snippet inserted into the screen.
 */
using SiMon_Classes;
using RenreNo.WPF.Models;

namespace RenreNo.WPF.Business.Replaces;

/// <summary>
/// The placeholders the viewer's XAML replacer (005 XamlReplacer) resolves in a screen, offered
/// in the toolbox with the syntax it matches.
/// </summary>
internal static class XamlReplacesToolboxHelper
{
    internal static List<XamlToolboxReplaceItem> GetReplaceHelper(clsCacheBase cache)
    {
        // Line breaks in the snippets are written as \n. The two version snippets open and close a
        // comment marker with an empty line between them for the content. The else snippet adds a
        // separate ELSE comment after the closing marker.
        return
        [
            new XamlToolboxReplaceItem(XamlReplaceType.ViewerVersion, "Viewer version", "Content used only by viewers of the given version (operators <, >, <=, >=, ==, !=)",
                "<!-- @VIEWERVERSION >= 1.0.0\n\n@VIEWERVERSION -->"),
            new XamlToolboxReplaceItem(XamlReplaceType.ViewerVersionElse, "Viewer version with else", "Content (inside the comment) for viewers of the given version, else the part before ELSE",
                "<!-- @VIEWERVERSION >= 1.0.0\n\n@VIEWERVERSION -->\n\n<!-- @VIEWERVERSION ELSE -->"),
            new XamlToolboxReplaceItem(XamlReplaceType.SiMonDK, "Datakonfig value", "Replaced by the current value of the datakonfig", "$|SimonDK:name|$"),
            new XamlToolboxReplaceItem(XamlReplaceType.SiMonDKBinding, "Datakonfig binding", "Replaced by [name] when the datakonfig exists", "[SDK:name]"),
            new XamlToolboxReplaceItem(XamlReplaceType.UserTag, "User tag", "Replaced by the XAML tag of the signed-in user", "$USERTAG$"),
        ];
    }
}
