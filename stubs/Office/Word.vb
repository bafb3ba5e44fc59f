' Stand-in for the word processor's object model (Microsoft.Office.Interop.Word), the editor of the
' mail client's open items, a host program that is not rebuilt here: an inspector's Document is the
' open item's body, and pasting into a Range puts the clipboard's text there (saved with the item).

Namespace Global.Microsoft.Office.Interop.Word

    Public Enum WdRecoveryType
        wdPasteDefault = 0
        wdFormatOriginalFormatting = 16
        wdFormatSurroundingFormattingWithEmphasis = 20
    End Enum

    Public Interface Document
        Function Range(Optional Start As Object = Nothing, Optional [End] As Object = Nothing) As Range
    End Interface

    Public Interface Range
        Property Start As Integer
        Property [End] As Integer
        Sub [Select]()
        Sub Paste()
        Sub PasteAndFormat(Type As WdRecoveryType)
        Function MoveStart(Optional Unit As Object = Nothing, Optional Count As Object = Nothing) As Integer
    End Interface

    Public Class DocumentClass
        Implements Document
        Private ReadOnly m_item As Outlook.MailItemClass

        Public Sub New(item As Outlook.MailItemClass)
            m_item = item
        End Sub

        ' The document's text: the item's body, unsaved until the item is saved.
        Public Property Text As String
            Get
                Return If(m_item.Body, "")
            End Get
            Set(value As String)
                m_item.Body = value
            End Set
        End Property

        Public Function Range(Optional Start As Object = Nothing, Optional [End] As Object = Nothing) As Range Implements Document.Range
            Dim length As Integer = Text.Length
            Dim first As Integer = If(Start Is Nothing, 0, Math.Min(CInt(Start), length))
            Return New RangeClass(Me) With {.Start = first, .End = If([End] Is Nothing, length, Math.Max(first, Math.Min(CInt([End]), length)))}
        End Function
    End Class

    Public Class RangeClass
        Implements Range
        Private ReadOnly m_document As DocumentClass

        Public Sub New(document As DocumentClass)
            m_document = document
        End Sub

        Public Property Start As Integer Implements Range.Start
        Public Property [End] As Integer Implements Range.End

        ' There is no visible selection here; the range itself is where Paste goes.
        Public Sub [Select]() Implements Range.Select
        End Sub

        ' Replaces the range with the clipboard's text; the range then covers the pasted text.
        Public Sub Paste() Implements Range.Paste
            Dim pasted As String = ClipboardText()
            Dim text As String = m_document.Text
            m_document.Text = text.Substring(0, Start) & pasted & text.Substring([End])
            [End] = Start + pasted.Length
        End Sub

        ' Formatting is not kept apart from the text, so every kind pastes the text.
        Public Sub PasteAndFormat(Type As WdRecoveryType) Implements Range.PasteAndFormat
            Paste()
        End Sub

        ' Moves the start by Count characters (default 1) within the document; returns how far it moved.
        Public Function MoveStart(Optional Unit As Object = Nothing, Optional Count As Object = Nothing) As Integer Implements Range.MoveStart
            Dim target As Integer = Math.Max(0, Math.Min(Start + If(Count Is Nothing, 1, CInt(Count)), m_document.Text.Length))
            Dim moved As Integer = target - Start
            Start = target
            If [End] < Start Then [End] = Start
            Return moved
        End Function

        ' Unicode or ANSI text as it is; rich text as the text it shows.
        Private Shared Function ClipboardText() As String
            Dim data As IDataObject = Clipboard.GetDataObject()
            If data Is Nothing Then Return ""
            For Each kind In {DataFormats.UnicodeText, DataFormats.Text}
                If data.GetDataPresent(kind) Then Return CStr(data.GetData(kind))
            Next
            If Not data.GetDataPresent(DataFormats.Rtf) Then Return ""
            Using box As New RichTextBox()
                box.Rtf = CStr(data.GetData(DataFormats.Rtf))
                Return box.Text.Replace(vbLf, vbCrLf)
            End Using
        End Function
    End Class

End Namespace
