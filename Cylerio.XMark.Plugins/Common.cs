/*
 * Holds the plugin layer's shared pieces: a serializable error record, three typed list wrappers
 * that raise a Changed event on most edits, a proxy prompt, and static layout helpers for wizard
 * links. Each collection stores its items in a private ArrayList, exposes typed members, and
 * forwards the untyped IList members to them through casts, so both paths end in the same few
 * methods. WebUtility copies a host and port from Settings into the global ProxyCfg after asking
 * the user for credentials. WizardBase shares one static MainForm, which must be assigned before
 * ScaleX, ScaleY or any of its catch blocks run. AttachTo inserts links and pushes existing
 * controls down, and DetachFrom moves them back up by the same DPI-scaled amounts.
 */
using System;
using System.Collections;
using System.Drawing;
using System.Windows.Forms;
using Cylerio.NETXP.Controls;
using Cylerio.Support.Web;
using Cylerio.Support.WinForms;

namespace Cylerio.XMark.Plugins
{
    /// <summary>
    /// Plain record of one tweak failure; all five values can be set through the constructor or the
    /// properties.
    /// </summary>
    [Serializable]
    public class TuneUpError
    {
        private string message;

        private string tuneUpPath;

        private string fix;

        private DateTime when;

        private bool critical;

        public string Message
        {
            get
            {
                return message;
            }
            set
            {
                message = value;
            }
        }

        /// <summary>
        /// The tweak the error belongs to, as "Category/Name".
        /// </summary>
        public string TuneUpPath
        {
            get
            {
                return tuneUpPath;
            }
            set
            {
                tuneUpPath = value;
            }
        }

        public string Fix
        {
            get
            {
                return fix;
            }
            set
            {
                fix = value;
            }
        }

        public DateTime When
        {
            get
            {
                return when;
            }
            set
            {
                when = value;
            }
        }

        public bool Critical
        {
            get
            {
                return critical;
            }
            set
            {
                critical = value;
            }
        }

        /// <summary>
        /// Stores the values exactly as given; nothing is checked, so null text or a default time
        /// pass straight through.
        /// </summary>
        public TuneUpError(string message, string tuneUpPath, string fix, DateTime when, bool critical)
        {
            this.message = message;
            this.tuneUpPath = tuneUpPath;
            this.fix = fix;
            this.when = when;
            this.critical = critical;
        }

        /// <summary>
        /// Leaves every field at its default: null strings, DateTime.MinValue and false.
        /// </summary>
        public TuneUpError()
        {
        }
    }

    /// <summary>
    /// Typed list of TuneUpError. Add, AddRange, Insert, RemoveAt, a successful Remove and the
    /// indexer setter each raise Changed once.
    /// </summary>
    [Serializable]
    public class TuneUpErrorCollection : MarshalByRefObject, IList, ICollection, IEnumerable
    {
        /// <summary>
        /// Backing store; items keep insertion order and duplicates are allowed.
        /// </summary>
        private ArrayList List;

        /// <summary>
        /// Raised after a mutation with null EventArgs; see RaiseChanged.
        /// </summary>
        public event EventHandler Changed;

        public TuneUpErrorCollection()
        {
            List = new ArrayList();
        }

        public void CopyTo(Array array, int index)
        {
            List.CopyTo(array, index);
        }

        public int Add(TuneUpError item)
        {
            int result = List.Add(item);
            RaiseChanged();
            return result;
        }

        /// <summary>
        /// Adds every item first and raises Changed once at the end, so listeners get one
        /// notification per batch, even for an empty array. A null array throws before anything is
        /// added; null elements are stored.
        /// </summary>
        public void AddRange(TuneUpError[] items)
        {
            foreach (TuneUpError value in items)
            {
                List.Add(value);
            }
            RaiseChanged();
        }

        public void Insert(int index, TuneUpError item)
        {
            List.Insert(index, item);
            RaiseChanged();
        }

        /// <summary>
        /// An index outside 0..Count-1 makes the ArrayList read throw ArgumentOutOfRangeException
        /// before anything is removed or announced.
        /// </summary>
        public void RemoveAt(int index)
        {
            TuneUpError tuneUpError = (TuneUpError)List[index];
            List.RemoveAt(index);
            RaiseChanged();
        }

        /// <summary>
        /// Raises Changed only when the item was present. Matching uses Equals; TuneUpError does
        /// not override it, so only the same instance is found.
        /// </summary>
        public void Remove(TuneUpError item)
        {
            if (List.Contains(item))
            {
                List.Remove(item);
                RaiseChanged();
            }
        }

