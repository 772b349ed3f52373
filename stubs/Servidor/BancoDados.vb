' STAND-IN: SQLite stands in for the store's SQL Server databases (GERAL and WEBMESSAGES in one file).
' Only the T-SQL that EnvioWhatsApp's queries use is translated.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Public Class BancoDados
#Region "Variáveis Privadas"
    '###################################################################################################################
    Private ReadOnly fConexao As String
#End Region

#Region "Variáveis Publicas"
    '###################################################################################################################
    ''' <summary>
    ''' The gateway's outbox, beside the database file.
    ''' </summary>
    Public ReadOnly CaixaDeSaida As String
#End Region

#Region "Construtores"
    '###################################################################################################################
    ''' <summary>
    ''' A new file gets the tables of Esquema.sql, then the rows of byDados when given.
    ''' </summary>
    Public Sub New(byArquivo As String, Optional byDados As String = "")
        Dim blnNovo As Boolean = Not File.Exists(byArquivo)
        fConexao = "Data Source=" & byArquivo & ";Version=3"
        CaixaDeSaida = Path.ChangeExtension(Path.GetFullPath(byArquivo), ".saida.txt")
        SqliteFunction.RegisterFunction(GetType(FuncaoGetDate))
        SqliteFunction.RegisterFunction(GetType(FuncaoCharIndex))
        If blnNovo Then
            Using vEsquema As New StreamReader(GetType(BancoDados).Assembly.GetManifestResourceStream("Esquema.sql"))
                Executar(vEsquema.ReadToEnd())
            End Using
            If byDados <> "" Then Executar(File.ReadAllText(byDados))
        End If
    End Sub
#End Region

