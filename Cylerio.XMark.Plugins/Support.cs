/*
 * Three small helpers: Trace passes exceptions to the System.Diagnostics trace listeners as error
 * text, ProxyCfg holds proxy settings in static fields that the whole process shares, and
 * Authenticate is a fixed-size dialog whose three text boxes are public, so the caller reads them
 * after ShowDialog returns.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Cylerio.Support
{
    public class Trace
    {
        /// <summary>
        /// The private constructor leaves only the static member usable.
        /// </summary>
        private Trace()
        {
        }

        /// <summary>
        /// Hands the exception on to the listeners of System.Diagnostics.Trace.
        /// </summary>
        public static void AddException(Exception e)
        {
            System.Diagnostics.Trace.TraceError(e.ToString());
        }
    }
}

namespace Cylerio.Support.Web
{
    /// <summary>
    /// The proxy that the program's web requests use, with the credentials given for it.
    /// </summary>
    public class ProxyCfg
    {
        private ProxyCfg()
        {
        }

        /// <summary>
        /// These fields have no defaults or checks here, so whatever code sets them last decides
        /// what every reader sees.
        /// </summary>
        public static bool UseProxy;

        public static string Server;

        public static int Port;

        public static string User;

        public static string Password;

        public static string Domain;
    }
}

namespace Cylerio.Support.WinForms
{
    /// <summary>
    /// Asks for the user name, password and domain of a proxy server.
    /// </summary>
    public class Authenticate : Form
    {
        public TextBox ProxyUser;
        public TextBox ProxyPassword;
        public TextBox ProxyDomain;
        private Button okButton;
        private Button cancelButton;

        public Authenticate()
        {
            InitializeComponent();
        }

        private void InitializeComponent()
        {
            ProxyUser = new TextBox();
            ProxyPassword = new TextBox();
            ProxyDomain = new TextBox();
            okButton = new Button();
            cancelButton = new Button();
            SuspendLayout();
            string[] labels = { "&User name:", "&Password:", "&Domain:" };
            TextBox[] boxes = { ProxyUser, ProxyPassword, ProxyDomain };
            for (int i = 0; i < boxes.Length; i++)
            {
                Label label = new Label();
                label.Text = labels[i];
                label.Location = new Point(8, 12 + i * 28);
                label.Size = new Size(80, 16);
                boxes[i].Location = new Point(96, 8 + i * 28);
                boxes[i].Size = new Size(160, 20);
                boxes[i].TabIndex = i;
                Controls.Add(label);
                Controls.Add(boxes[i]);
            }
            okButton.Text = "OK";
            okButton.DialogResult = DialogResult.OK;
            okButton.Location = new Point(96, 96);
            okButton.TabIndex = 3;
            cancelButton.Text = "Cancel";
            cancelButton.DialogResult = DialogResult.Cancel;
            cancelButton.Location = new Point(181, 96);
            cancelButton.TabIndex = 4;
            Controls.Add(okButton);
            Controls.Add(cancelButton);
            AcceptButton = okButton;
            CancelButton = cancelButton;
            ClientSize = new Size(264, 128);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterScreen;
            Text = "Proxy Server Login";
            ResumeLayout(false);
        }
    }
}
