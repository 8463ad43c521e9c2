/*
 * Builds the catalogue of toolbox entries for a XAML editor, one XamlToolboxControlItem per
 * control tag. Each entry pairs a display name, description, documentation address and XAML
 * snippet whose numbered placeholders are filled from user inputs. GetControlHelper hands the
 * cache to GetCacheBasedControlTypes, which calls one Create method per control and returns the
 * items in a fixed order. Each Create method describes its placeholders as
 * XamlToolboxInputReplacementItem objects whose index matches a {n} in the snippet. Choice lists
 * are delegates that, each time they run, read schema, datakonfig or image names from the cache,
 * or return fixed words or style keys.
 */
using SiMon_Classes;
using RenreNo.WPF.Models;
using RenreNo.WPF.Stores;
using System;
using System.Collections.Generic;
using System.Linq;

namespace RenreNo.WPF.Business
{
    /// <summary>
    /// Holds no state besides the static strings, so every call to GetControlHelper creates new
    /// item objects, new replacement lists and new delegates bound to the cache passed in.
    /// </summary>
    internal static class XamlControlToolboxHelper
    {
        #region PrivateFields

        /// <summary>
        /// Static field initializers run in textual order, so _NewLine, _Tab and _TagSeparator must
        /// stay above every format that uses them. If moved below, they would still be null when
        /// those formats are built, and because concatenation and interpolation treat null as an
        /// empty string, the snippets would quietly lose their line breaks and indentation instead
        /// of throwing.
        /// </summary>
        private static readonly string _NewLine = Environment.NewLine;
        /// <summary>
        /// Indents the nested lines of the multi-line snippets, one tab per nesting level. In the
        /// dashboard snippet, for example, the schema item sits three tabs deep under Grid,
        /// dashboard and AvailableSchemas.
        /// </summary>
        private static readonly string _Tab = "\t";
        /// <summary>
        /// Two line breaks, placed between an opening and a closing tag. The first ends the opening
        /// tag's line and the second leaves an empty line, so the closing tag starts two lines
        /// down. That empty line is the place left for child content in the button, container,
        /// control, toggle, export and zoom snippets.
        /// </summary>
        private static readonly string _TagSeparator = _NewLine + _NewLine;

        #region Controls

        // Simon Browser
        private static string _BrowserTextFormat = "<SimonVis:simonBrowser Url=\"{0}\"/>";
        /// <summary>
        /// The browser snippet just above is one self-closing tag with a single placeholder, {0}
        /// for Url, filled from the one text input built in CreateBrowser. Each control in this
        /// region is defined by a description, a documentation address and a format, and all three
        /// are passed unchanged to the matching Create method.
        /// </summary>
        private static string _BrowserDetailDescription = "Control to show a url as a web browser would.";
        /// <summary>
        /// Documentation addresses are handed to XamlToolboxControlItem as plain strings, and
        /// nothing in this class parses or checks them.
        /// </summary>
        private static string _BrowserDocumentationURI = "http://docs.example:8080/tfs/DefaultCollection/SiMon/_wiki/wikis/SiMon.wiki/189/simonBrowser";

        // Button
        private static string _ButtonTextFormat = "<SimonVis:simonButton TargetGrid=\"{0}\" TargetSchemaName=\"{1}\" ReplaceTag=\"\">" + _TagSeparator + "</SimonVis:simonButton>";
        /// <summary>
        /// The button snippet just above has two placeholders: {0} for TargetGrid, typed as free
        /// text, and {1} for TargetSchemaName, chosen from the cached schema names. ReplaceTag is
        /// always emitted empty, and _TagSeparator gives the button an empty content line.
        /// </summary>
        private static string _ButtonDetailDescription = "Control to load schema content inside of a grid.";
        private static string _ButtonDocumentationURI = "http://docs.example:8080/tfs/DefaultCollection/SiMon/_wiki/wikis/SiMon.wiki/12/simonButton";

        // ComboBox
        private static string _ComboBoxTextFormat = "<SimonVis:simonComboBox TargetDataKonfig=\"{0}\" ValueList=\"{1}\" />";
        /// <summary>
        /// The combobox snippet just above takes {0} from the cached datakonfig names and {1} as
        /// typed text. Choosing key K and typing 1|2|3, for example, gives TargetDataKonfig="K"
        /// ValueList="1|2|3" once the placeholders are substituted.
        /// </summary>
        private static string _ComboBoxDetailDescription = "Control allowing to change the value of a datakonfig from a selectable range of possible values.";
        private static string _ComboBoxDocumentationURI = "http://docs.example:8080/tfs/DefaultCollection/SiMon/_wiki/wikis/SiMon.wiki/13/simonComboBox";

        // Container
        private static string _VisibilityContainerDetailDescription = "Control allowing to show/hide content based on a datakonfig value.";
        private static string _VisibilityContainerDocumentationURI = "http://docs.example:8080/tfs/DefaultCollection/SiMon/_wiki/wikis/SiMon.wiki/29/simonContainer";
        /// <summary>
        /// Placeholders {0} to {2} hold the datakonfig and the two visibility bounds. The doubled
        /// braces around Binding LastValue are composite-format escapes, so after substitution they
        /// read as a single-brace binding. A single brace here would be taken as a malformed
        /// placeholder. CollapsedInsteadOfHidden is fixed to True.
        /// </summary>
        private static string _VisibilityContainerTextFormat = "<SimonVis:simonContainer VisibilityDataKonfig=\"{0}\" VisibilityFrom=\"{1}\" VisibilityTo=\"{2}\"  VisibilityValue=\"{{Binding LastValue}}\" CollapsedInsteadOfHidden=\"True\">" + _TagSeparator + "</SimonVis:simonContainer>";

        // ValueBar
        private static string _ValueBarDetailDescription = "Control showing a bar reflecting a datakonfig value within a value range.";
        private static string _ValueBarDocumentationURI = "http://docs.example:8080/tfs/DefaultCollection/SiMon/_wiki/wikis/SiMon.wiki/495/simonValueBar";
        /// <summary>
        /// Only {0}, the datakonfig, varies. Colours, the 0 to 100 range and horizontal orientation
        /// are fixed text, so any other range has to be changed in the inserted snippet.
        /// </summary>
        private static string _ValueBarTextFormat = "<SimonVis:simonValueBar ActiveBackground=\"Green\" InActiveBackground=\"White\" MaxValue=\"100\" MinValue=\"0\" Orientation=\"Horizontal\" TargetDataKonfig=\"{0}\" />";

        // ValueControl
        private static string _ValueControlDetailDescription = "Control allowing to set a datakonfig value to either a fixed value or to increment/decrement its value based on settings. See documentation for all possible settings.";
        private static string _ValueControlDocumentationURI = "http://docs.example:8080/tfs/DefaultCollection/SiMon/_wiki/wikis/SiMon.wiki/30/simonControl";
        /// <summary>
        /// {0} takes the datakonfig and {1} the ValueStep typed by the user. Nothing in this class
        /// checks that the step is numeric, so the typed text is inserted as it stands. A space
        /// follows the opening tag's '&gt;' before the empty content line.
        /// </summary>
        private static string _ValueControlTextFormat = "<SimonVis:simonControl TargetDataKonfig=\"{0}\" ValueStep=\"{1}\"> " + _TagSeparator + "</SimonVis:simonControl>";

        // ValueToggleControl
        private static string _ValueToggleControlDetailDescription = "Control allowing to toggle a boolean datakonfig value from true to false and vice versa.";
        private static string _ValueToggleControlDocumentationURI = "http://docs.example:8080/tfs/DefaultCollection/SiMon/_wiki/wikis/SiMon.wiki/31/simonControlToggle";
        /// <summary>
        /// Only {0} is replaced. The opening and closing tags enclose an empty content line, as in
        /// the value control snippet.
        /// </summary>
        private static string _ValueToggleControlControlTextFormat = "<SimonVis:simonControlToggle TargetDataKonfig=\"{0}\"> " + _TagSeparator + "</SimonVis:simonControlToggle>";

        // Dashboard
        private static string _DashboardDetailDescription = "Control allowing to setup a configurable dashboard.";
        private static string _DashboardDocumentationURI = "http://docs.example:8080/tfs/DefaultCollection/SiMon/_wiki/wikis/SiMon.wiki/3/simonDashboard";
        /// <summary>
        /// Only _NewLine and _Tab are substituted when this field is initialized. The {{0}} inside
        /// the interpolated piece is stored as a literal {0}, which is the placeholder later filled
        /// by the schema chosen in CreateDashboard. SettingsDK and the schema item's Description
        /// text are fixed, and only one schema item is generated.
        /// </summary>
        private static string _DashboardTextFormat = "<Grid>"
                            + $"{_NewLine}{_Tab}<SimonVis:simonDashboard SettingsDK=\"DashboardSettingsDK\">"
                            + $"{_NewLine}{_Tab}{_Tab}<SimonVis:simonDashboard.AvailableSchemas>"
                            + $"{_NewLine}{_Tab}{_Tab}{_Tab}<SimonVis:XAMLSchemaItem Description = \"Linien diagramm normal\" SchemaName=\"{{0}}\"/>"
                            + $"{_NewLine}{_Tab}{_Tab}</SimonVis:simonDashboard.AvailableSchemas>"
                            + $"{_NewLine}{_Tab}</SimonVis:simonDashboard>"
                            + $"{_NewLine}</Grid>";

