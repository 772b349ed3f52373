' STAND-IN: the maker's shared library CentralDranolix.Net can't be had here. This class holds only
' the members that EnvioWhatsApp calls.
'
' Format of what the data service's OpenClient returns (the data service stand-in in stubs/Servidor
' writes it): the UTF-8 bytes of a Base64 text; that text holds, GZip-compressed, the XML of a
' DataSet with one table, written with its schema so that the column types are kept.
Imports System.IO
Imports System.IO.Compression
Imports System.Text

''' <summary>
''' One query's rows with a cursor, and the columns of a row being built for an INSERT.
''' </summary>
Public Class Recordset
#Region "Enumerações"
    '###################################################################################################################
    ''' <summary>
    ''' How Insert writes a value: tpInteger as given, so an expression such as GETDATE() passes;
    ''' tpCharacter quoted.
    ''' </summary>
    Public Enum TP
        tpInteger
        tpCharacter
    End Enum
#End Region

#Region "Variáveis Privadas"
    '###################################################################################################################
    Private fLinha As Integer
    Private ReadOnly fCampos As New List(Of Tuple(Of String, Object, TP))
#End Region

#Region "Variáveis Publicas"
    '###################################################################################################################
    Public Property DataTable As New DataTable
    Public Property EOF As Boolean = True
#End Region

#Region "Métodos Públicos"
    '###################################################################################################################
    Public Function GetString(byDados As Byte()) As String
        Return Encoding.UTF8.GetString(byDados)
    End Function
    '-------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Reads the rows from the compressed text and puts the cursor on the first row.
    ''' </summary>
    Public Sub SetXMLDecompress(byTexto As String)
        Dim vDataSet As New DataSet
        Using vGZip As New GZipStream(New MemoryStream(Convert.FromBase64String(byTexto)), CompressionMode.Decompress)
            vDataSet.ReadXml(vGZip, XmlReadMode.ReadSchema)
        End Using
        DataTable = vDataSet.Tables(0)
        fLinha = 0
        EOF = DataTable.Rows.Count = 0
    End Sub
    '-------------------------------------------------------------------------------------------------------------------
    Public Sub MoveNext()
        fLinha += 1
        EOF = fLinha >= DataTable.Rows.Count
    End Sub
    '-------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' The current row's value of the column.
    ''' </summary>
    Public Function Fields(byNome As String) As Object
        Return DataTable.Rows(fLinha)(byNome)
    End Function
    '-------------------------------------------------------------------------------------------------------------------
    Public Sub Clear()
        fCampos.Clear()
    End Sub
    '-------------------------------------------------------------------------------------------------------------------
    Public Sub Add(byNome As String, byValor As Object, byTipo As TP)
        fCampos.Add(Tuple.Create(byNome, byValor, byTipo))
    End Sub
    '-------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' "(columns) VALUES (values)" of the columns added since Clear.
    ''' </summary>
    Public Function Insert(byOpcao As Boolean) As String
        Dim vValores = fCampos.Select(Function(x) If(x.Item3 = TP.tpCharacter, "'" & CStr(x.Item2).Replace("'", "''") & "'", CStr(x.Item2)))
        Return "(" & String.Join(", ", fCampos.Select(Function(x) x.Item1)) & ") VALUES (" & String.Join(", ", vValores) & ")"
    End Function
#End Region
End Class
