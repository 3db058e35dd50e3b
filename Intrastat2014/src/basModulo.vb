Module basModulo

    Public Base As ADODB.Connection

    ''' <summary>
    ''' The start: opens the database that the setting Connessione names, by default the empty one
    ''' that ships beside the program, brings it up to this version and closes it.
    ''' </summary>
    Sub Main()
        Base = New ADODB.Connection
        Base.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & GetSetting("Intrastat2014", "Costanti", "Connessione", My.Application.Info.DirectoryPath & "\Intrastat2014.mdb") & ";"
        Base.Open()
        Conversioni()
        Base.Close()
    End Sub

    ''' <summary>
    ''' Reports the current error on standard error, with the routine it happened in.
    ''' </summary>
    Public Sub GestioneERRORE(ByVal Routine As String)
        Console.Error.WriteLine(Routine & ": errore " & Err.Number & " - " & Err.Description)
    End Sub

End Module