        // DataDisplayControl
        private static string _DataDisplayControlDetailDescription = "Control allowing for the display and editing of data structured as CSV or JSON.";
        private static string _DataDisplayControlDocumentationURI = "http://docs.example:8080/tfs/DefaultCollection/SiMon/_wiki/wikis/SiMon.wiki/967/simonDataDisplay";
        /// <summary>
        /// A single placeholder, {0}, receives the datakonfig chosen in CreateDataDisplayControl.
        /// </summary>
        private static string _DataDisplayControlTextFormat = "<SimonVis:simonDataDisplay TargetDataKonfig=\"{0}\" />";

        // Diagram2
        private static string _Diagramm2TextFormat = "<SimonVis:simonDiagramm2 Filename=\"\" ChartType=\"{0}\" Von=\"jetzt|-5|Minuten\" Bis=\"jetzt\" ShowLiveChanges=\"False\" AxisBorderColor=\"#FF000000\" FontColor=\"#FF000000\" LegendBackgroundColor=\"#00FFFFFF\" LegendFontColor=\"#FF000000\" LegendPlacement=\"Right\" LegendWidth=\"150\" ShowLegend=\"True\" ShowMiniMenu=\"True\" ShowXAxis=\"True\" ShowYAxis=\"True\" ShowZoomBar=\"True\" StaticYAxis_Max=\"220\">"
                                                    + $"{_NewLine}{_Tab}<SimonVis:simonDiagramm2.TargetDataKonfigs>"
                                                    + $"{_NewLine}{_Tab}{_Tab}<SimonVis:clsDiagramDataKonfig DKSName=\"{{1}}\" DiagramColorString=\"#FF696969\" IsHidden=\"False\" LineThickness=\"2\"/>"
                                                    + $"{_NewLine}{_Tab}</SimonVis:simonDiagramm2.TargetDataKonfigs>"
                                                    + _NewLine
                                                    + "</SimonVis:simonDiagramm2>";

        /// <summary>
        /// The Diagramm2 format just above mixes plain and interpolated pieces. {0} in the plain
        /// first piece is the chart type, and {{1}} in an interpolated piece is stored as the
        /// literal {1} that receives the datakonfig, matching indices 0 and 1 in CreateDiagramm2. A
        /// literal brace would need doubling in the plain piece but quadrupling in an interpolated
        /// one, as the gauge format shows. Colours, legend, axes and StaticYAxis_Max of 220 are
        /// fixed text.
        /// </summary>
        private static string _Diagramm2DetailDescription = "Control allowing to show history values of one or multiple datakonfigs in a diagram.";
        /// <summary>
        /// Shared by the plain and styled diagram items, which show the same description and
        /// documentation address.
        /// </summary>
        private static string _Diagramm2DocumentationURI = "http://docs.example:8080/tfs/DefaultCollection/SiMon/_wiki/wikis/SiMon.wiki/2/simonDiagramm2";

        // Diagram2 (with Style)
        private static string _Diagramm2WithStyleTextFormat = "<SimonVis:simonDiagramm2 Filename=\"\" ChartType=\"{0}\" Von=\"jetzt|-5|Minuten\" Bis=\"jetzt\" ShowLiveChanges=\"False\" Style=\"{1}\">"
                                                    + $"{_NewLine}{_Tab}<SimonVis:simonDiagramm2.TargetDataKonfigs>"
                                                    + $"{_NewLine}{_Tab}{_Tab}<SimonVis:clsDiagramDataKonfig DKSName=\"{{2}}\" DiagramColorString=\"#FF696969\" IsHidden=\"False\" LineThickness=\"2\"/>"
                                                    + $"{_NewLine}{_Tab}</SimonVis:simonDiagramm2.TargetDataKonfigs>"
                                                    + _NewLine
                                                    + "</SimonVis:simonDiagramm2>";

        // Export
        private static string _ExportDetailDescription = "Control allowing to export datakonfig values in a csv file.";
        private static string _ExportDocumentationURI = "http://docs.example:8080/tfs/DefaultCollection/SiMon/_wiki/wikis/SiMon.wiki/32/simonExport";
        /// <summary>
        /// Only {0}, the datakonfig, varies. SingleFile and the Von/Bis values are fixed text that
        /// the user edits after insertion if needed. _TagSeparator leaves an empty content line
        /// inside the export tag.
        /// </summary>
        private static string _ExportTextFormat = "<SimonVis:simonExport TargetDataKonfig=\"{0}\" SingleFile=\"True\" Von=\"heute|-3\" Bis=\"heute|+3\"> " + _TagSeparator +"</SimonVis:simonExport>";

        // Gauge
        private static string _GaugeDetailDescription = "Control displaying a single value as a gauge control.";
        private static string _GaugeDocumentationURI = "http://docs.example:8080/tfs/DefaultCollection/SiMon/_wiki/wikis/SiMon.wiki/43/simonGauge";
        /// <summary>
        /// Every piece after the first is interpolated, so {{0}} is stored as {0} and quadrupled
        /// braces are stored as doubled ones. For example, {{{{Binding Path=Einheit}}}} is stored
        /// as {{Binding Path=Einheit}}, and composite formatting later turns that into {Binding
        /// Path=Einheit}. Each attribute starts on its own line, indented one tab, and MinValue -20
        /// and MaxValue 100 are fixed.
        /// </summary>
        private static string _GaugeTextFormat = "<SimonVis:simonGauge "
                                           + $"{_NewLine}{_Tab}TargetDataKonfig=\"{{0}}\" "
                                           + $"{_NewLine}{_Tab}MinValue=\"-20\" "
                                           + $"{_NewLine}{_Tab}MaxValue=\"100\" "
                                           + $"{_NewLine}{_Tab}EinheitVis=\"Visible\" "
                                           + $"{_NewLine}{_Tab}MinValueVis=\"Visible\" "
                                           + $"{_NewLine}{_Tab}MaxValueVis=\"Visible\" "
                                           + $"{_NewLine}{_Tab}EinheitValue=\"{{{{Binding Path=Einheit}}}}\" "
                                           + $"{_NewLine}{_Tab}Value=\"{{{{Binding Path=LastValue,Mode=TwoWay}}}}\"/>";

        // Gauge (with Style)
        private static string _GaugeWithStyleTextFormat = "<SimonVis:simonGauge "
                                           + $"{_NewLine}{_Tab}TargetDataKonfig=\"{{0}}\" "
                                           + $"{_NewLine}{_Tab}MinValue=\"-20\" "
                                           + $"{_NewLine}{_Tab}MaxValue=\"100\" "
                                           + $"{_NewLine}{_Tab}Style=\"{{1}}\"/>";

        // Image
        private static string _ImageDetailDescription = "Control allowing to display an image that has been stored in the SiMon installation.";
        /// <summary>
        /// The styled gauge format just above stores {0} for the datakonfig and {1} for the style
        /// key. It keeps the fixed -20 and 100 limits but drops the unit, visibility and value
        /// binding attributes that the plain gauge writes.
        /// </summary>
        private static string _ImageDocumentationURI = "http://docs.example:8080/tfs/DefaultCollection/SiMon/_wiki/wikis/SiMon.wiki/14/simonImage";
        /// <summary>
        /// {0} is filled with an image name taken from the Orgname values of the cached images.
        /// </summary>
        private static string _ImageTextFormat = "<SimonVis:simonImage ImageName=\"{0}\" />";

        // Include
        private static string _IncludeDetailDescription = "Control allowing to load a different schema at the specified location.";
        private static string _IncludeDocumentationURI = "http://docs.example:8080/tfs/DefaultCollection/SiMon/_wiki/wikis/SiMon.wiki/33/simonInclude";
        /// <summary>
        /// {0} takes the schema chosen in CreateInclude, and ReplaceTag is always emitted empty.
        /// </summary>
        private static string _IncludeTextFormat = "<SimonVis:simonInclude IncludeSchema=\"{0}\" ReplaceTag=\"\" />";

        // JogButton
        private static string _JogButtonDetailDescription = "Control allowing to set a datakonfig value only as long as the control is pressed.";
        private static string _JogButtonDocumentationURI = "http://docs.example:8080/tfs/DefaultCollection/SiMon/_wiki/wikis/SiMon.wiki/40/simonJogButton";
        /// <summary>
        /// {0} fills the plural TargetDataKonfigs attribute with the single datakonfig chosen. {1}
        /// and {2} are the typed values for pressed and released, inserted as typed.
        /// </summary>
        private static string _JogButtonTextFormat = "<SimonVis:simonJogButton TargetDataKonfigs=\"{0}\" MouseDownValue=\"{1}\" MouseUpValue=\"{2}\" />";

