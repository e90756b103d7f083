using System;
using System.Diagnostics;
using System.IO;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using Xunit;

namespace SymphonyReceiptPrinter.Tests
{
    // The Epson program, SymphonyReceiptPrinter.exe, run from bin/ with a receipt written into its pipe.
    public class EpsonTests
    {
        /// <summary>
        /// Most expected jobs are built on this prefix; the tray menu's job holds only its first
        /// two characters.
        /// </summary>
        const string Initialize = "\u001B@\u001B3\n";
        /// <summary>
        /// Tests look for this sequence to tell whether a job was cut.
        /// </summary>
        const string Cut = "\u001DV\u0001";
        /// <summary>
        /// Hold receipt shared by the hold tests. Its user ID has 14 digits, so a mask that keeps 4
        /// shows ten asterisks and the last four. Its marker line asks for the user barcode, and
        /// its Pickup By line gives the date when UsePickupBy is set.
        /// </summary>
        const string Hold = "hold\r\nMain Circulation,\r\n            12/16/26  10:15AM\r\nUser name: Smith, John\r\nUser ID 21234000123456\r\nPhone number: 555-1234\r\nE-mail: john@example.org\r\nTitle: Moby Dick\r\nPickup By: 12/30/2026\r\nComment: Fragile\r\n-->User Barcode<--\r\n";
        const string Checkout = "checkout\r\n-->Message1<--\r\nUser ID: 21234000123456\r\nTitle: Moby Dick\r\nDate due: 12/30/2026,23:59\r\nTitle: Ulysses\r\nDate due: RECALLED\r\n-->Message2<--\r\n";
        const string Payment = "payment\r\nUser ID: 21234000123456\r\nBill reason: OVERDUE\r\nAmount paid: $1.00\r\n";
        /// <summary>
        /// Five agencies, one for each SlipType from 0 to 4. Only the first has Branch and To, and
        /// the Bookmobile has no Route.
        /// </summary>
        const string Agencies = "<Agency><Name>Central Library</Name><Route>RED</Route><Branch>CEN</Branch><To>Central Library Circulation</To><SlipType>0</SlipType></Agency>"
            + "<Agency><Name>Eastside Branch</Name><Route>BLUE</Route><SlipType>1</SlipType></Agency><Agency><Name>Bookmobile</Name><SlipType>2</SlipType></Agency>"
            + "<Agency><Name>North Branch</Name><Route>GOLD</Route><SlipType>3</SlipType></Agency><Agency><Name>South Branch</Name><Route>GRAY</Route><SlipType>4</SlipType></Agency>";

        /// <summary>
        /// The destination is matched against the agency Name, and the reason against the Reason
        /// settings.
        /// </summary>
        static string Transit(string to, string reason)
        {
            return "transit\r\nTransit to: " + to + "\r\nTransit library: Westside\r\nTransit reason: " + reason + "\r\nUser name: Smith, John\r\nTitle: Moby Dick\r\n";
        }

        /// <summary>
        /// Fails the test with the program's output as the message when the ready line does not
        /// come.
        /// </summary>
        static PrinterRun Started(string settings, string agencies = null)
        {
            PrinterRun run = new PrinterRun(settings, agencies);
            Assert.True(run.Start(), run.Output.ToString());
            return run;
        }

        /// <summary>
        /// A checkout receipt gains a trailing line break, a checkin receipt loses its own, and
        /// neither is cut. After the first two jobs, the 5 rounds of 10 parallel sends must bring
        /// the count to job 52 while the program keeps running.
        /// </summary>
        [Fact]
        public void PrintsAReceiptWrittenIntoThePipe()
        {
            using (PrinterRun run = new PrinterRun())
            {
                Assert.True(run.Start("SymphonyReceiptPrinter.exe", "settings.xml"), run.Output.ToString());
                run.Send("checkout\r\nUser ID: 21234000123456\r\nTitle: Moby Dick\r\nDate due: 12/30/2026,23:59\r\n");
                Assert.Equal(Initialize + "checkout\r\nUser ID: 21234000123456\r\nTitle: Moby Dick\r\nDate due: 12/30/2026,23:59\r\n\r\n", run.Job(1));
                run.Send("checkin\r\nUser ID: 21234000123456\r\nTitle: Moby Dick\r\n");
                Assert.Equal(Initialize + "checkin\r\nUser ID: 21234000123456\r\nTitle: Moby Dick", run.Job(2));
                // Receipts that come at once, over both pipe instances, are each printed.
                for (int round = 0; round < 5; round++)
                    Parallel.For(0, 10, n => run.Send("checkout\r\nUser ID: 21234000123456\r\nTitle: Moby Dick\r\n"));
                Assert.NotNull(run.Job(52));
                Assert.False(run.Program.HasExited);
            }
        }

