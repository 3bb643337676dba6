/*
 * Wraps Windows CE native calls from coredll.dll for two jobs: hiding or showing the shell taskbar
 * window, and drawing System.Drawing bitmaps onto a Graphics surface through GDI device contexts.
 * The drawing methods each borrow a native handle from a Graphics with GetHdc and work through
 * BitBlt or through direct pixel access under LockBits. They release every handle they took before
 * returning. The brightness, inversion and alpha methods first change pixels in memory and then
 * pass the finished bitmap to DrawBitmap, so they release their own handles before that call,
 * because DrawBitmap asks the same Graphics for a handle again. GetDesktopImage works the other
 * way, copying the screen into a new Bitmap.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Runtime.InteropServices;

namespace ApiMethod
{
	/// <summary>
	/// Looks up the taskbar window by its class name and shows or hides it; no state is kept, so
	/// each call looks the window up again.
	/// </summary>
	public class SystemMehod
	{
		public SystemMehod()
		{
		}

		/// <summary>
		/// The handle comes back as an int and is passed straight on to ShowWindow.
		/// </summary>
		[DllImport("coredll.dll", EntryPoint = "FindWindow", CharSet = CharSet.Auto)]
		private static extern int FindWindow(String lpClassName, String lpWindowName);

		[DllImport("coredll.dll", EntryPoint = "ShowWindow", CharSet = CharSet.Auto)]
		private static extern bool ShowWindow(int hwnd, int nCmdShow);

		/// <summary>
		/// Hides the taskbar by passing show command 0 to ShowWindow; TaskbarShow below does the
		/// same lookup with command 1.
		/// </summary>
		public void TaskbarHide()
		{
			int hwnd = FindWindow("HHTaskBar", "");
			ShowWindow(hwnd, 0);
		}

		//显示任务栏
		public void TaskbarShow()
		{
			int hwnd = FindWindow("HHTaskBar", "");
			ShowWindow(hwnd, 1);
		}
	
	}//SystemMehod Class
	
	/// <summary>
	/// Keeps no instance fields, only constants; every drawing method takes the target Graphics and
	/// coordinates as arguments, so one instance can serve any number of surfaces.
	/// </summary>
	public class UIMethod
	{
        #region struct type
        /// <summary>
        /// Fields follow the order of the GDI bitmap info header, which a native call reads by
        /// position.
        /// </summary>
        public class BITMAPINFO
        {
            public int biSize;
            public int biWidth;
            public int biHeight;
            public short biPlanes;
            public short biBitCount;
            public int biCompression;
            public int biSizeImage;
            public int biXPelsPerMeter;
            public int biYPelsPerMeter;
            public int biClrUsed;
            public int biClrImportant;
        }

        /// <summary>
        /// TransparentDrawBitmap relies on SRCINVERT and SRCAND, and the other drawing methods rely
        /// on SRCCOPY.
        /// </summary>
        public class RasterOperation
        {
            public const int SRCCOPY = 13369376; /* dest = source                   */
            public const int SRCPAINT = 15597702; /* dest = source OR dest           */
            public const int SRCAND = 8913094; /* dest = source AND dest          */
            public const int SRCINVERT = 6684742; /* dest = source XOR dest          */
            public const int SRCERASE = 4457256; /* dest = source AND (NOT dest )   */
            public const int NOTSRCCOPY = 3342344; /* dest = (NOT source)             */
            public const int NOTSRCERASE = 1114278; /* dest = (NOT src) AND (NOT dest) */
            public const int MERGECOPY = 12583114; /* dest = (source AND pattern)     */
            public const int MERGEPAINT = 12255782; /* dest = (NOT source) OR dest     */
            public const int PATCOPY = 15728673; /* dest = pattern                  */
            public const int PATPAINT = 16452105; /* dest = DPSnoo                   */
            public const int PATINVERT = 5898313; /* dest = pattern XOR dest         */
            public const int DSTINVERT = 5570569; /* dest = (NOT dest)               */
            public const int BLACKNESS = 66;		 /* dest = BLACK                    */
            public const int WHITENESS = 16711778; /* dest = WHITE                    */
        }

        public struct BITMAPFILEHEADER
        {
            public short bfType;
            public int bfSize;
            public short bfReserved1;
            public short bfReserved2;
            public int bfOffBits;
        }

        /// <summary>
        /// Holds the screen width and height that GetDesktopImage reads from the system metrics.
        /// </summary>
        struct SIZE
        {
            public int cx;
            public int cy;
        }
        #endregion

        #region Constant Item
        private const int SM_CXSCREEN = 0;
        private const int SM_CYSCREEN = 1;

        #endregion


        /// <summary>
        /// Packs red into the low byte, green into the next byte and blue into the third, so
        /// RGB(255, 0, 0) is 255 and RGB(0, 0, 255) is 16711680; each part is cut to its low byte
        /// first, so 256 becomes 0.
        /// </summary>
        public long RGB(int r, int g, int b)
        {
            return (((byte)r << 0) | ((byte)g << 8) | ((byte)b << 16));
        }

        #region Function Import

        [DllImport("coredll.dll")]
        private static extern IntPtr CreateBitmap(int width, int height, int planes, int bitsPerPixel, IntPtr bits);

        [DllImport("coredll.dll")]
        private static extern IntPtr DeleteDC(IntPtr hDc);

        [DllImport("coredll.dll")]
        private static extern IntPtr DeleteObject(IntPtr hObject);

        [DllImport("coredll.dll")]
        private static extern bool BitBlt(IntPtr hdcDest, int xDest, int yDest, int wDest, int hDest, IntPtr hdcSource, int xSrc, int ySrc, int RasterOp);

        [DllImport("coredll.dll")]
        private static extern IntPtr CreateCompatibleBitmap(IntPtr hdc, int nWidth, int nHeight);
        
        [DllImport("coredll.dll")]
        private static extern IntPtr CreateCompatibleDC(IntPtr hdc);

        [DllImport("coredll.dll")]
        private static extern IntPtr SelectObject(IntPtr hdc, IntPtr bmp);

        [DllImport("coredll.dll")]
        private static extern IntPtr GetDesktopWindow();

        [DllImport("coredll.dll")]
        private static extern IntPtr GetDC(IntPtr ptr);

        [DllImport("coredll.dll")]
        private static extern Int32 GetSystemMetrics(Int32 nIndex);

        [DllImport("coredll.dll")]
        private static extern IntPtr GetWindowDC(Int32 ptr);

        [DllImport("coredll.dll")]
        private static extern IntPtr ReleaseDC(IntPtr hWnd, IntPtr hDc);

        [DllImport("Coredll.dll", EntryPoint = "LoadImageW")]
        private static extern IntPtr LoadImageW(int Hinstance, string name, int type, int width, int height, int load);

        
        [DllImport("coredll.dll")]
        private static extern int TransparentImage(IntPtr hdcDest, long DestOriginX,long DestOriginY, long DestWidth, long DestHeight,IntPtr hSrc, long SrcOriginX,long SrcOriginY, long SrcWidth, long SrcHeight,long TransparentColor);

        [DllImport("coredll.dll")]
        private static extern int SetBkColor(IntPtr hdc, int color);

        [DllImport("coredll.dll")]
        private static extern int SetTextColor(IntPtr hdc, int color);


        [DllImport("coredll.dll")]
        private static extern IntPtr SHLoadDIBitmap(string szFileName);

        [DllImport("coredll.dll")]
        private static extern unsafe IntPtr CreateDIBSection(IntPtr hdc, BITMAPINFO pbmi, uint iUsage, void **ppvBits, IntPtr hSection, uint dwOffset);

        #endregion


        public UIMethod()	{}

        //亮度增减
        public unsafe void BrightDrawBitmap(Graphics destGraphic, int width, int height, Bitmap srcBMP, int x, int y, int lum)
        {
            Graphics graphic = Graphics.FromImage(srcBMP);
            IntPtr hdc = graphic.GetHdc();
            // Locking as 24bpp RGB gives three bytes per pixel, whatever srcBMP's own format is,
            // which the byte loop and the count assume; ReadWrite makes the edits land in the
            // image on UnlockBits.
            BitmapData srcData = srcBMP.LockBits(new Rectangle(0, 0, srcBMP.Width, srcBMP.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb);
            // The stride includes any row padding, so this counts from the first byte up to the
            // end of the last pixel, and padding bytes are adjusted along with the colour bytes.
            int count = srcData.Stride * (srcBMP.Height - 1) + srcBMP.Width * 3;
            byte * bytePtr = (byte *)srcData.Scan0;
            for (int i = 0; i < count; i++)
            {
                int tmp = bytePtr[i] + lum;
                if (tmp > 255)
                    tmp = 255;
                if (tmp < 0)
                    tmp = 0;

                bytePtr[i] = (byte)tmp;
            }

            // Pixels are unlocked and the handle released before DrawBitmap, which opens its own
            // Graphics on srcBMP and its own handle on destGraphic.
            srcBMP.UnlockBits(srcData);
            graphic.ReleaseHdc(hdc);
            graphic.Dispose();
            DrawBitmap(destGraphic, srcBMP, x, y);
        }

        //图像反转
        public unsafe void InvertDrawBitmap(Graphics destGraphic, int width, int height, Bitmap srcBMP, int x, int y)
        {
            Graphics graphic = Graphics.FromImage(srcBMP);
            IntPtr hdc = graphic.GetHdc();
            BitmapData srcData = srcBMP.LockBits(new Rectangle(0, 0, srcBMP.Width, srcBMP.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb);
            // For a 10x4 image with a stride of 32, count is 32*3 + 30 = 126 bytes.
            int count = srcData.Stride * (srcBMP.Height - 1) + srcBMP.Width * 3;
            byte* bytePtr = (byte*)srcData.Scan0;
            for (int i = 0; i < count; i++)
                bytePtr[i] = (byte)(255 - bytePtr[i]);

            srcBMP.UnlockBits(srcData);
            graphic.ReleaseHdc(hdc);
            graphic.Dispose();
            DrawBitmap(destGraphic, srcBMP, x, y);
        }

        //带透明度绘图
        public unsafe void AlphaDrawBitmap(Graphics destGraphic, int width, int height, Bitmap srcBMP, int x, int y, int alpha)
        {
            IntPtr destDC = destGraphic.GetHdc();

            Bitmap bmp = new Bitmap(width, height);        //创建背景图像
            Graphics graphic = Graphics.FromImage(bmp);    //创建Graphics对象
            IntPtr desthdc = graphic.GetHdc();

            // Copies what is already on the destination so the blend has a background to mix with.
            BitBlt(desthdc, 0, 0, width, height, destDC, 0, 0, RasterOperation.SRCCOPY);

            graphic.ReleaseHdc(desthdc);
            graphic.Dispose();

            BitmapData bmpData = bmp.LockBits(new Rectangle(0, 0, bmp.Width, bmp.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb);
            BitmapData srcData = srcBMP.LockBits(new Rectangle(0, 0, srcBMP.Width, srcBMP.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb);

            int destCount = bmpData.Stride * (height - 1) + width * 3;
            int srcCount = srcData.Stride * (srcBMP.Height - 1) + srcBMP.Width * 3;
            int index = 0;
            // Clips the source to the scratch area: with width 100, a source width of 40 and x of
            // 80, 100 < 120, so only 20 columns are blended.
            int pourWidth = (width < (srcBMP.Width + x)) ? (width - x) : srcBMP.Width;
            int pourHeight = (height < (srcBMP.Height + y)) ? (height - y) : srcBMP.Height;
            // ww and hh walk the source row by row: ww counts columns and wraps at pourWidth,
            // which moves hh down one source row for each destination row.
            int ww = 0;
            int hh = 0;
            int destindex;
            int color, srcColor;
            double scale;
            int tmpColor;

            byte* destPtr = (byte*)bmpData.Scan0;
            byte* srcPtr = (byte*)srcData.Scan0;

            if ((alpha >= 0) && (alpha <= 100))
            {
                for (int i = y; i < (y + pourHeight); i++)
                {
                    for (int j = x; j < (x + pourWidth); j++)
                    {
                        destindex = i * bmpData.Stride + j * 3;
                        index = srcData.Stride * hh + ww * 3;
                        // Both indexes are checked against the end of the last pixel so that all
                        // three channel reads and writes stay inside the locked buffers.
                        if (((index + 2) < srcCount) && (destindex + 2) < destCount)
                        {
                            for (int k = 0; k < 3; k++)
                            {
                                color = destPtr[destindex + k];
                                srcColor = srcPtr[index + k];
                                // For alpha 30, a source byte of 200 over a destination byte of
                                // 100 gives 0.3*200 + 0.7*100 = 130.
                                scale = alpha * 0.01;
                                tmpColor = (byte)((scale) * srcColor + (1 - scale) * color);
                                tmpColor = (tmpColor > 255) ? 255 : tmpColor;
                                tmpColor = (tmpColor < 0) ? 0 : tmpColor;
                                destPtr[destindex + k] = (byte)tmpColor;
                            }

                            ww++;
                            if (ww == pourWidth)
                            {
                                ww = 0;
                                hh++;
                            }
                        }
                    }
                }
            }

            // Both bitmaps are unlocked and the destination handle released before DrawBitmap
            // takes its own handle on destGraphic.
            srcBMP.UnlockBits(srcData);
            bmp.UnlockBits(bmpData);

            destGraphic.ReleaseHdc(destDC);					//释放

            DrawBitmap(destGraphic, bmp, 0, 0);
            // The scratch bitmap is disposed only after DrawBitmap has copied it onto the
            // destination.
            bmp.Dispose();
        }

        //透明色彩绘图
        public void TransparentDrawBitmap(Graphics destGraphic, int width, int height, Bitmap srcBMP, int x, int y, Color color)
        {
            IntPtr destDC = destGraphic.GetHdc();

            Graphics graphic = Graphics.FromImage(srcBMP);
            IntPtr srcDC = graphic.GetHdc();

            // Mono-to-colour blits map mask 0 to the DC's text colour and mask 1 to its background
            // colour, so black and white make the mask work with SRCAND; the old colours are kept
            // so they can be restored at the end.
            long backColor = SetBkColor(destDC, (int)RGB(255, 255, 255));
            long textColor = SetTextColor(destDC, (int)RGB(0, 0, 0));

            IntPtr maskBitmap = CreateBitmap(width, height, 1, 1, default(IntPtr));
            IntPtr memDC = CreateCompatibleDC(destDC);
            IntPtr oldBitmap = SelectObject(memDC, maskBitmap);
            // When a colour DC is blitted into a monochrome bitmap, pixels equal to the source
            // DC's background colour become 1 and all others become 0, so the mask is 1 exactly
            // where srcBMP has the transparent colour.
            SetBkColor(srcDC, (int)RGB(color.R, color.G, color.B));

            BitBlt(memDC, 0, 0, srcBMP.Width, srcBMP.Height, srcDC, 0, 0, RasterOperation.SRCCOPY);

            // The passes are XOR, then AND with the mask, then XOR again. Where the mask is white,
            // dest ^ src ^ src leaves dest. Where it is black, (dest ^ src) & 0 gives 0, and 0 ^
            // src gives src.
            BitBlt(destDC, x, y, srcBMP.Width, srcBMP.Height, srcDC, 0, 0, RasterOperation.SRCINVERT);

            BitBlt(destDC, x, y, srcBMP.Width, srcBMP.Height, memDC, 0, 0, RasterOperation.SRCAND);

            BitBlt(destDC, x, y, srcBMP.Width, srcBMP.Height, srcDC, 0, 0, RasterOperation.SRCINVERT);

            // The old bitmap goes back into memDC before the mask and memDC are deleted.
            SelectObject(memDC, oldBitmap);
            SetBkColor(destDC, (int)backColor);
            SetTextColor(destDC, (int)textColor);

            DeleteObject(maskBitmap);
            DeleteDC(memDC);
            graphic.ReleaseHdc(srcDC);
            graphic.Dispose();
            destGraphic.ReleaseHdc(destDC);					//释放


            return;
        }

        //绘图
        public void DrawBitmap(Graphics destGraphic, Bitmap srcBMP, int x, int y)
        {
            IntPtr destDC = destGraphic.GetHdc();
            Graphics graphic = Graphics.FromImage(srcBMP);
            IntPtr srcDC = graphic.GetHdc();

            BitBlt(destDC, x,y, srcBMP.Width, srcBMP.Height, srcDC, 0, 0, RasterOperation.SRCCOPY);

            graphic.ReleaseHdc(srcDC);
            graphic.Dispose();
            destGraphic.ReleaseHdc(destDC);				//释放

            return;
        }

        //获取桌面图像
        public Bitmap GetDesktopImage()
        {
            IntPtr bmp;
            Bitmap desktopImage = null;
            SIZE size;
            IntPtr hdc = GetDC(GetDesktopWindow());
            IntPtr memDC = CreateCompatibleDC(hdc);
            size.cx = GetSystemMetrics(SM_CXSCREEN);
            size.cy = GetSystemMetrics(SM_CYSCREEN);
            bmp = CreateCompatibleBitmap(hdc, size.cx, size.cy);
            // If the bitmap cannot be created, memDC and hdc are released and null is returned.
            if (bmp != IntPtr.Zero)
            {
                // The old bitmap is put back before memDC is deleted, so bmp is no longer selected
                // into a DC when it is turned into a Bitmap and deleted.
                IntPtr oldBitmap = SelectObject(memDC, bmp);
                BitBlt(memDC, 0, 0, size.cx, size.cy, hdc, 0, 0, RasterOperation.SRCCOPY);
                SelectObject(memDC, oldBitmap);
                DeleteDC(memDC);
                ReleaseDC(GetDesktopWindow(), hdc);
                // The managed Bitmap is built before DeleteObject frees the GDI bitmap it comes
                // from.
                desktopImage = Image.FromHbitmap(bmp);
                DeleteObject(bmp);
                return desktopImage;
            }
            else
            {
                DeleteDC(memDC);
                ReleaseDC(GetDesktopWindow(), hdc);
                return null;
            }
        }

	}//UIMethod Class
}