        // Label
        private static string _LabelDetailDescription = "Control allowing to display the value, unit and/or description of a datakonfig.";
        private static string _LabelDocumentationURI = "http://docs.example:8080/tfs/DefaultCollection/SiMon/_wiki/wikis/SiMon.wiki/15/simonLabel";
        /// <summary>
        /// {0} is the datakonfig, while {1} and {2} receive one of the VisibilityValues words for
        /// description and unit. ValueVis is always Visible. The three bindings use doubled braces
        /// so they survive composite formatting as single-brace bindings, with Value bound two-way
        /// to LastValue.
        /// </summary>
        private static string _LabelTextFormat = "<SimonVis:simonLabel TargetDataKonfig=\"{0}\" BezeichnungVis=\"{1}\" EinheitVis=\"{2}\" ValueVis=\"Visible\" Value=\"{{Binding Path=LastValue,Mode=TwoWay}}\" BezeichnungValue=\"{{Binding Path=bez}}\" EinheitValue=\"{{Binding Path=Einheit}}\"/>";

        // Label (with Style)
        private static string _LabelWithStylesTextFormat = "<SimonVis:simonLabel TargetDataKonfig=\"{0}\" Style=\"{1}\" />";

        // List
        private static string _ListDetailDescription = "Control allowing to display property information for one or multiple datakonfigs.";
        private static string _ListDocumentationURI = "http://docs.example:8080/tfs/DefaultCollection/SiMon/_wiki/wikis/SiMon.wiki/34/simonList";
        private static string _ListTextFormat = "<SimonVis:simonList TargetDataKonfigs=\"{0}\" ColumnNames=\"{1}\"/>";

        // PasswordChange
        private static string _PasswordChangeDetailDescription = "Control allowing for a user to change his password.";
        private static string _PasswordChangeDocumentationURI = "http://docs.example:8080/tfs/DefaultCollection/SiMon/_wiki/wikis/SiMon.wiki/38/simonPasswordChange";
        /// <summary>
        /// {0} is the typed user name. Leaving the input empty yields Username="" in the inserted
        /// snippet.
        /// </summary>
        private static string _PasswordChangeTextFormat = "<SimonVis:simonPasswordChange Username=\"{0}\"/>";

        // HorizontaSlider
        private static string _HSliderTDetailDescription = "Control displaying a slider allowing to set a datakonfig value within a range";
        private static string _HSliderDocumentationURI = "http://docs.example:8080/tfs/DefaultCollection/SiMon/_wiki/wikis/SiMon.wiki/383/simonSlider";
        /// <summary>
        /// {0} is the datakonfig, and {1} and {2} are the typed minimum and maximum. The horizontal
        /// and vertical sliders share the same description and documentation address and differ
        /// only in the tag name of their formats.
        /// </summary>
        private static string _HSliderTextFormat = "<SimonVis:simonHorizontalSlider TargetDataKonfigs=\"{0}\" MinValue=\"{1}\" MaxValue=\"{2}\" />";

        // VerticalSlider
        private static string _VSliderTDetailDescription = "Control displaying a slider allowing to set a datakonfig value within a range";
        private static string _VSliderDocumentationURI = "http://docs.example:8080/tfs/DefaultCollection/SiMon/_wiki/wikis/SiMon.wiki/383/simonSlider";
        /// <summary>
        /// Same placeholder layout as the horizontal slider, so CreateSliderVertical mirrors
        /// CreateSliderHorizontal input for input.
        /// </summary>
        private static string _VSliderTextFormat = "<SimonVis:simonVerticalSlider TargetDataKonfigs=\"{0}\" MinValue=\"{1}\" MaxValue=\"{2}\" />";

        // RangeSlider Horizontal
        private static string _HRangeSliderTDetailDescription = "Control displaying a range slider allowing to set 2 datakonfig values within certain boundaries";
        private static string _HRangeSliderDocumentationURI = "http://docs.example:8080/tfs/DefaultCollection/SiMon/_wiki/wikis/SiMon.wiki/432/simonRangeSlider";
        /// <summary>
        /// Four placeholders: {0} and {1} are the start and end datakonfigs, and {2} and {3} are
        /// the typed bounds. The indices line up with the four inputs built in
        /// CreateRangeSliderHorizontal.
        /// </summary>
        private static string _HRangeSliderTextFormat = "<SimonVis:simonRangeSliderHorizontal TargetDataKonfigsStart=\"{0}\" TargetDataKonfigsEnd=\"{1}\" MinValue=\"{2}\" MaxValue=\"{3}\" />";

        // RangeSlider Vertical
        private static string _VRangeSliderTDetailDescription = "Control displaying a range slider allowing to set 2 datakonfig values within certain boundaries";
        private static string _VRangeSliderDocumentationURI = "http://docs.example:8080/tfs/DefaultCollection/SiMon/_wiki/wikis/SiMon.wiki/432/simonRangeSlider";
        /// <summary>
        /// Identical in placeholder order to the horizontal range slider, so the two Create methods
        /// differ only in tag name and input descriptions.
        /// </summary>
        private static string _VRangeSliderTextFormat = "<SimonVis:simonRangeSliderVertical TargetDataKonfigsStart=\"{0}\" TargetDataKonfigsEnd=\"{1}\" MinValue=\"{2}\" MaxValue=\"{3}\" />";

        // RefreshXAML
        private static string _RefreshXAMLDetailDescription = "Control allowing dynamic xaml content using a datakonfig as xaml storage.";
        private static string _RefreshXAMLDocumentationURI = "http://docs.example:8080/tfs/DefaultCollection/SiMon/_wiki/wikis/SiMon.wiki/39/simonRefreshXAML";
        /// <summary>
        /// {0} fills an attribute named DataKonfig rather than TargetDataKonfig, and RealXAML is
        /// bound to LastValue through escaped braces that survive formatting as a single-brace
        /// binding.
        /// </summary>
        private static string _RefreshXAMLTextFormat = "<SimonVis:simonRefreshXAML DataKonfig=\"{0}\" RealXAML=\"{{Binding LastValue}}\"/>";

        // TextControl
        private static string _TextControlDetailDescription = "Control allowing to enter text that is stored in a datakonfig.";
        private static string _TextControlDocumentationURI = "http://docs.example:8080/tfs/DefaultCollection/SiMon/_wiki/wikis/SiMon.wiki/36/simonText";
        /// <summary>
        /// {0} is the datakonfig, {1} the Typ word chosen from edit or new, and {2} the MultiLine
        /// value from a boolean input. The text written for {2} is whatever that input produces,
        /// which this class does not define.
        /// </summary>
        private static string _TextControlTextFormat = "<SimonVis:simonText TargetDataKonfig=\"{0}\" Typ=\"{1}\" MultiLine=\"{2}\"/>";

        // TimeoutControl
        private static string _TimeoutControlDetailDescription = "Control allowing for the tracking of user inactivity and subsequent loading of content into a target grid. Also allows for periodically reloading a view.";
        private static string _TimeoutControlDocumentationURI = "http://docs.example:8080/tfs/DefaultCollection/SiMon/_wiki/wikis/SiMon.wiki/594/simonTimeout";
        /// <summary>
        /// TargetGrid is always emitted empty; only {0}, the ResetSchemaName, is filled from the
        /// cached schema names.
        /// </summary>
        private static string _TimeoutControlTextFormat = "<SimonVis:simonTimeout TargetGrid=\"\" ResetSchemaName=\"{0}\"/>";

        // ValueList
        private static string _ValueListDetailDescription = "Control allowing to show the last N values of a datakonfig.";
        private static string _ValueListDocumentationURI = "http://docs.example:8080/tfs/DefaultCollection/SiMon/_wiki/wikis/SiMon.wiki/37/simonValueList";
        /// <summary>
        /// {0} is the datakonfig and {1} the typed NumberOfLastValues. The 1-999 range appears only
        /// in the input's description and is not enforced in this class.
        /// </summary>
        private static string _ValueListTextFormat = "<SimonVis:simonValueList TargetDataKonfigs=\"{0}\" NumberOfLastValues=\"{1}\"/>";

        // Zoom
        private static string _ZoomDetailDescription = "Control allowing content to be zoomed and panned.";
        private static string _ZoomDocumentationURI = "http://docs.example:8080/tfs/DefaultCollection/SiMon/_wiki/wikis/SiMon.wiki/47/simonZoom";
        /// <summary>
        /// Contains no placeholders, which matches CreateZoom passing no replacement list. The
        /// spaces around _TagSeparator leave two trailing spaces after the opening tag and one
        /// leading space before the closing tag.
        /// </summary>
        private static string _ZoomTextFormat = "<SimonVis:simonZoom>  " + _TagSeparator + " </SimonVis:simonZoom>";

        #endregion
        #endregion

        #region PrivateProperties

        /// <summary>
        /// Builds a new list on every get, so a caller that changes the returned list cannot affect
        /// any later caller. The three words are the names of the WPF Visibility values.
        /// </summary>
        private static List<string> VisibilityValues 
        {
            get
            {
                return new List<string>() {
                    "Visible",
                    "Hidden",
                    "Collapsed"
                    };
            }
        }

        #endregion

        #region InternalMethods

        /// <summary>
        /// The only entry point. The cache is not read here; it is captured by the choice-list
        /// delegates and dereferenced only when they run. A null cache therefore fails at that
        /// later point with a NullReferenceException, not here.
        /// </summary>
        internal static List<XamlToolboxControlItem> GetControlHelper(clsCacheBase cache)
        {
            return GetCacheBasedControlTypes(cache);
        }

        #endregion

        #region PrivateMethods

