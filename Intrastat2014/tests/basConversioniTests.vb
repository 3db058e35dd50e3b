' The program keeps its settings for the current user: these tests point them at their own
' databases and delete them at the end.
Public Class basConversioniTests
    Implements IDisposable

    ''' <summary>
    ''' Field initializers run in order, so this per-test temporary folder exists before Db and
    ''' NuovoDb below put files in it.
    ''' </summary>
    Private ReadOnly Cartella As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())).FullName
    Private ReadOnly Db As String = NuovoDb("Intrastat2014.mdb")
    ''' <summary>
    ''' Unlike Db, this path is fixed and outside Cartella, so Dispose does not delete it;
    ''' AllAvvioIlDatabaseVieneAggiornato checks that Main removes the file itself.
    ''' </summary>
    Private ReadOnly Csv As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "ZallaFen", "Intrastat2014", "nomenclature.csv")

    Public Sub New()
        IO.Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.Templates))
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(Csv))
        SaveSetting("Intrastat2014", "Costanti", "Connessione", Db)
        ' "No" makes Main attempt the conversion from 2013; AllAvvioIlDatabaseVieneAggiornato
        ' expects it to become "Si" afterwards.
        SaveSetting("Intrastat2014", "Costanti", "Conversione2013", "No")
        SaveSetting("Intrastat2013", "Costanti", "Connessione", "")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Deleting the whole application key means each test starts again from the values the
        ' constructor sets.
        DeleteSetting("Intrastat2014")
        DeleteSetting("Intrastat2013")
        IO.Directory.Delete(Cartella, True)
    End Sub

    ' A copy of the empty database that ships with the program, with these rows added.
    Private Function NuovoDb(ByVal Nome As String, ParamArray Righe()() As String) As String
        ' Calling it again with "Intrastat2014.mdb" overwrites Db, because the name resolves to
        ' the same path in Cartella.
        NuovoDb = IO.Path.Combine(Cartella, Nome)
        Dim ds = Leggi(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Intrastat2014.mdb"))
        For Each Riga In Righe
            ' The first item names the table and the rest are column values in order, e.g.
            ' {"ANA_CLI_FOR", "FR", "123", "D'Amico"} adds a three-value row to ANA_CLI_FOR.
            ds.Tables(Riga(0)).Rows.Add(Riga.Skip(1).ToArray())
        Next
        ' DataSet XML with its schema is the format the ADODB connection reads when it opens.
        ds.WriteXml(NuovoDb, XmlWriteMode.WriteSchema)
    End Function

    Private Shared Function Leggi(ByVal File As String) As DataSet
        Leggi = New DataSet()
        Leggi.ReadXml(File, XmlReadMode.ReadSchema)
    End Function

    Private Function Righe(ByVal Tabella As String, ByVal Colonna As String) As String()
        ' The file is read again on every call, so results reflect what Main saved when it closed
        ' the connection.
        Return Leggi(Db).Tables(Tabella).Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(Colonna))).ToArray()
    End Function

    <Fact>
    Public Sub AllAvvioIlDatabaseVieneAggiornato()
        Dim Db2013 = NuovoDb("Intrastat2013.mdb", {"Anagrafiche", "A1", "Rossi Srl"}, {"ANA_CLI_FOR", "FR", "123", "D'Amico"}, {"ANA_CLI_FOR", "DE", "456", "Muller 2013"})
        NuovoDb("Intrastat2014.mdb", {"ANA_CLI_FOR", "DE", "456", "Muller"})
        SaveSetting("Intrastat2013", "Costanti", "Connessione", Db2013)
        ' The third field "x" is ignored; fulltext is code, a space, then description.
        IO.File.WriteAllText(Csv, "01012100;Cavalli vivi;x" & vbCrLf, Text.Encoding.GetEncoding(1252))

        basModulo.Main()

        Dim v = GetType(basModulo).Assembly.GetName().Version
        Assert.Equal({Format(v.Major, "000"), Format(v.Minor, "000"), Format(v.Revision, "000")}, {Righe("Release", "Major")(0), Righe("Release", "Minor")(0), Righe("Release", "Revision")(0)})
        Assert.Equal({"Croazia"}, Righe("STATO", "DESCRIZIONE"))
        Assert.Equal({"Rossi Srl"}, Righe("Anagrafiche", "RagioneSociale"))
        Assert.Equal({"Muller", "D'Amico"}, Righe("ANA_CLI_FOR", "DENOMINAZIONE"))
        Assert.Equal("Si", GetSetting("Intrastat2014", "Costanti", "Conversione2013"))
        Assert.Equal({"01012100 Cavalli vivi"}, Righe("NOMENCLATURA_COMBINATA", "fulltext"))
        Assert.False(IO.File.Exists(Csv))
    End Sub

    <Fact>
    Public Sub UnaSecondaEsecuzioneNonAggiungeNullaDueVolte()
        IO.File.WriteAllText(Csv, "1;A" & vbLf & "2;B")
        basModulo.Main()
        ' After the second run the table holds only "3 C" with ID "1", so the import replaces
        ' earlier rows instead of appending; Release and STATO still have one row each.
        IO.File.WriteAllText(Csv, "3;C")
        basModulo.Main()

        Assert.Single(Righe("Release", "Major"))
        Assert.Equal({"HR"}, Righe("STATO", "CODICE"))
        Assert.Equal({"1"}, Righe("NOMENCLATURA_COMBINATA", "ID"))
        Assert.Equal({"3 C"}, Righe("NOMENCLATURA_COMBINATA", "fulltext"))
    End Sub

    <Fact>
    Public Sub LaConversioneDal2013LasciaStareAnagraficheNonVuote()
        ' With Anagrafiche already filled, neither Anagrafiche nor ANA_CLI_FOR is copied from
        ' 2013.
        NuovoDb("Intrastat2014.mdb", {"Anagrafiche", "A0", "Bianchi Spa"})
        SaveSetting("Intrastat2013", "Costanti", "Connessione", NuovoDb("Intrastat2013.mdb", {"Anagrafiche", "A1", "Rossi Srl"}, {"ANA_CLI_FOR", "FR", "123", "D'Amico"}))
        basModulo.Main()

        Assert.Equal({"Bianchi Spa"}, Righe("Anagrafiche", "RagioneSociale"))
        Assert.Empty(Righe("ANA_CLI_FOR", "CODICEIVA"))
    End Sub

    <Fact>
    Public Sub LaNomenclaturaTagliaCodiceA8EDescrizioneA255()
        ' The 10-digit code is cut to 8 characters and the description to 255; fulltext, 8 + 1 +
        ' 246, also comes to 255.
        IO.File.WriteAllText(Csv, "0101210099;" & New String("d"c, 300))
        basModulo.Main()

        Assert.Equal({"01012100"}, Righe("NOMENCLATURA_COMBINATA", "CODICE"))
        Assert.Equal({New String("d"c, 255)}, Righe("NOMENCLATURA_COMBINATA", "DESCRIZIONE"))
        Assert.Equal({"01012100 " & New String("d"c, 246)}, Righe("NOMENCLATURA_COMBINATA", "fulltext"))
    End Sub

    <Fact>
    Public Sub UnaFaseCheFallisceVieneSegnalataELaVersioneScritta()
        Dim ds = Leggi(Db)
        ' Without STATO a step of Conversioni fails; it should be reported on standard error while
        ' Release is still written once.
        ds.Tables.Remove("STATO")
        ds.WriteXml(Db, XmlWriteMode.WriteSchema)
        Dim Errori As New IO.StringWriter(), Prima = Console.Error
        Console.SetError(Errori)
        Try
            basModulo.Main()
        Finally
            ' Restored in Finally so a failure inside Main does not leave later tests writing into
            ' Errori.
            Console.SetError(Prima)
        End Try

        Assert.Contains("Conversioni: errore", Errori.ToString())
        Assert.Single(Righe("Release", "Major"))
    End Sub

    <Fact>
    Public Sub VerificaEsistenzaTabellaDiceSeLaTabellaCE()
        ' VerificaEsistenzaTabella works on the module's shared Base, so the test opens it here
        ' without going through Main.
        basModulo.Base = New ADODB.Connection With {.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Db}
        basModulo.Base.Open()
        Assert.True(VerificaEsistenzaTabella("STATO"))
        Assert.False(VerificaEsistenzaTabella("NESSUNA"))
        basModulo.Base.Close()
    End Sub

End Class
