/*
 * Drives an out-of-process CAD application over COM. initAcadObj starts the executable found
 * through the registry, attaches to it, sets a few system variables and loads a plug-in assembly.
 * openDocument, closeDocument and the export methods then send work to it, and myFinalize closes
 * documents and shuts it down. The COM object and the started Process are the shared state, and
 * the document and export methods use the COM object that initAcadObj sets. The lifecycle and
 * document methods record the newest error message ID on entry and treat any error message added
 * meanwhile as failure, while WaitForQuiescent paces the work by sampling the process's CPU time.
 */
using System;
using System.Diagnostics;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using TORTERIO.TORTERIOTools;

namespace TORTERIO
{
    public class AcadInterface
    {
        /// <summary>
        /// COM handle to the running application; null until initAcadObj attaches, and reset to
        /// null after a failed initialization or after Quit in myFinalize.
        /// </summary>
        private BricscadApp.AcadApplication pAcadAppCOM;
        /// <summary>
        /// Process started by initAcadObj. WaitForQuiescent measures its CPU time and returns its
        /// caller's default when this is null, so waiting only works for an instance started here.
        /// </summary>
        private Process pAcadProcess;
        private const double pProcessQuiescentMaxPercentageProcessTime = 3d;
        private const string CADProductName = "BricsCAD";
        public AcadInterface()
        {
            pAcadAppCOM = null;
            pAcadProcess = null;
        }

