' Shared utility members called as CYSUtil.X. CYSUtil is a namespace that holds a module, so its
' members reach callers both qualified and through Imports ElnetoShared.CYSUtil without clashing
' with SharedGlobals, which already holds YSUtil_MsgBox, YSUtil_GetAppTitle and
' YSUtil_GetAppDataFolder.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text
Imports HookLibrary

Namespace Global.ElnetoShared.CYSUtil

    Public Module YSUtil

        ' The MD5 of the text as a Guid: the same text always gives the same Guid.
        Public Function YSUtil_GetMD5FromStringConvertToGUID(ByVal text As String) As Guid
            Using md5 As MD5 = MD5.Create()
                Return New Guid(md5.ComputeHash(Encoding.UTF8.GetBytes(If(text, ""))))
            End Using
        End Function

        ' The text of a key combination, e.g. "F8" or "Ctrl+Shift+R"; "" for no key.
        Public Function YSUtil_GetHotkeyDisplayText(ByVal theKeystroke As KeyStroke) As String
            If theKeystroke Is Nothing OrElse theKeystroke.KeyCode = Keys.None Then Return ""
            Dim text As String = ""
            If (theKeystroke.Modifiers And Keys.Control) = Keys.Control Then text &= "Ctrl+"
            If (theKeystroke.Modifiers And Keys.Alt) = Keys.Alt Then text &= "Alt+"
            If (theKeystroke.Modifiers And Keys.Shift) = Keys.Shift Then text &= "Shift+"
            Return text & theKeystroke.KeyCode.ToString()
        End Function

        ' Parses the text YSUtil_GetHotkeyDisplayText gives. Never returns Nothing: "" gives no key.
        Public Function YSUtil_ConvertToHotkey(ByVal displayText As String) As KeyStroke
            Dim result As New KeyStroke
            For Each part As String In Split(Trim(displayText), "+")
                Select Case part
                    Case "" : Continue For
                    Case "Ctrl" : result.Modifiers = result.Modifiers Or Keys.Control
                    Case "Alt" : result.Modifiers = result.Modifiers Or Keys.Alt
                    Case "Shift" : result.Modifiers = result.Modifiers Or Keys.Shift
                    Case Else : result.KeyCode = CType([Enum].Parse(GetType(Keys), part, True), Keys)
                End Select
            Next
            Return result
        End Function

        ' The controls keep the system colours: there is no theme to apply here.
        Public Sub YSUtil_SetTheme(ByVal theControl As Control)
        End Sub

        ' Fills the dictionary with the numbered texts of one section of Language.ini, which ships
        ' beside this assembly ("[Section]" lines, then "number=text" lines).
        Public Sub YSUtil_LoadLanguageStrings(ByRef strings As Dictionary(Of String, String), ByVal section As String)
            strings = New Dictionary(Of String, String)
            Dim fileName As String = Path.Combine(Path.GetDirectoryName(GetType(YSUtil).Assembly.Location), "Language.ini")
            If Not File.Exists(fileName) Then Exit Sub
            Dim inSection As Boolean = False
            For Each line As String In File.ReadAllLines(fileName)
                If line.StartsWith("[") Then
                    inSection = String.Equals(line.Trim("["c, "]"c, " "c), section, StringComparison.OrdinalIgnoreCase)
                ElseIf inSection AndAlso line.Contains("=") Then
                    Dim pos As Integer = line.IndexOf("="c)
                    strings(line.Substring(0, pos).Trim()) = line.Substring(pos + 1)
                End If
            Next
        End Sub

        Public Function YSUtil_GetHelpForControl(ByVal strings As Dictionary(Of String, String), ByVal key As String) As String
            Dim text As String = ""
            If strings IsNot Nothing AndAlso strings.TryGetValue(key, text) Then Return text
            Return ""
        End Function

        Public Function YSUtil_GetTempFolderPath() As String
            Dim folder As String = Path.GetTempPath()
            If Not folder.EndsWith(Path.DirectorySeparatorChar) Then folder &= Path.DirectorySeparatorChar
            Return folder
        End Function

        Public Function YSUtil_MakeValidFileName(ByVal fileName As String) As String
            For Each c As Char In Path.GetInvalidFileNameChars().Concat({"\"c, ":"c, "*"c, "?"c, """"c, "<"c, ">"c, "|"c})
                fileName = fileName.Replace(c, "_"c)
            Next
            Return fileName
        End Function

        Public Sub YSUtil_DestroyComObject(ByVal o As Object)
            If o IsNot Nothing AndAlso Marshal.IsComObject(o) Then Marshal.FinalReleaseComObject(o)
        End Sub

    End Module

End Namespace
