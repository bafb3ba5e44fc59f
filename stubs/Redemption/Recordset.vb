' Stand-in for the Redemption library (outside code that cannot be had here): the ADODB.Recordset
' that MAPITable.ExecSQL returns, fully materialised (exact RecordCount, free cursor movement).
Namespace ADODB

    Public Class Recordset
        Private ReadOnly m_names As String()
        Private ReadOnly m_rows As List(Of Object())
        Private m_pos As Integer

        Friend Sub New(names As String(), rows As List(Of Object()))
            m_names = names
            m_rows = rows
        End Sub

        Public ReadOnly Property RecordCount As Integer
            Get
                Return m_rows.Count
            End Get
        End Property

        ''' <summary>The current row (0-based); -1 at BOF, RecordCount at EOF.</summary>
        Public Property AbsolutePosition As Integer
            Get
                ' Unlike ADO, whose AbsolutePosition is 1-based and reports BOF and EOF as
                ' negative PositionEnum constants, this stub counts rows from 0 and uses -1 for
                ' BOF and RecordCount for EOF.
                Return m_pos
            End Get
            Set(value As Integer)
                m_pos = Math.Max(-1, Math.Min(value, m_rows.Count))
            End Set
        End Property

        Public ReadOnly Property BOF As Boolean
            Get
                Return m_pos < 0 OrElse m_rows.Count = 0
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean
            Get
                Return m_pos >= m_rows.Count
            End Get
        End Property

        Public Sub MoveFirst()
            m_pos = 0
        End Sub

        Public Sub MoveLast()
            m_pos = m_rows.Count - 1
        End Sub

        Public Sub MoveNext()
            ' When EOF is already True this stays at EOF without raising, and MovePrevious does
            ' the same at BOF; ADO raises an error for a move past the end in either case.
            AbsolutePosition = m_pos + 1
        End Sub

        ''' <summary>From the first row this goes to BOF without raising.</summary>
        Public Sub MovePrevious()
            AbsolutePosition = m_pos - 1
        End Sub

        Public Sub Close()
        End Sub

        Public ReadOnly Property Fields As Fields
            Get
                Return New Fields(Me)
            End Get
        End Property

        Friend ReadOnly Property Names As String()
            Get
                Return m_names
            End Get
        End Property

        Friend Function CurrentValue(index As Integer) As Object
            If m_pos < 0 OrElse m_pos >= m_rows.Count Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
            Return m_rows(m_pos)(index)
        End Function
    End Class

    Public Class Fields
        Implements IEnumerable
        Private ReadOnly m_rs As Recordset

        Friend Sub New(rs As Recordset)
            m_rs = rs
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_rs.Names.Length
            End Get
        End Property

        ''' <summary>A field by 0-based index or by column name (case-insensitive).</summary>
        Default Public ReadOnly Property Item(Index As Object) As Field
            Get
                Dim i As Integer
                If TypeOf Index Is String Then
                    i = Array.FindIndex(m_rs.Names, Function(n) String.Equals(n, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If i < 0 Then Throw New IndexOutOfRangeException("Item cannot be found in the collection: " & CStr(Index))
                Else
                    i = CInt(Index)
                End If
                Return New Field(m_rs, i)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Enumerable.Range(0, Count).Select(Function(i) New Field(m_rs, i)).GetEnumerator()
        End Function
    End Class

    Public Class Field
        Private ReadOnly m_rs As Recordset
        Private ReadOnly m_index As Integer

        Friend Sub New(rs As Recordset, index As Integer)
            m_rs = rs
            m_index = index
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return m_rs.Names(m_index)
            End Get
        End Property

        ''' <summary>The current row's value: a String, Date or Integer.</summary>
        Public ReadOnly Property Value As Object
            Get
                Return m_rs.CurrentValue(m_index)
            End Get
        End Property
    End Class

End Namespace
