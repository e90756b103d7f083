' Edits slip settings per agency, held in an XML document of Agencies/Agency elements. loadFile
' parses a file and lists each Agency's Name. Only when at least one name is found does it replace
' the held document and path. Choosing a name shows that Agency's Route, Branch, To and SlipType,
' and checking a slip-type button writes its code back into the in-memory document. Nothing
' reaches disk until Save or Save As, and Save falls back to Save As while no path is known.
Imports System.Xml

Public Class frmAgencies
    ''' <summary>
    ''' An empty string means no path is known yet, which is what btnSave_Click tests through
    ''' Length.
    ''' </summary>
    Friend agencyFile As String = String.Empty
    ''' <summary>
    ''' Starts as an empty document, so lookups made before a successful load find no Agency.
    ''' </summary>
    Dim agencyDocument As New XmlDocument

    Public Function loadFile(ByRef filename As String) As Boolean
        Try
            ' Parsing into a local document means a file that fails to load leaves the current
            ' document untouched.
            Dim document As New XmlDocument
            document.Load(filename)
            Dim agencyList As XmlNodeList = document.SelectNodes("Agencies/Agency")
            lstAgencies.Items.Clear()
            For Each agency As XmlNode In agencyList
                Dim agencyName As XmlNode = agency.SelectSingleNode("Name")
                ' An Agency without a Name child is left out of the list and cannot be selected or
                ' edited here.
                If agencyName Is Nothing Then Continue For
                lstAgencies.Items.Add(agencyName.InnerText)
            Next
            ' False when no Agency has a Name; the open document, agencyFile and the title are left
            ' as they were.
            If lstAgencies.Items.Count = 0 Then Return False
            agencyDocument = document
            ' Selecting raises SelectedIndexChanged, which reads agencyDocument, so the document
            ' must be assigned first, as it is just above.
            lstAgencies.SelectedIndex = 0
            agencyFile = filename
            Me.Text = "Symphony Receipt Printer - Agency Settings - " & agencyFile
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        'save the file
        If agencyFile.Length > 0 Then
            agencyDocument.Save(agencyFile)
        Else
            ' With no known path, saving goes through the same dialog flow as Save As.
            btnSaveAs_Click(sender, e)
        End If
    End Sub

    Private Sub btnSaveAs_Click(sender As Object, e As EventArgs) Handles btnSaveAs.Click
        If saveConfigDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Try
                agencyDocument.Save(saveConfigDialog.FileName)
                ' The path and title change only after Save succeeds, so a failed save keeps the
                ' previous target.
                agencyFile = saveConfigDialog.FileName
                Me.Text = "Symphony Receipt Printer - Agency Settings - " & agencyFile
            Catch ex As Exception
                MsgBox("Could not save: " & ex.Message, MsgBoxStyle.Critical, "Save Failure")
            End Try
        End If
    End Sub

    Private Sub lstAgencies_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstAgencies.SelectedIndexChanged
        ' Matches the first Agency whose Name text equals the selected entry, so duplicate names
        ' all resolve to the first one.
        Dim agency As XmlNode = agencyDocument.SelectSingleNode("Agencies/Agency[Name=""" & lstAgencies.SelectedItem & """]")
        If agency IsNot Nothing Then
            Dim item As XmlNode = agency.SelectSingleNode("Name")
            If item IsNot Nothing Then
                lblAgencyName.Text = item.InnerText
            Else
                lblAgencyName.Text = ""
            End If
            item = agency.SelectSingleNode("Route")
            If item IsNot Nothing Then
                lblAgencyRoute.Text = item.InnerText
            Else
                lblAgencyRoute.Text = ""
            End If
            item = agency.SelectSingleNode("Branch")
            If item IsNot Nothing Then
                lblAgencyBranch.Text = item.InnerText
            Else
                lblAgencyBranch.Text = ""
            End If
            item = agency.SelectSingleNode("To")
            If item IsNot Nothing Then
                lblAgencyTo.Text = item.InnerText
            Else
                ' A missing To falls back to the agency name just shown.
                lblAgencyTo.Text = lblAgencyName.Text
            End If

            item = agency.SelectSingleNode("SlipType")
            If item IsNot Nothing Then
                ' Codes 1 to 4 pick a specific button, and any other text falls to full slip; for
                ' example " 3 " trims to "3" and checks rdoFullSlipNoName.
                Select Case item.InnerText.Trim
                    Case "1"
                        rdoMiniSlip.Checked = True
                    Case "2"
                        rdoNoSlip.Checked = True
                    Case "3"
                        rdoFullSlipNoName.Checked = True
                    Case "4"
                        rdoFullSlipLargeName.Checked = True
                    Case Else
                        rdoFullSlip.Checked = True
                End Select
            Else
                ' Checking this button raises rdoSlipType_CheckedChanged, so an Agency with no
                ' SlipType is given SlipType "0" in memory just by being selected.
                rdoFullSlip.Checked = True
            End If
            rdoMiniSlip.Enabled = True
            rdoNoSlip.Enabled = True
            rdoFullSlip.Enabled = True
            rdoFullSlipNoName.Enabled = True
            rdoFullSlipLargeName.Enabled = True
        Else
            lblAgencyName.Text = ""
            lblAgencyRoute.Text = ""
            lblAgencyBranch.Text = ""
            lblAgencyTo.Text = ""
            ' Unchecking raises CheckedChanged too, but the handler ignores unchecked senders, so
            ' nothing is written here.
            rdoMiniSlip.Checked = False
            rdoNoSlip.Checked = False
            rdoFullSlip.Checked = False
            rdoFullSlipNoName.Checked = False
            rdoFullSlipLargeName.Checked = False
            rdoMiniSlip.Enabled = False
            rdoNoSlip.Enabled = False
            rdoFullSlip.Enabled = False
            rdoFullSlipNoName.Enabled = False
            rdoFullSlipLargeName.Enabled = False
        End If
    End Sub

    Private Sub rdoSlipType_CheckedChanged(sender As Object, e As EventArgs) Handles rdoFullSlip.CheckedChanged, rdoFullSlipLargeName.CheckedChanged, rdoFullSlipNoName.CheckedChanged, rdoMiniSlip.CheckedChanged, rdoNoSlip.CheckedChanged
        ' Switching radio buttons raises CheckedChanged on both the old and new button, and only
        ' the newly checked one may write a value.
        If lstAgencies.SelectedItem Is Nothing OrElse lstAgencies.SelectedItem.ToString.Length <= 0 OrElse sender.Checked = False Then Return
        Dim agency As XmlNode = agencyDocument.SelectSingleNode("Agencies/Agency[Name=""" & lstAgencies.SelectedItem & """]")
        If agency IsNot Nothing Then
            'we find it and set the value
            If sender Is rdoFullSlip Then
                ' These codes mirror those read in lstAgencies_SelectedIndexChanged, with "0"
                ' standing for full slip.
                frmSettings.insertReplaceValue(agencyDocument, agency, "SlipType", "0")
            ElseIf sender Is rdoMiniSlip Then
                frmSettings.insertReplaceValue(agencyDocument, agency, "SlipType", "1")
            ElseIf sender Is rdoNoSlip Then
                frmSettings.insertReplaceValue(agencyDocument, agency, "SlipType", "2")
            ElseIf sender Is rdoFullSlipNoName Then
                frmSettings.insertReplaceValue(agencyDocument, agency, "SlipType", "3")
            ElseIf sender Is rdoFullSlipLargeName Then
                frmSettings.insertReplaceValue(agencyDocument, agency, "SlipType", "4")
            End If
        End If
    End Sub
End Class
