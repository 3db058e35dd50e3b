' Stand-in for ADO (ADODB), a COM library that can't run here. It does the work of the two
' providers that Intrastat2014's connection strings name, with only the members and the SQL that
' the program uses: Jet, whose database file is kept as a DataSet XML file with its schema, and the
' Text driver, whose tables are delimited files read as the folder's schema.ini describes them.

Public Enum CursorTypeEnum
    adOpenKeyset = 1
End Enum

Public Enum LockTypeEnum
    adLockReadOnly = 1
    adLockOptimistic = 3
End Enum

Public Enum CursorLocationEnum
    adUseServer = 2
End Enum

Public Class Connection

    Public ConnectionString As String
    Public CursorLocation As CursorLocationEnum
    Private Dati As DataSet
    Private NomeFile As String
    Private Cartella As String
    Friend Modificato As Boolean

    Public Sub Open()
        Dim Parti As New Common.DbConnectionStringBuilder() With {.ConnectionString = ConnectionString}
        If CStr(Parti("Provider")).StartsWith("MSDASQL") Then
            Cartella = CStr(Parti("DBQ"))
        Else
            NomeFile = CStr(Parti("Data Source"))
            If Not IO.File.Exists(NomeFile) Then Throw New IO.FileNotFoundException("Database not found: " & NomeFile)
            Dati = New DataSet()
            Dati.ReadXml(NomeFile, XmlReadMode.ReadSchema)
        End If
    End Sub

    Public Sub Execute(ByVal Sql As String)
        Dim m = Regex.Match(Sql, "^DELETE\s+(\*\s+)?FROM\s+(\S+)$", RegexOptions.IgnoreCase)
        ' Only DELETE FROM is understood here and any other statement throws
        ' NotSupportedException, while ADO passes any SQL to the provider; the cleared table is
        ' written to the file at once.
        If Not m.Success Then Throw New NotSupportedException(Sql)
        Tabella(m.Groups(2).Value).Rows.Clear()
        Modificato = True
        Salva()
    End Sub

    Public Sub Close()
        Salva()
        Dati = Nothing
    End Sub

    Friend Sub Salva()
        If Modificato Then Dati.WriteXml(NomeFile, XmlWriteMode.WriteSchema)
        Modificato = False
    End Sub

    Friend Function Tabella(ByVal Nome As String) As DataTable
        If Cartella IsNot Nothing Then Return LeggiTesto(Nome)
        Tabella = Dati.Tables(Nome)
        If Tabella Is Nothing Then Throw New DataException("The table " & Nome & " does not exist.")
    End Function

    ' Reads the file Nome in Cartella as its section in schema.ini says; Jet's defaults stand
    ' for what the section leaves out. Empty cells are Null.
    Private Function LeggiTesto(ByVal Nome As String) As DataTable
        Dim t As New DataTable(Nome)
        Dim Impostazioni As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {{"ColNameHeader", "True"}, {"CharacterSet", "ANSI"}, {"Format", "CSVDelimited"}}
        Dim Sezione = ""
        For Each Riga In IO.File.ReadAllLines(IO.Path.Combine(Cartella, "schema.ini"))
            Dim i = Riga.IndexOf("="c)
            If Riga.Trim().StartsWith("[") Then
                Sezione = Riga.Trim(" "c, "["c, "]"c)
            ElseIf i > 0 AndAlso String.Equals(Sezione, Nome, StringComparison.OrdinalIgnoreCase) Then
                Dim Chiave = Riga.Substring(0, i).Trim(), Valore = Riga.Substring(i + 1).Trim()
                If Regex.IsMatch(Chiave, "^Col\d+$", RegexOptions.IgnoreCase) Then
                    t.Columns.Add(Valore.Split(" "c)(0))
                Else
                    Impostazioni(Chiave) = Valore
                End If
            End If
        Next
        Dim CharacterSet = Impostazioni("CharacterSet"), Formato = Impostazioni("Format")
        Dim Codifica = Text.Encoding.GetEncoding(If(CharacterSet.ToUpper() = "ANSI", 1252, CInt(CharacterSet)))
        Using p As New FileIO.TextFieldParser(IO.Path.Combine(Cartella, Nome), Codifica)
            p.SetDelimiters(If(Formato.StartsWith("Delimited("), Formato.Substring(10, 1), ","))
            If CBool(Impostazioni("ColNameHeader")) Then p.ReadFields()
            While Not p.EndOfData
                Dim Campi = p.ReadFields(), r = t.NewRow()
                For i = 0 To Math.Min(Campi.Length, t.Columns.Count) - 1
                    If Campi(i) <> "" Then r(i) = Campi(i)
                Next
                t.Rows.Add(r)
            End While
        End Using
        Return t
    End Function

End Class

Public Class Recordset

    Private Conn As Connection
    Private Tabella As DataTable
    Private Righe As List(Of DataRow)
    Private Posizione As Integer
    Private Nuova As DataRow

    ' SELECT [TOP n] * FROM table [WHERE condition], the condition as DataTable.Select reads it.
    Public Sub Open(ByVal Source As String, ByVal ActiveConnection As Connection, ByVal CursorType As CursorTypeEnum, ByVal LockType As LockTypeEnum)
        Dim m = Regex.Match(Source, "^SELECT\s+(TOP\s+(\d+)\s+)?\*\s+FROM\s+(\S+)(\s+WHERE\s+(.+))?$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        ' Only this single-table SELECT * form is accepted; ADO would pass any query to the
        ' provider.
        If Not m.Success Then Throw New NotSupportedException(Source)
        Tabella = ActiveConnection.Tabella(m.Groups(3).Value)
        Righe = Tabella.Select(m.Groups(5).Value).ToList()
        If m.Groups(2).Success Then Righe = Righe.Take(CInt(m.Groups(2).Value)).ToList()
        Conn = ActiveConnection
        Posizione = 0
        Nuova = Nothing
    End Sub

    Public ReadOnly Property EOF As Boolean
        Get
            Return Posizione >= Righe.Count
        End Get
    End Property

    Public ReadOnly Property Fields(ByVal Indice As Object) As Field
        Get
            Dim Riga = If(Nuova, Righe(Posizione))
            Return New Field(Riga, If(TypeOf Indice Is String, Tabella.Columns(CStr(Indice)), Tabella.Columns(CInt(Indice))))
        End Get
    End Property

    Public Sub MoveNext()
        Posizione += 1
    End Sub

    Public Sub AddNew()
        Nuova = Tabella.NewRow()
    End Sub

    ''' <summary>
    ''' This only marks the connection as changed and the file is written at Close, whereas ADO's
    ''' Update sends the row to the database at once.
    ''' </summary>
    Public Sub Update()
        If Nuova IsNot Nothing Then
            Tabella.Rows.Add(Nuova)
            Righe.Add(Nuova)
            Posizione = Righe.Count - 1
            Nuova = Nothing
        End If
        Conn.Modificato = True
    End Sub

    ' What the recordset changed reaches the database file here.
    Public Sub Close()
        Conn.Salva()
    End Sub

End Class

Public Class Field

    Private ReadOnly Riga As DataRow
    Private ReadOnly Colonna As DataColumn

    Friend Sub New(ByVal Riga As DataRow, ByVal Colonna As DataColumn)
        Me.Riga = Riga
        Me.Colonna = Colonna
    End Sub

    Public Property Value As Object
        Get
            Return Riga(Colonna)
        End Get
        Set(ByVal v As Object)
            Riga(Colonna) = If(v, DBNull.Value)
        End Set
    End Property

End Class
