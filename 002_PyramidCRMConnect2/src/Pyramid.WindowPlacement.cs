using Microsoft.Win32;
using System.Runtime.CompilerServices;
using System.Security;
using System.Windows.Forms;
using System.Windows;

namespace PyramidCRMConnect2
{
    partial class Pyramid
    {
        /// <summary>
        /// Sequential int fields mirror the native window-placement record; length should be set to
        /// the struct size before a native call, and field order must not change.
        /// </summary>
        private struct WINDOWPLACEMENT
        {
            public int length;
            public int flags;
            public int showCmd;
            public int x1;
            public int x2;
            public int x3;
            public int x4;
            public int x5;
            public int x6;
            public int x7;
            public int x8;
        }
    }
}
