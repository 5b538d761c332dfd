// The add-in's commands that drive the viewer, run as the host stand-in presses their buttons on a model,
// through the viewer link (033) to the viewer stand-in; and the ribbon refresh from the viewer's state.
using System.Linq;
using Autodesk.Revit.UI;
using teldavik;
using Xunit;

namespace Teldavik.Tests
{
    /// <summary>
    /// The button state checked here lives in static fields of Aw_Application, so each assertion
    /// reads the ribbon as the last command or refresh left it.
    /// </summary>
    public class ViewerCommandTests
    {
        // A started add-in with the sample model open and its viewer link made (the commands' own start makes it).
        private static AddinSession Booted()
        {
            var s = new AddinSession();
            s.Open();
            // ToggleBar is run to create the viewer link, but it also flips the viewer's bar, so a
            // later test reads BarVisible before toggling it again instead of assuming it.
            s.Run("ToggleBar");
            // The idle lets the viewer's start-up event be handled before a test runs its own
            // commands.
            s.Idle();
            // The caller owns the returned session and disposes it.
            return s;
        }

        [Fact]
        public void AWUndo_and_AWRedo_step_the_viewer_and_the_ribbon_icon_follows()
        {
            using (var s = Booted())
            {
                Assert.NotNull(s.Viewer);
                // The write gives the viewer one change, keyed by room-1, for AWUndo to undo.
                s.Viewer.Write("Aw_Top()", "_name", "Kitchen", "room-1");
                Assert.Equal(Result.Succeeded, s.Run("AWUndo"));
                Assert.Null(s.Viewer.ReadByKey("Aw_Top()", "_name", "room-1"));
                // Icon 1 shows once no undo step is left; after the first write and its undo
                // nothing remains to undo.
                Assert.Same(Aw_Application._aw_btn_undo_icon[1], Aw_Application._btn_aw_undo.LargeImage);

                Assert.Equal(Result.Succeeded, s.Run("AWRedo"));
                Assert.Equal("Kitchen", s.Viewer.ReadByKey("Aw_Top()", "_name", "room-1"));
                // In the same way, the redo button takes icon 1 once its only redo step has been
                // used.
                Assert.Same(Aw_Application._aw_btn_redo_icon[1], Aw_Application._btn_aw_redo.LargeImage);

                s.Viewer.Write("Aw_Top()", "_name", "Hall", "room-1");
                Assert.Equal(Result.Succeeded, s.Run("AWUndo"));
                // After Kitchen, redo and Hall, undoing Hall still leaves the Kitchen write, so
                // the undo button keeps icon 0.
                Assert.Same(Aw_Application._aw_btn_undo_icon[0], Aw_Application._btn_aw_undo.LargeImage);
            }
        }

        [Fact]
        public void Pause_and_play_run_the_simulations_and_swap_the_icons()
        {
            using (var s = Booted())
            {
                Assert.NotNull(s.Viewer);
                Assert.Equal(Result.Succeeded, s.Run("aw_pause"));
                Assert.True(s.Viewer.SimulationsPaused);
                // In this test and the ribbon refresh test, play and pause always show opposite
                // icon indices.
                Assert.Same(Aw_Application._aw_btn_play_icon[1], Aw_Application._btn_aw_play.LargeImage);
                Assert.Same(Aw_Application._aw_btn_pause_icon[0], Aw_Application._btn_aw_pause.LargeImage);

                Assert.Equal(Result.Succeeded, s.Run("aw_play"));
                Assert.False(s.Viewer.SimulationsPaused);
                Assert.Same(Aw_Application._aw_btn_play_icon[0], Aw_Application._btn_aw_play.LargeImage);
                Assert.Same(Aw_Application._aw_btn_pause_icon[1], Aw_Application._btn_aw_pause.LargeImage);
            }
        }

        [Fact]
        public void Selection_mode_commands_set_the_viewer_mode_and_check_their_toggle()
        {
            using (var s = Booted())
            {
                Assert.NotNull(s.Viewer);
                // Each pair holds a command name and the SelectionMode value the viewer must
                // report after it; the values are 0, 1, 2 and 5.
                var modes = new[] { ("SetObjectMode", 0), ("SetWallMode", 1), ("SetRoomMode", 2), ("SetThermalBridgeMode", 5) };
                // The loop starts at the last mode, so the first command must move the check away
                // from object mode and a default state cannot pass.
                for (int i = modes.Length - 1; i >= 0; i--)
                {
                    Assert.Equal(Result.Succeeded, s.Run(modes[i].Item1));
                    Assert.Equal(modes[i].Item2, s.Viewer.SelectionMode);
                    // Exactly the i-th of the four toggles is checked: after SetRoomMode (i = 2)
                    // the expected list is false, false, true, false.
                    Assert.Equal(Enumerable.Range(0, 4).Select(k => k == i), Aw_Application._btn_aw_selection_list.Select(t => t.IsChecked));
                }
            }
        }

