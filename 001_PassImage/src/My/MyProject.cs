/*
 * Holds one shared Computer and one shared MyApplication, both created when the class is first
 * initialized and exposed through read-only properties. MyApplication.Main runs the program
 * through the Application property.
 */
using System.Diagnostics;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.Devices;

namespace PassImage.My
{
    [HideModuleName, StandardModule, DebuggerNonUserCode]
    internal sealed class MyProject
    {
        private static readonly Computer computer = new Computer();
        private static readonly MyApplication application = new MyApplication();

        internal static Computer Computer
        {
            get { return computer; }
        }

        internal static MyApplication Application
        {
            get { return application; }
        }
    }
}