        /// <summary>
        /// Calls each of the 30 Create methods once, in the order written, and that order is the
        /// order callers receive. A new control needs both a Create method and an entry in this
        /// list to reach the toolbox.
        /// </summary>
        private static List<XamlToolboxControlItem> GetCacheBasedControlTypes(clsCacheBase cache)
        {
            // create the list of controls
            List<XamlToolboxControlItem> controlHelperItems = new List<XamlToolboxControlItem>()
            {
                CreateBrowser(cache),
                CreateButton(cache),
                CreateComboBox(cache),
                CreateContainer(cache),
                CreateDashboard(cache),
                CreateDataDisplayControl(cache),
                CreateDiagramm2(cache),
                CreateDiagramm2WithStyle(cache),
                CreateExport(cache),
                CreateGauge(cache),
                CreateGaugeWithStyle(cache),
                CreateImage(cache),
                CreateInclude(cache),
                CreateJogButton(cache),
                CreateLabel(cache),
                CreateLabelWithStyle(cache),
                CreateList(cache),
                CreatePasswordChange(cache),
                CreateSliderHorizontal(cache),
                CreateSliderVertical(cache),
                CreateRangeSliderHorizontal(cache),
                CreateRangeSliderVertical(cache),
                CreateRefreshXAML(cache),
                CreateTextControl(cache),
                CreateTimeoutControl(cache),
                CreateValueBar(cache),
                CreateValueControl(cache),
                CreateValueList(cache),
                CreateValueToggleControl(cache),
                CreateZoom(cache)
            };

            return controlHelperItems;
        }

        /// <summary>
        /// Projects each cached schema's sName and sorts it with the default string comparer, which
        /// is culture-sensitive and not numeric. For example, Pump2, Pump10 and Alarm come back as
        /// Alarm, Pump10, Pump2. Duplicate names are kept, an empty cache yields an empty list, and
        /// a null name sorts first.
        /// </summary>
        private static List<string> SchemaNameGenerator(clsCacheBase cache)
        {
            return cache.CachedSchemaXAML
                        .Select(x => x.sName)
                        .OrderBy(x => x)
                        .ToList();
        }

        /// <summary>
        /// Reads the keys of NewDKCacheDictionary on every call and sorts them the same way as the
        /// schema names, so a delegate invoked later sees keys added to the cache in the meantime.
        /// </summary>
        private static List<string> DKNameGenerator(clsCacheBase cache)
        {
            return cache.NewDKCacheDictionary
                        .Select(x => x.Key)
                        .OrderBy(x => x)
                        .ToList();
        }

        /// <summary>
        /// Uses the Orgname of each cached image, with the same sorting and empty-cache behaviour
        /// as the schema list. This is the only generator backed by CachedImages.
        /// </summary>
        private static List<string> ImageNameGenerator(clsCacheBase cache)
        {
            return cache.CachedImages
                        .Select(x => x.Orgname)
                        .OrderBy(x => x)
                        .ToList();
        }

        // ————————————————— BROWSER ———————————————————
        private static XamlToolboxControlItem CreateBrowser(clsCacheBase cache)
        {
            // Create the input replacements that are possible for the specific control type
            XamlToolboxInputReplacementItem browserInputReplacement1 = new XamlToolboxInputReplacementItem(
                InputType.TextInsert,
                0,
                "Url",
                "The url of the webpage the browser should display");

            // One entry, index 0, which replaces the {0} Url placeholder. The four-argument
            // constructor is used because a typed value needs no choice provider.
            List<XamlToolboxInputReplacementItem> browserInputReplacements = new List<XamlToolboxInputReplacementItem>
            {
                browserInputReplacement1,
            };

            // The arguments run type, display name, description, documentation address, format and
            // replacement list, the same order every Create method in this class uses.
            XamlToolboxControlItem controlHelperBrowser = new XamlToolboxControlItem(
                XamlControlType.Browser,
                "Web browser",
                _BrowserDetailDescription,
                _BrowserDocumentationURI,
                _BrowserTextFormat,
                browserInputReplacements);

            return controlHelperBrowser;
        }

        // ————————————————— BUTTON ———————————————————
        private static XamlToolboxControlItem CreateButton(clsCacheBase cache)
        {
            // Index 0 is free text, so TargetGrid receives exactly what is typed, including an
            // empty string, with no check that such a grid exists.
            XamlToolboxInputReplacementItem buttonInputReplacement1 = new XamlToolboxInputReplacementItem(
                InputType.TextInsert,
                0,
                "Target grid",
                "The name of the grid the content should be replaced with");

            // Capturing the cache rather than passing a ready list means the schema names are
            // queried again each time the delegate is invoked, not once when the button item is
            // built.
            Func<List<string>> schemaNameProvider = () => SchemaNameGenerator(cache);
            XamlToolboxInputReplacementItem buttonInputReplacement2 = new XamlToolboxInputReplacementItem(
                InputType.ComboboxSelection,
                1,
                "Target schema name",
                "The name of the xaml schema containing the replacing content",
                schemaNameProvider);

            // List position and Index agree (0, 1), matching {0} TargetGrid and {1}
            // TargetSchemaName in _ButtonTextFormat. A new input must keep both in step with the
            // format.
            List<XamlToolboxInputReplacementItem> buttonInputReplacements = new List<XamlToolboxInputReplacementItem>
            {
                buttonInputReplacement1,
                buttonInputReplacement2,
            };

            XamlToolboxControlItem controlHelperButton = new XamlToolboxControlItem(
                XamlControlType.Button,
                "Button (schema navigation)",
                _ButtonDetailDescription,
                _ButtonDocumentationURI,
                _ButtonTextFormat,
                buttonInputReplacements);

            return controlHelperButton;
        }

        // ————————————————— COMBOBOX ———————————————————
        private static XamlToolboxControlItem CreateComboBox(clsCacheBase cache)
        {
            // A new delegate over the same cache is created in each Create method, so the
            // datakonfig list is rebuilt by DKNameGenerator whenever any of them is invoked.
            Func<List<string>> dkNameProvider = () => DKNameGenerator(cache);
            XamlToolboxInputReplacementItem comboBoxInputReplacement1 = new XamlToolboxInputReplacementItem(
                InputType.ComboboxSelection,
                0,
                "Target datakonfig",
                "The datakonfig whose value should be changed",
                dkNameProvider);

            // The value list is typed as one string. The pipe separator is only described to the
            // user, and the text is inserted without being split or checked.
            XamlToolboxInputReplacementItem comboBoxInputReplacement2 = new XamlToolboxInputReplacementItem(
                InputType.TextInsert,
                1,
                "Value list",
                "A list of possible values separated by a \"|\" character");

            List<XamlToolboxInputReplacementItem> comboBoxInputReplacements = new List<XamlToolboxInputReplacementItem>
            {
                comboBoxInputReplacement1,
                comboBoxInputReplacement2,
            };

            XamlToolboxControlItem controlHelperComboBox = new XamlToolboxControlItem(
                XamlControlType.ComboBox,
                "Datakonfig combobox",
                _ComboBoxDetailDescription,
                _ComboBoxDocumentationURI,
                _ComboBoxTextFormat,
                comboBoxInputReplacements);

            return controlHelperComboBox;
        }

        // ————————————————— CONTAINER ———————————————————
        private static XamlToolboxControlItem CreateContainer(clsCacheBase cache)
        {
            Func<List<string>> dkNameProvider = () => DKNameGenerator(cache);
            // The chosen datakonfig fills VisibilityDataKonfig through {0}. The Binding in the
            // format then reads the value that is compared with the two typed bounds.
            XamlToolboxInputReplacementItem containerComboRep1 = new XamlToolboxInputReplacementItem(
                InputType.ComboboxSelection,
                0,
                "Visibility value datakonfig",
                "The datakonfig whose value is evaluated for the visibility of the content",
                dkNameProvider);

            // Typed bounds {1} and {2} are inserted as text; nothing in this class checks that
            // From is below To or that either is numeric.
            XamlToolboxInputReplacementItem containerComboRep2 = new XamlToolboxInputReplacementItem(
                InputType.TextInsert,
                1,
                "Visibility from",
                "The lower boundary of the value range in which the container content is visible");

            XamlToolboxInputReplacementItem containerComboRep3 = new XamlToolboxInputReplacementItem(
                InputType.TextInsert,
                2,
                "Visibility to",
                "The upper boundary of the value range in which the container content is visible");

            List<XamlToolboxInputReplacementItem> containerComboRepList = new List<XamlToolboxInputReplacementItem>()
            {
                containerComboRep1,
                containerComboRep2,
                containerComboRep3,
            };

            // The display name shown for this item is "Visibility container", while the format
            // writes the container tag with CollapsedInsteadOfHidden set.
            XamlToolboxControlItem controlHelperContainer = new XamlToolboxControlItem(
                XamlControlType.Container,
                "Visibility container",
                _VisibilityContainerDetailDescription,
                _VisibilityContainerDocumentationURI,
                _VisibilityContainerTextFormat,
                containerComboRepList);

            return controlHelperContainer;
        }

