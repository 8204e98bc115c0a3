/*
 * Mirrors the Win32 WINDOWPLACEMENT record, with its POINT and RECT members flattened into int
 * fields kept in native order.
 */
using Microsoft.Win32;
using System.Runtime.CompilerServices;
using System.Security;
using System.Windows.Forms;
using System.Windows;

namespace PyramidCRMConnect2
{
    partial class Pyramid
    {
        private struct WINDOWPLACEMENT
        {
            /// <summary>
            /// Win32 expects this to hold the struct's byte size, 44 for eleven ints.
            /// </summary>
            public int length;
            public int flags;
            public int showCmd;
            public int ptMinPositionX;
            public int ptMinPositionY;
            public int ptMaxPositionX;
            public int ptMaxPositionY;
            public int rcNormalPositionLeft;
            public int rcNormalPositionTop;
            public int rcNormalPositionRight;
            public int rcNormalPositionBottom;
        }
    }
}
