/*
 * Starts the program through the Visual Basic application framework: Main passes its arguments to
 * the shared MyApplication instance, which creates Form1 as its main form.
 */
using System;
using System.Diagnostics;
using Microsoft.VisualBasic.ApplicationServices;

namespace PassImage.My
{
    internal class MyApplication : WindowsFormsApplicationBase
    {
        [STAThread, DebuggerHidden]
        internal static void Main(string[] args)
        {
            MyProject.Application.Run(args);
        }

        [DebuggerStepThrough]
        protected override void OnCreateMainForm()
        {
            MainForm = new Form1();
        }
    }
}
