/*
 * Tests NETXP pieces used by X-Mark: task pane links, the Wizard and Dialog forms, Serialize and
 * Deserialize, TaskbarNotifier and FlagsEditor. ShowAndClick shows a form modally and runs the
 * clicks from its Shown event, and Pump sleeps in 10 ms steps while processing messages so that
 * timers and layout can run.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Design;
using System.IO;
using System.Threading;
using System.Windows.Forms;
using System.Windows.Forms.Design;
using Cylerio.NETXP.Components;
using Cylerio.NETXP.Controls;
using Cylerio.NETXP.Utility;
using Xunit;

namespace CSTests
{
	public class NETXPTests
	{
		public class Settings
		{
			public string Name;
			public int Count;
		}

		[Flags]
		public enum Drives
		{
			None = 0,
			A = 1,
			B = 2,
			C = 4,
			/// <summary>
			/// A value made of two other flags, used to check how the editor lists such values.
			/// </summary>
			AB = A | B
		}

		public class Config
		{
			private Drives drives = Drives.A;

			/// <summary>
			/// With this attribute, TypeDescriptor hands out a FlagsEditor for the property.
			/// </summary>
			[Editor(typeof(FlagsEditor), typeof(UITypeEditor))]
			public Drives Drives
			{
				get { return drives; }
				set { drives = value; }
			}
		}

		/// <summary>
		/// The property grid's side of a drop-down edit: hands the control to the test.
		/// </summary>
		private class StartupDialog : Dialog
		{
		}

		private static void Pump(int ms)
		{
			// Runs ms / 10 rounds, so Pump(300) does 30 sleeps of 10 ms, each followed by
			// DoEvents.
			for (int i = 0; i < ms / 10; i++)
			{
				Thread.Sleep(10);
				Application.DoEvents();
			}
		}

		/// <summary>
		/// Shows the form modally and clicks; a form that the clicks left open ends with Abort.
		/// </summary>
		private static DialogResult ShowAndClick(Form form, Action clicks)
		{
			form.Shown += delegate
			{
				clicks();
				// Setting DialogResult closes a modal form, so ShowDialog returns even when the
				// clicks did not close it.
				if (form.DialogResult == DialogResult.None)
					form.DialogResult = DialogResult.Abort;
			};
			return form.ShowDialog();
		}

		private static string TempFile()
		{
			// A GUID name gives a file that does not exist yet.
			return Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".xml");
		}

		[Fact]
		public void TaskPaneLinkClickRaisesLinkClicked()
		{
			using (Form form = new Form())
			{
				XPTaskPane pane = new XPTaskPane();
				pane.Dock = DockStyle.Fill;
				string clicked = null;
				// Two groups, each holding two links with image and text; the link text is "Link "
				// followed by the group and link numbers.
				for (int g = 0; g < 2; g++)
				{
					XPTaskPaneGroup group = new XPTaskPaneGroup();
					group.TitleText = "Group " + g;
					group.Bounds = new Rectangle(16, 16 + 96 * g, 176, 80);
					for (int i = 0; i < 2; i++)
					{
						XPLink link = new XPLink();
						link.Text = "Link " + g + i;
						link.Image = new Bitmap(16, 16);
						link.Bounds = new Rectangle(8, 32 + 24 * i, 152, 16);
						link.LinkClicked += delegate(object s, LinkLabelLinkClickedEventArgs e) { clicked = ((Control)s).Text; };
						group.Controls.Add(link);
					}
					pane.Controls.Add(group);
				}
				form.Controls.Add(pane);
				form.Show();
				// Lets the form finish showing and laying out before the link is hit.
				Pump(100);

				XPTaskPaneGroup second = (XPTaskPaneGroup)pane.Controls[1];
				// WizardBase.AttachTo counts the header as the group's first child.
				Assert.Equal("title", second.Controls[0].Name);
				// Index 2 is the second link of the second group, "Link 11", because index 0 is
				// the title.
				XPLink target = (XPLink)second.Controls[2];
				// A point on the drawn text, which starts after the 20-pixel image.
				int x = 20 + TextRenderer.MeasureText(target.Text, target.Font).Width * 3 / 4;
				// Move, down and up at y 8, half the link's height, make up a left click on the
				// text.
				foreach (string handler in new[] { "OnMouseMove", "OnMouseDown", "OnMouseUp" })
					NETXPRebarTests.Call(target, handler, new MouseEventArgs(MouseButtons.Left, 1, x, 8, 0));
				Assert.Equal("Link 11", clicked);
			}
		}

		[Fact]
		public void WizardMovesWithNextAndBackFinishesWithOKAndCancels()
		{
			Wizard wizard = new Wizard();
			for (int i = 1; i <= 3; i++)
				wizard.WizardPages.TabPages.Add(new TabPage("Page " + i));
			// Each flag starts at the opposite of the expected value, so the asserts show that it
			// was set.
			bool nextOnLast = true, okOnLast = false;
			int afterBack = -1;
			Assert.Equal(DialogResult.OK, ShowAndClick(wizard, delegate
			{
				// Two Nexts reach the third and last page, where Next is hidden and OK is shown;
				// Back then returns to index 1.
				wizard.NextButton.PerformClick();
				wizard.NextButton.PerformClick();
				nextOnLast = wizard.NextButton.Visible;
				okOnLast = wizard.OKBtn.Visible;
				wizard.BackButton.PerformClick();
				afterBack = wizard.WizardPages.SelectedIndex;
				wizard.NextButton.PerformClick();
				wizard.OKBtn.PerformClick();
			}));
			Assert.False(nextOnLast);
			Assert.True(okOnLast);
			Assert.Equal(1, afterBack);

			Wizard cancelled = new Wizard();
			cancelled.WizardPages.TabPages.Add(new TabPage("Page 1"));
			cancelled.WizardPages.TabPages.Add(new TabPage("Page 2"));
			Assert.Equal(DialogResult.Cancel, ShowAndClick(cancelled, delegate { cancelled.CancelBtn.PerformClick(); }));
		}

		[Fact]
		public void SerializeThenDeserializeRoundTrips()
		{
			string path = TempFile();
			Settings settings = new Settings();
			settings.Name = "Diag";
			settings.Count = 12;
			Utility.Serialize(settings, path, false);
			Settings read = (Settings)Utility.Deserialize(path, typeof(Settings));
			Assert.Equal("Diag", read.Name);
			Assert.Equal(12, read.Count);

			// The trial counters rewrite their file with a shorter value.
			Utility.Serialize(10, path, false);
			Utility.Serialize(9, path, false);
			// Reading back 9 shows the file holds only the new value.
			Assert.Equal(9, (int)Utility.Deserialize(path, typeof(int)));
			File.Delete(path);
		}

		[Fact]
		public void DialogReturnsOKAndCancelFromItsButtons()
		{
			StartupDialog ok = new StartupDialog();
			Assert.Equal(DialogResult.OK, ShowAndClick(ok, delegate { ok.OKBtn.PerformClick(); }));
			StartupDialog cancel = new StartupDialog();
			Assert.Equal(DialogResult.Cancel, ShowAndClick(cancel, delegate { cancel.CancelBtn.PerformClick(); }));
		}

		[Fact]
		public void TaskbarNotifierShowsAtBottomRightAndHidesAfterItsTimes()
		{
			TaskbarNotifier notifier = new TaskbarNotifier();
			notifier.Show("XMark", "The XMark service has stopped.", 50, 1000, 50);
			// The first check, after 300 ms, finds the notifier shown; after another 1200 ms it is
			// hidden.
			Pump(300);
			Rectangle area = Screen.PrimaryScreen.WorkingArea;
			Assert.True(notifier.Visible);
			// It sits at the bottom-right corner of the primary screen's working area.
			Assert.Equal(area.Right, notifier.Right);
			Assert.Equal(area.Bottom, notifier.Bottom);
			Pump(1200);
			Assert.False(notifier.Visible);
			notifier.Dispose();
		}

		[Fact]
		public void FlagsEditorSetsAndClearsBitsFromItsCheckBoxes()
		{
			Config config = new Config();
			PropertyDescriptor prop = TypeDescriptor.GetProperties(config)["Drives"];
			UITypeEditor editor = (UITypeEditor)prop.GetEditor(typeof(UITypeEditor));
			Assert.Equal(UITypeEditorEditStyle.DropDown, editor.GetEditStyle(null));
			// Grid serves the editor, and its Show delegate receives the control that the editor
			// drops down, here a CheckedListBox.
			TweaksTests.Grid service = new TweaksTests.Grid();
			service.Show = delegate(Control c)
			{
				CheckedListBox list = (CheckedListBox)c;
				// Unchecks A and checks C, so A becomes C.
				list.SetItemChecked(list.Items.IndexOf(Drives.A), false);
				list.SetItemChecked(list.Items.IndexOf(Drives.C), true);
			};
			prop.SetValue(config, editor.EditValue(null, service, config.Drives));
			Assert.Equal(Drives.C, config.Drives);
		}

		[Fact]
		public void FlagsEditorChecksTheSetFlagsAndListsNoZeroValue()
		{
			TweaksTests.Grid service = new TweaksTests.Grid();
			string shown = null;
			service.Show = delegate(Control c)
			{
				CheckedListBox list = (CheckedListBox)c;
				foreach (object item in list.Items)
					shown += item + (list.GetItemChecked(list.Items.IndexOf(item)) ? "+ " : "- ");
			};
			// Nothing is changed in the list, so A | B comes back as it went in.
			Assert.Equal(Drives.A | Drives.B, new FlagsEditor().EditValue(null, service, Drives.A | Drives.B));
			// AB is checked only because both of its bits are set; None has no box.
			Assert.Equal("A+ B+ AB+ C- ", shown);
		}

		[Fact]
		public void DeserializeOfAMissingFileThrows()
		{
			Assert.ThrowsAny<Exception>(delegate { Utility.Deserialize(TempFile(), typeof(int)); });
		}

		[Fact]
		public void SerializedFileStartsWithTheXmlDeclaration()
		{
			string path = TempFile();
			Utility.Serialize(3, path, false);
			string xml = File.ReadAllText(path);
			File.Delete(path);
			// TuneUp's SaveReport puts its stylesheet line after the first "?>".
			Assert.StartsWith("<?xml", xml);
			// The XML declaration comes before the root element.
			Assert.True(xml.IndexOf("?>") < xml.IndexOf("<int"));
		}
	}
}