        public bool initAcadObj(int WaitTimeSeconds)
        {
            bool result = false;
            // ID of the newest error message before any work starts; comparing against it at the
            // end decides success, so an error logged anywhere below makes the whole call fail.
            long Errors = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.ErrorMsg);
            TORTERIOMessaging.MessageAdd2(CADProductName + @" initialize - Start", null, TORTERIOMessaging.MsgTypes.ProcessDetail);
            //----------------------------
            //open CAD App
            if (pAcadAppCOM is null)
            {
                try
                {
                    object CADApp = null;
                    if (CADApp is null)
                    {
                        // start CAD app
                        try
                        {
                            // Registry key holding the install folder; null when neither language
                            // variant exists, and that case is logged in the else branch.
                            Microsoft.Win32.RegistryKey key = AcadVersionSpecific.getAcadRegKey(); 
                            if (key is object)
                            {
                                string exeFileName = AcadVersionSpecific.AppExeName;
                                // Install folder plus executable name. A missing InstallDir value
                                // throws here and is swallowed by the inner catch, which leaves
                                // CADApp null so the 'could not be started' message is logged.
                                string FileNameWithPath = key.GetValue(AcadVersionSpecific.AppLocationRegItem).ToString() + "\\" + exeFileName;
                                // A missing executable logs nothing here; CADApp stays null and
                                // the check after the start block reports it.
                                if (My.MyProject.Computer.FileSystem.FileExists(FileNameWithPath))
                                {
                                    var CADProcess = Process.Start(FileNameWithPath);
                                    if (CADProcess is object)
                                    {
                                        pAcadProcess = CADProcess;
                                        System.Windows.Forms.Application.DoEvents();
                                        // First lets the new process settle with a budget of ten
                                        // times WaitTimeSeconds, e.g. 3 gives 30 seconds of busy
                                        // 5-second samples. The return value is ignored, and the
                                        // polling below decides.
                                        WaitForQuiescent(checked(WaitTimeSeconds * 10), false);
                                        // wait until app is available
                                        var Counter = 0;
                                        // Polls until the COM server is registered. Counter runs
                                        // from 0 to 60, so there are up to 61 attempts, each
                                        // failed one followed by a sleep of WaitTimeSeconds; e.g.
                                        // 3 s gives about three minutes at most.
                                        do
                                        {
                                            try
                                            {
                                                // GetObject with no path returns the running
                                                // instance registered under the ProgID and throws
                                                // while none is registered yet.
                                                CADApp = Interaction.GetObject(null, AcadVersionSpecific.ActiveX_AppNameString);
                                            }
                                            catch (Exception ex)
                                            {
                                                Information.Err().Clear();
                                            }

                                            if (CADApp is object)
                                            {
                                                break;
                                            }

                                            System.Windows.Forms.Application.DoEvents();
                                            System.Threading.Thread.Sleep(checked(WaitTimeSeconds * 1000));
                                            Counter = checked(Counter + 1);
                                        }
                                        while (Counter <= 60);
                                    }
                                }
                            }
                            else
                            {
                                TORTERIOMessaging.MessageAdd2(CADProductName + " not found in Registry", null, TORTERIOMessaging.MsgTypes.ErrorMsg);
                            }


                        }
                        catch (Exception ex)
                        {
                            Information.Err().Clear();
                        }
                    }

                    if (CADApp == null)
                        TORTERIOMessaging.MessageAdd2(CADProductName + " could not be started", null, TORTERIOMessaging.MsgTypes.ErrorMsg);
                    else
                    {
                        // Casts to the typed interface; an object of another type throws and lands
                        // in the outer catch, which logs the failure.
                        pAcadAppCOM = (BricscadApp.AcadApplication)CADApp;
                        // Lets the application settle again before the following calls, which all
                        // go through ActiveDocument.
                        WaitForQuiescent(checked(WaitTimeSeconds * 10), false);
                        pAcadAppCOM.Visible = true;
                        // FILEDIA 0 makes file commands read their paths from the command line
                        // instead of dialogs, so netload below can take its path as typed text.
                        pAcadAppCOM.ActiveDocument.SetVariable("FILEDIA", 0);
                        pAcadAppCOM.ActiveDocument.SetVariable("PROXYNOTICE", 0);
                        pAcadAppCOM.ActiveDocument.SetVariable("EXPERT", 5);
                        pAcadAppCOM.ActiveDocument.SetVariable("CREATEVIEWPORTS", 0);
                        // Loads the plug-in assembly; the trailing carriage return submits the
                        // command like pressing Enter.
                        pAcadAppCOM.ActiveDocument.SendCommand(@"netload " + AcadVersionSpecific.SymbolicaLoadString + "\r");

                        // No completion signal is read from the load. A quiet 5-second CPU sample
                        // within 60 seconds counts as loaded, and a timeout logs an error, which
                        // sends the call into the cleanup below.
                        if  (WaitForQuiescent(60, false)) result = true;
                        else
                        {
                            TORTERIOMessaging.MessageAdd2(@"Symbolica not loaded (timeout reached), initialization cancelled", null, TORTERIOMessaging.MsgTypes.ErrorMsg);
                            result = false;
                        }
                    }
                }
                catch (Exception ex)
                {
                    TORTERIOMessaging.MessageAdd2(CADProductName + " could not be started", ex, TORTERIOMessaging.MsgTypes.ErrorMsg);
                    Information.Err().Clear();
                }
            }
            else result = true;
            //----------------------------
            //return result: CAD App was opened?
            // new errors occurred -->  initialize failed
            if (TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.ErrorMsg) > Errors)
            {
                // Any new error message lands here, such as the timeout above or a registry miss.
                // The started process and processes with the application's name in this session
                // are killed and both fields reset, so a later call starts fresh.
                TORTERIOMessaging.MessageAdd2(CADProductName + @" initialize - failed", null, TORTERIOMessaging.MsgTypes.ErrorMsg);
                //----------------------
                //cleanup on error
                try
                {
                    if (pAcadProcess is object) pAcadProcess.Kill();

                    if (Process.GetProcessesByName(AcadVersionSpecific.AppProcessName) is object)
                    {
                        foreach (Process p in Process.GetProcessesByName(AcadVersionSpecific.AppProcessName))
                        {
                            // The session filter limits the kill to instances in the same logon
                            // session as this program.
                            if (p.SessionId == Process.GetCurrentProcess().SessionId) p.Kill();
                        }
                    }
                }
                catch (Exception ex)
                {
                    Information.Err().Clear();
                }

                pAcadAppCOM = null;
                pAcadProcess = null;
                result = false;
            }
            // no new errors -->  initialize succeeded
            else
            {
                // Also reached when the application was already attached, so repeated calls return
                // true without starting it again.
                TORTERIOMessaging.MessageAdd2(CADProductName + @" initialize - succeeded", null, TORTERIOMessaging.MsgTypes.ProcessDetail);
            }

