using Xunit;

namespace SymphonyReceiptPrinter.Tests
{
    public class EpsonTests
    {
        const string Initialize = "\u001B@\u001B3\n";

        [Fact]
        public void PrintsAReceiptWrittenIntoThePipe()
        {
            using (PrinterRun run = new PrinterRun())
            {
                Assert.True(run.Start("SymphonyReceiptPrinter.exe", "settings.xml"), run.Output.ToString());
                run.Send("checkout\r\nUser ID: 21234000123456\r\nTitle: Moby Dick\r\nDate due: 12/30/2026,23:59\r\n");
                Assert.Equal(Initialize + "checkout\r\nUser ID: 21234000123456\r\nTitle: Moby Dick\r\nDate due: 12/30/2026,23:59\r\n\r\n", run.Job(1));
            }
        }
    }
}
