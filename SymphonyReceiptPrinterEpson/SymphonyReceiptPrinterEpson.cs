/*
 * Runs a tray program that takes receipt text from clients over the named pipe "HZReceipt",
 * rewrites it into Epson printer command strings and passes the result to
 * RawPrinterHelper.SendStringToPrinter with the configured printer name. Main loads the settings
 * and the agency XML into static fields, opens two pipe server instances and runs a message loop.
 * Each connection ends in pipeCallBack, which reads the whole text, re-arms the pipe and calls
 * ProcessReceipt under receiptLock. ProcessReceipt normalises the layout with Cleanup, picks a
 * handler from the first word of the text (hold, wrapper, transit, checkout, renewal, payment) and
 * hands the built string to ProcessPrintandCut, which turns the end-of-slip marker into a trailer
 * and cut. The tray menu reloads the configuration under the same lock, resets the printer or ends
 * the loop.
 */
using System;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using System.IO;
using System.IO.Pipes;
using System.Text.RegularExpressions;
using System.Drawing;
using System.Reflection;
using System.Runtime.InteropServices;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace SymphonyReceiptPrinterEpson
{
	/// <summary>
	/// All members are static, so the settings, the loaded agency document, the pipe slots and the
	/// hold name code are shared by every receipt and by the tray handlers. receiptLock is what
	/// keeps a receipt from being formatted while a reload rewrites these fields.
	/// </summary>
	[StandardModule]
	internal sealed class SymphonyReceiptPrinter
	{
		/// <summary>
		/// Command strings that the code splices around receipt text. epsonLineFeed has no count of
		/// its own: every use appends one more character as its parameter, computed from a
		/// configured amount, and each such use is preceded by epsonLineFeedAmount10.
		/// </summary>
		internal const string epsonLineFeedAmount10 = "\u001B3\n";
		internal const string epsonLineFeedAmount20 = "\u001B3\u0014";
		internal const string epsonLineFeedAmount1 = "\u001B3\u0001";
		internal const string epsonLineFeed = "\u001Bd";
		internal const string epsonSizeNormal = "\u001D!\0";
		internal const string epsonSizeDouble = "\u001D!\u0011";
		internal const string epsonSizeTriple = "\u001D!\"";
		internal const string epsonSizeTripleWide = "\u001D!2";
		internal const string epsonSizeTripleDoubleWide = "\u001D!B";
		internal const string epsonSizeQuadruple = "\u001D!3";
		internal const string epsonSizeQuintuple = "\u001D!D";
		internal const string epsonSizeSextuple = "\u001D!U";
		internal const string epsonResetFormat = "\u001B!\0";
		internal const string epsonCutPaper = "\u001DV\u0001";
		internal const string epsonSmoothingOn = "\u001Db\u0001";
		internal const string epsonSmoothingOff = "\u001Db\0";
		internal const string epsonEmphasisOn = "\u001BE\u0001";
		internal const string epsonEmphasisOff = "\u001BE\0";
		internal const string epsonAlignLeft = "\u001Ba\0";
		internal const string epsonAlignCenter = "\u001Ba\u0001";
		internal const string epsonAlignRight = "\u001Ba\u0002";
		internal const string epsonInvertOn = "\u001B{\u0001";
		internal const string epsonInvertOff = "\u001B{\0";
		internal const string epsonInitialize = "\u001B@";
		internal const string epsonVerticalPrintOn = "\u001BT\u0003";
		internal const string epsonVerticalPrintOff = "\u001BT0";
		internal const string epsonLargerPrint = "\u001D!\u0001";
		internal const string epsonRotateOn = "\u001BV\u0001";
		internal const string epsonRotateOff = "\u001BV\0";
		internal const string epsonModeStandard = "\u001BS";
		internal const string epsonModePage = "\u001BL";
		internal const string epsonPageSize = "\u001BW\0\0\0\0\u007F\0,\u0001";
		internal const string epsonPrintPageMode = "\u001BFF";
		internal const string epsonBarcodeHeight = "\u001DhP";
		internal const string epsonBarcodeWidth = "\u001Dw\u0002";
		internal const string epsonBarcodePrint = "\u001DkE";
		private static NotifyIcon myNotifyIcon;
		private static ContextMenu myContextMenu;
		public static long datecko;
		
		/// <summary>
		/// Captures the run of word characters at the start of the text. Because \w* may match zero
		/// characters, the match always succeeds. Text that starts with a space or a symbol yields
		/// an empty type, which ProcessReceipt handles as its "" case.
		/// </summary>
		private static readonly Regex receiptTypeRegex = new Regex("(^\\w*)");
		/// <summary>
		/// Multiline, so it finds the first "User name:" line anywhere in the text. Group 1 runs
		/// greedily up to a comma or the line end, group 2 is ", " or " ", and group 3 is the rest
		/// of the line. ProcessHold uses group 2 to decide which part is the last name. Example:
		/// "User name: Gamma, Alpha" gives "Gamma", ", ", "Alpha".
		/// </summary>
		private static readonly Regex holdUserNameRegex = new Regex("User name:.([^,\r\n]*)(,? )(.+?)$", RegexOptions.Multiline);
		private static readonly Regex holdCommentRegex = new Regex("Comment: (.*)", RegexOptions.Multiline);
		/// <summary>
		/// Fallback for when the name sits on the line after "User name:". Group 1 is that next
		/// line and group 2 is always empty, so ProcessHold treats the whole line as the last name
		/// and uses no first name.
		/// </summary>
		private static readonly Regex holdUserNameNextLineRegex = new Regex("User name:.*\\n(.*)(.{0})$", RegexOptions.Multiline);
		private static readonly Regex holdTitleRegex = new Regex("Title: (.*)", RegexOptions.Multiline);
		/// <summary>
		/// Size sequence for the first name. ProcessHold rewrites it on every hold from
		/// myHoldFirstNameSize before it is used.
		/// </summary>
		private static string myHoldFirstNameCode = "";
		private static readonly Regex transitToRegex = new Regex("Transit to:(.*)", RegexOptions.Multiline);
		private static readonly Regex transitLibraryRegex = new Regex("Transit library:(.*)", RegexOptions.Multiline);
		/// <summary>
		/// Splits a long destination for one-line transit slips. Group 1 takes up to 20 characters
		/// greedily, and group 2 must start with a character in the range space through slash,
		/// which includes space, hyphen and slash. The break therefore lands at the last such
		/// character that leaves at most 20 characters before it.
		/// </summary>
		private static readonly Regex transitSplitRegex = new Regex("^(.{1,20})([ -/].*)$");
		private static readonly Regex transitReasonRegex = new Regex("Transit reason:(.*)", RegexOptions.Multiline);
		private static readonly Regex transitUserNameRegex = new Regex("User name: (.*)", RegexOptions.Multiline);
		private static readonly Regex renewalTitleRegex = new Regex("Title:", RegexOptions.Multiline);
		private static readonly Regex paymentBillReasonRegex = new Regex("Bill reason:", RegexOptions.Multiline);
		/// <summary>
		/// The configuration fields below start at the same values that SettingsReset restores.
		/// LoadConfigFile calls SettingsReset first, so any tag that is absent from the file gets
		/// these defaults again on every load or reload.
		/// </summary>
		private static string myPrinter = "";
		private static string myMessageFile1 = "";
		private static string myMessageFile2 = "";
		private static string myAgencyFile = "agencies.xml";
		private static string myPhoneNumber = "";
		private static int myWhiteSpaceTop = 0;
		private static int myWhiteSpaceBottom = 1;
		private static bool myAutoCut = true;
		private static bool myConfigHorizon = true;
		private static SymphonyReceiptPrinter.HoldType myHoldType = HoldType.Slip;
		private static SymphonyReceiptPrinter.HoldDate myHoldDate = HoldDate.Right;
		private static int myHoldDateAdd = 7;
		private static bool myHoldDateYear = false;
		private static bool myHoldPickupBy = false;
		private static bool myHoldCircDate = true;
		private static bool myHoldPatronBarcode = false;
		private static int myHoldPatronBarcodeMask = 0;
		private static bool myHoldEMail = false;
		private static bool myHoldPhone = false;
		private static int myHoldWhiteSpaceBottom = 0;
		private static int myHoldName = 1;
		private static SymphonyReceiptPrinter.HoldNamePosition myHoldNamePosition = HoldNamePosition.Top;
		private static SymphonyReceiptPrinter.LastNameSize myHoldLastNameSize = LastNameSize.Tripl;
		private static SymphonyReceiptPrinter.FirstNameSize myHoldFirstNameSize = FirstNameSize.Doubl;
		private static bool myHoldPhoneLarger = false;
		private static int myHoldCallSlips = 0;
		private static bool myHoldCommentEnhance = false;
		private static bool myHoldPrintUserBarcode = false;
		private static bool myHoldPrintUserBarcodeConditional = false;
		private static bool myHoldWrapper = false;
		private static SymphonyReceiptPrinter.WrapperAlign myHoldWrapperAlign = WrapperAlign.Left;
		private static SymphonyReceiptPrinter.WrapperTextSize myHoldWrapperTextSize = WrapperTextSize.Doubl;
		/// <summary>
		/// Kept as a string because ProcessHold splices it straight into the quantifier of the
		/// wrapper last-name regex. LoadConfigFile converts it through an int, so it holds the text
		/// of an integer.
		/// </summary>
		private static string myHoldWrapperLastName = "4";
		private static bool myHoldWrapperLastNameVertical = false;
		private static SymphonyReceiptPrinter.WrapperSeparator1 myHoldWrapperSeparator1 = WrapperSeparator1.NewLine;
		private static int myHoldWrapperFirstName = 4;
		private static SymphonyReceiptPrinter.WrapperSeparator2 myHoldWrapperSeparator2 = WrapperSeparator2.NewLine;
		private static int myHoldWrapperUserID = 4;
		private static SymphonyReceiptPrinter.WrapperSeparator3 myHoldWrapperSeparator3 = WrapperSeparator3.NewLine;
		private static bool myHoldWrapperLastFourPhone = false;
		private static bool myHoldWrapperHoldUntil = true;
		private static int myHoldWrapperWhiteSpaceTop = 0;
		private static int myHoldWrapperWhiteSpaceBottom = 0;
		private static bool myCheckoutAtEnd = false;
		private static bool myCheckoutPhone = false;
		private static int myCheckoutPatronBarcodeMask = 0;
		private static int myCheckoutDueDates = 0;
		private static SymphonyReceiptPrinter.Separator myCheckoutSeparator = Separator.None;
		private static bool myCheckoutSpace = false;
		private static int myCheckoutWhiteSpaceBottom = 0;
		private static int myCheckoutAmountSaved = 0;
		private static string myCheckoutAmountSaved1 = "";
		private static string myCheckoutAmountSaved2 = "";
		private static bool myCheckinPhone = false;
		private static int myCheckinPatronBarcodeMask = 0;
		private static bool myCheckinOff = false;
		private static int myTransitWhiteSpaceBottom = 0;
		private static int myTransitMiniWhiteSpaceBottom = 0;
		private static bool myTransitSlipEnhance = false;
		private static string myTransitHoldText = "";
		private static string MyTransitLibraryText = "";
		private static int myPaymentSlips = 0;
		private static int myPaymentPatronBarcodeMask = 0;
		private static int myPaymentSlip2X = 0;
		private static int myRenewalSlips = 0;
		/// <summary>
		/// Parsed agency list used by ProcessTransit. When the file fails to load,
		/// myAgenciesDisabled makes transit slips skip the lookup and keep their default route and
		/// destination.
		/// </summary>
		private static XmlDocument myAgencyDocument = new XmlDocument();
		private static bool myAgenciesDisabled = false;
		/// <summary>
		/// Two server instances share one pipe name, so one can accept a new client while the other
		/// is still being read. The slot index is passed as the async state, and pipeOpen tells
		/// pipeCallBack whether that slot is still live. The two parallel arrays are sized from
		/// pipeServer and must stay the same length as it.
		/// </summary>
		private static NamedPipeServerStream[] pipeServer = new NamedPipeServerStream[2];
		private static AsyncCallback pipeAsyncCallBack = new AsyncCallback(pipeCallBack);
		private static bool[] pipeOpen = new bool[pipeServer.GetUpperBound(0) + 1];
		private static IAsyncResult[] myPipeResult = new IAsyncResult[pipeServer.GetUpperBound(0) + 1];
		/// <summary>
		/// Collects load warnings from LoadConfigFile and LoadAgencies. Main and HandleReload show
		/// it in one balloon and then clear it, and FatalError adds it to its message box.
		/// </summary>
		private static string myErrorString = "";
		/// <summary>
		/// Serializes ProcessReceipt calls from pipe callback threads against HandleReload, since
		/// one reads the static settings and the other rewrites them.
		/// </summary>
		private static readonly object receiptLock = new object();
		/// <summary>
		/// Buffer that ProcessCheckoutPrint appends to and sends once it sees the end marker. After
		/// sending, it is reset to epsonInitialize, not to an empty string.
		/// </summary>
		public static string ckoreceipt = "";
		public static long dateprevcko = 1;
		/// <summary>
		/// Values start at 1. ProcessHold maps each one to a size sequence, and only the config
		/// texts normal, double and triple select them.
		/// </summary>
		private enum FirstNameSize
		{
			Normal = 1,
			Doubl = 2,
			Tripl = 3
		}
		private enum HoldDate
		{
			None = 0,
			Left = 1,
			Right = 2,
			Center = 3
		}
		/// <summary>
		/// Flipped is another name for TopFlipped. ProcessHold tests the bit with value 1 to decide
		/// the name order. TopFlipped (1) and BottomFlipped (3) print the first name before the
		/// last name; Top, Bottom and Off do not. Off matches no case in the placement switch, so
		/// no name or date block is added.
		/// </summary>
		private enum HoldNamePosition
		{
			Top = 0,
			TopFlipped = 1,
			Flipped = 1,
			Bottom = 2,
			BottomFlipped = 3,
			Off = 4
		}
		/// <summary>
		/// Slip and Wrapper fix the hold layout for every hold receipt. Named, selected by the
		/// config text "slipheader", lets the first word of each receipt, hold or wrapper, choose
		/// the layout.
		/// </summary>
		private enum HoldType
		{
			Slip = 0,
			Wrapper = 1,
			Named = 2
		}
		private enum LastNameSize
		{
			Normal = 1,
			Doubl = 2,
			Tripl = 3
		}
		private enum Separator
		{
			None = 0,
			Hyphen = 1,
			Asterisk = 2,
			Underscore = 3
		}
		private enum WrapperAlign
		{
			Left = 0,
			Right = 1,
			Center = 2
		}
		private enum WrapperSeparator1
		{
			None = 0,
			NewLine = 1,
			Hyphen = 2
		}
		private enum WrapperSeparator2
		{
			None = 0,
			NewLine = 1,
			Hyphen = 2
		}
		private enum WrapperSeparator3
		{
			None = 0,
			NewLine = 1,
			Hyphen = 2
		}
		/// <summary>
		/// Unlike the name size enums, this one starts at 0. Normal adds no size sequence at all on
		/// a wrapper; the other values map to the double, triple and quadruple sequences.
		/// </summary>
		private enum WrapperTextSize
		{
			Normal = 0,
			Doubl = 1,
			Tripl = 2,
			Quad = 3
		}
		
		/// <summary>
		/// Restores every configurable field to its start value, so a reload does not keep a
		/// setting whose tag was removed from the file. LoadConfigFile relies on this running
		/// before any tag is read.
		/// </summary>
		private static void SettingsReset()
		{
			myPrinter = "";
			myMessageFile1 = "";
			myMessageFile2 = "";
			myAgencyFile = "agencies.xml";
			myPhoneNumber = "";
			myWhiteSpaceTop = 0;
			myWhiteSpaceBottom = 1;
			myAutoCut = true;
			myConfigHorizon = true;
			myHoldType = HoldType.Slip;
			myHoldDate = HoldDate.Right;
			myHoldDateAdd = 7;
			myHoldDateYear = false;
			myHoldPickupBy = false;
			myHoldCircDate = true;
			myHoldPatronBarcode = false;
			myHoldPatronBarcodeMask = 0;
			myHoldEMail = false;
			myHoldPhone = false;
			myHoldWhiteSpaceBottom = 0;
			myHoldName = 1;
			myHoldNamePosition = HoldNamePosition.Top;
			myHoldPhoneLarger = false;
			myHoldCallSlips = 0;
			myHoldLastNameSize = LastNameSize.Tripl;
			myHoldFirstNameSize = FirstNameSize.Doubl;
			myHoldCommentEnhance = false;
			myHoldPrintUserBarcode = false;
			myHoldPrintUserBarcodeConditional = false;
			myCheckoutAtEnd = false;
			myCheckoutPhone = false;
			myCheckoutPatronBarcodeMask = 0;
			myCheckoutDueDates = 0;
			myCheckoutSeparator = Separator.None;
			myCheckoutSpace = false;
			myCheckoutWhiteSpaceBottom = 0;
			myCheckinPhone = false;
			myCheckinPatronBarcodeMask = 0;
			myCheckinOff = false;
			myTransitWhiteSpaceBottom = 0;
			myTransitMiniWhiteSpaceBottom = 0;
			myTransitSlipEnhance = false;
			myTransitHoldText = "";
			MyTransitLibraryText = "";
			myHoldWrapper = false;
			myHoldWrapperLastName = "4";
			myHoldWrapperLastNameVertical = false;
			myHoldWrapperSeparator1 = WrapperSeparator1.NewLine;
			myHoldWrapperFirstName = 4;
			myHoldWrapperSeparator2 = WrapperSeparator2.NewLine;
			myHoldWrapperUserID = 4;
			myHoldWrapperTextSize = WrapperTextSize.Doubl;
			myHoldWrapperHoldUntil = true;
			myHoldWrapperWhiteSpaceTop = 0;
			myHoldWrapperWhiteSpaceBottom = 0;
			myHoldWrapperSeparator3 = WrapperSeparator3.NewLine;
			myHoldWrapperLastFourPhone = false;
			myHoldWrapperAlign = WrapperAlign.Left;
			myRenewalSlips = 0;
			myPaymentSlips = 0;
			myPaymentPatronBarcodeMask = 0;
			myPaymentSlip2X = 0;
		}
		
		[STAThread]
		public static void Main()
		{
			// The menu handlers run on the thread that runs Application.Run. Only HandleReload
			// takes receiptLock, because receipts are formatted on pipe callback threads.
			myContextMenu = new ContextMenu(new MenuItem[]{
				new MenuItem("Reload Configuration", new EventHandler(HandleReload)),
				new MenuItem("Reset Printer", new EventHandler(HandleReset)),
				new MenuItem("-"),
				new MenuItem("Close Symphony Receipt Printer", new EventHandler(HandleExit))
			});
			myNotifyIcon = new NotifyIcon();
			// The icon is read from a resource embedded in this assembly under the given manifest
			// name.
			myNotifyIcon.Icon = new Icon(Assembly.GetExecutingAssembly().GetManifestResourceStream("SymphonyReceiptPrinterEpson.Crystal_printer1.ico"));
			myNotifyIcon.Text = "Symphony Receipt Printer - " + Assembly.GetExecutingAssembly().GetName().Version.ToString();
			myNotifyIcon.ContextMenu = myContextMenu;
			myNotifyIcon.Visible = true;
			
			Console.WriteLine("Symphony Receipt Printer - Version " + Assembly.GetExecutingAssembly().GetName().Version.ToString());
			Console.WriteLine("Debug Information:");
			
			// This only warns. The printer named in the config is checked separately in
			// LoadConfigFile; here a fixed printer name is just tested for existence.
			if (!RawPrinterHelper.ValidPrinter("Symphony Receipt Printer")) myErrorString += "Error: \"Symphony Receipt Printer\" printer not found.\r\nThis program may not function properly without it.\r\n";
			
			// The config must load before the agencies because it sets myAgencyFile. Warnings from
			// both are shown together in one balloon and then cleared. A fatal config error ends
			// the program inside LoadConfigFile instead.
			LoadConfigFile();
			LoadAgencies();
			if (myErrorString.Length > 0)
			{
				myNotifyIcon.ShowBalloonTip(30, "Symphony Receipt Printer", myErrorString.Trim(), ToolTipIcon.Warning);
				myErrorString = string.Empty;
			}
			Console.WriteLine("Opening Pipes");
			int i;
			var loopTo = pipeServer.GetUpperBound(0);
			for (i = 0; i <= loopTo; i++)
			{
				// Each instance is inbound only, byte mode and asynchronous, and the pipe name
				// allows up to 10 instances. The slot index given as the state lets pipeCallBack
				// find which server fired.
				pipeServer[i] = new NamedPipeServerStream("HZReceipt", PipeDirection.In, 10, PipeTransmissionMode.Byte, PipeOptions.Asynchronous);
				myPipeResult[i] = pipeServer[i].BeginWaitForConnection(pipeAsyncCallBack, i);
				pipeOpen[i] = true;
			}
			Console.WriteLine("Beginning Run Loop");
			// Runs the message loop with no main form. It returns only after HandleExit calls
			// Application.Exit; meanwhile, receipts arrive on pipe callback threads.
			Application.Run();
			Console.WriteLine("Run Loop Complete");
			myNotifyIcon.Visible = false;
			myNotifyIcon.Dispose();

			Console.WriteLine("Closing Pipes");
			var loopTo1 = pipeServer.GetUpperBound(0);
			for (i = 0; i <= loopTo1; i++)
			{
				// pipeOpen is cleared before Close so that a callback that still fires for this
				// slot returns at its pipeOpen check instead of ending a wait on a closed stream.
				pipeOpen[i] = false;
				pipeServer[i].Close();
			}
			Console.WriteLine("Done");
		}

		/// <summary>
		/// Ending the message loop lets Main go on to remove the tray icon and close the pipes.
		/// </summary>
		public static void HandleExit(object sender, EventArgs e)
		{
			Application.Exit();
		}

		/// <summary>
		/// Clears the old warnings and reloads the config and the agencies under receiptLock, so no
		/// receipt is formatted with half-loaded settings. A fatal config error ends the program
		/// here just as at startup. The balloon then reports either the new warnings or a
		/// successful reload.
		/// </summary>
		public static void HandleReload(object sender, EventArgs e)
		{
			lock (receiptLock)
			{
				myErrorString = string.Empty;
				LoadConfigFile();
				LoadAgencies();
			}
			if (myErrorString.Length > 0)
			{
				myNotifyIcon.ShowBalloonTip(30, "Symphony Receipt Printer", myErrorString.Trim(), ToolTipIcon.Warning);
				myErrorString = string.Empty;
			}
			else
			{
				myNotifyIcon.ShowBalloonTip(30, "Symphony Receipt Printer", "Configuration Reloaded", ToolTipIcon.Info);
			}
		}
		
		/// <summary>
		/// Sends the initialize sequence alone to the configured printer. It does not take
		/// receiptLock and does not touch the settings.
		/// </summary>
		public static void HandleReset(object sender, EventArgs e)
		{
			RawPrinterHelper.SendStringToPrinter(myPrinter, epsonInitialize);
		}
		
		/// <summary>
		/// Uses the first config file that loads: the path in the first command-line argument, then
		/// settings.xml in the current directory, then settings.xml beside the executable. Each
		/// failure adds a warning and clears intDocumentLoaded, even when a later candidate
		/// succeeds. With no document, or with no usable printer, FatalError ends the program.
		/// Otherwise each known tag overrides the value that SettingsReset set.
		/// </summary>
		private static void LoadConfigFile()
		{
			Console.WriteLine("Start Config Load");
			XmlDocument myDocument = new XmlDocument();
			string myConfigFile = "";
			bool myDocumentLoaded = false;
			XmlNode myNode;
			// Starts true and becomes false on any failed load attempt. It later decides whether a
			// common config may be written back into the local file.
			bool intDocumentLoaded = true;
			
			SettingsReset();
			
			//see if a filename was passed from the command line and try to load it
			if (Environment.GetCommandLineArgs().Length > 1)
			{
				try
				{
					myDocument.Load(Environment.GetCommandLineArgs()[1]);
					myConfigFile = Environment.GetCommandLineArgs()[1];
					myDocumentLoaded = true;
				}
				catch (Exception ex)
				{
					ProjectData.SetProjectError(ex);
					myErrorString += "Failed to load " + Environment.GetCommandLineArgs()[1] + "\r\n";
					Console.WriteLine("Failed to load " + Environment.GetCommandLineArgs()[1]);
					Console.WriteLine("Error: " + ex.Message);
					intDocumentLoaded = false;
					ProjectData.ClearProjectError();
				}
			}
			//try to load the default settings file from the running directory
			if (!myDocumentLoaded)
			{
				try
				{
					myDocument.Load("settings.xml");
					myConfigFile = "settings.xml";
					myDocumentLoaded = true;
				}
				catch (Exception ex)
				{
					ProjectData.SetProjectError(ex);
					myErrorString += "Failed to load settings.xml\r\n";
					Console.WriteLine("Failed to load settings.xml");
					Console.WriteLine("Error: " + ex.Message);
					intDocumentLoaded = false;
					ProjectData.ClearProjectError();
				}
			}
			//try to load the default settings file from the location of the executable when the running directory differs
			if (!myDocumentLoaded & !Environment.CurrentDirectory.Equals(Application.StartupPath))
			{
				// Reached only when nothing has loaded yet and the working directory differs from
				// the executable's, so the same settings.xml is not tried twice.
				try
				{
					myDocument.Load(Application.StartupPath + "\\settings.xml");
					myConfigFile = Application.StartupPath + "\\settings.xml";
					myDocumentLoaded = true;
				}
				catch (Exception ex)
				{
					ProjectData.SetProjectError(ex);
					myErrorString += "Failed to load " + Application.StartupPath + "\\settings.xml\r\n";
					Console.WriteLine("Failed to load " + Application.StartupPath + "\\settings.xml");
					Console.WriteLine("Error: " + ex.Message);
					intDocumentLoaded = false;
					ProjectData.ClearProjectError();
				}
			}
			//if none of this worked end loading
			if (!myDocumentLoaded)
			{
				// FatalError ends the application, so none of the reads below run without a
				// document.
				FatalError("Failed to load configuration file(s).");
			}
			else
			{
				//Printer
				myNode = myDocument.SelectSingleNode("HZReceipt/Printer");
				// The printer name is always taken from the local file. A missing, empty or
				// unknown printer ends the program through FatalError before any other tag is
				// read.
				if (myNode == null)
				{
					Console.WriteLine("FATAL ERROR: Printer not defined in config!");
					FatalError("Need a printer in the configuration file to continue");
				}
				else
				{
					myPrinter = myNode.InnerText.Trim();
					if (myPrinter.Length == 0)
					{
						Console.WriteLine("FATAL ERROR: Printer not defined in config!");
						FatalError("Need a printer in the configuration file to continue");
					}
					if (!RawPrinterHelper.ValidPrinter(myPrinter))
					{
						Console.WriteLine("FATAL ERROR: Printer defined in config not found!");
						Console.WriteLine("Printer from config: " + myPrinter);
						FatalError("Printer Not Found");
					}
				}
				
				//Check for a common configuration file
				myNode = myDocument.SelectSingleNode("HZReceipt/CommonConfig");
				// A CommonConfig tag names a shared file. When that file loads and has an
				// HZReceipt root, it replaces the local document for every setting read below. The
				// printer name read above stays local.
				if (myNode != null)
				{
					//load a common config file if specified
					string commonConfig = myNode.InnerText.Trim();
					if (commonConfig.Length > 0)
					{
						XmlDocument commonDocument = new XmlDocument();
						try
						{
							commonDocument.Load(commonConfig);
							//verify that the common config file uses the proper node
							myNode = commonDocument.SelectSingleNode("HZReceipt");
							// A common file without the HZReceipt root is not used for reading,
							// and the local document stays in myDocument.
							if (myNode != null)
								myDocument = commonDocument;
							//only read the local config file if we could read the common config file
							if (intDocumentLoaded)
							{
								// The write-back below runs only when no earlier load attempt
								// failed. A config found through a fallback path is read but not
								// rewritten.
								string nodeName = "CommonConfig";
								//check and see if the root has a replace property
								myNode = myDocument.SelectSingleNode("HZReceipt/CommonConfig");
								if (myNode != null)
								{
									//unless the replace value is 1, point at the common config file that was just read
									XmlNode myReplaceAttribute = myNode.Attributes.GetNamedItem("replace");
									myNode = myDocument.SelectSingleNode("HZReceipt");
									// A replace attribute of exactly 1 keeps the common file's own
									// CommonConfig value. With any other value, or with no
									// attribute, the node is set to the path just read, so the
									// saved local copy keeps pointing at the same common file.
									if (myReplaceAttribute != null)
									{
										if (!myReplaceAttribute.Value.Trim().Equals("1"))
											insertReplaceValue(ref myDocument, ref myNode, ref nodeName, ref commonConfig);
									}
									else
										insertReplaceValue(ref myDocument, ref myNode, ref nodeName, ref commonConfig);
								}
								else
								{
									//if we haven't read a common config don't check for replace
									myNode = myDocument.SelectSingleNode("HZReceipt");
									// When the document has no CommonConfig node,
									// insertReplaceValue creates one under the root that holds the
									// common path.
									insertReplaceValue(ref myDocument, ref myNode, ref nodeName, ref commonConfig);
								}
								// insert our printer in the common config
								nodeName = "Printer";
								// The local printer name overrides whatever printer the common
								// file names, so the merged copy keeps this machine's printer.
								insertReplaceValue(ref myDocument, ref myNode, ref nodeName, ref myPrinter);
								// update the local copy now that the common configuration was loaded
								try
								{
									// Overwrites the local file that was loaded with the merged
									// document. A failure here only warns, and the settings are
									// still read from the merged document in memory.
									myDocument.Save(myConfigFile);
								}
								catch (Exception ex)
								{
									ProjectData.SetProjectError(ex);
									myErrorString += "Could not update local config file from common config.\r\n";
									Console.WriteLine("Could not update local config file from common config file.");
									Console.WriteLine("Error: " + ex.Message);
									ProjectData.ClearProjectError();
								}
							}
						}
						catch (Exception ex)
						{
							// When the common file cannot be loaded, myDocument has not been
							// replaced, so reading continues from the local file.
							ProjectData.SetProjectError(ex);
							myErrorString += "Could not load common config.\r\nUsing local config.\r\n";
							Console.WriteLine("Could not load common config file.");
							Console.WriteLine("Error: " + ex.Message);
							Console.WriteLine("Resuming read of local config file.");
							ProjectData.ClearProjectError();
						}
					}
				}
				myNode = myDocument.SelectSingleNode("HZReceipt/MessageFile1");
				if (myNode != null) myMessageFile1 = myNode.InnerText.Trim();
				myNode = myDocument.SelectSingleNode("HZReceipt/MessageFile2");
				if (myNode != null) myMessageFile2 = myNode.InnerText.Trim();
				myNode = myDocument.SelectSingleNode("HZReceipt/PhoneNumber");
				if (myNode != null) myPhoneNumber = myNode.InnerText.Trim();
				myNode = myDocument.SelectSingleNode("HZReceipt/WhiteSpaceTop");
				// int.TryParse writes 0 into the field when the text is not a number. A malformed
				// numeric tag therefore turns the setting to 0 instead of keeping its default, and
				// the same holds for every TryParse read below.
				if (myNode != null) int.TryParse(myNode.InnerText, out myWhiteSpaceTop);
				myNode = myDocument.SelectSingleNode("HZReceipt/WhiteSpaceBottom");
				if (myNode != null) int.TryParse(myNode.InnerText, out myWhiteSpaceBottom);
				myNode = myDocument.SelectSingleNode("HZReceipt/AgencyFile");
				if (myNode != null) myAgencyFile = myNode.InnerText.Trim();
				myNode = myDocument.SelectSingleNode("HZReceipt/AutoCut");
				// Flags read as true only for the exact text 1 after trimming. Any other text,
				// including "true", makes them false.
				if (myNode != null) myAutoCut = myNode.InnerText.Trim().Equals("1");
				myNode = myDocument.SelectSingleNode("HZReceipt/HoldSlips/NamePosition");
				if (myNode != null)
				{
					string strHoldNamePosition = myNode.InnerText.Trim().ToLower();
					// Matching is on trimmed, lower-cased text. Any unrecognized value falls back
					// to Top rather than keeping the previous setting.
					if (Operators.CompareString(strHoldNamePosition, "topflipped", false) == 0 | Operators.CompareString(strHoldNamePosition, "flipped", false) == 0)
					{
						myHoldNamePosition = HoldNamePosition.TopFlipped;
					}
					else if (Operators.CompareString(strHoldNamePosition, "bottom", false) == 0)
					{
						myHoldNamePosition = HoldNamePosition.Bottom;
					}
					else if (Operators.CompareString(strHoldNamePosition, "bottomflipped", false) == 0)
					{
						myHoldNamePosition = HoldNamePosition.BottomFlipped;
					}
					else if (Operators.CompareString(strHoldNamePosition, "off", false) == 0)
					{
						myHoldNamePosition = HoldNamePosition.Off;
					}
					else
					{
						myHoldNamePosition = HoldNamePosition.Top;
					}
				}
				myNode = myDocument.SelectSingleNode("HZReceipt/HoldSlips/ShowDate");
				if (myNode != null)
				{
					string strHoldDate = myNode.InnerText.Trim().ToLower();
					// Any text other than left, right or center turns the date off (None).
					if (Operators.CompareString(strHoldDate, "left", false) == 0)
					{
						myHoldDate = HoldDate.Left;
					}
					else if (Operators.CompareString(strHoldDate, "right", false) == 0)
					{
						myHoldDate = HoldDate.Right;
					}
					else if (Operators.CompareString(strHoldDate, "center", false) == 0)
					{
						myHoldDate = HoldDate.Center;
					}
					else
					{
						myHoldDate = HoldDate.None;
					}
				}
				myNode = myDocument.SelectSingleNode("HZReceipt/HoldSlips/LastNameSize");
				if (myNode != null)
				{
					string strHoldLastNameSize = myNode.InnerText.Trim().ToLower();
					// Unrecognized text leaves the size unchanged, unlike NamePosition and
					// ShowDate, which have a fallback value.
					if (Operators.CompareString(strHoldLastNameSize, "normal", false) == 0)
					{
						myHoldLastNameSize = LastNameSize.Normal;
					}
					else if (Operators.CompareString(strHoldLastNameSize, "double", false) == 0)
					{
						myHoldLastNameSize = LastNameSize.Doubl;
					}
					else if (Operators.CompareString(strHoldLastNameSize, "triple", false) == 0)
					{
						myHoldLastNameSize = LastNameSize.Tripl;
					}
				}
				myNode = myDocument.SelectSingleNode("HZReceipt/HoldSlips/FirstNameSize");
				if (myNode != null)
				{
					string strHoldFirstNameSize = myNode.InnerText.Trim().ToLower();
					if (Operators.CompareString(strHoldFirstNameSize, "normal", false) == 0)
					{
						myHoldFirstNameSize = FirstNameSize.Normal;
					}
					else if (Operators.CompareString(strHoldFirstNameSize, "double", false) == 0)
					{
						myHoldFirstNameSize = FirstNameSize.Doubl;
					}
					else if (Operators.CompareString(strHoldFirstNameSize, "triple", false) == 0)
					{
						myHoldFirstNameSize = FirstNameSize.Tripl;
					}
				}
				myNode = myDocument.SelectSingleNode("HZReceipt/HoldSlips/DateAdd");
				// Number of days added to today for the printed pickup date. It applies only when
				// UsePickupBy is off.
				if (myNode != null) int.TryParse(myNode.InnerText, out myHoldDateAdd);
				myNode = myDocument.SelectSingleNode("HZReceipt/HoldSlips/DateYear");
				if (myNode != null) myHoldDateYear = myNode.InnerText.Trim().Equals("1");
				myNode = myDocument.SelectSingleNode("HZReceipt/HoldSlips/UsePickupBy");
				if (myNode != null) myHoldPickupBy = myNode.InnerText.Trim().Equals("1");
				myNode = myDocument.SelectSingleNode("HZReceipt/HoldSlips/ShowOriginalDate");
				if (myNode != null) myHoldCircDate = myNode.InnerText.Trim().Equals("1");
				myNode = myDocument.SelectSingleNode("HZReceipt/HoldSlips/ShowPatronBarcode");
				if (myNode != null) myHoldPatronBarcode = myNode.InnerText.Trim().Equals("1");
				myNode = myDocument.SelectSingleNode("HZReceipt/HoldSlips/MaskPatronBarcode");
				if (myNode != null) int.TryParse(myNode.InnerText, out myHoldPatronBarcodeMask);
				myNode = myDocument.SelectSingleNode("HZReceipt/HoldSlips/ShowEMail");
				if (myNode != null) myHoldEMail = myNode.InnerText.Trim().Equals("1");
				myNode = myDocument.SelectSingleNode("HZReceipt/HoldSlips/ShowPhone");
				if (myNode != null) myHoldPhone = myNode.InnerText.Trim().Equals("1");
				myNode = myDocument.SelectSingleNode("HZReceipt/HoldSlips/PhoneLarger");
				if (myNode != null) myHoldPhoneLarger = myNode.InnerText.Trim().Equals("1");
				myNode = myDocument.SelectSingleNode("HZReceipt/HoldSlips/WhiteSpaceBottom");
				if (myNode != null) int.TryParse(myNode.InnerText, out myHoldWhiteSpaceBottom);
				myNode = myDocument.SelectSingleNode("HZReceipt/HoldSlips/CallSlips");
				if (myNode != null)
				{
					int.TryParse(myNode.InnerText, out myHoldCallSlips);
					// Values outside 0 to 2 are forced back to 0.
					if (myHoldCallSlips < 0 | myHoldCallSlips > 2) myHoldCallSlips = 0;
				}
				myNode = myDocument.SelectSingleNode("HZReceipt/HoldSlips/EnhanceComment");
				if (myNode != null) myHoldCommentEnhance = myNode.InnerText.Trim().Equals("1");
				myNode = myDocument.SelectSingleNode("HZReceipt/HoldSlips/PrintUserBarcode");
				if (myNode != null) myHoldPrintUserBarcode = myNode.InnerText.Trim().Equals("1");
				myNode = myDocument.SelectSingleNode("HZReceipt/HoldSlips/PrintUserBarcodeConditional");
				if (myNode != null) myHoldPrintUserBarcodeConditional = myNode.InnerText.Trim().Equals("1");
				myNode = myDocument.SelectSingleNode("HZReceipt/CheckOutSlips/PrintAtEnd");
				if (myNode != null) myCheckoutAtEnd = myNode.InnerText.Trim().Equals("1");
				myNode = myDocument.SelectSingleNode("HZReceipt/CheckOutSlips/AddPhone");
				if (myNode != null) myCheckoutPhone = myNode.InnerText.Trim().Equals("1");
				myNode = myDocument.SelectSingleNode("HZReceipt/CheckOutSlips/MaskPatronBarcode");
				if (myNode != null) int.TryParse(myNode.InnerText, out myCheckoutPatronBarcodeMask);
				myNode = myDocument.SelectSingleNode("HZReceipt/CheckOutSlips/EnhanceDueDates");
				// ProcessCheckout acts on this value: 0 keeps the due-date line and adds separator
				// lines after it, 1 rewrites it in double size, and 2 rewrites it with emphasis.
				// Any other number leaves due dates untouched.
				if (myNode != null) int.TryParse(myNode.InnerText, out myCheckoutDueDates);
				myNode = myDocument.SelectSingleNode("HZReceipt/CheckOutSlips/Separator");
				if (myNode != null)
				{
					string strCheckoutSeparator = myNode.InnerText.Trim().ToLower();
					// Unrecognized text leaves the previous separator in place.
					if (Operators.CompareString(strCheckoutSeparator, "none", false) == 0)
					{
						myCheckoutSeparator = Separator.None;
					}
					else if (Operators.CompareString(strCheckoutSeparator, "asterisk", false) == 0)
					{
						myCheckoutSeparator = Separator.Asterisk;
					}
					else if (Operators.CompareString(strCheckoutSeparator, "hyphen", false) == 0)
					{
						myCheckoutSeparator = Separator.Hyphen;
					}
					else if (Operators.CompareString(strCheckoutSeparator, "underscore", false) == 0)
					{
						myCheckoutSeparator = Separator.Underscore;
					}
				}
				myNode = myDocument.SelectSingleNode("HZReceipt/CheckOutSlips/Space");
				if (myNode != null)
				{
					// The seeded value is overwritten by TryParse either way, because a failed
					// parse stores 0. Any non-numeric text therefore switches the extra blank line
					// off, and any nonzero number switches it on.
					int spaceValue = (myCheckoutSpace) ? -1 : 0;
					int.TryParse(myNode.InnerText, out spaceValue);
					myCheckoutSpace = spaceValue != 0;
				}
				myNode = myDocument.SelectSingleNode("HZReceipt/CheckOutSlips/WhiteSpaceBottom");
				if (myNode != null) int.TryParse(myNode.InnerText, out myCheckoutWhiteSpaceBottom);
				myNode = myDocument.SelectSingleNode("HZReceipt/CheckInSlips/AddPhone");
				if (myNode != null) myCheckinPhone = myNode.InnerText.Trim().Equals("1");
				myNode = myDocument.SelectSingleNode("HZReceipt/CheckInSlips/MaskPatronBarcode");
				if (myNode != null) int.TryParse(myNode.InnerText, out myCheckinPatronBarcodeMask);
				myNode = myDocument.SelectSingleNode("HZReceipt/CheckInSlips/Disable");
				if (myNode != null) myCheckinOff = myNode.InnerText.Trim().Equals("1");
				myNode = myDocument.SelectSingleNode("HZReceipt/TransitSlips/WhiteSpaceBottom");
				if (myNode != null) int.TryParse(myNode.InnerText, out myTransitWhiteSpaceBottom);
				myNode = myDocument.SelectSingleNode("HZReceipt/TransitSlips/MiniWhiteSpaceBottom");
				if (myNode != null) int.TryParse(myNode.InnerText, out myTransitMiniWhiteSpaceBottom);
				myNode = myDocument.SelectSingleNode("HZReceipt/TransitSlips/EnhanceTransitReason");
				if (myNode != null) myTransitSlipEnhance = myNode.InnerText.Trim().Equals("1");
				myNode = myDocument.SelectSingleNode("HZReceipt/TransitSlips/ReasonHold");
				if (myNode != null) myTransitHoldText = Conversions.ToString(myNode.InnerText.Trim().Equals("1"));
				myNode = myDocument.SelectSingleNode("HZReceipt/TransitSlips/ReasonHold");
				// ReasonHold and ReasonLibrary hold the text that ProcessTransit prints in double
				// size when the transit reason is HOLD or LIBRARY and EnhanceTransitReason is on.
				if (myNode != null) myTransitHoldText = myNode.InnerText.Trim();
				myNode = myDocument.SelectSingleNode("HZReceipt/TransitSlips/ReasonLibrary");
				if (myNode != null) MyTransitLibraryText = myNode.InnerText.Trim();
				myNode = myDocument.SelectSingleNode("HZReceipt/PaymentSlips/Prompt");
				// ProcessPayment prompts when this value is greater than 0.
				if (myNode != null) int.TryParse(myNode.InnerText, out myPaymentSlips);
				myNode = myDocument.SelectSingleNode("HZReceipt/PaymentSlips/MaskUserBarcode");
				if (myNode != null) int.TryParse(myNode.InnerText, out myPaymentPatronBarcodeMask);
				myNode = myDocument.SelectSingleNode("HZReceipt/PaymentSlips/PrintTwice");
				// ProcessReceipt compares this value with exactly 1.
				if (myNode != null) int.TryParse(myNode.InnerText, out myPaymentSlip2X);
				myNode = myDocument.SelectSingleNode("HZReceipt/HoldSlips/MaskUserBarcode");
				// Feeds the same field as HoldSlips/MaskPatronBarcode. Because it is read later,
				// this tag wins when both are present.
				if (myNode != null) int.TryParse(myNode.InnerText, out myHoldPatronBarcodeMask);
				myNode = myDocument.SelectSingleNode("HZReceipt/HoldSlips/Type");
				if (myNode != null)
				{
					// slipheader selects Named, and unknown text falls back to Slip.
					string strHoldType = myNode.InnerText.Trim().ToLower();
					if (Operators.CompareString(strHoldType, "slip", false) == 0)
					{
						myHoldType = HoldType.Slip;
					}
					else if (Operators.CompareString(strHoldType, "wrapper", false) == 0)
					{
						myHoldType = HoldType.Wrapper;
					}
					else if (Operators.CompareString(strHoldType, "slipheader", false) == 0)
					{
						myHoldType = HoldType.Named;
					}
					else
					{
						myHoldType = HoldType.Slip;
					}
				}
				myNode = myDocument.SelectSingleNode("HZReceipt/HoldWrappers/Alignment");
				if (myNode != null)
				{
					string strWrapperAlign = myNode.InnerText.Trim().ToLower();
					if (Operators.CompareString(strWrapperAlign, "left", false) == 0)
					{
						myHoldWrapperAlign = WrapperAlign.Left;
					}
					else if (Operators.CompareString(strWrapperAlign, "right", false) == 0)
					{
						myHoldWrapperAlign = WrapperAlign.Right;
					}
					else if (Operators.CompareString(strWrapperAlign, "center", false) == 0)
					{
						myHoldWrapperAlign = WrapperAlign.Center;
					}
					else
					{
						myHoldWrapperAlign = WrapperAlign.Left;
					}
				}
				myNode = myDocument.SelectSingleNode("HZReceipt/HoldWrappers/UserIDLength");
				if (myNode != null) int.TryParse(myNode.InnerText, out myHoldWrapperUserID);
				myNode = myDocument.SelectSingleNode("HZReceipt/HoldWrappers/LastNameLength");
				if (myNode != null)
				{
					// The stored string is turned into an int only to seed the out variable.
					// TryParse then replaces it, storing 0 on bad text, and the result goes back
					// as the string form that the wrapper regex uses.
					int lastNameLength = Conversions.ToInteger(myHoldWrapperLastName);
					int.TryParse(myNode.InnerText, out lastNameLength);
					myHoldWrapperLastName = Conversions.ToString(lastNameLength);
				}
				myNode = myDocument.SelectSingleNode("HZReceipt/HoldWrappers/LastNameVertical");
				if (myNode != null) myHoldWrapperLastNameVertical = myNode.InnerText.Trim().Equals("1");
				myNode = myDocument.SelectSingleNode("HZReceipt/HoldWrappers/FirstNameLength");
				if (myNode != null) int.TryParse(myNode.InnerText, out myHoldWrapperFirstName);
				myNode = myDocument.SelectSingleNode("HZReceipt/HoldWrappers/Separator1");
				if (myNode != null)
				{
					string strSeparator1 = myNode.InnerText.Trim().ToLower();
					if (Operators.CompareString(strSeparator1, "none", false) == 0)
					{
						myHoldWrapperSeparator1 = WrapperSeparator1.None;
					}
					else if (Operators.CompareString(strSeparator1, "newline", false) == 0)
					{
						myHoldWrapperSeparator1 = WrapperSeparator1.NewLine;
					}
					else if (Operators.CompareString(strSeparator1, "hyphen", false) == 0)
					{
						myHoldWrapperSeparator1 = WrapperSeparator1.Hyphen;
					}
				}
				myNode = myDocument.SelectSingleNode("HZReceipt/HoldWrappers/Separator2");
				if (myNode != null)
				{
					string strSeparator2 = myNode.InnerText.Trim().ToLower();
					if (Operators.CompareString(strSeparator2, "none", false) == 0)
					{
						myHoldWrapperSeparator2 = WrapperSeparator2.None;
					}
					else if (Operators.CompareString(strSeparator2, "newline", false) == 0)
					{
						myHoldWrapperSeparator2 = WrapperSeparator2.NewLine;
					}
					else if (Operators.CompareString(strSeparator2, "hyphen", false) == 0)
					{
						myHoldWrapperSeparator2 = WrapperSeparator2.Hyphen;
					}
				}
				myNode = myDocument.SelectSingleNode("HZReceipt/HoldWrappers/Separator3");
				if (myNode != null)
				{
					string strSeparator3 = myNode.InnerText.Trim().ToLower();
					if (Operators.CompareString(strSeparator3, "none", false) == 0)
					{
						myHoldWrapperSeparator3 = WrapperSeparator3.None;
					}
					else if (Operators.CompareString(strSeparator3, "newline", false) == 0)
					{
						myHoldWrapperSeparator3 = WrapperSeparator3.NewLine;
					}
					else if (Operators.CompareString(strSeparator3, "hyphen", false) == 0)
					{
						myHoldWrapperSeparator3 = WrapperSeparator3.Hyphen;
					}
				}
				myNode = myDocument.SelectSingleNode("HZReceipt/HoldWrappers/LastFourPhone");
				if (myNode != null) myHoldWrapperLastFourPhone = myNode.InnerText.Trim().Equals("1");
				myNode = myDocument.SelectSingleNode("HZReceipt/HoldWrappers/TextSize");
				if (myNode != null)
				{
					string strTextSize = myNode.InnerText.Trim().ToLower();
					if (Operators.CompareString(strTextSize, "normal", false) == 0)
					{
						myHoldWrapperTextSize = WrapperTextSize.Normal;
					}
					else if (Operators.CompareString(strTextSize, "double", false) == 0)
					{
						myHoldWrapperTextSize = WrapperTextSize.Doubl;
					}
					else if (Operators.CompareString(strTextSize, "triple", false) == 0)
					{
						myHoldWrapperTextSize = WrapperTextSize.Tripl;
					}
					else if (Operators.CompareString(strTextSize, "quadruple", false) == 0)
					{
						myHoldWrapperTextSize = WrapperTextSize.Quad;
					}
				}
				myNode = myDocument.SelectSingleNode("HZReceipt/HoldWrappers/WhiteSpaceBottom");
				if (myNode != null) int.TryParse(myNode.InnerText, out myHoldWrapperWhiteSpaceBottom);
				myNode = myDocument.SelectSingleNode("HZReceipt/HoldWrappers/WhiteSpaceTop");
				if (myNode != null) int.TryParse(myNode.InnerText, out myHoldWrapperWhiteSpaceTop);
				myNode = myDocument.SelectSingleNode("HZReceipt/HoldWrappers/DisplayHoldUntil");
				if (myNode != null)
				{
					// As with CheckOutSlips/Space, the seed is overwritten, so only a nonzero
					// number keeps the hold-until line on wrappers.
					int holdUntilValue = (myHoldWrapperHoldUntil) ? -1 : 0;
					int.TryParse(myNode.InnerText, out holdUntilValue);
					myHoldWrapperHoldUntil = holdUntilValue != 0;
				}
				myNode = myDocument.SelectSingleNode("HZReceipt/RenewalSlips/Prompt");
				// ProcessRenewal prompts whenever this value is not 0, so a negative value also
				// turns the prompt on.
				if (myNode != null) int.TryParse(myNode.InnerText, out myRenewalSlips);
			}
			Console.WriteLine("End Config Load");
		}
		
		/// <summary>
		/// Loads myAgencyFile into the shared document. A failure only adds a warning and sets
		/// myAgenciesDisabled, so transit slips still print, using their default values.
		/// </summary>
		private static void LoadAgencies()
		{
			try
			{
				// Load the agencies XML file.
				Console.WriteLine("Start Agency File Load");
				myAgencyDocument.Load(myAgencyFile);
				Console.WriteLine("Agency File Loaded");
				myAgenciesDisabled = false;
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				myErrorString += "Could not load agencies file.\r\nTransit Slip Agency Support Disabled.\r\n";
				Console.WriteLine("Agencies Load Error:");
				Console.WriteLine(ex.Message);
				Console.WriteLine("Transit Slip Agency Support Disabled");
				myAgenciesDisabled = true;
				ProjectData.ClearProjectError();
			}
		}
		
		/// <summary>
		/// Shows a critical message box that includes any collected warnings, then ends the
		/// application through the Visual Basic runtime. Callers never continue after this call.
		/// </summary>
		private static void FatalError(string ErrorString)
		{
			if (myErrorString.Length > 0)
				Interaction.MsgBox("Fatal Error: " + ErrorString + "\r\nCannot continue.\r\nOther Errors:\r\n" + myErrorString.Trim() + "\r\n\r\nRun via debug program for more details.", MsgBoxStyle.Critical, "Symphony Receipt Printer Error");
			else
			{
				Interaction.MsgBox("Fatal Error: " + ErrorString + "\r\nCannot continue.\r\n\r\nRun via debug program for more details.", MsgBoxStyle.Critical, "Symphony Receipt Printer Error");
			}

			ProjectData.EndApp();
		}

		/// <summary>
		/// Handles one incoming receipt and is called under receiptLock. The type word is read from
		/// the raw text before Cleanup runs; the text is then cleaned and routed by type. Every
		/// case of the type switch ends in ProcessPrintandCut, except an empty transit and a
		/// declined payment. The output always begins with epsonInitialize and
		/// epsonLineFeedAmount10.
		/// </summary>
		private static void ProcessReceipt(ref string receipt)
		{
			string newreceipt = epsonInitialize;
			// An empty receipt returns before anything is sent.
			if (receipt.Length == 0)
				return;
			newreceipt = newreceipt + epsonLineFeedAmount10;
			var m = receiptTypeRegex.Match(receipt);
			Console.WriteLine(receipt);
			Cleanup(ref receipt);
			
			if (m.Success)
			{
				// Dispatches on the trimmed, lower-cased first word. An unknown word prints the
				// cleaned text as it is.
				switch (m.Groups[1].ToString().Trim().ToLower())
				{
                    case "hold":
                    case "wrapper":
                        // myHoldWrapper must be set before ProcessHold runs, because ProcessHold
                        // reads it to decide whether to replace the slip with a wrapper label.
                        switch (myHoldType)
                        {
                            case HoldType.Slip:
                                {
                                    myHoldWrapper = false;
                                    break;
                                }
                            case HoldType.Wrapper:
                                {
                                    myHoldWrapper = true;
                                    break;
                                }
                            case HoldType.Named:
                                {
                                    if (Operators.CompareString(m.Groups[1].ToString().Trim().ToLower(), "wrapper", false) == 0)
                                        myHoldWrapper = true;
                                    else
                                    {
                                        myHoldWrapper = false;
                                    }

                                    break;
                                }
                            default:
                                {
                                    myHoldWrapper = false;
                                    break;
                                }
                        }

                        ProcessHold(ref receipt);
                        if (myHoldWrapper)
                        {
                            // Wrapper top and bottom space are clamped to 9, so the feed parameter
                            // is at most 20 * 9 = 180. For example, a WhiteSpaceTop of 2 gives
                            // Chr(40). The clamp is written back into the setting and lasts until
                            // the next reload.
                            if (myHoldWrapperWhiteSpaceTop > 9) myHoldWrapperWhiteSpaceTop = 9;
                            string wt = epsonLineFeedAmount10 + epsonLineFeed + Strings.Chr(20 * myHoldWrapperWhiteSpaceTop) + "\r\n";
                            if (myHoldWrapperWhiteSpaceBottom > 9) myHoldWrapperWhiteSpaceBottom = 9;
                            string wb = epsonLineFeedAmount10 + epsonLineFeed + Strings.Chr(20 * myHoldWrapperWhiteSpaceBottom) + "\r\n";
                            newreceipt = newreceipt + wt + receipt + wb;
                        }
                        else
                        {
                            newreceipt += receipt;
                        }

                        // Plain hold slips use their own bottom space, clamped to 5 (at most
                        // Chr(100)). Nothing is added when it is 0 or less.
                        if (!myHoldWrapper)
                        {
                            if (myHoldWhiteSpaceBottom > 5) myHoldWhiteSpaceBottom = 5;
                            if (myHoldWhiteSpaceBottom > 0) newreceipt = newreceipt + epsonLineFeedAmount10 + epsonLineFeed + Strings.Chr(20 * myHoldWhiteSpaceBottom) + "\r\n";
                        }

                        // The marker tells ProcessPrintandCut to add the trailer and cut. Without
                        // AutoCut no marker is added, and the slip is sent with no trailer.
                        if (myAutoCut) newreceipt += "-->End of Slip<--";
                        ProcessPrintandCut(ref newreceipt);
                        break;
                    case "transit":
                        // An agency of slip type 2 empties the text, and the return below then
                        // sends nothing at all for that transit.
                        ProcessTransit(ref receipt);
                        if (receipt.Length > 0)
                        {
                            ProcessWhiteSpaceTop(ref newreceipt);
                            newreceipt += receipt;
                            if (myAutoCut) newreceipt += "-->End of Slip<--";
                        }
                        else
                        {
                            return;
                        }

                        ProcessPrintandCut(ref newreceipt);
                        break;
                    case "checkout":
                        // Checkout text gets top space but no end marker here. ProcessPrintandCut
                        // adds the trailer and cut only if the incoming text already contains the
                        // marker.
                        ProcessCheckout(ref receipt);
                        ProcessWhiteSpaceTop(ref newreceipt);
                        newreceipt += receipt;
                        ProcessPrintandCut(ref newreceipt);
                        break;
                    // Receipts with no leading word get the checkout rewrites but no top space.
                    case "":
                        ProcessCheckout(ref receipt);
                        newreceipt += receipt;
                        ProcessPrintandCut(ref newreceipt);
                        break;
                    case "renewal":
                        // Renewals also get the checkout rewrites. A declined prompt leaves the
                        // text empty; the header sequences are still sent, but with no marker
                        // there is no trailer or cut.
                        ProcessRenewal(ref receipt);
                        ProcessCheckout(ref receipt);
                        ProcessWhiteSpaceTop(ref newreceipt);
                        newreceipt += receipt;
                        if (receipt.Length > 0)
                            if (myAutoCut) newreceipt += "-->End of Slip<--";
                        ProcessPrintandCut(ref newreceipt);
                        break;
                    case "payment":
                        // A declined payment prompt empties the text, and this case returns
                        // without printing.
                        ProcessPayment(ref receipt);
                        ProcessWhiteSpaceTop(ref newreceipt);
                        if (receipt.Length > 0)
                        {
                            newreceipt += receipt;
                            if (myAutoCut) newreceipt += "-->End of Slip<--";
                            // PrintTwice 1 appends a second copy of the whole built slip, header
                            // included, after a feed; with AutoCut, a cut separates the two
                            // copies. Both copies carry the end marker. ProcessPrintandCut removes
                            // every occurrence and adds one trailer and cut at the end.
                            if (myPaymentSlip2X == 1)
                                if (myAutoCut) newreceipt = newreceipt + epsonLineFeed + "2\r\n" + epsonCutPaper + newreceipt; else
                                {
                                    newreceipt = newreceipt + epsonLineFeed + "\u0014\r\n" + newreceipt;
                                }
                            ProcessPrintandCut(ref newreceipt);
                        }
                        else
                        {
                            return;
                        }

                        break;
                    default:
                        // Unknown types get no top space and no marker of their own.
                        newreceipt += receipt;
                        ProcessPrintandCut(ref newreceipt);
                        break;
                }
			}
			else
			{
				newreceipt += receipt;
			}
		}

		/// <summary>
		/// Adds the shared top space after the header. The value is clamped to 5 and multiplied by
		/// 20 to form the feed parameter, so 3 gives Chr(60). The clamp is stored back into
		/// myWhiteSpaceTop, and 0 or less adds nothing.
		/// </summary>
		private static void ProcessWhiteSpaceTop(ref string newreceipt)
		{
			if (myWhiteSpaceTop > 5) myWhiteSpaceTop = 5;
			if (myWhiteSpaceTop > 0) newreceipt = newreceipt + epsonLineFeedAmount10 + epsonLineFeed + Strings.Chr(20 * myWhiteSpaceTop) + "\r\n";
		}

		/// <summary>
		/// The end marker is a signal inside the text. It is removed wherever it appears, and only
		/// if one was found does the slip get bottom space, blank lines, a final feed and, with
		/// AutoCut, the cut. The bottom space uses the checkout setting for every receipt type and
		/// a factor of 10, so a value of 2 gives Chr(20). The string is sent to myPrinter whether
		/// or not a marker was found.
		/// </summary>
		private static void ProcessPrintandCut(ref string newreceipt)
		{
			Regex x = new Regex("-->End of Slip<--");
			var m = x.Match(newreceipt);
			newreceipt = Regex.Replace(newreceipt, "-->End of Slip<--", "");
			if (m.Success)
			{
				if (myCheckoutWhiteSpaceBottom > 5) myCheckoutWhiteSpaceBottom = 5;
				if (myCheckoutWhiteSpaceBottom > 0) newreceipt = newreceipt + epsonLineFeedAmount10 + epsonLineFeed + Strings.Chr(10 * myCheckoutWhiteSpaceBottom) + "\r\n";
				newreceipt = newreceipt + "\r\n \r\n \r\n" + epsonLineFeed + "\u0014\r\n";
				if (myAutoCut) newreceipt = newreceipt + epsonCutPaper;
			}
			RawPrinterHelper.SendStringToPrinter(myPrinter, newreceipt);
		}

		/// <summary>
		/// Appends each text to ckoreceipt and stamps datecko with the current ticks. Once a text
		/// carries the end marker, the accumulated buffer is sent with a trailer and cut and then
		/// reset to epsonInitialize. Several texts can therefore share one printed slip.
		/// </summary>
		private static void ProcessCheckoutPrint(ref string newreceipt)
		{
			Regex x = new Regex("-->End of Slip<--");
			var m = x.Match(newreceipt);
			newreceipt = Regex.Replace(newreceipt, "-->End of Slip<--", "");
			datecko = DateTime.Now.Ticks;
			if (m.Success)
			{
				ckoreceipt = ckoreceipt + newreceipt;
				ckoreceipt = ckoreceipt + "\r\n \r\n \r\n" + epsonLineFeed + "\u0014\r\n";
				ckoreceipt = ckoreceipt + epsonCutPaper;
				RawPrinterHelper.SendStringToPrinter(myPrinter, ckoreceipt);
				ckoreceipt = epsonInitialize;
			}
		}
		
		/// <summary>
		/// Builds the hold slip in place. It computes the date line, parses the patron name, and
		/// places the name and date according to myHoldNamePosition. It then adds the optional
		/// barcode, e-mail removal and masking. For wrappers, it replaces the whole text with a
		/// compact label built from those parts.
		/// </summary>
		private static void ProcessHold(ref string receipt)
		{
			string holddate = "", title = "", firstName = "", lastName = "", lastNameCode = "";
			switch (myHoldLastNameSize)
			{
				case LastNameSize.Doubl:
					{
						lastNameCode = epsonSizeDouble;
						break;
					}
				case LastNameSize.Tripl:
					{
						lastNameCode = epsonSizeTriple;
						break;
					}
				case LastNameSize.Normal:
					{
						lastNameCode = epsonSizeNormal;
						break;
					}
			}
			switch (myHoldFirstNameSize)
			{
				case FirstNameSize.Doubl:
					{
						myHoldFirstNameCode = epsonSizeDouble;
						break;
					}
				case FirstNameSize.Tripl:
					{
						myHoldFirstNameCode = epsonSizeTriple;
						break;
					}
				case FirstNameSize.Normal:
					{
						myHoldFirstNameCode = epsonSizeNormal;
						break;
					}
			}
			if (myHoldDate != HoldDate.None)
			{
				// Without UsePickupBy, the date is today plus DateAdd days, formatted MM/dd, or
				// MM/dd/yyyy with DateYear.
				if (!myHoldPickupBy)
				{
					System.DateTime pickupDate = DateAndTime.Now;
					if (myHoldDateYear)
					{
						pickupDate = pickupDate.AddDays(myHoldDateAdd);
						holddate = pickupDate.ToString("MM/dd/yyyy");
					}
					else
					{
						pickupDate = pickupDate.AddDays(myHoldDateAdd);
						holddate = pickupDate.ToString("MM/dd");
					}
				}
				else if (myHoldPickupBy)
				{
					// With UsePickupBy, the date is copied from the slip's own "Pickup By:" line.
					// Without DateYear, the last five characters are dropped, which turns
					// MM/dd/yyyy into MM/dd. When the line is missing, the six-space fallback
					// leaves a single space.
					Regex r2 = new Regex("(.*Pickup By:) (.*)");
					Match m2 = r2.Match(receipt);
					string myDate;
					if (m2.Success)
						myDate = m2.Groups[2].ToString().Trim();
					else
					{
						myDate = "      ";
					}
					if (myHoldDateYear)
						holddate = myDate;
					else
					{
						holddate = myDate.Substring(0, myDate.Length - 5);
					}
				}
				// The date is always printed in double size. Left keeps the current alignment;
				// Right and Center wrap the date in alignment codes and then return to left.
				holddate = epsonSizeDouble + holddate + epsonSizeNormal + "\r\n";
				switch (myHoldDate)
				{
					case HoldDate.Right:
						{
							holddate = epsonAlignRight + holddate + epsonAlignLeft;
							break;
						}
					case HoldDate.Center:
						{
							holddate = epsonAlignCenter + holddate + epsonAlignLeft;
							break;
						}
				}
			}
			var m4 = holdTitleRegex.Match(receipt);
			if (m4.Success)
				title = m4.Groups[1].ToString();
			var m3 = holdUserNameRegex.Match(receipt);
			string newname = "";
			if (!m3.Success)
				m3 = holdUserNameNextLineRegex.Match(receipt);
			// When no name line is found, everything from name placement through the wrapper label
			// is skipped, including the barcode, e-mail removal and masking. Only the Main
			// Circulation cleanup at the end still applies.
			if (m3.Success)
			{
				// Group 2 decides the order. The comma form is last name first, and the space form
				// is first name first. Example: "User name: Alpha Beta Gamma" backtracks to the
				// last space, giving first name "Alpha Beta" and last name "Gamma". The next-line
				// fallback has an empty group 2 and gives only an untrimmed last name.
				if (Operators.CompareString(m3.Groups[2].ToString(), ", ", false) == 0)
				{
					lastName = m3.Groups[1].ToString().Trim();
					firstName = m3.Groups[3].ToString().Trim();
				}
				else if (Operators.CompareString(m3.Groups[2].ToString(), " ", false) == 0)
				{
					firstName = m3.Groups[1].ToString().Trim();
					lastName = m3.Groups[3].ToString().Trim();
				}
				else
				{
					firstName = "";
					lastName = m3.Groups[1].ToString();
				}
				// Last names over 11 characters are broken onto two lines: at the first hyphen
				// when it sits at position 1 to 12, otherwise at the first space. Flipped layouts
				// reverse the two parts. Example: "Alphabeta-Gamma" gives "Alphabeta", a line
				// break, then "-Gamma", or "Gamma", a line break, then "-Alphabeta" when flipped.
				// A name with neither character stays on one line.
				if (lastName.Length > 11)
				{
					if ((myHoldNamePosition & HoldNamePosition.TopFlipped) != 0)
					{
						if (lastName.IndexOf("-") > 0 & lastName.IndexOf("-") <= 12)
							lastName = string.Join("\r\n-", lastName.Split("-".ToCharArray(), 2).Reverse());
						else
						{
							lastName = string.Join("\r\n", lastName.Split(" ".ToCharArray(), 2).Reverse());
						}
					}
					else
					{
						if (lastName.IndexOf("-") > 0 & lastName.IndexOf("-") <= 12)
							lastName = string.Join("\r\n-", lastName.Split("-".ToCharArray(), 2));
						else
						{
							lastName = string.Join("\r\n", lastName.Split(" ".ToCharArray(), 2));
						}
					}
				}
				// Flipped layouts print the first name, then the last name. Each part is preceded
				// by its size sequence, and normal size is restored at the end.
				if ((myHoldNamePosition & HoldNamePosition.TopFlipped) != 0)
					newname = myHoldFirstNameCode + firstName + "\r\n" + lastNameCode + lastName + epsonSizeNormal;
				else
				{
					newname = lastNameCode + lastName + "\r\n" + myHoldFirstNameCode + firstName + epsonSizeNormal;
				}
				// Top puts the date, then the name, above the slip, and TopFlipped does the same
				// inside invert on and off. Bottom and BottomFlipped append the name after the
				// slip, with the feed sequence and a parameter of 1 before the date. Off matches
				// no case, so the text gets no name or date.
				switch (myHoldNamePosition)
				{
					case HoldNamePosition.Top:
						{
							if (newname.Length > 0 | holddate.Length > 0)
								newname +="\r\n\r\n";
							receipt = holddate + newname + receipt;
							break;
						}
					case HoldNamePosition.TopFlipped:
						{
							if (newname.Length > 0 | holddate.Length > 0)
								newname += "\r\n\r\n";
							receipt = epsonInvertOn + holddate + newname + epsonInvertOff + receipt;
							break;
						}
					case HoldNamePosition.Bottom:
						{
							if (newname.Length > 0 | holddate.Length > 0)
								newname = "\r\n\r\n" + newname;
							receipt = receipt + newname + epsonLineFeed + (char)1 + holddate;
							break;
						}
					case HoldNamePosition.BottomFlipped:
						{
							if (newname.Length > 0 | holddate.Length > 0)
								newname = "\r\n\r\n" + newname;
							receipt = receipt + "\r\n" + epsonInvertOn + newname + epsonLineFeed + (char)1 + holddate + epsonInvertOff;
							break;
						}
				}
				// The user ID is read after the name is placed but before masking, so the barcode
				// and the wrapper's user ID both use the full, unmasked value. Without a "User ID"
				// line it is empty.
				Regex r3 = new Regex("(.*User ID) (.*)");
				Match m3b = r3.Match(receipt);
				string userid = m3b.Groups[2].ToString().Trim();
				bool printUserBarcode = myHoldPrintUserBarcode;
				// In conditional mode, the barcode prints only when the slip contains the -->User
				// Barcode<-- marker. The marker itself is always removed afterwards.
				if (myHoldPrintUserBarcodeConditional & printUserBarcode)
				{
					Regex r4 = new Regex("-->User Barcode<--");
				    Match m4a = r4.Match(receipt);
					if (m4a.Success)
						printUserBarcode = true;
					else
					{
						printUserBarcode = false;
					}
				}
				if (printUserBarcode)
				{
					// The barcode data is the user ID preceded by one character holding its
					// length; for example, a 14-digit ID gets Chr(14). The barcode is centered and
					// placed above everything built so far.
					string barcodeData = epsonAlignCenter + epsonBarcodeHeight + epsonBarcodeWidth + epsonBarcodePrint + Strings.Chr(userid.Length) + userid + "\r\n";
					receipt = barcodeData + receipt;
				}
				receipt = Regex.Replace(receipt, "-->User Barcode<--", "");
				if (!myHoldEMail) receipt = Regex.Replace(receipt, "^E-mail:.*\\n", "", RegexOptions.Multiline);
				if (myHoldPatronBarcodeMask > 0)
				{
					if (myHoldPatronBarcodeMask > 14) myHoldPatronBarcodeMask = 14;
					// Keeps the last N digits on the "User ID " line and replaces whatever comes
					// before them with 14 - N asterisks, whatever the ID's real length. Example
					// with N = 4: "User ID 21234000567890" becomes "User ID ", ten asterisks, then
					// "7890". N is clamped to 14 and stored back into the setting.
					receipt = Regex.Replace(receipt, "^(.*User ID ).*(\\d{" + myHoldPatronBarcodeMask.ToString() + "}[^0-9]*)$", "$1" + new string('*',14 - myHoldPatronBarcodeMask) + "$2", RegexOptions.Multiline);
				}
				if (myHoldPhoneLarger) receipt = Regex.Replace(receipt, "^Phone number: (.*)", epsonSizeDouble + "$1" + epsonSizeNormal, RegexOptions.Multiline);
				// Drops a line that starts with the epsonAlignCenter sequence followed by a time
				// stamp of the form dd/dd/dd  dd:dd plus AM or PM. Cleanup produces that prefix
				// from an indented line.
				if (!myHoldCircDate) receipt = Regex.Replace(receipt, "^\u001Ba\u0001\\d\\d/\\d\\d/\\d\\d  \\d\\d:\\d\\d[AP]M.*\\n", "", RegexOptions.Multiline);
				if (myHoldCommentEnhance)
				{
					Match m5 = holdCommentRegex.Match(receipt);
					string myComment = "";
					if (m5.Success)
						myComment = m5.Groups[1].ToString().Trim();
					// The comment text is copied to the very top of the slip, followed by normal
					// size and left alignment. The original Comment line stays in the body.
					receipt = "" + myComment + epsonSizeNormal + epsonAlignLeft + "\r\n" + receipt;
				}
				// Wrappers discard the formatted slip and print a compact label assembled from
				// parts already collected: hold date, last name, first name, user ID, phone
				// digits, title, comment and the Pickup By line.
				if (myHoldWrapper)
				{
					string wLName, wFName, wUserID;
					string wLPhone = "";
					string wHUntil, wAlign;
					string wTSize;
					string comment = "";
					switch (myHoldWrapperAlign)
					{
						case WrapperAlign.Left:
							{
								wAlign = epsonAlignLeft;
								break;
							}
						case WrapperAlign.Right:
							{
								wAlign = epsonAlignRight;
								break;
							}
						case WrapperAlign.Center:
							{
								wAlign = epsonAlignCenter;
								break;
							}
						default:
							{
								wAlign = epsonAlignLeft;
								break;
							}
					}
					string wSep1, wSep2, wSep3;
					// A length of 0 or less leaves out the last name. Otherwise up to that many
					// leading word characters are kept, so with 4 the last name "Gamma" becomes
					// "Gamm". A long name that was split above contributes only its first line,
					// because \w stops at the line break.
					if (Conversions.ToDouble(myHoldWrapperLastName) > 0)
					{
						Regex r5 = new Regex("(^\\w{1," + myHoldWrapperLastName + "})");
						Match m5 = r5.Match(lastName);
						wLName = m5.Groups[0].ToString().Trim();
						// Vertical mode puts each letter on its own line, with a line break before
						// each one.
						if (myHoldWrapperLastNameVertical)
						{
							// vertical: split it up into letters and insert carriage returns.
							StringBuilder sb1 = new StringBuilder();
							foreach (var letter in wLName)
								sb1.Append("\r\n" + letter);
							wLName = sb1.ToString();
						}
					}
					else
					{
						wLName = "";
					}
					if (myHoldWrapperFirstName > 0)
					{
						Regex r6 = new Regex("(^\\w{1," + myHoldWrapperFirstName + "})");
						Match m6 = r6.Match(firstName);
						wFName = m6.Groups[0].ToString().Trim();
					}
					else
					{
						wFName = "";
					}
					// Takes up to N trailing digits of the unmasked user ID; for example, N = 4
					// applied to "21234000567890" gives "7890".
					if (myHoldWrapperUserID > 0)
					{
						var myuser = m3b.Groups[2].ToString().Trim();
						Regex r7 = new Regex("(\\d{1," + myHoldWrapperUserID + "})$");
						Match m7 = r7.Match(myuser);
						wUserID = m7.Groups[1].ToString().Trim();
					}
					else
					{
						wUserID = "";
					}
					// Uses the whole matched line, including the "Pickup By:" label, not just the
					// date.
					if (myHoldWrapperHoldUntil)
					{
						Regex r8 = new Regex("(.*Pickup By:) (.*)");
						Match m8 = r8.Match(receipt);
						wHUntil = m8.Groups[0].ToString().Trim();
					}
					else
					{
						wHUntil = "";
					}
					// Takes the last four characters of the phone line, whatever they are. A line
					// shorter than four characters, or no line at all, gives nothing.
					if (myHoldWrapperLastFourPhone)
					{
						Regex r9 = new Regex("(.*Phone number:) (.*)");
						Match m9 = r9.Match(receipt);
						string phoneLine = m9.Groups[0].ToString().Trim();
						if (phoneLine.Length < 4)
							wLPhone = "";
						else
						{
							wLPhone = phoneLine.Substring(phoneLine.Length - 4);
						}
					}
					wSep1 = "";
					wSep2 = "";
					wSep3 = "";
					wTSize = "";
					// Each separator setting places a line break, a hyphen or nothing between last
					// name and first name, first name and user ID, and user ID and phone.
					if (myHoldWrapperSeparator1 != WrapperSeparator1.None)
					{
						switch (myHoldWrapperSeparator1)
						{
							case WrapperSeparator1.NewLine:
								{
									wSep1 = "\r\n";
									break;
								}
							case WrapperSeparator1.Hyphen:
								{
									wSep1 = "-";
									break;
								}
							case WrapperSeparator1.None:
								{
									wSep1 = "";
									break;
								}
						}
					}
					if (myHoldWrapperSeparator2 != WrapperSeparator2.None)
					{
						switch (myHoldWrapperSeparator2)
						{
							case WrapperSeparator2.NewLine:
								{
									wSep2 = "\r\n";
									break;
								}
							case WrapperSeparator2.Hyphen:
								{
									wSep2 = "-";
									break;
								}
							case WrapperSeparator2.None:
								{
									wSep2 = "";
									break;
								}
						}
					}
					if (myHoldWrapperSeparator3 != WrapperSeparator3.None)
					{
						switch (myHoldWrapperSeparator3)
						{
							case WrapperSeparator3.NewLine:
								{
									wSep3 = "\r\n";
									break;
								}
							case WrapperSeparator3.Hyphen:
								{
									wSep3 = "-";
									break;
								}
							case WrapperSeparator3.None:
								{
									wSep3 = "";
									break;
								}
						}
					}
					// Normal leaves wTSize empty, so the label prints at whatever size is current.
					if (myHoldWrapperTextSize != WrapperTextSize.Normal)
					{
						switch (myHoldWrapperTextSize)
						{
							case WrapperTextSize.Normal:
								{
									wTSize = epsonSizeNormal;
									break;
								}
							case WrapperTextSize.Doubl:
								{
									wTSize = epsonSizeDouble;
									break;
								}
							case WrapperTextSize.Tripl:
								{
									wTSize = epsonSizeTriple;
									break;
								}
							case WrapperTextSize.Quad:
								{
									wTSize = epsonSizeQuadruple;
									break;
								}
						}
					}
					Match m10 = holdCommentRegex.Match(receipt);
					if (m10.Success)
						comment = m10.Groups[1].ToString().Trim();
					// The date keeps its own alignment codes and comes before the label's
					// alignment. The title follows the phone digits with no separator, and the
					// label ends by returning to left alignment.
					receipt = holddate + wAlign + wTSize + wLName + wSep1 + wFName + wSep2 + wUserID + wSep3 + wLPhone + "" + title + "\r\n" + comment + epsonSizeNormal + "\r\n" + wHUntil + epsonAlignLeft;
				}
			}
			// Removes a "Main Circulation" label, optionally followed by a space and x, 1, 2 or 3,
			// up to and including its comma. Wrappers skip this step because their text was
			// rebuilt above.
			if (!myHoldWrapper)
				receipt = Regex.Replace(receipt, "Main Circulation( [x123])?,", "");
		}
		
		/// <summary>
		/// Reads the destination and source from the slip, then looks up an agency whose Name
		/// equals the destination exactly. The agency's SlipType picks the layout: 2 suppresses the
		/// slip, and 1 prints only the destination. Other values print route, destination and
		/// branch in large type above the original text; types 3 and 4 also drop the user name
		/// line.
		/// </summary>
		private static void ProcessTransit(ref string receipt)
		{
			int slipType = 0;
			// Defaults used when no agency matches or agencies are disabled: the destination is
			// Unknown and the route is a line of underscores.
			string transitTo = "Unknown", transitFrom = "Unknown", ItemColor = "______", branchN = string.Empty;
			Match m = transitToRegex.Match(receipt);
			if (m.Success)
				transitTo = m.Groups[1].ToString().Trim();
			m = transitLibraryRegex.Match(receipt);
			if (m.Success)
				transitFrom = m.Groups[1].ToString().Trim();
			if (!myAgenciesDisabled)
			{
				XmlNode agencyNode = null;
				// An agency may list several Name elements, and the first agency with any matching
				// one is used.
				foreach (XmlNode candidate in myAgencyDocument.SelectNodes("Agencies/Agency"))
				{
					foreach (XmlNode nameNode in candidate.SelectNodes("Name"))
					{
						if (nameNode.InnerText == transitTo) agencyNode = candidate;
					}
					if (agencyNode != null) break;
				}
				if (agencyNode != null)
				{
					XmlNode node;
					node = agencyNode.SelectSingleNode("SlipType");
					if (node != null) int.TryParse(node.InnerText, out slipType);
					if (slipType == 2)
					{
						receipt = "";
						return;
					}
					// Route, To and Branch are read only for slip types other than 1, so the
					// one-line slip shows the destination as it appeared on the receipt.
					if (slipType != 1)
					{
						node = agencyNode.SelectSingleNode("Route");
						if (node != null) ItemColor = node.InnerText;
						node = agencyNode.SelectSingleNode("To");
						if (node != null) transitTo = node.InnerText;
						node = agencyNode.SelectSingleNode("Branch");
						if (node != null) branchN = node.InnerText;
					}
				}
			}
			string xSlip = "";
			// The one-line slip replaces the whole text. A destination over 20 characters is split
			// into two lines by transitSplitRegex; for example, "Central Library Annex Branch"
			// gives "Central Library" and " Annex Branch". If no split point is found, the
			// original text is kept unchanged.
			if (slipType == 1)
			{
				if (transitTo.Length > 20)
				{
					Match m2 = transitSplitRegex.Match(transitTo);
					if (m2.Success)
					{
						if (myAutoCut)
							receipt = "" + m2.Groups[1].ToString() + "\r\n" + m2.Groups[2].ToString() + "\r\n" + epsonAlignLeft + epsonSizeNormal + "-->End of Slip<--";
						else
						{
							receipt = "" + m2.Groups[1].ToString() + "\r\n" + m2.Groups[2].ToString() + "\r\n" + epsonAlignLeft + epsonSizeNormal;
						}
					}
				}
				else
				{
					if (myAutoCut) receipt = "" + transitTo + "\r\n" + epsonAlignLeft + epsonSizeNormal + "-->End of Slip<--"; else
					{
						receipt = "" + transitTo + "\r\n" + epsonAlignLeft + epsonSizeNormal;
					}
				}
				// One-line slips use their own bottom space, clamped to 5 and written back; a
				// value of 2 gives Chr(40).
				if (myTransitMiniWhiteSpaceBottom > 5) myTransitMiniWhiteSpaceBottom = 5;
				if (myTransitMiniWhiteSpaceBottom > 0) receipt = receipt + epsonLineFeedAmount10 + epsonLineFeed + Strings.Chr(20 * myTransitMiniWhiteSpaceBottom) + "\r\n";
			}
			else
			{
				if (slipType == 4)
				{
					// Slip type 4 prints the patron name in double size at the top and removes the
					// "User name" line from the body. A missing line gives an empty name.
					Match m3 = transitUserNameRegex.Match(receipt);
					string username = "";
					username = m3.Groups[1].ToString().Trim();
					string usernamePrint = epsonSizeDouble + username + epsonSizeNormal + "\r\n";
					receipt = Regex.Replace(receipt, "User name:.*", "");
					xSlip += usernamePrint;
				}
				// The route is printed in the largest size and the destination in double size, and
				// the branch in normal size. All three are centered, and alignment then returns to
				// left.
				xSlip = xSlip + epsonAlignCenter + epsonSizeSextuple + ItemColor + "\r\n";
				xSlip = xSlip + epsonSizeDouble + transitTo + "\r\n";
				xSlip = xSlip + epsonSizeNormal + branchN + "\r\n" + epsonAlignLeft;
				if (slipType == 3) receipt = Regex.Replace(receipt, "User name:.*", "");
				// The transit reason must be exactly HOLD or LIBRARY, matched case-sensitively, to
				// add the configured text. Other reasons add nothing.
				if (myTransitSlipEnhance)
				{
					Match m4 = transitReasonRegex.Match(receipt);
					string reason = "";
					reason = m4.Groups[1].ToString().Trim();
					if (Operators.CompareString(reason, "HOLD", false) == 0)
						xSlip = xSlip + epsonSizeDouble + myTransitHoldText + epsonSizeNormal + "\r\n";
					else if (Operators.CompareString(reason, "LIBRARY", false) == 0)
						xSlip = xSlip + epsonSizeDouble + MyTransitLibraryText + epsonSizeNormal + "\r\n";
				}
				receipt = xSlip + receipt;
				// The same clamp to 5 and factor of 20 as the other bottom spaces; the clamp is
				// written back into the setting.
				if (myTransitWhiteSpaceBottom > 5) myTransitWhiteSpaceBottom = 5;
				if (myTransitWhiteSpaceBottom > 0) receipt = receipt + epsonLineFeedAmount10 + epsonLineFeed + Strings.Chr(20 * myTransitWhiteSpaceBottom) + "\r\n";
			}
		}

		/// <summary>
		/// When renewal prompting is on and the text has at least one "Title:" line, asks whether
		/// to print; No empties the text. The dialog is system-modal and runs while the caller
		/// holds receiptLock, so other receipts and a reload wait for the answer.
		/// </summary>
		private static void ProcessRenewal(ref string receipt)
		{
			if (myRenewalSlips != 0)
			{
				int i = renewalTitleRegex.Matches(receipt).Count;
				if (i > 0)
				{
					if (Interaction.MsgBox("Do you want to print a Renewal Receipt?", MsgBoxStyle.DefaultButton2 | MsgBoxStyle.Critical | MsgBoxStyle.Question | MsgBoxStyle.YesNo | MsgBoxStyle.SystemModal, "Symphony Receipt Printer") == MsgBoxResult.No)
					{
						receipt = "";
					}
				}
			}
		}

		/// <summary>
		/// Fills the message placeholders, masks the user ID and rewrites the due-date lines. It is
		/// also used for renewals and for receipts with no type word. The message files are read on
		/// every call, so edited messages print without a reload.
		/// </summary>
		private static void ProcessCheckout(ref string receipt)
		{
			receipt = Regex.Replace(receipt, "-->Message1<--", Message1());
			receipt = Regex.Replace(receipt, "-->Message2<--", Message2());
			myCheckoutAmountSaved1 = "You saved";
			myCheckoutAmountSaved2 = "by using the library today.";
			string separator = "";
			string space = "";
			if (myCheckoutSpace) space = "\r\n \r\n";
			// Separator lines are 34 characters long. With the Space option, each due-date block
			// also gets a line holding a single space after the separator.
			switch (myCheckoutSeparator)
			{
				case Separator.Asterisk:
					{
						separator = "**********************************";
						break;
					}
				case Separator.Hyphen:
					{
						separator = "----------------------------------";
						break;
					}
				case Separator.Underscore:
					{
						separator = "__________________________________";
						break;
					}
				default:
					{
						separator = "";
						break;
					}
			}
			if (myCheckoutPatronBarcodeMask > 0)
			{
				if (myCheckoutPatronBarcodeMask > 14) myCheckoutPatronBarcodeMask = 14;
				// Same masking as on hold slips, but anchored on "User ID: " with a colon. N is
				// clamped to 14 and stored back into the setting.
				receipt = Regex.Replace(receipt, "^(.*User ID: ).*(\\d{" + myCheckoutPatronBarcodeMask.ToString() + "}[^0-9]*)$", "$1" + new string('*',14 - myCheckoutPatronBarcodeMask) + "$2", RegexOptions.Multiline);
			}
			// Mode 0 keeps the due-date line and appends the separator, the optional space line
			// and a line break. Mode 1 rewrites "Date due: " followed by a d/d/dddd date as a
			// double-size "Due:" line, dropping any text after the date. A second pattern does the
			// same for an all-capital word in place of a date.
			if (myCheckoutDueDates == 0)
				receipt = Regex.Replace(receipt, "Date due: (.*)", "$0\r\n" + separator + space + "\r\n", RegexOptions.Multiline);
			else if (myCheckoutDueDates == 1)
			{
                receipt = Regex.Replace(receipt, "Date due: (\\d*/\\d*/\\d\\d\\d\\d)(.*)", epsonSizeDouble + "Due: $1" + epsonSizeNormal + "\r\n" + separator + space + "\r\n", RegexOptions.Multiline);
                receipt = Regex.Replace(receipt, "Date due: ([A-Z]*)", epsonSizeDouble + "Due: $1" + epsonSizeNormal + "\r\n" + separator + space + "\r\n", RegexOptions.Multiline);
                receipt = Regex.Replace(receipt, "Date due: (\\d*/\\d*/\\d\\d\\d\\d)", epsonSizeDouble + "Due: $1" + epsonSizeNormal + "\r\n" + separator + space + "\r\n", RegexOptions.Multiline);
			}
			else if (myCheckoutDueDates == 2)
			{
                // Mode 2 handles the date and capital-word forms the same way as mode 1, using
                // emphasis on and off in place of double size.
                receipt = Regex.Replace(receipt, "Date due: (\\d*/\\d*/\\d\\d\\d\\d)(.*)", epsonEmphasisOn + "Due: $1" + epsonEmphasisOff + "\r\n" + separator + space + "\r\n", RegexOptions.Multiline);
                receipt = Regex.Replace(receipt, "Date due: ([A-Z]*)", epsonEmphasisOn + "Due: $1" + epsonEmphasisOff + "\r\n" + separator + space + "\r\n", RegexOptions.Multiline);
                receipt = Regex.Replace(receipt, "Date due: (\\d*/\\d*/\\d\\d\\d\\d)", epsonSizeDouble + "Due: $1" + epsonSizeNormal + "\r\n" + separator + space + "\r\n", RegexOptions.Multiline);
			}
		}

		/// <summary>
		/// With prompting on, a text that contains "Bill reason:" asks whether to print, and No
		/// empties it so that ProcessReceipt sends nothing. The user ID mask then keeps the last N
		/// digits after "User ID: " and pads the front with 14 - N asterisks. N is clamped to 14
		/// and stored back.
		/// </summary>
		private static void ProcessPayment(ref string receipt)
		{
			if (myPaymentSlips > 0)
			{
				int i = paymentBillReasonRegex.Matches(receipt).Count;
				if (i > 0)
				{
					if (Interaction.MsgBox("Do you want to print a Payment Receipt?", MsgBoxStyle.DefaultButton2 | MsgBoxStyle.Critical | MsgBoxStyle.Question | MsgBoxStyle.YesNo | MsgBoxStyle.SystemModal, "Symphony Receipt Printer") == MsgBoxResult.No)
					{
						receipt = "";
						return;
					}
				}
			}
			if (myPaymentPatronBarcodeMask > 0)
			{
				if (myPaymentPatronBarcodeMask > 14) myPaymentPatronBarcodeMask = 14;
				receipt = Regex.Replace(receipt, "^(.*User ID: ).*(\\d{" + myPaymentPatronBarcodeMask.ToString() + "}[^0-9]*)$", "$1" + new string('*', 14 - myPaymentPatronBarcodeMask) + "$2", RegexOptions.Multiline);
			}
		}

        /// <summary>
        /// Returns the contents of myMessageFile1, framed by centered lines of asterisks with two
        /// leading line breaks. It returns an empty string when no file is set, the file is empty
        /// or reading fails. ProcessCheckout puts the result in place of the --&gt;Message1&lt;--
        /// placeholder.
        /// </summary>
        private static string Message1 ()
        {
            string msg1 = "";
            if (myMessageFile1.Length == 0)
                msg1 = "";
            else
            {
                try
                {
                    string message = File.ReadAllText(myMessageFile1);
                    if (message.Length > 0)
                        message = "\r\n \r\n" + epsonAlignCenter + "************************************\r\n" + message + "\r\n************************************\r\n" + epsonAlignLeft;
                    msg1 = message;
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    Console.WriteLine("Could not open/read top message file: " + myMessageFile1);
                    Console.WriteLine("Error:" + ex.Message);
                    msg1 = "";
                    ProjectData.ClearProjectError();
                }
            }

            return msg1;
        }
        
        /// <summary>
        /// Works like Message1, but for myMessageFile2 and the --&gt;Message2&lt;-- placeholder.
        /// </summary>
        private static string Message2 ()
        {
            string msg2 = "";
            if (myMessageFile2.Length == 0)
                msg2 = "";
            else
            {
                try
                {
                    string message = File.ReadAllText(myMessageFile2);
                    if (message.Length > 0)
                        message = "\r\n \r\n" + epsonAlignCenter + "************************************\r\n" + message + "\r\n************************************\r\n" + epsonAlignLeft;
                    msg2 = message;
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    Console.WriteLine("Could not open/read bottom message file: " + myMessageFile2);
                    Console.WriteLine("Error:" + ex.Message);
                    msg2 = "";
                    ProjectData.ClearProjectError();
                }
            }

            return msg2;

        }

		// Reformatting and cleanup of the receipt.
		private static void Cleanup(ref string receipt)
		{
			// Form feeds are dropped.
			receipt = receipt.Replace("\u000C", "");

			// A carriage return not followed by a line feed gets one, so "A\rB" becomes "A\r\nB"
			// and the line-based patterns below see separate lines.
			receipt = Regex.Replace(receipt, "\r([^\n])", "\r\n$1");

			// A line indented by 50 or more spaces, optionally after the epsonAlignLeft sequence,
			// is reprinted right-aligned and followed by a switch back to left. This must run
			// before the 10-space rule, which would otherwise claim these lines as centered.
			receipt = Regex.Replace(receipt, "^(?:\u001Ba\0)? {50,}([^ ].*)\\n", "\u001Ba\u0002$1\r\n\u001Ba\0", RegexOptions.Multiline);

			// Ten or more leading spaces, on a line the previous rule did not take, mark a
			// centered line, wrapped the same way with epsonAlignCenter.
			receipt = Regex.Replace(receipt, "^(?:\u001Ba\0)? {10,}([^ ].*)\\n", "\u001Ba\u0001$1\r\n\u001Ba\0", RegexOptions.Multiline);

			// Where a line now starts with left immediately followed by right or center, with the
			// left coming from the previous line's wrap, the redundant left sequence is dropped.
			receipt = Regex.Replace(receipt, "^\u001Ba\0(\u001Ba\u0002|\u001Ba\u0001)", "$1", RegexOptions.Multiline);

			// Trims spaces at both ends of each line while keeping any leading alignment sequence.
			receipt = Regex.Replace(receipt, "^(\u001Ba\0|\u001Ba\u0001|\u001Ba\u0002)? *(.*?) *$", "$1$2", RegexOptions.Multiline);

			// A line of three digits directly above a line starting with "CALL NO" is removed, and
			// then the whole text is trimmed.
			receipt = Regex.Replace(receipt, "^(\u001Ba\0)? *\\d{3}\r\nCALL NO", "CALL NO", RegexOptions.Multiline).Trim();

			// Empty lines, and lines holding only the epsonAlignLeft sequence, get a single space
			// appended.
			receipt = Regex.Replace(receipt, "^(\u001Ba\0)?$", "$0 ", RegexOptions.Multiline);
		}


		// Inserts an xmlnode or changes its value, depending on the value of replaceNode

		private static void insertReplaceValue(ref XmlDocument xmlDoc, ref XmlNode parentNode, ref string nodeName, [Optional, DefaultParameterValue(null)] ref string value)
		{
			// Looks up nodeName as a child path under parentNode. A missing node is created in
			// xmlDoc and appended, and its text is set only when value is not null. The ref
			// parameters are never reassigned, so callers see no change to their variables.
			XmlNode node = parentNode.SelectSingleNode(nodeName);
			if (node == null)
			{
				node = xmlDoc.CreateElement(nodeName);
				if (value != null) node.InnerText = value;
				parentNode.AppendChild(node);
			}
			else if (value != null) node.InnerText = value;
		}

		private static void pipeCallBack(IAsyncResult result)
		{
			// Runs on a thread-pool thread when a client connects to one slot. A slot already
			// marked closed returns without ending the wait. The whole message is read, the slot
			// is disconnected and re-armed, and the text is processed under receiptLock only if it
			// holds more than whitespace.
			int i;
			string myReceiptText = string.Empty;
			StreamReader reader;
			var loopTo = pipeServer.GetUpperBound(0);
			for (i = 0; i <= loopTo; i++)
			{
				// Equals compares the boxed int state with i, and the loop stops at the slot that
				// started this wait.
				if (Equals(result.AsyncState, i))
				{
					break;
				}
			}
			if (!pipeOpen[i]) return;
			pipeServer[i].EndWaitForConnection(result);
			reader = new StreamReader(pipeServer[i]);
			// ReadToEnd returns only when the client closes its end, so one connection carries
			// exactly one receipt.
			myReceiptText = reader.ReadToEnd();
			pipeServer[i].Disconnect();
			// Re-arming before ProcessReceipt lets the next client connect to this slot while a
			// slow receipt, such as one waiting on a prompt, is still being handled.
			myPipeResult[i] = pipeServer[i].BeginWaitForConnection(pipeAsyncCallBack, i);
			if (myReceiptText.Trim().Length > 0)
				lock (receiptLock) ProcessReceipt(ref myReceiptText);
		}
	}
}
