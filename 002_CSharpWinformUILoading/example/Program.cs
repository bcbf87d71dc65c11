/*
 * Builds a form whose panel holds a label and a text box, binds a WaitLoading to that panel with a
 * loading.gif image, and wires a Load button to a Windows Forms timer set to two seconds. A click
 * disables the button, calls ShowLoad and starts the timer; the first Tick stops the timer, calls
 * HideLoad and enables the button again.
 */
using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

namespace CSharp.Winform.UI.Loading.Example
{
    /// <summary>
    /// A panel with some content, a WaitLoading bound over it with a picture, and a button that
    /// shows the overlay while a two-second job runs, then hides it.
    /// </summary>
    public static class Program
    {
        [STAThread]
        public static void Main()
        {
            Application.EnableVisualStyles();

            Form form = new Form { Text = "WaitLoading example", ClientSize = new Size(420, 300) };
            Panel panel = new Panel { Location = new Point(10, 10), Size = new Size(400, 240), BackColor = Color.LightYellow, BorderStyle = BorderStyle.FixedSingle };
            panel.Controls.Add(new Label { Text = "Panel content: this area is covered while loading.", Location = new Point(10, 10), AutoSize = true });
            panel.Controls.Add(new TextBox { Text = "Some text box", Location = new Point(10, 40), Width = 200 });
            form.Controls.Add(panel);

            WaitLoading waitLoading = new WaitLoading(125, true) { BkColor = Color.Gray };
            waitLoading.BindControl = panel;
            // The image is read from the application's base directory, so loading.gif must be
            // copied beside the executable or the Bitmap constructor throws.
            waitLoading.LoadingImage = new Bitmap(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "loading.gif"));

            Timer work = new Timer { Interval = 2000 };
            Button button = new Button { Text = "Load", Location = new Point(10, 260), Width = 100 };
            button.Click += (s, e) =>
            {
                // Disabling the button keeps a second click from calling ShowLoad again before the
                // pending Tick has called HideLoad.
                button.Enabled = false;
                waitLoading.ShowLoad();
                work.Start();
            };
            work.Tick += (s, e) =>
            {
                // Stopping first makes the timer fire only once per click.
                work.Stop();
                waitLoading.HideLoad();
                button.Enabled = true;
            };
            form.Controls.Add(button);

            Application.Run(form);
        }
    }
}
