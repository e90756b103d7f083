Imports System.Security.Permissions
Imports System.IO.Pipes
Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Text.RegularExpressions
Imports System.Reflection
Imports System.Xml


Namespace SymphonyReceiptPrinterStar
''' <summary>
''' Tray program that takes receipt text from named pipes, reshapes it by receipt type using
''' settings read from XML, and sends the result to the printer as raw text. Main opens the pipes
''' and pipeCallBack reads each message. It passes the message to ProcessReceipt under receiptLock,
''' which runs Cleanup, one of the Process* steps and then ProcessPrintandCut. Every setting lives
''' in a module-level field that LoadConfigFile rewrites, so each receipt is formatted with the
''' values loaded most recently.
''' </summary>
Module SymphonyReceiptPrinterStar
    ' Star printer control codes
    ' Styles
    ' ESC I -- 1B 69
    ' Width ESC W -- 1B 57
    ' Height ESC h -- 1B 68
    ' Bold ESC E
    ' Underline ESC - [Font A 2dot, Font B 1dot]
    ' Invert GS B 1, ESC F / GS B 0, SI GS B 2, ESC G / GS B 0, DC2 GS B 0
    ' Double Strike ESC G ??
    ' Expanded Font ESC W 
    ' Font ESC +

    ' Epson
    ' ESC ! -- Set Styles
    ' ESC $ -- Horizontal position -- NO_8X
    ' ESC \ -- Relative print position -- NO_8X
    ' GS !  -- Double height, double width NO_8X

    ' TSP starts using Epson Commands

    Friend Const starLineFeedAmount10 As String = _
        ESC + "a" + LF
    Friend Const starLineFeedAmount20 As String = _
        ESC + "a" + Chr(20)
    ''' <summary>
    ''' Fixed feed with a preset count; the two bottom hold-name positions put it between the name
    ''' heading and the date.
    ''' </summary>
    Friend Const starLineFeedAmount1 As String = _
        ESC + "a" + Chr(1)
    ''' <summary>
    ''' Incomplete on its own: each use in this module appends a Chr(2 * n) count and a line break.
    ''' For a white-space setting of 3 it sends Chr(6).
    ''' </summary>
    Friend Const starLineFeed As String = _
        ESC + "a"
    ''' <summary>
    ''' Inserted after separators, name headings and transit header lines; starLineSpacing4mm is
    ''' sent after the transit header and the message blocks to switch back.
    ''' </summary>
    Friend Const starLineSpacing3mm As String = _
        ESC + "0"
    Friend Const starLineSpacing4mm As String = _
        ESC + "z" + Chr(1)
    ''' <summary>
    ''' Each size step repeats the same parameter for both trailing characters, from 0 for normal up
    ''' to 5 for sextuple. The *Normal code is what every enlarged span ends with.
    ''' </summary>
    Friend Const starSizeNormal As String = _
        ESC + "i" + Chr(0) + Chr(0)
    Friend Const starSizeDouble As String = _
        ESC + "i" + Chr(1) + Chr(1)
    Friend Const starSizeTriple As String = _
        ESC + "i" + Chr(2) + Chr(2)
    Friend Const starSizeQuadruple As String = _
        ESC + "i" + Chr(3) + Chr(3)
    Friend Const starSizeQuintuple As String = _
        ESC + "i" + Chr(4) + Chr(4)
    Friend Const starSizeSextuple As String = _
        ESC + "i" + Chr(5) + Chr(5)
    Friend Const starSizeTripleWide As String = _
        GS + "!2"
    Friend Const starSizeTripleDoubleWide As String = _
        GS + "!B"
    Friend Const epsonResetFormat As String = _
        ESC + "!" + Chr(0)
    ''' <summary>
    ''' Appended only by ProcessPrintandCut and ProcessCheckoutPrint, after the blank lines that
    ''' follow a slip.
    ''' </summary>
    Friend Const starCutPaper As String = _
        ESC + "d" + Chr(0)
    Friend Const epsonSmoothingOn As String = _
        GS + "b" + Chr(1)
    Friend Const epsonSmoothingOff As String = _
        GS + "b" + Chr(0)
    ''' <summary>
    ''' Used in place of double size when EnhanceDueDates is 2.
    ''' </summary>
    Friend Const starEmphasisOn As String = _
        ESC + "E"
    Friend Const starEmphasisOff As String = _
        ESC + "F"
    ''' <summary>
    ''' These alignment codes are also built into the patterns in Cleanup, and the center code into
    ''' the hold date-line filter. Changing a value here changes what those patterns match.
    ''' </summary>
    Friend Const starAlignLeft As String = _
        ESC + GS + "a" + Chr(0)
    Friend Const starAlignCenter As String = _
        ESC + GS + "a" + Chr(1)
    Friend Const starAlignRight As String = _
        ESC + GS + "a" + Chr(2)
    ''' <summary>
    ''' Invert on and off are single characters; the flipped hold-name positions wrap the heading
    ''' between them.
    ''' </summary>
    Friend Const starInvertOn As String = _
        Chr(15)
    Friend Const starInvertOff As String = _
        Chr(18)
    ''' <summary>
    ''' Every slip built by ProcessReceipt starts with this string, and the Reset Printer menu item
    ''' sends it alone.
    ''' </summary>
    Friend Const epsonInitialize As String = _
        Chr(24)
    Friend Const epsonVerticalPrintOn As String = _
        ESC + "T" + Chr(3)
    Friend Const epsonVerticalPrintOff As String = _
        ESC + "T0"
    Friend Const epsonLargerPrint As String = _
        GS + "!" + Chr(1)
    Friend Const epsonRotateOn As String = _
        ESC + "V" + Chr(1)
    Friend Const epsonRotateOff As String = _
        ESC + "V" + Chr(0)
    Friend Const epsonModeStandard As String = _
        GS + "S"
    Friend Const epsonModePage As String = _
        ESC + "L"
    Friend Const epsonPageSize As String = _
        ""
    Friend Const epsonPrintPageMode As String = _
        GS + "F"
    Friend Const starFontA As String = _
        ESC + Chr(30) + "F" + Chr(0)
    Friend Const starFontB As String = _
        ESC + Chr(30) + "F" + Chr(1)
    Friend Const starFontOCRB As String = _
        ESC + Chr(30) + "F" + Chr(16)

    ' Barcodes
    Friend Const starBarcodeHeight As String = _
        GS + "hP"
    Friend Const epsonBarcodeWidth As String = _
        GS + "w" + Chr(3)
    Friend Const starBarcodePrint As String = _
        GS + "k4"

    ''' <summary>
    ''' Created in Main and used for the balloon warnings in Main and HandleReload; it is hidden and
    ''' disposed once the message loop ends.
    ''' </summary>
    Dim myNotifyIcon As NotifyIcon
    Dim myContextMenu As ContextMenu

    ''' <summary>
    ''' Printer name from the config; LoadConfigFile ends the program when it is empty or not
    ''' installed. The name is checked only at load time.
    ''' </summary>
    Dim myPrinter As String = ""
    ''' <summary>
    ''' Paths only; TopMessage and BottomMessage read the files again for each checkout, so edited
    ''' text shows without a reload.
    ''' </summary>
    Dim myMessageFile1 As String = ""
    Dim myMessageFile2 As String = ""
    ''' <summary>
    ''' Path of the agency XML, read by LoadAgencies after LoadConfigFile has had a chance to change
    ''' it.
    ''' </summary>
    Dim myAgencyFile As String = "agencies.xml"
    Dim myPhoneNumber As String = ""
    ''' <summary>
    ''' Number of feed steps before checkout, transit, renewal and payment slips;
    ''' ProcessWhiteSpaceTop caps it at 5, so the largest count sent is Chr(10).
    ''' </summary>
    Dim myWhiteSpaceTop As Integer = 0
    ''' <summary>
    ''' Read only by ProcessPayment, which uses it with no cap.
    ''' </summary>
    Dim myWhiteSpaceBottom As Integer = 1
    ''' <summary>
    ''' Controls whether slips get the end-of-slip marker and therefore the trailing blank lines and
    ''' cut command.
    ''' </summary>
    Dim myAutoCut As Boolean = True
    Dim myConfigHorizon As Boolean = True

    ''' <summary>
    ''' Slip, Wrapper, or Named (config text "slipheader"), where the leading word of each receipt
    ''' decides between slip and wrapper.
    ''' </summary>
    Dim myHoldType As HoldType = HoldType.Slip
    Dim myHoldDate As HoldDate = HoldDate.Right
    ''' <summary>
    ''' Days added to today for the printed hold date when UsePickupBy is off; 7 prints the date one
    ''' week ahead.
    ''' </summary>
    Dim myHoldDateAdd As Integer = 7
    Dim myHoldDateYear As Boolean = False
    Dim myHoldPickupBy As Boolean = False
    Dim myHoldCircDate As Boolean = True
    Dim myHoldPatronBarcode As Boolean = False
    ''' <summary>
    ''' Number of trailing User ID digits left visible on hold slips; 0 turns masking off and values
    ''' above 14 are lowered to 14 when used.
    ''' </summary>
    Dim myHoldPatronBarcodeMask As Integer = 0
    Dim myHoldEMail As Boolean = False
    Dim myHoldPhone As Boolean = False
    Dim myHoldWhiteSpaceBottom As Integer = 0
    Dim myHoldName As Integer = 1
    Dim myHoldNamePosition As HoldNamePosition = HoldNamePosition.Top
    ''' <summary>
    ''' Sizes for the two halves of the hold name heading; ProcessHold maps them to the size codes.
    ''' </summary>
    Dim myHoldLastNameSize As LastNameSize = LastNameSize.Tripl
    Dim myHoldFirstNameSize As FirstNameSize = FirstNameSize.Doubl
    Dim myHoldPhoneLarger As Boolean = False
    ''' <summary>
    ''' Kept between 0 and 2 by LoadConfigFile; anything else becomes 0.
    ''' </summary>
    Dim myHoldCallSlips As Integer = 0
    Dim myHoldCommentEnhance As Boolean = False
    Dim myHoldPrintUserBarcode As Boolean = False
    Dim myHoldPrintUserBarcodeConditional As Boolean = False
    ''' <summary>
    ''' Not read from the config: ProcessReceipt sets it for each hold receipt from myHoldType
    ''' before calling ProcessHold, which reads it.
    ''' </summary>
    Dim myHoldWrapper As Boolean = False
    Dim myHoldWrapperAlign As WrapperAlign = WrapperAlign.Left
    Dim myHoldWrapperTextSize As WrapperTextSize = WrapperTextSize.Doubl
    ''' <summary>
    ''' Maximum characters of the last name on wrappers; it is joined into a regex as text, so 4
    ''' keeps at most four leading word characters.
    ''' </summary>
    Dim myHoldWrapperLastName As String = 4
    Dim myHoldWrapperLastNameVertical As Boolean = False
    Dim myHoldWrapperSeparator1 As WrapperSeparator1 = WrapperSeparator1.NewLine
    Dim myHoldWrapperFirstName As Integer = 4
    Dim myHoldWrapperSeparator2 As WrapperSeparator2 = WrapperSeparator2.NewLine
    ''' <summary>
    ''' Maximum trailing digits of the User ID shown on wrappers.
    ''' </summary>
    Dim myHoldWrapperUserID As Integer = 4
    Dim myHoldWrapperSeparator3 As WrapperSeparator3 = WrapperSeparator3.NewLine
    Dim myHoldWrapperLastFourPhone As Boolean = False
    ''' <summary>
    ''' When set, the whole Pickup By line is added under the wrapper text.
    ''' </summary>
    Dim myHoldWrapperHoldUntil As Boolean = True
    ''' <summary>
    ''' Wrapper top and bottom feed counts; ProcessReceipt caps both at 9.
    ''' </summary>
    Dim myHoldWrapperWhiteSpaceTop As Integer = 0
    Dim myHoldWrapperWhiteSpaceBottom As Integer = 0

    Dim myCheckoutAtEnd As Boolean = False
    Dim myCheckoutPhone As Boolean = False
    Dim myCheckoutPatronBarcodeMask As Integer = 0
    ''' <summary>
    ''' Due-date style for checkouts: 0 keeps the line, 1 prints it double size, 2 prints it
    ''' emphasized.
    ''' </summary>
    Dim myCheckoutDueDates As Integer = 0
    ''' <summary>
    ''' Line drawn under each due date on checkouts.
    ''' </summary>
    Dim myCheckoutSeparator As Separator = Separator.None
    Dim myCheckoutSpace As Boolean = False
    Dim myCheckoutWhiteSpaceBottom As Integer = 0
    Dim myCheckoutAmountSaved As Integer = 0
    Dim myCheckoutAmountSaved1 As String = ""
    Dim myCheckoutAmountSaved2 As String = ""

    Dim myCheckinPhone As Boolean = False
    Dim myCheckinPatronBarcodeMask As Integer = 0
    Dim myCheckinOff As Boolean = False

    Dim myTransitWhiteSpaceBottom As Integer = 0
    Dim myTransitMiniWhiteSpaceBottom As Integer = 0
    ''' <summary>
    ''' When set, transit slips with reason HOLD or LIBRARY get the matching text below in double
    ''' size.
    ''' </summary>
    Dim myTransitSlipEnhance As Boolean = False
    Dim myTransitHoldText As String = ""
    Dim MyTransitLibraryText As String = ""

    ''' <summary>
    ''' Above 0, payment receipts with bill lines ask before printing.
    ''' </summary>
    Dim myPaymentSlips As Integer = 0
    Dim myPaymentPatronBarcodeMask As Integer = 0

    ''' <summary>
    ''' Any nonzero value makes renewal receipts with titles ask before printing.
    ''' </summary>
    Dim myRenewalSlips As Integer = 0

    ' Agency Informations
    Dim myAgencyDocument As New XmlDocument()
    ''' <summary>
    ''' Set by LoadAgencies when the agency file fails to load; ProcessTransit then skips all agency
    ''' lookups and prints full slips with the default route.
    ''' </summary>
    Dim myAgenciesDisabled As Boolean = False

    ' Set up Pipes
    Dim pipeServer(1) As NamedPipeServerStream
    ''' <summary>
    ''' One callback delegate for all pipe instances; the index passed as state tells pipeCallBack
    ''' which instance connected.
    ''' </summary>
    Dim pipeAsyncCallBack As New System.AsyncCallback(AddressOf pipeCallBack)
    ''' <summary>
    ''' Sized from pipeServer so each instance has a flag; Main clears a flag before closing its
    ''' pipe so pipeCallBack leaves that pipe alone.
    ''' </summary>
    Dim pipeOpen(pipeServer.GetUpperBound(0)) As Boolean
    ''' <summary>
    ''' Holds the pending wait of each instance.
    ''' </summary>
    Dim myPipeResult(pipeServer.GetUpperBound(0)) As System.IAsyncResult

    ' Error String
    Dim myErrorString As String = ""

    ' One receipt or reload at a time
    Dim receiptLock As New Object

    ''' <summary>
    ''' Puts every setting back to its default before LoadConfigFile reads a file. Without it, a
    ''' reload after deleting an element would keep the old value instead of the default.
    ''' </summary>
    Private Sub SettingsReset()
        myPrinter = ""
        myMessageFile1 = ""
        myMessageFile2 = ""
        myAgencyFile = "agencies.xml"
        myPhoneNumber = ""
        myWhiteSpaceTop = 0
        myWhiteSpaceBottom = 1
        myAutoCut = True
        myConfigHorizon = True

        myHoldType = HoldType.Slip
        myHoldDate = HoldDate.Right
        myHoldDateAdd = 7
        myHoldDateYear = False
        myHoldPickupBy = False
        myHoldCircDate = True
        myHoldPatronBarcode = False
        myHoldPatronBarcodeMask = 0
        myHoldEMail = False
        myHoldPhone = False
        myHoldWhiteSpaceBottom = 0
        myHoldName = 1
        myHoldNamePosition = HoldNamePosition.Top
        myHoldPhoneLarger = False
        myHoldCallSlips = 0
        myHoldLastNameSize = LastNameSize.Tripl
        myHoldFirstNameSize = FirstNameSize.Doubl
        myHoldCommentEnhance = False
        myHoldPrintUserBarcode = False
        myHoldPrintUserBarcodeConditional = False

        myCheckoutAtEnd = False
        myCheckoutPhone = False
        myCheckoutPatronBarcodeMask = 0
        myCheckoutDueDates = 0
        myCheckoutSeparator = Separator.None
        myCheckoutSpace = False
        myCheckoutWhiteSpaceBottom = 0

        myCheckinPhone = False
        myCheckinPatronBarcodeMask = 0
        myCheckinOff = False

        myTransitWhiteSpaceBottom = 0
        myTransitMiniWhiteSpaceBottom = 0
        myTransitSlipEnhance = False
        myTransitHoldText = ""
        MyTransitLibraryText = ""

        myHoldWrapper = False
        myHoldWrapperLastName = 4
        myHoldWrapperLastNameVertical = False
        myHoldWrapperSeparator1 = WrapperSeparator1.NewLine
        myHoldWrapperFirstName = 4
        myHoldWrapperSeparator2 = WrapperSeparator2.NewLine
        myHoldWrapperUserID = 4
        myHoldWrapperTextSize = WrapperTextSize.Doubl
        myHoldWrapperHoldUntil = True
        myHoldWrapperWhiteSpaceTop = 0
        myHoldWrapperWhiteSpaceBottom = 0
        myHoldWrapperSeparator3 = WrapperSeparator3.NewLine
        myHoldWrapperLastFourPhone = False
        myHoldWrapperAlign = WrapperAlign.Left

        myRenewalSlips = 0
        myPaymentSlips = 0
        myPaymentPatronBarcodeMask = 0
    End Sub

    ''' <summary>
    ''' Runs on one STA thread: sets up the tray icon and menu, loads settings and agencies, starts
    ''' the pipe servers and then blocks in the message loop. Pipe callbacks run on other threads
    ''' meanwhile. After HandleExit ends the loop, it removes the icon and closes the pipes.
    ''' </summary>
    <STAThread()>
    Public Sub Main()

        ' Set up context menu
        myContextMenu = New ContextMenu(New MenuItem() { _
            New MenuItem("Reload Configuration", AddressOf HandleReload), _
            New MenuItem("Reset Printer", AddressOf HandleReset), _
            New MenuItem("-"), _
            New MenuItem("Close Symphony Receipt Printer", AddressOf HandleExit)})
        myNotifyIcon = New NotifyIcon
        ' The resource name must match the embedded manifest name exactly; otherwise the stream is
        ' Nothing and the icon cannot be built.
        myNotifyIcon.Icon = New Icon(Assembly.GetExecutingAssembly.GetManifestResourceStream("SymphonyReceiptPrinterStar.Crystal_printer1.ico"))
        myNotifyIcon.Text = "Symphony Receipt Printer - " & My.Application.Info.Version.ToString
        myNotifyIcon.ContextMenu = myContextMenu
        myNotifyIcon.Visible = True

        Console.WriteLine("Symphony Receipt Printer - Version " & My.Application.Info.Version.ToString)
        Console.WriteLine("Debug Information:")

        ' Checks a fixed printer name, separate from the one in the config. A miss only adds a
        ' warning; the configured printer is checked later in LoadConfigFile.
        If Not RawPrinterHelper.ValidPrinter("Symphony Receipt Printer") Then
            myErrorString &= "Error: ""Symphony Receipt Printer"" printer not found." & vbCrLf & "This program may not function properly without it." & vbCrLf
        End If

        ' Read in config files
        LoadConfigFile()

        ' Read in agency codes
        LoadAgencies()

        ' Startup problems are collected in myErrorString and shown together in one balloon. The
        ' string is then cleared so the next reload starts empty.
        If myErrorString.Length > 0 Then
            myNotifyIcon.ShowBalloonTip(30, "Symphony Receipt Printer", myErrorString.Trim, ToolTipIcon.Warning)
            myErrorString = String.Empty
        End If

        ' Initialize pipe servers
        Console.WriteLine("Opening Pipes")
        ' pipeServer has two slots, so two clients can be connected at the same time.
        For I As Integer = 0 To pipeServer.GetUpperBound(0)
            ' Every instance uses the same pipe name, read-only and asynchronous, with up to 10
            ' instances allowed, so a client reaches whichever instance is free.
            pipeServer(I) = New NamedPipeServerStream("HZReceipt", PipeDirection.In, 10, PipeTransmissionMode.Byte, PipeOptions.Asynchronous)
            myPipeResult(I) = pipeServer(I).BeginWaitForConnection(pipeAsyncCallBack, I)
            pipeOpen(I) = True
        Next

        Console.WriteLine("Beginning Run Loop")
        ' Runs with no form until Application.Exit is called from HandleExit; receipts are handled
        ' on callback threads while this waits.
        Application.Run()
        Console.WriteLine("Run Loop Complete")

        ' Close and dispose of notification icon
        myNotifyIcon.Visible = False
        myNotifyIcon.Dispose()

        Console.WriteLine("Closing Pipes")
        ' Close down pipe servers
        For I As Integer = 0 To pipeServer.GetUpperBound(0)
            ' Cleared before Close, so a callback that runs for this pipe after the close returns
            ' before calling EndWaitForConnection.
            pipeOpen(I) = False
            pipeServer(I).Close()
        Next

        Console.WriteLine("Done")

    End Sub

    ''' <summary>
    ''' Ends the message loop in Main, which then does the pipe and icon shutdown.
    ''' </summary>
    Public Sub HandleExit(ByVal sender As Object, ByVal e As EventArgs)

        Application.Exit()

    End Sub

    ''' <summary>
    ''' Reloads settings and agencies from the menu. The lock is shared with pipeCallBack, so a
    ''' receipt never sees settings half reset. The balloon is shown after the lock is released. A
    ''' fatal config error here still ends the program through FatalError.
    ''' </summary>
    Public Sub HandleReload(ByVal sender As Object, ByVal e As EventArgs)
        SyncLock receiptLock
            myErrorString = String.Empty

            ' Read in config files
            LoadConfigFile()

            ' Read in agency codes
            LoadAgencies()
        End SyncLock

        If myErrorString.Length > 0 Then
            myNotifyIcon.ShowBalloonTip(30, "Symphony Receipt Printer", myErrorString.Trim, ToolTipIcon.Warning)
            myErrorString = String.Empty
        Else
            myNotifyIcon.ShowBalloonTip(30, "Symphony Receipt Printer", "Configuration Reloaded", ToolTipIcon.Info)
        End If
    End Sub

    ''' <summary>
    ''' Sends only the initialize string to the configured printer, outside receiptLock.
    ''' </summary>
    Public Sub HandleReset(ByVal sender As Object, ByVal e As EventArgs)

        RawPrinterHelper.SendStringToPrinter(myPrinter, epsonInitialize)

    End Sub

    ''' <summary>
    ''' Loads settings from the first file that opens: the first command-line argument, then
    ''' settings.xml in the current folder, then settings.xml in the program folder. A CommonConfig
    ''' element can swap in a shared file. Any element that is absent keeps the value from
    ''' SettingsReset. Flags are on only for the exact text "1", so "true" reads as off. Numbers use
    ''' Integer.TryParse, which writes 0 when the text does not parse.
    ''' </summary>
    Private Sub LoadConfigFile()
        Console.WriteLine("Start Config Load")

        Dim myXML As New XmlDocument
        Dim myXMLFileName As String = ""
        Dim myXMLFileLoaded As Boolean = False
        Dim myXMLFilePointer As XmlNode
        Dim myErrorFlag As Boolean = True

        SettingsReset()

        ' Command Line parameters in file form or settings.xml in current directory
        ' or settings.xml in program directory
        If System.Environment.GetCommandLineArgs().Length > 1 Then
            Try
                ' Element 0 of GetCommandLineArgs is the program path, so element 1 is the first
                ' argument given by the user.
                myXML.Load(System.Environment.GetCommandLineArgs()(1))
                myXMLFileName = System.Environment.GetCommandLineArgs()(1)
                myXMLFileLoaded = True
            Catch ex As System.Exception
                myErrorString &= "Failed to load " & System.Environment.GetCommandLineArgs()(1) & vbCrLf
                Console.WriteLine("Failed to load " & System.Environment.GetCommandLineArgs()(1))
                Console.WriteLine("Error: " & ex.Message)
                ' Any failed attempt clears myErrorFlag even if a later source loads, and that
                ' blocks the write-back from the common config further down.
                myErrorFlag = False
            End Try
        End If
        If myXMLFileLoaded = False Then
            Try
                myXML.Load("settings.xml")
                myXMLFileName = "settings.xml"
                myXMLFileLoaded = True
            Catch ex As System.Exception
                myErrorString &= "Failed to load settings.xml" & vbCrLf
                Console.WriteLine("Failed to load settings.xml")
                Console.WriteLine("Error: " & ex.Message)
                myErrorFlag = False
            End Try
        End If
        ' Skipped when the current folder is the program folder, because that file was already
        ' tried.
        If myXMLFileLoaded = False And System.Environment.CurrentDirectory.Equals(My.Application.Info.DirectoryPath) = False Then
            Try
                myXML.Load(My.Application.Info.DirectoryPath + "\settings.xml")
                myXMLFileName = My.Application.Info.DirectoryPath + "\settings.xml"
                myXMLFileLoaded = True
            Catch ex As System.Exception
                myErrorString &= "Failed to load " & My.Application.Info.DirectoryPath + "\settings.xml" & vbCrLf
                Console.WriteLine("Failed to load " & My.Application.Info.DirectoryPath + "\settings.xml")
                Console.WriteLine("Error: " & ex.Message)
                myErrorFlag = False
            End Try
        End If

        ' FatalError ends the process, so no settings are read without a file.
        If myXMLFileLoaded = False Then
            FatalError("Failed to load configuration file(s).")
            Exit Sub
        End If

        ' Printer:  Default to Symphony Receipt Printer first
        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/Printer")
        If myXMLFilePointer Is Nothing Then
            Console.WriteLine("FATAL ERROR: Printer not defined in config!")
            FatalError("Need a printer in the configuration file to continue")
        Else
            myPrinter = myXMLFilePointer.InnerText.Trim
            If myPrinter.Length = 0 Then
                Console.WriteLine("FATAL ERROR: Printer not defined in config!")
                FatalError("Need a printer in the configuration file to continue")
            End If
            ' A name that is present but not installed is also fatal.
            If Not RawPrinterHelper.ValidPrinter(myPrinter) Then
                Console.WriteLine("FATAL ERROR: Printer defined in config not found!")
                Console.WriteLine("Printer from config: " & myPrinter)
                FatalError("Printer Not Found")
            End If
        End If

        Dim myConfigFile As String
        Dim myCommonXML As XmlDocument
        Dim myReplaceAttribute As XmlNode

        ' See if this node exists first
        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/CommonConfig")
        ' An empty CommonConfig element means no shared file is used.
        If myXMLFilePointer IsNot Nothing Then
            myConfigFile = myXMLFilePointer.InnerText.Trim

            If myConfigFile.Length > 0 Then
                myCommonXML = New XmlDocument
                Try
                    myCommonXML.Load(myConfigFile)
                    myXMLFilePointer = myCommonXML.SelectSingleNode("HZReceipt")
                    If Not myXMLFilePointer Is Nothing Then
                        ' The shared file replaces the local document only if it has the same root
                        ' element; otherwise reading goes on from the local file.
                        myXML = myCommonXML
                    End If
                    ' The write-back runs only when every earlier load attempt succeeded. It
                    ' copies the document now in myXML to the local file, keeping the local
                    ' printer and the CommonConfig path, so the next start can work from that
                    ' local copy.
                    If myErrorFlag Then

                        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/CommonConfig")
                        If myXMLFilePointer IsNot Nothing Then
                            ' A replace attribute of "1" on the shared file's own CommonConfig
                            ' element keeps that element's text; otherwise it is overwritten with
                            ' the path just used.
                            myReplaceAttribute = myXMLFilePointer.Attributes.GetNamedItem("replace")
                            myXMLFilePointer = myXML.SelectSingleNode("HZReceipt")
                            If myReplaceAttribute Is Nothing Then
                                insertReplaceValue(myXML, myXMLFilePointer, "CommonConfig", myConfigFile)
                            ElseIf Not myReplaceAttribute.Value.Trim.Equals("1") Then
                                insertReplaceValue(myXML, myXMLFilePointer, "CommonConfig", myConfigFile)
                            End If
                        Else
                            myXMLFilePointer = myXML.SelectSingleNode("HZReceipt")
                            insertReplaceValue(myXML, myXMLFilePointer, "CommonConfig", myConfigFile)
                        End If

                        ' Restores the local printer name into the document, since the shared
                        ' file's value would otherwise be saved over it.
                        insertReplaceValue(myXML, myXMLFilePointer, "Printer", myPrinter)
                        Try
                            ' Saves to the same path the local settings were loaded from.
                            myXML.Save(myXMLFileName)
                        Catch ex As System.Exception
                            myErrorString &= "Could not update local config file from common config." & vbCrLf
                            Console.WriteLine("Could not update local config file from common config file.")
                            Console.WriteLine("Error: " & ex.Message)
                        End Try
                    End If
                Catch ex As System.Exception
                    ' If the shared file cannot be loaded, myXML still holds the local document
                    ' and reading continues from it.
                    myErrorString &= "Could not load common config." & vbCrLf & "Using local config." & vbCrLf
                    Console.WriteLine("Could not load common config file.")
                    Console.WriteLine("Error: " & ex.Message)
                    Console.WriteLine("Resuming read of local config file.")
                End Try
            End If
        End If

        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/MessageFile1")
        If Not myXMLFilePointer Is Nothing Then
            myMessageFile1 = myXMLFilePointer.InnerText.Trim
        End If
        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/MessageFile2")
        If Not myXMLFilePointer Is Nothing Then
            myMessageFile2 = myXMLFilePointer.InnerText.Trim
        End If
        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/PhoneNumber")
        If Not myXMLFilePointer Is Nothing Then
            myPhoneNumber = myXMLFilePointer.InnerText.Trim
        End If
        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/WhiteSpaceTop")
        If Not myXMLFilePointer Is Nothing Then
            ' A value that does not parse sets the field to 0, not back to its default.
            Integer.TryParse(myXMLFilePointer.InnerText, myWhiteSpaceTop)
        End If
        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/WhiteSpaceBottom")
        If Not myXMLFilePointer Is Nothing Then
            Integer.TryParse(myXMLFilePointer.InnerText, myWhiteSpaceBottom)
        End If
        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/AgencyFile")
        If Not myXMLFilePointer Is Nothing Then
            myAgencyFile = myXMLFilePointer.InnerText.Trim
        End If
        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/AutoCut")
        If Not myXMLFilePointer Is Nothing Then
            myAutoCut = myXMLFilePointer.InnerText.Trim.Equals("1")
        End If


        '###############################################################
        ' Hold Slips
        '###############################################################
        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/HoldSlips/NamePosition")
        If Not myXMLFilePointer Is Nothing Then
            ' "flipped" is a second spelling for TopFlipped; any other text, including "top",
            ' gives Top.
            Select Case myXMLFilePointer.InnerText.Trim.ToLower
                Case "topflipped", "flipped"
                    myHoldNamePosition = HoldNamePosition.TopFlipped
                Case "bottom"
                    myHoldNamePosition = HoldNamePosition.Bottom
                Case "bottomflipped"
                    myHoldNamePosition = HoldNamePosition.BottomFlipped
                Case "off"
                    myHoldNamePosition = HoldNamePosition.Off
                    ' Top is below as the default
                Case Else
                    myHoldNamePosition = HoldNamePosition.Top
            End Select
        End If

        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/HoldSlips/ShowDate")
        If Not myXMLFilePointer Is Nothing Then
            Select Case myXMLFilePointer.InnerText.Trim.ToLower
                Case "left"
                    myHoldDate = HoldDate.Left
                Case "right"
                    myHoldDate = HoldDate.Right
                Case "center"
                    myHoldDate = HoldDate.Center
                ' Text other than left, right or center turns the hold date off.
                Case Else
                    myHoldDate = HoldDate.None
            End Select
        End If

        ' Last name size
        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/HoldSlips/LastNameSize")
        If Not myXMLFilePointer Is Nothing Then
            ' With no Case Else, unknown text leaves the size from SettingsReset.
            Select Case myXMLFilePointer.InnerText.Trim.ToLower
                Case "normal"
                    myHoldLastNameSize = LastNameSize.Normal
                Case "double"
                    myHoldLastNameSize = LastNameSize.Doubl
                Case "triple"
                    myHoldLastNameSize = LastNameSize.Tripl
                Case Else
            End Select
        End If

        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/HoldSlips/FirstNameSize")
        If Not myXMLFilePointer Is Nothing Then
            Select Case myXMLFilePointer.InnerText.Trim.ToLower
                Case "normal"
                    myHoldFirstNameSize = FirstNameSize.Normal
                Case "double"
                    myHoldFirstNameSize = FirstNameSize.Doubl
                Case "triple"
                    myHoldFirstNameSize = FirstNameSize.Tripl
                Case Else
            End Select
        End If

        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/HoldSlips/DateAdd")
        If Not myXMLFilePointer Is Nothing Then
            Integer.TryParse(myXMLFilePointer.InnerText, myHoldDateAdd)
        End If

        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/HoldSlips/DateYear")
        If Not myXMLFilePointer Is Nothing Then
            myHoldDateYear = myXMLFilePointer.InnerText.Trim.Equals("1")
        End If

        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/HoldSlips/UsePickupBy")
        If Not myXMLFilePointer Is Nothing Then
            myHoldPickupBy = myXMLFilePointer.InnerText.Trim.Equals("1")
        End If

        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/HoldSlips/ShowOriginalDate")
        If Not myXMLFilePointer Is Nothing Then
            myHoldCircDate = myXMLFilePointer.InnerText.Trim.Equals("1")
        End If

        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/HoldSlips/ShowPatronBarcode")
        If Not myXMLFilePointer Is Nothing Then
            myHoldPatronBarcode = myXMLFilePointer.InnerText.Trim.Equals("1")
        End If

        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/HoldSlips/MaskPatronBarcode")
        If Not myXMLFilePointer Is Nothing Then
            Integer.TryParse(myXMLFilePointer.InnerText, myHoldPatronBarcodeMask)
        End If

        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/HoldSlips/ShowEMail")
        If Not myXMLFilePointer Is Nothing Then
            myHoldEMail = myXMLFilePointer.InnerText.Trim.Equals("1")
        End If

        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/HoldSlips/ShowPhone")
        If Not myXMLFilePointer Is Nothing Then
            myHoldPhone = myXMLFilePointer.InnerText.Trim.Equals("1")
        End If

        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/HoldSlips/PhoneLarger")
        If Not myXMLFilePointer Is Nothing Then
            myHoldPhoneLarger = myXMLFilePointer.InnerText.Trim.Equals("1")
        End If

        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/HoldSlips/WhiteSpaceBottom")
        If Not myXMLFilePointer Is Nothing Then
            Integer.TryParse(myXMLFilePointer.InnerText, myHoldWhiteSpaceBottom)
        End If

        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/HoldSlips/CallSlips")
        If Not myXMLFilePointer Is Nothing Then
            Integer.TryParse(myXMLFilePointer.InnerText, myHoldCallSlips)
            ' For example, 3 or -1 is read as 0.
            If myHoldCallSlips < 0 Or myHoldCallSlips > 2 Then
                myHoldCallSlips = 0
            End If
        End If

        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/HoldSlips/EnhanceComment")
        If Not myXMLFilePointer Is Nothing Then
            myHoldCommentEnhance = myXMLFilePointer.InnerText.Trim.Equals("1")
        End If

        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/HoldSlips/PrintUserBarcode")
        If Not myXMLFilePointer Is Nothing Then
            myHoldPrintUserBarcode = myXMLFilePointer.InnerText.Trim.Equals("1")
        End If

        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/HoldSlips/PrintUserBarcodeConditional")
        If Not myXMLFilePointer Is Nothing Then
            myHoldPrintUserBarcodeConditional = myXMLFilePointer.InnerText.Trim.Equals("1")
        End If


        '###############################################################
        ' check out slips
        '###############################################################
        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/CheckOutSlips/PrintAtEnd")
        If Not myXMLFilePointer Is Nothing Then
            myCheckoutAtEnd = myXMLFilePointer.InnerText.Trim.Equals("1")
        End If

        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/CheckOutSlips/AddPhone")
        If Not myXMLFilePointer Is Nothing Then
            myCheckoutPhone = myXMLFilePointer.InnerText.Trim.Equals("1")
        End If

        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/CheckOutSlips/MaskPatronBarcode")
        If Not myXMLFilePointer Is Nothing Then
            Integer.TryParse(myXMLFilePointer.InnerText, myCheckoutPatronBarcodeMask)
        End If

        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/CheckOutSlips/EnhanceDueDates")
        If Not myXMLFilePointer Is Nothing Then
            Integer.TryParse(myXMLFilePointer.InnerText, myCheckoutDueDates)
        End If

        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/CheckOutSlips/Separator")
        If Not myXMLFilePointer Is Nothing Then
            Select Case myXMLFilePointer.InnerText.Trim.ToLower
                Case "none"
                    myCheckoutSeparator = Separator.None
                Case "asterisk"
                    myCheckoutSeparator = Separator.Asterisk
                Case "hyphen"
                    myCheckoutSeparator = Separator.Hyphen
                Case "underscore"
                    myCheckoutSeparator = Separator.Underscore
            End Select
        End If

        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/CheckOutSlips/Space")
        If Not myXMLFilePointer Is Nothing Then
            Integer.TryParse(myXMLFilePointer.InnerText, myCheckoutSpace)
        End If

        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/CheckOutSlips/WhiteSpaceBottom")
        If Not myXMLFilePointer Is Nothing Then
            Integer.TryParse(myXMLFilePointer.InnerText, myCheckoutWhiteSpaceBottom)
        End If

        '###############################################################
        ' check in slips
        '###############################################################
        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/CheckInSlips/AddPhone")
        If Not myXMLFilePointer Is Nothing Then
            myCheckinPhone = myXMLFilePointer.InnerText.Trim.Equals("1")
        End If

        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/CheckInSlips/MaskPatronBarcode")
        If Not myXMLFilePointer Is Nothing Then
            Integer.TryParse(myXMLFilePointer.InnerText, myCheckinPatronBarcodeMask)
        End If

        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/CheckInSlips/Disable")
        If Not myXMLFilePointer Is Nothing Then
            myCheckinOff = myXMLFilePointer.InnerText.Trim.Equals("1")
        End If

        '###############################################################
        ' transit slips
        '###############################################################
        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/TransitSlips/WhiteSpaceBottom")
        If Not myXMLFilePointer Is Nothing Then
            Integer.TryParse(myXMLFilePointer.InnerText, myTransitWhiteSpaceBottom)
        End If

        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/TransitSlips/MiniWhiteSpaceBottom")
        If Not myXMLFilePointer Is Nothing Then
            Integer.TryParse(myXMLFilePointer.InnerText, myTransitMiniWhiteSpaceBottom)
        End If

        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/TransitSlips/EnhanceTransitReason")
        If Not myXMLFilePointer Is Nothing Then
            myTransitSlipEnhance = myXMLFilePointer.InnerText.Trim.Equals("1")
        End If

        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/TransitSlips/ReasonHold")
        If Not myXMLFilePointer Is Nothing Then
            myTransitHoldText = myXMLFilePointer.InnerText.Trim.Equals("1")
        End If

        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/TransitSlips/ReasonHold")
        If Not myXMLFilePointer Is Nothing Then
            myTransitHoldText = myXMLFilePointer.InnerText.Trim
        End If

        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/TransitSlips/ReasonLibrary")
        If Not myXMLFilePointer Is Nothing Then
            MyTransitLibraryText = myXMLFilePointer.InnerText.Trim
        End If

        '###############################################################
        ' Payment slips
        '###############################################################
        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/PaymentSlips/Prompt")
        If Not myXMLFilePointer Is Nothing Then
            Integer.TryParse(myXMLFilePointer.InnerText, myPaymentSlips)
        End If

        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/PaymentSlips/MaskUserBarcode")
        If Not myXMLFilePointer Is Nothing Then
            Integer.TryParse(myXMLFilePointer.InnerText, myPaymentPatronBarcodeMask)
        End If
        ' Read after MaskPatronBarcode, so when both elements exist this one decides the hold
        ' mask.
        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/HoldSlips/MaskUserBarcode")
        If Not myXMLFilePointer Is Nothing Then
            Integer.TryParse(myXMLFilePointer.InnerText, myHoldPatronBarcodeMask)
        End If

        '###############################################################
        ' Hold wrapper
        '###############################################################
        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/HoldSlips/Type")
        If Not myXMLFilePointer Is Nothing Then
            ' "slipheader" selects Named, where ProcessReceipt picks slip or wrapper from each
            ' receipt's leading word.
            Select Case myXMLFilePointer.InnerText.Trim.ToLower
                Case "slip"
                    myHoldType = HoldType.Slip
                Case "wrapper"
                    myHoldType = HoldType.Wrapper
                Case "slipheader"
                    myHoldType = HoldType.Named
                Case Else
                    ' default
                    myHoldType = HoldType.Slip
            End Select
        End If

        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/HoldWrappers/Alignment")
        If Not myXMLFilePointer Is Nothing Then
            Select Case myXMLFilePointer.InnerText.Trim.ToLower
                Case "left"
                    myHoldWrapperAlign = WrapperAlign.Left
                Case "right"
                    myHoldWrapperAlign = WrapperAlign.Right
                Case "center"
                    myHoldWrapperAlign = WrapperAlign.Center
                Case Else
                    ' Left is default
                    myHoldWrapperAlign = WrapperAlign.Left
            End Select
        End If
        ' The wrapper lengths share the same rule: 0 or text that does not parse drops that field
        ' from the wrapper.
        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/HoldWrappers/UserIDLength")
        If Not myXMLFilePointer Is Nothing Then
            Integer.TryParse(myXMLFilePointer.InnerText, myHoldWrapperUserID)
        End If
        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/HoldWrappers/LastNameLength")
        If Not myXMLFilePointer Is Nothing Then
            Integer.TryParse(myXMLFilePointer.InnerText, myHoldWrapperLastName)
        End If
        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/HoldWrappers/LastNameVertical")
        If Not myXMLFilePointer Is Nothing Then
            myHoldWrapperLastNameVertical = myXMLFilePointer.InnerText.Trim.Equals("1")
        End If
        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/HoldWrappers/FirstNameLength")
        If Not myXMLFilePointer Is Nothing Then
            Integer.TryParse(myXMLFilePointer.InnerText, myHoldWrapperFirstName)
        End If
        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/HoldWrappers/Separator1")
        If Not myXMLFilePointer Is Nothing Then
            ' Unknown separator text leaves the previous value.
            Select Case myXMLFilePointer.InnerText.Trim.ToLower
                Case "none"
                    myHoldWrapperSeparator1 = WrapperSeparator1.None
                Case "newline"
                    myHoldWrapperSeparator1 = WrapperSeparator1.NewLine
                Case "hyphen"
                    myHoldWrapperSeparator1 = WrapperSeparator1.Hyphen
            End Select
        End If
        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/HoldWrappers/Separator2")
        If Not myXMLFilePointer Is Nothing Then
            Select Case myXMLFilePointer.InnerText.Trim.ToLower
                Case "none"
                    myHoldWrapperSeparator2 = WrapperSeparator2.None
                Case "newline"
                    myHoldWrapperSeparator2 = WrapperSeparator2.NewLine
                Case "hyphen"
                    myHoldWrapperSeparator2 = WrapperSeparator2.Hyphen
            End Select
        End If
        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/HoldWrappers/Separator3")
        If Not myXMLFilePointer Is Nothing Then
            Select Case myXMLFilePointer.InnerText.Trim.ToLower
                Case "none"
                    myHoldWrapperSeparator3 = WrapperSeparator3.None
                Case "newline"
                    myHoldWrapperSeparator3 = WrapperSeparator3.NewLine
                Case "hyphen"
                    myHoldWrapperSeparator3 = WrapperSeparator3.Hyphen
            End Select
        End If
        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/HoldWrappers/LastFourPhone")
        If Not myXMLFilePointer Is Nothing Then
            myHoldWrapperLastFourPhone = myXMLFilePointer.InnerText.Trim.Equals("1")
        End If
        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/HoldWrappers/TextSize")
        If Not myXMLFilePointer Is Nothing Then
            ' Unknown size text leaves the previous value.
            Select Case myXMLFilePointer.InnerText.Trim.ToLower
                Case "normal"
                    myHoldWrapperTextSize = WrapperTextSize.Normal
                Case "double"
                    myHoldWrapperTextSize = WrapperTextSize.Doubl
                Case "triple"
                    myHoldWrapperTextSize = WrapperTextSize.Tripl
                Case "quadruple"
                    myHoldWrapperTextSize = WrapperTextSize.Quad
            End Select
        End If
        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/HoldWrappers/WhiteSpaceBottom")
        If Not myXMLFilePointer Is Nothing Then
            Integer.TryParse(myXMLFilePointer.InnerText, myHoldWrapperWhiteSpaceBottom)
        End If
        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/HoldWrappers/WhiteSpaceTop")
        If Not myXMLFilePointer Is Nothing Then
            Integer.TryParse(myXMLFilePointer.InnerText, myHoldWrapperWhiteSpaceTop)
        End If
        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/HoldWrappers/DisplayHoldUntil")
        If Not myXMLFilePointer Is Nothing Then
            Integer.TryParse(myXMLFilePointer.InnerText, myHoldWrapperHoldUntil)
        End If


        '###############################################################
        ' Renewal slips
        '###############################################################
        myXMLFilePointer = myXML.SelectSingleNode("HZReceipt/RenewalSlips/Prompt")
        If Not myXMLFilePointer Is Nothing Then
            Integer.TryParse(myXMLFilePointer.InnerText, myRenewalSlips)
        End If

        Console.WriteLine("End Config Load")

    End Sub

    ''' <summary>
    ''' Loads the agency XML named in the config into the shared document and sets
    ''' myAgenciesDisabled from the result. A failure only disables agency lookups on transit slips
    ''' and adds a warning.
    ''' </summary>
    Private Sub LoadAgencies()
        Try
            Console.WriteLine("Start Agency File Load")
            myAgencyDocument.Load(myAgencyFile)
            Console.WriteLine("Agency File Loaded")
            myAgenciesDisabled = False
        Catch ex As System.Exception
            myErrorString &= "Could not load agencies file." & vbCrLf & "Transit Slip Agency Support Disabled." & vbCrLf
            Console.WriteLine("Agencies Load Error:")
            Console.WriteLine(ex.Message)
            Console.WriteLine("Transit Slip Agency Support Disabled")
            myAgenciesDisabled = True
        End Try
    End Sub


    ''' <summary>
    ''' Shows the fatal message, plus any earlier warnings, in a modal box. End then stops the whole
    ''' program at once, so nothing after a call to this method runs.
    ''' </summary>
    Private Sub FatalError(ByVal ErrorString As String)

        If myErrorString.Length > 0 Then
            MsgBox("Fatal Error: " & ErrorString & vbCrLf & "Cannot continue." & vbCrLf & "Other Errors:" & vbCrLf & myErrorString.Trim & vbCrLf & vbCrLf & "Run via debug program for more details.", MsgBoxStyle.Critical, "Symphony Receipt Printer Error")
        Else
            MsgBox("Fatal Error: " & ErrorString & vbCrLf & "Cannot continue." & vbCrLf & vbCrLf & "Run via debug program for more details.", MsgBoxStyle.Critical, "Symphony Receipt Printer Error")
        End If
        End

    End Sub

    ''' <summary>
    ''' Chooses the formatting by the leading word of the raw message: hold or wrapper, transit,
    ''' checkout, renewal, payment, empty, or anything else. The chosen Process* step edits the
    ''' receipt text in place, and each branch prints through ProcessPrintandCut. The slip always
    ''' begins with the initialize string. The end-of-slip marker, when present, is what leads to
    ''' the blank lines and the cut.
    ''' </summary>
    Private Sub ProcessReceipt(ByRef receipt As String)
        ' Static, so the pattern is built once and reused for every receipt.
        Static receiptTypeRegex As New Regex("(^\w*)")

        ' Filter Receipt Type:
        Dim newSlip As String = epsonInitialize
        Dim r As Match

        If receipt.Length = 0 Then
            Exit Sub
        End If
        ' Matched before Cleanup, so a message that begins with a space or control character gives
        ' an empty type and goes to the "" case.
        r = receiptTypeRegex.Match(receipt)
        Console.WriteLine(receipt)

        ' Clean up receipt
        Cleanup(receipt)

        Console.WriteLine(r.Groups(1).ToString.Trim.ToLower)
        If r.Success Then
            ' Group 0 and group 1 hold the same text, because group 1 spans the whole pattern.
            Select Case r.Groups(0).ToString.Trim.ToLower
                Case "hold", "wrapper"
                    ' Must be decided before ProcessHold, which reads myHoldWrapper to choose
                    ' between slip and wrapper output.
                    If myHoldType = HoldType.Slip Then
                        myHoldWrapper = False
                    ElseIf myHoldType = HoldType.Wrapper Then
                        myHoldWrapper = True
                    ElseIf myHoldType = HoldType.Named Then
                        If r.Groups(1).ToString.Trim.ToLower = "wrapper" Then
                            myHoldWrapper = True
                        Else
                            myHoldWrapper = False
                        End If
                    Else
                        myHoldWrapper = False
                    End If
                    ' The hold case hands the receipt to ProcessHold.
                    ProcessHold(receipt)
                    If myHoldWrapper Then
                        Dim topstring As String
                        Dim bottomstring As String

                        ' Caps wrapper padding at 9 steps, so the largest count sent is Chr(18).
                        If myHoldWrapperWhiteSpaceTop > 9 Then
                            myHoldWrapperWhiteSpaceTop = 9
                        End If
                        topstring = starLineFeed & Chr(2 * myHoldWrapperWhiteSpaceTop) & vbCrLf
                        If myHoldWrapperWhiteSpaceBottom > 9 Then
                            myHoldWrapperWhiteSpaceBottom = 9
                        End If
                        bottomstring = starLineFeed & Chr(2 * myHoldWrapperWhiteSpaceBottom) & vbCrLf
                        newSlip &= topstring & receipt & bottomstring
                    Else
                        newSlip &= receipt
                    End If
                    ' Cut off top of first header
                    If myHoldWrapper = False Then
                        ' Hold slips get at most 5 bottom steps; for example, 2 appends a feed
                        ' with Chr(4).
                        If myHoldWhiteSpaceBottom > 5 Then myHoldWhiteSpaceBottom = 5
                        If myHoldWhiteSpaceBottom > 0 Then newSlip &= starLineFeed & Chr(2 * myHoldWhiteSpaceBottom) & vbCrLf
                    End If
                    ' Without the marker, ProcessPrintandCut sends the text with no trailing blank
                    ' lines and no cut.
                    If myAutoCut Then
                        newSlip &= "-->End of Slip<--"
                    End If
                    ProcessPrintandCut(newSlip)
                Case "transit"
                    ProcessTransit(receipt)
                    ' An empty receipt means the agency entry asked for no slip, so nothing is
                    ' sent at all.
                    If receipt.Length > 0 Then
                        ProcessWhiteSpaceTop(newSlip)
                        newSlip &= receipt
                        If myAutoCut Then
                            newSlip &= "-->End of Slip<--"
                        End If
                        ProcessPrintandCut(newSlip)
                    Else
                        Exit Sub
                    End If
                ' Checkout text brings its own end-of-slip marker, if any; bottom padding is added
                ' only when that marker is already there.
                Case "checkout"
                    ' Cut off top of first header
                    ProcessCheckout(receipt)
                    ProcessWhiteSpaceTop(newSlip)
                    newSlip &= receipt
                    Dim x1 As New Regex("-->End of Slip<--")
                    Dim r1 As Match = x1.Match(newSlip)
                    If r1.Success Then
                        If myCheckoutWhiteSpaceBottom > 5 Then myCheckoutWhiteSpaceBottom = 5
                        If myCheckoutWhiteSpaceBottom > 0 Then newSlip &= starLineFeed & Chr(2 * myCheckoutWhiteSpaceBottom) & vbCrLf

                    End If
                    ProcessPrintandCut(newSlip)
                ' Same as checkout but with no top white space.
                Case ""
                    ProcessCheckout(receipt)
                    newSlip &= receipt
                    Dim x1 As New Regex("-->End of Slip<--")
                    Dim r1 As Match = x1.Match(newSlip)
                    If r1.Success Then
                        If myCheckoutWhiteSpaceBottom > 5 Then myCheckoutWhiteSpaceBottom = 5
                        If myCheckoutWhiteSpaceBottom > 0 Then newSlip &= starLineFeed & Chr(2 * myCheckoutWhiteSpaceBottom) & vbCrLf

                    End If
                    ProcessPrintandCut(newSlip)
                ' ProcessRenewal may empty the receipt when the user answers No. The initialize
                ' string and top feed are still sent in that case, only without the marker and
                ' cut.
                Case "renewal"
                    ProcessRenewal(receipt)
                    ProcessCheckout(receipt)
                    ProcessWhiteSpaceTop(newSlip)
                    newSlip &= receipt
                    ' The marker is added only when the renewal step kept the receipt.
                    If receipt.Length > 0 Then
                        If myAutoCut Then
                            newSlip &= "-->End of Slip<--"
                        End If
                    End If
                    ProcessPrintandCut(newSlip)
                ' An answer of No empties the receipt, and nothing is printed.
                Case "payment"
                    ProcessPayment(receipt)
                    ProcessWhiteSpaceTop(newSlip)
                    If receipt.Length > 0 Then
                        newSlip &= receipt
                        If myAutoCut Then
                            newSlip &= "-->End of Slip<--"
                        End If
                        ProcessPrintandCut(newSlip)
                    Else
                        Exit Sub
                    End If
                ' Unknown types are printed after Cleanup only, with no marker and therefore no
                ' cut.
                Case Else
                    newSlip &= receipt
                    ProcessPrintandCut(newSlip)
            End Select
        Else
            newSlip &= receipt
        End If


    End Sub


    ''' <summary>
    ''' Appends the top feed to the slip being built; values above 5 are lowered to 5 in the stored
    ''' setting itself.
    ''' </summary>
    Private Sub ProcessWhiteSpaceTop(ByRef newreceipt As String)
        If myWhiteSpaceTop > 5 Then myWhiteSpaceTop = 5
        If myWhiteSpaceTop > 0 Then newreceipt += starLineFeed + Chr(2 * myWhiteSpaceTop) + vbCrLf
    End Sub

    ''' <summary>
    ''' Removes every end-of-slip marker. If there was at least one, it adds three blank lines and,
    ''' with auto-cut on, the cut command. It then sends the whole string to the configured printer
    ''' in one raw write.
    ''' </summary>
    Private Sub ProcessPrintandCut(ByRef newreceipt As String)
        Dim x1 As New Regex("-->End of Slip<--")
        Dim r1 As Match = x1.Match(newreceipt)
        newreceipt = Regex.Replace(newreceipt, "-->End of Slip<--", "")
        If r1.Success Then
            ' The blank lines carry the text past the cutter before the cut.
            newreceipt = newreceipt & vbCrLf & " " & vbCrLf & " " & vbCrLf & " " & vbCrLf
            If myAutoCut Then
                newreceipt &= starCutPaper
            End If
        End If

        RawPrinterHelper.SendStringToPrinter(myPrinter, newreceipt)
    End Sub
    
    ''' <summary>
    ''' ProcessCheckoutPrint appends each checkout to this buffer. When the marker arrives, it
    ''' prints the buffer with four blank lines and a cut, then restarts the buffer with the
    ''' initialize string.
    ''' </summary>
    Public ckoreceipt As String
    Public datecko As Int64
    Public dateprevcko As Int64 = 1

    ''' <summary>
    ''' Records the current ticks on every call. Text without the marker is not added to the buffer
    ''' or printed.
    ''' </summary>
    Private Sub ProcessCheckoutPrint(ByRef newreceipt As String)
        Dim x1 As New Regex("-->End of Slip<--")
        Dim r1 As Match = x1.Match(newreceipt)
        datecko = DateTime.Now.Ticks
        If r1.Success Then
            newreceipt = Regex.Replace(newreceipt, "-->End of Slip<--", "")
            ckoreceipt += newreceipt
            ckoreceipt += vbCrLf & " " & vbCrLf & " " & vbCrLf & " " & vbCrLf & " " & vbCrLf
            ckoreceipt &= starCutPaper
            RawPrinterHelper.SendStringToPrinter(myPrinter, ckoreceipt)
            Console.WriteLine(ckoreceipt)
            ckoreceipt = epsonInitialize
        End If
    End Sub

    ''' <summary>
    ''' Builds the hold output. It starts with an optional date in double size from today plus
    ''' DateAdd, or from the Pickup By line. Next comes a name heading, split from the User name
    ''' line and placed by NamePosition. In wrapper mode the whole receipt is replaced by a short
    ''' label. Last, the e-mail, User ID, phone, date and branch filters run on whatever text
    ''' remains.
    ''' </summary>
    Private Sub ProcessHold(ByRef receipt As String)
        ' My most complex receipt
        Static holdUserNameRegex As New Regex("User name:.([^,\r\n]*)(,? )(.+?)$", RegexOptions.Multiline)
        Static holdCommentRegex As New Regex("Comment: (.*)", RegexOptions.Multiline)
        ' Fallback for a name on the line after the label: group 1 takes that whole line and group
        ' 2 is always empty, so the code takes the else branch with no first name.
        Static holdUserNameNextLineRegex As New Regex("User name:.*\n(.*)(.{0})$", RegexOptions.Multiline)
        Dim datestring As String = ""
        Dim holdlastnamesizestring As String = ""
        Dim r As Match
        Dim lastName As String
        Dim firstName As String
        Dim nameheading As String

        ' build holdlastnamestring
        Select Case myHoldLastNameSize
            Case LastNameSize.Doubl
                holdlastnamesizestring = starSizeDouble
            Case LastNameSize.Tripl
                holdlastnamesizestring = starSizeTriple
            Case LastNameSize.Normal
                holdlastnamesizestring = starSizeNormal
        End Select
        ' Static, but it is set again on every call.
        Static holdfirstnamesizestring As String = ""
        Select Case myHoldFirstNameSize
            Case FirstNameSize.Doubl
                holdfirstnamesizestring = starSizeDouble
            Case FirstNameSize.Tripl
                holdfirstnamesizestring = starSizeTriple
            Case FirstNameSize.Normal
                holdfirstnamesizestring = starSizeNormal
        End Select

        If myHoldDate <> HoldDate.None Then
            If myHoldPickupBy = False Then
                ' build datestring
                If myHoldDateYear Then
                    ' With DateAdd 7 this prints the day one week ahead as month/day, with the
                    ' year only when DateYear is on.
                    datestring = (Now.AddDays(myHoldDateAdd)).ToString("MM/dd/yyyy")
                Else
                    datestring = (Now.AddDays(myHoldDateAdd)).ToString("MM/dd")
                End If
            ElseIf myHoldPickupBy = True Then
                Dim b As New Regex("(.*Pickup By:) (.*)")
                Dim r2 As Match = b.Match(receipt)
                Dim pickupDate As String

                If r2.Success Then
                    pickupDate = r2.Groups(2).ToString.Trim
                Else
                    ' With no Pickup By line, six spaces stand in, and dropping five characters
                    ' below leaves one space.
                    pickupDate = "      "
                End If
                If myHoldDateYear Then
                    datestring = pickupDate
                Else
                    ' Drops the last five characters, the slash and four-digit year. A
                    ' 10-character month/day/year becomes its first five characters.
                    datestring = pickupDate.Substring(0, pickupDate.Length - 5)
                End If
            End If

            ' center date at top left and right
            datestring = starSizeDouble & datestring & starSizeNormal & vbCrLf
            ' Left needs no code, because left alignment is what every line returns to.
            Select Case myHoldDate
                Case HoldDate.Right
                    datestring = starAlignRight & datestring & starAlignLeft
                Case HoldDate.Center
                    datestring = starAlignCenter & datestring & starAlignLeft
            End Select
        End If

        r = holdUserNameRegex.Match(receipt)
        nameheading = ""
        ' When neither name pattern matches, the rest of this block is skipped: no heading, no
        ' date and no wrapper are added.
        If r.Success = False Then
            r = holdUserNameNextLineRegex.Match(receipt)
        End If
        If r.Success Then
            If r.Groups(2).ToString.Equals(", ") Then
                lastName = r.Groups(1).ToString.Trim
                firstName = r.Groups(3).ToString.Trim
            ElseIf r.Groups(2).ToString.Equals(" ") Then
                firstName = r.Groups(1).ToString.Trim
                lastName = r.Groups(3).ToString.Trim
            Else
                ' Only the next-line form reaches here; its untrimmed line becomes the last name.
                firstName = ""
                lastName = r.Groups(1).ToString
            End If
            ' Names over 11 characters are split onto two lines, at the first hyphen if it falls
            ' at index 1 to 12, else at the first space. "Johnson-Williams" becomes "Johnson",
            ' then "-Williams" on the next line; the flipped positions reverse the parts to
            ' "Williams" then "-Johnson". A name with neither character stays whole.
            If lastName.Length > 11 Then
                ' TopFlipped is 1 and BottomFlipped is 3, so this bit test is true for both
                ' flipped positions and false for Top, Bottom and Off.
                If (myHoldNamePosition And HoldNamePosition.TopFlipped) Then
                    If lastName.IndexOf("-") > 0 And lastName.IndexOf("-") <= 12 Then
                        lastName = String.Join(vbCrLf & "-", lastName.Split("-".ToCharArray, 2).Reverse)
                    Else
                        lastName = String.Join(vbCrLf, lastName.Split(" ".ToCharArray, 2).Reverse)
                    End If
                Else
                    If lastName.IndexOf("-") > 0 And lastName.IndexOf("-") <= 12 Then
                        lastName = String.Join(vbCrLf & "-", lastName.Split("-".ToCharArray, 2))
                    Else
                        lastName = String.Join(vbCrLf, lastName.Split(" ".ToCharArray, 2))
                    End If
                End If
            End If
            ' Flipped headings put the first name above the last name.
            If myHoldNamePosition And HoldNamePosition.TopFlipped Then
                nameheading = starLineSpacing3mm & holdfirstnamesizestring & firstName & vbCrLf & holdlastnamesizestring & lastName & starSizeNormal
            Else
                nameheading = starLineSpacing3mm & holdlastnamesizestring & lastName & vbCrLf & holdfirstnamesizestring & firstName & starSizeNormal
            End If

            ' Off has no case, so neither the heading nor the date is added to the receipt.
            Select Case myHoldNamePosition
                Case HoldNamePosition.Top
                    If nameheading.Length > 0 Or datestring.Length > 0 Then nameheading &= vbCrLf & vbCrLf
                    receipt = datestring & nameheading & receipt
                Case HoldNamePosition.TopFlipped
                    If nameheading.Length > 0 Or datestring.Length > 0 Then nameheading &= vbCrLf & vbCrLf
                    receipt = starInvertOn & datestring & nameheading & starInvertOff & receipt
                Case HoldNamePosition.Bottom
                    If nameheading.Length > 0 Or datestring.Length > 0 Then nameheading = vbCrLf & vbCrLf & nameheading
                    receipt = receipt & nameheading & starLineFeedAmount1 & datestring
                Case HoldNamePosition.BottomFlipped
                    If nameheading.Length > 0 Or datestring.Length > 0 Then nameheading = vbCrLf & vbCrLf & nameheading
                    ' The bottom flipped heading is placed after an extra line break and inverted
                    ' together with the date.
                    receipt = receipt & vbCrLf & starInvertOn & nameheading & starLineFeedAmount1 & datestring & starInvertOff
            End Select


            ' The wrapper discards the slip text. It keeps only the date, the truncated last and
            ' first names, the last digits of the User ID, optionally the last four of the phone
            ' and the Pickup By line. Everything is in one size and alignment.
            If myHoldWrapper Then
                Dim lastNameString As String
                Dim firstNameString As String
                Dim userIDString As String
                Dim lastFourString As String = ""
                Dim holdUntilString As String
                Dim alignStart As String

                Select Case myHoldWrapperAlign
                    Case WrapperAlign.Left
                        alignStart = starAlignLeft
                    Case WrapperAlign.Right
                        alignStart = starAlignRight
                    Case WrapperAlign.Center
                        alignStart = starAlignCenter
                    Case Else
                        alignStart = starAlignLeft
                End Select

                If myHoldWrapperLastName > 0 Then
                    ' Takes 1 to N word characters from the start of the last name. With length 4,
                    ' "Smith" becomes "Smit"; a name starting with a non-word character gives an
                    ' empty string.
                    Dim w1 As New Regex("(^\w{1," & myHoldWrapperLastName & "})")
                    Dim r1 As Match = w1.Match(lastName)
                    lastNameString = r1.Groups(0).ToString.Trim
                    ' Each letter goes on its own line, starting with a break before the first
                    ' letter.
                    If myHoldWrapperLastNameVertical Then
                        ' Print each letter on its own line
                        Dim newlastNameString As New StringBuilder()
                        For Each letter As Char In lastNameString
                            newlastNameString.Append(vbCrLf & letter)
                        Next
                        lastNameString = newlastNameString.ToString()
                    End If

                Else
                    lastNameString = ""
                End If
                If myHoldWrapperFirstName > 0 Then
                    Dim w1 As New Regex("(^\w{1," & myHoldWrapperFirstName & "})")
                    Dim r1 As Match = w1.Match(firstName)
                    firstNameString = r1.Groups(0).ToString.Trim
                Else
                    firstNameString = ""
                End If
                If myHoldWrapperUserID > 0 Then
                    ' Group 2 is the rest of the User ID line. The second pattern then keeps its
                    ' last N digits, so with 4 a line ending in 0123 gives "0123".
                    Dim w1 As New Regex("(.*User ID) (.*)")
                    Dim r1 As Match = w1.Match(receipt)
                    Dim w3 As String = r1.Groups(2).ToString.Trim
                    Dim y1 As New Regex("(\d{1," & myHoldWrapperUserID & "})$")
                    Dim r4 As Match = y1.Match(w3)
                    userIDString = r4.Groups(1).ToString.Trim
                Else
                    userIDString = ""
                End If
                If myHoldWrapperHoldUntil Then
                    Dim w1 As New Regex("(.*Pickup By:) (.*)")
                    Dim r2 As Match = w1.Match(receipt)
                    ' Group 0 is the whole matched line, label included.
                    holdUntilString = r2.Groups(0).ToString.Trim
                Else
                    holdUntilString = ""
                End If
                If myHoldWrapperLastFourPhone Then
                    Dim w1 As New Regex("(.*Phone number:) (.*)")
                    Dim r2 As Match = w1.Match(receipt)

                    ' Length is that of the whole match, 0 when no phone line exists, so the
                    ' last-four field is then left empty.
                    If r2.Length < 4 Then
                        lastFourString = ""
                    Else
                        ' From "Phone number: 555-1234" this keeps "1234".
                        lastFourString = r2.Groups(0).ToString.Trim.Substring(r2.Groups(0).ToString.Trim.Length - 4)
                    End If
                End If

                ' Build least accessed first
                ' This is kind of a hack, but it works.
                Dim separator1String As String = ""
                Dim separator2String As String = ""
                Dim separator3String As String = ""
                Dim sizeString As String = ""
                ' Nothing converts to 0 for these enums, so None skips the Select and its
                ' separator stays empty as intended.
                If Not (myHoldWrapperSeparator1 = Nothing) Then
                    Select Case myHoldWrapperSeparator1
                        Case WrapperSeparator1.NewLine
                            separator1String = vbCrLf
                        Case WrapperSeparator1.Hyphen
                            separator1String = "-"
                        Case WrapperSeparator1.None
                            separator1String = ""
                    End Select
                End If
                If Not (myHoldWrapperSeparator2 = Nothing) Then
                    Select Case myHoldWrapperSeparator2
                        Case WrapperSeparator2.NewLine
                            separator2String = vbCrLf
                        Case WrapperSeparator2.Hyphen
                            separator2String = "-"
                        Case WrapperSeparator2.None
                            separator2String = ""
                    End Select
                End If
                If Not (myHoldWrapperSeparator3 = Nothing) Then
                    Select Case myHoldWrapperSeparator3
                        Case WrapperSeparator3.NewLine
                            separator3String = vbCrLf
                        Case WrapperSeparator3.Hyphen
                            separator3String = "-"
                        Case WrapperSeparator3.None
                            separator3String = ""
                    End Select
                End If
                ' Normal is 0 and compares equal to Nothing, so with Normal no size code is added
                ' before the text.
                If Not (myHoldWrapperTextSize = Nothing) Then
                    Select Case myHoldWrapperTextSize
                        Case WrapperTextSize.Normal
                            sizeString = starSizeNormal
                        Case WrapperTextSize.Doubl
                            sizeString = starSizeDouble
                        Case WrapperTextSize.Tripl
                            sizeString = starSizeTriple
                        Case WrapperTextSize.Quad
                            sizeString = starSizeQuadruple
                    End Select
                End If
                ' With the defaults and last name "Smith", first name "Jane" and User ID ending
                ' 0123, the result is "Smit", "Jane", "0123" on separate lines in double size.
                ' Then comes an empty phone field, normal size, a line break and the Pickup By
                ' line.
                receipt = datestring & alignStart & sizeString & lastNameString & separator1String & firstNameString & separator2String & userIDString & separator3String & lastFourString & starSizeNormal & vbCrLf & holdUntilString & starAlignLeft
            End If
        End If

        If myHoldEMail = False Then
            ' Multiline lets ^ match each line, so each E-mail line and its line feed are removed.
            receipt = Regex.Replace(receipt, "^E-mail:.*\n", "", RegexOptions.Multiline)
        End If

        ' With mask 4, "User ID 21234567890123" becomes "User ID " plus 10 asterisks and "0123".
        ' The greedy .* backtracks until exactly the last 4 digits, plus any trailing non-digits,
        ' remain for group 2.
        If myHoldPatronBarcodeMask > 0 Then
            If myHoldPatronBarcodeMask > 14 Then myHoldPatronBarcodeMask = 14
            receipt = Regex.Replace(receipt, "^(.*User ID ).*(\d{" & myHoldPatronBarcodeMask.ToString & "}[^0-9]*)$", "$1" & New String("*"c, 14 - myHoldPatronBarcodeMask) & "$2", RegexOptions.Multiline)
        End If

        If myHoldPhoneLarger Then
            ' Drops the "Phone number: " label and prints only the number in double size.
            receipt = Regex.Replace(receipt, "Phone number: (.*)", starSizeDouble & "$1" & starSizeNormal, RegexOptions.Multiline)
        End If

        If myHoldCircDate = False Then
            ' Removes a line that starts with the center code followed by a two-digit
            ' month/day/year, two spaces and an AM/PM time.
            receipt = Regex.Replace(receipt, "^" & starAlignCenter & "\d\d/\d\d/\d\d  \d\d:\d\d[AP]M.*\n", "", RegexOptions.Multiline)
        End If

        If myHoldCommentEnhance Then
            Dim r8 As Match = holdCommentRegex.Match(receipt)
            Dim comment As String = ""

            If r8.Success Then
                comment = r8.Groups(1).ToString.Trim
            End If
            ' The comment text is copied to the top of the slip; the original Comment line stays
            ' in place.
            receipt = "" & comment & starSizeNormal & starAlignLeft & vbCrLf & receipt
        End If

        If myHoldWrapper = False Then
            ' Removes the branch name and optional suffix, with its comma, from hold slips but not
            ' from wrappers.
            receipt = Regex.Replace(receipt, "Main Circulation( [x123])?,", "")
        End If
    End Sub

    ''' <summary>
    ''' Builds a transit slip from the Transit to, Transit library and Transit reason lines. When
    ''' the agency file is loaded, the Name entry matching the destination can set a slip type: 1
    ''' gives a destination-only mini slip, 2 prints nothing, 3 drops the user name and 4 adds it as
    ''' a large header. It can also change the route, destination and branch text. Any other type
    ''' gives the full slip.
    ''' </summary>
    Private Sub ProcessTransit(ByRef receipt As String)

        Static transitToRegex As New Regex("Transit to:(.*)", RegexOptions.Multiline)
        Static transitLibraryRegex As New Regex("Transit library:(.*)", RegexOptions.Multiline)
        ' [ -/] is a character range from space through slash. "Central Library Main Branch"
        ' splits into "Central Library Main" and " Branch", because the greedy first group takes
        ' 20 characters and the next one is a space.
        Static transitSplitRegex As New Regex("^(.{1,20})([ -/].*)$")
        Static transitReasonRegex As New Regex("Transit reason:(.*)", RegexOptions.Multiline)

        Dim r As Match
        Dim slipType As Integer = 0
        Dim slipTo As String = "Unknown"
        Dim slipFrom As String = "Unknown"
        Dim slipRoute As String = "______"
        Dim slipBranch As String = String.Empty
        Dim newreceipt As String

        ' Get Destination
        r = transitToRegex.Match(receipt)
        If r.Success Then
            slipTo = r.Groups(1).ToString.Trim
        End If

        ' Get From Library
        r = transitLibraryRegex.Match(receipt)
        If r.Success Then
            slipFrom = r.Groups(1).ToString.Trim
        End If

        ' Check Agency File if Loaded
        If myAgenciesDisabled = False Then

            ' Look for agency with given code
            Dim agencyNode As XmlNode = myAgencyDocument.SelectSingleNode("Agencies/Agency[Name=""" & slipTo & """]")
            If agencyNode IsNot Nothing Then
                Dim agencyValue As XmlNode = agencyNode.SelectSingleNode("SlipType")
                If agencyValue IsNot Nothing Then
                    ' Text that does not parse makes the type 0, the full slip.
                    Integer.TryParse(agencyValue.InnerText, slipType)
                End If

                ' Exit without printing
                If slipType = 2 Then
                    receipt = ""
                    Exit Sub
                End If

                ' If match, replace blank route and library with values
                If Not slipType = 1 Then
                    agencyValue = agencyNode.SelectSingleNode("Route")
                    If agencyValue IsNot Nothing Then
                        slipRoute = agencyValue.InnerText
                    End If
                    agencyValue = agencyNode.SelectSingleNode("To")
                    If agencyValue IsNot Nothing Then
                        slipTo = agencyValue.InnerText
                    End If
                    agencyValue = agencyNode.SelectSingleNode("Branch")
                    If agencyValue IsNot Nothing Then
                        slipBranch = agencyValue.InnerText
                    End If
                End If
            End If
        End If

        newreceipt = ""

        If slipType = 1 Then
            ' Two line
            If slipTo.Length > 20 Then
                ' If no break character follows within 20 characters, the pattern fails and the
                ' receipt keeps its original text.
                Dim r3 As Match = transitSplitRegex.Match(slipTo)

                ' Split string and insert carriage return
                If r3.Success Then
                    If myAutoCut Then
                        ' The mini slip is the destination alone; the rest of the receipt is
                        ' dropped.
                        receipt = "" & r3.Groups(1).ToString() & vbCrLf & r3.Groups(2).ToString() & vbCrLf & starAlignLeft & starSizeNormal & "-->End of Slip<--"
                    Else
                        receipt = "" & r3.Groups(1).ToString() & vbCrLf & r3.Groups(2).ToString() & vbCrLf & starAlignLeft & starSizeNormal
                    End If
                End If
            Else
                ' Fits on 1 line
                If myAutoCut Then
                    receipt = "" & slipTo & vbCrLf & starAlignLeft & starSizeNormal & "-->End of Slip<--"
                Else
                    receipt = "" & slipTo & vbCrLf & starAlignLeft & starSizeNormal
                End If
            End If
            If myTransitMiniWhiteSpaceBottom > 5 Then myTransitMiniWhiteSpaceBottom = 5
            ' Mini slips get the preset feed plus up to 5 more steps.
            If myTransitMiniWhiteSpaceBottom > 0 Then receipt &= starLineFeedAmount10 & starLineFeed & Chr(2 * myTransitMiniWhiteSpaceBottom) & vbCrLf
        Else
            ' Full Slip Format
            If slipType = 4 Then
                Static transitUserNameRegex As New Regex("User name: (.*)", RegexOptions.Multiline)
                Dim r6 As Match = transitUserNameRegex.Match(receipt)
                Dim userName As String = ""
                Dim userNameString As String

                userName = r6.Groups(1).ToString.Trim
                userNameString = starSizeDouble & userName & starSizeNormal & vbCrLf
                ' The User name line is blanked so the name does not print twice.
                receipt = Regex.Replace(receipt, "User name:.*", "")
                newreceipt &= userNameString
            End If

            ' The route prints first, then the destination in double size, then the branch, and
            ' alignment and spacing are reset before the receipt body.
            newreceipt &= "" & slipRoute & starLineSpacing3mm & vbCrLf
            newreceipt &= starSizeDouble & slipTo & starLineSpacing3mm & vbCrLf
            newreceipt &= starSizeNormal & slipBranch & vbCrLf & starAlignLeft & starLineSpacing4mm

            If slipType = 3 Then
                receipt = Regex.Replace(receipt, "User name:.*", "")
            End If

            ' Only the exact reasons HOLD and LIBRARY add text; any other reason adds nothing.
            If myTransitSlipEnhance Then
                Dim r5 As Match = transitReasonRegex.Match(receipt)
                Dim transitReason As String = ""

                transitReason = r5.Groups(1).ToString.Trim
                If transitReason = "HOLD" Then
                    newreceipt &= starSizeDouble & myTransitHoldText & starSizeNormal & vbCrLf
                ElseIf transitReason = "LIBRARY" Then
                    newreceipt &= starSizeDouble & MyTransitLibraryText & starSizeNormal & vbCrLf
                End If
            End If

            receipt = newreceipt & receipt

            ' Add filters before this point
            If myTransitWhiteSpaceBottom > 5 Then myTransitWhiteSpaceBottom = 5
            ' The full slip gets at most 5 bottom steps.
            If myTransitWhiteSpaceBottom > 0 Then receipt = receipt & starLineFeed & Chr(2 * myTransitWhiteSpaceBottom) & vbCrLf

        End If

    End Sub

    ''' <summary>
    ''' Asks before printing a renewal receipt, only when RenewalSlips is nonzero and at least one
    ''' Title: line exists. No is the default button. The box is system modal and runs on the pipe
    ''' thread while receiptLock is held, so later receipts wait for the answer. An answer of No
    ''' empties the receipt.
    ''' </summary>
    Private Sub ProcessRenewal(ByRef receipt As String)

        Static renewalTitleRegex As New Regex("Title:", RegexOptions.Multiline)

        Dim e As MatchCollection
        Dim Answer As Integer = 0
        Dim TitleCount As Integer = 0

        e = renewalTitleRegex.Matches(receipt)
        TitleCount = e.Count

        If TitleCount > 0 And myRenewalSlips <> 0 Then
            Answer = MsgBox("Do you want to print a Renewal Receipt?", MsgBoxStyle.Critical + MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2 + MsgBoxStyle.SystemModal, "Symphony Receipt Printer")
            If Answer = vbNo Then
                receipt = ""
                Exit Sub
            End If
        Else

            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Fills the message placeholders and masks the User ID. Each due-date line is restyled by
    ''' EnhanceDueDates and followed by the chosen separator and optional spacing. It is also run on
    ''' renewal receipts after ProcessRenewal.
    ''' </summary>
    Private Sub ProcessCheckout(ByRef receipt As String)

        ' A missing or empty message file makes the placeholder disappear.
        receipt = Regex.Replace(receipt, "-->Message1<--", TopMessage())
        receipt = Regex.Replace(receipt, "-->Message2<--", BottomMessage())

        Dim starSeparation As String = ""
        Dim vSpace As String = ""

        If myCheckoutSpace Then vSpace = starLineSpacing3mm & vbCrLf

        Select Case myCheckoutSeparator

            Case Separator.Asterisk
                ' Each separator is 34 characters wide.
                starSeparation = "**********************************" & starLineSpacing3mm
            Case Separator.Hyphen
                starSeparation = "----------------------------------" & starLineSpacing3mm
            Case Separator.Underscore
                starSeparation = "__________________________________" & starLineSpacing3mm
            Case Separator.None
                starSeparation = ""
        End Select

        If myCheckoutPatronBarcodeMask > 0 Then
            If myCheckoutPatronBarcodeMask > 14 Then myCheckoutPatronBarcodeMask = 14
            ' This pattern needs "User ID: " with a colon, unlike the hold pattern; the digit rule
            ' matches the hold mask.
            receipt = Regex.Replace(receipt, "^(.*User ID: ).*(\d{" & myCheckoutPatronBarcodeMask.ToString & "}[^0-9]*)$", "$1" & New String("*"c, 14 - myCheckoutPatronBarcodeMask) & "$2", RegexOptions.Multiline)
        End If


        ' Main Function

        If myCheckoutDueDates = 0 Then
            ' $0 keeps the whole due-date text as it was, followed by the separator lines.
            receipt = Regex.Replace(receipt, "Date due: (.*)", "$0" & vbCrLf & starSeparation & vSpace & vbCrLf, RegexOptions.Multiline)

        ElseIf myCheckoutDueDates = 1 Then
            ' A line with a month/day/four-digit-year date and more text after it loses the extra
            ' text and becomes "Due: " plus the date in double size. The next pattern catches
            ' words in capitals instead of a date.
            receipt = Regex.Replace(receipt, "Date due: (\d*/\d*/\d\d\d\d)(.*)", starSizeDouble & "Due: $1" & starSizeNormal _
                                    & vbCrLf & starSeparation & vSpace & vbCrLf, RegexOptions.Multiline)

            receipt = Regex.Replace(receipt, "Date due: ([A-Z]*)", starSizeDouble & "Due: $1" & starSizeNormal _
                                    & vbCrLf & starSeparation & vSpace & vbCrLf, RegexOptions.Multiline)

            receipt = Regex.Replace(receipt, "Date due: (\d*/\d*/\d\d\d\d)", starSizeDouble & "Due: $1" & starSizeNormal _
                                        & vbCrLf & starSeparation & vSpace & vbCrLf, RegexOptions.Multiline)
        ElseIf myCheckoutDueDates = 2 Then

            ' Same as mode 1 but using emphasis in place of double size for the first two forms.
            receipt = Regex.Replace(receipt, "Date due: (\d*/\d*/\d\d\d\d)(.*)", starEmphasisOn & "Due: $1" & starEmphasisOff _
                                    & vbCrLf & starSeparation & vSpace & vbCrLf, RegexOptions.Multiline)

            receipt = Regex.Replace(receipt, "Date due: ([A-Z]*)", starEmphasisOn & "Due: $1" & starEmphasisOff _
                                    & vbCrLf & starSeparation & vSpace & vbCrLf, RegexOptions.Multiline)

            receipt = Regex.Replace(receipt, "Date due: (\d*/\d*/\d\d\d\d)", starSizeDouble & "Due: $1" & starSizeNormal _
                                        & vbCrLf & starSeparation & vSpace & vbCrLf, RegexOptions.Multiline)
        End If

    End Sub

    ''' <summary>
    ''' Asks before printing when PaymentSlips is above 0 and at least one Bill reason: line exists;
    ''' an answer of No empties the receipt. The mask uses "User ID:" without a trailing space. A
    ''' bottom feed of twice WhiteSpaceBottom steps is always appended, with no upper limit.
    ''' </summary>
    Private Sub ProcessPayment(ByRef receipt As String)

        If myPaymentSlips > 0 Then
            Static paymentBillReasonRegex As New Regex("Bill reason:", RegexOptions.Multiline)
            Dim e As MatchCollection
            Dim Answer As Integer = 0
            Dim PaymentCount As Integer = 0

            e = paymentBillReasonRegex.Matches(receipt)
            PaymentCount = e.Count

            If PaymentCount > 0 Then
                Answer = MsgBox("Do you want to print a Payment Receipt?", MsgBoxStyle.Critical + MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2 + MsgBoxStyle.SystemModal, "Symphony Receipt Printer")
                If Answer = vbNo Then
                    receipt = ""
                    Exit Sub
                End If
            End If
        End If

        If myPaymentPatronBarcodeMask > 0 Then
            If myPaymentPatronBarcodeMask > 14 Then myPaymentPatronBarcodeMask = 14
            receipt = Regex.Replace(receipt, "^(.*User ID:).*(\d{" & myPaymentPatronBarcodeMask.ToString & "}[^0-9]*)$", "$1" & New String("*"c, 14 - myPaymentPatronBarcodeMask) & "$2", RegexOptions.Multiline)
        End If
        ' The default of 1 appends a feed with Chr(2).
        receipt = receipt & starLineFeed & Chr(2 * myWhiteSpaceBottom) & vbCrLf

    End Sub

    ''' <summary>
    ''' Reads the file on every call. Non-empty text is framed by two rows of asterisks, centered,
    ''' between the spacing codes. An unset path, an empty file or a read error gives an empty
    ''' string, so the placeholder simply goes away.
    ''' </summary>
    Private Function TopMessage() As String

        ' Check the file exists etc.
        If myMessageFile1.Length = 0 Then
            Return ""
        End If
        Try
            Dim message As String = File.ReadAllText(myMessageFile1)

            ' Place a "***" seperator above and below messages
            If message.Length > 0 Then
                ' Spacing and alignment are set back to left and 4mm after the block so the
                ' receipt body is unaffected.
                message = starLineSpacing3mm & vbCrLf & starAlignCenter & "************************************" & vbCrLf & message & vbCrLf & "************************************" & vbCrLf & starAlignLeft & starLineSpacing4mm
            End If

            Return message
        Catch ex As System.Exception
            Console.WriteLine("Could not open/read top message file: " + myMessageFile1)
            Console.WriteLine("Error:" + ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Same as TopMessage but for the second message file and placeholder.
    ''' </summary>
    Private Function BottomMessage() As String

        ' Check the file exists etc.
        If myMessageFile2.Length = 0 Then
            Return ""
        End If
        Try
            Dim message As String = File.ReadAllText(myMessageFile2)

            ' Place a "***" seperator above and below messages
            If message.Length > 0 Then
                message = starLineSpacing3mm & vbCrLf & starAlignCenter & "************************************" & vbCrLf & message & vbCrLf & "************************************" & vbCrLf & starAlignLeft & starLineSpacing4mm
            End If
            Return message
        Catch ex As System.Exception
            Console.WriteLine("Could not open/read bottom message file: " + myMessageFile2)
            Console.WriteLine("Error:" + ex.Message)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Runs before the type-specific steps. In order, it removes Chr(12) characters and lines
    ''' indented by 10 or more spaces (the 50-space rule is a subset). It trims spaces around each
    ''' line while keeping a leading alignment code. It removes a three-digit line that comes just
    ''' before CALL NO and trims the whole text. Last, it gives empty lines a single space.
    ''' </summary>
    Private Sub Cleanup(ByRef receipt As String)

        receipt = receipt.Replace(Chr(12), "")

        ' Strip Black Line beginning 50 spaces
        receipt = Regex.Replace(receipt, "^(?:" + starAlignLeft + ")? {50,}([^ ].*)\n", "", RegexOptions.Multiline)

        ' Strip lines beginning with 10 spaces -- Leave Reserve slip code above
        receipt = Regex.Replace(receipt, "^(?:" + starAlignLeft + ")? {10,}([^ ].*)\n", "", RegexOptions.Multiline)

        ' Strip off trailing or leading white space
        receipt = Regex.Replace(receipt, "^(" + starAlignLeft + "|" + starAlignCenter + "|" + starAlignRight + ")? *(.*?) *$", "$1$2", RegexOptions.Multiline)

        ' Strip off 3 digit barcode from transits
        receipt = Regex.Replace(receipt, "^(" + starAlignLeft + ")? *\d{3}" & vbCrLf & "CALL NO", "CALL NO", RegexOptions.Multiline).Trim

        ' $0 keeps any alignment code and adds one space, so a blank line is not completely empty.
        receipt = Regex.Replace(receipt, "^(" + starAlignLeft + ")?$", "$0 ", RegexOptions.Multiline)

    End Sub

    ' insert or replace value from scratch
    Private Sub insertReplaceValue(ByRef xmlDoc As XmlDocument, ByRef parentNode As XmlNode, ByRef nodeName As String, Optional ByRef value As String = Nothing)
        Dim childNode As XmlNode

        ' nodeName is used as an XPath relative to parentNode, so for a plain name only a direct
        ' child is found. With no value, a missing node is created empty and an existing node is
        ' left as it is.
        childNode = parentNode.SelectSingleNode(nodeName)

        ' The new element gets its text before it is attached.
        If childNode Is Nothing Then
            childNode = xmlDoc.CreateElement(nodeName)
            If Not value Is Nothing Then
                childNode.InnerText = value
            End If
            parentNode.AppendChild(childNode)
        Else
            If Not value Is Nothing Then
                childNode.InnerText = value
            End If
        End If

    End Sub

    ''' <summary>
    ''' Runs on a pool thread when a client connects. It finds the pipe index from the async state
    ''' and reads the whole message. It disconnects and starts waiting again before processing, so
    ''' that instance takes new clients while this receipt prints. A blank message is ignored.
    ''' </summary>
    Private Sub pipeCallBack(ByVal result As System.IAsyncResult)
        Dim myMsg As String = String.Empty
        Dim myConn As Integer

        ' Figure out which pipe made the connection
        For myConn = 0 To pipeServer.GetUpperBound(0)
            ' The state is the boxed index passed to BeginWaitForConnection, so Equals compares it
            ' with each index.
            If result.AsyncState.Equals(myConn) Then
                Exit For
            End If
        Next

        ' If we are to close the pipe, then close and leave
        If pipeOpen(myConn) = False Then
            ' Set during shutdown, so a callback for a closing pipe ends here.
            Exit Sub
        End If

        ' Complete the connection
        pipeServer(myConn).EndWaitForConnection(result)

        ' Make a stream for it.  May not want to dispose things
        Dim sr As New StreamReader(pipeServer(myConn))

        ' Grab the data
        myMsg = sr.ReadToEnd()

        ' Drop the connection
        pipeServer(myConn).Disconnect()

        ' Relinquish the connection
        myPipeResult(myConn) = pipeServer(myConn).BeginWaitForConnection(pipeAsyncCallBack, myConn)

        ' Process it.
        If Not myMsg.Trim.Length = 0 Then
            ' Shared with HandleReload, so receipts print one at a time and never during a reload.
            ' A message arriving on the other instance waits here.
            SyncLock receiptLock
                ProcessReceipt(myMsg)
            End SyncLock
        End If

    End Sub

    ''' <summary>
    ''' Named is chosen by the config text "slipheader".
    ''' </summary>
    Private Enum HoldType
        Slip
        Wrapper
        Named
    End Enum
    Private Enum HoldDate
        None
        Left
        Right
        Center
    End Enum
    ''' <summary>
    ''' Used both as choices and as a bit test: bit 1 is set in TopFlipped and BottomFlipped only,
    ''' and ProcessHold uses that to reverse the name order.
    ''' </summary>
    Private Enum HoldNamePosition
        Top = 0
        TopFlipped = 1
        ''' <summary>
        ''' Second name for TopFlipped, the same as the config word "flipped".
        ''' </summary>
        Flipped = TopFlipped
        Bottom = 2
        BottomFlipped = 3
        Off = 4
    End Enum
    ''' <summary>
    ''' Starts at 1.
    ''' </summary>
    Private Enum LastNameSize
        Normal = 1
        Doubl = 2
        Tripl = 3
    End Enum
    Private Enum FirstNameSize
        Normal = 1
        Doubl = 2
        Tripl = 3
    End Enum
    Private Enum Separator
        None
        Hyphen
        Asterisk
        Underscore
    End Enum
    ''' <summary>
    ''' Normal is 0, which is why ProcessHold's Nothing test skips it.
    ''' </summary>
    Private Enum WrapperTextSize
        Normal
        Doubl
        Tripl
        Quad
    End Enum
    Private Enum WrapperAlign
        Left = 0
        Right = 1
        Center = 2
    End Enum
    ''' <summary>
    ''' The three wrapper separator enums have the same values; each one has its own config element.
    ''' </summary>
    Private Enum WrapperSeparator1
        None = 0
        NewLine = 1
        Hyphen = 2
    End Enum
    Private Enum WrapperSeparator2
        None = 0
        NewLine = 1
        Hyphen = 2
    End Enum
    Private Enum WrapperSeparator3
        None = 0
        NewLine = 1
        Hyphen = 2
    End Enum
End Module
End Namespace