        public bool Contains(TuneUpError item)
        {
            return List.Contains(item);
        }

        public int IndexOf(TuneUpError item)
        {
            return List.IndexOf(item);
        }

        /// <summary>
        /// The getter checks the range itself and throws ArgumentOutOfRangeException naming the
        /// index; the setter relies on ArrayList for the same check and raises Changed only after a
        /// successful store.
        /// </summary>
        public TuneUpError this[int index]
        {
            get
            {
                if (index < 0 || index >= Count)
                {
                    throw new ArgumentOutOfRangeException("index", index.ToString(), "Index out of range.");
                }
                return (TuneUpError)List[index];
            }
            set
            {
                List[index] = value;
                RaiseChanged();
            }
        }

        /// <summary>
        /// Because it is public, it can also be called after an item is edited in place, which no
        /// list operation notices. Handlers receive null as EventArgs.
        /// </summary>
        public void RaiseChanged()
        {
            if (this.Changed != null)
            {
                this.Changed(this, null);
            }
        }

        public bool IsSynchronized => List.IsSynchronized;

        public int Count => List.Count;

        /// <summary>
        /// Locks are taken on the collection object itself, not on the inner ArrayList.
        /// </summary>
        public object SyncRoot => this;

        public IEnumerator GetEnumerator()
        {
            return List.GetEnumerator();
        }

        public bool IsReadOnly => List.IsReadOnly;

        /// <summary>
        /// The untyped IList members cast to TuneUpError and delegate to the typed ones, so they
        /// share the range check and Changed behavior; an object of another type throws
        /// InvalidCastException, while null passes the cast.
        /// </summary>
        object IList.this[int index]
        {
            get
            {
                return this[index];
            }
            set
            {
                this[index] = (TuneUpError)value;
            }
        }

        void IList.Insert(int index, object value)
        {
            Insert(index, (TuneUpError)value);
        }

        void IList.Remove(object value)
        {
            Remove((TuneUpError)value);
        }

        bool IList.Contains(object value)
        {
            return Contains((TuneUpError)value);
        }

        /// <summary>
        /// Empties the list without raising Changed.
        /// </summary>
        public void Clear()
        {
            List.Clear();
        }

        int IList.IndexOf(object value)
        {
            return IndexOf((TuneUpError)value);
        }

        int IList.Add(object value)
        {
            return Add((TuneUpError)value);
        }

        public bool IsFixedSize => List.IsFixedSize;
    }

    /// <summary>
    /// Same shape and event rules as TuneUpErrorCollection, holding Preset items.
    /// </summary>
    [Serializable]
    public class PresetCollection : MarshalByRefObject, IList, ICollection, IEnumerable
    {
        private ArrayList List;

        public event EventHandler Changed;

        public PresetCollection()
        {
            List = new ArrayList();
        }

        /// <summary>
        /// A null lease means remoting never expires this object, so a remote caller's reference
        /// stays usable.
        /// </summary>
        public override object InitializeLifetimeService()
        {
            return null;
        }

        public void CopyTo(Array array, int index)
        {
            List.CopyTo(array, index);
        }

        public int Add(Preset item)
        {
            int result = List.Add(item);
            RaiseChanged();
            return result;
        }

        public void AddRange(Preset[] items)
        {
            foreach (Preset value in items)
            {
                List.Add(value);
            }
            RaiseChanged();
        }

        public void Insert(int index, Preset item)
        {
            List.Insert(index, item);
            RaiseChanged();
        }

        public void RemoveAt(int index)
        {
            Preset preset = (Preset)List[index];
            List.RemoveAt(index);
            RaiseChanged();
        }

        public void Remove(Preset item)
        {
            if (List.Contains(item))
            {
                List.Remove(item);
                RaiseChanged();
            }
        }

        public bool Contains(Preset item)
        {
            return List.Contains(item);
        }

        public int IndexOf(Preset item)
        {
            return List.IndexOf(item);
        }

        public Preset this[int index]
        {
            get
            {
                if (index < 0 || index >= Count)
                {
                    throw new ArgumentOutOfRangeException("index", index.ToString(), "Index out of range.");
                }
                return (Preset)List[index];
            }
            set
            {
                List[index] = value;
                RaiseChanged();
            }
        }

        public void RaiseChanged()
        {
            if (this.Changed != null)
            {
                this.Changed(this, null);
            }
        }

