/*
 * Drives Form1's wizard without showing it, reaching its non-public control properties and click
 * handlers by reflection, and checks the XML the encrypt step writes to the rich text box. Two
 * facts cover the two kinds, a field element carrying a Name attribute and a logon node named
 * after the entry, and one covers stepping back from the value step.
 */
using System;
using System.Reflection;
using System.Windows.Forms;
using System.Xml.Linq;
using EvraTra;
using Xunit;

public class Form1Tests
{
    /// <summary>
    /// Controls are read as non-public instance properties; a renamed control makes GetProperty
    /// return null and the test fails with NullReferenceException.
    /// </summary>
    private static T Control<T>(Form1 form, string name) => (T)typeof(Form1).GetProperty(name, BindingFlags.Instance | BindingFlags.NonPublic).GetValue(form);

    /// <summary>
    /// Handlers are called directly with the form as sender and EventArgs.Empty, in place of a real
    /// click.
    /// </summary>
    private static void Click(Form1 form, string handler) =>
        typeof(Form1).GetMethod(handler, BindingFlags.Instance | BindingFlags.NonPublic).Invoke(form, new object[] { form, EventArgs.Empty });

    /// <summary>Walks the wizard: kind, next, name, next, value, then the encrypt handler.</summary>
    private static string Encrypt(bool logon, string name, string value)
    {
        using (var form = new Form1())
        {
            Control<RadioButton>(form, logon ? "RadioButtonLogon" : "RadioButtonTransaction").Checked = true;
            Click(form, "ButtonTypeOrName_Click");
            Assert.True(Control<TextBox>(form, "TextBoxName").Enabled);
            Control<TextBox>(form, "TextBoxName").Text = name;
            Click(form, "ButtonNameOrValue_Click");
            Assert.True(Control<TextBox>(form, "TextBoxValue").Enabled);
            Control<TextBox>(form, "TextBoxValue").Text = value;
            Assert.True(Control<Button>(form, "ButtonEncrypt").Enabled);
            Click(form, "ButtonEncrypt_Click");
            // After encrypting, the form empties the name box ready for the next entry.
            Assert.Equal("", Control<TextBox>(form, "TextBoxName").Text);
            return Control<RichTextBox>(form, "RichTextBox1").Text;
        }
    }

    [Fact]
    public void FieldKindShowsTheEncryptedFieldAndCopiesIt()
    {
        string xml = Encrypt(false, "Password", "secret");
        XElement field = XElement.Parse(xml);
        Assert.Equal("Password", (string)field.Attribute("Name"));
        Assert.Equal("true", (string)field.Attribute("x3nc"));
        Assert.NotEqual("secret", field.Value);
        Assert.Equal(xml, Clipboard.GetText());
    }

    [Fact]
    public void LogonKindShowsTheEncryptedNode()
    {
        string xml = Encrypt(true, "LogonPassword", "secret");
        XElement node = XElement.Parse(xml);
        Assert.Equal("LogonPassword", node.Name.LocalName);
        Assert.Equal("true", (string)node.Attribute("x3nc"));
        Assert.NotEqual("secret", node.Value);
    }

    [Fact]
    public void BackFromTheValueStepClearsTheValue()
    {
        using (var form = new Form1())
        {
            Click(form, "ButtonTypeOrName_Click");
            Control<TextBox>(form, "TextBoxName").Text = "Name";
            Click(form, "ButtonNameOrValue_Click");
            Control<TextBox>(form, "TextBoxValue").Text = "v";
            // Pressing the same handler a second time goes back: the value is cleared, Encrypt is
            // disabled and the name box is editable again.
            Click(form, "ButtonNameOrValue_Click");
            Assert.Equal("", Control<TextBox>(form, "TextBoxValue").Text);
            Assert.False(Control<Button>(form, "ButtonEncrypt").Enabled);
            Assert.True(Control<TextBox>(form, "TextBoxName").Enabled);
        }
    }
}
