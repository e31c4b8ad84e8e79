// Stands in for the window side of Windows' user32.dll hooks: the companion of libuser32.so (user32.c), which loads
// it into the running Mono when a thread sets a hook. It watches that thread's System.Windows.Forms windows and
// reports each one that comes on top (the CBT hooks' HCBT_ACTIVATE), and sets a dialog item's text for
// SetDlgItemText. Windows numbers a message box's buttons by the answer they give (IDOK 1 ... IDNO 7); Mono's
// message box is numbered the same way, from the captions it gives its buttons.
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace User32StandIn
{
    public static class Windows
    {
        private delegate int SetItemText(IntPtr window, int item, string text);

        [DllImport("user32.dll")]
        private static extern void User32StandIn_Windows(SetItemText setItemText);

        [DllImport("user32.dll")]
        private static extern int User32StandIn_Activate(IntPtr window, IntPtr previous);

        // Held here: the native library keeps the entry.
        private static readonly SetItemText setItemText = SetText;
        private static readonly ConditionalWeakTable<Control, Dictionary<int, Control>> dialogItems = new ConditionalWeakTable<Control, Dictionary<int, Control>>();

        [ThreadStatic] private static bool watching;
        [ThreadStatic] private static IntPtr active;

        /// <summary>Called by libuser32.so on the thread that sets a hook: that thread's windows are watched from then on.</summary>
        public static void Attach()
        {
            User32StandIn_Windows(setItemText);
            if (watching)
                return;
            watching = true;
            Application.Idle += OnIdle;
        }

        // The window on top: the thread's newest visible form (Mono has no active window without a window manager).
        private static void OnIdle(object sender, EventArgs e)
        {
            Form top = null;
            foreach (Form form in Application.OpenForms)
            {
                if (form.Visible && form.IsHandleCreated && !form.InvokeRequired)
                    top = form;
            }
            if (top == null || top.Handle == active)
                return;
            IntPtr previous = active;
            active = top.Handle;
            if (top.GetType().DeclaringType == typeof(MessageBox))
                dialogItems.GetValue(top, NumberButtons);
            User32StandIn_Activate(active, previous);
        }

        private static Dictionary<int, Control> NumberButtons(Control box)
        {
            var items = new Dictionary<int, Control>();
            foreach (Control c in box.Controls)
            {
                DialogResult answer;
                if (c is Button && Enum.TryParse(c.Text, out answer) && answer != DialogResult.None)
                    items[(int)answer] = c;
            }
            return items;
        }

        private static int SetText(IntPtr window, int item, string text)
        {
            Control dialog = Control.FromHandle(window);
            Dictionary<int, Control> items;
            if (dialog == null || !dialogItems.TryGetValue(dialog, out items) || !items.ContainsKey(item))
                return 0;
            items[item].Text = text;
            return 1;
        }
    }
}