        public bool IsSynchronized => List.IsSynchronized;

        public int Count => List.Count;

        public object SyncRoot => this;

        public IEnumerator GetEnumerator()
        {
            return List.GetEnumerator();
        }

        public bool IsReadOnly => List.IsReadOnly;

        object IList.this[int index]
        {
            get
            {
                return this[index];
            }
            set
            {
                this[index] = (Preset)value;
            }
        }

        void IList.Insert(int index, object value)
        {
            Insert(index, (Preset)value);
        }

        void IList.Remove(object value)
        {
            Remove((Preset)value);
        }

        bool IList.Contains(object value)
        {
            return Contains((Preset)value);
        }

        /// <summary>
        /// As in the other collections, no Changed is raised here.
        /// </summary>
        public void Clear()
        {
            List.Clear();
        }

        int IList.IndexOf(object value)
        {
            return IndexOf((Preset)value);
        }

        int IList.Add(object value)
        {
            return Add((Preset)value);
        }

        public bool IsFixedSize => List.IsFixedSize;
    }

    /// <summary>
    /// Same pattern again for Backup items, including the unlimited remoting lease.
    /// </summary>
    [Serializable]
    public class BackupCollection : MarshalByRefObject, IList, ICollection, IEnumerable
    {
        private ArrayList List;

        public event EventHandler Changed;

        public BackupCollection()
        {
            List = new ArrayList();
        }

        public override object InitializeLifetimeService()
        {
            return null;
        }

        public void CopyTo(Array array, int index)
        {
            List.CopyTo(array, index);
        }

        public int Add(Backup item)
        {
            int result = List.Add(item);
            RaiseChanged();
            return result;
        }

        public void AddRange(Backup[] items)
        {
            foreach (Backup value in items)
            {
                List.Add(value);
            }
            RaiseChanged();
        }

        public void Insert(int index, Backup item)
        {
            List.Insert(index, item);
            RaiseChanged();
        }

        public void RemoveAt(int index)
        {
            Backup backup = (Backup)List[index];
            List.RemoveAt(index);
            RaiseChanged();
        }

        public void Remove(Backup item)
        {
            if (List.Contains(item))
            {
                List.Remove(item);
                RaiseChanged();
            }
        }

        public bool Contains(Backup item)
        {
            return List.Contains(item);
        }

        public int IndexOf(Backup item)
        {
            return List.IndexOf(item);
        }

        public Backup this[int index]
        {
            get
            {
                if (index < 0 || index >= Count)
                {
                    throw new ArgumentOutOfRangeException("index", index.ToString(), "Index out of range.");
                }
                return (Backup)List[index];
            }
            set
            {
                List[index] = value;
                RaiseChanged();
            }
        }

        public void RaiseChanged()
        {
            if (this.Changed != null)
            {
                this.Changed(this, null);
            }
        }

        public bool IsSynchronized => List.IsSynchronized;

        public int Count => List.Count;

        public object SyncRoot => this;

        public IEnumerator GetEnumerator()
        {
            return List.GetEnumerator();
        }

        public bool IsReadOnly => List.IsReadOnly;

        object IList.this[int index]
        {
            get
            {
                return this[index];
            }
            set
            {
                this[index] = (Backup)value;
            }
        }

        void IList.Insert(int index, object value)
        {
            Insert(index, (Backup)value);
        }

        void IList.Remove(object value)
        {
            Remove((Backup)value);
        }

        bool IList.Contains(object value)
        {
            return Contains((Backup)value);
        }

        public void Clear()
        {
            List.Clear();
        }

        int IList.IndexOf(object value)
        {
            return IndexOf((Backup)value);
        }

        int IList.Add(object value)
        {
            return Add((Backup)value);
        }

        public bool IsFixedSize => List.IsFixedSize;
    }

    /// <summary>
    /// Static-only helper; the private constructor blocks instances.
    /// </summary>
    public class WebUtility
    {
        private WebUtility()
        {
        }

