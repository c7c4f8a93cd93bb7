/*
 * Tests the shared static message log. MessagesLastID should pick the newest message whose type
 * shares a bit with the mask, and exportMessages should filter by ID and type and mark each line.
 * MessageAdd2 should name its caller, and the log window should follow the log. Earlier tests
 * leave messages behind, so each test reads a starting ID first and checks only relative to it.
 * The AcadInterface tests also measure failure by that rise in the error ID.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Xunit;
using static TORTERIO.TORTERIOTools.TORTERIOMessaging;

namespace TORTERIO.Tests
{
    /// <summary>The message log is static: the tests that use it run one after the other.</summary>
    [CollectionDefinition("message log", DisableParallelization = true)]
    public class MessageLogCollection
    {
    }

    [Collection("message log")]
    public class MessagingTests
    {
        [Fact]
        public void LastIdIsTheNewestMessageSharingAType()
        {
            // With this error at ID e, the warning gets e + 1.
            MessageAdd("error", "test", null, MsgTypes.ErrorMsg);
            long error = MessagesLastID(MsgTypes.ErrorMsg);
            MessageAdd("warning", "test", null, MsgTypes.Warnung);

            // MsgErrOnly equals ErrorMsg, and the warning has no ErrorMsg bit, so e still answers;
            // a mask that includes Warning finds e + 1.
            Assert.Equal(error, MessagesLastID(MsgTypes.MsgErrOnly));
            Assert.Equal(error + 1, MessagesLastID(MsgTypes.Warning));
            Assert.Equal(error + 1, MessagesLastID(MsgTypes.ErrorMsg | MsgTypes.ProcessWarning | MsgTypes.Warning));

            // A message of type All, or of an error combined with another type, counts as an error.
            MessageAdd("all", "test");
            // The default type All (15) contains the ErrorMsg bit, so e + 2 becomes the newest
            // error.
            Assert.Equal(error + 2, MessagesLastID(MsgTypes.ErrorMsg));
            MessageAdd("error and warning", "test", null, MsgTypes.ErrorMsg | MsgTypes.ProcessWarning);
            Assert.Equal(error + 3, MessagesLastID(MsgTypes.ErrorMsg));
            // Meldung is ProcessDetail (4); e + 3 has type 9 and no 4 bit, so the search falls
            // back to e + 2, the All message.
            Assert.Equal(error + 2, MessagesLastID(MsgTypes.Meldung));
        }

        [Fact]
        public void ExportsTheMessagesAfterAnIdByTypeWithMarkers()
        {
            MessageAdd("before", "test", null, MsgTypes.ErrorMsg);
            // All matches every message, so from is the ID of "before", and the exports after it
            // leave that message out.
            long from = MessagesLastID(MsgTypes.All);
            MessageAdd("failed", "test", null, MsgTypes.ErrorMsg | MsgTypes.ProcessWarning);
            MessageAdd("careful", "test", null, MsgTypes.ProcessWarning);
            Exception thrown;
            try { throw new InvalidOperationException("broken"); } catch (Exception ex) { thrown = ex; }
            MessageAdd("done", "test", thrown, MsgTypes.ProcessDetail);
            string file = Path.GetTempFileName();

            // The first export replaces the temp file with three lines. The second appends only
            // "failed", the one error. The third appends "done", then its stack trace after a line
            // break, which gives six lines.
            Assert.True(exportMessages(file, MsgTypes.All, false, false, from));
            Assert.True(exportMessages(file, MsgTypes.ErrorMsg, true, false, from));
            Assert.True(exportMessages(file, MsgTypes.Meldung, true, true, from));

            string[] lines = File.ReadAllText(file).Split(new[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries);
            // The ErrorMsg bit is checked before any warning bit, so "failed", which is also a
            // ProcessWarning, is marked as an error.
            Assert.Equal(new[] { "TORTERIOMsg_Error", "TORTERIOMsg_Warning", "TORTERIOMsg_Info", "TORTERIOMsg_Error", "TORTERIOMsg_Info" }, lines.Take(5).Select(l => l.Split('\t')[0]));
            Assert.EndsWith("\ttest\tfailed", lines[0]);
            Assert.EndsWith("\ttest\tdone\tbroken", lines[2]);
            Assert.EndsWith("\ttest\tfailed", lines[3]);
            // lines[5] is the stack trace of the exception thrown in this method, so it holds the
            // method's name.
            Assert.Contains(nameof(ExportsTheMessagesAfterAnIdByTypeWithMarkers), lines[5]);
            Assert.DoesNotContain(lines, l => l.Contains("before"));
        }

        [Fact]
        public void MessageAdd2NamesItsCaller()
        {
            long from = MessagesLastID(MsgTypes.All);
            MessageAdd2("from the caller", null, MsgTypes.ProcessDetail);
            string file = Path.GetTempFileName();

            exportMessages(file, MsgTypes.All, false, false, from);

            // from is read first, so the file holds only this line, ending in the CRLF that every
            // exported line gets.
            Assert.EndsWith("\tTORTERIO.Tests.MessagingTests.MessageAdd2NamesItsCaller\tfrom the caller\r\n", File.ReadAllText(file));
        }

        [Fact]
        public void TheLogWindowListsTheMessagesOnTopUntilClosed()
        {
            MessageAdd("before the window", "test", null, MsgTypes.ProcessDetail);
            LogFormActive = true;
            LogFormOnTop = true;
            MessageAdd("while open", "test", null, MsgTypes.Warning);

            // Single expects exactly one open form, so an earlier test that leaves a window open
            // breaks this one.
            Form window = Application.OpenForms.Cast<Form>().Single();
            string[] items = window.Controls.OfType<ListBox>().Single().Items.Cast<string>().ToArray();
            Assert.True(window.Visible && window.TopMost);
            Assert.EndsWith("\ttest\tbefore the window", items[items.Length - 2]);
            Assert.StartsWith("TORTERIOMsg_Warning\t", items[items.Length - 1]);
            Assert.EndsWith("\ttest\twhile open", items[items.Length - 1]);

            // Closing disposes the form and drops the reference, which makes LogFormActive read
            // false.
            LogFormActive = false;
            Assert.False(LogFormActive);
            Assert.Empty(Application.OpenForms);
        }
    }

    [Collection("message log")]
    public class AcadInterfaceTests
    {
        [Fact]
        public void OpenDocumentFailsBeforeInit()
        {
            Assert.False(new AcadInterface().openDocument("/tmp/plan.dwg"));
        }

        [Fact]
        public void ExportOfNoDrawingsLogsAnErrorAndFails()
        {
            // An empty drawing list must return false and add at least one error message beyond
            // this baseline.
            long errors = MessagesLastID(MsgTypes.ErrorMsg);

            Assert.False(new AcadInterface().exportDocument_BRICS(new string[0]));
            Assert.True(MessagesLastID(MsgTypes.ErrorMsg) > errors);
        }
    }
}
