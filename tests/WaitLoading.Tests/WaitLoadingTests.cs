/*
 * Checks on screen that the WaitLoading overlay bound to a panel covers and tints that panel while
 * shown, and leaves it untouched once hidden. The test shows a real form and pumps its message
 * loop after each step, then reads actual screen pixels, so it needs a display on which the form
 * is not covered.
 */
using CSharp.Winform.UI.Loading;
using System.Drawing;
using System.Threading;
using System.Windows.Forms;
using Xunit;

namespace WaitLoading.Tests
{
    public class WaitLoadingTests
    {
        /// <summary>
        /// Runs the message loop ten times with 30 ms pauses, about 300 ms in all, so layout and
        /// painting finish before any pixel is read.
        /// </summary>
        private static void Pump()
        {
            for (int i = 0; i < 10; i++)
            {
                Application.DoEvents();
                Thread.Sleep(30);
            }
        }

        /// <summary>
        /// Takes a point in the control's client coordinates and copies that one pixel from the
        /// screen, so it sees whatever is drawn on top, overlay included.
        /// </summary>
        private static Color ScreenPixel(Control control, Point point)
        {
            using (Bitmap bitmap = new Bitmap(1, 1))
            {
                using (Graphics graphics = Graphics.FromImage(bitmap))
                {
                    graphics.CopyFromScreen(control.PointToScreen(point), Point.Empty, new Size(1, 1));
                }
                return bitmap.GetPixel(0, 0);
            }
        }

        [Fact]
        public void ShowLoadTintsTheBoundPanelWithThePictureInTheMiddle_HideLoadClearsIt()
        {
            using (Form form = new Form { ClientSize = new Size(300, 200), StartPosition = FormStartPosition.Manual, Location = new Point(20, 20) })
            {
                Panel panel = new Panel { Bounds = new Rectangle(10, 10, 200, 100), BackColor = Color.White };
                form.Controls.Add(panel);
                panel.Controls.Add(new Label { Text = "content", Location = new Point(5, 5) });
                CSharp.Winform.UI.Loading.WaitLoading overlay = new CSharp.Winform.UI.Loading.WaitLoading(125, true) { BkColor = Color.Black };
                overlay.BindControl = panel;
                overlay.LoadingImage = new Bitmap(32, 32);
                form.Show();
                Pump();
                // The sample point lies in the panel below the label, so before the overlay it
                // shows the panel's white background.
                Assert.Equal(Color.White.ToArgb(), ScreenPixel(panel, new Point(20, 80)).ToArgb());

                overlay.ShowLoad();
                Pump();

                Assert.True(overlay.Visible);
                Assert.Equal(panel.ClientRectangle, overlay.Bounds);
                // Index 0 is the front of the z-order, so the overlay is drawn above the label.
                Assert.Equal(0, panel.Controls.GetChildIndex(overlay));
                // The 32x32 picture sits in the middle, (84, 34), give or take the pixel its anchor rounds off.
                Assert.InRange(overlay.Controls[0].Left, 83, 84);
                Assert.InRange(overlay.Controls[0].Top, 33, 34);
                // Black at alpha 125 over white: about 255 * 130 / 255.
                Color tinted = ScreenPixel(panel, new Point(20, 80));
                Assert.InRange(tinted.R, 120, 140);

                overlay.HideLoad();
                Pump();

                Assert.False(overlay.Visible);
                Assert.Equal(Color.White.ToArgb(), ScreenPixel(panel, new Point(20, 80)).ToArgb());
            }
        }
    }
}
