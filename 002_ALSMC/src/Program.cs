using System;

namespace ALSMC
{
    static class Program
    {
        [STAThread]
        static int Main()
        {
            return ALSMC.Main.Run();
        }
    }
}
