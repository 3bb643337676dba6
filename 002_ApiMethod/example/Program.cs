// Calls each public job of ApiMethod once, on bitmaps it makes, and prints what came back.
// The coredll stand-in writes each system call it gets to standard error.
using System;
using System.Drawing;
using ApiMethod;

class Program
{
    /// <summary>
    /// Every pixel gets the same level in red, green and blue, so reading back only the red channel
    /// in Pixels shows the whole colour.
    /// </summary>
    static Bitmap Grey(int level)
    {
        Bitmap bitmap = new Bitmap(2, 2);
        for (int y = 0; y < 2; y++)
            for (int x = 0; x < 2; x++)
                bitmap.SetPixel(x, y, Color.FromArgb(level, level, level));
        return bitmap;
    }

    static string Pixels(Bitmap bitmap)
    {
        // Reads the red channel in row order: (0,0), (1,0), then (0,1), (1,1).
        return string.Format("{0} {1} {2} {3}", bitmap.GetPixel(0, 0).R, bitmap.GetPixel(1, 0).R,
            bitmap.GetPixel(0, 1).R, bitmap.GetPixel(1, 1).R);
    }

    static void Main()
    {
        SystemMehod system = new SystemMehod();
        system.TaskbarHide();
        Console.WriteLine("TaskbarHide: done");
        system.TaskbarShow();
        Console.WriteLine("TaskbarShow: done");

        UIMethod ui = new UIMethod();
        // The tests expect red in the low byte of the packed value, so this prints 0080FF.
        Console.WriteLine("RGB(255, 128, 0) = 0x{0:X6}", ui.RGB(255, 128, 0));

        // The 240 and 160 passed to the drawing calls below match the size of this screen bitmap.
        using (Bitmap screen = new Bitmap(240, 160))
        using (Graphics g = Graphics.FromImage(screen))
        {
            // One picture goes through every call, so each call sees what the calls before it left
            // in it: brightness +20 turns 100 into 120, and inverting then gives 255 - 120 = 135.
            Bitmap picture = Grey(100);
            ui.BrightDrawBitmap(g, 240, 160, picture, 10, 10, 20);
            Console.WriteLine("BrightDrawBitmap(grey 100, +20): pixels {0}", Pixels(picture));
            ui.InvertDrawBitmap(g, 240, 160, picture, 10, 10);
            Console.WriteLine("InvertDrawBitmap: pixels {0}", Pixels(picture));
            ui.AlphaDrawBitmap(g, 240, 160, picture, 10, 10, 30);
            Console.WriteLine("AlphaDrawBitmap(alpha 30): done");
            ui.TransparentDrawBitmap(g, 240, 160, picture, 10, 10, Color.Red);
            Console.WriteLine("TransparentDrawBitmap(key red): done");
            ui.DrawBitmap(g, picture, 10, 10);
            Console.WriteLine("DrawBitmap: done");
        }

        Bitmap desktop = ui.GetDesktopImage();
        // A null result is printed as "null" rather than dereferenced.
        Console.WriteLine("GetDesktopImage: {0}", desktop == null ? "null" : desktop.Width + "x" + desktop.Height);
    }
}
