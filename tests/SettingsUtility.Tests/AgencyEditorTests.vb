Imports System.IO
Imports System.Windows.Forms
Imports System.Xml
Imports SettingsUtility
Imports Xunit

''' <summary>
''' The agency editor, frmAgencies, driven in the test process on an agencies file it opens.
''' </summary>
Public Class AgencyEditorTests
    Implements IDisposable

    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "agencies-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Each test class instance gets its own temporary folder named with a new GUID, so the files
    ''' one test writes never meet another's; Dispose deletes the folder with everything in it.
    ''' </summary>
    Private ReadOnly form As New frmAgencies

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts with a fresh, shown editor
    ''' and an empty folder.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(folder)
        ' Showing the form creates its window handle, which the BeginInvoke calls in SaveAs need.
        form.Show()
    End Sub

    ''' <summary>
    ''' Writes a new file with a GUID name whose Agencies root holds the given Agency node strings
    ''' joined as they are; with no arguments the root is empty.
    ''' </summary>
    Private Function Agencies(ParamArray agencyNodes() As String) As String
        Dim file As String = Path.Combine(folder, Guid.NewGuid().ToString("N") & ".xml")
        System.IO.File.WriteAllText(file, "<Agencies>" & String.Join("", agencyNodes) & "</Agencies>")
        Return file
    End Function

    ''' <summary>
    ''' Reads the file back from disk rather than from the form, so the assertions check what was
    ''' saved; it returns Nothing when no agency has that name or the first match has no SlipType
    ''' node.
    ''' </summary>
    Private Function SlipType(file As String, name As String) As String
        Dim document As New XmlDocument
        document.Load(file)
        Dim node As XmlNode = document.SelectSingleNode("Agencies/Agency[Name=""" & name & """]/SlipType")
        Return If(node Is Nothing, Nothing, node.InnerText)
    End Function

    <Fact>
    Public Sub OpensAFileListingEveryNamedAgency()
        ' The second agency has no Name, and the expected list leaves it out, so agencies without
        ' a name are not listed.
        Dim file As String = Agencies("<Agency><Name>Central Library</Name><Route>RED</Route><Branch>CEN</Branch><To>Central Circulation</To><SlipType>1</SlipType></Agency>", "<Agency><Route>NONE</Route></Agency>", "<Agency><Name>Bookmobile</Name></Agency>")
        ' A slip type chosen while no agency is listed is written nowhere.
        form.rdoNoSlip.Checked = True
        Assert.True(form.loadFile(file))
        Assert.Equal({"Central Library", "Bookmobile"}, form.lstAgencies.Items.Cast(Of String)())
        Assert.Equal(0, form.lstAgencies.SelectedIndex)
        Assert.Equal("Symphony Receipt Printer - Agency Settings - " & file, form.Text)
        Assert.Equal({"Central Library", "RED", "CEN", "Central Circulation"}, {form.lblAgencyName.Text, form.lblAgencyRoute.Text, form.lblAgencyBranch.Text, form.lblAgencyTo.Text})
        ' The earlier rdoNoSlip choice did not survive loading: code 1 of the first agency, which
        ' is selected on load, checks rdoMiniSlip.
        Assert.True(form.rdoMiniSlip.Checked)
    End Sub

    <Fact>
    Public Sub AFileWithoutNamedAgenciesOrUnreadableLeavesTheOpenFile()
        ' The file opened first, then three loads that fail: no named agency, a missing file, and
        ' XML whose root is never closed.
        Dim file As String = Agencies("<Agency><Name>Central Library</Name><SlipType>1</SlipType></Agency>")
        Assert.True(form.loadFile(file))
        Assert.False(form.loadFile(Agencies("<Agency><Route>RED</Route></Agency>")))
        Assert.False(form.loadFile(Path.Combine(folder, "missing.xml")))
        Assert.False(form.loadFile(Agencies("<Agency><Name>Bookmobile</Name>")))
        ' Each failed load returned False and left agencyFile and the title on the first file.
        Assert.Equal(file, form.agencyFile)
        Assert.Equal("Symphony Receipt Printer - Agency Settings - " & file, form.Text)
        ' With a file open, Save writes to it without asking, so the slip type read back proves
        ' the first file is still the open one.
        form.btnSave.PerformClick()
        Assert.Equal("1", SlipType(file, "Central Library"))
    End Sub

    <Fact>
    Public Sub PickingAnAgencyWithoutToShowsItsName()
        Assert.True(form.loadFile(Agencies("<Agency><Name>Central Library</Name><To>Central Circulation</To></Agency>", "<Agency><Name>Bookmobile</Name></Agency>")))
        form.lstAgencies.SelectedIndex = 1
        ' Without a To node the To label falls back to the agency name, while the missing Route
        ' and Branch show empty text.
        Assert.Equal({"Bookmobile", "", "", "Bookmobile"}, {form.lblAgencyName.Text, form.lblAgencyRoute.Text, form.lblAgencyBranch.Text, form.lblAgencyTo.Text})
    End Sub

    <Theory>
    <InlineData("0", "rdoFullSlip")>
    <InlineData("1", "rdoMiniSlip")>
    <InlineData("2", "rdoNoSlip")>
    <InlineData("3", "rdoFullSlipNoName")>
    <InlineData("4", "rdoFullSlipLargeName")>
    Public Sub SlipTypeCodesShowAndAreWrittenByTheirButton(code As String, button As String)
        Dim file As String = Agencies("<Agency><Name>Central Library</Name><SlipType>" & code & "</SlipType></Agency>", "<Agency><Name>Bookmobile</Name><SlipType>9</SlipType></Agency>")
        ' Controls.Find with True searches nested containers too; the (0) index throws when no
        ' control has that name.
        Dim codeButton As RadioButton = CType(form.Controls.Find(button, True)(0), RadioButton)
        Assert.True(form.loadFile(file))
        Assert.True(codeButton.Checked)
        form.lstAgencies.SelectedIndex = 1
        Assert.True(form.rdoFullSlip.Checked)
        form.lstAgencies.SelectedIndex = 0
        ' Selecting agency 0 again has already checked codeButton, and setting Checked to True on
        ' a checked button raises no CheckedChanged, so another button is checked first to make
        ' the write to the document actually happen.
        If codeButton Is form.rdoNoSlip Then form.rdoMiniSlip.Checked = True Else form.rdoNoSlip.Checked = True
        codeButton.Checked = True
        form.btnSave.PerformClick()
        Assert.Equal(code, SlipType(file, "Central Library"))
    End Sub

    <Fact>
    Public Sub ChoosingASlipTypeCreatesTheMissingNodeAndSaveWritesTheOpenFile()
        Dim file As String = Agencies("<Agency><Name>Central Library</Name><SlipType>1</SlipType></Agency>", "<Agency><Name>Bookmobile</Name></Agency>")
        Assert.True(form.loadFile(file))
        form.lstAgencies.SelectedIndex = 1
        form.rdoNoSlip.Checked = True
        ' Choosing a button changes the document in memory only; the file on disk still lacks the
        ' node until Save.
        Assert.Null(SlipType(file, "Bookmobile"))
        form.btnSave.PerformClick()
        Assert.Equal("2", SlipType(file, "Bookmobile"))
        Assert.Equal("1", SlipType(file, "Central Library"))
    End Sub

    <Fact>
    Public Sub CloseClosesTheForm()
        Assert.True(form.loadFile(Agencies("<Agency><Name>Central Library</Name></Agency>")))
        form.btnClose.PerformClick()
        ' Closing a form shown without ShowDialog disposes it, so IsDisposed shows the close went
        ' through.
        Assert.True(form.IsDisposed)
    End Sub

    <Fact>
    Public Sub TheStartOpensTheFileNamedOnTheCommandLineAndReportsOneThatFails()
        ' This test drives the built program in a separate process, so the in-process form is not
        ' needed.
        form.Dispose()
        ' The utility is found in bin, three folders above the test output folder.
        Dim utility As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "bin", "SettingsUtility.exe"))
        Dim file As String = Agencies("<Agency><Name>Central Library</Name></Agency>")
        Using run As Process = Process.Start("mono", utility & " " & file)
            ' A window whose title ends with the file name shows the command-line file was opened.
            Assert.True(PrinterRun.Xdotool("search --sync --onlyvisible --name 'Agency Settings - " & file & "'"))
            run.Kill()
        End Using
        Using run As Process = Process.Start("mono", utility & " " & Path.Combine(folder, "missing.xml"))
            ' For a missing file a box titled exactly with the program's name shows first; OK is
            ' clicked five pixels inside the button's own window.
            Assert.True(PrinterRun.Xdotool("search --sync --onlyvisible --name '^Symphony Receipt Printer$' search --sync --onlyvisible --name '^OK$' mousemove --window %1 5 5 click 1"))
            ' After the box, the editor still opens, with the bare title that no file adds to.
            Assert.True(PrinterRun.Xdotool("search --sync --onlyvisible --name '^Symphony Receipt Printer - Agency Settings$'"))
            run.Kill()
        End Using
    End Sub

    ' Answers the Save As dialog that the click opens with this file name, then the box of this title
    ' with OK, by xdotool from outside. When xdotool gives up, the dialogs it left open are closed, so
    ' that the click returns and the test fails on its assert instead of waiting for ever.
    Private Function SaveAs(click As Button, file As String, Optional box As String = Nothing) As Boolean
        ' Set once the click returns, which tells the worker loop below to stop closing dialogs.
        Dim returned As New Threading.ManualResetEventSlim()
        ' The answers run on a pool thread because PerformClick blocks this thread inside the
        ' dialog's modal loop.
        Dim answered As Task(Of Boolean) = Task.Run(
            Function()
                ' AndAlso stops at the first xdotool step that fails; the half-second sleep gives
                ' the dialog time to take typing.
                Dim done As Boolean = PrinterRun.Xdotool("search --sync --onlyvisible --name '^Save As$' sleep 0.5") AndAlso PrinterRun.Xdotool("type " & file) AndAlso PrinterRun.Xdotool("key Return") AndAlso
                    (box Is Nothing OrElse PrinterRun.Xdotool("search --sync --onlyvisible --name '^" & box & "$' search --sync --onlyvisible --name '^OK$' mousemove --window %1 5 5 click 1"))
                ' On failure it posts CloseDialogs to the UI thread every 500 ms until the click
                ' returns, since forms must be closed on their own thread and the modal loop still
                ' handles posted messages.
                While Not done AndAlso Not returned.Wait(500)
                    form.BeginInvoke(New MethodInvoker(AddressOf CloseDialogs))
                End While
                Return done
            End Function)
        click.PerformClick()
        returned.Set()
        Return answered.Result
    End Function

    Private Shared Sub CloseDialogs()
        ' ToArray copies the list before closing, because each Close changes OpenForms; only modal
        ' forms are closed, so the editor itself stays open.
        For Each dialog As Form In Application.OpenForms.Cast(Of Form)().Where(Function(open) open.Modal).ToArray()
            dialog.Close()
        Next
    End Sub

    <Fact>
    Public Sub SaveAsSavesThereAndTheTitleNamesTheNewFile()
        Assert.True(form.loadFile(Agencies("<Agency><Name>Central Library</Name></Agency>")))
        Dim target As String = Path.Combine(folder, "copy.xml")
        ' Chosen before Save As, so code 1 must show up in the copy.
        form.rdoMiniSlip.Checked = True
        Assert.True(SaveAs(form.btnSaveAs, target))
        Assert.Equal("1", SlipType(target, "Central Library"))
        ' After Save As the open file and the title both move to the new path.
        Assert.Equal(target, form.agencyFile)
        Assert.Equal("Symphony Receipt Printer - Agency Settings - " & target, form.Text)
    End Sub

    <Fact>
    Public Sub SaveWithNoFileOpenAsksWhereAndAFailedSaveIsReported()
        ' No file is open, so Save asks for a path; a new file cannot be created under /proc, so
        ' the save fails and its box is answered.
        Assert.True(SaveAs(form.btnSave, "/proc/agencies.xml", "Save Failure"))
        ' A failed save leaves no file open and the title without a path.
        Assert.Equal("", form.agencyFile)
        Assert.Equal("Symphony Receipt Printer - Agency Settings", form.Text)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
        Directory.Delete(folder, True)
    End Sub
End Class
