' Stand-in for Microsoft ADO (the ADODB COM library) over PostgreSQL/Npgsql: Command, Parameters
' and Parameter, for new SQL that takes its values as parameters. CommandText uses either "?"
' placeholders, filled from Parameters in order, or "@name" ones, filled by name:
'     Dim cmd As New ADODB.Command With {.ActiveConnection = CnBanco,
'         .CommandText = "UPDATE TBL_X SET DS_A = ? WHERE CD_ID = ?"}
'     cmd.Parameters.Append(cmd.CreateParameter("DS_A", ADODB.DataTypeEnum.adVarChar, , 50, texto))
'     cmd.Parameters.AddWithValue("CD_ID", codigo)
'     cmd.Execute()
' The text goes through the same SQL Server rewrite as Connection.Execute. Strings are sent
' untyped, as a quoted literal would be, so they compare case-insensitively with citext columns
' and convert to dates or numbers; Boolean is sent as smallint 1/0 (the schema's bit).
' BACKUP DATABASE ? TO DISK = ? runs pg_dump, as Connection.Execute does for the literal form.

Imports System.Collections
Imports System.Collections.Generic
Imports Npgsql
Imports NpgsqlTypes

Namespace ADODB

    Public Class Command

        Public Property ActiveConnection As Connection
        Public Property CommandText As String = ""
        Public ReadOnly Property Parameters As New Parameters

        Public Function CreateParameter(Optional Name As String = "", Optional Type As DataTypeEnum = DataTypeEnum.adEmpty,
                                        Optional Direction As ParameterDirectionEnum = ParameterDirectionEnum.adParamInput,
                                        Optional Size As Integer = 0, Optional Value As Object = Nothing) As Parameter
            Return New Parameter With {.Name = Name, .Type = Type, .Direction = Direction, .Size = Size, .Value = Value}
        End Function

        Public Function Execute() As Recordset
            If ActiveConnection Is Nothing Then Throw New InvalidOperationException("The connection cannot be used to perform this operation.")
            If Text.RegularExpressions.Regex.IsMatch(CommandText, "^\s*BACKUP\s+DATABASE\s+\?\s+TO\s+DISK\s*=\s*\?\s*$", Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                Return ActiveConnection.Copiar(CStr(Parameters(0).Value), CStr(Parameters(1).Value).Replace("\"c, "/"c))
            End If
            Dim sql = ActiveConnection.Rewrite(CommandText, positional:=True)
            Dim positional = sql.Contains("@adodb_p1")
            Dim ps As New List(Of NpgsqlParameter)
            Dim i = 0
            For Each p As Parameter In Parameters
                i += 1
                Dim np As New NpgsqlParameter(If(positional, "adodb_p" & i, p.Name.TrimStart("@"c)), NpgsqlDbType.Unknown)
                Dim v = If(p.Value, DBNull.Value)
                If TypeOf v Is Boolean Then
                    np.NpgsqlDbType = NpgsqlDbType.Smallint
                    v = CShort(If(CBool(v), 1, 0))
                ElseIf Not TypeOf v Is String Then
                    np = New NpgsqlParameter(np.ParameterName, v)
                End If
                np.Value = v
                ps.Add(np)
            Next
            Return ActiveConnection.Run(sql, ps)
        End Function

    End Class

    Public Class Parameters
        Implements IEnumerable

        Private ReadOnly _list As New List(Of Parameter)

        Public Sub Append(Parameter As Parameter)
            _list.Add(Parameter)
        End Sub

        Public Function AddWithValue(Name As String, Value As Object) As Parameter
            Dim p As New Parameter With {.Name = Name, .Value = Value}
            _list.Add(p)
            Return p
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return _list.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Parameter
            Get
                If TypeOf Index Is String Then Return _list.Find(Function(p) String.Equals(p.Name.TrimStart("@"c), CStr(Index).TrimStart("@"c), StringComparison.OrdinalIgnoreCase))
                Return _list(CInt(Index))
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _list.GetEnumerator()
        End Function

    End Class

    Public Class Parameter
        Public Property Name As String = ""
        Public Property Type As DataTypeEnum
        Public Property Direction As ParameterDirectionEnum = ParameterDirectionEnum.adParamInput
        Public Property Size As Integer
        Public Property Value As Object
    End Class

End Namespace
