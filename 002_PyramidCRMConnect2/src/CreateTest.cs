/*
 * Tries three ways of creating the same COM component and returns a numbered report of which ones
 * succeed. Each attempt has its own try block, so one failure does not stop the later attempts,
 * and each adds an "Ok" line or a failure line.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Runtime.InteropServices;
using System.Reflection;

namespace PyramidCRMConnect2
{
    class CreateTest
    {
        /// <summary>
        /// PreserveSig false turns a failing HRESULT into a thrown exception, which the try blocks
        /// in Run catch.
        /// </summary>
        [DllImport("ole32.dll", ExactSpelling = true, PreserveSig = false)]
        [return: MarshalAs(UnmanagedType.Interface)]
        private static extern object CoCreateInstance([In, MarshalAs(UnmanagedType.LPStruct)] Guid rclsid, [MarshalAs(UnmanagedType.IUnknown)] object pUnkOuter, Int32 dwClsContext, [In, MarshalAs(UnmanagedType.LPStruct)] Guid riid);

        public static string Run(string dll)
        {
            string ret = "";

            Guid CLSID_PyramidCRMConnect = new Guid("92681D91-A75E-4ECC-B06C-19E01FC36C30");

            try
            {
                Guid IID_IDTExtensibility2 = new Guid("B65AD801-ABAF-11D0-BB8B-00A0C90F2744");
                // Context value 1 requests an in-process server.
                object connect = CoCreateInstance(CLSID_PyramidCRMConnect, null, 1, IID_IDTExtensibility2);
                string interfaces = "Interfaces: ";
                foreach (Type implemented in connect.GetType().GetInterfaces())
                {
                    interfaces += implemented.FullName + "; ";
                }

                ret += "1. Ok\n\n";
            }
            catch (Exception ex)
            {
                ret += "1. Fel: " + ExceptionDescription(ex) + "\n\n";
            }

            try
            {
                // Loads the class from the given assembly path instead of the registry. Getting
                // the IDispatch and IUnknown pointers checks that the object can be exposed to
                // COM, and both pointers are released so no reference is kept.
                object connect = Activator.CreateComInstanceFrom(dll, "PyramidCRMConnect2.Connect").Unwrap();
                IntPtr dispatch = Marshal.GetIDispatchForObject(connect);
                IntPtr unknown = Marshal.GetIUnknownForObject(connect);
                Marshal.Release(dispatch);
                Marshal.Release(unknown);
                ret += "2. Ok\n\n";
            }
            catch (Exception ex)
            {
                ret += "2. Fel: " + ExceptionDescription(ex) + "\n\n";
            }

            try
            {
                // Passing true makes the lookup throw when the CLSID cannot be resolved, so that
                // case becomes a failure line.
                Type type = Type.GetTypeFromCLSID(CLSID_PyramidCRMConnect, true);
                object connect = Activator.CreateInstance(type);
                IntPtr unknown = Marshal.GetIUnknownForObject(connect);
                Marshal.Release(unknown);
                ret += "3. Ok\n\n";
            }
            catch (Exception ex)
            {
                ret += "3. Fel: " + ExceptionDescription(ex) + "\n\n";
            }

            return ret;
        }

        /// <summary>
        /// Recurses through InnerException: an outer exception with one inner exception yields "msg
        /// (TypeA), msg2 (TypeB)".
        /// </summary>
        static string ExceptionDescription(Exception ex)
        {
            string ret = ex.Message + " (" + ex.GetType().Name + ")";
            if (ex.InnerException != null)
                ret += ", " + ExceptionDescription(ex.InnerException);
            return ret;
        }
    }
}
