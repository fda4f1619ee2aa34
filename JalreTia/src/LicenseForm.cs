/*
 * Runs a licensing dialog and the license status check that share one set of registry records. The
 * dialog shows a 25-character serial built from a stored user ID and takes a 25-character number
 * typed into five boxes. When that number is accepted, it writes encrypted fragments under
 * HKEY_CLASSES_ROOT\MSWM and HKEY_LOCAL_MACHINE. The static GetLicenseStatus reads the same
 * fragments back, rejoins split ciphertexts in the order they were written and returns a status
 * code; when no records exist it seeds a trial record through WriteDefaults. Both paths can arm
 * the shared static timer, which re-runs CheckHK, and CheckHK may reopen this dialog or exit the
 * application.
 */
namespace JalreTia
{
	using Telbebex.Common;
	using Microsoft.Win32;
	using System;
	using System.ComponentModel;
	using System.Drawing;
	using System.Globalization;
	using System.Text;
	using System.Windows.Forms;

	/// <summary>
	/// Modal form whose OK path and static members read and write the same registry values, so a
	/// key name or split point changed in one method must be changed in every other method that
	/// touches it.
	/// </summary>
	public class LicenseForm : Form
	{
		/// <summary>
		/// Set only by the one-argument constructor. When true, it is passed to CheckNumber, and on
		/// success the entered number is not written to the {D2B338EC} value.
		/// </summary>
		private bool update;

		private IContainer components;

		private Panel panel1;

		private Panel panel2;

		private Button btnOK;

		private Button btnCancel;

		private Panel contentPanel;

		private Label label2;

		private Label label1;

		private Label label3;

		private Label lblLicenseNumber;

		private Label lblSerialNumber;

		private TextBox txtLN5;

		private TextBox txtLN4;

		private TextBox txtLN3;

		private TextBox txtLN2;

		private TextBox txtLN1;

		private TextBox txtSN5;

		private TextBox txtSN4;

		private TextBox txtSN3;

		private TextBox txtSN2;

		private TextBox txtSN1;

		private Label lblHyphen4;

		private Label lblHyphen3;

		private Label lblHyphen2;

		private Label lblHyphen1;

		private Label lblHyphen8;

		private Label lblHyphen7;

		private Label lblHyphen6;

		private Label lblHyphen5;

		private Label lblPrompt;

		private Label lblHeader;

		/// <summary>
		/// Shared by all instances and static methods; each place that arms it adds the Tick
		/// handler only while it is disabled, so the handler is attached once per enable.
		/// </summary>
		public static Timer hkTimer = new Timer();

		/// <summary>
		/// Assigned the entered number after a successful registration, or the decrypted {D2B338EC}
		/// value in GetLicenseStatus; CheckHK passes it to CheckNumber.
		/// </summary>
		public static string ln = "";

		/// <summary>
		/// Needs the controls to exist, so the constructor calls it after InitializeComponent.
		/// </summary>
		private void Translate()
		{
			this.btnCancel.Text = GlobalData.TranslateManager.Localize("licCancel");
			this.lblHeader.Text = GlobalData.TranslateManager.Localize("licHeader");
			this.lblLicenseNumber.Text = GlobalData.TranslateManager.Localize("licNumber");
			this.lblPrompt.Text = GlobalData.TranslateManager.Localize("licPrompt");
			this.lblSerialNumber.Text = GlobalData.TranslateManager.Localize("licSNumber");
		}

		/// <summary>
		/// Chains to the parameterless constructor first, so the controls are built and translated
		/// before the flag is stored.
		/// </summary>
		public LicenseForm(bool update) : this()
		{
			this.update = update;
		}

		public LicenseForm()
		{
			this.InitializeComponent();
			this.Translate();
		}

