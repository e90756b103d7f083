using Microsoft.VisualBasic.ApplicationServices;

namespace SymphonyReceiptPrinterDebug.My
{
    // The part of Visual Basic's My namespace that the launcher reads: My.Application.Info.
    internal static class MyProject
    {
        internal static ConsoleApplicationBase Application { get; } = new ConsoleApplicationBase();
    }
}
