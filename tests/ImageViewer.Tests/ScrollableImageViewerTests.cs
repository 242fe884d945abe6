using System.Drawing;
using System.Reflection;
using System.Windows.Forms;
using Xunit;

namespace ImageViewer.Tests
{
    public class ScrollableImageViewerTests
    {
        private static T Field<T>(object o, string name)
        {
            return (T)o.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(o);
        }

        [Fact]
        public void ShowsScrollsAndFitsTheImage()
        {
            using (var form = new Form { ClientSize = new Size(300, 200) })
            using (var bitmap = new Bitmap(800, 600))
            {
                var viewer = new ScrollableImageViewer(bitmap) { Dock = DockStyle.Fill };
                form.Controls.Add(viewer);
                form.Show();
                Application.DoEvents();

                var pictureBox = Field<PictureBox>(viewer, "pictureBox");
                var hsBar = Field<HScrollBar>(viewer, "hsBar");
                var vsBar = Field<VScrollBar>(viewer, "vsBar");
                Assert.Same(bitmap, viewer.Picture);
                Assert.True(hsBar.Visible && vsBar.Visible);
                Assert.Equal(800 - pictureBox.Width, hsBar.Maximum);
                Assert.Equal(600 - pictureBox.Height, vsBar.Maximum);

                // A scroll of the horizontal bar draws the image shifted left by the bar's value.
                vsBar.Value = 30;
                typeof(ScrollBar).GetMethod("OnScroll", BindingFlags.NonPublic | BindingFlags.Instance)
                    .Invoke(hsBar, new object[] { new ScrollEventArgs(ScrollEventType.ThumbPosition, 120) });
                Assert.Equal(-120, Field<int>(viewer, "lastXval"));
                Assert.Equal(-30, Field<int>(viewer, "lastYval"));

                viewer.ShowFullImage = true;
                Assert.Equal(PictureBoxSizeMode.StretchImage, pictureBox.SizeMode);
                Assert.False(hsBar.Visible || vsBar.Visible);
                form.Close();
            }
        }
    }
}