        // ————————————————— VALUE BAR ———————————————————
        private static XamlToolboxControlItem CreateValueBar(clsCacheBase cache)
        {
            Func<List<string>> dkNameProvider = () => DKNameGenerator(cache);
            // The single choice fills {0}. The other attributes of the bar snippet are fixed, so
            // this is the item's only input.
            XamlToolboxInputReplacementItem valueBarRep1 = new XamlToolboxInputReplacementItem(
                InputType.ComboboxSelection,
                0,
                "Datakonfig",
                "The datakonfig whose value should be displayed",
                dkNameProvider);

            List<XamlToolboxInputReplacementItem> valueBarRepList = new List<XamlToolboxInputReplacementItem>
            {
                valueBarRep1
            };

            XamlToolboxControlItem controlHelperValueBar = new XamlToolboxControlItem(
                XamlControlType.ValueBar,
                "Bar control",
                _ValueBarDetailDescription,
                _ValueBarDocumentationURI,
                _ValueBarTextFormat,
                valueBarRepList);

            return controlHelperValueBar;
        }

        // ————————————————— VALUE CONTROL ———————————————————
        private static XamlToolboxControlItem CreateValueControl(clsCacheBase cache)
        {
            Func<List<string>> dkNameProvider = () => DKNameGenerator(cache);
            XamlToolboxInputReplacementItem valueControlRep1 = new XamlToolboxInputReplacementItem(
                InputType.ComboboxSelection,
                0,
                "Datakonfig",
                "The datakonfig whose value should be changed",
                dkNameProvider);

            // The description tells the user to enter a negative step to decrease. The step is
            // placed in ValueStep through {1} as typed.
            XamlToolboxInputReplacementItem valueControlRep2 = new XamlToolboxInputReplacementItem(
                InputType.TextInsert,
                1,
                "Value step",
                "(Numeric only) The value that is used to increase/decrease the datakonfig value. Use a negative value to decrease.");

            List<XamlToolboxInputReplacementItem> valueControlRepList = new List<XamlToolboxInputReplacementItem>
            {
                valueControlRep1,
                valueControlRep2,
            };

            // Uses XamlControlType.Control for the value setter, the enum member that pairs with
            // the control tag in _ValueControlTextFormat.
            XamlToolboxControlItem controlHelperValueControl = new XamlToolboxControlItem(
                XamlControlType.Control,
                "Datakonfig value setter",
                _ValueControlDetailDescription,
                _ValueControlDocumentationURI,
                _ValueControlTextFormat,
                valueControlRepList);

            return controlHelperValueControl;
        }

        // ————————————————— VALUE TOGGLE CONTROL ———————————————————
        private static XamlToolboxControlItem CreateValueToggleControl(clsCacheBase cache)
        {
            Func<List<string>> dkNameProvider = () => DKNameGenerator(cache);
            // Only {0} exists in the toggle snippet, so one datakonfig choice is all this item
            // needs.
            XamlToolboxInputReplacementItem valueToggleRep1 = new XamlToolboxInputReplacementItem(
                InputType.ComboboxSelection,
                0,
                "Datakonfig",
                "The datakonfig whose value should be toggled",
                dkNameProvider);

            List<XamlToolboxInputReplacementItem> valueToggleRepList = new List<XamlToolboxInputReplacementItem>
            {
                valueToggleRep1,
            };

            XamlToolboxControlItem controlHelperValueToggle = new XamlToolboxControlItem(
                XamlControlType.Toggle,
                "Datakonfig value toggle",
                _ValueToggleControlDetailDescription,
                _ValueToggleControlDocumentationURI,
                _ValueToggleControlControlTextFormat,
                valueToggleRepList);

            return controlHelperValueToggle;
        }

        // ————————————————— DASHBOARD ———————————————————
        private static XamlToolboxControlItem CreateDashboard(clsCacheBase cache)
        {
            Func<List<string>> schemaNameProvider = () => SchemaNameGenerator(cache);
            // The chosen schema fills the {0} that interpolation left in _DashboardTextFormat,
            // becoming the SchemaName of the dashboard's single schema item.
            XamlToolboxInputReplacementItem dashboardRep1 = new XamlToolboxInputReplacementItem(
                InputType.ComboboxSelection,
                0,
                "Xaml schema",
                "The xaml schema that is loaded if the option is chosen",
                schemaNameProvider);

            List<XamlToolboxInputReplacementItem> dashboardRepList = new List<XamlToolboxInputReplacementItem>
            {
                dashboardRep1,
            };

            XamlToolboxControlItem controlHelperDashboard = new XamlToolboxControlItem(
                XamlControlType.Dashboard,
                "Dashboard",
                _DashboardDetailDescription,
                _DashboardDocumentationURI,
                _DashboardTextFormat,
                dashboardRepList);

            return controlHelperDashboard;
        }

        // ————————————————— DATA DISPLAY CONTROL ———————————————————
        private static XamlToolboxControlItem CreateDataDisplayControl(clsCacheBase cache)
        {
            Func<List<string>> dkNameProvider = () => DKNameGenerator(cache);
            // The chosen datakonfig fills TargetDataKonfig through {0}; the snippet has no other
            // placeholder.
            XamlToolboxInputReplacementItem dataDisplayRep1 = new XamlToolboxInputReplacementItem(
                InputType.ComboboxSelection,
                0,
                "Datakonfig",
                "The datakonfig that contains the display data",
                dkNameProvider);

            List<XamlToolboxInputReplacementItem> dataDisplayRepList = new List<XamlToolboxInputReplacementItem>
            {
                dataDisplayRep1,
            };

            XamlToolboxControlItem controlHelperDataDisplay = new XamlToolboxControlItem(
                XamlControlType.DataDisplay,
                "Data display control",
                _DataDisplayControlDetailDescription,
                _DataDisplayControlDocumentationURI,
                _DataDisplayControlTextFormat,
                dataDisplayRepList);

            return controlHelperDataDisplay;
        }

        // ————————————————— DIAGRAM2 ———————————————————
        private static XamlToolboxControlItem CreateDiagramm2(clsCacheBase cache)
        {
            // A fixed choice list built anew by the lambda on each call; the chosen word (Line,
            // Bar or Pie) becomes ChartType through {0}.
            XamlToolboxInputReplacementItem diagram2Rep1 = new XamlToolboxInputReplacementItem(
                InputType.ComboboxSelection,
                0,
                "Chart type",
                "The type of the chart",
                () => new List<string> { "Line", "Bar", "Pie"});

            // This choice replaces {1}, which the format places in DKSName of its single
            // clsDiagramDataKonfig entry. More datakonfigs have to be added to the inserted
            // snippet.
            XamlToolboxInputReplacementItem diagram2Rep2 = new XamlToolboxInputReplacementItem(
                InputType.ComboboxSelection,
                1,
                "Datakonfig",
                "The datakonfig whose history value should be displayed",
                () => DKNameGenerator(cache));

            List<XamlToolboxInputReplacementItem> diagram2RepList = new List<XamlToolboxInputReplacementItem>
            {
                diagram2Rep1,
                diagram2Rep2,
            };

            XamlToolboxControlItem controlHelperDiagram = new XamlToolboxControlItem(
                XamlControlType.Diagram,
                "Diagramm",
                _Diagramm2DetailDescription,
                _Diagramm2DocumentationURI,
                _Diagramm2TextFormat,
                diagram2RepList);

            return controlHelperDiagram;
        }

        // ————————————————— DIAGRAM WITH STYLE ———————————————————
        private static XamlToolboxControlItem CreateDiagramm2WithStyle(clsCacheBase cache)
        {
            XamlToolboxInputReplacementItem diagram2WithStyleRep1 = new XamlToolboxInputReplacementItem(
                InputType.ComboboxSelection,
                0,
                "Chart type",
                "The type of the chart",
                () => new List<string> { "Line", "Bar", "Pie" });

            // Style keys and their descriptions share one list. The index-1 provider projects only
            // StyleKey, so its choices are simonDiagramm2.RegularSettings and
            // simonDiagramm2.MinimalSettings, while the same list also goes to the item as its
            // seventh argument.
            List<XamlControlStyleItem> diagram2WithStyleRep2StyleItemList = new List<XamlControlStyleItem>()
            {
                new("simonDiagramm2.RegularSettings","Diagram with black borders, all axes, mini menu and open legend (Base 0.9+)"),
                new("simonDiagramm2.MinimalSettings","Diagram without any borders, axes, mini menu or legend (Base 0.9+)"),
            };

            // The trailing true is passed only to the style inputs in this class (diagram, gauge
            // and label). The lambda captures the style list itself, so the provider and the item
            // refer to the same list instance.
            XamlToolboxInputReplacementItem diagram2WithStyleRep2 = new XamlToolboxInputReplacementItem(
                InputType.ComboboxSelection,
                1,
                "Style",
                "The style for the diagram",
                () => diagram2WithStyleRep2StyleItemList.Select(x => x.StyleKey).ToList(),
                true);

            // Fills {2}; the indices are one higher than in the plain diagram because Style takes
            // {1}.
            XamlToolboxInputReplacementItem diagram2WithStyleRep3 = new XamlToolboxInputReplacementItem(
                InputType.ComboboxSelection,
                2,
                "Datakonfig",
                "The datakonfig whose history value should be displayed",
                () => DKNameGenerator(cache));

            List<XamlToolboxInputReplacementItem> diagram2WithStyleRepList = new List<XamlToolboxInputReplacementItem>
            {
                diagram2WithStyleRep1,
                diagram2WithStyleRep2,
                diagram2WithStyleRep3,
            };

            // The styled format writes ChartType {0}, Style {1} and DKSName {2}, and omits the
            // colour, legend and axis attributes of the plain format. Description and
            // documentation address are the plain diagram's.
            XamlToolboxControlItem controlHelperDiagram2WithStyle = new XamlToolboxControlItem(
                XamlControlType.Diagram2WithStyle,
                "Diagramm (Style)",
                _Diagramm2DetailDescription,
                _Diagramm2DocumentationURI,
                _Diagramm2WithStyleTextFormat,
                diagram2WithStyleRepList,
                diagram2WithStyleRep2StyleItemList);

            return controlHelperDiagram2WithStyle;
        }