#Region "Métodos Públicos"
    '###################################################################################################################
    ''' <summary>
    ''' Runs SQLite SQL with its ? parameters.
    ''' </summary>
    Public Sub Executar(bySql As String, ParamArray byValores As Object())
        Using vConexao As New SqliteConnection(fConexao)
            vConexao.Open()
            Criar(vConexao, bySql, byValores).ExecuteNonQuery()
        End Using
    End Sub
    '-------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' The rows of SQLite SQL with its ? parameters, each column typed by its first value.
    ''' </summary>
    Public Function Consultar(bySql As String, byTabela As String, ParamArray byValores As Object()) As DataTable
        Using vConexao As New SqliteConnection(fConexao)
            vConexao.Open()
            Return Ler(Criar(vConexao, bySql, byValores), byTabela)
        End Using
    End Function
    '-------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Runs the T-SQL that EnvioWhatsApp sends; a batch with Declare keeps its variables between its
    ''' statements and answers the rows of its last one.
    ''' </summary>
    Public Function ExecutarTSql(bySql As String, byTabela As String) As DataTable
        Dim vSql As String = Traduzir(bySql)
        Using vConexao As New SqliteConnection(fConexao)
            vConexao.Open()
            If Not Regex.IsMatch(vSql, "^\s*Declare\b", RegexOptions.IgnoreCase) Then Return Ler(Criar(vConexao, vSql, {}), byTabela)

            Dim vVariaveis As New Dictionary(Of String, Object)
            For Each vDeclare As Match In Regex.Matches(vSql, "\bDeclare\s+@(\w+)\s+\w+\s*;", RegexOptions.IgnoreCase)
                vVariaveis(vDeclare.Groups(1).Value) = DBNull.Value
            Next
            vSql = Regex.Replace(vSql, "\bDeclare\s+@\w+\s+\w+\s*;", "", RegexOptions.IgnoreCase)

            Dim vResultado As DataTable = Nothing
            For Each vInstrucao In Regex.Split(vSql, "(?=\b(?:Set|Select)\b)", RegexOptions.IgnoreCase).Where(Function(x) x.Trim() <> "")
                Dim vAtribuicao = Regex.Match(vInstrucao, "^\s*(?:Set|Select)\s+@(\w+)\s*=\s*(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                Dim vComando = Criar(vConexao, "SELECT " & If(vAtribuicao.Success, vAtribuicao.Groups(2).Value, vInstrucao.Trim().Substring(6)), {})
                For Each vVariavel In vVariaveis
                    vComando.Parameters.Add(New SqliteParameter("@" & vVariavel.Key, vVariavel.Value))
                Next
                vResultado = Ler(vComando, byTabela)
                ' As in T-SQL, the last row is assigned and no row leaves the variable as it was.
                If vAtribuicao.Success AndAlso vResultado.Rows.Count > 0 Then
                    vVariaveis(vAtribuicao.Groups(1).Value) = vResultado.Rows(vResultado.Rows.Count - 1)(0)
                End If
            Next
            Return vResultado
        End Using
    End Function
#End Region

#Region "Métodos Privados"
    '###################################################################################################################
    Private Function Criar(byConexao As SqliteConnection, bySql As String, byValores As Object()) As SqliteCommand
        Dim vComando As New SqliteCommand(bySql, byConexao)
        For Each vValor In byValores
            vComando.Parameters.Add(New SqliteParameter With {.Value = vValor})
        Next
        Return vComando
    End Function
    '-------------------------------------------------------------------------------------------------------------------
    Private Function Ler(byComando As SqliteCommand, byTabela As String) As DataTable
        Dim vTabela As New DataTable(If(byTabela = "", "Tabela", byTabela))
        Dim vLinhas As New List(Of Object())
        Using vLeitor = byComando.ExecuteReader()
            While vLeitor.Read()
                Dim vValores(vLeitor.FieldCount - 1) As Object
                vLeitor.GetValues(vValores)
                vLinhas.Add(vValores)
            End While
            For i As Integer = 0 To vLeitor.FieldCount - 1
                Dim vIndice As Integer = i
                Dim vPrimeiro = vLinhas.Select(Function(x) x(vIndice)).FirstOrDefault(Function(x) Not IsDBNull(x))
                vTabela.Columns.Add(vLeitor.GetName(i), If(vPrimeiro Is Nothing, GetType(String), vPrimeiro.GetType()))
            Next
        End Using
        vLinhas.ForEach(Sub(x) vTabela.Rows.Add(x))
        Return vTabela
    End Function
    '-------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' T-SQL to SQLite: Base..Tabela, ISNULL, + joining text and TOP n, also in a subquery.
    ''' GETDATE and CHARINDEX are functions of the connection; SUBSTRING and [brackets] pass as they are.
    ''' </summary>
    Private Function Traduzir(bySql As String) As String
        Dim vSql As String = Regex.Replace(bySql, "\b\w+\.\.", "")
        vSql = Regex.Replace(vSql, "\bISNULL\s*\(", "IFNULL(", RegexOptions.IgnoreCase)
        vSql = Regex.Replace(vSql, "'(?:[^']|'')*'|\+", Function(x) If(x.Value = "+", "||", x.Value))

        Dim vTop As Match = Regex.Match(vSql, "\bTOP\s+(\d+)\s", RegexOptions.IgnoreCase)
        While vTop.Success
            ' The statement ends where its parenthesis closes, or at the end; texts are skipped.
            Dim vFim As Integer = vTop.Index + vTop.Length
            Dim vNivel As Integer = 0
            Dim blnTexto As Boolean = False
            While vFim < vSql.Length AndAlso vNivel >= 0
                If vSql(vFim) = "'"c Then blnTexto = Not blnTexto
                If Not blnTexto AndAlso vSql(vFim) = "("c Then vNivel += 1
                If Not blnTexto AndAlso vSql(vFim) = ")"c Then vNivel -= 1
                vFim += 1
            End While
            If vNivel < 0 Then vFim -= 1
            vSql = vSql.Substring(0, vTop.Index) & vSql.Substring(vTop.Index + vTop.Length, vFim - vTop.Index - vTop.Length) &
                   " LIMIT " & vTop.Groups(1).Value & " " & vSql.Substring(vFim)
            vTop = Regex.Match(vSql, "\bTOP\s+(\d+)\s", RegexOptions.IgnoreCase)
        End While
        Return vSql
    End Function
#End Region
End Class

''' <summary>
''' GETDATE(): the database's clock, local time, as SQLite writes dates.
''' </summary>
<SqliteFunction(Name:="GETDATE", Arguments:=0, FuncType:=FunctionType.Scalar)>
Public Class FuncaoGetDate
    Inherits SqliteFunction

    Public Overrides Function Invoke(byArgumentos As Object()) As Object
        Return Now.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
    End Function
End Class

''' <summary>
''' CHARINDEX(procurar, texto, inicio): the 1-based position from inicio on, 0 when not found.
''' </summary>
<SqliteFunction(Name:="CHARINDEX", Arguments:=3, FuncType:=FunctionType.Scalar)>
Public Class FuncaoCharIndex
    Inherits SqliteFunction

    Public Overrides Function Invoke(byArgumentos As Object()) As Object
        If IsDBNull(byArgumentos(0)) OrElse IsDBNull(byArgumentos(1)) Then Return DBNull.Value
        Dim vInicio As Integer = Math.Max(CInt(byArgumentos(2)), 1) - 1
        Dim vTexto As String = CStr(byArgumentos(1))
        If vInicio >= vTexto.Length Then Return 0
        Return vTexto.IndexOf(CStr(byArgumentos(0)), vInicio, StringComparison.Ordinal) + 1
    End Function
End Class
