using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace EvraTra
{
	[DesignerGenerated()]
	public class Form1 : Form
	{
		private bool m_suppressEvent;
		private int m_state;

		//Form overrides dispose to clean up the component list.
		[DebuggerNonUserCode()]
		protected override void Dispose(bool disposing)
		{
			try
			{
				if (disposing && components != null)
				{
					components.Dispose();
				}
			}
			finally
			{
				base.Dispose(disposing);
			}
		}

		//Required by the Windows Form Designer
		private IContainer components;
		[AccessedThroughProperty("TextBoxName")]
		private TextBox _TextBoxName;
		[AccessedThroughProperty("TextBoxValue")]
		private TextBox _TextBoxValue;
		[AccessedThroughProperty("RadioButtonTransaction")]
		private RadioButton _RadioButtonTransaction;
		[AccessedThroughProperty("RadioButtonLogon")]
		private RadioButton _RadioButtonLogon;
		[AccessedThroughProperty("RichTextBox1")]
		private RichTextBox _RichTextBox1;
		[AccessedThroughProperty("ButtonEncrypt")]
		private Button _ButtonEncrypt;
		[AccessedThroughProperty("ButtonTypeOrName")]
		private Button _ButtonTypeOrName;
		[AccessedThroughProperty("ButtonNameOrValue")]
		private Button _ButtonNameOrValue;
		[AccessedThroughProperty("PictureBox1")]
		private PictureBox _PictureBox1;
		[AccessedThroughProperty("PictureBox2")]
		private PictureBox _PictureBox2;
		[AccessedThroughProperty("LabelDescription")]
		private Label _LabelDescription;
		[AccessedThroughProperty("NotifyIcon1")]
		private NotifyIcon _NotifyIcon1;
		[AccessedThroughProperty("Label1")]
		private Label _Label1;
		[AccessedThroughProperty("Label2")]
		private Label _Label2;

		[DebuggerStepThrough()]
		private void InitializeComponent()
		{
			this.components = new Container();
			ComponentResourceManager resources = new ComponentResourceManager(typeof(Form1));
			this.TextBoxName = new TextBox();
			this.TextBoxValue = new TextBox();
			this.RadioButtonTransaction = new RadioButton();
			this.RadioButtonLogon = new RadioButton();
			this.RichTextBox1 = new RichTextBox();
			this.PictureBox1 = new PictureBox();
			this.ButtonNameOrValue = new Button();
			this.ButtonTypeOrName = new Button();
			this.ButtonEncrypt = new Button();
			this.PictureBox2 = new PictureBox();
			this.LabelDescription = new Label();
			this.NotifyIcon1 = new NotifyIcon(this.components);
			this.Label1 = new Label();
			this.Label2 = new Label();
			((ISupportInitialize)(this.PictureBox1)).BeginInit();
			((ISupportInitialize)(this.PictureBox2)).BeginInit();
			this.SuspendLayout();
			//
			//TextBoxName
			//
			this.TextBoxName.Enabled = false;
			this.TextBoxName.Location = new Point(203, 107);
			this.TextBoxName.Name = "TextBoxName";
			this.TextBoxName.Size = new Size(284, 20);
			this.TextBoxName.TabIndex = 0;
			//
			//TextBoxValue
			//
			this.TextBoxValue.Enabled = false;
			this.TextBoxValue.Location = new Point(535, 107);
			this.TextBoxValue.Name = "TextBoxValue";
			this.TextBoxValue.PasswordChar = '*';
			this.TextBoxValue.Size = new Size(284, 20);
			this.TextBoxValue.TabIndex = 1;
			//
			//RadioButtonTransaction
			//
			this.RadioButtonTransaction.AutoSize = true;
			this.RadioButtonTransaction.Checked = true;
			this.RadioButtonTransaction.Location = new Point(35, 84);
			this.RadioButtonTransaction.Name = "RadioButtonTransaction";
			this.RadioButtonTransaction.Size = new Size(79, 17);
			this.RadioButtonTransaction.TabIndex = 4;
			this.RadioButtonTransaction.TabStop = true;
			this.RadioButtonTransaction.Text = "XPLM Field";
			this.RadioButtonTransaction.UseVisualStyleBackColor = true;
			//
			//RadioButtonLogon
			//
			this.RadioButtonLogon.AutoSize = true;
			this.RadioButtonLogon.Location = new Point(35, 112);
			this.RadioButtonLogon.Name = "RadioButtonLogon";
			this.RadioButtonLogon.Size = new Size(109, 17);
			this.RadioButtonLogon.TabIndex = 5;
			this.RadioButtonLogon.Text = "XML Logon Node";
			this.RadioButtonLogon.UseVisualStyleBackColor = true;
			//
			//RichTextBox1
			//
			this.RichTextBox1.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
			this.RichTextBox1.Font = new Font("Consolas", 9.75F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
			this.RichTextBox1.Location = new Point(23, 180);
			this.RichTextBox1.Name = "RichTextBox1";
			this.RichTextBox1.ReadOnly = true;
			this.RichTextBox1.Size = new Size(905, 260);
			this.RichTextBox1.TabIndex = 6;
			this.RichTextBox1.Text = "";
			//
			//PictureBox1
			//
			this.PictureBox1.Image = global::EvraTra.My.Resources.Resources.stages_1;
			this.PictureBox1.Location = new Point(23, 21);
			this.PictureBox1.Margin = new Padding(0);
			this.PictureBox1.Name = "PictureBox1";
			this.PictureBox1.Size = new Size(905, 48);
			this.PictureBox1.TabIndex = 10;
			this.PictureBox1.TabStop = false;
			//
			//ButtonNameOrValue
			//
			this.ButtonNameOrValue.Enabled = false;
			this.ButtonNameOrValue.Image = global::EvraTra.My.Resources.Resources.Next_transparent_32x32;
			this.ButtonNameOrValue.Location = new Point(493, 84);
			this.ButtonNameOrValue.Name = "ButtonNameOrValue";
			this.ButtonNameOrValue.Size = new Size(36, 43);
			this.ButtonNameOrValue.TabIndex = 9;
			this.ButtonNameOrValue.UseVisualStyleBackColor = true;
			//
			//ButtonTypeOrName
			//
			this.ButtonTypeOrName.Image = global::EvraTra.My.Resources.Resources.Next_transparent_32x32;
			this.ButtonTypeOrName.Location = new Point(161, 84);
			this.ButtonTypeOrName.Name = "ButtonTypeOrName";
			this.ButtonTypeOrName.Size = new Size(36, 45);
			this.ButtonTypeOrName.TabIndex = 8;
			this.ButtonTypeOrName.UseVisualStyleBackColor = true;
			//
			//ButtonEncrypt
			//
			this.ButtonEncrypt.Enabled = false;
			this.ButtonEncrypt.Image = global::EvraTra.My.Resources.Resources.Ok_transparent_32x32;
			this.ButtonEncrypt.Location = new Point(825, 84);
			this.ButtonEncrypt.Name = "ButtonEncrypt";
			this.ButtonEncrypt.Size = new Size(103, 43);
			this.ButtonEncrypt.TabIndex = 7;
			this.ButtonEncrypt.UseVisualStyleBackColor = true;
			//
			//PictureBox2
			//
			this.PictureBox2.BackgroundImage = global::EvraTra.My.Resources.Resources.logo;
			this.PictureBox2.BackgroundImageLayout = ImageLayout.Center;
			this.PictureBox2.Location = new Point(23, 446);
			this.PictureBox2.Name = "PictureBox2";
			this.PictureBox2.Size = new Size(905, 40);
			this.PictureBox2.TabIndex = 11;
			this.PictureBox2.TabStop = false;
			//
			//LabelDescription
			//
			this.LabelDescription.AutoSize = true;
			this.LabelDescription.Location = new Point(32, 149);
			this.LabelDescription.Name = "LabelDescription";
			this.LabelDescription.Size = new Size(281, 13);
			this.LabelDescription.TabIndex = 12;
			this.LabelDescription.Text = "Used for fields in a standard transaction file or property file.";
			//
			//NotifyIcon1
			//
			this.NotifyIcon1.Icon = ((Icon)(resources.GetObject("NotifyIcon1.Icon")));
			this.NotifyIcon1.Text = "EvraTra";
			this.NotifyIcon1.Visible = true;
			//
			//Label1
			//
			this.Label1.AutoSize = true;
			this.Label1.Location = new Point(203, 91);
			this.Label1.Name = "Label1";
			this.Label1.Size = new Size(64, 13);
			this.Label1.TabIndex = 13;
			this.Label1.Text = "Enter name:";
			//
			//Label2
			//
			this.Label2.AutoSize = true;
			this.Label2.Location = new Point(535, 91);
			this.Label2.Name = "Label2";
			this.Label2.Size = new Size(64, 13);
			this.Label2.TabIndex = 14;
			this.Label2.Text = "Enter value:";
			//
			//Form1
			//
			this.AutoScaleDimensions = new SizeF(6F, 13F);
			this.AutoScaleMode = AutoScaleMode.Font;
			this.BackColor = Color.White;
			this.ClientSize = new Size(952, 498);
			this.Controls.Add(this.Label2);
			this.Controls.Add(this.Label1);
			this.Controls.Add(this.LabelDescription);
			this.Controls.Add(this.PictureBox2);
			this.Controls.Add(this.PictureBox1);
			this.Controls.Add(this.ButtonNameOrValue);
			this.Controls.Add(this.ButtonTypeOrName);
			this.Controls.Add(this.ButtonEncrypt);
			this.Controls.Add(this.RichTextBox1);
			this.Controls.Add(this.RadioButtonLogon);
			this.Controls.Add(this.RadioButtonTransaction);
			this.Controls.Add(this.TextBoxValue);
			this.Controls.Add(this.TextBoxName);
			this.FormBorderStyle = FormBorderStyle.FixedSingle;
			this.Icon = ((Icon)(resources.GetObject("$this.Icon")));
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "Form1";
			this.Text = "EvraTra";
			((ISupportInitialize)(this.PictureBox1)).EndInit();
			((ISupportInitialize)(this.PictureBox2)).EndInit();
			this.ResumeLayout(false);
			this.PerformLayout();
		}

		internal virtual TextBox TextBoxName
		{
			get
			{
				return _TextBoxName;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				if (_TextBoxName != null)
				{
					_TextBoxName.TextChanged -= TextBoxName_TextChanged;
					_TextBoxName.KeyDown -= TextBoxName_KeyDown;
				}
				_TextBoxName = value;
				if (_TextBoxName != null)
				{
					_TextBoxName.TextChanged += TextBoxName_TextChanged;
					_TextBoxName.KeyDown += TextBoxName_KeyDown;
				}
			}
		}

		internal virtual TextBox TextBoxValue
		{
			get
			{
				return _TextBoxValue;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				if (_TextBoxValue != null)
				{
					_TextBoxValue.TextChanged -= TextBoxValue_TextChanged;
					_TextBoxValue.KeyDown -= TextBoxValue_KeyDown;
				}
				_TextBoxValue = value;
				if (_TextBoxValue != null)
				{
					_TextBoxValue.TextChanged += TextBoxValue_TextChanged;
					_TextBoxValue.KeyDown += TextBoxValue_KeyDown;
				}
			}
		}

		internal virtual RadioButton RadioButtonTransaction
		{
			get
			{
				return _RadioButtonTransaction;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				if (_RadioButtonTransaction != null)
				{
					_RadioButtonTransaction.CheckedChanged -= RadioButtonTransaction_CheckedChanged;
				}
				_RadioButtonTransaction = value;
				if (_RadioButtonTransaction != null)
				{
					_RadioButtonTransaction.CheckedChanged += RadioButtonTransaction_CheckedChanged;
				}
			}
		}

		internal virtual RadioButton RadioButtonLogon
		{
			get
			{
				return _RadioButtonLogon;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				_RadioButtonLogon = value;
			}
		}

		internal virtual RichTextBox RichTextBox1
		{
			get
			{
				return _RichTextBox1;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				_RichTextBox1 = value;
			}
		}

		internal virtual Button ButtonEncrypt
		{
			get
			{
				return _ButtonEncrypt;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				if (_ButtonEncrypt != null)
				{
					_ButtonEncrypt.Click -= ButtonEncrypt_Click;
				}
				_ButtonEncrypt = value;
				if (_ButtonEncrypt != null)
				{
					_ButtonEncrypt.Click += ButtonEncrypt_Click;
				}
			}
		}

		internal virtual Button ButtonTypeOrName
		{
			get
			{
				return _ButtonTypeOrName;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				if (_ButtonTypeOrName != null)
				{
					_ButtonTypeOrName.Click -= ButtonTypeOrName_Click;
				}
				_ButtonTypeOrName = value;
				if (_ButtonTypeOrName != null)
				{
					_ButtonTypeOrName.Click += ButtonTypeOrName_Click;
				}
			}
		}

		internal virtual Button ButtonNameOrValue
		{
			get
			{
				return _ButtonNameOrValue;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				if (_ButtonNameOrValue != null)
				{
					_ButtonNameOrValue.Click -= ButtonNameOrValue_Click;
				}
				_ButtonNameOrValue = value;
				if (_ButtonNameOrValue != null)
				{
					_ButtonNameOrValue.Click += ButtonNameOrValue_Click;
				}
			}
		}

		internal virtual PictureBox PictureBox1
		{
			get
			{
				return _PictureBox1;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				_PictureBox1 = value;
			}
		}

		internal virtual PictureBox PictureBox2
		{
			get
			{
				return _PictureBox2;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				_PictureBox2 = value;
			}
		}

		internal virtual Label LabelDescription
		{
			get
			{
				return _LabelDescription;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				_LabelDescription = value;
			}
		}

		internal virtual NotifyIcon NotifyIcon1
		{
			get
			{
				return _NotifyIcon1;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				_NotifyIcon1 = value;
			}
		}

		internal virtual Label Label1
		{
			get
			{
				return _Label1;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				_Label1 = value;
			}
		}

		internal virtual Label Label2
		{
			get
			{
				return _Label2;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				_Label2 = value;
			}
		}

		private readonly static string VERSION = string.Format("V.{0} R", System.Reflection.Assembly.GetExecutingAssembly().GetName().Version);
		private readonly static string XML_RESERVED = string.Format("(<|>|\\\"|'|&|\\\\|/|\\{{|\\}}|!|§|\\$|%|\\(|\\)|=|\\?|ß|´|`|-|\\.|:|,|;|#|\\+|\\*|~|\\||@|€|\\ |{0})", '\t');

		private void ButtonEncrypt_Click(object sender, EventArgs e)
		{
			try
			{
				string name = TextBoxName.Text.Trim();
				string @value = TextBoxValue.Text;
				if (@value.Length == 0)
				{
					return;
				}
				if (name.Length == 0)
				{
					return;
				}
				if (System.Text.RegularExpressions.Regex.Matches(name, XML_RESERVED).Count > 0)
				{
					if (Interaction.MsgBox("Replacing XML reserved characters and white spaces with '_'?", MsgBoxStyle.Question | MsgBoxStyle.YesNo) == MsgBoxResult.Yes)
					{
						foreach (char c in XML_RESERVED)
						{
							name = name.Replace(c, '_');
						}
					}
					else
					{
						return;
					}
				}
				SolmeTro.CXPlmUtilities utilities = new SolmeTro.CXPlmUtilitiesClass();
				string xml = null;
				if (this.RadioButtonTransaction.Checked)
				{
					CalroTec.IField encryptedField = utilities.Encrypt(name, @value);
					if (encryptedField == null)
					{
						throw new Exception("Cannot encrypt data.");
					}
					xml = encryptedField.toXMLString().Trim();
				}
				else
				{
					string encryptedValue = utilities.EncryptLogon2(name, @value);
					if (encryptedValue == null)
					{
						throw new Exception("Cannot encrypt data.");
					}
					xml = string.Format("<{0} x3nc=\"true\">{1}</{2}>", name, encryptedValue, name).Trim();
				}
				this.RichTextBox1.Text = xml;
				Clipboard.SetText(xml);
				NotifyIcon1.ShowBalloonTip(2500);
				m_suppressEvent = true;
				m_state = 0;
				ButtonEncrypt.Enabled = false;
				RadioButtonLogon.Enabled = true;
				RadioButtonTransaction.Enabled = true;
				TextBoxName.Text = "";
				TextBoxValue.Text = "";
				TextBoxValue.Enabled = false;
				ButtonNameOrValue.Enabled = false;
				ButtonTypeOrName.Enabled = true;
				ButtonNameOrValue.Image = global::EvraTra.My.Resources.Resources.Next_transparent_32x32;
				ButtonTypeOrName.Image = global::EvraTra.My.Resources.Resources.Next_transparent_32x32;
				PictureBox1.Image = global::EvraTra.My.Resources.Resources.stages_1;
			}
			catch (Exception ex)
			{
				Interaction.MsgBox(string.Format("Unable to process data: {0}", ex.Message), MsgBoxStyle.OkOnly);
			}
		}

		public Form1()
		{
			this.FormClosing += new FormClosingEventHandler(Form1_FormClosing);
			m_suppressEvent = false;
			m_state = 0;
			InitializeComponent();
			Text = string.Format("EvraTra [{0}]", VERSION);
			NotifyIcon1.BalloonTipTitle = Text;
			NotifyIcon1.BalloonTipText = "Data successfully copied to clipboard.";
			NotifyIcon1.BalloonTipIcon = ToolTipIcon.Info;
		}

		private void ButtonTypeOrName_Click(object sender, EventArgs e)
		{
			if (m_state == 0)
			{
				m_state = 1;
				RadioButtonLogon.Enabled = false;
				RadioButtonTransaction.Enabled = false;
				TextBoxName.Enabled = true;
				TextBoxName.Focus();
				ButtonTypeOrName.Image = global::EvraTra.My.Resources.Resources.Back_transparent_32x32;
				PictureBox1.Image = global::EvraTra.My.Resources.Resources.stages_2;
			}
			else
			{
				m_state = 0;
				RadioButtonLogon.Enabled = true;
				RadioButtonTransaction.Enabled = true;
				TextBoxName.Enabled = false;
				ButtonTypeOrName.Image = global::EvraTra.My.Resources.Resources.Next_transparent_32x32;
				PictureBox1.Image = global::EvraTra.My.Resources.Resources.stages_1;
			}
		}

		private void ButtonNameOrValue_Click(object sender, EventArgs e)
		{
			if (TextBoxName.Text.Length == 0)
			{
				return;
			}
			if (m_state == 1)
			{
				m_state = 2;
				ButtonTypeOrName.Enabled = false;
				TextBoxName.Enabled = false;
				TextBoxValue.Enabled = true;
				ButtonNameOrValue.Image = global::EvraTra.My.Resources.Resources.Back_transparent_32x32;
				PictureBox1.Image = global::EvraTra.My.Resources.Resources.stages_3;
				TextBoxValue.Focus();
			}
			else
			{
				m_state = 1;
				ButtonTypeOrName.Enabled = true;
				TextBoxName.Enabled = true;
				TextBoxValue.Enabled = false;
				TextBoxValue.Text = "";
				ButtonNameOrValue.Image = global::EvraTra.My.Resources.Resources.Next_transparent_32x32;
				PictureBox1.Image = global::EvraTra.My.Resources.Resources.stages_2;
				ButtonEncrypt.Enabled = false;
				TextBoxName.Focus();
			}
		}

		private void TextBoxValue_TextChanged(object sender, EventArgs e)
		{
			if ((!m_suppressEvent))
			{
				if ((TextBoxValue.Text.Length > 0))
				{
					ButtonEncrypt.Enabled = true;
					PictureBox1.Image = global::EvraTra.My.Resources.Resources.stages_4;
				}
				else
				{
					PictureBox1.Image = global::EvraTra.My.Resources.Resources.stages_3;
				}
			}
			m_suppressEvent = false;
		}

		private void TextBoxName_TextChanged(object sender, EventArgs e)
		{
			ButtonNameOrValue.Enabled = TextBoxName.Text.Trim().Length > 0;
		}

		private void RadioButtonTransaction_CheckedChanged(object sender, EventArgs e)
		{
			if (RadioButtonLogon.Checked)
			{
				LabelDescription.Text = "Used for entries in a logon file or resource file.";
			}
			else
			{
				LabelDescription.Text = "Used for fields in a transaction file or property file.";
			}
		}

		private void TextBoxName_KeyDown(object sender, KeyEventArgs e)
		{
			if ((e.KeyCode == Keys.Return))
			{
				ButtonNameOrValue.PerformClick();
			}
		}

		private void TextBoxValue_KeyDown(object sender, KeyEventArgs e)
		{
			if ((e.KeyCode == Keys.Return))
			{
				ButtonEncrypt.PerformClick();
			}
		}


		private void Form1_FormClosing(object sender, FormClosingEventArgs e)
		{
			try
			{
				NotifyIcon1.Dispose();
			}
			catch (Exception)
			{
			}
		}
	}
}