        /// <summary>
        /// The local settings.xml asks for cutting and other.xml, named as the argument, does not.
        /// The hold slip, which is cut under default settings, comes out uncut, so the named file
        /// wins.
        /// </summary>
        [Fact]
        public void SettingsNamedOnTheCommandLineComeBeforeTheLocalOnes()
        {
            using (PrinterRun run = new PrinterRun("<AutoCut>1</AutoCut>"))
            {
                run.Write("other.xml", "<HZReceipt><Printer>Symphony Receipt Printer</Printer><AutoCut>0</AutoCut></HZReceipt>");
                Assert.True(run.Start("SymphonyReceiptPrinter.exe", "other.xml"), run.Output.ToString());
                run.Send(Hold);
                Assert.DoesNotContain(Cut, run.Job(1));
            }
        }

        /// <summary>
        /// PrinterRun(null) writes no settings.xml, so the program falls back to the file in bin/.
        /// The warning is looked for on screen, and no fatal error may reach the output.
        /// </summary>
        [Fact]
        public void WithoutLocalSettingsReadsTheOnesBesideTheProgramAndWarns()
        {
            using (PrinterRun run = new PrinterRun(null))
            {
                Assert.True(run.Start(), run.Output.ToString());
                Assert.True(PrinterRun.Shows("Failed to load settings.xml"));
                Assert.DoesNotContain("FATAL", run.Output.ToString());
            }
        }

        /// <summary>
        /// Start is given the error text as its ready line, and its result is ignored because the
        /// program is expected to stop. The box must stay until OK is clicked; the program then
        /// ends within 10 s without having opened the pipes.
        /// </summary>
        [Theory]
        [InlineData("<HZReceipt/>", "FATAL ERROR: Printer not defined in config!")]
        [InlineData("<HZReceipt><Printer>Front Desk</Printer></HZReceipt>", "FATAL ERROR: Printer defined in config not found!")]
        public void AFatalErrorShowsItsBoxThenEnds(string settings, string error)
        {
            using (PrinterRun run = new PrinterRun(null))
            {
                run.Write("settings.xml", settings);
                run.Start("SymphonyReceiptPrinter.exe", "", error);
                Assert.True(PrinterRun.Shows("Symphony Receipt Printer Error"));
                Assert.False(run.Program.HasExited);
                Assert.True(PrinterRun.Click("OK"));
                Assert.True(run.Program.WaitForExit(10000));
                Assert.DoesNotContain("Opening Pipes", run.Output.ToString());
            }
        }

        /// <summary>
        /// Under default settings the slip opens with the date seven days from today as MM/dd, then
        /// the last and first name, split at the comma, each in its own codes. The location, E-mail
        /// and barcode marker lines are dropped and the time line stays. The slip ends with a feed
        /// and a cut.
        /// </summary>
        [Fact]
        public void HoldSlipPutsTheDateAndNameOnTopAndCuts()
        {
            using (PrinterRun run = Started(""))
            {
                run.Send(Hold);
                string job = run.Job(1);
                Assert.StartsWith(Initialize + "\u001Ba\u0002\u001D!\u0011" + DateTime.Now.AddDays(7).ToString("MM/dd") + "\u001D!\0\r\n\u001Ba\0\u001D!\"Smith\r\n\u001D!\u0011John\u001D!\0\r\n\r\nhold\r\n", job);
                Assert.DoesNotContain("Main Circulation", job);
                Assert.DoesNotContain("E-mail", job);
                Assert.DoesNotContain("-->User Barcode<--", job);
                Assert.Contains("\u001Ba\u000112/16/26  10:15AM", job);
                Assert.EndsWith("\u001Bd\u0014\r\n" + Cut, job);
            }
        }

