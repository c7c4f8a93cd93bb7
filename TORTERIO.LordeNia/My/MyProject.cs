namespace TORTERIO.My {
    /// <summary>
    /// The My.Computer of this library: its file system and registry.
    /// </summary>
    internal static class MyProject {
        private static readonly global::Microsoft.VisualBasic.Devices.Computer computer = new global::Microsoft.VisualBasic.Devices.Computer();
        internal static global::Microsoft.VisualBasic.Devices.Computer Computer {
            get {
                return computer;
            }
        }
    }
}
