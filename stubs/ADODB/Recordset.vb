' Stand-in for Microsoft ADO (the ADODB COM library) over PostgreSQL/Npgsql: Recordset,
' RecordsetClass, Fields and Field. A recordset holds its whole result in memory (a client
' cursor), so RecordCount is exact whatever cursor type is asked for. NULL reads as DBNull.Value;
' smallint, the schema's type for SQL Server bit, and boolean read as Boolean.

Imports System.Collections
Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports Npgsql

Namespace ADODB

    Public Class Recordset

        Private _fields As Fields
        Private _types As New List(Of String)
        Private _rows As New List(Of Object())
        Private _ctids As List(Of String)
        Private _table As String
        Private ReadOnly _changes As New Dictionary(Of Integer, Object)
        Private _pos As Integer
        Private _open As Boolean

        Public Sub New()
            _fields = New Fields(Me)
        End Sub

        Public Property ActiveConnection As Connection
        Public Property CursorLocation As CursorLocationEnum = CursorLocationEnum.adUseServer

        Public ReadOnly Property State As Integer
            Get
                Return If(_open, ObjectStateEnum.adStateOpen, ObjectStateEnum.adStateClosed)
            End Get
        End Property

        Public ReadOnly Property Fields As Fields
            Get
                Return _fields
            End Get
        End Property

        ''' <summary>rs("COL") is rs.Fields("COL").</summary>
        Default Public ReadOnly Property Item(Index As Object) As Field
            Get
                Return _fields(Index)
            End Get
        End Property

        ''' <summary>
        ''' Source is SQL Server text; ActiveConnection, when given, replaces the property. With a
        ''' lock other than read-only on a plain one-table SELECT, the row's ctid is read too (not
        ''' shown in Fields), so that Update can write the current row back. No row locks are taken:
        ''' ADO's client cursors turn adLockPessimistic into adLockOptimistic too.
        ''' </summary>
        Public Sub Open(Optional Source As Object = Nothing, Optional ActiveConnection As Object = Nothing,
                        Optional CursorType As CursorTypeEnum = CursorTypeEnum.adOpenUnspecified,
                        Optional LockType As LockTypeEnum = LockTypeEnum.adLockUnspecified)
            If _open Then Throw New InvalidOperationException("Operation is not allowed when the object is open.")
            ' A connection string, which ADO also accepts here, is ignored; only a Connection
            ' object replaces the property.
            If TypeOf ActiveConnection Is Connection Then Me.ActiveConnection = ActiveConnection
            Dim cn = Me.ActiveConnection
            If cn Is Nothing Then Throw New InvalidOperationException("The connection cannot be used to perform this operation.")
            Dim sql = cn.Rewrite(CStr(Source))
            Dim table As String = Nothing
            If LockType > LockTypeEnum.adLockReadOnly Then
                Dim m = PlainSelect.Match(sql)
                If m.Success AndAlso Not NotPlain.IsMatch(sql) Then
                    table = m.Groups(2).Value
                    sql = sql.Substring(0, m.Groups(1).Index) & "ctid::text AS adodb_ctid, " & sql.Substring(m.Groups(1).Index)
                End If
            End If
            cn.Run(sql, Nothing, Me)
            If _ctids IsNot Nothing Then _table = table
        End Sub

        Private Shared ReadOnly PlainSelect As New Regex("^\s*SELECT\s+(?!DISTINCT\b)([^()]*?)\s+FROM\s+([A-Za-z_][\w.]*)(\s+(?:AS\s+)?[A-Za-z_]\w*)?(\s+(?:WHERE|ORDER)\b.*)?$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Private Shared ReadOnly NotPlain As New Regex("\b(GROUP\s+BY|UNION|JOIN)\b", RegexOptions.IgnoreCase)

        ''' <summary>Reads the current result of rd; a first column adodb_ctid is kept apart, for Update.</summary>
        Friend Sub Load(rd As NpgsqlDataReader)
            _fields = New Fields(Me)
            _types = New List(Of String)
            _rows = New List(Of Object())
            _changes.Clear()
            _table = Nothing
            Dim first = If(rd.GetName(0) = "adodb_ctid", 1, 0)
            _ctids = If(first = 1, New List(Of String), Nothing)
            For i = first To rd.FieldCount - 1
                _fields.Add(New Field(_fields, i - first, rd.GetName(i)))
                _types.Add(rd.GetDataTypeName(i))
            Next
            While rd.Read()
                If first = 1 Then _ctids.Add(rd.GetString(0))
                Dim row(rd.FieldCount - 1 - first) As Object
                For i = 0 To row.Length - 1
                    Dim v = rd.GetValue(i + first)
                    If TypeOf v Is Short Then v = CShort(v) <> 0
                    row(i) = v
                Next
                _rows.Add(row)
            End While
            _pos = 0
            _open = True
        End Sub

        Public Sub Close()
            CheckOpen()
            _open = False
            _rows = New List(Of Object())
            _changes.Clear()
        End Sub

        Public ReadOnly Property RecordCount As Integer
            Get
                CheckOpen()
                Return _rows.Count
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean
            Get
                CheckOpen()
                Return _pos >= _rows.Count
            End Get
        End Property

        Public ReadOnly Property BOF As Boolean
            Get
                CheckOpen()
                Return _pos < 0 OrElse _rows.Count = 0
            End Get
        End Property

        ''' <summary>1-based; -2 at BOF, -3 at EOF, -1 when empty (adPosUnknown / adPosBOF / adPosEOF).</summary>
        Public ReadOnly Property AbsolutePosition As Integer
            Get
                CheckOpen()
                If _rows.Count = 0 Then Return -1
                If _pos < 0 Then Return -2
                If _pos >= _rows.Count Then Return -3
                Return _pos + 1
            End Get
        End Property

        Public Sub MoveFirst()
            CheckOpen()
            If _rows.Count = 0 Then Throw NoCurrentRecord()
            _pos = 0
        End Sub

        ''' <summary>
        ''' Pending field values are not saved on moving, as ADO saves them; they stay set, and the
        ''' next Update writes them to whichever row is current then.
        ''' </summary>
        Public Sub MoveNext()
            If EOF Then Throw NoCurrentRecord()
            _pos += 1
        End Sub

        ''' <summary>Writes the values set on the current row back, by its ctid.</summary>
        Public Sub Update()
            CheckOpen()
            If _changes.Count = 0 Then Return
            If _table Is Nothing Then Throw New InvalidOperationException("The recordset is not updatable (open it with a lock on a plain one-table SELECT).")
            Dim sets As New List(Of String)
            Dim ps As New List(Of NpgsqlParameter)
            For Each c In _changes
                sets.Add(_fields(c.Key).Name & " = @v" & c.Key)
                Dim v = c.Value
                If TypeOf v Is Boolean AndAlso _types(c.Key) = "smallint" Then v = CShort(If(CBool(v), 1, 0))
                ps.Add(New NpgsqlParameter("v" & c.Key, If(v, DBNull.Value)))
            Next
            ps.Add(New NpgsqlParameter("adodb_ctid", _ctids(_pos)))
            ActiveConnection.Run("UPDATE " & _table & " SET " & String.Join(", ", sets) & " WHERE ctid = CAST(@adodb_ctid AS tid)", ps)
            _changes.Clear()
        End Sub

        Friend Function GetValue(index As Integer) As Object
            CheckRow()
            Return _rows(_pos)(index)
        End Function

        ''' <summary>
        ''' Takes a value on any open recordset, read-only ones included, where ADO refuses the
        ''' assignment; only Update later reports a recordset it cannot write back.
        ''' </summary>
        Friend Sub SetValue(index As Integer, value As Object)
            CheckRow()
            _rows(_pos)(index) = value
            _changes(index) = value
        End Sub

        Private Sub CheckOpen()
            If Not _open Then Throw New InvalidOperationException("Operation is not allowed when the object is closed.")
        End Sub

        Private Sub CheckRow()
            CheckOpen()
            If _pos < 0 OrElse _pos >= _rows.Count Then Throw NoCurrentRecord()
        End Sub

        Private Shared Function NoCurrentRecord() As Exception
            Return New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted. Requested operation requires a current record.")
        End Function

    End Class

    Public Class RecordsetClass
        Inherits Recordset
    End Class

    ''' <summary>The columns of a recordset: by name in any case, or by 0-based index.</summary>
    Public Class Fields
        Implements IEnumerable

        Private ReadOnly _list As New List(Of Field)
        Friend ReadOnly Owner As Recordset

        Friend Sub New(owner As Recordset)
            Me.Owner = owner
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _list.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Field
            Get
                If TypeOf Index Is String Then
                    For Each f In _list
                        If String.Equals(f.Name, CStr(Index), StringComparison.OrdinalIgnoreCase) Then Return f
                    Next
                ElseIf Index IsNot Nothing AndAlso CInt(Index) >= 0 AndAlso CInt(Index) < _list.Count Then
                    Return _list(CInt(Index))
                End If
                Throw New IndexOutOfRangeException("Item cannot be found in the collection corresponding to the requested name or ordinal: " & CStr(Index))
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _list.GetEnumerator()
        End Function

        Friend Sub Add(f As Field)
            _list.Add(f)
        End Sub

    End Class

    Public Class Field

        Private ReadOnly _parent As Fields
        Private ReadOnly _index As Integer

        Friend Sub New(parent As Fields, index As Integer, name As String)
            _parent = parent
            _index = index
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String

        Public Property Value As Object
            Get
                Return _parent.Owner.GetValue(_index)
            End Get
            Set(value As Object)
                _parent.Owner.SetValue(_index, value)
            End Set
        End Property

    End Class

End Namespace