		/// <summary>
		/// Rebuilds the user ID from two registry halves to generate the serial shown in the
		/// read-only boxes. Application.Exit does not return early here, so the rest of the handler
		/// still runs after either error box.
		/// </summary>
		private void LicenseForm_Load(object sender, System.EventArgs e)
		{
			Licensing licensing = new Licensing();
			string empty = null;
			// CreateSubKey opens the key and creates it if it is missing, so both handles exist
			// even on a first run, with no Callback values.
			RegistryKey registryKey = Registry.ClassesRoot.CreateSubKey("MSWM\\Common\\{3F7E31AD-F649-4EAC-9928-7F4DBB1F57D7}");
			RegistryKey registryKey2 = Registry.ClassesRoot.CreateSubKey("MSWM\\Common\\{CF09A789-A168-400B-87B7-269FA26A0620}");
			if (registryKey.GetValue("Callback") != null && registryKey2.GetValue("Callback") != null)
			{
				try
				{
					// The first half comes from {3F7E31AD} and the second from {CF09A789}, the
					// same order in which btnOK_Click and WriteDefaults split the encrypted user
					// record.
					string text = registryKey.GetValue("Callback").ToString() + registryKey2.GetValue("Callback").ToString();
					text = Crypto.DecryptText(text);
					if (text != "Bad Data")
					{
						// The parse result is discarded; it only throws when the text after the
						// "LNumber: " prefix is not a whole number, which leaves empty as null
						// through the empty catch.
						long.Parse(text.Substring("LNumber: ".Length));
						empty = text.Substring("LNumber: ".Length);
					}
				}
				catch
				{
				}
			}
			else
			{
				MessageBox.Show("Invalid user ID", "Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
				Application.Exit();
			}
			registryKey.Close();
			registryKey2.Close();
			try
			{
				// The generated text must have at least 25 characters. Otherwise a Substring
				// throws, and the catch reports an invalid user ID.
				string text2 = licensing.GenTN(empty);
				this.txtSN1.Text = text2.Substring(0, 5);
				this.txtSN2.Text = text2.Substring(5, 5);
				this.txtSN3.Text = text2.Substring(10, 5);
				this.txtSN4.Text = text2.Substring(15, 5);
				this.txtSN5.Text = text2.Substring(20, 5);
			}
			catch
			{
				MessageBox.Show("Invalid user ID", "Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
				Application.Exit();
			}
			// The serial boxes hand focus straight to OK, so the caret never rests in them.
			this.txtSN1.GotFocus += new EventHandler(this.txtLN_GotFocus);
			this.txtSN2.GotFocus += new EventHandler(this.txtLN_GotFocus);
			this.txtSN3.GotFocus += new EventHandler(this.txtLN_GotFocus);
			this.txtSN4.GotFocus += new EventHandler(this.txtLN_GotFocus);
			this.txtSN5.GotFocus += new EventHandler(this.txtLN_GotFocus);
			// Auto-advance: boxes one to four move focus forward when they reach exactly five
			// characters. The KeyDown handlers below move focus back when Backspace is pressed in
			// an empty box.
			this.txtLN1.TextChanged += new EventHandler(this.txtLN1_TextChanged);
			this.txtLN2.TextChanged += new EventHandler(this.txtLN2_TextChanged);
			this.txtLN3.TextChanged += new EventHandler(this.txtLN3_TextChanged);
			this.txtLN4.TextChanged += new EventHandler(this.txtLN4_TextChanged);
			this.txtLN2.KeyDown += new KeyEventHandler(this.txtLN2_KeyDown);
			this.txtLN3.KeyDown += new KeyEventHandler(this.txtLN3_KeyDown);
			this.txtLN4.KeyDown += new KeyEventHandler(this.txtLN4_KeyDown);
			this.txtLN5.KeyDown += new KeyEventHandler(this.txtLN5_KeyDown);
		}

		private void txtLN_GotFocus(object sender, System.EventArgs e)
		{
			this.btnOK.Focus();
		}

		private void txtLN1_TextChanged(object sender, System.EventArgs e)
		{
			if (this.txtLN1.Text.Length == 5)
			{
				this.txtLN2.Focus();
			}
		}

		private void txtLN2_TextChanged(object sender, System.EventArgs e)
		{
			if (this.txtLN2.Text.Length == 5)
			{
				this.txtLN3.Focus();
			}
		}

		private void txtLN3_TextChanged(object sender, System.EventArgs e)
		{
			if (this.txtLN3.Text.Length == 5)
			{
				this.txtLN4.Focus();
			}
		}

		private void txtLN4_TextChanged(object sender, System.EventArgs e)
		{
			if (this.txtLN4.Text.Length == 5)
			{
				this.txtLN5.Focus();
			}
		}

		private void txtLN2_KeyDown(object sender, KeyEventArgs e)
		{
			if (this.txtLN2.Text.Length == 0 && e.KeyCode == Keys.Back)
			{
				this.txtLN1.Focus();
			}
		}

		private void txtLN3_KeyDown(object sender, KeyEventArgs e)
		{
			if (this.txtLN3.Text.Length == 0 && e.KeyCode == Keys.Back)
			{
				this.txtLN2.Focus();
			}
		}

		private void txtLN4_KeyDown(object sender, KeyEventArgs e)
		{
			if (this.txtLN4.Text.Length == 0 && e.KeyCode == Keys.Back)
			{
				this.txtLN3.Focus();
			}
		}

		private void txtLN5_KeyDown(object sender, KeyEventArgs e)
		{
			// Enter in the last box submits directly; Handled keeps the key from being processed
			// further.
			if (e.KeyCode == Keys.Return)
			{
				e.Handled = true;
				this.btnOK.Focus();
				this.btnOK_Click(sender, new System.EventArgs());
			}
			else if (this.txtLN5.Text.Length == 0 && e.KeyCode == Keys.Back)
			{
				this.txtLN4.Focus();
			}
		}

		private void txt_KeyDown(object sender, KeyEventArgs e)
		{
			// KeyData carries modifiers, so only unmodified keys match. Editing and navigation
			// keys and anything with Control pass through, as do digits: 48–57 are the top-row
			// digit keys and 96–105 the numeric-pad digits. Every other key, including Shift+5, is
			// swallowed.
			if (e.KeyData != Keys.Return && e.KeyData != Keys.Escape && e.KeyData != Keys.Back && e.KeyData != Keys.Delete && e.KeyData != Keys.Up && e.KeyData != Keys.Down && e.KeyData != Keys.Left && e.KeyData != Keys.Right && e.KeyData != Keys.Home && e.KeyData != Keys.End && e.KeyData != Keys.Insert && !e.Control && ((int)e.KeyData < 48 || (int)e.KeyData > 57) && ((int)e.KeyData < 96 || (int)e.KeyData > 105))
			{
				e.Handled = true;
				e.SuppressKeyPress = true;
			}
		}

		private void btnOK_Click(object sender, System.EventArgs e)
		{
			string text = "";
			text += this.txtLN1.Text;
			text += this.txtLN2.Text;
			text += this.txtLN3.Text;
			text += this.txtLN4.Text;
			text += this.txtLN5.Text;
			// Only the combined length is checked, not each box. Any split that sums to 25
			// characters reaches CheckNumber.
			if (text.Length != 25)
			{
				MessageBox.Show(GlobalData.TranslateManager.Localize("MB_INVALID_REG_NUMBER"), GlobalData.TranslateManager.Localize("MBC_ATTENTION"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
				return;
			}
			Cursor.Current = Cursors.WaitCursor;
			Cursor.Show();
			Licensing licensing = new Licensing();
			string sn = this.txtSN1.Text + this.txtSN2.Text + this.txtSN3.Text + this.txtSN4.Text + this.txtSN5.Text;
			bool flag = false;
			try
			{
				System.Threading.Thread.Sleep(100);
				// The number is accepted only when CheckNumber returns the displayed serial
				// unchanged; any exception counts as a rejection.
				flag = (licensing.CheckNumber(text, sn, this.update) == sn);
			}
			catch
			{
				flag = false;
			}
			if (flag)
			{
				// Each value written below has a matching read in GetLicenseStatus, which treats
				// some present and some missing values as -2.
				RegistryKey registryKey = Registry.ClassesRoot.CreateSubKey("MSWM");
				RegistryKey registryKey2 = registryKey.CreateSubKey("MP3\\CLSID");
				registryKey2.SetValue("Ref", "{3D477F32-B4E9-406D-B441-027ABBD0E59F}");
				registryKey2.Close();
				string text2;
				// IndexOf('.', 3) finds the second dot at index 4, so "3.07.033" becomes
				// "3.07033". GetLicenseStatus builds the same string to compare against.
				string value = "{02D917E3-C6E1-4878-8ECF-6D2947E82F7E} Registered v." + "3.07.033".Remove("3.07.033".IndexOf('.', 3), 1);
				string text3 = text2 = Crypto.EncryptText(value);
				registryKey2 = registryKey.CreateSubKey("AVI\\CLSID");
				registryKey2.SetValue("Ref", "{3D477F32-B4E9-406D-B441-027ABBD0E59F}");
				// text3 is split at Length / 2. The second half goes here and the first half goes
				// to {08519776} further down, and GetLicenseStatus decrypts first half + second
				// half. For a 45-character ciphertext that is 22 characters there plus
				// Substring(22), 23 characters, here.
				registryKey2.SetValue("Manipulator", text2.Substring(text2.Length / 2));
				registryKey2.Close();
				text2 = Crypto.EncryptText("{8CFA0A46-ECBB-43FE-947B-BFD3F667D7BF}");
				registryKey2 = registryKey.CreateSubKey("Common\\{A630AF48-50FA-4297-B9AC-94C224529A69}");
				registryKey2.SetValue("Callback", text2);
				registryKey2.Close();
				text2 = Crypto.EncryptText(text);
				registryKey2 = registryKey.CreateSubKey("Common\\{D2B338EC-1B82-45C7-9659-4EC14032CED4}");
				// In update mode the previously stored number in this value is left as it was.
				if (!this.update)
				{
					registryKey2.SetValue("Callback", text2);
				}
				registryKey2.Close();
				text2 = Crypto.EncryptText("{56CE3633-C66B-4614-B2BB-D566C00EDE9F}");
				registryKey2 = registryKey.CreateSubKey("Common\\{294936C7-955F-4026-A723-B9820AB929CC}");
				registryKey2.SetValue("Callback", text2.Substring(text2.Length / 2));
				registryKey2.Close();
				text2 = Crypto.EncryptText("{C8BEECF9-A21A-41D0-9342-7BD5D2AD9120}");
				registryKey2 = registryKey.CreateSubKey("Common\\{44004A91-B552-423F-8EAB-758878B65DDB}");
				registryKey2.SetValue("Callback", text2);
				registryKey2.Close();
				text2 = Crypto.EncryptText("{BE2B7460-C3B0-4413-B708-59DF1CC23AF1}");
				registryKey2 = registryKey.CreateSubKey("Common\\{9D3E03C3-5094-4D5C-A57D-CFB53CA14672}");
				registryKey2.SetValue("Callback", text2.Substring(text2.Length / 2));
				registryKey2.Close();
				text2 = text3.Substring(0, text3.Length / 2);
				registryKey2 = registryKey.CreateSubKey("Common\\{08519776-CAE3-4FA2-9AFD-AD3DC2D7F63B}");
				registryKey2.SetValue("Callback", text2);
				registryKey2.Close();
				text2 = Crypto.EncryptText("{F748CBC1-F046-4342-A2DA-2AE00F057C68}");
				registryKey2 = registryKey.CreateSubKey("Common\\{16FDB2A1-3C6C-4130-990C-771AB1B1E1DA}");
				registryKey2.SetValue("Callback", text2.Substring(text2.Length / 2));
				registryKey2.Close();
				// The user ID record is split across two keys in the order LicenseForm_Load and
				// GetLicenseStatus rejoin it.
				text2 = Crypto.EncryptText("LNumber: " + licensing.ExtractUserID(text, sn));
				registryKey2 = registryKey.CreateSubKey("Common\\{3F7E31AD-F649-4EAC-9928-7F4DBB1F57D7}");
				registryKey2.SetValue("Callback", text2.Substring(0, text2.Length / 2));
				registryKey2.Close();
				registryKey2 = registryKey.CreateSubKey("Common\\{CF09A789-A168-400B-87B7-269FA26A0620}");
				registryKey2.SetValue("Callback", text2.Substring(text2.Length / 2));
				registryKey2.Close();
				registryKey.Close();
				// Meta1 to Meta5 take two-character slices of value2 at offsets 0, 5, 7, 3 and 2,
				// so value2 needs at least nine characters. GetLicenseStatus only checks these
				// values for null.
				string value2 = Crypto.EncryptText(text3.Substring(text3.Length / 2));
				registryKey = Registry.LocalMachine.CreateSubKey("Software\\Telbebex\\Utility Center");
				registryKey.SetValue("ServerState", true, RegistryValueKind.DWord);
				registryKey.SetValue("AutoStartServer", true, RegistryValueKind.DWord);
				registryKey.SetValue("HiddenState", 3, RegistryValueKind.DWord);
				registryKey.SetValue("Meta1", "ASH" + value2.Substring(0, 2));
				registryKey.SetValue("Meta2", "BSH" + value2.Substring(5, 2));
				registryKey.SetValue("Meta3", "FFH" + value2.Substring(7, 2));
				registryKey.SetValue("Meta4", "GVC" + value2.Substring(3, 2));
				registryKey.SetValue("Meta5", "EQS" + value2.Substring(2, 2));
				registryKey.SetValue("Meta6", "AFRd+");
				registryKey.Close();
				string a = Math.PI.ToString();
				// bLogSqr may replace a through ref. The check passes only when a ends up equal to
				// the string form of 6.283185307179586, which is 2π; both sides use
				// current-culture ToString.
				licensing.bLogSqr(text, ref a);
				if (a == 6.283185307179586.ToString())
				{
					LicenseForm.ln = text;
					if (!LicenseForm.hkTimer.Enabled)
					{
						// 900000 ms is 15 minutes between CheckHK runs.
						LicenseForm.hkTimer.Interval = 900000;
						LicenseForm.hkTimer.Enabled = true;
						LicenseForm.hkTimer.Tick += new EventHandler(LicenseForm.hkTimer_Tick);
					}
				}
				MessageBox.Show(GlobalData.TranslateManager.Localize("MB_REG_SUCCESSFUL"), GlobalData.TranslateManager.Localize("MBC_INFORMATION"), MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
				// CheckHK treats any result other than Cancel as continuing, so OK lets a
				// relaunched dialog return normally.
				base.DialogResult = DialogResult.OK;
				base.Close();
			}
			else
			{
				MessageBox.Show(GlobalData.TranslateManager.Localize("MB_INVALID_REG_NUMBER"), GlobalData.TranslateManager.Localize("MBC_ATTENTION"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
			}
			// Runs on both branches, including after Close on success.
			Cursor.Current = Cursors.Default;
			Cursor.Hide();
		}

		private static void hkTimer_Tick(object sender, System.EventArgs e)
		{
			LicenseForm.CheckHK();
		}

		/// <summary>
		/// Convenience overload for callers that do not need the permuted user ID.
		/// </summary>
		public static int GetLicenseStatus()
		{
			string userID = "";
			return LicenseForm.GetLicenseStatus(ref userID);
		}

		/// <summary>
		/// Returns 0 for a fresh or continuing trial, -1 for an expired trial, and -2 for partial
		/// or unreadable records. For a registered copy it returns 1 when the bLogSqr check and
		/// CheckHK both pass, otherwise 2. userID is filled only on the registered branches.
		/// </summary>
		public static int GetLicenseStatus(ref string userID)
		{
			RegistryKey registryKey = Registry.LocalMachine.CreateSubKey("Software\\Telbebex\\Utility Center");
			if (registryKey.GetValue("ServerState") != null)
			{
				int serverState = (int)registryKey.GetValue("ServerState");
			}
			if (registryKey.GetValue("AutoStartServer") != null)
			{
				int autoStartServer = (int)registryKey.GetValue("AutoStartServer");
			}
			if (registryKey.GetValue("HiddenState") != null)
			{
				int hiddenState = (int)registryKey.GetValue("HiddenState");
			}
			// These casts throw if a value exists with a non-string kind; nothing here catches
			// that.
			string text = (string)registryKey.GetValue("Meta1");
			string text2 = (string)registryKey.GetValue("Meta2");
			string text3 = (string)registryKey.GetValue("Meta3");
			string text4 = (string)registryKey.GetValue("Meta4");
			string text5 = (string)registryKey.GetValue("Meta5");
			string text6 = (string)registryKey.GetValue("Meta6");
			registryKey.Close();
			registryKey = Registry.ClassesRoot.CreateSubKey("MSWM");
			RegistryKey registryKey2 = registryKey.CreateSubKey("MP3\\CLSID");
			string text7 = (string)registryKey2.GetValue("Ref");
			registryKey2.Close();
			registryKey2 = registryKey.CreateSubKey("AVI\\CLSID");
			string text8 = (string)registryKey2.GetValue("Ref");
			string text9 = (string)registryKey2.GetValue("Manipulator");
			registryKey2.Close();
			registryKey2 = registryKey.CreateSubKey("Common\\{A630AF48-50FA-4297-B9AC-94C224529A69}");
			string text10 = (string)registryKey2.GetValue("Callback");
			registryKey2.Close();
			registryKey2 = registryKey.CreateSubKey("Common\\{D2B338EC-1B82-45C7-9659-4EC14032CED4}");
			string text11 = (string)registryKey2.GetValue("Callback");
			registryKey2.Close();
			registryKey2 = registryKey.CreateSubKey("Common\\{294936C7-955F-4026-A723-B9820AB929CC}");
			string text12 = (string)registryKey2.GetValue("Callback");
			registryKey2.Close();
			registryKey2 = registryKey.CreateSubKey("Common\\{44004A91-B552-423F-8EAB-758878B65DDB}");
			string text13 = (string)registryKey2.GetValue("Callback");
			registryKey2.Close();
			registryKey2 = registryKey.CreateSubKey("Common\\{9D3E03C3-5094-4D5C-A57D-CFB53CA14672}");
			string text14 = (string)registryKey2.GetValue("Callback");
			registryKey2.Close();
			registryKey2 = registryKey.CreateSubKey("Common\\{08519776-CAE3-4FA2-9AFD-AD3DC2D7F63B}");
			string text15 = (string)registryKey2.GetValue("Callback");
			registryKey2.Close();
			registryKey2 = registryKey.CreateSubKey("Common\\{16FDB2A1-3C6C-4130-990C-771AB1B1E1DA}");
			string text16 = (string)registryKey2.GetValue("Callback");
			registryKey2.Close();
			registryKey.Close();
			// All-or-nothing rule: if every listed value is missing, defaults are written and 0 is
			// returned; if only some are missing, -2 is returned.
			if (text == null || text2 == null || text3 == null || text4 == null || text5 == null || text6 == null || text7 == null || text9 == null || text10 == null || text11 == null || text12 == null || text13 == null || text14 == null || text15 == null || text16 == null)
			{
				if (text != null || text2 != null || text3 != null || text4 != null || text5 != null || text6 != null || text7 != null || text9 != null || text10 != null || text11 != null || text12 != null || text13 != null || text14 != null || text15 != null || text16 != null)
				{
					return -2;
				}
				LicenseForm.WriteDefaults();
				return 0;
			}
			else
			{
				// Rejoins the {08519776} half and the Manipulator half in write order to recover
				// the registration or trial marker.
				string text17 = Crypto.DecryptText(text15 + text9);
				LicenseForm.ln = Crypto.DecryptText(text11);
				string text18 = "{02D917E3-C6E1-4878-8ECF-6D2947E82F7E} Registered v." + "3.07.033".Remove("3.07.033".IndexOf('.', 3), 1);
				// Any "Bad Data" result from the decrypt, such as halves from different writes, is
				// reported as -2.
				if (text17 == "Bad Data")
				{
					return -2;
				}
				if (text17 == text18)
				{
					Licensing licensing = new Licensing();
					registryKey2 = Registry.ClassesRoot.CreateSubKey("MSWM\\Common\\{3F7E31AD-F649-4EAC-9928-7F4DBB1F57D7}");
					RegistryKey registryKey3 = Registry.ClassesRoot.CreateSubKey("MSWM\\Common\\{CF09A789-A168-400B-87B7-269FA26A0620}");
					if (registryKey2.GetValue("Callback") != null && registryKey3.GetValue("Callback") != null)
					{
						try
						{
							string text19 = registryKey2.GetValue("Callback").ToString() + registryKey3.GetValue("Callback").ToString();
							text19 = Crypto.DecryptText(text19);
							if (text19 != "Bad Data")
							{
								long.Parse(text19.Substring("LNumber: ".Length));
								userID = text19.Substring("LNumber: ".Length);
							}
							// Reorders the first six characters, taking positions 5, 2, 3, 0, 4
							// and 1, so "123456" becomes "634152". A shorter ID throws and is
							// caught, leaving userID unpermuted; "00001" stays "00001" because
							// Substring(5, 1) fails.
							userID = userID.Substring(5, 1) + userID.Substring(2, 1) + userID.Substring(3, 1) + userID.Substring(0, 1) + userID.Substring(4, 1) + userID.Substring(1, 1);
						}
						catch
						{
						}
					}
					registryKey2.Close();
					registryKey3.Close();
					// A "Bad Data" value in ln skips the bLogSqr and CheckHK steps and yields 2.
					if (LicenseForm.ln == "Bad Data")
					{
						return 2;
					}
					double num = Math.PI;
					string a = num.ToString();
					licensing.bLogSqr(LicenseForm.ln, ref a);
					bool flag = false;
					if (a == 6.283185307179586.ToString())
					{
						if (!LicenseForm.hkTimer.Enabled)
						{
							LicenseForm.hkTimer.Interval = 900000;
							LicenseForm.hkTimer.Enabled = true;
							LicenseForm.hkTimer.Tick += new EventHandler(LicenseForm.hkTimer_Tick);
						}
						// CheckHK runs only when the bLogSqr check passes, so a failed check
						// yields 2 without prompting.
						flag = LicenseForm.CheckHK();
					}
					if (flag)
					{
						return 1;
					}
					return 2;
				}
				else if (text17.IndexOf("{02D917E3-C6E1-4878-8ECF-6D2947E82F7E} Registered v.") != -1)
				{
					string text20 = text17.Substring("{02D917E3-C6E1-4878-8ECF-6D2947E82F7E} Registered v.".Length);
					double num2 = 0.0;
					try
					{
						num2 = double.Parse(text20, CultureInfo.InvariantCulture);
					}
					catch
					{
					}
					if (num2 == 0.0)
					{
						return -2;
					}
					// The floor "3.07.001" becomes 3.07001, so a stored 3.07033 passes and 3.06
					// does not.
					if (num2 < double.Parse("3.07.001".Remove("3.07.001".IndexOf('.', 3), 1), CultureInfo.InvariantCulture))
					{
						return -2;
					}
					registryKey2 = Registry.ClassesRoot.CreateSubKey("MSWM\\Common\\{3F7E31AD-F649-4EAC-9928-7F4DBB1F57D7}");
					RegistryKey registryKey3 = Registry.ClassesRoot.CreateSubKey("MSWM\\Common\\{CF09A789-A168-400B-87B7-269FA26A0620}");
					if (registryKey2.GetValue("Callback") != null && registryKey3.GetValue("Callback") != null)
					{
						try
						{
							string text21 = registryKey2.GetValue("Callback").ToString() + registryKey3.GetValue("Callback").ToString();
							text21 = Crypto.DecryptText(text21);
							if (text21 != "Bad Data")
							{
								long.Parse(text21.Substring("LNumber: ".Length));
								userID = text21.Substring("LNumber: ".Length);
							}
							userID = userID.Substring(5, 1) + userID.Substring(2, 1) + userID.Substring(3, 1) + userID.Substring(0, 1) + userID.Substring(4, 1) + userID.Substring(1, 1);
						}
						catch
						{
						}
					}
					registryKey2.Close();
					registryKey3.Close();
					if (LicenseForm.ln == "Bad Data")
					{
						return 2;
					}
					Licensing licensing2 = new Licensing();
					double num = Math.PI;
					string a2 = num.ToString();
					licensing2.bLogSqr(LicenseForm.ln, ref a2);
					bool flag2 = false;
					if (a2 == 6.283185307179586.ToString())
					{
						if (!LicenseForm.hkTimer.Enabled)
						{
							LicenseForm.hkTimer.Interval = 900000;
							LicenseForm.hkTimer.Enabled = true;
							LicenseForm.hkTimer.Tick += new EventHandler(LicenseForm.hkTimer_Tick);
						}
						flag2 = LicenseForm.CheckHK();
					}
					if (flag2)
					{
						return 1;
					}
					return 2;
				}
				else
				{
					// Trial path. The marker must contain "Nolicense", and the start date is
					// rebuilt as MM/DD/YYYY from the same indices WriteDefaults filled.
					if (text17.IndexOf("Nolicense") == -1)
					{
						return -2;
					}
					string value = text17.Substring(3, 1) + text17.Substring(12, 1) + "/" + text17.Substring(15, 1) + text17.Substring(29, 1) + "/" + text17.Substring(6, 1) + text17.Substring(8, 1) + text17.Substring(32, 1) + text17.Substring(26, 1);
					DateTime dateTime;
					try
					{
						dateTime = DateTime.Parse(value, CultureInfo.InvariantCulture);
					}
					catch
					{
						return -2;
					}
					// The use counter is two digits at indices 11 and 21; a non-numeric pair gives
					// -2.
					value = text17.Substring(11, 1) + text17.Substring(21, 1);
					int i;
					try
					{
						i = int.Parse(value);
					}
					catch
					{
						return -2;
					}
					// The trial ends once today is more than 30 days after the stored date or the
					// counter has reached 60.
					if (DateTime.Now.Date > dateTime.AddDays(30.0) || i >= 60)
					{
						return -1;
					}
					// Counts one more use. A counter of 07 becomes 08, written as '0' at index 11
					// and '8' at index 21; 59 is stored as 60, and the next call returns -1.
					i++;
					StringBuilder stringBuilder = new StringBuilder(text17);
					stringBuilder[11] = (char)(48 + i / 10);
					stringBuilder[21] = (char)(48 + i % 10);
					// Re-encrypts the whole marker and splits it the same way as at registration,
					// second half to Manipulator and first half to {08519776}.
					string text22 = Crypto.EncryptText(stringBuilder.ToString());
					registryKey = Registry.ClassesRoot.CreateSubKey("MSWM");
					registryKey2 = registryKey.CreateSubKey("AVI\\CLSID");
					registryKey2.SetValue("Manipulator", text22.Substring(text22.Length / 2));
					registryKey2.Close();
					registryKey2 = registryKey.CreateSubKey("Common\\{08519776-CAE3-4FA2-9AFD-AD3DC2D7F63B}");
					registryKey2.SetValue("Callback", text22.Substring(0, text22.Length / 2));
					registryKey2.Close();
					registryKey = Registry.LocalMachine.CreateSubKey("Software\\Telbebex\\Utility Center");
					// Meta values are reset to the same fixed strings WriteDefaults uses.
					registryKey.SetValue("Meta1", "DFW12");
					registryKey.SetValue("Meta2", "S+e41");
					registryKey.SetValue("Meta3", "WjK2E");
					registryKey.SetValue("Meta4", "q0L87");
					registryKey.SetValue("Meta5", "DP3Yt");
					registryKey.SetValue("Meta6", "Ao2F+");
					registryKey.Close();
					return 0;
				}
			}
		}

		/// <summary>
		/// Returns licensing.Extended when CheckNumber accepts ln against the fixed serial. On a
		/// mismatch it first prompts; on an exception it prompts and returns false.
		/// </summary>
		private static bool CheckHK()
		{
			Licensing licensing = new Licensing();
			bool extended;
			try
			{
				if (licensing.CheckNumber(LicenseForm.ln, "8965412345896541450268034") != "8965412345896541450268034")
				{
					// No exits the application; Yes opens a fresh dialog with update false, and
					// Cancel there also exits.
					if (MessageBox.Show(GlobalData.TranslateManager.Localize("MB_NOHK"), GlobalData.TranslateManager.Localize("MBC_ERROR"), MessageBoxButtons.YesNo, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1) == DialogResult.No)
					{
						Application.Exit();
					}
					else
					{
						LicenseForm licenseForm = new LicenseForm();
						if (licenseForm.ShowDialog() == DialogResult.Cancel)
						{
							Application.Exit();
						}
					}
				}
				// Extended is read even after a mismatch whose dialog closed with OK.
				extended = licensing.Extended;
			}
			catch
			{
				if (MessageBox.Show(GlobalData.TranslateManager.Localize("MB_NOHK"), GlobalData.TranslateManager.Localize("MBC_ERROR"), MessageBoxButtons.YesNo, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1) == DialogResult.No)
				{
					Application.Exit();
				}
				else
				{
					LicenseForm licenseForm2 = new LicenseForm();
					if (licenseForm2.ShowDialog() == DialogResult.Cancel)
					{
						Application.Exit();
					}
				}
				return false;
			}
			return extended;
		}

		/// <summary>
		/// Writes a trial that starts today with a use count of 1.
		/// </summary>
		public static void WriteDefaults()
		{
			LicenseForm.WriteDefaults(false);
		}

		/// <summary>
		/// Overwrites every value GetLicenseStatus reads with trial records. Today's date digits
		/// and a use counter are placed into a marker string at fixed indices, and the encrypted
		/// marker is split across two keys.
		/// </summary>
		public static void WriteDefaults(bool expired)
		{
			RegistryKey registryKey = Registry.ClassesRoot.CreateSubKey("MSWM");
			RegistryKey registryKey2 = registryKey.CreateSubKey("MP3\\CLSID");
			registryKey2.SetValue("Ref", "{8CFA0A46-ECBB-43FE-947B-BFD3F667D7BF}");
			registryKey2.Close();
			StringBuilder stringBuilder = new StringBuilder("{E1AEA48A-EBAF-4A70-8734-3026E9AE00B3} Nolicense!");
			// Each component is written as decimal digits: month tens at 3 and units at 12, day at
			// 15 and 29, year thousands to units at 6, 8, 32 and 26. A month of 11 writes '1' at
			// both 3 and 12.
			stringBuilder[3] = (char)(48 + DateTime.Now.Month / 10);
			stringBuilder[12] = (char)(48 + DateTime.Now.Month % 10);
			stringBuilder[15] = (char)(48 + DateTime.Now.Day / 10);
			stringBuilder[29] = (char)(48 + DateTime.Now.Day % 10);
			stringBuilder[6] = (char)(48 + DateTime.Now.Year / 1000 % 10);
			stringBuilder[8] = (char)(48 + DateTime.Now.Year / 100 % 10);
			stringBuilder[32] = (char)(48 + DateTime.Now.Year / 10 % 10);
			stringBuilder[26] = (char)(48 + DateTime.Now.Year % 10);
			if (!expired)
			{
				// Counter 01 starts a normal trial; 61 is already at or above the limit of 60, so
				// the next status check returns -1.
				stringBuilder[11] = '0';
				stringBuilder[21] = '1';
			}
			else
			{
				stringBuilder[11] = '6';
				stringBuilder[21] = '1';
			}
			string value = stringBuilder.ToString();
			string value2;
			// value2 keeps the marker ciphertext for the {08519776} write below, pairing its first
			// half with the Manipulator half written here.
			string text = value2 = Crypto.EncryptText(value);
			registryKey2 = registryKey.CreateSubKey("AVI\\CLSID");
			registryKey2.SetValue("Ref", "{3D477F32-B4E9-406D-B441-027ABBD0E59F}");
			registryKey2.SetValue("Manipulator", text.Substring(text.Length / 2));
			registryKey2.Close();
			text = Crypto.EncryptText("{56CE3633-C66B-4614-B2BB-D566C00EDE9F}");
			registryKey2 = registryKey.CreateSubKey("Common\\{A630AF48-50FA-4297-B9AC-94C224529A69}");
			registryKey2.SetValue("Callback", text);
			registryKey2.Close();
			text = Crypto.EncryptText("{C8BEECF9-A21A-41D0-9342-7BD5D2AD9120}");
			registryKey2 = registryKey.CreateSubKey("Common\\{D2B338EC-1B82-45C7-9659-4EC14032CED4}");
			registryKey2.SetValue("Callback", text.Substring(text.Length / 2));
			registryKey2.Close();
			text = Crypto.EncryptText("{8CFA0A46-ECBB-43FE-947B-BFD3F667D7BF}");
			registryKey2 = registryKey.CreateSubKey("Common\\{294936C7-955F-4026-A723-B9820AB929CC}");
			registryKey2.SetValue("Callback", text.Substring(text.Length / 2));
			registryKey2.Close();
			text = Crypto.EncryptText("{F748CBC1-F046-4342-A2DA-2AE00F057C68}");
			registryKey2 = registryKey.CreateSubKey("Common\\{44004A91-B552-423F-8EAB-758878B65DDB}");
			registryKey2.SetValue("Callback", text);
			registryKey2.Close();
			text = Crypto.EncryptText("{BE2B7460-C3B0-4413-B708-59DF1CC23AF1}");
			registryKey2 = registryKey.CreateSubKey("Common\\{9D3E03C3-5094-4D5C-A57D-CFB53CA14672}");
			registryKey2.SetValue("Callback", text.Substring(text.Length / 2));
			registryKey2.Close();
			text = value2.Substring(0, value2.Length / 2);
			registryKey2 = registryKey.CreateSubKey("Common\\{08519776-CAE3-4FA2-9AFD-AD3DC2D7F63B}");
			registryKey2.SetValue("Callback", text);
			registryKey2.Close();
			text = Crypto.EncryptText("{EE784EAB-3F79-4AAA-A1C5-99A588587059}");
			registryKey2 = registryKey.CreateSubKey("Common\\{16FDB2A1-3C6C-4130-990C-771AB1B1E1DA}");
			registryKey2.SetValue("Callback", text.Substring(text.Length / 2));
			registryKey2.Close();
			// The placeholder user record is split across the two keys LicenseForm_Load reads.
			text = Crypto.EncryptText("LNumber: 00001");
			registryKey2 = registryKey.CreateSubKey("Common\\{3F7E31AD-F649-4EAC-9928-7F4DBB1F57D7}");
			registryKey2.SetValue("Callback", text.Substring(0, text.Length / 2));
			registryKey2.Close();
			registryKey2 = registryKey.CreateSubKey("Common\\{CF09A789-A168-400B-87B7-269FA26A0620}");
			registryKey2.SetValue("Callback", text.Substring(text.Length / 2));
			registryKey2.Close();
			registryKey.Close();
			registryKey = Registry.LocalMachine.CreateSubKey("Software\\Telbebex\\Utility Center");
			registryKey.SetValue("ServerState", true, RegistryValueKind.DWord);
			registryKey.SetValue("AutoStartServer", true, RegistryValueKind.DWord);
			registryKey.SetValue("HiddenState", 3, RegistryValueKind.DWord);
			registryKey.SetValue("Meta1", "DFW12");
			registryKey.SetValue("Meta2", "S+e41");
			registryKey.SetValue("Meta3", "WjK2E");
			registryKey.SetValue("Meta4", "q0L87");
			registryKey.SetValue("Meta5", "DP3Yt");
			registryKey.SetValue("Meta6", "Ao2F+");
			registryKey.Close();
		}

		/// <summary>
		/// CheckHK exits the application when a dialog it opened returns Cancel.
		/// </summary>
		private void btnCancel_Click(object sender, System.EventArgs e)
		{
			base.DialogResult = DialogResult.Cancel;
			base.Close();
		}

		/// <summary>
		/// Disposes the designer component container along with the form.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if (disposing && this.components != null)
			{
				this.components.Dispose();
			}
			base.Dispose(disposing);
		}

		/// <summary>
		/// Builds the layout from resources and marks the five serial boxes read-only. It attaches
		/// the digit filter to all ten boxes and wires OK, Cancel and Load. ControlBox is off, so
		/// the two buttons, and Enter in the last box, are the ways to close the dialog.
		/// </summary>
		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(JalreTia.LicenseForm));
			this.panel1 = new System.Windows.Forms.Panel();
			this.lblPrompt = new System.Windows.Forms.Label();
			this.lblHeader = new System.Windows.Forms.Label();
			this.panel2 = new System.Windows.Forms.Panel();
			this.btnOK = new System.Windows.Forms.Button();
			this.btnCancel = new System.Windows.Forms.Button();
			this.contentPanel = new System.Windows.Forms.Panel();
			this.lblHyphen4 = new System.Windows.Forms.Label();
			this.lblHyphen3 = new System.Windows.Forms.Label();
			this.lblHyphen2 = new System.Windows.Forms.Label();
			this.lblHyphen1 = new System.Windows.Forms.Label();
			this.lblHyphen8 = new System.Windows.Forms.Label();
			this.lblHyphen7 = new System.Windows.Forms.Label();
			this.lblHyphen6 = new System.Windows.Forms.Label();
			this.lblHyphen5 = new System.Windows.Forms.Label();
			this.lblLicenseNumber = new System.Windows.Forms.Label();
			this.lblSerialNumber = new System.Windows.Forms.Label();
			this.txtLN5 = new System.Windows.Forms.TextBox();
			this.txtLN4 = new System.Windows.Forms.TextBox();
			this.txtLN3 = new System.Windows.Forms.TextBox();
			this.txtLN2 = new System.Windows.Forms.TextBox();
			this.txtLN1 = new System.Windows.Forms.TextBox();
			this.txtSN5 = new System.Windows.Forms.TextBox();
			this.txtSN4 = new System.Windows.Forms.TextBox();
			this.txtSN3 = new System.Windows.Forms.TextBox();
			this.txtSN2 = new System.Windows.Forms.TextBox();
			this.txtSN1 = new System.Windows.Forms.TextBox();
			this.label1 = new System.Windows.Forms.Label();
			this.label2 = new System.Windows.Forms.Label();
			this.label3 = new System.Windows.Forms.Label();
			this.panel1.SuspendLayout();
			this.panel2.SuspendLayout();
			this.contentPanel.SuspendLayout();
			base.SuspendLayout();
			this.panel1.BackColor = System.Drawing.Color.White;
			resources.ApplyResources(this.panel1, "panel1");
			this.panel1.Controls.Add(this.lblPrompt);
			this.panel1.Controls.Add(this.lblHeader);
			this.panel1.MaximumSize = new System.Drawing.Size(544, 58);
			this.panel1.MinimumSize = new System.Drawing.Size(544, 58);
			this.panel1.Name = "panel1";
			resources.ApplyResources(this.lblPrompt, "lblPrompt");
			this.lblPrompt.BackColor = System.Drawing.Color.Transparent;
			this.lblPrompt.Name = "lblPrompt";
			resources.ApplyResources(this.lblHeader, "lblHeader");
			this.lblHeader.BackColor = System.Drawing.Color.Transparent;
			this.lblHeader.Name = "lblHeader";
			resources.ApplyResources(this.panel2, "panel2");
			this.panel2.Controls.Add(this.btnOK);
			this.panel2.Controls.Add(this.btnCancel);
			this.panel2.Name = "panel2";
			resources.ApplyResources(this.btnOK, "btnOK");
			this.btnOK.Name = "btnOK";
			this.btnOK.UseVisualStyleBackColor = true;
			this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
			resources.ApplyResources(this.btnCancel, "btnCancel");
			this.btnCancel.Name = "btnCancel";
			this.btnCancel.UseVisualStyleBackColor = true;
			this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
			this.contentPanel.BackColor = System.Drawing.SystemColors.Control;
			this.contentPanel.BackgroundImage = Properties.Resources.registr_form;
			resources.ApplyResources(this.contentPanel, "contentPanel");
			this.contentPanel.Controls.Add(this.lblHyphen4);
			this.contentPanel.Controls.Add(this.lblHyphen3);
			this.contentPanel.Controls.Add(this.lblHyphen2);
			this.contentPanel.Controls.Add(this.lblHyphen1);
			this.contentPanel.Controls.Add(this.lblHyphen8);
			this.contentPanel.Controls.Add(this.lblHyphen7);
			this.contentPanel.Controls.Add(this.lblHyphen6);
			this.contentPanel.Controls.Add(this.lblHyphen5);
			this.contentPanel.Controls.Add(this.lblLicenseNumber);
			this.contentPanel.Controls.Add(this.lblSerialNumber);
			this.contentPanel.Controls.Add(this.txtLN5);
			this.contentPanel.Controls.Add(this.txtLN4);
			this.contentPanel.Controls.Add(this.txtLN3);
			this.contentPanel.Controls.Add(this.txtLN2);
			this.contentPanel.Controls.Add(this.txtLN1);
			this.contentPanel.Controls.Add(this.txtSN5);
			this.contentPanel.Controls.Add(this.txtSN4);
			this.contentPanel.Controls.Add(this.txtSN3);
			this.contentPanel.Controls.Add(this.txtSN2);
			this.contentPanel.Controls.Add(this.txtSN1);
			this.contentPanel.Controls.Add(this.label1);
			this.contentPanel.Controls.Add(this.label2);
			this.contentPanel.Name = "contentPanel";
			resources.ApplyResources(this.lblHyphen4, "lblHyphen4");
			this.lblHyphen4.BackColor = System.Drawing.Color.Transparent;
			this.lblHyphen4.ForeColor = System.Drawing.Color.Black;
			this.lblHyphen4.Name = "lblHyphen4";
			resources.ApplyResources(this.lblHyphen3, "lblHyphen3");
			this.lblHyphen3.BackColor = System.Drawing.Color.Transparent;
			this.lblHyphen3.ForeColor = System.Drawing.Color.Black;
			this.lblHyphen3.Name = "lblHyphen3";
			resources.ApplyResources(this.lblHyphen2, "lblHyphen2");
			this.lblHyphen2.BackColor = System.Drawing.Color.Transparent;
			this.lblHyphen2.ForeColor = System.Drawing.Color.Black;
			this.lblHyphen2.Name = "lblHyphen2";
			resources.ApplyResources(this.lblHyphen1, "lblHyphen1");
			this.lblHyphen1.BackColor = System.Drawing.Color.Transparent;
			this.lblHyphen1.ForeColor = System.Drawing.Color.Black;
			this.lblHyphen1.Name = "lblHyphen1";
			resources.ApplyResources(this.lblHyphen8, "lblHyphen8");
			this.lblHyphen8.BackColor = System.Drawing.Color.Transparent;
			this.lblHyphen8.ForeColor = System.Drawing.Color.Black;
			this.lblHyphen8.Name = "lblHyphen8";
			resources.ApplyResources(this.lblHyphen7, "lblHyphen7");
			this.lblHyphen7.BackColor = System.Drawing.Color.Transparent;
			this.lblHyphen7.ForeColor = System.Drawing.Color.Black;
			this.lblHyphen7.Name = "lblHyphen7";
			resources.ApplyResources(this.lblHyphen6, "lblHyphen6");
			this.lblHyphen6.BackColor = System.Drawing.Color.Transparent;
			this.lblHyphen6.ForeColor = System.Drawing.Color.Black;
			this.lblHyphen6.Name = "lblHyphen6";
			resources.ApplyResources(this.lblHyphen5, "lblHyphen5");
			this.lblHyphen5.BackColor = System.Drawing.Color.Transparent;
			this.lblHyphen5.ForeColor = System.Drawing.Color.Black;
			this.lblHyphen5.Name = "lblHyphen5";
			resources.ApplyResources(this.lblLicenseNumber, "lblLicenseNumber");
			this.lblLicenseNumber.BackColor = System.Drawing.Color.Transparent;
			this.lblLicenseNumber.ForeColor = System.Drawing.Color.Black;
			this.lblLicenseNumber.Name = "lblLicenseNumber";
			resources.ApplyResources(this.lblSerialNumber, "lblSerialNumber");
			this.lblSerialNumber.BackColor = System.Drawing.Color.Transparent;
			this.lblSerialNumber.ForeColor = System.Drawing.Color.Black;
			this.lblSerialNumber.Name = "lblSerialNumber";
			resources.ApplyResources(this.txtLN5, "txtLN5");
			this.txtLN5.Name = "txtLN5";
			this.txtLN5.KeyDown += new System.Windows.Forms.KeyEventHandler(this.txt_KeyDown);
			resources.ApplyResources(this.txtLN4, "txtLN4");
			this.txtLN4.Name = "txtLN4";
			this.txtLN4.KeyDown += new System.Windows.Forms.KeyEventHandler(this.txt_KeyDown);
			resources.ApplyResources(this.txtLN3, "txtLN3");
			this.txtLN3.Name = "txtLN3";
			this.txtLN3.KeyDown += new System.Windows.Forms.KeyEventHandler(this.txt_KeyDown);
			resources.ApplyResources(this.txtLN2, "txtLN2");
			this.txtLN2.Name = "txtLN2";
			this.txtLN2.KeyDown += new System.Windows.Forms.KeyEventHandler(this.txt_KeyDown);
			resources.ApplyResources(this.txtLN1, "txtLN1");
			this.txtLN1.Name = "txtLN1";
			this.txtLN1.KeyDown += new System.Windows.Forms.KeyEventHandler(this.txt_KeyDown);
			resources.ApplyResources(this.txtSN5, "txtSN5");
			this.txtSN5.Name = "txtSN5";
			this.txtSN5.ReadOnly = true;
			this.txtSN5.KeyDown += new System.Windows.Forms.KeyEventHandler(this.txt_KeyDown);
			resources.ApplyResources(this.txtSN4, "txtSN4");
			this.txtSN4.Name = "txtSN4";
			this.txtSN4.ReadOnly = true;
			this.txtSN4.KeyDown += new System.Windows.Forms.KeyEventHandler(this.txt_KeyDown);
			resources.ApplyResources(this.txtSN3, "txtSN3");
			this.txtSN3.Name = "txtSN3";
			this.txtSN3.ReadOnly = true;
			this.txtSN3.KeyDown += new System.Windows.Forms.KeyEventHandler(this.txt_KeyDown);
			resources.ApplyResources(this.txtSN2, "txtSN2");
			this.txtSN2.Name = "txtSN2";
			this.txtSN2.ReadOnly = true;
			this.txtSN2.KeyDown += new System.Windows.Forms.KeyEventHandler(this.txt_KeyDown);
			resources.ApplyResources(this.txtSN1, "txtSN1");
			this.txtSN1.Name = "txtSN1";
			this.txtSN1.ReadOnly = true;
			this.txtSN1.KeyDown += new System.Windows.Forms.KeyEventHandler(this.txt_KeyDown);
			this.label1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
			resources.ApplyResources(this.label1, "label1");
			this.label1.Name = "label1";
			this.label2.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
			resources.ApplyResources(this.label2, "label2");
			this.label2.Name = "label2";
			this.label3.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
			resources.ApplyResources(this.label3, "label3");
			this.label3.Name = "label3";
			resources.ApplyResources(this, "$this");
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ControlBox = false;
			this.Controls.Add(this.label3);
			this.Controls.Add(this.contentPanel);
			this.Controls.Add(this.panel2);
			this.Controls.Add(this.panel1);
			this.MinimizeBox = false;
			this.Name = "LicenseForm";
			this.Load += new System.EventHandler(this.LicenseForm_Load);
			this.panel1.ResumeLayout(false);
			this.panel1.PerformLayout();
			this.panel2.ResumeLayout(false);
			this.contentPanel.ResumeLayout(false);
			this.contentPanel.PerformLayout();
			base.ResumeLayout(false);
		}
	}
}
