Imports System.Xml

''' <summary>
''' Starts the settings utility on the agencies file, and holds the settings helpers that the
''' agency editor shares.
''' </summary>
Public Class frmSettings

    <STAThread()>
    Public Shared Sub Main(ByVal args() As String)
        Dim agencies As New frmAgencies
        ' The agencies file is the first argument, else agencies.xml in the current folder.
        Dim agencyFile As String = "agencies.xml"
        If args.Length > 0 Then agencyFile = args(0)
        If Not agencies.loadFile(agencyFile) Then
            MsgBox("Could not load agencies from " & agencyFile, MsgBoxStyle.Exclamation, "Symphony Receipt Printer")
        End If
        Application.Run(agencies)
    End Sub

    ' Inserts an xmlnode or changes its value: the child nodeName of parentNode is created when
    ' missing, and its text is set when a value is given.
    Public Shared Sub insertReplaceValue(ByRef xmlDoc As XmlDocument, ByRef parentNode As XmlNode, ByRef nodeName As String, Optional ByRef value As String = Nothing)
        Dim childNode As XmlNode = parentNode.SelectSingleNode(nodeName)
        If childNode Is Nothing Then
            childNode = xmlDoc.CreateElement(nodeName)
            parentNode.AppendChild(childNode)
        End If
        If value IsNot Nothing Then childNode.InnerText = value
    End Sub
End Class
