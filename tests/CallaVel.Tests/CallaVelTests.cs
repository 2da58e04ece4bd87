/*
 * Drives the settings application's WinForms windows in-process and checks what they validate,
 * save and open. Get reads private control fields by reflection, so tests press buttons and set
 * text on the real controls. Handle runs an action that enters a message loop, then uses a timer
 * that fires inside that loop to find the expected form, act on it and dispose it, which lets the
 * action return. Handle calls nest: the outer act opens a second window through its own Handle.
 * The static constructor deletes the settings file before any test, so each run starts from the
 * defaults.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Melretro.RADIUS.Common;
using Melretro.RADIUS.Common.Enums;
using Xunit;

namespace CallaVel.Tests
{
    public class CallaVelTests
    {
        /// <summary>
        /// File names are appended straight onto this folder.
        /// </summary>
        static readonly string Folder = AppDomain.CurrentDomain.BaseDirectory;

        static CallaVelTests()
        {
            // Settings reads the file beside the test assembly, not the service's: start from the defaults.
            File.Delete(Folder + "Melretro.RADIUS.Service.exe.config");
        }

        /// <summary>
        /// GetField returns null for an unknown name, so a misspelt control name fails here with a
        /// NullReferenceException rather than an assertion.
        /// </summary>
        static T Get<T>(object form, string name)
        {
            return (T)form.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form);
        }

        // Runs start, which enters a message loop; once a T is open, runs act on it and ends it.
        static T Handle<T>(Action start, Action<T> act) where T : Form
        {
            T found = null;
            Exception error = null;
            // A Windows Forms timer raises Tick only while a message loop runs on this thread,
            // which is the loop start enters.
            Timer timer = new Timer();
            timer.Tick += delegate
            {
                found = Application.OpenForms.OfType<T>().FirstOrDefault();
                // Ticks that come before the form opens return and keep polling.
                if (found == null) return;
                // Stopped before act, because act may run a nested Handle whose own loop would
                // otherwise raise this tick again.
                timer.Stop();
                try { act(found); } catch (Exception e) { error = e; }
                // Disposing the form closes it, so the loop inside start ends and start returns.
                found.Dispose();
            };
            timer.Start();
            start();
            timer.Dispose();
            // An assertion failure inside act is captured rather than thrown into the message
            // loop, then rethrown here on the test's own stack.
            if (error != null) throw error;
            return found;
        }

        [Fact]
        public void StartOpensMainWindowAndItOpensSettings()
        {
            SettingsForm settings = null;
            // The entry point is invoked with null arguments, so it must take no parameters;
            // inside the main window the settings button opens a SettingsForm, which the empty act
            // closes at once.
            MainForm main = Handle<MainForm>(() => typeof(MainForm).Assembly.EntryPoint.Invoke(null, null),
                m => settings = Handle<SettingsForm>(() => Get<Button>(m, "buttonSettings").PerformClick(), s => { }));

            Assert.NotNull(main);
            Assert.NotNull(settings);
            Assert.True(File.Exists(Folder + "Melretro.RADIUS.Service.exe.config"));
        }

        [Fact]
        public void QueueLengthMustParse()
        {
            using (SettingsForm form = new SettingsForm())
            {
                // Shown so its fields are visible and selectable when ValidateChildren walks them.
                form.Show();
                TextBox field = Get<TextBox>(form, "txtUDPPacketQueueLength");
                ErrorProvider errors = Get<ErrorProvider>(form, "errors");

                field.Text = "abc";
                Assert.False(form.ValidateChildren());
                Assert.Equal("UDP packet queue length should contain maximum 5 numbers", errors.GetError(field));
                // A failed field also switches the tab control to the page that holds it.
                Assert.Same(Get<TabPage>(form, "tabPageService"), Get<TabControl>(form, "tabControl1").SelectedTab);

                field.Text = "100";
                Assert.True(form.ValidateChildren());
                Assert.Equal("", errors.GetError(field));
            }
        }

        [Fact]
        public void AddedUserNameRuleIsSavedAndUsedForAMatchingPacket()
        {
            // Gives Dictionary.Load the two attribute names that the rule cells and the packet
            // below use.
            File.WriteAllText(Folder + "dictionary.acc", "INTEGER Called-Station-Id 30 string 1 0 0 0 1 0 1\nINTEGER Calling-Station-Id 31 string 1 0 0 0 1 0 1\n");
            Dictionary.Load();
            int rules = Settings.Instance.Radius.UserNameExceptions.Count, listed = 0;
            using (SettingsForm form = new SettingsForm())
            {
                form.Show();
                Handle<UserNameRulesForm>(() => Get<Button>(form, "buttonModifyUsernameRules").PerformClick(), f =>
                {
                    DataGridView grid = Get<DataGridView>(f, "gridRules");
                    listed = grid.Rows.Count;
                    Get<Button>(f, "buttonAdd").PerformClick();
                    Get<Button>(f, "buttonAdd").PerformClick();
                    // The Delete key removes the selected rows: the first and last here.
                    grid.Rows[0].Selected = grid.Rows[listed + 1].Selected = true;
                    // OnKeyDown is protected, so it is called by reflection to act as a Delete key
                    // press.
                    typeof(DataGridView).GetMethod("OnKeyDown", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(grid, new object[] { new KeyEventArgs(Keys.Delete) });
                    // One original row and one added row are gone, so the count is back to listed
                    // and the surviving added row is the last, at listed - 1.
                    Assert.Equal(listed, grid.Rows.Count);
                    DataGridViewCellCollection cells = grid.Rows[listed - 1].Cells;
                    cells["EvalAttribute"].Value = "Called-Station-Id";
                    cells["EvalType"].Value = EvaluationType.EqualTo;
                    cells["EvalValue"].Value = "00-11-22";
                    cells["UserNameAttribute"].Value = "Calling-Station-Id";
                    Get<Button>(f, "buttonSave").PerformClick();
                });
            }

            // The grid opened with exactly the rules held in Settings.
            Assert.Equal(rules, listed);
            // The service reads the saved file.
            Settings.Instance.Load();
            RadiusPacket packet = new RadiusPacket(PacketType.Access_Request, 1);
            packet.SetAttrib("Called-Station-Id", "00-11-22", true);
            // The packet's Called-Station-Id equals the rule's value, so the rule supplies the
            // user name attribute.
            Assert.Equal("Calling-Station-Id", packet.GetUserNameAttribName());
        }
    }
}
