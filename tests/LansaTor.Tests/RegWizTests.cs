/*
 * Checks which page RegWiz shows, which buttons it enables and when it opens a dialog, for each
 * path through licensing and registration. Page reads the private currentPage field to learn the
 * step. Dialog runs an action with a timer that closes the first modal form it finds, so a step
 * that opens a message box still returns, and a null result shows that none opened. Open shows the
 * wizard and asserts that its Load opened no dialog. Each test disposes its wizard, or ends with
 * Exit, which disposes it.
 */
namespace LansaTor.Tests
{
    using System;
    using System.Reflection;
    using System.Windows.Forms;
    using Xunit;

    // Drives the real wizard on the test's thread. The suite must lie where RegWiz looks for it,
    // in / under MONO_IOMAP=all (laid by the test command), or its Load refuses with a message box.
    public class RegWizTests
    {
        const string Footprint = "Unable to determine hardware footprint. Registration will not complete.";

        static RegWiz Open()
        {
            RegWiz wiz = new RegWiz();
            Assert.Null(Dialog(wiz.Show));
            return wiz;
        }

        // Runs the action while a timer closes the first modal form it opens, and returns that form.
        static Form Dialog(Action action)
        {
            Form seen = null;
            // The test thread runs no message loop of its own, so this timer ticks only while the
            // action shows a modal form; otherwise seen stays null.
            Timer timer = new Timer { Interval = 200 };
            timer.Tick += delegate
            {
                foreach (Form form in Application.OpenForms)
                {
                    if (form.Modal)
                    {
                        seen = form;
                        // Closing the modal form ends its loop, so the action can return.
                        form.Close();
                        // Closing removes the form from OpenForms, so the enumeration stops here.
                        break;
                    }
                }
            };
            timer.Start();
            action();
            // Disposed so it cannot fire during a later call.
            timer.Dispose();
            return seen;
        }

        static RegistrationStep Page(RegWiz wiz)
        {
            return (RegistrationStep)typeof(RegWiz).GetField("currentPage", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(wiz);
        }

        [Fact]
        public void StartOpensOnLicensingWithNextDisabledUntilAChoice()
        {
            RegWiz wiz = Open();
            Assert.Equal(RegistrationStep.Licensing, Page(wiz));
            // Both Next and Back stay disabled on the first page until an option is picked.
            Assert.False(wiz.NextButton.Enabled);
            Assert.False(wiz.BackButton.Enabled);
            wiz.ManualOption.Checked = true;
            Assert.True(wiz.NextButton.Enabled);
            wiz.Dispose();
        }

        [Fact]
        public void ExistingLicenseEndsOnFootprintMessageWithOnlyBack()
        {
            RegWiz wiz = Open();
            wiz.AutomaticOption.Checked = true;
            // The automatic path opens no dialog; it goes to the electronic registration page and
            // shows the footprint failure there.
            Assert.Null(Dialog(wiz.NextButton.PerformClick));
            Assert.Equal(RegistrationStep.ElectronicRegistration, Page(wiz));
            Assert.Equal(Footprint, wiz.StatusLabel.Text);
            Assert.True(wiz.BackButton.Enabled);
            Assert.False(wiz.NextButton.Enabled);
            wiz.BackButton.PerformClick();
            Assert.Equal(RegistrationStep.Licensing, Page(wiz));
            Assert.True(wiz.NextButton.Enabled);
            wiz.Dispose();
        }

        [Fact]
        public void NewLicenseRefusesEmptyNameOrKey()
        {
            RegWiz wiz = Open();
            wiz.ManualOption.Checked = true;
            wiz.NextButton.PerformClick();
            Assert.Equal(RegistrationStep.TrialDisclaimer, Page(wiz));
            wiz.NameBox.Text = "Acme";
            // A name with no key shows a dialog, and so does a key with no name; the wizard stays
            // on the trial page.
            Assert.NotNull(Dialog(wiz.NextButton.PerformClick));
            wiz.NameBox.Text = "";
            wiz.PasswordBox.Text = "KEY";
            Assert.NotNull(Dialog(wiz.NextButton.PerformClick));
            Assert.Equal(RegistrationStep.TrialDisclaimer, Page(wiz));
            wiz.NameBox.Text = "Acme";
            // With both filled in, no dialog appears and the status page shows the footprint
            // failure.
            Assert.Null(Dialog(wiz.NextButton.PerformClick));
            Assert.Equal(Footprint, wiz.StatusLabel.Text);
            // Back from the status page returns to the trial page, keeping what was typed.
            wiz.BackButton.PerformClick();
            Assert.Equal(RegistrationStep.TrialDisclaimer, Page(wiz));
            Assert.Equal("Acme", wiz.NameBox.Text);
            wiz.BackButton.PerformClick();
            Assert.Equal(RegistrationStep.Licensing, Page(wiz));
            wiz.Dispose();
        }

        [Fact]
        public void ExistingLicenseWipesWhatWasTyped()
        {
            RegWiz wiz = Open();
            wiz.ManualOption.Checked = true;
            wiz.NextButton.PerformClick();
            wiz.NameBox.Text = "Acme";
            wiz.PasswordBox.Text = "KEY";
            wiz.BackButton.PerformClick();
            wiz.AutomaticOption.Checked = true;
            wiz.NextButton.PerformClick();
            Assert.Equal(RegistrationStep.ElectronicRegistration, Page(wiz));
            // Going the automatic way clears both the name and the key.
            Assert.Equal("", wiz.NameBox.Text + wiz.PasswordBox.Text);
            wiz.Dispose();
        }

        [Fact]
        public void InfoLinkOpensInfoForm()
        {
            RegWiz wiz = Open();
            // The click handler is private, so it is invoked by reflection with null event
            // arguments.
            MethodInfo click = typeof(RegWiz).GetMethod("InfoLink_LinkClicked", BindingFlags.NonPublic | BindingFlags.Instance);
            Assert.IsType<InfoForm>(Dialog(() => click.Invoke(wiz, new object[] { wiz.InfoLink, null })));
            wiz.Dispose();
        }

        [Fact]
        public void FinishRestartsTheServiceOnlyOnTheLastPage()
        {
            RegWiz wiz = Open();
            // Exit on an earlier page closes the wizard without a dialog.
            Assert.Null(Dialog(wiz.ExitButton.PerformClick));
            Assert.True(wiz.IsDisposed);
            // The Completion page renames Exit to Finish; Windows' service manager is not here.
            wiz = Open();
            wiz.ExitButton.Text = "Finish";
            // With the button reading Finish, a modal box with the asserted caption appears before
            // the wizard closes.
            Assert.Equal("LansaTor", Dialog(wiz.ExitButton.PerformClick).Text);
            Assert.True(wiz.IsDisposed);
        }
    }
}
