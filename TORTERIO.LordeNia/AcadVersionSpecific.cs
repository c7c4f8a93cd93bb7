/*
 * Holds the version-bound names used to find, start, attach to and kill the CAD application, and
 * looks up its install registry key.
 */
using System;
using Microsoft.VisualBasic;

namespace TORTERIO
{
    public class AcadVersionSpecific
    {
        /// <summary>
        /// ProgID that GetObject uses to find the running instance.
        /// </summary>
        public const string ActiveX_AppNameString = "BricscadApp.AcadApplication.23.0";
        public const string SymbolicaLoadString = "SymbolicaNET_OMV/bib_23_00_x64/Symbolica.dll";
        public const string AppLocationRegItem = "InstallDir";
        public const string AppExeName = "bricscad.exe";
        public const string AppProcessName = "bricscad";

        public AcadVersionSpecific()
        {
        }

        /// <summary>
        /// Tries the de_DE subkey under HKLM first and falls back to en_US; returns null when
        /// neither opens, and any exception is swallowed.
        /// </summary>
        public static Microsoft.Win32.RegistryKey getAcadRegKey()
        {
            Microsoft.Win32.RegistryKey key = null;
            try
            {
                key = My.MyProject.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\\Bricsys\\Bricscad\\V23x64\\de_DE");
            }
            catch (Exception ex)
            {
                Information.Err().Clear();
            }

            try
            {
                if (key == null) key = My.MyProject.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\\Bricsys\\Bricscad\\V23x64\\en_US");
            }
            catch (Exception ex)
            {
                Information.Err().Clear();
            }

            return key;
        }
    }
}
