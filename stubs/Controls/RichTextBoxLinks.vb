' Stand-in for the third-party RichTextBoxLinks control library, which cannot be had here.
' RichTextBoxEx is a RichTextBox whose InsertLink puts a text at the caret and keeps the link
' target with it; the inserted text is shown underlined in blue.

Namespace RichTextBoxLinks

    ' One inserted link: the characters Start to Start + Length - 1 of the text carry Hyperlink.
    Public Class RichTextLink
        Public Property Start As Integer
        Public Property Length As Integer
        Public Property Hyperlink As String
    End Class

    Public Class RichTextBoxEx
        Inherits RichTextBox

        Private ReadOnly m_links As New List(Of RichTextLink)

        ' The links inserted since the box was last emptied, in the order they were inserted.
        Public ReadOnly Property Links As List(Of RichTextLink)
            Get
                Return m_links
            End Get
        End Property

        ' Inserts text at the caret (replacing any selection), shows it as a link, records the
        ' link and leaves the caret after it.
        Public Sub InsertLink(text As String, hyperlink As String)
            Dim start As Integer = SelectionStart
            MyBase.SelectedText = text
            [Select](start, text.Length)
            SelectionFont = New Font(Font, Font.Style Or FontStyle.Underline)
            SelectionColor = Color.Blue
            [Select](start + text.Length, 0)
            m_links.Add(New RichTextLink With {.Start = start, .Length = text.Length, .Hyperlink = hyperlink})
        End Sub

        ' Text inserted through SelectedText gets the box's own font and colour, so it does not
        ' take on the link style of a link just before it.
        Public Overrides Property SelectedText As String
            Get
                Return MyBase.SelectedText
            End Get
            Set(value As String)
                Dim start As Integer = SelectionStart
                MyBase.SelectedText = value
                [Select](start, value.Length)
                SelectionFont = Font
                SelectionColor = ForeColor
                [Select](start + value.Length, 0)
            End Set
        End Property

        Protected Overrides Sub OnTextChanged(e As EventArgs)
            If TextLength = 0 Then m_links.Clear()
            MyBase.OnTextChanged(e)
        End Sub
    End Class

End Namespace
