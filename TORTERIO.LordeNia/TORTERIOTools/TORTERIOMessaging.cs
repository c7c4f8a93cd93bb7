using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Runtime.CompilerServices;
using System.Text;
using System.Windows.Forms;

namespace TORTERIO.TORTERIOTools
{
    /// <summary>
    /// The message log shared by every part of a program. Callers judge the success of a step by
    /// whether MessagesLastID(ErrorMsg) rose during it; the log is exported into log files at the end
    /// of a run, and can be shown in a window while it runs.
    /// </summary>
    public static class TORTERIOMessaging
    {
        [Flags]
        public enum MsgTypes
        {
            ErrorMsg = 1,
            Warning = 2,
            ProcessDetail = 4,
            ProcessWarning = 8,
            All = ErrorMsg | Warning | ProcessDetail | ProcessWarning,
            MsgErrOnly = ErrorMsg,
            Warnung = Warning,
            Meldung = ProcessDetail
        }

        private sealed class Message
        {
            public long ID;
            public DateTime Time;
            public MsgTypes Type;
            public string Source;
            public string Text;
            public Exception Ex;
        }

        private static readonly List<Message> pMessages = new List<Message>();
        private static Form pLogForm;
        private static ListBox pLogList;
        private static bool pLogFormOnTop;

        /// <summary>Adds a message with the next ID; ShowMsgBox also shows it in a message box.</summary>
        public static void MessageAdd(string Text, string Source, Exception ex = null, MsgTypes MsgType = MsgTypes.All, bool ShowMsgBox = false, IWin32Window Owner = null)
        {
            var msg = new Message { Time = DateTime.Now, Type = MsgType, Source = Source, Text = Text, Ex = ex };
            lock (pMessages)
            {
                msg.ID = pMessages.Count + 1;
                pMessages.Add(msg);
            }
            if (LogFormActive)
            {
                pLogList.Items.Add(Line(msg, false));
                Application.DoEvents();
            }
            if (ShowMsgBox) MessageBox.Show(Owner, Text, Source);
        }

        /// <summary>MessageAdd with the calling method ("Namespace.Class.Method") as the source.</summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void MessageAdd2(string Text, Exception ex = null, MsgTypes MsgType = MsgTypes.All, bool ShowMsgBox = false, IWin32Window Owner = null)
        {
            var caller = new StackFrame(1).GetMethod();
            MessageAdd(Text, caller.DeclaringType.FullName + "." + caller.Name, ex, MsgType, ShowMsgBox, Owner);
        }

        /// <summary>The ID of the newest message that has a type of MsgType, 0 if there is none.</summary>
        public static long MessagesLastID(MsgTypes MsgType)
        {
            lock (pMessages)
            {
                for (int i = pMessages.Count - 1; i >= 0; i--)
                    if ((pMessages[i].Type & MsgType) != 0) return pMessages[i].ID;
            }
            return 0;
        }

        /// <summary>
        /// Writes the messages after FromID that have a type of MsgType, one a line, to FileName
        /// (appended or replacing it). Returns whether the file was written.
        /// </summary>
        public static bool exportMessages(string FileName, MsgTypes MsgType, bool Append, bool WithStackTrace, long FromID)
        {
            var text = new StringBuilder();
            lock (pMessages)
            {
                foreach (Message msg in pMessages)
                    if (msg.ID > FromID && (msg.Type & MsgType) != 0) text.Append(Line(msg, WithStackTrace)).Append("\r\n");
            }
            try
            {
                if (Append) File.AppendAllText(FileName, text.ToString());
                else File.WriteAllText(FileName, text.ToString());
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// True opens a window that lists every message so far and each one added while it is open;
        /// False closes it.
        /// </summary>
        public static bool LogFormActive
        {
            get { return pLogForm != null && !pLogForm.IsDisposed; }
            set
            {
                if (value == LogFormActive) return;
                if (value)
                {
                    pLogList = new ListBox { Dock = DockStyle.Fill, HorizontalScrollbar = true };
                    pLogForm = new Form { Text = "TORTERIO messages", Width = 900, Height = 400, TopMost = pLogFormOnTop };
                    pLogForm.Controls.Add(pLogList);
                    lock (pMessages)
                    {
                        foreach (Message msg in pMessages) pLogList.Items.Add(Line(msg, false));
                    }
                    pLogForm.Show();
                    Application.DoEvents();
                }
                else
                {
                    pLogForm.Close();
                    pLogForm.Dispose();
                    pLogForm = null;
                }
            }
        }

        /// <summary>Keeps the log window above the other windows.</summary>
        public static bool LogFormOnTop
        {
            get { return pLogFormOnTop; }
            set
            {
                pLogFormOnTop = value;
                if (LogFormActive) pLogForm.TopMost = value;
            }
        }

        private static string Line(Message msg, bool withStackTrace)
        {
            string marker = (msg.Type & MsgTypes.ErrorMsg) != 0 ? "TORTERIOMsg_Error"
                : (msg.Type & (MsgTypes.Warning | MsgTypes.ProcessWarning)) != 0 ? "TORTERIOMsg_Warning" : "TORTERIOMsg_Info";
            string line = marker + "\t" + msg.Time.ToString("yyyy-MM-dd HH:mm:ss") + "\t" + msg.Source + "\t" + msg.Text;
            if (msg.Ex != null) line += "\t" + msg.Ex.Message + (withStackTrace ? "\r\n" + msg.Ex.StackTrace : "");
            return line;
        }
    }
}