        [Fact]
        public void Library_and_screen_commands_open_them_in_the_viewer()
        {
            using (var s = Booted())
            {
                Assert.NotNull(s.Viewer);
                // Each library command must leave OpenedItem equal to its library constant.
                var libraries = new[] { ("ShowLibraryBrowser", AWString.LIB_LIBRARY_BROWSER), ("ShowRTEx", AWString.LIB_RT_EX_XML) };
                foreach (var (command, library) in libraries)
                {
                    Assert.Equal(Result.Succeeded, s.Run(command));
                    Assert.Equal(library, s.Viewer.OpenedItem);
                }

                foreach (var command in new[] { "ShowMaskManager", "ShowReportManager", "ShowResultManager" })
                    Assert.Equal(Result.Succeeded, s.Run(command));
                // The whole list is compared, so the three managers show their dialogs in the
                // order they were run and no earlier step showed one.
                Assert.Equal(new[] { AWString.HOTSPOT_ID_MASK_MANAGER, AWString.HOTSPOT_ID_REPORT_MANAGER, AWString.HOTSPOT_ID_RESULT_MANAGER }, s.Viewer.ShownDialogs);

                // Booted has already toggled the bar once, so the test reads the starting state
                // instead of assuming it.
                bool bar = s.Viewer.BarVisible;
                Assert.Equal(Result.Succeeded, s.Run("ToggleBar"));
                Assert.Equal(!bar, s.Viewer.BarVisible);

                Assert.Equal(Result.Succeeded, s.Run("MeteoConfiguration"));
                // Only the last command the viewer received is checked.
                Assert.Equal("AWC MeteoConfigurationCmd", s.Viewer.Commands.Last());

                Assert.Equal(Result.Succeeded, s.Run("ToggleStatusBar"));
            }
        }

        [Fact]
        public void A_module_command_whose_availability_class_answers_false_is_not_run()
        {
            using (var s = Booted())
            {
                Assert.NotNull(s.Viewer);
                // The unlicensed viewer makes no calculation module available: the host does not run their commands.
                foreach (var command in new[] { "ShowRT2012", "ShowACV", "ShowEN12831", "ShowEnergyPlus" })
                {
                    // The out overload also returns the host's message; Cancelled with
                    // NotAvailable shows that the command was refused without being run.
                    Assert.Equal(Result.Cancelled, s.Run(command, out var message));
                    Assert.Equal(CadHost.HostSession.NotAvailable, message);
                }
                // Nothing was opened or shown, so none of the refused commands reached the viewer.
                Assert.Equal("", s.Viewer.OpenedItem);
                Assert.Empty(s.Viewer.ShownDialogs);
            }
        }

        [Fact]
        public void Viewer_commands_fail_while_there_is_no_viewer_link()
        {
            using (var s = new AddinSession())
            {
                foreach (var command in new[] { "AWUndo", "AWRedo", "aw_play", "aw_pause", "SetObjectMode", "SetWallMode", "SetRoomMode", "SetThermalBridgeMode",
                    "ShowLibraryBrowser", "ShowMaskManager", "ShowReportManager", "ShowResultManager",
                    "ToggleBar", "MeteoConfiguration" })
                    Assert.Equal((command, Result.Failed), (command, s.Run(command)));
                // The failed commands did not create the viewer link either.
                Assert.Null(Aw_Application.AW_transfer_class);
            }
        }

        [Fact]
        public void UpdateRibbonLayout_shows_the_viewers_state_and_locks_when_it_is_gone()
        {
            using (var s = Booted())
            {
                Assert.NotNull(s.Viewer);
                s.Viewer.Write("Aw_Top()", "_name", "Kitchen", "room-1");
                s.Viewer.Visible = false;
                s.Viewer.SimulationsPaused = true;
                s.Viewer.SelectionMode = 5;
                // The viewer's state is set directly, and UpdateRibbonLayout reads it back into
                // the buttons.
                Aw_Application.UpdateRibbonLayout();

                Assert.False(Aw_Application._show_hide_AW_view.IsChecked);
                Assert.Same(Aw_Application._aw_btn_play_icon[0], Aw_Application._btn_aw_play.LargeImage);
                Assert.Same(Aw_Application._aw_btn_pause_icon[1], Aw_Application._btn_aw_pause.LargeImage);
                Assert.Same(Aw_Application._aw_btn_undo_icon[0], Aw_Application._btn_aw_undo.Image);
                Assert.Same(Aw_Application._aw_btn_redo_icon[1], Aw_Application._btn_aw_redo.Image);
                // Selection mode 5 checks the fourth toggle, index 3, the same toggle that
                // SetThermalBridgeMode checks.
                Assert.Equal(new[] { false, false, false, true }, Aw_Application._btn_aw_selection_list.Select(t => t.IsChecked));
                Assert.False(Aw_Application._plugin_locked);

                // Once the viewer has stopped, the next refresh sets _plugin_locked and puts the
                // check back on the first toggle.
                s.Viewer.Stop();
                Aw_Application.UpdateRibbonLayout();
                Assert.True(Aw_Application._plugin_locked);
                Assert.Equal(new[] { true, false, false, false }, Aw_Application._btn_aw_selection_list.Select(t => t.IsChecked));
            }
        }
    }
}
