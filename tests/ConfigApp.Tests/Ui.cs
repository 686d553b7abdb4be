using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using TELDEDOR.HostTools.ConfigApp;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

/// <summary>
/// Runs a ConfigAppUI as the program does (shown, with the example database remembered as the
/// default) and answers the modal boxes and dialogs it opens, recording what they said.
/// </summary>
sealed class Ui : IDisposable
{
    public readonly ConfigAppUI Form;
    public readonly List<string> Seen = new List<string>();
    public readonly string Dir = Path.Combine(Path.GetTempPath(), "ConfigAppTests", Guid.NewGuid().ToString("N"));
    /// <summary>The answer to a box or dialog (given its text); null leaves it to the handler, which then must close it.</summary>
    public Func<Form, string, DialogResult?> Answer = (f, text) => DialogResult.No;
    readonly Timer mTimer = new Timer { Interval = 50 };

    public static string Examples
    {
        get
        {
            string dir = AppDomain.CurrentDomain.BaseDirectory;
            while (!Directory.Exists(Path.Combine(dir, "examples", "ConfigData")))
                dir = Path.GetDirectoryName(dir);
            return Path.Combine(dir, "examples", "ConfigData");
        }
    }

    /// <summary>Shows the program with the example database (copied) as the remembered default, and no remembered system.</summary>
    public Ui(Action<Ui> beforeShow = null)
    {
        Directory.CreateDirectory(Dir);
        // Mono's file dialog opens on the desktop folder when the program names none, and stops on a missing one.
        Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory));
        foreach (string file in Directory.GetFiles(Examples))
            File.Copy(file, Path.Combine(Dir, Path.GetFileName(file)));
        Directory.CreateDirectory(Path.Combine(Dir, "binary"));
        foreach (string file in Directory.GetFiles(Path.Combine(Examples, "binary")))
            File.Copy(file, Path.Combine(Dir, "binary", Path.GetFileName(file)));
        Remember("DefaultMetadataDatabase", Path.Combine(Dir, "example.sdb"));
        Remember("DefaultChipVersionLabel", "");
        mTimer.Tick += (s, e) => AnswerBoxes();
        mTimer.Start();
        Form = new ConfigAppUI();
        beforeShow?.Invoke(this);
        Form.Show();
        Pump();
    }

    void AnswerBoxes()
    {
        foreach (Form box in Application.OpenForms.Cast<Form>().Where(f => f != Form && f.Visible && f.Modal).ToArray())
        {
            FieldInfo field = box.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance);
            string text = field != null ? (string)field.GetValue(box) : box.Text + ": " + string.Join(" | ", Texts(box));
            Seen.Add(text);
            DialogResult? answer = Answer(box, text);
            if (answer.HasValue)
                box.DialogResult = answer.Value;
        }
    }

    /// <summary>Picks the path in a file dialog (typed as the file name) or a folder dialog (opened at the path the program remembered) and presses its OK.</summary>
    public static DialogResult? Choose(Form dialog, string path)
    {
        ComboBox name = dialog.Controls.OfType<ComboBox>().FirstOrDefault(c => c.GetType() == typeof(ComboBox) && !c.Text.Contains("(*"));
        if (name != null)
            name.Text = path;
        dialog.Controls.OfType<Button>().First(b => b.Text == "Open" || b.Text == "Save" || b.Text == "OK").PerformClick();
        return null;
    }

    public static void Remember(string name, string value)
    {
        new TELDEDOR.HostTools.Common.Util.Registry().SetRegistry(name, value);
    }

    static IEnumerable<string> Texts(Control control)
    {
        foreach (Control child in control.Controls)
        {
            if (!string.IsNullOrEmpty(child.Text))
                yield return child.Text;
            foreach (string text in Texts(child))
                yield return text;
        }
    }

    public static void Pump()
    {
        for (int i = 0; i < 5; i++)
            Application.DoEvents();
    }

    public T Get<T>(string field)
    {
        return (T)typeof(ConfigAppUI).GetField(field, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(Form);
    }

    public object Call(string method, params object[] args)
    {
        object result = typeof(ConfigAppUI).GetMethods(BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Static)
            .First(m => m.Name == method && m.GetParameters().Length == args.Length).Invoke(Form, args);
        Pump();
        return result;
    }

    public void Dispose()
    {
        Answer = (f, text) => DialogResult.Yes;
        if (!Form.IsDisposed)
            Form.Close();
        Form.Dispose();
        mTimer.Dispose();
        try { Directory.Delete(Dir, true); } catch (IOException) { }
    }
}
