using System;
using System.Windows.Forms;

namespace secMngServiceUI
{
    static class Program
    {
        /// <summary>
        /// No window: clsMain's queue timer does the work while Application.Run keeps the process alive.
        /// </summary>
        [STAThread]
        static void Main()
        {
            clsMain oMain = new clsMain();
            oMain.init();
            Application.Run();
        }
    }
}