        /// <summary>
        /// NamePosition bottom moves the names and date after the body, so the job starts with the
        /// comment line. A mask of 4 keeps the last four of the 14-digit ID, the phone gets its own
        /// codes, the E-mail line is kept and the time is dropped. With UsePickupBy and DateYear,
        /// the date is the receipt's Pickup By date with its year.
        /// </summary>
        [Fact]
        public void HoldSlipSettingsShapeTheSlip()
        {
            using (PrinterRun run = Started("<HoldSlips><NamePosition>bottom</NamePosition><ShowDate>center</ShowDate><UsePickupBy>1</UsePickupBy><DateYear>1</DateYear><LastNameSize>normal</LastNameSize><FirstNameSize>triple</FirstNameSize>"
                + "<ShowEMail>1</ShowEMail><MaskPatronBarcode>4</MaskPatronBarcode><ShowOriginalDate>0</ShowOriginalDate><EnhanceComment>1</EnhanceComment><PhoneLarger>1</PhoneLarger><WhiteSpaceBottom>2</WhiteSpaceBottom></HoldSlips>"))
            {
                run.Send(Hold);
                string job = run.Job(1);
                Assert.StartsWith(Initialize + "Fragile\u001D!\0\u001Ba\0\r\nhold\r\n", job);
                Assert.Contains("User ID **********3456\r\n\u001D!\u0011555-1234\r\u001D!\0\nE-mail: john@example.org\r\n", job);
                Assert.DoesNotContain("10:15AM", job);
                Assert.Contains("\r\n\r\n\u001D!\0Smith\r\n\u001D!\"John\u001D!\0\u001Bd\u0001\u001Ba\u0001\u001D!\u001112/30/2026\u001D!\0\r\n\u001Ba\0\u001B3\n\u001Bd(\r\n", job);
            }
        }

        /// <summary>
        /// With the barcode marker present, the slip opens with a barcode of the user ID's digits.
        /// Once the marker is removed, the conditional setting leaves the barcode out. topflipped
        /// prints the first name above the last, and DateAdd 3 moves the date three days ahead.
        /// </summary>
        [Fact]
        public void FlippedNameAndTheUserBarcodeWhenTheReceiptAsksForIt()
        {
            using (PrinterRun run = Started("<HoldSlips><NamePosition>topflipped</NamePosition><ShowDate>left</ShowDate><DateAdd>3</DateAdd><PrintUserBarcode>1</PrintUserBarcode><PrintUserBarcodeConditional>1</PrintUserBarcodeConditional></HoldSlips>"))
            {
                run.Send(Hold);
                Assert.StartsWith(Initialize + "\u001Ba\u0001\u001DhP\u001Dw\u0002\u001DkE\u000E21234000123456\r\n\u001B{\u0001\u001D!\u0011" + DateTime.Now.AddDays(3).ToString("MM/dd") + "\u001D!\0\r\n\u001D!\u0011John\r\n\u001D!\"Smith\u001D!\0\r\n\r\n\u001B{\0hold", run.Job(1));
                run.Send(Hold.Replace("-->User Barcode<--", ""));
                Assert.StartsWith(Initialize + "\u001B{\u0001", run.Job(2));
            }
        }

        /// <summary>
        /// Each field is cut to its length: the last name to 3 letters, a hyphen, the first name to
        /// 2, then the last 4 of the user ID with no separator. LastFourPhone puts 1234, the
        /// phone's last four digits, before the title.
        /// </summary>
        [Fact]
        public void WrapperIsShapedByTheHoldWrapperSettings()
        {
            using (PrinterRun run = Started("<HoldSlips><Type>wrapper</Type><ShowDate>none</ShowDate></HoldSlips><HoldWrappers><Alignment>center</Alignment><TextSize>quadruple</TextSize><LastNameLength>3</LastNameLength><FirstNameLength>2</FirstNameLength>"
                + "<UserIDLength>4</UserIDLength><Separator1>hyphen</Separator1><Separator2>none</Separator2><LastFourPhone>1</LastFourPhone><DisplayHoldUntil>0</DisplayHoldUntil><WhiteSpaceTop>1</WhiteSpaceTop><WhiteSpaceBottom>2</WhiteSpaceBottom></HoldWrappers>"))
            {
                run.Send(Hold);
                Assert.StartsWith(Initialize + "\u001B3\n\u001Bd\u0014\r\n\u001Ba\u0001\u001D!3Smi-Jo3456\r\n1234Moby Dick\r\r\nFragile\u001D!\0\r\n\u001Ba\0\u001B3\n\u001Bd(\r\n", run.Job(1));
            }
        }

