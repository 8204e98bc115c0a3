// Stand-in for the engine that owns QUARARIX's controls, which cannot be had: it keeps a controls
// handle per session and records each event it is sent by writing one line to standard output.
using System;
using System.Collections.Generic;

namespace QuararixEngine
{
    public static class Engine
    {
        static readonly Dictionary<uint, string> controls = new Dictionary<uint, string>();
        static uint lastHandle;

        /// <summary>Makes the controls of a new session and returns their handle.</summary>
        public static uint CreateControls(string sessionId)
        {
            lock (controls)
            {
                controls[++lastHandle] = sessionId;
                Console.WriteLine("engine: controls {0} made for session {1}", lastHandle, sessionId);
                return lastHandle;
            }
        }

        public static void ReleaseControls(uint pCtrl)
        {
            lock (controls)
            {
                controls.Remove(pCtrl);
                Console.WriteLine("engine: controls {0} released", pCtrl);
            }
        }

        public static void ExecuteEvent(uint pCtrl, object pData, int nEvent, int nParam1, int nParam2, int nParam3)
        {
            lock (controls)
            {
                if (!controls.ContainsKey(pCtrl)) throw new ArgumentException("Unknown controls handle " + pCtrl, "pCtrl");
                Console.WriteLine("engine: event {0} to controls {1} of session {2}: {3}, {4}, {5}", nEvent, pCtrl, controls[pCtrl], nParam1, nParam2, nParam3);
                Console.Out.Flush();
            }
        }
    }
}
