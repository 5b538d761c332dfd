/*
 * Builds a single bottom-docked results bar for Revit as a WPF page, registers it as a dockable
 * pane and fills it with one of ten sections of indicators, combo boxes and buttons, which the
 * arrow buttons or the mouse wheel cycle through. All sections write into the same BarItems panel.
 * Showing a section clears that panel, lets the section rebuild its items, appends a trailing
 * marker and stretches the spacers into the free width. Pushed parameter values arrive through
 * UpdateParameters and are offered to the sections in list order until one accepts them, while
 * combo box selections pull values from Aw_Application.AW_transfer_class instead. Create must run
 * first, since every static entry point returns early while no instance exists, and nothing is
 * built until ToggleDisplay, SetVisible or UpdateInternalVisibilty has cached the pane; commands
 * and wheel paging also wait until UpdateAvailability has cached an available state.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Shapes;
using Autodesk.Revit.UI;
using Xceed.Wpf.AvalonDock;
using Xceed.Wpf.AvalonDock.Layout;

namespace teldavik
{
    public partial class AWBar : Page, IDockablePaneProvider
    {
        // Static instance of the bar. There can be exactly one per session.
        private static AWBar _instance;

        // DockablePane of the bar.
        private static DockablePane _dockable_pane_result_bar;

        /// <summary>
        /// Colors handed to the indicators' AddThresholdColor chains. AW_BAR_COLOR is the base
        /// color of most of them; the lime, yellow and orange ones appear only in the five-band
        /// share indicator of ZonePlanBarSection, and red is also the base color of ZoneBar
        /// indicators 3 and 4.
        /// </summary>
        private static readonly Color AW_BAR_COLOR = Color.FromRgb(118, 204, 20);
        private static readonly Color AW_BAR_RED_COLOR = Color.FromRgb(255, 65, 65);
        private static readonly Color AW_BAR_YELLOW_COLOR = Color.FromRgb(255, 255, 40);
        private static readonly Color AW_BAR_ORANGE_COLOR = Color.FromRgb(255, 144, 25);
        private static readonly Color AW_BAR_LIME_COLOR = Color.FromRgb(202, 238, 54);

        /// <summary>
        /// Static, so it spans the whole process: the first SetupDockablePane call sets it, and
        /// every later call returns without touching the provider data it was given.
        /// </summary>
        private static bool _is_ready = false;

        /// <summary>
        /// Index into _bar_sections of the section currently in BarItems. The previous and next
        /// handlers wrap it around the list ends, while RefreshCurrentSection and
        /// LayoutCurrentSection clamp it into range before indexing.
        /// </summary>
        private int currentlyDisplayedParameterIndex = 0;

        /// <summary>
        /// Cached result of IsAvailable, written only by UpdateAvailability when the result
        /// changes. RunCommand and the mouse wheel handler read this cached value rather than
        /// calling IsAvailable, so both stay inactive until UpdateAvailability has run once and
        /// found the bar available.
        /// </summary>
        private static bool _fit_content_availability = false;

        // Only every second mouse wheel event switches the displayed section.
        private bool _page_scrolled_preemptive = false;

        // The panel is shown when "_is_internally_visible == true". This flag only controls the
        // internal visibility of the panel. The plugin can be closed and opened independetly from it.
        private bool _is_internally_visible = false;

        /// <summary>
        /// The sections in display order. The arrow buttons and the mouse wheel step through this
        /// list by index, so reordering it changes both the paging order and which section shows
        /// first.
        /// </summary>
        private List<BarSection> _bar_sections;

        /// <summary>
        /// Shared controls created once in the constructor. Every section's BuildItems re-adds
        /// these same instances after Refresh has cleared the panel, which works because only one
        /// section's items are in BarItems at any time and a WPF element can have only one parent.
        /// </summary>
        private AWBarButton _btn_aw_pause;
        private AWBarButton _btn_aw_play;
        private AWBarButton _btn_aw_next;
        private AWBarButton _btn_aw_prev;
        /// <summary>
        /// Set to null in the constructor, so GetEditItemButton returns null and the AWBarButton
        /// overload of _addShortcutButtonToBar adds nothing for it.
        /// </summary>
        private AWBarButton _btn_aw_edit_item;

        /// <summary>
        /// Base for one page of the bar. A section owns its indicators for its whole lifetime but
        /// not the panel: every section writes into the parent's BarItems, and Refresh wipes
        /// whatever another section left there before BuildItems adds this section's controls in
        /// left-to-right order. Subclasses override TryUpdateIndicator to filter or reroute
        /// incoming values.
        /// </summary>
        private abstract class BarSection
        {
            private AWBar _parent_bar;
            /// <summary>
            /// Refers to the parent's BarItems panel, which all sections share.
            /// </summary>
            private StackPanel _section_panel;
            /// <summary>
            /// Indicators searched by the base TryUpdateIndicator; only indicators passed through
            /// AddIndicator end up here.
            /// </summary>
            private List<AWBarIndicator> _indicators;
            /// <summary>
            /// Rebuilt on each Refresh, so it holds only the spacers currently in the panel.
            /// </summary>
            private List<AWBarSpacer> _spacers;
            /// <summary>
            /// Zero-width marker that Refresh appends after all items; its position tells
            /// LayoutSpacers where the content ends.
            /// </summary>
            private Rectangle _spacing_rectangle;

            /// <summary>
            /// Adds this section's controls to the panel in display order. Refresh calls it after
            /// clearing the panel and before appending the trailing marker.
            /// </summary>
            protected abstract void BuildItems();

            /// <summary>
            /// Requires a parent whose InitializeComponent has already run, because BarItems is
            /// read here; AWBar's constructor creates the sections only after that call.
            /// </summary>
            protected BarSection(AWBar parent_bar)
            {
                if (parent_bar == null)
                {
                    throw new ArgumentException("Invalid AWBarSection class contructor call!", "AWCommon.cs");
                }

                _parent_bar = parent_bar;
                _indicators = new List<AWBarIndicator>();
                _spacers = new List<AWBarSpacer>();
                _spacing_rectangle = new Rectangle { Width = 0.0 };
                _section_panel = _parent_bar.BarItems;
            }

            protected List<AWBarIndicator> Indicators => _indicators;

            /// <summary>
            /// Registers an indicator once and returns it, so constructors can create, register and
            /// assign in one expression. Sections that skip this call keep indicators that the base
            /// TryUpdateIndicator never sees.
            /// </summary>
            protected AWBarIndicator AddIndicator(AWBarIndicator indicator)
            {
                if (_indicators.Contains(indicator) == false)
                {
                    _indicators.Add(indicator);
                }

                return indicator;
            }

            /// <summary>
            /// Offers the value to each registered indicator in registration order and stops at the
            /// first whose update returns true. unique_id is ignored here, and overriding sections
            /// use it to filter. With no registered indicator, or none accepting, the result is
            /// false, which lets UpdateParameters try the next section.
            /// </summary>
            public virtual bool TryUpdateIndicator(string parameter_name, string value, string unique_id)
            {
                foreach (AWBarIndicator indicator_element in _indicators)
                {
                    if (indicator_element.update(parameter_name, value) == true)
                    {
                        return true;
                    }
                }

                return false;
            }

            /// <summary>
            /// Order matters. Old spacers are forgotten first so that LayoutSpacers sizes only the
            /// ones this build adds, the panel is emptied so the shared buttons can be re-parented,
            /// and the marker goes in last so that it sits after every item when the free width is
            /// measured.
            /// </summary>
            public void Refresh()
            {
                _spacers.Clear();
                _section_panel.Children.Clear();
                BuildItems();
                _section_panel.Children.Add(_spacing_rectangle);
                LayoutSpacers();
            }

            /// <summary>
            /// Spreads the bar's leftover width over the spacers. The panel is laid out
            /// synchronously so the marker's position is current; free width is the bar's
            /// ActualWidth minus the marker's X plus 16. Example: a 1200-wide bar with the marker
            /// at 900 leaves 1200 - 916 = 284, which is passed with the flexible count to every
            /// spacer.
            /// </summary>
            public void LayoutSpacers()
            {
                int flexible_count = 0;
                foreach (AWBarSpacer spacer in _spacers)
                {
                    // Only spacers that use a line count as flexible; the other spacers still
                    // receive the width and the count below.
                    if (spacer.getUseLine() == true)
                    {
                        flexible_count++;
                    }
                }

                // Forces a layout pass so that the children just added by BuildItems have been
                // arranged before the marker's position is read.
                _section_panel.UpdateLayout();
                // The 16 pixels to the right of the marker are reserved and are taken off the free
                // width.
                Point offset = _spacing_rectangle.TranslatePoint(new Point(16.0, 0.0), _parent_bar);
                double width = _parent_bar.ActualWidth - offset.X;
                // Nothing is resized when the content already fills the bar or no spacer is
                // flexible; the spacers then keep their current size.
                if (width <= 0.0 || flexible_count == 0)
                {
                    return;
                }

                foreach (AWBarSpacer spacer in _spacers)
                {
                    spacer.UpdateSize(width, flexible_count);
                }
            }

            /// <summary>
            /// Adds an indicator's visible parts: its stack label, or its stack pair when the label
            /// is null, then its icon if it has one. A null or invalid indicator adds nothing, not
            /// even the spacer. With add_tab_stub set, show_ignored_state and tab_index become
            /// AddSpacer's allow_line_spacer and line_height, so the default tab_index of 0 gives a
            /// height of 0 instead of AddSpacer's 40.
            /// </summary>
            protected void _addShortcutButtonToBar(AWBarIndicator shortcut, bool add_tab_stub = false, bool show_ignored_state = false, int tab_index = 0)
            {
                if (shortcut == null || shortcut.isValid() == false)
                {
                    return;
                }

                if (shortcut.addStackLabel() != null)
                {
                    _section_panel.Children.Add(shortcut.addStackLabel());
                }
                else if (shortcut.addStackPair() != null)
                {
                    _section_panel.Children.Add(shortcut.addStackPair());
                }

                if (shortcut.GetIcon() != null)
                {
                    _section_panel.Children.Add(shortcut.GetIcon());
                }

                if (add_tab_stub == true)
                {
                    AddSpacer(show_ignored_state, tab_index);
                }
            }

            /// <summary>
            /// Same pattern for buttons: the panel takes precedence over the bare image. A null
            /// button, as the edit-item button is, returns before any spacer is added.
            /// </summary>
            protected void _addShortcutButtonToBar(AWBarButton shortcut, bool add_tab_stub = false, bool show_ignored_state = false, int tab_index = 0)
            {
                if (shortcut == null || shortcut.isValid() == false)
                {
                    return;
                }

                if (shortcut.GetPanel() != null)
                {
                    _section_panel.Children.Add(shortcut.GetPanel());
                }
                else if (shortcut.GetImage() != null)
                {
                    _section_panel.Children.Add(shortcut.GetImage());
                }

                if (add_tab_stub == true)
                {
                    AddSpacer(show_ignored_state, tab_index);
                }
            }

            /// <summary>
            /// Combo boxes add only the underlying ComboBox control, plus the optional spacer.
            /// </summary>
            protected void _addShortcutButtonToBar(AWBarComboBox shortcut, bool add_tab_stub = false, bool show_ignored_state = false, int tab_index = 0)
            {
                if (shortcut == null || shortcut.isValid() == false)
                {
                    return;
                }

                if (shortcut.getComboBox() != null)
                {
                    _section_panel.Children.Add(shortcut.getComboBox());
                }

                if (add_tab_stub == true)
                {
                    AddSpacer(show_ignored_state, tab_index);
                }
            }

            /// <summary>
            /// Used for the title TextBlocks. Only null is rejected, because plain elements have no
            /// validity check.
            /// </summary>
            protected void _addShortcutButtonToBar(UIElement shortcut, bool add_tab_stub = false, bool show_ignored_state = false, int tab_index = 0)
            {
                if (shortcut == null)
                {
                    return;
                }

                _section_panel.Children.Add(shortcut);

                if (add_tab_stub == true)
                {
                    AddSpacer(show_ignored_state, tab_index);
                }
            }

            /// <summary>
            /// Each spacer is recorded in _spacers, so LayoutSpacers can resize it later, and is
            /// placed in the panel at the current end of the row.
            /// </summary>
            protected void AddSpacer(bool allow_line_spacer = false, double line_height = 40)
            {
                var spacer = new AWBarSpacer(allow_line_spacer, line_height);
                _spacers.Add(spacer);
                _section_panel.Children.Add(spacer.getRectangle());
            }
        }

        /// <summary>
        /// Section with eight indicators and no zone filter. Every pushed parameter reaches it
        /// through the base TryUpdateIndicator.
        /// </summary>
        private class TimeBarSection : BarSection
        {
            private TextBlock _title_label;
            private AWBarIndicator _indicator_1;
            private AWBarIndicator _indicator_2;
            private AWBarIndicator _indicator_3;
            private AWBarIndicator _indicator_4;
            private AWBarIndicator _indicator_5;
            private AWBarIndicator _indicator_6;
            private AWBarIndicator _indicator_7;
            private AWBarIndicator _indicator_8;

            public TimeBarSection(AWBar parent_bar) : base(parent_bar)
            {
                _title_label = AWControlFactory.createLabel(Properties.Resources.TimeBarTitle, AWControlFactory.getTitleStyle(), "", null, 8, 16, 10);

                _indicator_1 = AddIndicator(new AWBarIndicator(StringLookup.Lookup("", 63288), null, null, "", null, Properties.Resources.TimeBarTooltip1)
                    .setParameterName(StringLookup.Lookup("", 60744)).SetDecimals(1, true).AddThresholdColor(AW_BAR_COLOR).AddThresholdColor(0.799f, Colors.Transparent));
                _indicator_2 = AddIndicator(new AWBarIndicator(StringLookup.Lookup("", 61921), new RoutedEventHandler(_runIndicatorCommand), null, null, null, Properties.Resources.TimeBarTooltip2));
                _indicator_3 = AddIndicator(new AWBarIndicator("", null, null, Properties.Resources.TimeBarUnit3, null, Properties.Resources.TimeBarTooltip3)
                    .setParameterName(StringLookup.Lookup("", 63223)).AddThresholdColor(AW_BAR_COLOR).AddThresholdColor(1f, Colors.Transparent).setShowBar(false));
                _indicator_4 = AddIndicator(new AWBarIndicator(StringLookup.Lookup("", 62879), null, Properties.Resources.TimeBarCaption4, "", StringLookup.Lookup("", 59372), Properties.Resources.TimeBarTooltip4)
                    .setParameterName(StringLookup.Lookup("", 57914)).setMaxValue(100.0));
                // Indicators 5 to 8 copy the style of indicator 4's stack pair, so indicator 4
                // must be built before them.
                _indicator_5 = AddIndicator(new AWBarIndicator(_indicator_4.addStackPair().Style, null, Properties.Resources.TimeBarCaption5, "", StringLookup.Lookup("", 59372), Properties.Resources.TimeBarTooltip5)
                    .setParameterName(StringLookup.Lookup("", 59201)).setMaxValue(100.0));
                _indicator_6 = AddIndicator(new AWBarIndicator(_indicator_4.addStackPair().Style, null, Properties.Resources.TimeBarCaption6, "", StringLookup.Lookup("", 59372), Properties.Resources.TimeBarTooltip6)
                    .setParameterName(StringLookup.Lookup("", 61860)).setMaxValue(100.0));
                _indicator_7 = AddIndicator(new AWBarIndicator(_indicator_4.addStackPair().Style, null, Properties.Resources.TimeBarCaption7, "", StringLookup.Lookup("", 59372), Properties.Resources.TimeBarTooltip7)
                    .setParameterName(StringLookup.Lookup("", 63702)).setMaxValue(100.0));
                _indicator_8 = AddIndicator(new AWBarIndicator(_indicator_4.addStackPair().Style, null, Properties.Resources.TimeBarCaption8, "", StringLookup.Lookup("", 59372), Properties.Resources.TimeBarTooltip8)
                    .setParameterName(StringLookup.Lookup("", 60778)).setMaxValue(100.0));
            }

            /// <summary>
            /// The call order here is the on-screen order: play, then pause with a line spacer of
            /// height 10, the title, each indicator followed by a spacer, and finally the
            /// navigation buttons without spacers.
            /// </summary>
            protected override void BuildItems()
            {
                _addShortcutButtonToBar(GetPlayButton());
                _addShortcutButtonToBar(GetPauseButton(), true, true, 10);
                _addShortcutButtonToBar(_title_label, true);

                _addShortcutButtonToBar(_indicator_1, true);
                _addShortcutButtonToBar(_indicator_2, true);
                _addShortcutButtonToBar(_indicator_3, true);
                _addShortcutButtonToBar(_indicator_4, true);
                _addShortcutButtonToBar(_indicator_5, true);
                _addShortcutButtonToBar(_indicator_6, true);
                _addShortcutButtonToBar(_indicator_7, true);
                _addShortcutButtonToBar(_indicator_8, true);

                _addShortcutButtonToBar(GetNextButton());
                _addShortcutButtonToBar(GetPreviousButton());
                _addShortcutButtonToBar(GetEditItemButton());
            }

            /// <summary>
            /// Like every section command, this goes through RunCommand and is dropped while the
            /// bar is unavailable.
            /// </summary>
            private void _runIndicatorCommand(object sender, RoutedEventArgs e)
            {
                RunCommand(StringLookup.Lookup("", 59364));
            }
        }

        /// <summary>
        /// Section of four indicators, each with a base color and one threshold color. It accepts
        /// values for any zone id because it keeps the base TryUpdateIndicator.
        /// </summary>
        private class ZoneBarSection : BarSection
        {
            private TextBlock _title_label;
            private AWBarIndicator _indicator_1;
            private AWBarIndicator _indicator_2;
            private AWBarIndicator _indicator_3;
            private AWBarIndicator _indicator_4;

            public ZoneBarSection(AWBar parent_bar) : base(parent_bar)
            {
                _title_label = AWControlFactory.createLabel(Properties.Resources.ZoneBarTitle, AWControlFactory.getTitleStyle(), "", null, 0, 16, 10);

                _indicator_1 = AddIndicator(new AWBarIndicator("", new RoutedEventHandler(_runFirstCommand), StringLookup.Lookup("", 58548), "", StringLookup.Lookup("", 59454), Properties.Resources.ZoneBarTooltip1)
                    .setParameterName(StringLookup.Lookup("", 59598)).AddThresholdColor(AW_BAR_COLOR).AddThresholdColor(0.28f, AW_BAR_RED_COLOR));
                _indicator_2 = AddIndicator(new AWBarIndicator(StringLookup.Lookup("", 59144), new RoutedEventHandler(_runSecondCommand), null, "", StringLookup.Lookup("", 59347), Properties.Resources.ZoneBarTooltip2)
                    .setParameterName(StringLookup.Lookup("", 58964)).SetDecimals(2, true).AddThresholdColor(AW_BAR_COLOR).AddThresholdColor(0.6f, AW_BAR_RED_COLOR));
                _indicator_3 = AddIndicator(new AWBarIndicator("", null, Properties.Resources.ZoneBarCaption3, StringLookup.Lookup("", 57773), StringLookup.Lookup("", 61685), Properties.Resources.ZoneBarTooltip3)
                    .setParameterName(StringLookup.Lookup("", 61604)).AddThresholdColor(AW_BAR_RED_COLOR).AddThresholdColor(16.67f, AW_BAR_COLOR));
                _indicator_4 = AddIndicator(new AWBarIndicator("", null, Properties.Resources.ZoneBarCaption4, StringLookup.Lookup("", 57773), StringLookup.Lookup("", 61685), Properties.Resources.ZoneBarTooltip4)
                    .setParameterName(StringLookup.Lookup("", 58758)).AddThresholdColor(AW_BAR_RED_COLOR).AddThresholdColor(33.33f, AW_BAR_COLOR));
            }

            /// <summary>
            /// Same layout pattern as the time section, with four indicators between the title and
            /// the navigation buttons.
            /// </summary>
            protected override void BuildItems()
            {
                _addShortcutButtonToBar(GetPlayButton());
                _addShortcutButtonToBar(GetPauseButton(), true, true, 10);
                _addShortcutButtonToBar(_title_label, true);

                _addShortcutButtonToBar(_indicator_1, true);
                _addShortcutButtonToBar(_indicator_2, true);
                _addShortcutButtonToBar(_indicator_3, true);
                _addShortcutButtonToBar(_indicator_4, true);

                _addShortcutButtonToBar(GetNextButton());
                _addShortcutButtonToBar(GetPreviousButton());
                _addShortcutButtonToBar(GetEditItemButton());
            }

            /// <summary>
            /// Each clickable indicator of this section runs its own command through RunCommand.
            /// </summary>
            private void _runFirstCommand(object sender, RoutedEventArgs e)
            {
                RunCommand(StringLookup.Lookup("", 62212));
            }

            private void _runSecondCommand(object sender, RoutedEventArgs e)
            {
                RunCommand(StringLookup.Lookup("", 58812));
            }
        }

        /// <summary>
        /// Section with a mode selector and a zone selector. Its five indicators show values only
        /// for the selected zone and share one reference value.
        /// </summary>
        private class PlanBarSection : BarSection
        {
            private TextBlock _title_label;
            private AWBarComboBox _mode_selection;
            private AWBarZoneComboBox _zone_selection;
            private AWBarIndicator _indicator_1;
            private AWBarIndicator _indicator_2;
            private AWBarIndicator _indicator_3;
            private AWBarIndicator _indicator_4;
            private AWBarIndicator _indicator_5;

            public PlanBarSection(AWBar parent_bar) : base(parent_bar)
            {
                _title_label = AWControlFactory.createLabel(Properties.Resources.PlanBarTitle, AWControlFactory.getTitleStyle(), "", new RoutedEventHandler(_runPlanCommand), 0, 16, 10);

                // Two mode entries; _selectMode treats index 0 as compact mode.
                List<string> modes = new List<string>
                {
                    StringLookup.Lookup("", 62810),
                    StringLookup.Lookup("", 62977)
                };
                _mode_selection = new AWBarComboBox(modes, new SelectionChangedEventHandler(_selectMode), 80, 24);
                // The zone list is refilled on every BuildItems, and a selection change pulls
                // fresh values through _selectZone.
                _zone_selection = new AWBarZoneComboBox(true, new SelectionChangedEventHandler(_selectZone), 128, 24);

                _indicator_1 = AddIndicator(new AWBarIndicator(StringLookup.Lookup("", 60812), new RoutedEventHandler(_runPlanCommand), null, "", null, Properties.Resources.PlanBarTooltip1)
                    .setShowUnit(true).setCompact(true).SetDecimals(0, false).setParameterName(StringLookup.Lookup("", 57792)));
                _indicator_2 = AddIndicator(new AWBarIndicator(StringLookup.Lookup("", 63018), new RoutedEventHandler(_runPlanCommand), null, "", null, Properties.Resources.PlanBarTooltip2)
                    .setShowUnit(true).setCompact(true).SetDecimals(0, false).setMaxValue(-1.0).setParameterName(StringLookup.Lookup("", 61372)));
                _indicator_3 = AddIndicator(new AWBarIndicator(StringLookup.Lookup("", 60760), new RoutedEventHandler(_runPlanCommand), null, "", null, Properties.Resources.PlanBarTooltip3)
                    .setShowUnit(true).setCompact(true).SetDecimals(0, false).setParameterName(StringLookup.Lookup("", 63740)));
                _indicator_4 = AddIndicator(new AWBarIndicator(StringLookup.Lookup("", 57835), new RoutedEventHandler(_runPlanCommand), null, "", null, Properties.Resources.PlanBarTooltip4)
                    .setShowUnit(true).setCompact(true).SetDecimals(0, false).setParameterName(StringLookup.Lookup("", 63552)));
                _indicator_5 = AddIndicator(new AWBarIndicator(StringLookup.Lookup("", 58440), new RoutedEventHandler(_runPlanCommand), null, "", null, Properties.Resources.PlanBarTooltip5)
                    .setShowUnit(true).setCompact(true).SetDecimals(0, false).setParameterName(StringLookup.Lookup("", 60385)));
            }

            /// <summary>
            /// Zones are reloaded before the combo box is placed, so each time this section is
            /// shown the list reflects the current data from the transfer class.
            /// </summary>
            protected override void BuildItems()
            {
                _zone_selection.RefreshZones();

                _addShortcutButtonToBar(GetPlayButton());
                _addShortcutButtonToBar(GetPauseButton(), true, true, 10);
                _addShortcutButtonToBar(_title_label, true, true, 20);
                _addShortcutButtonToBar(_mode_selection, true, true, 10);
                _addShortcutButtonToBar(_zone_selection, true);

                _addShortcutButtonToBar(_indicator_1, true);
                _addShortcutButtonToBar(_indicator_2, true);
                _addShortcutButtonToBar(_indicator_3, true);
                _addShortcutButtonToBar(_indicator_4, true);
                _addShortcutButtonToBar(_indicator_5, true);

                _addShortcutButtonToBar(GetNextButton());
                _addShortcutButtonToBar(GetPreviousButton());
                _addShortcutButtonToBar(GetEditItemButton());
            }

            /// <summary>
            /// Rejects values for any zone other than the selected one. One parameter carries the
            /// reference value: it is set on all five indicators and false is returned, so
            /// UpdateParameters keeps offering it to later sections. Everything else goes to the
            /// base search.
            /// </summary>
            public override bool TryUpdateIndicator(string parameter_name, string value, string unique_id)
            {
                if (_zone_selection.GetSelectedUUID() != unique_id)
                {
                    return false;
                }

                if (parameter_name == StringLookup.Lookup("", 58562))
                {
                    foreach (AWBarIndicator indicator in Indicators)
                    {
                        indicator.setReferenceValue(value);
                    }
                    return false;
                }

                return base.TryUpdateIndicator(parameter_name, value, unique_id);
            }

            private void _runPlanCommand(object sender, RoutedEventArgs e)
            {
                RunCommand(StringLookup.Lookup("", 59519));
            }

            /// <summary>
            /// Selection 0 makes all indicators compact and any other index expands them. Their
            /// widths change, so the spacers are laid out again.
            /// </summary>
            private void _selectMode(object sender, SelectionChangedEventArgs e)
            {
                bool compact = _mode_selection.getComboBox().SelectedIndex == 0;
                foreach (AWBarIndicator indicator in Indicators)
                {
                    indicator.setCompact(compact);
                }
                LayoutSpacers();
            }

            /// <summary>
            /// Pulls the selected zone's values instead of waiting for pushed updates. The
            /// reference value is read first and set on every indicator before that indicator's own
            /// value is read and applied. Returns without action when there is no transfer class or
            /// the zone list is empty.
            /// </summary>
            private void _selectZone(object sender, SelectionChangedEventArgs e)
            {
                if (Aw_Application.AW_transfer_class == null || _zone_selection.getComboBox().Items.Count == 0)
                {
                    return;
                }

                string scope = _zone_selection.GetSelectedNode();
                string zone_id = _zone_selection.GetSelectedUUID();
                string reference = "";
                string value = "";

                Aw_Application.AW_transfer_class.getParameterValue(scope, StringLookup.Lookup("", 62518), ref reference, StringLookup.Lookup("", 63668), zone_id);

                foreach (AWBarIndicator indicator in Indicators)
                {
                    indicator.setReferenceValue(reference);
                    Aw_Application.AW_transfer_class.getParameterValue(scope, indicator.getParameterName(), ref value, StringLookup.Lookup("", 63668), zone_id);
                    indicator.update(indicator.getParameterName(), value);
                }

                // The new values change widths, so the free space is shared out again.
                LayoutSpacers();
            }
        }

        /// <summary>
        /// Section for one selected zone's share and value; values pushed for other zones are
        /// rejected.
        /// </summary>
        private class ZonePlanBarSection : BarSection
        {
            private TextBlock _title_label;
            private AWBarZoneComboBox _zone_selection;
            private AWBarIndicator _indicator_share;
            private AWBarIndicator _indicator_value;

            public ZonePlanBarSection(AWBar parent_bar) : base(parent_bar)
            {
                _title_label = AWControlFactory.createLabel(Properties.Resources.ZonePlanBarTitle, AWControlFactory.getTitleStyle(), "", new RoutedEventHandler(_runZoneCommand), 0, 16, 10);

                _zone_selection = new AWBarZoneComboBox(false, new SelectionChangedEventHandler(_selectZone), 128, 24);
                // The share indicator has five color bands: the base color, then lime, yellow,
                // orange and red at thresholds 0.2, 0.4, 0.6 and 0.8.
                _indicator_share = AddIndicator(new AWBarIndicator("", new RoutedEventHandler(_runZoneCommand), Properties.Resources.ZonePlanBarCaption1, "", StringLookup.Lookup("", 61180), Properties.Resources.ZonePlanBarTooltip1)
                    .setParameterName(StringLookup.Lookup("", 58316)).SetDecimals(0, false).setMaxValue(100.0).AddThresholdColor(AW_BAR_COLOR)
                    .AddThresholdColor(0.2f, AW_BAR_LIME_COLOR).AddThresholdColor(0.4f, AW_BAR_YELLOW_COLOR).AddThresholdColor(0.6f, AW_BAR_ORANGE_COLOR).AddThresholdColor(0.8f, AW_BAR_RED_COLOR));
                // The caption starts as the resource text plus a fixed suffix; _selectZone
                // replaces it once a number for the zone can be parsed.
                _indicator_value = AddIndicator(new AWBarIndicator("", new RoutedEventHandler(_runZoneCommand), Properties.Resources.ZonePlanBarCaption2 + StringLookup.Lookup("", 63502), "", StringLookup.Lookup("", 57702), Properties.Resources.ZonePlanBarTooltip2)
                    .setParameterName(StringLookup.Lookup("", 58071)).SetDecimals(0, false));
            }

            protected override void BuildItems()
            {
                _zone_selection.RefreshZones();

                _addShortcutButtonToBar(GetPlayButton());
                _addShortcutButtonToBar(GetPauseButton(), true, true, 10);
                _addShortcutButtonToBar(_title_label, true, true, 20);
                _addShortcutButtonToBar(_zone_selection, true);

                _addShortcutButtonToBar(_indicator_share, true);
                _addShortcutButtonToBar(_indicator_value, true);

                _addShortcutButtonToBar(GetNextButton());
                _addShortcutButtonToBar(GetPreviousButton());
                _addShortcutButtonToBar(GetEditItemButton());
            }

            /// <summary>
            /// Only the selected zone's values get through. The rest return false, so other
            /// sections can still take them.
            /// </summary>
            public override bool TryUpdateIndicator(string parameter_name, string value, string unique_id)
            {
                if (_zone_selection.GetSelectedUUID() != unique_id)
                {
                    return false;
                }

                return base.TryUpdateIndicator(parameter_name, value, unique_id);
            }

            /// <summary>
            /// The command is a looked-up prefix followed by the selected zone id; with an empty id
            /// nothing runs.
            /// </summary>
            private void _runZoneCommand(object sender, RoutedEventArgs e)
            {
                string zone_id = _zone_selection.GetSelectedUUID();
                if (zone_id.Length > 0)
                {
                    RunCommand(StringLookup.Lookup("", 62099) + zone_id);
                }
            }

            /// <summary>
            /// Reads the share and value for the selected zone, then a nested parameter whose
            /// number is formatted into the value indicator's caption, and lays out the spacers
            /// again.
            /// </summary>
            private void _selectZone(object sender, SelectionChangedEventArgs e)
            {
                if (Aw_Application.AW_transfer_class == null)
                {
                    return;
                }

                string scope = _zone_selection.GetSelectedNode();
                string zone_id = _zone_selection.GetSelectedUUID();
                string value = "";

                Aw_Application.AW_transfer_class.getParameterValue(scope, _indicator_share.getParameterName(), ref value, StringLookup.Lookup("", 62138), zone_id);
                _indicator_share.update(_indicator_share.getParameterName(), value);

                Aw_Application.AW_transfer_class.getParameterValue(scope, _indicator_value.getParameterName(), ref value, StringLookup.Lookup("", 62138), zone_id);
                _indicator_value.update(_indicator_value.getParameterName(), value);

                Aw_Application.AW_transfer_class.getNestedParameterValue(scope, StringLookup.Lookup("", 63573), StringLookup.Lookup("", 61817), ref value, StringLookup.Lookup("", 62138), zone_id);
                // Parsed with NumberStyles.Any and the invariant culture, so the text is read the
                // same way whatever the user's locale. If parsing fails, the previous caption
                // stays.
                if (double.TryParse(value, NumberStyles.Any, CultureInfo.InvariantCulture, out double number))
                {
                    _indicator_value.setCaption(Properties.Resources.ZonePlanBarCaption2 + StringLookup.Lookup("", 63008) + number.ToString(StringLookup.Lookup("", 62725)) + StringLookup.Lookup("", 63550));
                }

                LayoutSpacers();
            }
        }

        /// <summary>
        /// Section of three load indicators for one selected zone; two of them run commands when
        /// clicked.
        /// </summary>
        private class ZoneLoadBarSection : BarSection
        {
            private TextBlock _title_label;
            private AWBarZoneComboBox _zone_selection;
            private AWBarIndicator _indicator_1;
            private AWBarIndicator _indicator_2;
            private AWBarIndicator _indicator_3;

            public ZoneLoadBarSection(AWBar parent_bar) : base(parent_bar)
            {
                _title_label = AWControlFactory.createLabel(Properties.Resources.ZoneLoadBarTitle, AWControlFactory.getTitleStyle(), "", null, 0, 16, 10);

                _zone_selection = new AWBarZoneComboBox(true, new SelectionChangedEventHandler(_selectZone), 128, 24);
                _indicator_1 = AddIndicator(new AWBarIndicator("", null, Properties.Resources.ZoneLoadBarCaption1, "", StringLookup.Lookup("", 58526), Properties.Resources.ZoneLoadBarTooltip1)
                    .setParameterName(StringLookup.Lookup("", 59749)).SetDecimals(0, false).setShowUnit(true));
                _indicator_2 = AddIndicator(new AWBarIndicator("", new RoutedEventHandler(_runFirstCommand), Properties.Resources.ZoneLoadBarCaption2, "", StringLookup.Lookup("", 63125), Properties.Resources.ZoneLoadBarTooltip2)
                    .setParameterName(StringLookup.Lookup("", 58472)).SetDecimals(0, false));
                _indicator_3 = AddIndicator(new AWBarIndicator("", new RoutedEventHandler(_runSecondCommand), Properties.Resources.ZoneLoadBarCaption3, "", StringLookup.Lookup("", 63125), Properties.Resources.ZoneLoadBarTooltip3)
                    .setParameterName(StringLookup.Lookup("", 63119)).SetDecimals(0, false));
            }

            protected override void BuildItems()
            {
                _zone_selection.RefreshZones();

                _addShortcutButtonToBar(GetPlayButton());
                _addShortcutButtonToBar(GetPauseButton(), true, true, 10);
                _addShortcutButtonToBar(_title_label, true, true, 20);
                _addShortcutButtonToBar(_zone_selection, true);

                _addShortcutButtonToBar(_indicator_1, true);
                _addShortcutButtonToBar(_indicator_2, true);
                _addShortcutButtonToBar(_indicator_3, true);

                _addShortcutButtonToBar(GetNextButton());
                _addShortcutButtonToBar(GetPreviousButton());
                _addShortcutButtonToBar(GetEditItemButton());
            }

            /// <summary>
            /// Same zone filter as the other zone sections: a mismatched id returns false before
            /// any indicator is touched.
            /// </summary>
            public override bool TryUpdateIndicator(string parameter_name, string value, string unique_id)
            {
                if (_zone_selection.GetSelectedUUID() != unique_id)
                {
                    return false;
                }

                return base.TryUpdateIndicator(parameter_name, value, unique_id);
            }

            private void _runFirstCommand(object sender, RoutedEventArgs e)
            {
                RunCommand(StringLookup.Lookup("", 60429));
            }

            private void _runSecondCommand(object sender, RoutedEventArgs e)
            {
                RunCommand(StringLookup.Lookup("", 59528));
            }

            /// <summary>
            /// Reads each indicator's value for the selected zone under that indicator's own
            /// parameter name and applies it, then lays out the spacers again.
            /// </summary>
            private void _selectZone(object sender, SelectionChangedEventArgs e)
            {
                if (Aw_Application.AW_transfer_class == null)
                {
                    return;
                }

                string scope = _zone_selection.GetSelectedNode();
                string zone_id = _zone_selection.GetSelectedUUID();
                string value = "";

                Aw_Application.AW_transfer_class.getParameterValue(scope, _indicator_1.getParameterName(), ref value, StringLookup.Lookup("", 61791), zone_id);
                _indicator_1.update(_indicator_1.getParameterName(), value);

                Aw_Application.AW_transfer_class.getParameterValue(scope, _indicator_2.getParameterName(), ref value, StringLookup.Lookup("", 61791), zone_id);
                _indicator_2.update(_indicator_2.getParameterName(), value);

                Aw_Application.AW_transfer_class.getParameterValue(scope, _indicator_3.getParameterName(), ref value, StringLookup.Lookup("", 61791), zone_id);
                _indicator_3.update(_indicator_3.getParameterName(), value);

                LayoutSpacers();
            }
        }

        /// <summary>
        /// Section of three indicators with no zone filter and no commands; pushed values reach it
        /// through the base search.
        /// </summary>
        private class SpaceBarSection : BarSection
        {
            private TextBlock _title_label;
            private AWBarIndicator _indicator_1;
            private AWBarIndicator _indicator_2;
            private AWBarIndicator _indicator_3;

            public SpaceBarSection(AWBar parent_bar) : base(parent_bar)
            {
                _title_label = AWControlFactory.createLabel(Properties.Resources.SpaceBarTitle, AWControlFactory.getTitleStyle(), "", null, 0, 16, 10);

                _indicator_1 = AddIndicator(new AWBarIndicator("", null, Properties.Resources.SpaceBarCaption1, "", StringLookup.Lookup("", 60189), Properties.Resources.SpaceBarTooltip1)
                    .setParameterName(StringLookup.Lookup("", 57988)).SetDecimals(0, false).setShowUnit(true));
                _indicator_2 = AddIndicator(new AWBarIndicator("", null, Properties.Resources.SpaceBarCaption2, "", StringLookup.Lookup("", 60189), Properties.Resources.SpaceBarTooltip2)
                    .setParameterName(StringLookup.Lookup("", 57524)).SetDecimals(0, false).setShowUnit(true));
                _indicator_3 = AddIndicator(new AWBarIndicator("", null, Properties.Resources.SpaceBarCaption3, "", StringLookup.Lookup("", 62462), Properties.Resources.SpaceBarTooltip3)
                    .setParameterName(StringLookup.Lookup("", 63160)).SetDecimals(0, false));
            }

            protected override void BuildItems()
            {
                _addShortcutButtonToBar(GetPlayButton());
                _addShortcutButtonToBar(GetPauseButton(), true, true, 10);
                _addShortcutButtonToBar(_title_label, true);

                _addShortcutButtonToBar(_indicator_1, true);
                _addShortcutButtonToBar(_indicator_2, true);
                _addShortcutButtonToBar(_indicator_3, true);

                _addShortcutButtonToBar(GetNextButton());
                _addShortcutButtonToBar(GetPreviousButton());
                _addShortcutButtonToBar(GetEditItemButton());
            }
        }

        /// <summary>
        /// Report section with two value indicators and a ratio indicator. The ratio's reference
        /// value belongs to the report id, which is read lazily from the transfer class.
        /// </summary>
        private class ReportBarSection : BarSection
        {
            private TextBlock _title_label;
            private AWBarIndicator _indicator_1;
            private AWBarIndicator _indicator_2;
            private AWBarIndicator _indicator_ratio;
            /// <summary>
            /// Empty until BuildItems can read it; while it stays empty, every BuildItems tries
            /// again.
            /// </summary>
            private string _report_id = "";

            public ReportBarSection(AWBar parent_bar) : base(parent_bar)
            {
                _title_label = AWControlFactory.createLabel(Properties.Resources.ReportBarTitle, AWControlFactory.getTitleStyle(), "", null, 0, 16, 10);

                _indicator_1 = AddIndicator(new AWBarIndicator("", null, Properties.Resources.ReportBarCaption1, "", StringLookup.Lookup("", 60856), Properties.Resources.ReportBarTooltip1)
                    .setParameterName(StringLookup.Lookup("", 59472)));
                _indicator_2 = AddIndicator(new AWBarIndicator("", null, Properties.Resources.ReportBarCaption2, "", StringLookup.Lookup("", 60856), Properties.Resources.ReportBarTooltip2)
                    .setParameterName(StringLookup.Lookup("", 63413)));
                _indicator_ratio = AddIndicator(new AWBarIndicator("", null, Properties.Resources.ReportBarCaption3, "", StringLookup.Lookup("", 61088), Properties.Resources.ReportBarTooltip3)
                    .setParameterName(StringLookup.Lookup("", 59472)).setMaxValue(2.58).setCompact(true));
            }

            protected override void BuildItems()
            {
                // Runs only until a non-empty id is stored. A missing transfer class or an empty
                // id leaves the field empty, and the lookup repeats on the next refresh.
                if (_report_id.Length == 0 && Aw_Application.AW_transfer_class != null)
                {
                    string scope = StringLookup.Lookup("", 60019);
                    string report_id = "";
                    Aw_Application.AW_transfer_class.getFieldValue(scope, StringLookup.Lookup("", 61193), ref report_id);
                    _report_id = report_id;

                    string reference = "";
                    // The ratio's reference is read for the same report id in the same pass.
                    Aw_Application.AW_transfer_class.getParameterValue(scope, StringLookup.Lookup("", 62701), ref reference, StringLookup.Lookup("", 61193), report_id);
                    _indicator_ratio.setReferenceValue(reference);
                }

                _addShortcutButtonToBar(GetPlayButton());
                _addShortcutButtonToBar(GetPauseButton(), true, true, 10);
                _addShortcutButtonToBar(_title_label, true);

                _addShortcutButtonToBar(_indicator_1, true);
                _addShortcutButtonToBar(_indicator_2, true);
                _addShortcutButtonToBar(_indicator_ratio, true);

                _addShortcutButtonToBar(GetNextButton());
                _addShortcutButtonToBar(GetPreviousButton());
                _addShortcutButtonToBar(GetEditItemButton());
            }

            /// <summary>
            /// Routes by name instead of searching the list. The reference parameter updates the
            /// ratio only when the id matches this report, and returns false so other sections
            /// still see it. One value parameter feeds both indicator_1 and the ratio and is always
            /// accepted. Anything else is offered to indicator_2 alone, and its result is returned.
            /// </summary>
            public override bool TryUpdateIndicator(string parameter_name, string value, string unique_id)
            {
                if (parameter_name == StringLookup.Lookup("", 60366))
                {
                    if (unique_id == _report_id)
                    {
                        _indicator_ratio.setReferenceValue(value);
                    }
                    return false;
                }

                if (parameter_name == StringLookup.Lookup("", 63013))
                {
                    _indicator_1.update(parameter_name, value);
                    _indicator_ratio.update(parameter_name, value);
                    return true;
                }

                return _indicator_2.update(parameter_name, value);
            }
        }

        /// <summary>
        /// Calculation section. Its indicators are never passed to AddIndicator, so the base
        /// TryUpdateIndicator finds nothing; values arrive only through _selectCalculation.
        /// </summary>
        private class RT12CalcBarSection : BarSection
        {
            private AWBarButton _run_button;
            private AWBarButton _details_button;
            private TextBlock _title_label;
            private AWBarRT12CalcComboBox _calc_selection;
            private AWBarIndicator _indicator_1;
            private AWBarIndicator _indicator_2;
            private AWBarIndicator _indicator_3;
            private AWBarIndicator _indicator_4;
            private AWBarIndicator _indicator_5;
            private AWBarIndicator _indicator_6;
            private AWBarIndicator _indicator_7;
            private bool _is_initialized = false;

            public RT12CalcBarSection(AWBar parent_bar) : base(parent_bar)
            {
                _run_button = new AWBarButton(StringLookup.Lookup("", 57685), new RoutedEventHandler(_runCalculation), StringLookup.Lookup("", 61027), null);
                _details_button = new AWBarButton(StringLookup.Lookup("", 63655), new RoutedEventHandler(_showDetails), StringLookup.Lookup("", 60005), null);
                _title_label = AWControlFactory.createLabel(StringLookup.Lookup("", 58167), AWControlFactory.getTitleStyle(), "", new RoutedEventHandler(_runTitleCommand), 0, 16, 10);
                _calc_selection = new AWBarRT12CalcComboBox(true, new SelectionChangedEventHandler(_selectCalculation), 128, 24);

                // Each indicator here gets fixed widths for its label and its value pair.
                _indicator_1 = new AWBarIndicator(StringLookup.Lookup("", 57950), new RoutedEventHandler(_showCalculationByIndex), null, StringLookup.Lookup("", 62293), null, StringLookup.Lookup("", 58276))
                    .setParameterName(StringLookup.Lookup("", 62016));
                _indicator_1.addStackLabel().Width = 56.0;
                _indicator_1.addStackPair().Width = 40.0;

                // Indicator 2 has no parameter name and is never updated by _selectCalculation;
                // BuildItems only enables or disables it.
                _indicator_2 = new AWBarIndicator(StringLookup.Lookup("", 58067), null, null, null, null, StringLookup.Lookup("", 58805));

                _indicator_3 = new AWBarIndicator(StringLookup.Lookup("", 62725), new RoutedEventHandler(_showCalculationByIndex), null, "", StringLookup.Lookup("", 59871), StringLookup.Lookup("", 58144))
                    .setParameterName(StringLookup.Lookup("", 60536));
                _indicator_3.addStackLabel().Width = 72.0;
                _indicator_3.addStackPair().Width = 72.0;

                _indicator_4 = new AWBarIndicator(StringLookup.Lookup("", 59814), new RoutedEventHandler(_runIndicatorCommand), null, StringLookup.Lookup("", 62293), null, StringLookup.Lookup("", 60503))
                    .setParameterName(StringLookup.Lookup("", 58331));
                _indicator_4.addStackLabel().Width = 32.0;
                _indicator_4.addStackPair().Width = 32.0;

                _indicator_5 = new AWBarIndicator(StringLookup.Lookup("", 61195), new RoutedEventHandler(_runIndicatorCommand), null, StringLookup.Lookup("", 62293), null, StringLookup.Lookup("", 59456))
                    .setParameterName(StringLookup.Lookup("", 58587));
                _indicator_5.addStackLabel().Width = 56.0;
                _indicator_5.addStackPair().Width = 56.0;

                _indicator_6 = new AWBarIndicator(StringLookup.Lookup("", 58638), new RoutedEventHandler(_showCalculationVariant), null, StringLookup.Lookup("", 62293), null, StringLookup.Lookup("", 63409))
                    .setParameterName(StringLookup.Lookup("", 58963));
                _indicator_6.addStackLabel().Width = 32.0;
                _indicator_6.addStackPair().Width = 32.0;

                _indicator_7 = new AWBarIndicator(StringLookup.Lookup("", 63038), new RoutedEventHandler(_showCalculationVariant), null, StringLookup.Lookup("", 62293), StringLookup.Lookup("", 61071), StringLookup.Lookup("", 58946))
                    .setParameterName(StringLookup.Lookup("", 62731));
                _indicator_7.addStackLabel().Width = 72.0;
                _indicator_7.addStackPair().Width = 72.0;
            }

            /// <summary>
            /// Two-phase build. The first call that finds a transfer class adapts the controls to
            /// the mode, marks the section initialized and calls itself once to do the real build;
            /// the return then stops the navigation buttons from being added twice. Without a
            /// transfer class, only the navigation buttons are added and setup is retried on the
            /// next refresh.
            /// </summary>
            protected override void BuildItems()
            {
                if (_is_initialized == false)
                {
                    if (Aw_Application.AW_transfer_class != null)
                    {
                        // In restricted mode the run button gets other text and another tooltip,
                        // the title and indicator 3 are recreated without click handlers, and the
                        // details button, the selector and indicators 1, 4 and 5 are disabled.
                        // Otherwise only indicator 2 is disabled.
                        if (Aw_Application.AW_transfer_class.isRestrictedMode() == true)
                        {
                            _run_button = new AWBarButton(StringLookup.Lookup("", 63428), new RoutedEventHandler(_runCalculation), StringLookup.Lookup("", 61567), null);
                            _details_button.setEnabled(false);
                            _title_label = AWControlFactory.createLabel(StringLookup.Lookup("", 60116), AWControlFactory.getTitleStyle(), "", null, 0, 16, 10);
                            _calc_selection.setEnabled(false);
                            _indicator_1.setEnabled(false);
                            _indicator_3 = new AWBarIndicator(StringLookup.Lookup("", 61080), null, null, "", StringLookup.Lookup("", 58040), StringLookup.Lookup("", 57809));
                            _indicator_3.addStackLabel().Width = 72.0;
                            _indicator_3.addStackPair().Width = 72.0;
                            _indicator_4.setEnabled(false);
                            _indicator_5.setEnabled(false);
                        }
                        else
                        {
                            _indicator_2.setEnabled(false);
                        }

                        // Set before the recursive call, so the nested call takes the build branch
                        // and the recursion stops after one level.
                        _is_initialized = true;
                        BuildItems();
                        return;
                    }
                }
                else
                {
                    _calc_selection.RefreshZones();

                    _addShortcutButtonToBar(_run_button);
                    _addShortcutButtonToBar(_details_button, true, true, 10);
                    _addShortcutButtonToBar(_title_label, true, true, 20);
                    _addShortcutButtonToBar(_calc_selection, true);

                    _addShortcutButtonToBar(_indicator_1, true);
                    _addShortcutButtonToBar(_indicator_2, true);
                    _addShortcutButtonToBar(_indicator_3, true);
                    _addShortcutButtonToBar(_indicator_4, true);
                    _addShortcutButtonToBar(_indicator_5, true);
                    _addShortcutButtonToBar(_indicator_6, true);
                    _addShortcutButtonToBar(_indicator_7, true);
                }

                _addShortcutButtonToBar(GetNextButton());
                _addShortcutButtonToBar(GetPreviousButton());
                _addShortcutButtonToBar(GetEditItemButton());
            }

            private void _runCalculation(object sender, RoutedEventArgs e)
            {
                RunCommand(StringLookup.Lookup("", 59450));
            }

            private void _showDetails(object sender, RoutedEventArgs e)
            {
                RunCommand(StringLookup.Lookup("", 62279));
            }

            private void _runTitleCommand(object sender, RoutedEventArgs e)
            {
                RunCommand(StringLookup.Lookup("", 58483));
            }

            /// <summary>
            /// Opens a calculation by its position in the selector: the command is a fixed prefix
            /// followed by SelectedIndex, so the third entry appends 2. With exactly one entry
            /// nothing happens.
            /// </summary>
            private void _showCalculationByIndex(object sender, RoutedEventArgs e)
            {
                if (_calc_selection.getComboBox().Items.Count == 1)
                {
                    return;
                }

                string command = StringLookup.Lookup("", 60570);
                int index = _calc_selection.getComboBox().SelectedIndex;
                RunCommand(command + index.ToString());
            }

            private void _runIndicatorCommand(object sender, RoutedEventArgs e)
            {
                RunCommand(StringLookup.Lookup("", 57652));
            }

            /// <summary>
            /// Same scheme as _showCalculationByIndex, with another command prefix.
            /// </summary>
            private void _showCalculationVariant(object sender, RoutedEventArgs e)
            {
                if (_calc_selection.getComboBox().Items.Count == 1)
                {
                    return;
                }

                string command = StringLookup.Lookup("", 61980);
                int index = _calc_selection.getComboBox().SelectedIndex;
                RunCommand(command + index.ToString());
            }

            /// <summary>
            /// Maps the selected entry's id to its calculation key through lookupValue, then reads
            /// each named indicator's value for that key from one table and applies it. Indicator 2
            /// is left alone. Does nothing without a transfer class or when the list is empty.
            /// </summary>
            private void _selectCalculation(object sender, SelectionChangedEventArgs e)
            {
                if (Aw_Application.AW_transfer_class == null || _calc_selection.getComboBox().Items.Count == 0)
                {
                    return;
                }

                string scope = _calc_selection.GetSelectedNode();
                string calc_id = _calc_selection.GetSelectedUUID();
                string calculation = "";
                // calc_id is the selected UUID; the table lookups below filter on the key found
                // here, not on the UUID.
                Aw_Application.AW_transfer_class.lookupValue(scope, StringLookup.Lookup("", 58618), ref calculation, StringLookup.Lookup("", 57375), calc_id);

                string table = StringLookup.Lookup("", 63105);
                string value = "";

                Aw_Application.AW_transfer_class.getCalculationValue(table, StringLookup.Lookup("", 61310), StringLookup.Lookup("", 57663), StringLookup.Lookup("", 57663), StringLookup.Lookup("", 58618), calculation, _indicator_1.getParameterName(), ref value);
                _indicator_1.update(_indicator_1.getParameterName(), value);

                Aw_Application.AW_transfer_class.getCalculationValue(table, StringLookup.Lookup("", 61310), StringLookup.Lookup("", 57663), StringLookup.Lookup("", 57663), StringLookup.Lookup("", 58618), calculation, _indicator_3.getParameterName(), ref value);
                _indicator_3.update(_indicator_3.getParameterName(), value);

                Aw_Application.AW_transfer_class.getCalculationValue(table, StringLookup.Lookup("", 61310), StringLookup.Lookup("", 57663), StringLookup.Lookup("", 57663), StringLookup.Lookup("", 58618), calculation, _indicator_4.getParameterName(), ref value);
                _indicator_4.update(_indicator_4.getParameterName(), value);

                Aw_Application.AW_transfer_class.getCalculationValue(table, StringLookup.Lookup("", 61310), StringLookup.Lookup("", 57663), StringLookup.Lookup("", 57663), StringLookup.Lookup("", 58618), calculation, _indicator_5.getParameterName(), ref value);
                _indicator_5.update(_indicator_5.getParameterName(), value);

                Aw_Application.AW_transfer_class.getCalculationValue(table, StringLookup.Lookup("", 61310), StringLookup.Lookup("", 57663), StringLookup.Lookup("", 57663), StringLookup.Lookup("", 58618), calculation, _indicator_6.getParameterName(), ref value);
                _indicator_6.update(_indicator_6.getParameterName(), value);

                Aw_Application.AW_transfer_class.getCalculationValue(table, StringLookup.Lookup("", 61310), StringLookup.Lookup("", 57663), StringLookup.Lookup("", 57663), StringLookup.Lookup("", 58618), calculation, _indicator_7.getParameterName(), ref value);
                _indicator_7.update(_indicator_7.getParameterName(), value);

                LayoutSpacers();
            }

            /// <summary>
            /// One parameter name signals that the calculation list changed. The selector is
            /// reloaded, and false lets later sections see the same update.
            /// </summary>
            public override bool TryUpdateIndicator(string parameter_name, string value, string unique_id)
            {
                if (parameter_name == StringLookup.Lookup("", 62664))
                {
                    _calc_selection.RefreshZones();
                    return false;
                }

                return base.TryUpdateIndicator(parameter_name, value, unique_id);
            }
        }

        /// <summary>
        /// Second calculation section. Its six indicators have no parameter names and no tooltips,
        /// and only _selectCalculation fills them, from six related table entries.
        /// </summary>
        private class ACVCalcBarSection : BarSection
        {
            private AWBarButton _run_button;
            private AWBarButton _details_button;
            private TextBlock _title_label;
            private AWBarACVCalcComboBox _calc_selection;
            private AWBarIndicator _indicator_1;
            private AWBarIndicator _indicator_2;
            private AWBarIndicator _indicator_3;
            private AWBarIndicator _indicator_4;
            private AWBarIndicator _indicator_5;
            private AWBarIndicator _indicator_6;
            private bool _is_initialized = false;

            public ACVCalcBarSection(AWBar parent_bar) : base(parent_bar)
            {
                _run_button = new AWBarButton(StringLookup.Lookup("", 62451), new RoutedEventHandler(_runCalculation), StringLookup.Lookup("", 59945), null);
                _details_button = new AWBarButton(StringLookup.Lookup("", 57424), new RoutedEventHandler(_showDetails), StringLookup.Lookup("", 63694), null);
                _title_label = AWControlFactory.createLabel(StringLookup.Lookup("", 57692), AWControlFactory.getTitleStyle(), "", new RoutedEventHandler(_runTitleCommand), 0, 16, 10);
                _calc_selection = new AWBarACVCalcComboBox(new SelectionChangedEventHandler(_selectCalculation), 128, 24);

                _indicator_1 = new AWBarIndicator("", null, StringLookup.Lookup("", 59536), StringLookup.Lookup("", 59631), StringLookup.Lookup("", 60750), "");
                _indicator_2 = new AWBarIndicator("", null, StringLookup.Lookup("", 59499), StringLookup.Lookup("", 59631), StringLookup.Lookup("", 60750), "");
                _indicator_3 = new AWBarIndicator("", null, StringLookup.Lookup("", 63463), StringLookup.Lookup("", 59631), StringLookup.Lookup("", 60750), "");
                _indicator_4 = new AWBarIndicator("", null, StringLookup.Lookup("", 63649), "", StringLookup.Lookup("", 60750), "");
                _indicator_5 = new AWBarIndicator("", null, StringLookup.Lookup("", 58664), StringLookup.Lookup("", 59631), StringLookup.Lookup("", 60750), "");
                _indicator_6 = new AWBarIndicator("", null, StringLookup.Lookup("", 61076), StringLookup.Lookup("", 59631), StringLookup.Lookup("", 60750), "");
            }

            /// <summary>
            /// Same two-phase build as the RT12 section, without mode handling: once a transfer
            /// class exists, the run button's panel is enabled, the flag is set and one recursive
            /// call does the real build.
            /// </summary>
            protected override void BuildItems()
            {
                if (_is_initialized == false)
                {
                    if (Aw_Application.AW_transfer_class != null)
                    {
                        _is_initialized = true;
                        _run_button.GetPanel().IsEnabled = true;
                        BuildItems();
                        return;
                    }
                }
                else
                {
                    _calc_selection.RefreshZones();

                    _addShortcutButtonToBar(_run_button);
                    _addShortcutButtonToBar(_details_button, true, true, 10);
                    _addShortcutButtonToBar(_title_label, true, true, 20);
                    _addShortcutButtonToBar(_calc_selection, true);

                    _addShortcutButtonToBar(_indicator_1, true);
                    _addShortcutButtonToBar(_indicator_2, true);
                    _addShortcutButtonToBar(_indicator_3, true);
                    _addShortcutButtonToBar(_indicator_4, true);
                    _addShortcutButtonToBar(_indicator_5, true);
                    _addShortcutButtonToBar(_indicator_6, true);
                }

                _addShortcutButtonToBar(GetNextButton());
                _addShortcutButtonToBar(GetPreviousButton());
                _addShortcutButtonToBar(GetEditItemButton());
            }

            private void _runCalculation(object sender, RoutedEventArgs e)
            {
                RunCommand(StringLookup.Lookup("", 57540));
            }

            private void _showDetails(object sender, RoutedEventArgs e)
            {
                RunCommand(StringLookup.Lookup("", 58756));
            }

            private void _runTitleCommand(object sender, RoutedEventArgs e)
            {
                RunCommand(StringLookup.Lookup("", 61223));
            }

            /// <summary>
            /// Collects every table entry whose related id equals the selected calculation id, in
            /// table order. Exactly six matches are required, and they map to indicators 1 to 6 in
            /// that order; with any other count, say four, the method returns, the indicators keep
            /// their old values and no layout happens.
            /// </summary>
            private void _selectCalculation(object sender, SelectionChangedEventArgs e)
            {
                if (Aw_Application.AW_transfer_class == null || _calc_selection.getComboBox().Items.Count == 0)
                {
                    return;
                }

                string scope = _calc_selection.GetSelectedNode();
                string calc_id = _calc_selection.GetSelectedUUID();
                string calculation = "";
                string related_id = "";
                string entry = "";
                Aw_Application.AW_transfer_class.lookupValue(scope, StringLookup.Lookup("", 63493), ref calculation, StringLookup.Lookup("", 57960), calc_id);

                string table = StringLookup.Lookup("", 59315);
                string value = "";
                // The node count bounds the loop. Each index yields an entry id, and the
                // calculation id related to that entry is then looked up.
                int count = Aw_Application.AW_transfer_class.GetNodeCount(table, "", "");
                List<string> entries = new List<string>();

                for (int index = 0; index < count; index++)
                {
                    Aw_Application.AW_transfer_class.getEntryValue(table, StringLookup.Lookup("", 57960), ref entry, "", "", index);
                    Aw_Application.AW_transfer_class.getRelatedValue(table, scope, StringLookup.Lookup("", 57960), ref related_id, StringLookup.Lookup("", 57960), entry);
                    if (related_id == calc_id)
                    {
                        entries.Add(entry);
                    }
                }

                if (entries.Count != 6)
                {
                    return;
                }

                // Each matched entry's value is looked up by its entry id and applied to the
                // indicator in the same position.
                Aw_Application.AW_transfer_class.lookupValue(table, StringLookup.Lookup("", 61609), ref value, StringLookup.Lookup("", 57960), entries[0]);
                _indicator_1.update(_indicator_1.getParameterName(), value);
                Aw_Application.AW_transfer_class.lookupValue(table, StringLookup.Lookup("", 61609), ref value, StringLookup.Lookup("", 57960), entries[1]);
                _indicator_2.update(_indicator_2.getParameterName(), value);
                Aw_Application.AW_transfer_class.lookupValue(table, StringLookup.Lookup("", 61609), ref value, StringLookup.Lookup("", 57960), entries[2]);
                _indicator_3.update(_indicator_3.getParameterName(), value);
                Aw_Application.AW_transfer_class.lookupValue(table, StringLookup.Lookup("", 61609), ref value, StringLookup.Lookup("", 57960), entries[3]);
                _indicator_4.update(_indicator_4.getParameterName(), value);
                Aw_Application.AW_transfer_class.lookupValue(table, StringLookup.Lookup("", 61609), ref value, StringLookup.Lookup("", 57960), entries[4]);
                _indicator_5.update(_indicator_5.getParameterName(), value);
                Aw_Application.AW_transfer_class.lookupValue(table, StringLookup.Lookup("", 61609), ref value, StringLookup.Lookup("", 57960), entries[5]);
                _indicator_6.update(_indicator_6.getParameterName(), value);

                LayoutSpacers();
            }

            /// <summary>
            /// Reloads the selector on its list-change parameter and returns true, which ends
            /// UpdateParameters' search, whereas the RT12 section returns false for its own
            /// list-change name.
            /// </summary>
            public override bool TryUpdateIndicator(string parameter_name, string value, string unique_id)
            {
                if (parameter_name == StringLookup.Lookup("", 61651))
                {
                    _calc_selection.RefreshZones();
                    return true;
                }

                return base.TryUpdateIndicator(parameter_name, value, unique_id);
            }
        }

        /// <summary>
        /// Section with a single indicator driven by pushed updates; selecting a calculation only
        /// lays out the row again.
        /// </summary>
        private class RTExCalcBarSection : BarSection
        {
            private AWBarButton _run_button;
            private AWBarButton _details_button;
            private TextBlock _title_label;
            private AWBarRTExCalcComboBox _calc_selection;
            private AWBarIndicator _indicator;
            private bool _is_initialized = false;

            public RTExCalcBarSection(AWBar parent_bar) : base(parent_bar)
            {
                _run_button = new AWBarButton(StringLookup.Lookup("", 60557), new RoutedEventHandler(_runCalculation), StringLookup.Lookup("", 60974), null);
                _details_button = new AWBarButton(StringLookup.Lookup("", 58201), new RoutedEventHandler(_showDetails), StringLookup.Lookup("", 60796), null);
                _title_label = AWControlFactory.createLabel(StringLookup.Lookup("", 62163), AWControlFactory.getTitleStyle(), "", new RoutedEventHandler(_runTitleCommand), 0, 16, 10);
                _calc_selection = new AWBarRTExCalcComboBox(new SelectionChangedEventHandler(_selectCalculation), 128, 24);

                _indicator = new AWBarIndicator(StringLookup.Lookup("", 59105), new RoutedEventHandler(_runTitleCommand), null, StringLookup.Lookup("", 59101), null, StringLookup.Lookup("", 62528))
                    .setParameterName(StringLookup.Lookup("", 59502));
                _indicator.addStackLabel().Width = 32.0;
                _indicator.addStackPair().Width = 32.0;
            }

            /// <summary>
            /// Same lazy two-phase build as the other calculation sections, enabling the run
            /// button's panel once a transfer class exists.
            /// </summary>
            protected override void BuildItems()
            {
                if (_is_initialized == false)
                {
                    if (Aw_Application.AW_transfer_class != null)
                    {
                        _is_initialized = true;
                        _run_button.GetPanel().IsEnabled = true;
                        BuildItems();
                        return;
                    }
                }
                else
                {
                    _calc_selection.RefreshZones();

                    _addShortcutButtonToBar(_run_button);
                    _addShortcutButtonToBar(_details_button, true, true, 10);
                    _addShortcutButtonToBar(_title_label, true, true, 20);
                    _addShortcutButtonToBar(_calc_selection, true);
                    _addShortcutButtonToBar(_indicator, true);
                }

                _addShortcutButtonToBar(GetNextButton());
                _addShortcutButtonToBar(GetPreviousButton());
                _addShortcutButtonToBar(GetEditItemButton());
            }

            private void _runCalculation(object sender, RoutedEventArgs e)
            {
                RunCommand(StringLookup.Lookup("", 60872));
            }

            private void _showDetails(object sender, RoutedEventArgs e)
            {
                RunCommand(StringLookup.Lookup("", 61870));
            }

            private void _runTitleCommand(object sender, RoutedEventArgs e)
            {
                RunCommand(StringLookup.Lookup("", 57367));
            }

            /// <summary>
            /// The selection loads no values here; the indicator changes only through
            /// TryUpdateIndicator.
            /// </summary>
            private void _selectCalculation(object sender, SelectionChangedEventArgs e)
            {
                if (Aw_Application.AW_transfer_class == null || _calc_selection.getComboBox().Items.Count == 0)
                {
                    return;
                }

                LayoutSpacers();
            }

            /// <summary>
            /// Two special names are handled and accepted: one reloads the selector, the other sets
            /// the indicator and lays out the row again. No indicator was registered, so the base
            /// call at the end always returns false.
            /// </summary>
            public override bool TryUpdateIndicator(string parameter_name, string value, string unique_id)
            {
                if (parameter_name == StringLookup.Lookup("", 62361))
                {
                    _calc_selection.RefreshZones();
                    return true;
                }

                if (parameter_name == StringLookup.Lookup("", 61820))
                {
                    _indicator.update(_indicator.getParameterName(), value);
                    LayoutSpacers();
                    return true;
                }

                return base.TryUpdateIndicator(parameter_name, value, unique_id);
            }
        }

        /// <summary>
        /// Private, so instances come only from Create. The static button getters used by every
        /// BuildItems read _instance, so it is published before anything that could build a
        /// section.
        /// </summary>
        private AWBar()
        {
            if (_instance != null)
            {
                throw new Exception("Only one instance of " + "AWBAR (" + "singleton is allowed. Make sure the class is " + "properly disposed.");
            }

            // Save the current instance.
            _instance = this;

            // InitializeComponent creates BarItems and BarBox, and the section constructors below
            // read BarItems, so they must come after this call.
            InitializeComponent();
            _is_internally_visible = true;

            // Style looked up in the page's own resources and applied to play and pause only; a
            // missing key yields null through the as cast.
            Style button_style = this.Resources[StringLookup.Lookup("", 58584)] as Style;
            // Both buttons start with icon 0 of their arrays; OnRender later picks the icons from
            // the simulation state.
            _btn_aw_play = new AWBarButton(Aw_Application._aw_btn_play_icon[0], new RoutedEventHandler(_onPlayClicked), Properties.Resources.PlayTooltip, button_style);
            _btn_aw_pause = new AWBarButton(Aw_Application._aw_btn_pause_icon[0], new RoutedEventHandler(_onPauseClicked), Properties.Resources.PauseTooltip, button_style);
            _btn_aw_next = new AWBarButton(StringLookup.Lookup("", 57514), new RoutedEventHandler(_showPreviousSection), "", null);
            _btn_aw_prev = new AWBarButton(StringLookup.Lookup("", 58517), new RoutedEventHandler(_showNextSection), "", null);
            _btn_aw_edit_item = null;

            _bar_sections = new List<BarSection>
            {
                new TimeBarSection(this),
                new ZoneBarSection(this),
                new PlanBarSection(this),
                new ZonePlanBarSection(this),
                new ZoneLoadBarSection(this),
                new SpaceBarSection(this),
                new ReportBarSection(this),
                new RT12CalcBarSection(this),
                new ACVCalcBarSection(this),
                new RTExCalcBarSection(this)
            };

            currentlyDisplayedParameterIndex = 0;
            _page_scrolled_preemptive = false;
            BarItems.Margin = new Thickness(8.0, 0.0, 0.0, 0.0);

            // Wheel events page through the sections, while size changes only share out the spacer
            // width again, without a rebuild.
            MouseWheel += new MouseWheelEventHandler(_onMouseWheel);
            SizeChanged += new SizeChangedEventHandler(_onSizeChanged);

            // At first construction _dockable_pane_result_bar is still null, so this returns
            // without building; the first real build happens when the pane is shown.
            RefreshCurrentSection();
        }

        /// <summary>
        /// Creates the singleton and registers it with Revit as a dockable pane under the add-in's
        /// pane id. Returns false for a null application, for any call once an instance exists, and
        /// for any exception during construction or registration.
        /// </summary>
        public static bool Create(UIControlledApplication application)
        {
            if (application == null || _instance != null)
            {
                return false;
            }
            try
            {
                AWBar aw_bar = new AWBar();

                // registers AWBAR as a dockable pane resource in the designated RevitUI
                application.RegisterDockablePane(Aw_Application._aw_bar_guid, StringLookup.Lookup("", 61580), aw_bar);

                // Setup is also invoked here with a locally created data object. Because _is_ready
                // lets SetupDockablePane run only once, only the first invocation, from whichever
                // caller, configures anything.
                DockablePaneProviderData data = new DockablePaneProviderData();
                aw_bar.SetupDockablePane(data);

                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Provider callback: docks the page at the bottom and keeps it hidden until ToggleDisplay
        /// or SetVisible shows it.
        /// </summary>
        public void SetupDockablePane(DockablePaneProviderData data)
        {
            // prevents re-executing of setting the dockable pane
            if (_is_ready == true)
            {
                return;
            }
            _is_ready = true;

            data.FrameworkElement = this;
            data.InitialState = new DockablePaneState
            {
                DockPosition = DockPosition.Bottom
            };

            data.VisibleByDefault = false;
        }

        /// <summary>
        /// These getters return null before Create has built the instance; the button overload of
        /// _addShortcutButtonToBar then skips the button.
        /// </summary>
        public static AWBarButton GetPlayButton()
        {
            return _instance?._btn_aw_play;
        }

        public static AWBarButton GetPauseButton()
        {
            return _instance?._btn_aw_pause;
        }

        public static AWBarButton GetNextButton()
        {
            return _instance?._btn_aw_next;
        }

        public static AWBarButton GetPreviousButton()
        {
            return _instance?._btn_aw_prev;
        }

        public static AWBarButton GetEditItemButton()
        {
            return _instance?._btn_aw_edit_item;
        }

        // Updates the availability of the awbar's internal elements.
        public static void UpdateAvailability()
        {
            if (_instance == null)
            {
                return;
            }

            // Compared with the cached value, so the panel's enabled state changes and a redraw is
            // requested only on transitions. InvalidateVisual leads to OnRender, which picks the
            // play and pause icons again.
            bool available = IsAvailable();
            if (available == _fit_content_availability)
            {
                return;
            }

            _fit_content_availability = available;
            _instance.BarBox.IsEnabled = available;
            _instance.InvalidateVisual();
        }

        /// <summary>
        /// Flips the pane between shown and hidden. The pane is fetched through the current UI
        /// document, or otherwise through a UIApplication wrapped around the current document's
        /// application; an exception or a missing pane ends the call silently. Showing also
        /// rebuilds the current section and sets the floating height, and both branches sync the
        /// internal flag, the application's flag, the ribbon icon and a debug log line.
        /// </summary>
        public static void ToggleDisplay()
        {
            if (_instance == null)
            {
                return;
            }

            DockablePane pane = null;

            try
            {
                if (Aw_Application._current_uidoc != null)
                {
                    pane = Aw_Application._current_uidoc.Application.GetDockablePane(Aw_Application._aw_bar_guid);
                }
                else if (Aw_Application._current_document != null)
                {
                    pane = new UIApplication(Aw_Application._current_document.Application).GetDockablePane(Aw_Application._aw_bar_guid);
                }
            }
            catch (Exception)
            {
                return;
            }

            // the passed pane is a nullptr if the plug-in is not loaded in the respective project environment
            if (pane == null)
            {
                return;
            }

            // remembers the dockable pane the first time it is found
            if (_dockable_pane_result_bar == null)
            {
                // Caching the pane is what lets RefreshCurrentSection and LayoutCurrentSection run
                // at all.
                _dockable_pane_result_bar = pane;
            }

            // hides or shows the plug-in depending on its state
            if (pane.IsShown())
            {
                pane.Hide();
                _instance._is_internally_visible = false;
                Aw_Application._show_results_bar = false;
            }
            else
            {
                pane.Show();
                // The pane was cached above before this call, so even the first show builds the
                // section.
                _instance.RefreshCurrentSection();
                FixPaneHeight();
                _instance._is_internally_visible = true;
                Aw_Application._show_results_bar = true;
            }

            Aw_Application._show_hide_results_bar_button.toggleIcon(Aw_Application._show_results_bar);

            Aw_Application.logDebugMessage(StringLookup.Lookup("", 57547), StringLookup.Lookup("", 60146), Aw_Application._show_results_bar ? StringLookup.Lookup("", 59065) : StringLookup.Lookup("", 63421));
        }

        /// <summary>
        /// Syncs the internal flag with the pane's real state without showing or hiding anything;
        /// it also caches the pane on first discovery.
        /// </summary>
        public static void UpdateInternalVisibilty()
        {
            if (_instance == null)
            {
                return;
            }

            DockablePane pane = null;

            try
            {
                if (Aw_Application._current_uidoc != null)
                {
                    pane = Aw_Application._current_uidoc.Application.GetDockablePane(Aw_Application._aw_bar_guid);
                }
                else if (Aw_Application._current_document != null)
                {
                    pane = new UIApplication(Aw_Application._current_document.Application).GetDockablePane(Aw_Application._aw_bar_guid);
                }
            }
            catch (Exception)
            {
                return;
            }

            // the passed pane is a nullptr if the plug-in is not loaded in the respective project environment
            if (pane == null)
            {
                return;
            }

            // remembers the dockable pane the first time it is found
            if (_dockable_pane_result_bar == null)
            {
                _dockable_pane_result_bar = pane;
            }

            _instance._is_internally_visible = pane.IsShown();
        }

        /// <summary>
        /// Applies a requested state only when it matches the internal flag, which holds the bar's
        /// last chosen state. Example: with the flag true, a suggestion of true shows a pane that
        /// was hidden, while false is ignored; with the flag false, only false is acted on.
        /// </summary>
        public static void SuggestVisibility(bool status)
        {
            if (_instance == null)
            {
                return;
            }

            if (_instance._is_internally_visible != status)
            {
                return;
            }

            SetVisible(status, true);
        }

        /// <summary>
        /// Shows or hides the pane, returning before the internal flag is touched when the pane
        /// already has the requested state. With updateInternal false the pane changes but the flag
        /// does not, so a later SuggestVisibility with the old flag value can restore the previous
        /// state.
        /// </summary>
        public static void SetVisible(bool status, bool updateInternal = true)
        {
            if (_instance == null)
            {
                return;
            }

            DockablePane pane = null;

            try
            {
                if (Aw_Application._current_uidoc != null)
                {
                    pane = Aw_Application._current_uidoc.Application.GetDockablePane(Aw_Application._aw_bar_guid);
                }
                else if (Aw_Application._current_document != null)
                {
                    pane = new UIApplication(Aw_Application._current_document.Application).GetDockablePane(Aw_Application._aw_bar_guid);
                }
            }
            catch (Exception)
            {
                return;
            }

            // the passed pane is a nullptr if the plug-in is not loaded in the respective project environment
            if (pane == null)
            {
                return;
            }

            // remembers the dockable pane the first time it is found
            if (_dockable_pane_result_bar == null)
            {
                _dockable_pane_result_bar = pane;
            }

            if (pane.IsShown() == status)
            {
                return;
            }

            if (updateInternal)
            {
                _instance._is_internally_visible = status;
            }

            if (status == false)
            {
                pane.Hide();
            }
            else
            {
                pane.Show();
                _instance.RefreshCurrentSection();
                FixPaneHeight();
            }
        }

        /// <summary>
        /// Gets an AvalonDock DockingManager as the parent, through Function.getParentx, of the
        /// first child frame control under the main window. It then finds the layout content whose
        /// ContentId is this pane's GUID and sets its floating height to 96. A missing control,
        /// manager or content ends the call quietly.
        /// </summary>
        private static void FixPaneHeight()
        {
            UIFramework.MFCMDIChildFrameControl[] controls = Function.getChildFrameControls(UIFramework.MainWindow.getMainWnd());
            if (controls.Length == 0)
            {
                return;
            }

            DockingManager manager = Function.getParentx(controls[0]) as DockingManager;
            if (manager == null)
            {
                return;
            }

            LayoutRoot layoutRoot = manager.Layout;
            // Both sides are lowercased, so the match ignores the letter case of the GUID text.
            string content_id = Aw_Application._aw_bar_guid.Guid.ToString().ToLowerInvariant();
            LayoutContent content = layoutRoot.Descendents().OfType<LayoutContent>()
                .Where(element => element != null && string.IsNullOrEmpty(element.ContentId) == false && content_id == element.ContentId.ToLowerInvariant())
                .FirstOrDefault();

            if (content != null)
            {
                // Only the floating height is set; the size of a docked pane is not changed here.
                content.FloatingHeight = 96.0;
            }
        }

        /// <summary>
        /// Sets the play and pause images directly, then pumps the Windows Forms message queue with
        /// DoEvents so the new images can be drawn while the caller keeps the UI thread busy.
        /// </summary>
        public static void SetSimulationStatus(BitmapImage play, BitmapImage pause)
        {
            if (_instance == null)
            {
                return;
            }

            _instance._btn_aw_play.GetImage().Source = play;
            _instance._btn_aw_pause.GetImage().Source = pause;
            System.Windows.Forms.Application.DoEvents();
        }

        /// <summary>
        /// Static gate for every section command: the command runs only when a transfer class
        /// exists and the cached availability is true, and is otherwise dropped without notice.
        /// </summary>
        public static void RunCommand(string commandName)
        {
            if (Aw_Application.AW_transfer_class == null || _fit_content_availability == false)
            {
                return;
            }

            Aw_Application.AW_transfer_class.runCommand(commandName);
        }

        /// <summary>
        /// Picks the icons from the simulation state on every render. Running: pause icon 0, play
        /// icon 1. Stopped and ready: pause 1, play 0. Stopped and not ready: pause 1, play 2.
        /// Unavailable, or no transfer class: both 0.
        /// </summary>
        protected override void OnRender(DrawingContext drawingContext)
        {
            if (IsAvailable() == true && Aw_Application.AW_transfer_class != null)
            {
                if (Aw_Application.AW_transfer_class.isSimulationRunning() == true)
                {
                    _btn_aw_pause.GetImage().Source = Aw_Application._aw_btn_pause_icon[0];
                    _btn_aw_play.GetImage().Source = Aw_Application._aw_btn_play_icon[1];
                }
                else
                {
                    _btn_aw_pause.GetImage().Source = Aw_Application._aw_btn_pause_icon[1];
                    if (Aw_Application.AW_transfer_class.isReadyToRun() == true)
                    {
                        _btn_aw_play.GetImage().Source = Aw_Application._aw_btn_play_icon[0];
                    }
                    else
                    {
                        _btn_aw_play.GetImage().Source = Aw_Application._aw_btn_play_icon[2];
                    }
                }
            }
            else
            {
                _btn_aw_pause.GetImage().Source = Aw_Application._aw_btn_pause_icon[0];
                _btn_aw_play.GetImage().Source = Aw_Application._aw_btn_play_icon[0];
            }

            base.OnRender(drawingContext);
        }

        private static bool IsAvailable()
        {
            /*
             * The bar is unavailable while the plug-in is locked, no document
             * is open or the transfer class has not been initialized.
             */
            if (Aw_Application._plugin_locked == true || Aw_Application._current_document == null || Aw_Application.AW_transfer_class == null)
            {
                return false;
            }

            /*
             * The open document must be the model the plug-in works on.
             */
            try
            {
                // Both the path and the title must match the stored model. A document whose title
                // matches but whose path differs counts as unavailable, as does any exception
                // while reading them.
                if (Aw_Application._current_document.PathName != Aw_Application._model_path || Aw_Application._current_document.Title != Aw_Application._model_title)
                {
                    return false;
                }
            }
            catch (Exception)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Because of the equality check, only Ctrl held alone suppresses paging; Ctrl together
        /// with another modifier does not. Paging also stays off until availability is cached as
        /// true.
        /// </summary>
        private void _onMouseWheel(object sender, MouseWheelEventArgs e)
        {
            if (System.Windows.Forms.Control.ModifierKeys == System.Windows.Forms.Keys.Control || _fit_content_availability == false)
            {
                return;
            }

            if (_page_scrolled_preemptive)
            {
                _page_scrolled_preemptive = false;
                return;
            }

            _page_scrolled_preemptive = true;
            // A positive delta, the wheel rolled away from the user, goes to the previous section;
            // zero or a negative delta goes to the next one.
            if (e.Delta > 0)
            {
                _showPreviousSection(null, null);
            }
            else
            {
                _showNextSection(null, null);
            }
        }

        private void _onSizeChanged(object sender, SizeChangedEventArgs e)
        {
            LayoutCurrentSection();
        }

        /// <summary>
        /// Starts the simulations and sets matching icons on the ribbon buttons' large images and
        /// on the bar's own images. The next OnRender may replace the bar images again according to
        /// the live state.
        /// </summary>
        private void _onPlayClicked(object sender, RoutedEventArgs args)
        {
            if (Aw_Application.AW_transfer_class == null)
            {
                return;
            }

            Aw_Application.AW_transfer_class.RunSimulations();
            Aw_Application._btn_aw_pause.LargeImage = Aw_Application._aw_btn_pause_icon[1];
            Aw_Application._btn_aw_play.LargeImage = Aw_Application._aw_btn_play_icon[0];
            _btn_aw_pause.GetImage().Source = Aw_Application._aw_btn_pause_icon[1];
            _btn_aw_play.GetImage().Source = Aw_Application._aw_btn_play_icon[0];
        }

        /// <summary>
        /// Mirror of play: pauses the simulations and swaps the icon indices the other way.
        /// </summary>
        private void _onPauseClicked(object sender, RoutedEventArgs args)
        {
            if (Aw_Application.AW_transfer_class == null)
            {
                return;
            }

            Aw_Application.AW_transfer_class.PauseSimulations();
            Aw_Application._btn_aw_pause.LargeImage = Aw_Application._aw_btn_pause_icon[0];
            Aw_Application._btn_aw_play.LargeImage = Aw_Application._aw_btn_play_icon[1];
            _btn_aw_pause.GetImage().Source = Aw_Application._aw_btn_pause_icon[0];
            _btn_aw_play.GetImage().Source = Aw_Application._aw_btn_play_icon[1];
        }

        /// <summary>
        /// Wraps around: stepping back from 0 lands on the last of the ten sections, index 9.
        /// </summary>
        private void _showPreviousSection(object sender, RoutedEventArgs args)
        {
            currentlyDisplayedParameterIndex--;
            if (currentlyDisplayedParameterIndex < 0)
            {
                currentlyDisplayedParameterIndex = _bar_sections.Count - 1;
            }
            RefreshCurrentSection();
        }

        /// <summary>
        /// Wraps forward: stepping past index 9 returns to 0.
        /// </summary>
        private void _showNextSection(object sender, RoutedEventArgs args)
        {
            currentlyDisplayedParameterIndex++;
            if (currentlyDisplayedParameterIndex >= _bar_sections.Count)
            {
                currentlyDisplayedParameterIndex = 0;
            }
            RefreshCurrentSection();
        }

        /// <summary>
        /// Full rebuild of the current section; does nothing until the pane is cached. The index is
        /// clamped first, so an out-of-range value falls back to the nearest end instead of
        /// throwing.
        /// </summary>
        private void RefreshCurrentSection()
        {
            if (_bar_sections.Count == 0 || _dockable_pane_result_bar == null)
            {
                return;
            }

            if (currentlyDisplayedParameterIndex < 0)
            {
                currentlyDisplayedParameterIndex = 0;
            }
            else if (currentlyDisplayedParameterIndex >= _bar_sections.Count)
            {
                currentlyDisplayedParameterIndex = _bar_sections.Count - 1;
            }

            _bar_sections[currentlyDisplayedParameterIndex].Refresh();
        }

        /// <summary>
        /// Lighter counterpart of RefreshCurrentSection, used on resize: it keeps the items and
        /// only recomputes the spacer widths.
        /// </summary>
        private void LayoutCurrentSection()
        {
            if (_bar_sections.Count == 0 || _dockable_pane_result_bar == null)
            {
                return;
            }

            if (currentlyDisplayedParameterIndex < 0)
            {
                currentlyDisplayedParameterIndex = 0;
            }
            else if (currentlyDisplayedParameterIndex >= _bar_sections.Count)
            {
                currentlyDisplayedParameterIndex = _bar_sections.Count - 1;
            }

            _bar_sections[currentlyDisplayedParameterIndex].LayoutSpacers();
        }

        /// <summary>
        /// Entry point for pushed values. Names ending in a certain suffix are cut to their first
        /// ten characters, then the sections are asked in list order. The first section that
        /// accepts ends the search, and its row is laid out again only when it is the section on
        /// screen and the pane is shown. A value that no section accepts is dropped.
        /// </summary>
        public static void UpdateParameters(UpdateNodeParameter.NodeParamUpdate param)
        {
            if (_instance == null)
            {
                return;
            }
            if (param._parameter_name.EndsWith(StringLookup.Lookup("", 61282)))
            {
                // Changes the name on the passed object itself, before any section sees it.
                param._parameter_name = param._parameter_name.Substring(0, 10);
            }

            for (int count = 0; count < _instance._bar_sections.Count; count++)
            {
                if (_instance._bar_sections[count].TryUpdateIndicator(param._parameter_name, param._str_value, param._unique_id) == false)
                {
                    continue;
                }

                // A section that is not on screen still stores the value in its indicators;
                // Refresh recomputes its layout when it is next shown.
                if (_instance.currentlyDisplayedParameterIndex == count && _dockable_pane_result_bar != null && _dockable_pane_result_bar.IsShown())
                {
                    _instance._bar_sections[count].LayoutSpacers();
                }
                return;
            }
        }
    }
}
