/*
 * Shows a modal dialog that collects a SQL Server name and an authentication mode and turns them
 * into a SqlConnectionStringBuilder. Every edit or radio change calls CheckConnectButtonState,
 * which enables Connect only when the inputs are enough, and the radio handlers also switch the
 * login panel on or off. Connect carries DialogResult.OK, so its Click handler writes into the
 * shared builder cb before the dialog closes. Cancel leaves cb untouched. Callers then read the
 * result through ConnectionString or ConnectionStringBuilder.
 */
using System;
using System.ComponentModel;
using System.Data.SqlClient;
using System.Drawing;
using System.Windows.Forms;

namespace SqlMgmt.Common
{
    public class Connector : Form
    {
        private IContainer components = null;
        private Panel panel1;
        private Button btnConnect;
        private Panel panelLogin;
        private TextBox txtPwd;
        private TextBox txtLogin;
        private Label lblPwd;
        private Label lblUser;
        private RadioButton optSQL;
        private RadioButton optNT;
        private Label lblAuthType;
        private TextBox txtServer;
        private Label lblServer;
        private Button btnCancel;
        /// <summary>
        /// Shared by ServerName, both getters and btnConnect_Click, and it keeps its values after
        /// the form closes.
        /// </summary>
        private SqlConnectionStringBuilder cb;

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Connect starts disabled here, so only the TextChanged and CheckedChanged handlers wired
        /// below can enable it. Layout stays suspended while the children are added.
        /// </summary>
        private void InitializeComponent()
        {
            ComponentResourceManager resources = new ComponentResourceManager(typeof(Connector));
            panel1 = new Panel();
            btnCancel = new Button();
            btnConnect = new Button();
            panelLogin = new Panel();
            txtPwd = new TextBox();
            txtLogin = new TextBox();
            lblPwd = new Label();
            lblUser = new Label();
            optSQL = new RadioButton();
            optNT = new RadioButton();
            lblAuthType = new Label();
            txtServer = new TextBox();
            lblServer = new Label();
            panel1.SuspendLayout();
            panelLogin.SuspendLayout();
            SuspendLayout();
            // panel1
            panel1.BorderStyle = BorderStyle.FixedSingle;
            panel1.Controls.Add(btnCancel);
            panel1.Controls.Add(btnConnect);
            panel1.Controls.Add(panelLogin);
            panel1.Controls.Add(optSQL);
            panel1.Controls.Add(optNT);
            panel1.Controls.Add(lblAuthType);
            panel1.Controls.Add(txtServer);
            panel1.Controls.Add(lblServer);
            panel1.Dock = DockStyle.Fill;
            panel1.Location = new Point(0, 0);
            panel1.Name = "panel1";
            panel1.Size = new Size(359, 219);
            panel1.TabIndex = 0;
            // btnCancel
            btnCancel.DialogResult = DialogResult.Cancel;
            btnCancel.Location = new Point(184, 174);
            btnCancel.Name = "btnCancel";
            btnCancel.Size = new Size(82, 26);
            btnCancel.TabIndex = 7;
            btnCancel.Text = "C&ancel";
            btnCancel.UseVisualStyleBackColor = true;
            // btnConnect
            btnConnect.DialogResult = DialogResult.OK;
            btnConnect.Enabled = false;
            btnConnect.Location = new Point(98, 174);
            btnConnect.Name = "btnConnect";
            btnConnect.Size = new Size(82, 26);
            btnConnect.TabIndex = 6;
            btnConnect.Text = "&Connect";
            btnConnect.UseVisualStyleBackColor = true;
            btnConnect.Click += new EventHandler(btnConnect_Click);
            // panelLogin
            panelLogin.BorderStyle = BorderStyle.FixedSingle;
            panelLogin.Controls.Add(txtPwd);
            panelLogin.Controls.Add(txtLogin);
            panelLogin.Controls.Add(lblPwd);
            panelLogin.Controls.Add(lblUser);
            panelLogin.Location = new Point(113, 84);
            panelLogin.Name = "panelLogin";
            panelLogin.Size = new Size(222, 71);
            panelLogin.TabIndex = 5;
            // txtPwd
            txtPwd.Location = new Point(71, 37);
            txtPwd.Name = "txtPwd";
            txtPwd.PasswordChar = '*';
            txtPwd.Size = new Size(140, 20);
            txtPwd.TabIndex = 9;
            // txtLogin
            txtLogin.Location = new Point(71, 12);
            txtLogin.Name = "txtLogin";
            txtLogin.Size = new Size(140, 20);
            txtLogin.TabIndex = 8;
            txtLogin.TextChanged += new EventHandler(txtLogin_TextChanged);
            // lblPwd
            lblPwd.AutoSize = true;
            lblPwd.Location = new Point(10, 40);
            lblPwd.Name = "lblPwd";
            lblPwd.Size = new Size(53, 13);
            lblPwd.TabIndex = 7;
            lblPwd.Text = "Password";
            // lblUser
            lblUser.AutoSize = true;
            lblUser.Location = new Point(10, 15);
            lblUser.Name = "lblUser";
            lblUser.Size = new Size(33, 13);
            lblUser.TabIndex = 6;
            lblUser.Text = "Login";
            // optSQL
            optSQL.AutoSize = true;
            optSQL.Location = new Point(101, 61);
            optSQL.Name = "optSQL";
            optSQL.Size = new Size(117, 17);
            optSQL.TabIndex = 4;
            optSQL.Text = "SQL Authentication";
            optSQL.UseVisualStyleBackColor = true;
            optSQL.CheckedChanged += new EventHandler(optSQL_CheckedChanged);
            // optNT
            optNT.AutoSize = true;
            optNT.Checked = true;
            optNT.Location = new Point(101, 40);
            optNT.Name = "optNT";
            optNT.Size = new Size(140, 17);
            optNT.TabIndex = 3;
            optNT.TabStop = true;
            optNT.Text = "Windows Authentication";
            optNT.UseVisualStyleBackColor = true;
            optNT.CheckedChanged += new EventHandler(optNT_CheckedChanged);
            // lblAuthType
            lblAuthType.AutoSize = true;
            lblAuthType.Location = new Point(13, 42);
            lblAuthType.Name = "lblAuthType";
            lblAuthType.Size = new Size(75, 13);
            lblAuthType.TabIndex = 2;
            lblAuthType.Text = "Authentication";
            // txtServer
            txtServer.Location = new Point(101, 12);
            txtServer.Name = "txtServer";
            txtServer.Size = new Size(163, 20);
            txtServer.TabIndex = 1;
            txtServer.TextChanged += new EventHandler(txtServer_TextChanged);
            // lblServer
            lblServer.AutoSize = true;
            lblServer.Location = new Point(13, 15);
            lblServer.Name = "lblServer";
            lblServer.Size = new Size(67, 13);
            lblServer.TabIndex = 0;
            lblServer.Text = "Server name";
            // Connector
            AutoScaleDimensions = new SizeF(6F, 13F);
            AutoScaleMode = AutoScaleMode.Font;
            ClientSize = new Size(359, 219);
            Controls.Add(panel1);
            Icon = (Icon)resources.GetObject("$this.Icon");
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "Connector";
            StartPosition = FormStartPosition.CenterScreen;
            Text = "Connect to Server";
            Load += new EventHandler(Connector_Load);
            panel1.ResumeLayout(false);
            panel1.PerformLayout();
            panelLogin.ResumeLayout(false);
            panelLogin.PerformLayout();
            ResumeLayout(false);
        }

