using System;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Security.Permissions;

[assembly: AssemblyTitle("TORTERIO.LordeNia")]
[assembly: AssemblyDescription("")]
[assembly: AssemblyCompany("Sample Devices Ltd")]
[assembly: AssemblyProduct("TORTERIO.LordeNia")]
[assembly: AssemblyCopyright("Copyright © Sample Devices Ltd 2011")]
[assembly: AssemblyTrademark("")]

[assembly: CLSCompliant(false)]

// The following GUID is for the TypeLib if this project is exposed to COM
[assembly: Guid("79f25cad-4b61-46a3-a083-d845ba02407f")]

// Version information for this assembly consists of the following four values:
//
//      Major Version
//      Minor Version 
//      Build Number
//      Revision
//
[assembly: AssemblyVersion("1.5.0.0")]
[assembly: AssemblyFileVersion("1.5.0.0")]