        /// <summary>
        /// Prompts only when the settings ask for a proxy and ProxyCfg is not already on with the
        /// same host and port. For example, ProxyCfg on host A port 8080 with settings host A port
        /// 8080 skips the dialog, while settings port 3128 brings it up. Cancelling leaves ProxyCfg
        /// untouched, so the next call prompts again.
        /// </summary>
        public static void InitializeProxySettings(Settings settings)
        {
            if (settings.UseProxyServer && (!ProxyCfg.UseProxy || !ProxyCfg.Server.Equals(settings.ProxyHost) || ProxyCfg.Port != settings.ProxyPort))
            {
                Authenticate authenticate = new Authenticate();
                Cylerio.NETXP.Utility.Utility.SetXPPasswordChar(authenticate.ProxyPassword);
                if (authenticate.ShowDialog() == DialogResult.OK)
                {
                    // Host and port come from the settings, and only the account fields come from
                    // the dialog; setting UseProxy here makes the check above match on the next
                    // call.
                    ProxyCfg.UseProxy = true;
                    ProxyCfg.Server = settings.ProxyHost;
                    ProxyCfg.Port = settings.ProxyPort;
                    ProxyCfg.User = authenticate.ProxyUser.Text;
                    ProxyCfg.Password = authenticate.ProxyPassword.Text;
                    ProxyCfg.Domain = authenticate.ProxyDomain.Text;
                }
                // Reached on both the OK and the cancel path.
                authenticate.Dispose();
            }
        }
    }

    /// <summary>
    /// Static helpers that wizard plugins use to place their entry links; MainForm must be set
    /// first, since the scale helpers and every catch block read it.
    /// </summary>
    public class WizardBase
    {
        public static IMainForm MainForm;

        /// <summary>
        /// Converts a 96-DPI design value to the main form's horizontal DPI, truncating the result:
        /// ScaleX(8) is 8 * 1.25 = 10 at 120 DPI and 12 at 144 DPI.
        /// </summary>
        public static int ScaleX(int value)
        {
            using (Graphics g = Graphics.FromHwnd(MainForm.GetFormObject().Handle))
                return (int)(value * (g.DpiX / 96f));
        }

        /// <summary>
        /// Vertical counterpart; at 120 DPI ScaleY(16) gives 20 and ScaleY(8) gives 10, so links
        /// and gaps grow together.
        /// </summary>
        public static int ScaleY(int value)
        {
            using (Graphics g = Graphics.FromHwnd(MainForm.GetFormObject().Handle))
                return (int)(value * (g.DpiY / 96f));
        }

        /// <summary>
        /// Shifts every direct child of ctl vertically by delta, skipping the controls named title
        /// and image so headers stay in place. A failure on one child is swallowed and the rest
        /// still move; a failure while enumerating the children goes to MainForm with
        /// ErrorLevel.Ignore.
        /// </summary>
        public static void MoveChildren(int delta, Control ctl)
        {
            try
            {
                foreach (Control child in ctl.Controls)
                {
                    try
                    {
                        if (!child.Name.Equals("title") && !child.Name.Equals("image"))
                        {
                            child.Top += delta;
                        }
                    }
                    catch (Exception)
                    {
                    }
                }
            }
            catch (Exception e)
            {
                MainForm.HandleException(e, ErrorLevel.Ignore);
            }
        }

        /// <summary>
        /// Reverses AttachTo using the same scaled sizes: at 96 DPI a link takes 16 plus an 8 gap,
        /// so everything below it moves up 24.
        /// </summary>
        public static void DetachFrom(IMainForm mainForm, XPLink link, XPLink grplink, MenuItem mnuitem)
        {
            try
            {
                int spacing = ScaleY(8);
                int linkHeight = ScaleY(16);
                XPTaskPane taskPane = (XPTaskPane)mainForm.GetTaskPane(mainForm.GetTabControl().TabPages[0]);
                XPTaskPaneGroup firstGroup = (XPTaskPaneGroup)mainForm.GetTaskPaneGroup(taskPane, 0);
                if (link != null)
                {
                    // Removed before MoveChildren runs, so the link itself is not shifted.
                    firstGroup.Controls.Remove(link);
                    // Counts what is left; with one control or none, the group is not shrunk and
                    // the later groups stay where they are.
                    if (firstGroup.Controls.Count > 1)
                    {
                        MoveChildren(-(linkHeight + spacing), firstGroup);
                        firstGroup.Height -= linkHeight + spacing;
                        int groupIndex = 1;
                        XPTaskPaneGroup nextGroup = null;
                        // Walks groups 1, 2, ... until GetTaskPaneGroup returns null, moving each
                        // one up by the freed height; the loop depends on that null to stop.
                        do
                        {
                            nextGroup = (XPTaskPaneGroup)mainForm.GetTaskPaneGroup(taskPane, groupIndex);
                            if (nextGroup != null)
                            {
                                nextGroup.Top -= linkHeight + spacing;
                            }
                            groupIndex++;
                        }
                        while (nextGroup != null);
                    }
                }
                if (mnuitem != null)
                {
                    // The menu item lives in the first top-level menu, where AttachTo inserted it.
                    mainForm.GetMainMenu().MenuItems[0].MenuItems.Remove(mnuitem);
                }
                // AttachTo leaves the grplink out of a full wizard box; then nothing moves here.
                if (grplink != null && mainForm.GetWizards().Controls.Contains(grplink))
                {
                    GroupBox wizards = mainForm.GetWizards();
                    try
                    {
                        // Errors while removing the group link or shifting the wizard box are
                        // swallowed here, not reported.
                        wizards.Controls.Remove(grplink);
                        MoveChildren(-(linkHeight + spacing), wizards);
                    }
                    catch (Exception)
                    {
                    }
                }
            }
            catch (Exception e)
            {
                // Errors from the rest of the method go to the static MainForm, not to the
                // mainForm argument.
                MainForm.HandleException(e, ErrorLevel.Notify);
            }
        }