        // ————————————————— EXPORT ———————————————————
        private static XamlToolboxControlItem CreateExport(clsCacheBase cache)
        {
            Func<List<string>> dkNameProvider = () => DKNameGenerator(cache);
            XamlToolboxInputReplacementItem exportRep1 = new XamlToolboxInputReplacementItem(
                InputType.ComboboxSelection,
                0,
                "Datakonfig",
                "The datakonfig whose history value should be exported",
                dkNameProvider);

            List<XamlToolboxInputReplacementItem> exportRepList = new List<XamlToolboxInputReplacementItem>
            {
                exportRep1,
            };

            XamlToolboxControlItem controlHelperExport = new XamlToolboxControlItem(
                XamlControlType.Export,
                "Datakonfig value export",
                _ExportDetailDescription,
                _ExportDocumentationURI,
                _ExportTextFormat,
                exportRepList);

            return controlHelperExport;
        }

        // ————————————————— GAUGE ———————————————————
        private static XamlToolboxControlItem CreateGauge(clsCacheBase cache)
        {
            Func<List<string>> dkNameProvider = () => DKNameGenerator(cache);
            XamlToolboxInputReplacementItem gaugeRep1 = new XamlToolboxInputReplacementItem(
                InputType.ComboboxSelection,
                0,
                "Datakonfig",
                "The datakonfig whose value should be displayed",
                dkNameProvider);

            List<XamlToolboxInputReplacementItem> gaugeRepList = new List<XamlToolboxInputReplacementItem>
            {
                gaugeRep1,
            };

            XamlToolboxControlItem controlHelperGauge = new XamlToolboxControlItem(
                XamlControlType.Gauge,
                "Gauge",
                _GaugeDetailDescription,
                _GaugeDocumentationURI,
                _GaugeTextFormat,
                gaugeRepList);

            return controlHelperGauge;
        }

        // ————————————————— GAUGE (STYLE) ———————————————————
        private static XamlToolboxControlItem CreateGaugeWithStyle(clsCacheBase cache)
        {
            Func<List<string>> dkNameProvider = () => DKNameGenerator(cache);
            // The chosen datakonfig fills the {0} that interpolation left in
            // _GaugeWithStyleTextFormat.
            XamlToolboxInputReplacementItem gaugeWithStyleRep1 = new XamlToolboxInputReplacementItem(
                InputType.ComboboxSelection,
                0,
                "Datakonfig",
                "The datakonfig whose value should be displayed",
                dkNameProvider);

            // Two style keys; the provider below offers only the keys, and the full pairs travel
            // with the item.
            List<XamlControlStyleItem> gaugeWithStyleRep2StyleItemList = new List<XamlControlStyleItem>()
            {
                new("simonGauge.OnlyValue","Gauge control showing only the value (Base 0.9+)"),
                new("simonGauge.UnitAndLimits","Gauge control showing the value, unit and min/max limits (Base 0.9+)"),
            };

            XamlToolboxInputReplacementItem gaugeWithStyleRep2 = new XamlToolboxInputReplacementItem(
                InputType.ComboboxSelection,
                1,
                "Style",
                "The style that should be used",
                () => gaugeWithStyleRep2StyleItemList.Select(x => x.StyleKey).ToList(),
                true);

            List<XamlToolboxInputReplacementItem> gaugeWithStyleRepList = new List<XamlToolboxInputReplacementItem>
            {
                gaugeWithStyleRep1,
                gaugeWithStyleRep2,
            };

            // Reuses the plain gauge's description and documentation address, but with the styled
            // format and the style list as extra arguments.
            XamlToolboxControlItem controlHelperGaugeWithStyle = new XamlToolboxControlItem(
                XamlControlType.GaugeWithStyle,
                "Gauge (Style)",
                _GaugeDetailDescription,
                _GaugeDocumentationURI,
                _GaugeWithStyleTextFormat,
                gaugeWithStyleRepList,
                gaugeWithStyleRep2StyleItemList);

            return controlHelperGaugeWithStyle;
        }

        // ————————————————— IMAGE ———————————————————
        private static XamlToolboxControlItem CreateImage(clsCacheBase cache)
        {
            // Images are chosen from a list, never typed, so only names present in CachedImages at
            // call time can be picked.
            XamlToolboxInputReplacementItem imageRep1 = new XamlToolboxInputReplacementItem(
                InputType.ComboboxSelection,
                0,
                "Image",
                "The image that should be displayed",
                () => ImageNameGenerator(cache));

            List<XamlToolboxInputReplacementItem> imageRepList = new List<XamlToolboxInputReplacementItem>
            {
                imageRep1,
            };

            XamlToolboxControlItem controlHelperImage = new XamlToolboxControlItem(
                XamlControlType.Image,
                "Image",
                _ImageDetailDescription,
                _ImageDocumentationURI,
                _ImageTextFormat,
                imageRepList);

            return controlHelperImage;
        }

        // ————————————————— INCLUDE ———————————————————
        private static XamlToolboxControlItem CreateInclude(clsCacheBase cache)
        {
            Func<List<string>> schemaNameProvider = () => SchemaNameGenerator(cache);
            // The chosen schema fills IncludeSchema through {0}, drawn from the same sorted schema
            // names as the button and dashboard inputs.
            XamlToolboxInputReplacementItem includeRep1 = new XamlToolboxInputReplacementItem(
                InputType.ComboboxSelection,
                0,
                "Xaml schema",
                "The xaml schema that will be loaded",
                schemaNameProvider);

            List<XamlToolboxInputReplacementItem> includeRepList = new List<XamlToolboxInputReplacementItem>
            {
                includeRep1,
            };

            XamlToolboxControlItem controlHelperInclude = new XamlToolboxControlItem(
                XamlControlType.Include,
                "Include schema",
                _IncludeDetailDescription,
                _IncludeDocumentationURI,
                _IncludeTextFormat,
                includeRepList);

            return controlHelperInclude;
        }

        // ————————————————— JOG BUTTON ———————————————————
        private static XamlToolboxControlItem CreateJogButton(clsCacheBase cache)
        {
            Func<List<string>> dkNameProvider = () => DKNameGenerator(cache);
            XamlToolboxInputReplacementItem jogButtonRep1 = new XamlToolboxInputReplacementItem(
                InputType.ComboboxSelection,
                0,
                "Datakonfig",
                "The datakonfig whose value is changed",
                dkNameProvider);

            // Index 1 fills MouseDownValue and index 2 fills MouseUpValue; swapping these indices
            // would swap the pressed and released values in the snippet.
            XamlToolboxInputReplacementItem jogButtonRep2 = new XamlToolboxInputReplacementItem(
                InputType.TextInsert,
                1,
                "Mouse down value",
                "The value that is set as long as the mouse button is pressed");

            XamlToolboxInputReplacementItem jogButtonRep3 = new XamlToolboxInputReplacementItem(
                InputType.TextInsert,
                2,
                "Mouse up value",
                "The value that is set by default and after the mouse button is released again");

            List<XamlToolboxInputReplacementItem> jogButtonRepList = new List<XamlToolboxInputReplacementItem>
            {
                jogButtonRep1,
                jogButtonRep2,
                jogButtonRep3
            };

            XamlToolboxControlItem controlHelperJogButton = new XamlToolboxControlItem(
                XamlControlType.JogButton,
                "Datakonfig value setter (jog)",
                _JogButtonDetailDescription,
                _JogButtonDocumentationURI,
                _JogButtonTextFormat,
                jogButtonRepList);

            return controlHelperJogButton;
        }

        // ————————————————— LABEL ———————————————————
        private static XamlToolboxControlItem CreateLabel(clsCacheBase cache)
        {
            Func<List<string>> dkNameProvider = () => DKNameGenerator(cache);
            XamlToolboxInputReplacementItem labelRep1 = new XamlToolboxInputReplacementItem(
                InputType.ComboboxSelection,
                0,
                "Datakonfig",
                "The datakonfig whose value is displayed",
                dkNameProvider);

            // One delegate serves both visibility inputs. Because VisibilityValues builds a new
            // list on each get, each invocation still returns its own list.
            Func<List<string>> visibilityProvider = () => VisibilityValues;
            XamlToolboxInputReplacementItem labelRep2 = new XamlToolboxInputReplacementItem(
                InputType.ComboboxSelection,
                1,
                "Description visibility",
                "Visibility of the description data",
                visibilityProvider);

            XamlToolboxInputReplacementItem labelRep3 = new XamlToolboxInputReplacementItem(
                InputType.ComboboxSelection,
                2,
                "Unit visibility",
                "Visibility of the unit data",
                visibilityProvider);

            List<XamlToolboxInputReplacementItem> labelRepList = new List<XamlToolboxInputReplacementItem>
            {
                labelRep1,
                labelRep2,
                labelRep3,
            };

            XamlToolboxControlItem controlHelperLabel = new XamlToolboxControlItem(
                XamlControlType.Label,
                "Datakonfig label",
                _LabelDetailDescription,
                _LabelDocumentationURI,
                _LabelTextFormat,
                labelRepList);

            return controlHelperLabel;
        }

