using System;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace FirmwareUploadTool.Tests
{
    /// <summary>Drives WinForms code: runs it on an STA thread, reaches private members, catches message boxes.</summary>
    internal static class WinFormsDriver
    {
        public static object Field(object target, string name)
        {
            return target.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(target);
        }

        public static T Field<T>(object target, string name)
        {
            return (T)Field(target, name);
        }

        /// <summary>Runs the action on a new STA thread and returns the text of the first message box it shows (closing it).</summary>
        public static string CatchMessageBox(Action action)
        {
            string text = null;
            Exception error = null;
            Thread thread = new Thread(() =>
            {
                var timer = new System.Windows.Forms.Timer { Interval = 200 };
                timer.Tick += (s, e) =>
                {
                    Form box = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.GetType().Name == "MessageBoxForm");
                    if (box != null)
                    {
                        timer.Stop();
                        text = (string)Field(box, "msgbox_text");
                        box.Close();
                    }
                };
                timer.Start();
                try { action(); } catch (Exception ex) { error = ex; }
                timer.Dispose();
            });
            thread.SetApartmentState(ApartmentState.STA);
            thread.Start();
            Assert.True(thread.Join(60000), "no message box");
            if (error != null) throw error;
            return text;
        }
    }
}