            return result;
        }

        public bool myFinalize()
        {
            bool result = false;
            long Errors = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.ErrorMsg);
            TORTERIOMessaging.MessageAdd2(CADProductName + @" finalize - Start", null, TORTERIOMessaging.MsgTypes.ProcessDetail);
            //----------------------------
            //close open CAD Dokuments
            try
            {
                if (pAcadAppCOM is object)
                {
                    // Walks indices from last to first so that closing a document does not shift
                    // the index of ones not yet visited; e.g. with 3 documents, items 2, 1 and 0
                    // are closed in turn.
                    for (int i = checked(pAcadAppCOM.Documents.Count - 1); i >= 0; i--)
                    {
                        try
                        {
                            // False discards unsaved changes. A single failing document is logged
                            // as error plus warning, and the loop continues with the next one.
                            pAcadAppCOM.Documents.Item(i).Close(false, Type.Missing);
                        }
                        catch (Exception ex)
                        {
                            TORTERIOMessaging.MessageAdd2(CADProductName + @" finalize - (Document could not be closed)", null, TORTERIOMessaging.MsgTypes.ErrorMsg | TORTERIOMessaging.MsgTypes.ProcessWarning);
                            Information.Err().Clear();
                        }
                    }
                }
                else
                {
                    TORTERIOMessaging.MessageAdd2(CADProductName + @" finalize - (was not started)", null, TORTERIOMessaging.MsgTypes.ErrorMsg | TORTERIOMessaging.MsgTypes.ProcessWarning);
                }
            }
            catch (Exception ex)
            {
                TORTERIOMessaging.MessageAdd2(CADProductName + " could not be finalized", ex, TORTERIOMessaging.MsgTypes.ErrorMsg);
                Information.Err().Clear();
            }

            //----------------------------
            //close CAD App
            try
            {
                // Quits only after a quiet CPU sample within 60 seconds; otherwise the application
                // is left running for the kill step below.
                if (pAcadAppCOM is object && WaitForQuiescent(60, false))
                {
                    pAcadAppCOM.Quit();
                    pAcadAppCOM = null;
                }
                else if (pAcadAppCOM is object)
                    TORTERIOMessaging.MessageAdd2(CADProductName + @" finalize - (was not started)", null, TORTERIOMessaging.MsgTypes.ErrorMsg | TORTERIOMessaging.MsgTypes.ProcessWarning);
            }
            catch (Exception ex)
            {
                Information.Err().Clear();
            }

            // prozess eigener acad beenden
            try
            {
                // The kill step runs whatever the Quit outcome was and removes remaining instances
                // with the application's process name in the current session.
                if (Process.GetProcessesByName(AcadVersionSpecific.AppProcessName) is object)
                {
                    foreach (Process p in Process.GetProcessesByName(AcadVersionSpecific.AppProcessName))
                    {
                        if (p.SessionId == Process.GetCurrentProcess().SessionId) p.Kill();
                    }
                }
            }
            catch (Exception ex)
            {
                Information.Err().Clear();
            }
            //----------------------------
            //return result
            if (TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.ErrorMsg) > Errors)
                TORTERIOMessaging.MessageAdd2(CADProductName + @" finalize - End / failed", null, TORTERIOMessaging.MsgTypes.ProcessDetail);
            else
            {
                TORTERIOMessaging.MessageAdd2(CADProductName + @" finalize - End / succeeded", null, TORTERIOMessaging.MsgTypes.ProcessDetail);
            }

            return result;
        }

        public bool openDocument(string DwgName)
        {
            // Stays false when no application is attached; that case adds no error message.
            bool result = false;
            long Errors = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.ErrorMsg);
            BricscadApp.AcadDocument doc;
            TORTERIOMessaging.MessageAdd2(@"Document '" + DwgName + @"' load - Start", null, TORTERIOMessaging.MsgTypes.ProcessDetail);
            //----------------------------
            if (pAcadAppCOM is object)
            {
                try
                {
                    // Blank or whitespace-only names are rejected with an error before the file
                    // system is touched; a null name throws on Trim and is logged by the outer
                    // catch.
                    if (DwgName.Trim().Length > 0)
                    {
                        if (My.MyProject.Computer.FileSystem.FileExists(DwgName))
                        {
                            doc = null;
                            // Opens read-only (second argument). A first failure waits 30 seconds
                            // and tries once more; if the retry also throws, the outer catch logs
                            // it.
                            try
                            { doc = pAcadAppCOM.Documents.Open(DwgName, true, Type.Missing); }
                            catch (Exception ex1)
                            {
                                System.Threading.Thread.Sleep(30000);
                                doc = pAcadAppCOM.Documents.Open(DwgName, true, Type.Missing);
                                Information.Err().Clear();
                            }

                            if (doc is object)
                            {
                                // Makes the opened drawing the active one, since the export
                                // methods send their commands to ActiveDocument.
                                doc.Activate();
                                result = true;
                            }
                            else
                            {
                                TORTERIOMessaging.MessageAdd2(@"unknown Error during Document '" + DwgName + @"' load", null, TORTERIOMessaging.MsgTypes.ErrorMsg);
                            }
                        }
                        else
                        {
                            TORTERIOMessaging.MessageAdd2(@"Error during Document '" + DwgName + @"' load, Doc does not exist", null, TORTERIOMessaging.MsgTypes.ErrorMsg);
                        }
                    }
                    else
                    {
                        TORTERIOMessaging.MessageAdd2(@"unknown Error during Document '<no DocumentName>' load", null, TORTERIOMessaging.MsgTypes.ErrorMsg);
                    }
                }
                catch (Exception ex)
                {
                    TORTERIOMessaging.MessageAdd2(@"unknown Error during Document '" + DwgName + @"' load", ex, TORTERIOMessaging.MsgTypes.ErrorMsg);
                    Information.Err().Clear();
                }
            }

            //----------------------------
            if (TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.ErrorMsg) > Errors)
            {
                TORTERIOMessaging.MessageAdd2(@"Document '" + DwgName + @"' load - failed", null, TORTERIOMessaging.MsgTypes.ProcessDetail);
                result = false;
            }
            else
            {
                TORTERIOMessaging.MessageAdd2(@"Document '" + DwgName + @"' load - succeeded", null, TORTERIOMessaging.MsgTypes.ProcessDetail);
            }

            return result;
        }

        public bool closeDocument(string DwgName)
        {
            bool result = false;
            long Errors = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.ErrorMsg);
            TORTERIOMessaging.MessageAdd2(@"Document '" + DwgName + @"' close - Start", null, TORTERIOMessaging.MsgTypes.ProcessDetail);
            //----------------------------
            if (pAcadAppCOM is object)
            {
                try
                {
                    // Compares the full path with DwgName without regard to case. Only the first
                    // match is closed, and its unsaved changes are discarded.
                    foreach (BricscadApp.AcadDocument doc in pAcadAppCOM.Documents)
                    {
                        if (Strings.StrComp(doc.FullName.ToUpper(), DwgName.ToUpper(), CompareMethod.Text) == 0)
                        {
                            doc.Close(false, Type.Missing);
                            break;
                        }
                    }

                    // Set once the scan finishes, whether or not a document matched; only an
                    // exception, for example from a null DwgName, makes the call fail.
                    result = true;
                }
                catch (Exception ex)
                {
                    TORTERIOMessaging.MessageAdd2(@"unknown Error during Document '" + DwgName + @"' close", ex, TORTERIOMessaging.MsgTypes.ErrorMsg);
                    Information.Err().Clear();
                }
            }

            if (TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.ErrorMsg) > Errors)
            {
                TORTERIOMessaging.MessageAdd2(@"Document '" + DwgName + @"' close - failed", null, TORTERIOMessaging.MsgTypes.ProcessDetail);
                result = false;
            }
            else
            {
                TORTERIOMessaging.MessageAdd2(@"Document '" + DwgName + @"' close - succeeded", null, TORTERIOMessaging.MsgTypes.ProcessDetail);
            }

            return result;
        }

        /// <summary>
        /// Sends the ExportDms command to whichever document is active, so the drawing must already
        /// be open and active; DwgName is used only in messages.
        /// </summary>
        public bool exportDocument_ACAD(string DwgName)
        {
            bool result = false;
            long Errors = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.ErrorMsg);
            TORTERIOMessaging.MessageAdd2(@"Document '" + DwgName + @"' Export - Start", null, TORTERIOMessaging.MsgTypes.ProcessDetail);
            //----------------------------
            try
            {
                //----
                pAcadAppCOM.ActiveDocument.SendCommand(@"ExportDms" + "\r");
                // The export counts as finished when the process has a quiet 5-second CPU sample
                // within 300 seconds, i.e. after at most 60 busy samples.
                if (!(WaitForQuiescent(300, false)))
                    TORTERIOMessaging.MessageAdd2(@"ExportDms failed (timeout reached), File: '" + DwgName + @"'", null, TORTERIOMessaging.MsgTypes.ErrorMsg);
                else
                {
                    result = true;
                }
            }
            catch (Exception ex)
            {
                TORTERIOMessaging.MessageAdd2("Unknown Error in '" + DwgName + "' during export, export cancelled", ex, TORTERIOMessaging.MsgTypes.ErrorMsg);
                Information.Err().Clear();
            }

            if (TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.ErrorMsg) > Errors)
            {
                TORTERIOMessaging.MessageAdd2(@"Document '" + DwgName + @"' Export - failed", null, TORTERIOMessaging.MsgTypes.ProcessDetail);
                result = false;
            }
            else
            {
                TORTERIOMessaging.MessageAdd2(@"Document '" + DwgName + @"' Export - succeeded", null, TORTERIOMessaging.MsgTypes.ProcessDetail);
            }

            return result;
        }

        public bool exportDocument_BRICS(string[] DwgNames)
        {
            bool result = false;
            long Errors = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.ErrorMsg);
            TORTERIOMessaging.MessageAdd2(@"Documents '" + Strings.Join(DwgNames, ",") + @"' Export - Start", null, TORTERIOMessaging.MsgTypes.ProcessDetail);
            //----------------------------
            if (DwgNames is object && !(DwgNames.GetUpperBound(0) < 0))
            {
                try
                {
                    //----
                    pAcadAppCOM.ActiveDocument.SendCommand(@"ExportDmsBRICS" + "\r");
                    // After the ExportDmsBRICS command, each file name is sent as its own
                    // command-line entry in array order, and EndOfList is sent last.
                    foreach (var DwgName in DwgNames)
                        pAcadAppCOM.ActiveDocument.SendCommand(DwgName + "\r");
                    pAcadAppCOM.ActiveDocument.SendCommand("EndOfList" + "\r");
                    // Uses the same 300-second quiet wait as the single-document export, and it
                    // covers all listed files together.
                    if (!(WaitForQuiescent(300, false)))
                        TORTERIOMessaging.MessageAdd2(@"ExportDms failed (timeout reached), Files: '" + Strings.Join(DwgNames, ",") + @"'", null, TORTERIOMessaging.MsgTypes.ErrorMsg);
                    else
                    {
                        result = true;
                    }
                }
                catch (Exception ex)
                {
                    TORTERIOMessaging.MessageAdd2("Unknown Error in '" + Strings.Join(DwgNames, ",") + "' during export, export cancelled", ex, TORTERIOMessaging.MsgTypes.ErrorMsg);
                    Information.Err().Clear();
                }
            }
            else
            {
                TORTERIOMessaging.MessageAdd2(@"Error during export, no files added. Export cancelled", null, TORTERIOMessaging.MsgTypes.ErrorMsg);
            }

            if (TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.ErrorMsg) > Errors)
            {
                TORTERIOMessaging.MessageAdd2(@"Document '" + Strings.Join(DwgNames, ",") + @"' Export - failed", null, TORTERIOMessaging.MsgTypes.ProcessDetail);
                result = false;
            }
            else
            {
                TORTERIOMessaging.MessageAdd2(@"Document '" + Strings.Join(DwgNames, ",") + @"' Export - succeeded", null, TORTERIOMessaging.MsgTypes.ProcessDetail);
            }

            return result;
        }

        public bool WaitForQuiescent(int TimeInSeconds, bool ReturnValueIfProcessMissing = false)
        {
            // returns True as soon as the process is not busy for a 5 second interval
            // returns False when TimeInSeconds of busy intervals are used up
            // returns the second parameter if there is no process
            bool result = ReturnValueIfProcessMissing;
            if (pAcadProcess is object)
            {
                // wait until app is available
                result = false;
                // The multiplication is checked, so budgets above about 2,147,483 seconds overflow
                // int and throw. A zero or negative budget skips the loop and returns false.
                int TimeInMilliSeconds = checked(TimeInSeconds * 1000);
                while (!result && TimeInMilliSeconds > 0)
                {
                    // Even an idle process is sampled over one full 5-second sleep, so a
                    // successful wait never takes less than 5 seconds.
                    var t1 = pAcadProcess.TotalProcessorTime;
                    System.Threading.Thread.Sleep(5000);
                    var t2 = pAcadProcess.TotalProcessorTime;

                    // 150 ms of CPU time in a 5000 ms sleep is 3 percent, the same figure as
                    // pProcessQuiescentMaxPercentageProcessTime. Example: TimeInSeconds 60 gives
                    // 60000 ms, so 12 busy samples in a row return false.
                    if ((t2 - t1).TotalMilliseconds > 150d) TimeInMilliSeconds = checked(TimeInMilliSeconds - 5000);
                    else
                    {
                        result = true;
                    }
                }
            }

            return result;
        }
    }
}