        public Connector()
        {
            InitializeComponent();
            // The Checked value set during layout raises no CheckedChanged, so the login panel is
            // disabled here directly.
            optNT.Checked = true;
            panelLogin.Enabled = false;
            // Created after InitializeComponent, so ServerName and the getters work only once the
            // constructor has finished.
            cb = new SqlConnectionStringBuilder();
        }

        private void Connector_Load(object sender, EventArgs e)
        {

        }

        /// <summary>
        /// Read from cb on each call, so it holds only what ServerName or a Connect click has
        /// written so far.
        /// </summary>
        public string ConnectionString
        {
            get
            {
                return cb.ConnectionString;
            }
        }

        /// <summary>
        /// Returns the same instance the dialog fills, so a caller's changes also show up in later
        /// ConnectionString reads.
        /// </summary>
        public SqlConnectionStringBuilder ConnectionStringBuilder
        {
            get
            {
                return cb;
            }
        }

        public string ServerName
        {
            get
            {
                return cb.DataSource;
            }
            set
            {
                cb.DataSource = value;
                // Setting the text box raises TextChanged, so a preset server name can enable
                // Connect.
                txtServer.Text = cb.DataSource;
            }
        }

        /// <summary>
        /// Runs before the dialog closes with OK, so the caller reads a filled-in builder.
        /// "(local)" and "localhost" are lowercased; any other name is uppercased, e.g. "srv01\dev"
        /// becomes "SRV01\DEV".
        /// </summary>
        private void btnConnect_Click(object sender, EventArgs e)
        {
            string DataSource = txtServer.Text;
            if (DataSource.Equals(@"(local)", StringComparison.OrdinalIgnoreCase) ||
                DataSource.Equals(@"localhost", StringComparison.OrdinalIgnoreCase))
            {
                DataSource = txtServer.Text.ToLower();
            }
            else
            {
                DataSource = txtServer.Text.ToUpper();
            }
            cb.DataSource = DataSource;
            // Only IntegratedSecurity changes on the Windows path, so any UserID or Password
            // already in cb stays as it was.
            cb.IntegratedSecurity = optNT.Checked;
            // User name and password go into the builder only for SQL Authentication.
            if (cb.IntegratedSecurity == false)
            {
                cb.UserID = txtLogin.Text;
                cb.Password = txtPwd.Text;
            }
        }

        private void CheckConnectButtonState()
        {
            // Under SQL Authentication only the login is required; an empty password still enables
            // Connect.
            btnConnect.Enabled = !string.IsNullOrEmpty(txtServer.Text) &&
                (optNT.Checked || (optSQL.Checked && !string.IsNullOrEmpty(txtLogin.Text)));
        }

        private void txtServer_TextChanged(object sender, EventArgs e)
        {
            CheckConnectButtonState();
        }

        private void optNT_CheckedChanged(object sender, EventArgs e)
        {
            panelLogin.Enabled = false;
            CheckConnectButtonState();
        }

        private void optSQL_CheckedChanged(object sender, EventArgs e)
        {
            panelLogin.Enabled = true;
            CheckConnectButtonState();
        }

        /// <summary>
        /// The password box has no such handler because the password never affects whether Connect
        /// is enabled.
        /// </summary>
        private void txtLogin_TextChanged(object sender, EventArgs e)
        {
            CheckConnectButtonState();
        }
    }
}