        // ————————————————— LABEL (WITH STYLES) ———————————————————
        private static XamlToolboxControlItem CreateLabelWithStyle(clsCacheBase cache)
        {
            Func<List<string>> dkNameProvider = () => DKNameGenerator(cache);
            XamlToolboxInputReplacementItem labelWithStylesRep1 = new XamlToolboxInputReplacementItem(
                InputType.ComboboxSelection,
                0,
                "Datakonfig",
                "The datakonfig whose value is displayed",
                dkNameProvider);

            // Four style keys. The description of each key stays with the item through the seventh
            // constructor argument and is not part of the choices.
            List<XamlControlStyleItem> labelWithStylesRep2StyleItemList = new List<XamlControlStyleItem>()
            {
                new("simonLabel.OnlyValue","Shows only the value of the datakonfig (Base 0.9+)"),
                new("simonLabel.ValueAndDescription","Shows the dk value, and its description (Base 0.9+)"),
                new("simonLabel.ValueAndUnit","Shows the dk value, and its unit (Base 0.9+)"),
                new("simonLabel.ValueDescriptionAndUnit","Shows the dk value, unit, and its description (Base 0.9+)"),
            };

            XamlToolboxInputReplacementItem labelWithStylesRep2 = new XamlToolboxInputReplacementItem(
                InputType.ComboboxSelection,
                1,
                "Style",
                "The style for the control",
                () => labelWithStylesRep2StyleItemList.Select(x => x.StyleKey).ToList(),
                true);

            List<XamlToolboxInputReplacementItem> labelWithStylesRepList = new List<XamlToolboxInputReplacementItem>
            {
                labelWithStylesRep1,
                labelWithStylesRep2,
            };

            // _LabelWithStylesTextFormat writes only TargetDataKonfig {0} and Style {1}. The
            // bindings and visibility attributes of the plain label are absent, while the
            // description and documentation address are shared.
            XamlToolboxControlItem controlHelperLabelWithStyle = new XamlToolboxControlItem(
                XamlControlType.LabelWithStyles,
                "Datakonfig label (Style)",
                _LabelDetailDescription,
                _LabelDocumentationURI,
                _LabelWithStylesTextFormat,
                labelWithStylesRepList,
                labelWithStylesRep2StyleItemList);

            return controlHelperLabelWithStyle;
        }

        // ————————————————— LIST ———————————————————
        private static XamlToolboxControlItem CreateList(clsCacheBase cache)
        {
            Func<List<string>> dkNameProvider = () => DKNameGenerator(cache);
            XamlToolboxInputReplacementItem listRep1 = new XamlToolboxInputReplacementItem(
                InputType.ComboboxSelection,
                0,
                "Datakonfig",
                "The datakonfig whose property values are displayed",
                dkNameProvider);

            // The column names fill ColumnNames ({0} takes the datakonfig), with names
            // separated by "|".
            XamlToolboxInputReplacementItem listRep2 = new XamlToolboxInputReplacementItem(
                InputType.TextInsert,
                1,
                "Column names",
                "The names of the properties that should be displayed in the list, separated by a \"|\" character");

            List<XamlToolboxInputReplacementItem> listRepList = new List<XamlToolboxInputReplacementItem>()
            {
                listRep1,
                listRep2,
            };

            // The format's two placeholders match the two inputs, so both TargetDataKonfigs and
            // ColumnNames are always written, even when left empty.
            XamlToolboxControlItem controlHelperList = new XamlToolboxControlItem(
                XamlControlType.List,
                "Datakonfig property list",
                _ListDetailDescription,
                _ListDocumentationURI,
                _ListTextFormat,
                listRepList);

            return controlHelperList;
        }

        // ————————————————— PASSWORD CHANGE ———————————————————
        private static XamlToolboxControlItem CreatePasswordChange(clsCacheBase cache)
        {
            // The description says the user name may be left empty; an empty entry produces
            // Username="".
            XamlToolboxInputReplacementItem passwordChangeRep1 = new XamlToolboxInputReplacementItem(
                InputType.TextInsert,
                0,
                "User name",
                "The name of the user whose password will be changed. Can be left empty.");

            List<XamlToolboxInputReplacementItem> passwordChangeRepList = new List<XamlToolboxInputReplacementItem>()
            {
                passwordChangeRep1,
            };

            XamlToolboxControlItem controlHelperPasswordChange = new XamlToolboxControlItem(
                XamlControlType.PasswordChange,
                "Password change",
                _PasswordChangeDetailDescription,
                _PasswordChangeDocumentationURI,
                _PasswordChangeTextFormat,
                passwordChangeRepList);

            return controlHelperPasswordChange;
        }

        // ————————————————— HORIZONTAL SLIDER ———————————————————
        private static XamlToolboxControlItem CreateSliderHorizontal(clsCacheBase cache)
        {
            Func<List<string>> dkNameProvider = () => DKNameGenerator(cache);
            // Index 0 fills TargetDataKonfigs. The min and max inputs that follow are typed and
            // inserted without any check that min is below max.
            XamlToolboxInputReplacementItem horizontalSliderRep1 = new XamlToolboxInputReplacementItem(
                InputType.ComboboxSelection,
                0,
                "Datakonfig",
                "The datakonfig whose value should be used",
                dkNameProvider);

            XamlToolboxInputReplacementItem horizontalSliderRep2 = new XamlToolboxInputReplacementItem(
                InputType.TextInsert,
                1,
                "MinValue",
                "The smallest possible slider value");

            XamlToolboxInputReplacementItem horizontalSliderRep3 = new XamlToolboxInputReplacementItem(
                InputType.TextInsert,
                2,
                "MaxValue",
                "The largest possible slider value");

            List<XamlToolboxInputReplacementItem> horizontalSliderRepList = new List<XamlToolboxInputReplacementItem>()
            {
                horizontalSliderRep1,
                horizontalSliderRep2,
                horizontalSliderRep3
            };

            XamlToolboxControlItem controlHelperHorizontalSlider = new XamlToolboxControlItem(
                XamlControlType.HorizontalSlider,
                "Slider (Horizontal)",
                _HSliderTDetailDescription,
                _HSliderDocumentationURI,
                _HSliderTextFormat,
                horizontalSliderRepList);

            return controlHelperHorizontalSlider;
        }

        // ————————————————— VERTICAL SLIDER ———————————————————
        private static XamlToolboxControlItem CreateSliderVertical(clsCacheBase cache)
        {
            Func<List<string>> dkNameProvider = () => DKNameGenerator(cache);
            // Mirrors the horizontal slider input by input; only the control type, display name
            // and format differ.
            XamlToolboxInputReplacementItem verticalSliderRep1 = new XamlToolboxInputReplacementItem(
                InputType.ComboboxSelection,
                0,
                "Datakonfig",
                "The datakonfig whose value should be used",
                dkNameProvider);

            XamlToolboxInputReplacementItem verticalSliderRep2 = new XamlToolboxInputReplacementItem(
                InputType.TextInsert,
                1,
                "MinValue",
                "The smallest possible slider value");

            XamlToolboxInputReplacementItem verticalSliderRep3 = new XamlToolboxInputReplacementItem(
                InputType.TextInsert,
                2,
                "MaxValue",
                "The largest possible slider value");

            List<XamlToolboxInputReplacementItem> verticalSliderRepList = new List<XamlToolboxInputReplacementItem>()
            {
                verticalSliderRep1,
                verticalSliderRep2,
                verticalSliderRep3
            };

            XamlToolboxControlItem controlHelperVerticalSlider = new XamlToolboxControlItem(
                XamlControlType.VerticalSlider,
                "Slider (Vertical)",
                _VSliderTDetailDescription,
                _VSliderDocumentationURI,
                _VSliderTextFormat,
                verticalSliderRepList);

            return controlHelperVerticalSlider;
        }

