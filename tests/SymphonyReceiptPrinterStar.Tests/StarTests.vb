Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' The Star program, SymphonyReceiptPrinterStar.exe, run from bin/ with a receipt written into its pipe.
''' </summary>
Public Class StarTests
    ''' <summary>
    ''' The constants below are the command bytes the expected jobs are built from; Initialize is
    ''' the first character of every job these tests read.
    ''' </summary>
    Const ESC As String = ChrW(27)
    Const GS As String = ChrW(29)
    Const Initialize As String = ChrW(24)
    Const Cut As String = ESC & "d" & ChrW(0)
    Const SizeNormal As String = ESC & "i" & ChrW(0) & ChrW(0)
    Const SizeDouble As String = ESC & "i" & ChrW(1) & ChrW(1)
    Const SizeTriple As String = ESC & "i" & ChrW(2) & ChrW(2)
    ''' <summary>
    ''' Three lines of one space each, then Cut: how the tests expect a cut slip to end.
    ''' </summary>
    Const Ending As String = " " & vbCrLf & " " & vbCrLf & " " & vbCrLf & Cut
    ''' <summary>
    ''' A hold receipt as the pipe gets it: the first line names the slip kind and the others are
    ''' label and value pairs the program picks fields from.
    ''' </summary>
    Const Hold As String = "hold" & vbCrLf & "Main Circulation," & vbCrLf & "User name: Smith, John" & vbCrLf & "User ID 21234000123456" & vbCrLf & "Phone number: 555-1234" & vbCrLf &
        "E-mail: john@example.org" & vbCrLf & "Title: Moby Dick" & vbCrLf & "Pickup By: 12/30/2026" & vbCrLf & "Comment: Fragile" & vbCrLf
    Const Checkout As String = "checkout" & vbCrLf & "-->Message1<--" & vbCrLf & "User ID: 21234000123456" & vbCrLf & "Title: Moby Dick" & vbCrLf & "Date due: 12/30/2026,23:59" & vbCrLf &
        "Title: Ulysses" & vbCrLf & "Date due: RECALLED" & vbCrLf & "-->Message2<--" & vbCrLf
    Const Renewal As String = "renewal" & vbCrLf & "User ID: 21234000123456" & vbCrLf & "Title: Moby Dick" & vbCrLf & "Date due: 12/30/2026,23:59" & vbCrLf
    Const Payment As String = "payment" & vbCrLf & "User ID: 21234000123456" & vbCrLf & "Bill reason: OVERDUE" & vbCrLf & "Amount paid: $1.00" & vbCrLf
    ''' <summary>
    ''' One agency for each slip type code 0 to 4, matched by Name to a transit receipt's
    ''' destination; Eastside Branch has no To or Branch.
    ''' </summary>
    Const Agencies As String = "<Agency><Name>Central Library</Name><Route>RED</Route><Branch>CEN</Branch><To>Central Library Circulation</To><SlipType>0</SlipType></Agency>" &
        "<Agency><Name>Eastside Branch</Name><Route>BLUE</Route><SlipType>1</SlipType></Agency><Agency><Name>Bookmobile</Name><SlipType>2</SlipType></Agency>" &
        "<Agency><Name>North Branch</Name><Route>GOLD</Route><SlipType>3</SlipType></Agency><Agency><Name>South Branch</Name><Route>GRAY</Route><SlipType>4</SlipType></Agency>"

    Private Shared Function Transit(destination As String, reason As String) As String
        Return "transit" & vbCrLf & "Transit to: " & destination & vbCrLf & "Transit library: Westside" & vbCrLf & "Transit reason: " & reason & vbCrLf & "User name: Smith, John" & vbCrLf & "Title: Moby Dick" & vbCrLf
    End Function

    ''' <summary>
    ''' Passes the captured output as the failure message, so a program that did not become ready
    ''' shows why; the caller disposes the run.
    ''' </summary>
    Private Shared Function Started(settings As String, Optional agencies As String = Nothing) As PrinterRun
        Dim run As New PrinterRun(settings, agencies)
        Assert.True(run.Start(), run.Output.ToString())
        Return run
    End Function

    <Fact>
    Public Sub PrintsAReceiptWrittenIntoThePipe()
        Using run As New PrinterRun()
            Assert.True(run.Start("settings.xml"), run.Output.ToString())
            run.Send("checkout" & vbCrLf & "User ID: 21234000123456" & vbCrLf & "Date due: 12/30/2026,23:59" & vbCrLf)
            ' A checkout job keeps its text and gains one more line break at the end, while the
            ' checkin job below loses its final one.
            Assert.Equal(Initialize & "checkout" & vbCrLf & "User ID: 21234000123456" & vbCrLf & "Date due: 12/30/2026,23:59" & vbCrLf & vbCrLf, run.Job(1))
            run.Send("checkin" & vbCrLf & "User ID: 21234000123456" & vbCrLf)
            Assert.Equal(Initialize & "checkin" & vbCrLf & "User ID: 21234000123456", run.Job(2))
        End Using
    End Sub

    <Fact>
    Public Sub SettingsNamedOnTheCommandLineComeBeforeTheLocalOnes()
        ' The local settings ask for a cut and other.xml does not; no Cut in the job shows the
        ' file named on the command line wins.
        Using run As New PrinterRun("<AutoCut>1</AutoCut>")
            run.Write("other.xml", "<HZReceipt><Printer>Symphony Receipt Printer</Printer><AutoCut>0</AutoCut></HZReceipt>")
            Assert.True(run.Start("other.xml"), run.Output.ToString())
            run.Send(Hold)
            Assert.DoesNotContain(Cut, run.Job(1))
        End Using
    End Sub

    <Fact>
    Public Sub WithoutLocalSettingsReadsTheOnesBesideTheProgramAndWarns()
        ' Nothing writes no settings.xml into the run folder, so the program falls back to the
        ' settings in bin beside it.
        Using run As New PrinterRun(Nothing)
            Assert.True(run.Start(), run.Output.ToString())
            Assert.True(PrinterRun.Shows("Failed to load settings.xml"))
            Assert.DoesNotContain("FATAL", run.Output.ToString())
        End Using
    End Sub

    <Theory>
    <InlineData("<HZReceipt/>", "FATAL ERROR: Printer not defined in config!")>
    <InlineData("<HZReceipt><Printer>Front Desk</Printer></HZReceipt>", "FATAL ERROR: Printer defined in config not found!")>
    Public Sub AFatalErrorShowsItsBoxThenEnds(settings As String, [error] As String)
        Using run As New PrinterRun(Nothing)
            run.Write("settings.xml", settings)
            ' The ready text is the error line itself, and the return value is not checked,
            ' because the program stops to show its box instead of starting its loop.
            run.Start("", [error])
            Assert.True(PrinterRun.Shows("Symphony Receipt Printer Error"))
            ' The program is still running while the box is up and ends only after OK, having
            ' never opened its pipes.
            Assert.False(run.Program.HasExited)
            Assert.True(PrinterRun.Click("OK"))
            Assert.True(run.Program.WaitForExit(10000))
            Assert.DoesNotContain("Opening Pipes", run.Output.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub HoldSlipPutsTheDateAndNameOnTopAndCuts()
        Using run As PrinterRun = Started("")
            run.Send(Hold)
            Dim job As String = run.Job(1)
            ' With no settings, a date seven days from today tops the slip in double size, then
            ' the last name triple and the first name double, before the receipt text.
            Assert.StartsWith(Initialize & ESC & GS & "a" & ChrW(2) & SizeDouble & Now.AddDays(7).ToString("MM/dd") & SizeNormal & vbCrLf & ESC & GS & "a" & ChrW(0) & ESC & "0" & SizeTriple & "Smith" & vbCrLf &
                              SizeDouble & "John" & SizeNormal & vbCrLf & vbCrLf & "hold" & vbCrLf, job)
            ' The default slip drops the pickup library line and the e-mail line, and ends with
            ' the comment followed by Ending.
            Assert.DoesNotContain("Main Circulation", job)
            Assert.DoesNotContain("E-mail", job)
            Assert.EndsWith("Comment: Fragile" & vbCrLf & Ending, job)
        End Using
    End Sub

    <Fact>
    Public Sub HoldSlipSettingsShapeTheSlip()
        Using run As PrinterRun = Started("<HoldSlips><NamePosition>bottom</NamePosition><ShowDate>center</ShowDate><UsePickupBy>1</UsePickupBy><DateYear>1</DateYear><LastNameSize>normal</LastNameSize><FirstNameSize>triple</FirstNameSize>" &
                                          "<ShowEMail>1</ShowEMail><MaskPatronBarcode>4</MaskPatronBarcode><EnhanceComment>1</EnhanceComment><PhoneLarger>1</PhoneLarger><WhiteSpaceBottom>2</WhiteSpaceBottom></HoldSlips>")
            run.Send(Hold)
            Dim job As String = run.Job(1)
            ' EnhanceComment moves the comment's value to the very start, ahead of the receipt
            ' text.
            Assert.StartsWith(Initialize & "Fragile" & SizeNormal & ESC & GS & "a" & ChrW(0) & vbCrLf & "hold" & vbCrLf, job)
            ' MaskPatronBarcode 4 keeps the last four digits: the 14-digit ID becomes 10 asterisks
            ' and 3456; PhoneLarger prints the phone in double size and ShowEMail keeps the e-mail
            ' line.
            Assert.Contains("User ID **********3456" & vbCrLf & SizeDouble & "555-1234" & vbCr & SizeNormal & vbLf & "E-mail: john@example.org" & vbCrLf, job)
            ' NamePosition bottom puts the name after the text, the sizes swap as set, the
            ' centered date comes from Pickup By with its year, and WhiteSpaceBottom 2 is expected
            ' as ESC a with 4.
            Assert.Contains(vbCrLf & vbCrLf & ESC & "0" & SizeNormal & "Smith" & vbCrLf & SizeTriple & "John" & SizeNormal & ESC & "a" & ChrW(1) & ESC & GS & "a" & ChrW(1) & SizeDouble & "12/30/2026" & SizeNormal & vbCrLf &
                            ESC & GS & "a" & ChrW(0) & ESC & "a" & ChrW(4) & vbCrLf, job)
        End Using
    End Sub

    <Fact>
    Public Sub FlippedNamePrintsInvertedWithTheDateOnTheLeft()
        Using run As PrinterRun = Started("<HoldSlips><NamePosition>topflipped</NamePosition><ShowDate>left</ShowDate><DateAdd>3</DateAdd></HoldSlips>")
            run.Send(Hold)
            ' In topflipped the first name comes before the last, between ChrW(15) and ChrW(18),
            ' and DateAdd 3 moves the date to three days ahead.
            Assert.StartsWith(Initialize & ChrW(15) & SizeDouble & Now.AddDays(3).ToString("MM/dd") & SizeNormal & vbCrLf & ESC & "0" & SizeDouble & "John" & vbCrLf & SizeTriple & "Smith" & SizeNormal & vbCrLf & vbCrLf & ChrW(18) & "hold", run.Job(1))
        End Using
    End Sub

    <Fact>
    Public Sub WrapperIsShapedByTheHoldWrapperSettings()
        Using run As PrinterRun = Started("<HoldSlips><Type>wrapper</Type><ShowDate>none</ShowDate></HoldSlips><HoldWrappers><Alignment>center</Alignment><TextSize>quadruple</TextSize><LastNameLength>3</LastNameLength><FirstNameLength>2</FirstNameLength>" &
                                          "<UserIDLength>4</UserIDLength><Separator1>hyphen</Separator1><Separator2>none</Separator2><LastFourPhone>1</LastFourPhone><DisplayHoldUntil>0</DisplayHoldUntil><WhiteSpaceTop>1</WhiteSpaceTop><WhiteSpaceBottom>2</WhiteSpaceBottom></HoldWrappers>")
            run.Send(Hold)
            ' The wrapper joins the first three letters of the last name, a hyphen, two of the
            ' first name and the ID's last four digits, then the phone's last four; the quadruple
            ' size is ESC i with 3 and 3, and WhiteSpaceTop 1 and WhiteSpaceBottom 2 appear as 2
            ' and 4.
            Assert.StartsWith(Initialize & ESC & "a" & ChrW(2) & vbCrLf & ESC & GS & "a" & ChrW(1) & ESC & "i" & ChrW(3) & ChrW(3) & "Smi-Jo3456" & vbCrLf & "1234" & SizeNormal & vbCrLf & ESC & GS & "a" & ChrW(0) & ESC & "a" & ChrW(4) & vbCrLf, run.Job(1))
        End Using
    End Sub

    <Fact>
    Public Sub SlipHeaderChoosesWrapperOrSlipByTheFirstWord()
        Using run As PrinterRun = Started("<HoldSlips><Type>slipheader</Type><ShowDate>none</ShowDate></HoldSlips>")
            ' Substring(4) drops the word hold but keeps its line break, so the receipt's first
            ' word becomes wrapper.
            run.Send("wrapper" & Hold.Substring(4))
            ' The wrapper's defaults are four letters of the last name, the whole first name and
            ' the ID's last four digits, each on its own line in double size.
            Assert.StartsWith(Initialize & ESC & "a" & ChrW(0) & vbCrLf & ESC & GS & "a" & ChrW(0) & SizeDouble & "Smit" & vbCrLf & "John" & vbCrLf & "3456" & vbCrLf & SizeNormal & vbCrLf & "Pickup By: 12/30/2026", run.Job(1))
            run.Send(Hold)
            ' The same text under hold prints an ordinary slip, last name first.
            Assert.StartsWith(Initialize & ESC & "0" & SizeTriple & "Smith" & vbCrLf, run.Job(2))
        End Using
    End Sub

    <Fact>
    Public Sub TransitSlipFollowsTheAgencySlipType()
        Using run As PrinterRun = Started("<TransitSlips><EnhanceTransitReason>1</EnhanceTransitReason><ReasonHold>HOLD SHELF</ReasonHold><ReasonLibrary>RETURN</ReasonLibrary></TransitSlips>", Agencies)
            ' What the tests expect between the header lines and the reason or receipt text of a
            ' full transit slip.
            Const Spacing As String = ESC & GS & "a" & ChrW(0) & ESC & "z" & ChrW(1)
            run.Send(Transit("Central Library", "LIBRARY"))
            ' Code 0: route, To in double size and branch, then the LIBRARY reason replaced by
            ' ReasonLibrary in double size, then the whole receipt.
            Assert.StartsWith(Initialize & "RED" & ESC & "0" & vbCrLf & SizeDouble & "Central Library Circulation" & ESC & "0" & vbCrLf & SizeNormal & "CEN" & vbCrLf & Spacing & SizeDouble & "RETURN" & SizeNormal & vbCrLf & "transit" & vbCrLf, run.Job(1))
            run.Send(Transit("Eastside Branch", "HOLD"))
            ' Code 1, with no To, prints just the destination name and ends the slip.
            Assert.Equal(Initialize & "Eastside Branch" & vbCrLf & ESC & GS & "a" & ChrW(0) & SizeNormal & vbCrLf & Ending, run.Job(2))
            run.Send(Transit("Bookmobile", "HOLD"))
            run.Send(Transit("North Branch", "HOLD"))
            ' Code 2 printed nothing, so the code 3 slip is job 3; code 3 leaves the user's name
            ' out.
            Dim job As String = run.Job(3)
            Assert.StartsWith(Initialize & "GOLD" & ESC & "0" & vbCrLf & SizeDouble & "North Branch" & ESC & "0" & vbCrLf & SizeNormal & vbCrLf & Spacing & SizeDouble & "HOLD SHELF" & SizeNormal & vbCrLf, job)
            Assert.DoesNotContain("Smith", job)
            run.Send(Transit("South Branch", "HOLD"))
            ' Code 4 puts the user's name first in double size, ahead of the route.
            Assert.StartsWith(Initialize & SizeDouble & "Smith, John" & SizeNormal & vbCrLf & "GRAY" & ESC & "0", run.Job(4))
            ' No fifth job within a second, so each receipt gave at most one job.
            Assert.Null(run.Job(5, 1000))
        End Using
    End Sub

    <Fact>
    Public Sub TransitSlipWithoutAnAgenciesFileHasTheDefaults()
        Using run As PrinterRun = Started("")
            run.Send(Transit("Central Library", "HOLD"))
            ' Without an agencies file the route shows as underscores, the destination stands in
            ' for To, and no branch or reason line is added.
            Assert.StartsWith(Initialize & "______" & ESC & "0" & vbCrLf & SizeDouble & "Central Library" & ESC & "0" & vbCrLf & SizeNormal & vbCrLf & ESC & GS & "a" & ChrW(0) & ESC & "z" & ChrW(1) & "transit" & vbCrLf, run.Job(1))
        End Using
    End Sub

    <Fact>
    Public Sub CheckoutTakesTheMessagesAndEnlargesTheDueDates()
        ' Built directly instead of through Started, because the message files must exist before
        ' the program starts.
        Using run As New PrinterRun("<WhiteSpaceTop>2</WhiteSpaceTop><MessageFile1>top.txt</MessageFile1><MessageFile2>bottom.txt</MessageFile2>" &
                                    "<CheckOutSlips><EnhanceDueDates>1</EnhanceDueDates><Separator>asterisk</Separator><Space>1</Space><MaskPatronBarcode>4</MaskPatronBarcode></CheckOutSlips>")
            run.Write("top.txt", "Top news")
            run.Write("bottom.txt", "Bottom news")
            Assert.True(run.Start(), run.Output.ToString())
            run.Send(Checkout)
            Dim job As String = run.Job(1)
            ' WhiteSpaceTop 2 shows as ESC a with 4; an asterisk separator of 36 sits above the
            ' top message.
            Assert.StartsWith(Initialize & ESC & "a" & ChrW(4) & vbCrLf & "checkout" & vbCrLf & ESC & "0" & vbCrLf & ESC & GS & "a" & ChrW(1) & New String("*"c, 36) & vbCrLf & "Top news" & vbCrLf, job)
            Assert.Contains("User ID: **********3456" & vbCrLf, job)
            ' Only the date before the comma is kept, in double size under the label Due, with a
            ' 34-asterisk separator after each due line.
            Assert.Contains(SizeDouble & "Due: 12/30/2026" & SizeNormal & vbCrLf & New String("*"c, 34) & ESC & "0" & ESC & "0" & vbCrLf, job)
            Assert.Contains(SizeDouble & "Due: RECALLED" & SizeNormal & vbCrLf, job)
            Assert.Contains("Bottom news" & vbCrLf, job)
            ' Substring(10) drops checkout and its line break, eight characters plus two; that job
            ' starts straight at the message part, without the top whitespace command.
            run.Send(Checkout.Substring(10))
            Assert.StartsWith(Initialize & ESC & "0" & vbCrLf & ESC & GS & "a" & ChrW(1) & "*", run.Job(2))
        End Using
    End Sub

    <Fact>
    Public Sub CheckoutDueDatesInBoldWithAHyphenSeparator()
        Using run As PrinterRun = Started("<CheckOutSlips><EnhanceDueDates>2</EnhanceDueDates><Separator>hyphen</Separator></CheckOutSlips>")
            run.Send(Checkout)
            Dim job As String = run.Job(1)
            ' EnhanceDueDates 2 wraps each due line in ESC E and ESC F instead of double size, and
            ' the separator becomes hyphens.
            Assert.Contains(ESC & "EDue: 12/30/2026" & ESC & "F" & vbCrLf & New String("-"c, 34) & ESC & "0" & vbCrLf, job)
            Assert.Contains(ESC & "EDue: RECALLED" & ESC & "F" & vbCrLf, job)
        End Using
    End Sub

    <Fact>
    Public Sub RenewalAsksFirstAndNoPrintsNothing()
        Using run As PrinterRun = Started("<RenewalSlips><Prompt>1</Prompt></RenewalSlips>")
            run.Send(Renewal)
            Assert.True(PrinterRun.Click("No"))
            ' Answering No still sends the printer a job, holding Initialize only.
            Assert.Equal(Initialize, run.Job(1))
            run.Send(Renewal)
            Assert.True(PrinterRun.Click("Yes"))
            Assert.StartsWith(Initialize & "renewal" & vbCrLf, run.Job(2))
        End Using
    End Sub

    <Fact>
    Public Sub RenewalWithoutThePromptSettingPrintsStraightAway()
        Using run As PrinterRun = Started("")
            run.Send(Renewal)
            ' No prompt means the slip comes within five seconds without any click.
            Assert.StartsWith(Initialize & "renewal" & vbCrLf, run.Job(1, 5000))
        End Using
    End Sub

    <Fact>
    Public Sub PaymentAsksFirstThenMasksTheUserID()
        Using run As PrinterRun = Started("<WhiteSpaceBottom>3</WhiteSpaceBottom><PaymentSlips><Prompt>1</Prompt><MaskUserBarcode>4</MaskUserBarcode></PaymentSlips>")
            run.Send(Payment)
            Assert.True(PrinterRun.Click("No"))
            ' Unlike a renewal, No on a payment sends no job at all, so the slip after Yes is job
            ' 1.
            Assert.Null(run.Job(1, 1500))
            run.Send(Payment)
            Assert.True(PrinterRun.Click("Yes"))
            ' The masked ID loses the space after its colon, and WhiteSpaceBottom 3 shows as ESC a
            ' with 6 before Ending.
            Assert.Equal(Initialize & "payment" & vbCrLf & "User ID:**********3456" & vbCrLf & "Bill reason: OVERDUE" & vbCrLf & "Amount paid: $1.00" & ESC & "a" & ChrW(6) & vbCrLf & vbCrLf & Ending, run.Job(1))
        End Using
    End Sub

    <Fact>
    Public Sub CommonConfigIsReadAndWrittenBackToTheLocalFile()
        Using run As New PrinterRun("<CommonConfig>common.xml</CommonConfig>")
            run.Write("common.xml", "<HZReceipt><AutoCut>0</AutoCut><CommonConfig>elsewhere.xml</CommonConfig></HZReceipt>")
            Assert.True(run.Start(), run.Output.ToString())
            run.Send(Hold)
            Assert.DoesNotContain(Cut, run.Job(1))
            ' The common file's AutoCut applies, and settings.xml is rewritten with the common
            ' nodes while keeping its own CommonConfig value and Printer; the regex drops
            ' whitespace between tags so indenting does not matter.
            Assert.Equal("<HZReceipt><AutoCut>0</AutoCut><CommonConfig>common.xml</CommonConfig><Printer>Symphony Receipt Printer</Printer></HZReceipt>", Regex.Replace(File.ReadAllText(Path.Combine(run.Folder, "settings.xml")), ">\s+<", "><"))
        End Using
        Using run As New PrinterRun("<CommonConfig>common.xml</CommonConfig>")
            run.Write("common.xml", "<HZReceipt><CommonConfig replace=""1"">elsewhere.xml</CommonConfig></HZReceipt>")
            Assert.True(run.Start(), run.Output.ToString())
            ' With replace set to 1 the common file's CommonConfig node, attribute included,
            ' replaces the local one.
            Assert.Equal("<HZReceipt><CommonConfig replace=""1"">elsewhere.xml</CommonConfig><Printer>Symphony Receipt Printer</Printer></HZReceipt>", Regex.Replace(File.ReadAllText(Path.Combine(run.Folder, "settings.xml")), ">\s+<", "><"))
        End Using
    End Sub

    <Fact>
    Public Sub TrayMenuReloadsResetsAndCloses()
        ' Right-clicks the tray icon at 12,12 in the 24-pixel panel started below, waits for the
        ' menu, and moves to x 20; each caller appends the item's y and the click.
        Const OpenMenu As String = "mousemove 12 12 click 3 search --sync --onlyvisible --name ""Menu PopUp"" mousemove --window %1 20 "
        Using tray As Process = Process.Start("trayer", "--edge top --align left --widthtype pixel --width 24 --heighttype pixel --height 24"), run As PrinterRun = Started("", "")
            ' The two seconds let the icon appear; the item at y 32 makes the printer receive a
            ' job holding only Initialize.
            Assert.True(PrinterRun.Xdotool("sleep 2 " & OpenMenu & "32 click 1"))
            Assert.Equal(Initialize, run.Job(1))
            File.Delete(Path.Combine(run.Folder, "agencies.xml"))
            Assert.True(PrinterRun.Xdotool(OpenMenu & "13 click 1"))
            ' The item at y 13 reloads the settings, and with agencies.xml deleted it reports the
            ' failure.
            Assert.True(PrinterRun.Shows("Could not load agencies file"))
            run.Write("agencies.xml", "<Agencies/>")
            Assert.True(PrinterRun.Xdotool(OpenMenu & "13 click 1"))
            Assert.True(PrinterRun.Shows("Configuration Reloaded"))
            ' The item at y 57 ends the program, whose output closes with Closing Pipes and Done;
            ' carriage returns are stripped so the line break matches either way.
            Assert.True(PrinterRun.Xdotool(OpenMenu & "57 click 1"))
            Assert.True(run.Program.WaitForExit(10000))
            Assert.Contains("Closing Pipes" & vbLf & "Done", run.Output.ToString().Replace(vbCr, ""))
            tray.Kill()
        End Using
    End Sub
End Class