        /// <summary>
        /// Dropping Hold's first four characters and prefixing wrapper turns its first line into
        /// wrapper. That receipt gets the wrapper layout with default lengths, the last name cut to
        /// four letters and the user ID to its last four, and keeps the Pickup By line. A receipt
        /// starting with hold gets the slip layout.
        /// </summary>
        [Fact]
        public void SlipHeaderChoosesWrapperOrSlipByTheFirstWord()
        {
            using (PrinterRun run = Started("<HoldSlips><Type>slipheader</Type><ShowDate>none</ShowDate></HoldSlips>"))
            {
                run.Send("wrapper" + Hold.Substring(4));
                Assert.StartsWith(Initialize + "\u001B3\n\u001Bd\0\r\n\u001Ba\0\u001D!\u0011Smit\r\nJohn\r\n3456\r\nMoby Dick\r\r\nFragile\u001D!\0\r\nPickup By: 12/30/2026\u001Ba\0", run.Job(1));
                run.Send(Hold);
                Assert.StartsWith(Initialize + "\u001D!\"Smith\r\n", run.Job(2));
            }
        }

        /// <summary>
        /// Five transits are sent but only four jobs come. Type 0 prints the agency's route, To and
        /// Branch, and ReasonHold in place of HOLD. Type 1 prints only the destination before
        /// feeding and cutting. Type 2 prints nothing, so North Branch is job 3. Type 3 uses
        /// ReasonLibrary for LIBRARY and leaves out the user name. Type 4 puts the user name above
        /// the route.
        /// </summary>
        [Fact]
        public void TransitSlipFollowsTheAgencySlipType()
        {
            using (PrinterRun run = Started("<TransitSlips><EnhanceTransitReason>1</EnhanceTransitReason><ReasonHold>HOLD SHELF</ReasonHold><ReasonLibrary>RETURN</ReasonLibrary></TransitSlips>", Agencies))
            {
                run.Send(Transit("Central Library", "HOLD"));
                Assert.StartsWith(Initialize + "\u001Ba\u0001\u001D!URED\r\n\u001D!\u0011Central Library Circulation\r\n\u001D!\0CEN\r\n\u001Ba\0\u001D!\u0011HOLD SHELF\u001D!\0\r\ntransit\r\n", run.Job(1));
                run.Send(Transit("Eastside Branch", "HOLD"));
                Assert.Equal(Initialize + "Eastside Branch\r\n\u001Ba\0\u001D!\0\r\n \r\n \r\n\u001Bd\u0014\r\n" + Cut, run.Job(2));
                run.Send(Transit("Bookmobile", "HOLD"));
                run.Send(Transit("North Branch", "LIBRARY"));
                string job = run.Job(3);
                Assert.StartsWith(Initialize + "\u001Ba\u0001\u001D!UGOLD\r\n\u001D!\u0011North Branch\r\n\u001D!\0\r\n\u001Ba\0\u001D!\u0011RETURN\u001D!\0\r\n", job);
                Assert.DoesNotContain("Smith", job);
                run.Send(Transit("South Branch", "HOLD"));
                Assert.StartsWith(Initialize + "\u001D!\u0011Smith, John\u001D!\0\r\n\u001Ba\u0001\u001D!UGRAY\r\n", run.Job(4));
                Assert.Null(run.Job(5, 1000));
            }
        }

        /// <summary>
        /// With no agencies file, the route line holds underscores, the destination comes from the
        /// receipt and the reason gets no codes of its own.
        /// </summary>
        [Fact]
        public void TransitSlipWithoutAnAgenciesFileHasTheDefaults()
        {
            using (PrinterRun run = Started(""))
            {
                run.Send(Transit("Central Library", "HOLD"));
                Assert.StartsWith(Initialize + "\u001Ba\u0001\u001D!U______\r\n\u001D!\u0011Central Library\r\n\u001D!\0\r\n\u001Ba\0transit\r\n", run.Job(1));
            }
        }

