// Stand-in for Microsoft.WindowsCE.Forms (the Windows CE forms library), which no registry serves.
// It holds only what ModProComponent calls. As on Windows CE, a message sent or posted to a window
// reaches its WndProc on the thread that created the window.
using System;
using System.Collections.Generic;
using System.Threading;

namespace Microsoft.WindowsCE.Forms
{
    public struct Message
    {
        public IntPtr HWnd;
        public int Msg;
        public IntPtr WParam;
        public IntPtr LParam;

        public static Message Create(IntPtr hWnd, int msg, IntPtr wparam, IntPtr lparam)
        {
            Message m = new Message();
            m.HWnd = hWnd;
            m.Msg = msg;
            m.WParam = wparam;
            m.LParam = lparam;
            return m;
        }
    }

    public class MessageWindow : IDisposable
    {
        private static readonly Dictionary<IntPtr, MessageWindow> windows = new Dictionary<IntPtr, MessageWindow>();
        private static int lastHandle;

        private readonly SynchronizationContext context;
        private IntPtr hwnd;

        public MessageWindow()
        {
            context = SynchronizationContext.Current;
            lock (windows)
            {
                hwnd = new IntPtr(++lastHandle);
                windows.Add(hwnd, this);
            }
        }

        public IntPtr Hwnd
        {
            get { return hwnd; }
        }

        protected virtual void WndProc(ref Message m)
        {
        }

        public void Dispose()
        {
            lock (windows)
            {
                windows.Remove(hwnd);
            }
        }

        // Waits until the window's thread has handled the message; a window that is gone handles nothing.
        public static void SendMessage(ref Message m)
        {
            MessageWindow window = Find(m.HWnd);
            if (window == null)
                return;
            Message sent = m;
            if (window.context == null)
                window.Deliver(ref sent);
            else
                window.context.Send(delegate { window.Deliver(ref sent); }, null);
            m = sent;
        }

        private static MessageWindow Find(IntPtr hWnd)
        {
            lock (windows)
            {
                MessageWindow window;
                return windows.TryGetValue(hWnd, out window) ? window : null;
            }
        }

        private void Deliver(ref Message m)
        {
            if (Find(hwnd) == this)
                WndProc(ref m);
        }
    }
}
