' Plain stand-in for the Crystal Reports runtime (a report renderer, which can't be had here): the
' members the program calls. ExportToDisk writes a one-page PDF that lists the report file and its
' formula values, so the code that reads the exported file runs.
Imports System.IO
Imports System.Text

Namespace CrystalDecisions.Shared

    Public Enum ExportFormatType
        PortableDocFormat = 5
    End Enum

    Public Class ConnectionInfo
        Public Property IntegratedSecurity As Boolean
        Public Property ServerName As String
        Public Property DatabaseName As String
        Public Property UserID As String
        Public Property Password As String
    End Class

    Public Class TableLogOnInfo
        Public Property ConnectionInfo As New ConnectionInfo
    End Class

End Namespace

Namespace CrystalDecisions.CrystalReports.Engine

    Public Class Table
        Public Property LogOnInfo As New [Shared].TableLogOnInfo

        Public Sub ApplyLogOnInfo(logOnInfo As [Shared].TableLogOnInfo)
            Me.LogOnInfo = logOnInfo
        End Sub
    End Class

    Public Class Database
        Public ReadOnly Property Tables As New List(Of Table)
    End Class

    Public Class FormulaFieldDefinition
        Public Property Text As String
    End Class

    Public Class DataDefinition
        Private ReadOnly _formulas As New Dictionary(Of String, FormulaFieldDefinition)(StringComparer.OrdinalIgnoreCase)

        Public Property RecordSelectionFormula As String

        Public ReadOnly Property FormulaFields(nome As String) As FormulaFieldDefinition
            Get
                If Not _formulas.ContainsKey(nome) Then _formulas(nome) = New FormulaFieldDefinition
                Return _formulas(nome)
            End Get
        End Property

        Friend ReadOnly Property Formulas As IEnumerable(Of KeyValuePair(Of String, FormulaFieldDefinition))
            Get
                Return _formulas
            End Get
        End Property
    End Class

    Public Class ReportDocument
        Implements IDisposable

        Public Property FileName As String
        Public ReadOnly Property Database As New Database
        Public ReadOnly Property DataDefinition As New DataDefinition

        ''' <summary>
        ''' SetDatabaseLogon has an empty body in this stub, so the user and password are ignored,
        ''' whereas Crystal Reports applies them to the report's tables.
        ''' </summary>
        Public Sub SetDatabaseLogon(usuario As String, senha As String)
        End Sub

        ''' <summary>
        ''' This stub ignores the format and writes a fixed one-page PDF listing the report file
        ''' name, the selection formula and each formula's text, where Crystal Reports renders the
        ''' report's own layout and data.
        ''' </summary>
        Public Sub ExportToDisk(formato As [Shared].ExportFormatType, caminho As String)
            Dim linhas As New List(Of String) From {"Report: " & Path.GetFileName(FileName), "Selection: " & DataDefinition.RecordSelectionFormula}
            linhas.AddRange(DataDefinition.Formulas.Select(Function(f) f.Key & ": " & f.Value.Text))
            File.WriteAllBytes(caminho, Pdf(linhas))
        End Sub

        Private Shared Function Pdf(linhas As List(Of String)) As Byte()
            Dim texto As New StringBuilder("BT /F1 10 Tf 40 800 Td 14 TL")
            For Each linha In linhas
                texto.Append(" (" & linha.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)") & ") '")
            Next
            texto.Append(" ET")
            Dim objetos = {"<< /Type /Catalog /Pages 2 0 R >>",
                           "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
                           "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Contents 4 0 R /Resources << /Font << /F1 5 0 R >> >> >>",
                           "<< /Length " & texto.Length & " >>" & vbLf & "stream" & vbLf & texto.ToString() & vbLf & "endstream",
                           "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>"}
            Dim saida As New StringBuilder("%PDF-1.4" & vbLf)
            Dim posicoes As New List(Of Integer)
            For i = 0 To objetos.Length - 1
                posicoes.Add(saida.Length)
                saida.Append((i + 1) & " 0 obj" & vbLf & objetos(i) & vbLf & "endobj" & vbLf)
            Next
            Dim inicioXref = saida.Length
            saida.Append("xref" & vbLf & "0 " & (objetos.Length + 1) & vbLf & "0000000000 65535 f " & vbLf)
            For Each posicao In posicoes
                saida.Append(posicao.ToString("0000000000") & " 00000 n " & vbLf)
            Next
            saida.Append("trailer << /Size " & (objetos.Length + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & inicioXref & vbLf & "%%EOF")
            Return Encoding.GetEncoding("ISO-8859-1").GetBytes(saida.ToString())
        End Function

        ''' <summary>
        ''' Close and Dispose do nothing in this stub, whereas Crystal Reports closes the loaded
        ''' report and releases its resources.
        ''' </summary>
        Public Sub Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace
