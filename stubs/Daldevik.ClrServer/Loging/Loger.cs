// Stand-in for the Daldevik.ClrServer library's Loger: only the member Teltatro calls.
using System;
using System.Diagnostics;

namespace Daldevik.ClrServer.Loging
{
    public static class Loger
    {
        /// <summary>
        /// Writes the error with its stack to the program's trace listeners.
        /// </summary>
        public static void OnAppError(Exception ex)
        {
            Trace.TraceError(ex?.ToString() ?? "Unknown error");
            Trace.Flush();
        }
    }
}