        /// <summary>
        /// Uses new PrinterRun and Start instead of Started because the message files must exist
        /// before the program starts. Each Date due line becomes a Due line in its own codes, with
        /// the time after the comma dropped. The second receipt, sent without its checkout line,
        /// gets neither the top feed nor that word.
        /// </summary>
        [Fact]
        public void CheckoutTakesTheMessagesAndEnlargesTheDueDates()
        {
            using (PrinterRun run = new PrinterRun("<WhiteSpaceTop>2</WhiteSpaceTop><MessageFile1>top.txt</MessageFile1><MessageFile2>bottom.txt</MessageFile2>"
                + "<CheckOutSlips><EnhanceDueDates>1</EnhanceDueDates><Separator>asterisk</Separator><Space>1</Space><MaskPatronBarcode>4</MaskPatronBarcode></CheckOutSlips>"))
            {
                run.Write("top.txt", "Top news");
                run.Write("bottom.txt", "Bottom news");
                Assert.True(run.Start(), run.Output.ToString());
                run.Send(Checkout);
                string job = run.Job(1);
                Assert.StartsWith(Initialize + "\u001B3\n\u001Bd(\r\ncheckout\r\n\r\n \r\n\u001Ba\u0001************************************\r\nTop news\r\n", job);
                Assert.Contains("User ID: **********3456\r\n", job);
                Assert.Contains("\u001D!\u0011Due: 12/30/2026\u001D!\0\r\n**********************************\r\n \r\n\r\n", job);
                Assert.Contains("\u001D!\u0011Due: RECALLED\u001D!\0\r\n", job);
                Assert.Contains("Bottom news\r\n", job);
                run.Send(Checkout.Substring(10));
                Assert.StartsWith(Initialize + "\r\n \r\n\u001Ba\u0001*", run.Job(2));
            }
        }

        /// <summary>
        /// EnhanceDueDates 2 wraps each Due line in a different pair of codes than 1 does, and
        /// Separator hyphen draws the line with hyphens.
        /// </summary>
        [Fact]
        public void CheckoutDueDatesInBoldWithAHyphenSeparator()
        {
            using (PrinterRun run = Started("<CheckOutSlips><EnhanceDueDates>2</EnhanceDueDates><Separator>hyphen</Separator></CheckOutSlips>"))
            {
                run.Send(Checkout);
                string job = run.Job(1);
                Assert.Contains("\u001BE\u0001Due: 12/30/2026\u001BE\0\r\n----------------------------------\r\n", job);
                Assert.Contains("\u001BE\u0001Due: RECALLED\u001BE\0\r\n", job);
            }
        }

        /// <summary>
        /// Answering No to the question box still sends a job holding only Initialize; answering
        /// Yes prints the renewal.
        /// </summary>
        [Fact]
        public void RenewalAsksFirstAndNoPrintsNothing()
        {
            using (PrinterRun run = Started("<RenewalSlips><Prompt>1</Prompt></RenewalSlips>"))
            {
                string renewal = "renewal\r\nUser ID: 21234000123456\r\nTitle: Moby Dick\r\nDate due: 12/30/2026,23:59\r\n";
                run.Send(renewal);
                Assert.True(PrinterRun.Shows("Symphony Receipt Printer"));
                Assert.True(PrinterRun.Click("No"));
                Assert.Equal(Initialize, run.Job(1));
                run.Send(renewal);
                Assert.True(PrinterRun.Click("Yes"));
                Assert.StartsWith(Initialize + "renewal\r\n", run.Job(2));
            }
        }

        /// <summary>
        /// Unlike a renewal, answering No here sends nothing, so the slip printed after Yes is
        /// still job 1. PrintTwice puts both copies in one job, separated by a feed and a cut. The
        /// end-of-slip marker is removed from both copies, and the trailing feeds and cut come only
        /// after the second.
        /// </summary>
        [Fact]
        public void PaymentAsksFirstThenMasksAndPrintsTwice()
        {
            using (PrinterRun run = Started("<PaymentSlips><Prompt>1</Prompt><MaskUserBarcode>4</MaskUserBarcode><PrintTwice>1</PrintTwice></PaymentSlips>"))
            {
                run.Send(Payment);
                Assert.True(PrinterRun.Click("No"));
                Assert.Null(run.Job(1, 1500));
                run.Send(Payment);
                Assert.True(PrinterRun.Click("Yes"));
                string slip = Initialize + "payment\r\nUser ID: **********3456\r\nBill reason: OVERDUE\r\nAmount paid: $1.00-->End of Slip<--";
                Assert.Equal((slip + "\u001Bd2\r\n" + Cut + slip).Replace("-->End of Slip<--", "") + "\r\n \r\n \r\n\u001Bd\u0014\r\n" + Cut, run.Job(1));
            }
        }

