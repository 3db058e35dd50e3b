''' <summary>
''' Brings the application's database in line with the running program at the point Conversioni is
''' called. Conversioni reads the stored version from the Release table, runs the migration steps in
''' a fixed order, and then writes the program's own version back. All steps work through the shared
''' connection Base. ConvertiDaIntrastat2013 copies registry data from a previous year's database
''' once, Conversioni101 adds a missing country row, and Conversioni107 reloads the combined
''' nomenclature table from a CSV file. Conversioni107 reads that file through the ODBC text driver,
''' using a schema.ini written by CreateSchemaFile, while VerificaEsistenzaTabella checks whether a
''' table can be queried.
''' </summary>
Module basConversioni

    ''' <summary>
    ''' The program version as nine digits, three per part, for example version 1.7.3 becomes
    ''' "001007003".
    ''' </summary>
    Dim VersioneCheConverte As String
    ''' <summary>
    ''' The database version in the same nine-digit form, taken from the Release table.
    ''' </summary>
    Dim VersioneDatabase As String
    Dim Fase As String = ""

    Public Function Conversioni() As Boolean

        ' Any error jumps to Errore, which logs it through GestioneERRORE and resumes at the next
        ' statement, so a failing step does not stop the steps after it.
        On Error GoTo Errore

        Dim RsVersione As New ADODB.Recordset

        '-------------------------------------------------------------------------------------------------
        'Determino qual'è la versione del database
        '-------------------------------------------------------------------------------------------------
        VersioneCheConverte = Format(My.Application.Info.Version.Major, "000") & Format(My.Application.Info.Version.Minor, "000") & Format(My.Application.Info.Version.Revision, "000")
        ' The default of 1.0.0 stays in place when Release has no row or any of its three parts is
        ' null or not numeric.
        VersioneDatabase = "001000000"
        ' Only the first row of Release is examined.
        RsVersione.Open("SELECT * FROM Release", Base, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic)
        If Not RsVersione.EOF Then
            If Not IsDBNull(RsVersione.Fields("Major").Value) Then
                If IsNumeric(RsVersione.Fields("Major").Value) Then
                    If Not IsDBNull(RsVersione.Fields("Minor").Value) Then
                        If IsNumeric(RsVersione.Fields("Minor").Value) Then
                            If Not IsDBNull(RsVersione.Fields("Revision").Value) Then
                                If IsNumeric(RsVersione.Fields("Revision").Value) Then
                                    ' Each part is padded to three digits, for example Major 2,
                                    ' Minor 5 and Revision 12 give "002005012".
                                    VersioneDatabase = Format(CInt(RsVersione.Fields("Major").Value), "000") & Format(CInt(RsVersione.Fields("Minor").Value), "000") & Format(CInt(RsVersione.Fields("Revision").Value), "000")
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
        RsVersione.Close()

        '-------------------------------------------------------------------------------------------------
        'Se il programma è stato appena installato allora i dati in Anagrafve generali non ci sono.
        '-------------------------------------------------------------------------------------------------
        ConvertiDaIntrastat2013()

        '-------------------------------------------------------------------------------------------------
        'Fasi di conversione
        '-------------------------------------------------------------------------------------------------
        Conversioni101()
        ' Each step checks its own condition before changing data, so running the whole sequence
        ' again on an up-to-date database leaves it as it is.
        Conversioni107()


        Conversioni = True
        If Conversioni = True Then

            '-------------------------------------------------------------------------------------------------
            'Aggiorno il numero di versione nel database
            '-------------------------------------------------------------------------------------------------
            RsVersione.Open("SELECT * FROM Release", Base, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic)
            ' When Release is empty a row is created, otherwise its first row is overwritten with
            ' the current version.
            If RsVersione.EOF Then
                RsVersione.AddNew()
            End If
            ' The parts are stored as zero-padded text, for example a minor version of 7 is saved
            ' as "007".
            RsVersione.Fields("Major").Value = Format(My.Application.Info.Version.Major, "000")
            RsVersione.Fields("Minor").Value = Format(My.Application.Info.Version.Minor, "000")
            RsVersione.Fields("Revision").Value = Format(My.Application.Info.Version.Revision, "000")
            RsVersione.Update()
            RsVersione.Close()

        End If
        ' Leaving here keeps normal execution from falling into the error handler below.
        Exit Function

Errore:
        GestioneERRORE("Conversioni")
        Resume Next

    End Function

    ''' <summary>
    ''' Runs only while the registry flag Conversione2013 is "No", which is also the default when
    ''' the flag is missing. It copies data only if the local Anagrafiche table is empty and the
    ''' path stored by the previous program points to an existing file. The flag is then set to "Si"
    ''' whether or not anything was copied, so the import is attempted only once.
    ''' </summary>
    Private Sub ConvertiDaIntrastat2013()
        Dim Connessione As ADODB.Connection
        Dim Connessione2013 As String = ""

        Connessione = New ADODB.Connection

        Dim Scelta As String
        Dim RsIn As ADODB.Recordset
        Dim RsOut As New ADODB.Recordset
        RsIn = New ADODB.Recordset
        Dim RsOut2 As New ADODB.Recordset

        Scelta = GetSetting("Intrastat2014", "Costanti", "Conversione2013", "No")
        If Scelta = "No" Then
            RsOut.Open("SELECT * FROM Anagrafiche", Base, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic)
            If RsOut.EOF = True Then
                Connessione2013 = GetSetting("Intrastat2013", "Costanti", "Connessione", "")
                If Trim(Connessione2013) <> "" Then
                    If IO.File.Exists(Connessione2013) = True Then
                        ' The Jet 4.0 provider opens the older Access file in shared read-write
                        ' mode.
                        Connessione.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Connessione2013 & ";Mode=ReadWrite|Share Deny None;Persist Security Info=False;Jet OLEDB:Database Password=YOUR_DATABASE_PASSWORD;"
                        Connessione.CursorLocation = ADODB.CursorLocationEnum.adUseServer
                        Connessione.Open()
                        ' Finally closes the old connection even when copying throws, and the
                        ' error then reaches the handler in Conversioni.
                        Try
                            RsIn.Open("SELECT * FROM Anagrafiche", Connessione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)
                            ' Each source row is appended field by field, so only the listed
                            ' columns are carried over.
                            While RsIn.EOF = False
                                RsOut.AddNew()
                                RsOut.Fields("CodiceAna").Value = RsIn.Fields("CodiceAna").Value
                                RsOut.Fields("RagioneSociale").Value = RsIn.Fields("RagioneSociale").Value
                                RsOut.Fields("Nome").Value = RsIn.Fields("Nome").Value
                                RsOut.Fields("CodiceFiscale").Value = RsIn.Fields("CodiceFiscale").Value
                                RsOut.Fields("PartitaIVASigla").Value = RsIn.Fields("PartitaIVASigla").Value
                                RsOut.Fields("PartitaIVA").Value = RsIn.Fields("PartitaIVA").Value

                                RsOut.Fields("Persona").Value = RsIn.Fields("Persona").Value
                                RsOut.Fields("Comune").Value = RsIn.Fields("Comune").Value
                                RsOut.Fields("Provincia").Value = RsIn.Fields("Provincia").Value
                                RsOut.Fields("Sesso").Value = RsIn.Fields("Sesso").Value
                                RsOut.Fields("ComuneNascita").Value = RsIn.Fields("ComuneNascita").Value
                                RsOut.Fields("ProvinciaNascita").Value = RsIn.Fields("ProvinciaNascita").Value
                                RsOut.Fields("DataNascita").Value = RsIn.Fields("DataNascita").Value
                                RsOut.Fields("DelegatoRagioneSociale").Value = RsIn.Fields("DelegatoRagioneSociale").Value
                                RsOut.Fields("DelegatoPartitaIVASigla").Value = RsIn.Fields("DelegatoPartitaIVASigla").Value
                                RsOut.Fields("DelegatoPartitaIVA").Value = RsIn.Fields("DelegatoPartitaIVA").Value
                                RsOut.Fields("CodiceUA").Value = RsIn.Fields("CodiceUA").Value
                                RsOut.Fields("SezioneDoganale").Value = RsIn.Fields("SezioneDoganale").Value
                                RsOut.Fields("ProgressivoSede").Value = RsIn.Fields("ProgressivoSede").Value

                                RsOut.Update()
                                RsIn.MoveNext()
                            End While
                            RsIn.Close()

                            ' Country and VAT-code rows are merged on the pair CODICESTATO and
                            ' CODICEIVA, and a pair already present locally is skipped, so no
                            ' duplicates are created.
                            RsIn.Open("SELECT * FROM ANA_CLI_FOR", Connessione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)
                            While RsIn.EOF = False
                                ' Appending "" turns a Null into an empty string, and apostrophes
                                ' are doubled so values like "D'Italia" do not break the SQL
                                ' literal.
                                RsOut2.Open("SELECT * FROM ANA_CLI_FOR WHERE CODICESTATO='" & Replace(RsIn.Fields("CODICESTATO").Value & "", "'", "''") & "' AND CODICEIVA='" & Replace(RsIn.Fields("CODICEIVA").Value & "", "'", "''") & "'", Base, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic)
                                If RsOut2.EOF = True Then
                                    RsOut2.AddNew()
                                    RsOut2.Fields("CODICESTATO").Value = RsIn.Fields("CODICESTATO").Value
                                    RsOut2.Fields("CODICEIVA").Value = RsIn.Fields("CODICEIVA").Value
                                    RsOut2.Fields("DENOMINAZIONE").Value = RsIn.Fields("DENOMINAZIONE").Value
                                    RsOut2.Update()
                                End If
                                RsOut2.Close()
                                RsIn.MoveNext()
                            End While
                        Finally
                            Connessione.Close()
                        End Try

                    End If
                End If
            End If
            RsOut.Close()
            SaveSetting("Intrastat2014", "Costanti", "Conversione2013", "Si")
        End If

    End Sub

    ''' <summary>
    ''' Inserts state code HR only when no row with that code exists, so repeated runs add nothing.
    ''' </summary>
    Private Sub Conversioni101()
        Dim RsOut As New ADODB.Recordset

        RsOut.Open("SELECT * FROM STATO WHERE CODICE='HR'", Base, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic)
        If RsOut.EOF = True Then
            RsOut.AddNew()
            RsOut.Fields("CODICE").Value = "HR"
            RsOut.Fields("DESCRIZIONE").Value = "Croazia"
            RsOut.Update()
        End If
        RsOut.Close()

    End Sub

    ''' <summary>
    ''' Acts only when nomenclature.csv is present in the common application data folder. It empties
    ''' NOMENCLATURA_COMBINATA, copies the file next to a schema.ini in the Templates folder, reads
    ''' it through the text driver, and numbers the rows from 1 as ID. The source file is deleted
    ''' afterwards, so each delivered file is imported once.
    ''' </summary>
    Private Sub Conversioni107()
        Dim FileName As String
        Dim RsOut As ADODB.Recordset
        Dim RsIn As ADODB.Recordset
        Dim sPath As String
        Dim i As Long
        Dim Connessione As ADODB.Connection

        RsOut = New ADODB.Recordset
        RsIn = New ADODB.Recordset

        FileName = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
        FileName = FileName & "\ZallaFen\Intrastat2014\nomenclature.csv"

        If IO.File.Exists(FileName) = True Then

            Base.Execute("DELETE * FROM NOMENCLATURA_COMBINATA")
            i = 1

            sPath = System.Environment.GetFolderPath(Environment.SpecialFolder.Templates) & "\"

            Connessione = New ADODB.Connection

            ' The text driver looks for schema.ini in the same folder as the CSV, so it must be
            ' written before the connection opens the file. It declares three text columns,
            ' separated by semicolons, with no header row.
            CreateSchemaFile(sPath, "nomenclature.csv", 3)
            If IO.File.Exists(sPath & "nomenclature.csv") Then
                ' Any earlier copy is removed first, because File.Copy without the overwrite flag
                ' throws when the target already exists.
                Kill(sPath & "nomenclature.csv")
            End If

            IO.File.Copy(FileName, sPath & "nomenclature.csv")

            ' DBQ and DefaultDir point at the folder, and each file in it acts as a table, which
            ' is why the SELECT below names the file.
            Connessione.ConnectionString = "Provider=MSDASQL.1;Persist Security Info=False;Data Source=Text Files;Mode=ReadWrite;Extend Properties= DSN=Text Files;DBQ=" & sPath & ";DefaultDir=" & sPath & ""
            Connessione.Open()

            RsOut.Open("SELECT * FROM NOMENCLATURA_COMBINATA", Base, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic)
            RsIn.Open("SELECT * FROM nomenclature.csv", Connessione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)
            While RsIn.EOF = False
                RsOut.AddNew()
                RsOut.Fields("ID").Value = i
                If Not IsDBNull(RsIn.Fields(0).Value) Then
                    ' The code is trimmed and cut to 8 characters, for example " 01012100 "
                    ' becomes "01012100", and a null becomes an empty string.
                    RsOut.Fields("CODICE").Value = Mid(Trim(RsIn.Fields(0).Value), 1, 8)
                Else
                    RsOut.Fields("CODICE").Value = ""
                End If
                If Not IsDBNull(RsIn.Fields(1).Value) Then
                    RsOut.Fields("DESCRIZIONE").Value = Mid(Trim(RsIn.Fields(1).Value), 1, 255)
                Else
                    RsOut.Fields("DESCRIZIONE").Value = ""
                End If

                ' Joins code and description with a space and caps the result at 255 characters,
                ' for example "01012100" plus "Cavalli" gives "01012100 Cavalli". Only the first
                ' two CSV columns are used.
                RsOut.Fields("fulltext").Value = Mid(RsOut.Fields("CODICE").Value + " " + RsOut.Fields("DESCRIZIONE").Value, 1, 255)

                RsOut.Update()
                i = i + 1
                RsIn.MoveNext()
            End While
            RsOut.Close()
            RsIn.Close()
            Connessione.Close()

            ' Deleting the source file keeps the next call from importing it again.
            Kill(FileName)
        End If
    End Sub

    ''' <summary>
    ''' Overwrites schema.ini in sPath with one section for sFileName, with columns named Col1 to
    ''' ColN and all typed as Text. For example, iNCampi 3 writes Col1 through Col3. MaxScanRows 0
    ''' makes the driver scan every row. The function returns True once writing completes, and any
    ''' I/O exception goes to the caller.
    ''' </summary>
    Public Function CreateSchemaFile(ByVal sPath As String, ByVal sFileName As String, ByVal iNCampi As Integer) As Boolean

        Using w As New IO.StreamWriter(sPath & "schema.ini")

            w.WriteLine("[" & sFileName & "]")
            w.WriteLine("ColNameHeader = False")
            w.WriteLine("CharacterSet = ANSI")
            w.WriteLine("Format = Delimited(;)")
            w.WriteLine("MaxScanRows = 0")
            For i As Integer = 0 To iNCampi - 1
                w.WriteLine("Col" & Format(i + 1, "") & "=Col" & Format(i + 1, "") & "  Text")
            Next i
            CreateSchemaFile = True
            w.Close()

        End Using

    End Function

    ''' <summary>
    ''' Returns True when SELECT TOP 1 on the name succeeds and False on any exception, so any
    ''' failure of the query reads as a missing table. The name is placed into the SQL unchanged, so
    ''' a name that needs brackets must be passed with them.
    ''' </summary>
    Function VerificaEsistenzaTabella(ByVal NOME As String) As Boolean

        Dim rs As New ADODB.Recordset

        VerificaEsistenzaTabella = True

        Try
            rs.Open("SELECT TOP 1 * FROM " & NOME & "", basModulo.Base, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)
            rs.Close()

        Catch ex As Exception
            VerificaEsistenzaTabella = False

        End Try

        rs = Nothing

    End Function

End Module
