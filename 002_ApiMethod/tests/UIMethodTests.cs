/*
 * Checks how UIMethod packs a colour, and checks that BrightDrawBitmap and InvertDrawBitmap
 * rewrite the pixels of the picture they are given, while drawing onto a 64x48 screen bitmap.
 * Every assertion reads colours back from the picture, not from the screen. xUnit builds a new
 * instance for each test, so ui and screen are not shared between tests.
 */
using System.Drawing;
using System.Linq;
using Xunit;

namespace ApiMethod.Tests
{
    public class UIMethodTests
    {
        private readonly UIMethod ui = new UIMethod();
        private readonly Bitmap screen = new Bitmap(64, 48);

        // A 3x2 bitmap, so that its rows are padded, whose red channel takes the given levels row by row.
        private static Bitmap Picture(params int[] reds)
        {
            Bitmap bitmap = new Bitmap(3, 2);
            // Index i goes to x = i % 3, y = i / 3, so i = 4 is pixel (1,1). Green 7 and blue 200
            // are fixed so that the other channels can be checked too. Pixels beyond reds.Length
            // keep the bitmap's default colour.
            for (int i = 0; i < reds.Length; i++)
                bitmap.SetPixel(i % 3, i / 3, Color.FromArgb(reds[i], 7, 200));
            return bitmap;
        }

        private static int[] Reds(Bitmap bitmap)
        {
            // Returns the six red values in the same order that Picture wrote them.
            return Enumerable.Range(0, 6).Select(i => (int)bitmap.GetPixel(i % 3, i / 3).R).ToArray();
        }

        [Fact]
        public void RgbPacksRedIntoTheLowByte()
        {
            // Red 0x12, green 0x34 and blue 0x56 give 0x563412, with red in the low byte and blue
            // in the third.
            Assert.Equal(0x563412L, ui.RGB(0x12, 0x34, 0x56));
        }

        [Fact]
        public void BrightnessClampsAndReachesEveryPixel()
        {
            Bitmap picture = Picture(250, 10, 100, 100, 100, 100);
            using (Graphics g = Graphics.FromImage(screen))
            {
                ui.BrightDrawBitmap(g, 64, 48, picture, 0, 0, 20);
                // 250 + 20 is held at 255, 10 + 20 gives 30, and each 100 becomes 120.
                Assert.Equal(new[] { 255, 30, 120, 120, 120, 120 }, Reds(picture));
                // Pixel (2,1) shows that green (7 to 27) and blue (200 to 220) shift by the same
                // amount as red.
                Assert.Equal(Color.FromArgb(120, 27, 220), picture.GetPixel(2, 1));

                ui.BrightDrawBitmap(g, 64, 48, picture, 0, 0, -40);
                // Starts from the values left by the first call: 255 - 40 = 215, 30 - 40 is held
                // at 0, and 120 - 40 = 80.
                Assert.Equal(new[] { 215, 0, 80, 80, 80, 80 }, Reds(picture));
            }
        }

        [Fact]
        public void InvertReachesEveryPixelAndASecondCallRestores()
        {
            Bitmap picture = Picture(0, 10, 100, 100, 100, 255);
            using (Graphics g = Graphics.FromImage(screen))
            {
                ui.InvertDrawBitmap(g, 64, 48, picture, 0, 0);
                // Each channel becomes 255 - value: 0 to 255, 10 to 245, 100 to 155, 255 to 0.
                Assert.Equal(new[] { 255, 245, 155, 155, 155, 0 }, Reds(picture));
                // Pixel (2,1) was (255, 7, 200), so all three channels invert to (0, 248, 55).
                Assert.Equal(Color.FromArgb(0, 248, 55), picture.GetPixel(2, 1));

                ui.InvertDrawBitmap(g, 64, 48, picture, 0, 0);
                // Inverting twice gives back the starting reds, because 255 - (255 - v) = v.
                Assert.Equal(new[] { 0, 10, 100, 100, 100, 255 }, Reds(picture));
            }
        }
    }
}
