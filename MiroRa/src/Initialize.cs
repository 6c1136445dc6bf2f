namespace MiroRa
{
    using Microsoft.VisualBasic.CompilerServices;
    using System;

    [StandardModule]
    internal sealed class Initialize
    {
        /// <summary>
        /// Logging is configured first, so the start line reaches the log when Debug is "1".
        /// </summary>
        [STAThread]
        public static void Main()
        {
            Common.GetErrorLogPath();
            Common.WriteLog("Start MiroRa: " + DateTime.Now.ToString());
        }
    }
}
