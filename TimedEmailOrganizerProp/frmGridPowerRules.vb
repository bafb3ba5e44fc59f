Imports Microsoft.Office.Interop
Imports RichTextBoxLinks

''' <summary>
''' The mail client's rules of the default store, each wrapped in a CPowerRule: a list with
''' their text, the selected rule's description, and Back up / Restore / Delete invalid rules,
''' which call CPowerRule.XMLText, CPowerRule.RestoreFromXML and CRulesCleaner.
''' </summary>
Public Class frmGridPowerRules
    Inherits Form

    ''' <summary>
    ''' Must be set before the form is shown, because Load calls LoadRules, which reads the default
    ''' store's rules through it; the Delete invalid rules button also hands its MAPI namespace to
    ''' CRulesCleaner.
    ''' </summary>
    Public olApp As Outlook.Application
    Public RDOSession As Redemption.RDOSession

    Public WithEvents lvwRules As ListView
    Public WithEvents rtbRule As RichTextBoxEx
    Public WithEvents cmdBackup As Button
    Public WithEvents cmdRestore As Button
    Public WithEvents cmdDeleteInvalid As Button
    Public WithEvents cmdClose As Button

    ''' <summary>
    ''' The Rules collection last read by LoadRules. RestoreRules looks up, creates and saves rules
    ''' on this same object, so a restore works on the collection the list was built from, not on a
    ''' fresh read.
    ''' </summary>
    Private m_olRules As Outlook.Rules
    ' The wrapped rules, in the list's order.
    Private ReadOnly m_powerRules As New List(Of CPowerRule)

    Public Sub New()
        Text = "Outlook rules"
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(760, 480)
        ' Single selection with full-row select means SelectedIndices(0) in the selection handler
        ' is the one row picked. HideSelection False keeps that row highlighted while focus is on
        ' a button.
        lvwRules = New ListView With {.Name = "lvwRules", .Location = New Point(10, 10), .Size = New Size(740, 220), .View = View.Details,
            .FullRowSelect = True, .MultiSelect = False, .HideSelection = False}
        ' Six columns of 120 pixels each, filled by LoadRules in this same order.
        For Each header As String In {"Name", "Enabled", "Restorable", "Conditions", "Actions", "Exceptions"}
            lvwRules.Columns.Add(header, 120)
        Next
        rtbRule = New RichTextBoxEx With {.Location = New Point(10, 240), .Size = New Size(740, 190), .ReadOnly = True}
        cmdBackup = New Button With {.Name = "cmdBackup", .Text = "Back up...", .Location = New Point(10, 443), .Size = New Size(100, 26)}
        cmdRestore = New Button With {.Name = "cmdRestore", .Text = "Restore...", .Location = New Point(120, 443), .Size = New Size(100, 26)}
        cmdDeleteInvalid = New Button With {.Name = "cmdDeleteInvalid", .Text = "Delete invalid rules", .Location = New Point(230, 443), .Size = New Size(140, 26)}
        cmdClose = New Button With {.Name = "cmdClose", .Text = "Close", .Location = New Point(675, 443), .Size = New Size(75, 26)}
        Controls.AddRange(New Control() {lvwRules, rtbRule, cmdBackup, cmdRestore, cmdDeleteInvalid, cmdClose})
        ' Setting CancelButton lets Esc close the window, the same as the Close button.
        CancelButton = cmdClose
    End Sub

    Private Sub frmGridPowerRules_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        LoadRules()
    End Sub

    ''' <summary>
    ''' Reads the rules of the default store into the list.
    ''' </summary>
    Public Sub LoadRules()
        ' All three are cleared before the read so that list row i-1, m_powerRules(i-1) and rule i
        ' of the 1-based Rules collection stay aligned; the selection handler depends on that.
        lvwRules.Items.Clear()
        rtbRule.Clear()
        m_powerRules.Clear()
        ' GetRules is called on every load, so after a restore or a cleanup the list reflects the
        ' saved rules.
        m_olRules = olApp.GetNamespace("MAPI").DefaultStore.GetRules
        ' The Rules collection is 1-based. With three rules, items 1 to 3 become rows 0 to 2 and
        ' m_powerRules entries 0 to 2.
        For i As Integer = 1 To m_olRules.Count
            Dim myRule As New CPowerRule(m_olRules.Item(i))
            m_powerRules.Add(myRule)
            lvwRules.Items.Add(New ListViewItem(New String() {myRule.Name, myRule.Enabled.ToString, myRule.IsRuleRestorable.ToString,
                myRule.ConditionsAsText, myRule.ActionsAsText, myRule.ExceptionsAsText}))
        Next
    End Sub

    Private Sub lvwRules_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lvwRules.SelectedIndexChanged
        rtbRule.Clear()
        ' The row index is used directly as an index into m_powerRules, which is valid because
        ' both were filled in the same loop. RTFText writes the rule's description into the rich
        ' text box.
        If lvwRules.SelectedIndices.Count > 0 Then m_powerRules(lvwRules.SelectedIndices(0)).RTFText(rtbRule)
    End Sub

    ''' <summary>
    ''' Writes every listed rule's XMLText into one file under a Rules element.
    ''' </summary>
    Public Sub BackupRules(ByVal fileName As String)
        ' Each rule's XMLText is appended as it is, so the file parses only if every piece is a
        ' complete element. RestoreRules later finds the pieces by the tag Rule.
        Dim xml As New System.Text.StringBuilder("<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf & "<Rules>" & vbCrLf)
        For Each myRule As CPowerRule In m_powerRules
            xml.Append(myRule.XMLText)
        Next
        xml.Append("</Rules>" & vbCrLf)
        ' WriteAllText replaces any existing file of that name.
        IO.File.WriteAllText(fileName, xml.ToString)
    End Sub

    ''' <summary>
    ''' Restores every Rule element of a backup (or of a deleted-rules file) onto the rule of the
    ''' same name, creating it when there is none, saves the rules and reloads the list.
    ''' </summary>
    Public Sub RestoreRules(ByVal fileName As String)
        Dim doc As New Xml.XmlDocument
        ' Load throws on a missing or malformed file, before any rule has been changed.
        doc.Load(fileName)
        ' GetElementsByTagName matches Rule elements at any depth, not only direct children of
        ' Rules.
        For Each ruleNode As Xml.XmlNode In doc.GetElementsByTagName("Rule")
            ' A Rule element without a Name child makes the indexer return Nothing, and reading
            ' InnerText then throws.
            Dim ruleName As String = ruleNode("Name").InnerText
            Dim olRule As Outlook.Rule = Nothing
            ' Rules are matched by exact name and the first match wins, so with duplicate names
            ' only the first rule is overwritten.
            For i As Integer = 1 To m_olRules.Count
                If m_olRules.Item(i).Name = ruleName Then
                    olRule = m_olRules.Item(i)
                    Exit For
                End If
            Next
            If olRule Is Nothing Then
                ' Enum.Parse takes the RuleType text as an enum member name, for example
                ' olRuleReceive, and throws ArgumentException for an unknown name.
                olRule = m_olRules.Create(ruleName, [Enum].Parse(GetType(Outlook.OlRuleType), ruleNode("RuleType").InnerText))
            End If
            ' RestoreFromXML receives the whole element's markup, including its Name and RuleType
            ' children.
            Call New CPowerRule(olRule).RestoreFromXML(ruleNode.OuterXml)
        Next
        ' Save runs once, after the loop, so nothing is saved if a restore throws partway through.
        ' The True argument asks the mail client to show its progress.
        m_olRules.Save(True)
        ' Rebuilds the list, the wrapped rules and m_olRules from a fresh read.
        LoadRules()
    End Sub

    Private Sub cmdBackup_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdBackup.Click
        Using dlg As New SaveFileDialog With {.InitialDirectory = YSUtil_GetAppDataFolder(), .Filter = "XML files (*.xml)|*.xml",
                .FileName = "Rules Backup - " & Date.Today.ToString("yyyy-MM-dd") & ".xml"}
            ' Cancelling the dialog writes nothing; the suggested file name carries today's date
            ' in yyyy-MM-dd form.
            If dlg.ShowDialog(Me) = DialogResult.OK Then BackupRules(dlg.FileName)
        End Using
    End Sub

    Private Sub cmdRestore_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdRestore.Click
        Using dlg As New OpenFileDialog With {.InitialDirectory = YSUtil_GetAppDataFolder(), .Filter = "XML files (*.xml)|*.xml"}
            If dlg.ShowDialog(Me) = DialogResult.OK Then RestoreRules(dlg.FileName)
        End Using
    End Sub

    Private Sub cmdDeleteInvalid_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdDeleteInvalid.Click
        ' CRulesCleaner works on the namespace, not on m_olRules, so the list is reloaded
        ' afterwards to drop the deleted rules.
        Call New CRulesCleaner().DeleteInvalidRules(olApp.GetNamespace("MAPI"))
        LoadRules()
    End Sub

    Private Sub cmdClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdClose.Click
        Close()
    End Sub

End Class