        /// <summary>
        /// Adds a plugin's link to the first task pane group on the first tab, its menu item to the
        /// top of the first menu, and its group link to the wizard box. At 96 DPI the link lands at
        /// (8, 32) with the group's width minus 16 and a height of 16, and everything it pushes
        /// moves down 24.
        /// </summary>
        public static void AttachTo(IMainForm mainForm, XPLink link, XPLink grplink, MenuItem mnuitem)
        {
            try
            {
                int top = ScaleY(24);
                int spacing = ScaleY(8);
                int linkHeight = ScaleY(16);
                int margin = ScaleX(8);
                XPTaskPane taskPane = (XPTaskPane)mainForm.GetTaskPane(mainForm.GetTabControl().TabPages[0]);
                XPTaskPaneGroup firstGroup = (XPTaskPaneGroup)mainForm.GetTaskPaneGroup(taskPane, 0);
                if (link != null)
                {
                    link.Location = new Point(margin, top + spacing);
                    link.Size = new Size(firstGroup.Width - margin * 2, linkHeight);
                    // Checked before the link is added, so only existing controls are counted; the
                    // shift also runs before Add, so the new link keeps the position set above.
                    if (firstGroup.Controls.Count > 1)
                    {
                        MoveChildren(linkHeight + spacing, firstGroup);
                        firstGroup.Height += linkHeight + spacing;
                        int groupIndex = 1;
                        XPTaskPaneGroup nextGroup = null;
                        // Same walk as in DetachFrom, moving later groups down until
                        // GetTaskPaneGroup returns null.
                        do
                        {
                            nextGroup = (XPTaskPaneGroup)mainForm.GetTaskPaneGroup(taskPane, groupIndex);
                            if (nextGroup != null)
                            {
                                nextGroup.Top += linkHeight + spacing;
                            }
                            groupIndex++;
                        }
                        while (nextGroup != null);
                    }
                    // Left, Top and Right anchors keep the link stretched to the group's width
                    // when the group resizes.
                    link.Anchor = AnchorStyles.Left | AnchorStyles.Top | AnchorStyles.Right;
                    firstGroup.Controls.Add(link);
                }
                if (mnuitem != null)
                {
                    // Index 0 puts the most recently attached plugin's item first.
                    mainForm.GetMainMenu().MenuItems[0].MenuItems.Add(0, mnuitem);
                }
                GroupBox wizards = mainForm.GetWizards();
                // The box takes the group link only while it holds fewer than three controls.
                if (wizards.Controls.Count < 3)
                {
                    if (grplink != null)
                    {
                        // Placed at the top offset without the extra gap that task pane links get,
                        // e.g. (8, 24) at 96 DPI; existing children move down before the link is
                        // added.
                        grplink.Location = new Point(margin, top);
                        grplink.Size = new Size(wizards.Width - margin * 2, linkHeight);
                        MoveChildren(linkHeight + spacing, wizards);
                        grplink.Anchor = AnchorStyles.Left | AnchorStyles.Top | AnchorStyles.Right;
                        wizards.Controls.Add(grplink);
                    }
                }
                // Runs once after all placements, passing the form's current font and
                // Control.DefaultFont.
                MainForm.Scale(MainForm.GetFormObject().Font, Control.DefaultFont);
            }
            catch (Exception e)
            {
                MainForm.HandleException(e, ErrorLevel.Notify);
            }
        }
    }
}
