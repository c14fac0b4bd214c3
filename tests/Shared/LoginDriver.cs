using System.Linq;
using System.Windows.Forms;

/// <summary>
/// Shows a login dialog as its Program does and presses Connect once every list in it holds an
/// entry. After ten seconds the dialog and any message box are closed, so a test fails instead of
/// waiting.
/// </summary>
static class LoginDriver
{
    public static DialogResult ConnectWhenListed(Form dialog)
    {
        int ticks = 0;
        bool pressed = false;
        using (var timer = new Timer { Interval = 100 })
        {
            timer.Tick += (s, e) =>
            {
                if (!pressed && dialog.Controls.OfType<ListBox>().All(l => l.Items.Count > 0))
                {
                    pressed = true;
                    dialog.Controls.OfType<Button>().First(b => b.Text == "&Connect").PerformClick();
                }
                else if (++ticks > 100)
                {
                    foreach (Form form in Application.OpenForms.Cast<Form>().Where(f => f == dialog || f.GetType().Name == "MessageBoxForm").ToList())
                        form.Close();
                }
            };
            timer.Start();
            return dialog.ShowDialog();
        }
    }
}