        // ————————————————— HORIZONTAL RANGE SLIDER ———————————————————
        private static XamlToolboxControlItem CreateRangeSliderHorizontal(clsCacheBase cache)
        {
            Func<List<string>> dkNameProvider = () => DKNameGenerator(cache);
            XamlToolboxInputReplacementItem horizontalRangeSliderRep1 = new XamlToolboxInputReplacementItem(
                InputType.ComboboxSelection,
                0,
                "Start datakonfig",
                "The datakonfig for the left side of the range slider",
                dkNameProvider);

            // Start and end use the same delegate instance. Both ends may be given the same name,
            // since nothing here compares them.
            XamlToolboxInputReplacementItem horizontalRangeSliderRep2 = new XamlToolboxInputReplacementItem(
                InputType.ComboboxSelection,
                1,
                "End datakonfig",
                "The datakonfig for the right side of the range slider",
                dkNameProvider);
            // Indices 2 and 3 are the bounds, after the two datakonfigs, matching MinValue {2} and
            // MaxValue {3} in the range formats.
            XamlToolboxInputReplacementItem horizontalRangeSliderRep3 = new XamlToolboxInputReplacementItem(
                InputType.TextInsert,
                2,
                "MinValue",
                "The smallest possible slider value");

            XamlToolboxInputReplacementItem horizontalRangeSliderRep4 = new XamlToolboxInputReplacementItem(
                InputType.TextInsert,
                3,
                "MaxValue",
                "The largest possible slider value");

            List<XamlToolboxInputReplacementItem> horizontalRangeSliderRepList = new List<XamlToolboxInputReplacementItem>()
            {
                horizontalRangeSliderRep1,
                horizontalRangeSliderRep2,
                horizontalRangeSliderRep3,
                horizontalRangeSliderRep4
            };

            XamlToolboxControlItem controlHelperHorizontalRangeSlider = new XamlToolboxControlItem(
                XamlControlType.RangeSliderHorizontal,
                "Range Slider (Horizontal)",
                _HRangeSliderTDetailDescription,
                _HRangeSliderDocumentationURI,
                _HRangeSliderTextFormat,
                horizontalRangeSliderRepList);

            return controlHelperHorizontalRangeSlider;
        }

        // ————————————————— VERTICAL RANGE SLIDER ———————————————————
        private static XamlToolboxControlItem CreateRangeSliderVertical(clsCacheBase cache)
        {
            Func<List<string>> dkNameProvider = () => DKNameGenerator(cache);
            XamlToolboxInputReplacementItem verticalRangeSliderRep1 = new XamlToolboxInputReplacementItem(
                InputType.ComboboxSelection,
                0,
                "Start datakonfig",
                "The datakonfig for the bottom side of the range slider",
                dkNameProvider);

            // Same layout as the horizontal range slider, but the descriptions name the bottom and
            // top ends.
            XamlToolboxInputReplacementItem verticalRangeSliderRep2 = new XamlToolboxInputReplacementItem(
                InputType.ComboboxSelection,
                1,
                "End datakonfig",
                "The datakonfig for the top side of the range slider",
                dkNameProvider);
            XamlToolboxInputReplacementItem verticalRangeSliderRep3 = new XamlToolboxInputReplacementItem(
                InputType.TextInsert,
                2,
                "MinValue",
                "The smallest possible slider value");

            XamlToolboxInputReplacementItem verticalRangeSliderRep4 = new XamlToolboxInputReplacementItem(
                InputType.TextInsert,
                3,
                "MaxValue",
                "The largest possible slider value");

            List<XamlToolboxInputReplacementItem> verticalRangeSliderRepList = new List<XamlToolboxInputReplacementItem>()
            {
                verticalRangeSliderRep1,
                verticalRangeSliderRep2,
                verticalRangeSliderRep3,
                verticalRangeSliderRep4
            };

            XamlToolboxControlItem controlHelperVerticalRangeSlider = new XamlToolboxControlItem(
                XamlControlType.RangeSliderVertical,
                "Range Slider (Vertical)",
                _VRangeSliderTDetailDescription,
                _VRangeSliderDocumentationURI,
                _VRangeSliderTextFormat,
                verticalRangeSliderRepList);

            return controlHelperVerticalRangeSlider;
        }

        // ————————————————— REFRESH XAML ———————————————————
        private static XamlToolboxControlItem CreateRefreshXAML(clsCacheBase cache)
        {
            Func<List<string>> dkNameProvider = () => DKNameGenerator(cache);
            // The chosen datakonfig fills the DataKonfig attribute. The snippet then binds
            // RealXAML to that datakonfig's LastValue.
            XamlToolboxInputReplacementItem refreshXamlRep1 = new XamlToolboxInputReplacementItem(
                InputType.ComboboxSelection,
                0,
                "Datakonfig",
                "The datakonfig that contains the xaml text",
                dkNameProvider);

            List<XamlToolboxInputReplacementItem> refreshXamlRepList = new List<XamlToolboxInputReplacementItem>()
            {
                refreshXamlRep1,
            };

            XamlToolboxControlItem controlHelperRefreshXAML = new XamlToolboxControlItem(
                XamlControlType.RefreshXAML,
                "RefreshXAML",
                _RefreshXAMLDetailDescription,
                _RefreshXAMLDocumentationURI,
                _RefreshXAMLTextFormat,
                refreshXamlRepList);

            return controlHelperRefreshXAML;
        }

        // ————————————————— TEXT CONTROL ———————————————————
        private static XamlToolboxControlItem CreateTextControl(clsCacheBase cache)
        {
            Func<List<string>> dkNameProvider = () => DKNameGenerator(cache);
            XamlToolboxInputReplacementItem textControlRep1 = new XamlToolboxInputReplacementItem(
                InputType.ComboboxSelection,
                0,
                "Datakonfig",
                "The datakonfig whose property values are displayed",
                dkNameProvider);

            // A fixed two-word choice, edit or new, built anew by its lambda on every call, that
            // fills Typ through {1}.
            XamlToolboxInputReplacementItem textControlRep2 = new XamlToolboxInputReplacementItem(
                InputType.ComboboxSelection,
                1,
                "Edit type",
                "Edit allows to edit the existing value, new will always overwrite the existing value",
                () => new List<string> {"edit","new"});

            // The only BooleanSelection input in this class. It fills MultiLine through {2}, with
            // no provider passed.
            XamlToolboxInputReplacementItem textControlRep3 = new XamlToolboxInputReplacementItem(
                InputType.BooleanSelection,
                2,
                "Allow multiline",
                "If set, allows the string to be multiline");

            List<XamlToolboxInputReplacementItem> textControlRepList = new List<XamlToolboxInputReplacementItem>()
            {
                textControlRep1,
                textControlRep2,
                textControlRep3,
            };

            XamlToolboxControlItem controlHelperTextControl = new XamlToolboxControlItem(
                XamlControlType.Text,
                "Datakonfig text input",
                _TextControlDetailDescription,
                _TextControlDocumentationURI,
                _TextControlTextFormat,
                textControlRepList);

            return controlHelperTextControl;
        }

        // ————————————————— TIMEOUT CONTROL ———————————————————
        private static XamlToolboxControlItem CreateTimeoutControl(clsCacheBase cache)
        {
            Func<List<string>> schemaNameProvider = () => SchemaNameGenerator(cache);
            // The chosen schema becomes ResetSchemaName. TargetGrid stays empty in the format
            // because no input targets it.
            XamlToolboxInputReplacementItem timeoutControlRep1 = new XamlToolboxInputReplacementItem(
                InputType.ComboboxSelection,
                0,
                "Xaml schema",
                "The xaml schema that will be loaded",
                schemaNameProvider);

            List<XamlToolboxInputReplacementItem> timoutControlRepList = new List<XamlToolboxInputReplacementItem>()
            {
                timeoutControlRep1,
            };

            XamlToolboxControlItem controlHelperTimeoutControl = new XamlToolboxControlItem(
                XamlControlType.Timeout,
                "Timeout/Reset schema control",
                _TimeoutControlDetailDescription,
                _TimeoutControlDocumentationURI,
                _TimeoutControlTextFormat,
                timoutControlRepList);

            return controlHelperTimeoutControl;
        }

        // ————————————————— VALUE LIST ———————————————————
        private static XamlToolboxControlItem CreateValueList(clsCacheBase cache)
        {
            Func<List<string>> dkNameProvider = () => DKNameGenerator(cache);
            XamlToolboxInputReplacementItem valueListRep1 = new XamlToolboxInputReplacementItem(
                InputType.ComboboxSelection,
                0,
                "Datakonfig",
                "The datakonfig whose values are displayed",
                dkNameProvider);

            // Typed as free text; the 1-999 range is only shown in the description and is not
            // checked in this class.
            XamlToolboxInputReplacementItem valueListRep2 = new XamlToolboxInputReplacementItem(
                InputType.TextInsert,
                1,
                "Number of last values",
                "Set the number of last values that should be displayed. The value has to be within the range of 1-999 (both inclusive).");

            List<XamlToolboxInputReplacementItem> valueListRepList = new List<XamlToolboxInputReplacementItem>()
            {
                valueListRep1,
                valueListRep2
            };

            XamlToolboxControlItem controlHelperValueList = new XamlToolboxControlItem(
                XamlControlType.ValueList,
                "Datakonfig value list",
                _ValueListDetailDescription,
                _ValueListDocumentationURI,
                _ValueListTextFormat,
                valueListRepList);

            return controlHelperValueList;
        }

        // ————————————————— ZOOM ———————————————————
        private static XamlToolboxControlItem CreateZoom(clsCacheBase cache)
        {
            // The cast gives the null a type, so the compiler can pick the constructor overload
            // whose sixth parameter is the replacement list. With no placeholders in
            // _ZoomTextFormat, there is nothing to replace.
            XamlToolboxControlItem controlHelperZoom = new XamlToolboxControlItem(
                XamlControlType.ZoomBox,
                "Zoom and Pan",
                _ZoomDetailDescription,
                _ZoomDocumentationURI,
                _ZoomTextFormat,
                (List<XamlToolboxInputReplacementItem>)null);

            return controlHelperZoom;
        }

        #endregion
    }
}