        /// <summary>
        /// Settings from the CommonConfig file are applied and copied into the local settings.xml,
        /// which is compared after stripping whitespace between tags. The local CommonConfig value
        /// is kept unless the common file marks its own with replace="1", in which case that one is
        /// written.
        /// </summary>
        [Fact]
        public void CommonConfigIsReadAndWrittenBackToTheLocalFile()
        {
            using (PrinterRun run = new PrinterRun("<CommonConfig>common.xml</CommonConfig>"))
            {
                run.Write("common.xml", "<HZReceipt><AutoCut>0</AutoCut><CommonConfig>elsewhere.xml</CommonConfig></HZReceipt>");
                Assert.True(run.Start(), run.Output.ToString());
                run.Send(Hold);
                Assert.DoesNotContain(Cut, run.Job(1));
                Assert.Equal("<HZReceipt><AutoCut>0</AutoCut><CommonConfig>common.xml</CommonConfig><Printer>Symphony Receipt Printer</Printer></HZReceipt>", Regex.Replace(File.ReadAllText(Path.Combine(run.Folder, "settings.xml")), ">\\s+<", "><"));
            }
            using (PrinterRun run = new PrinterRun("<CommonConfig>common.xml</CommonConfig>"))
            {
                run.Write("common.xml", "<HZReceipt><CommonConfig replace=\"1\">elsewhere.xml</CommonConfig></HZReceipt>");
                Assert.True(run.Start(), run.Output.ToString());
                Assert.Equal("<HZReceipt><CommonConfig replace=\"1\">elsewhere.xml</CommonConfig><Printer>Symphony Receipt Printer</Printer></HZReceipt>", Regex.Replace(File.ReadAllText(Path.Combine(run.Folder, "settings.xml")), ">\\s+<", "><"));
            }
        }

        [Fact]
        public void TrayMenuReloadsResetsAndCloses()
        {
            // trayer gives a 24-pixel tray at the top left, so the icon sits near 12,12. Each call
            // right-clicks it and clicks a menu item by its offset in the popup. The item at 32
            // sends a two-character job, the item at 13 reloads, and the item at 57 closes the
            // program.
            using (Process tray = Process.Start("trayer", "--edge top --align left --widthtype pixel --width 24 --heighttype pixel --height 24"))
            using (PrinterRun run = Started("", ""))
            {
                Assert.True(PrinterRun.Xdotool("sleep 2 mousemove 12 12 click 3 search --sync --onlyvisible --name \"Menu PopUp\" mousemove --window %1 20 32 click 1"));
                Assert.Equal("\u001B@", run.Job(1));
                File.Delete(Path.Combine(run.Folder, "agencies.xml"));
                Assert.True(PrinterRun.Xdotool("mousemove 12 12 click 3 search --sync --onlyvisible --name \"Menu PopUp\" mousemove --window %1 20 13 click 1"));
                Assert.True(PrinterRun.Shows("Could not load agencies file"));
                run.Write("agencies.xml", "<Agencies/>");
                Assert.True(PrinterRun.Xdotool("mousemove 12 12 click 3 search --sync --onlyvisible --name \"Menu PopUp\" mousemove --window %1 20 13 click 1"));
                Assert.True(PrinterRun.Shows("Configuration Reloaded"));
                Assert.True(PrinterRun.Xdotool("mousemove 12 12 click 3 search --sync --onlyvisible --name \"Menu PopUp\" mousemove --window %1 20 57 click 1"));
                Assert.True(run.Program.WaitForExit(10000));
                Assert.Contains("Closing Pipes\nDone", run.Output.ToString().Replace("\r", ""));
                tray.Kill();
            }
        }
    }
}
