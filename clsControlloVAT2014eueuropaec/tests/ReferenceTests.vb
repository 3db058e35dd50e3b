''' <summary>
''' Checks two parts of the VIES client. The first is that matchCode, serialized as an Object, is
''' tagged with the service's types namespace and round-trips Item1 and Item2 as the values "1" and
''' "2". The second is that the completed-event argument classes expose the result array to handlers
''' as named properties, for example name at index 4 and traderCityMatch at index 11. When the
''' arguments carry an error, reading a result throws TargetInvocationException wrapping that error.
''' </summary>
Public Class ReferenceTests

    Private Const TIPI As String = "urn:ec.europa.eu:taxud:vies:services:checkVat:types"

    <Fact>
    Public Sub MatchCodeUsaIValoriDelServizio()
        ' As a value of Object the enum is written with its type, so the type's namespace shows.
        Dim s As New XmlSerializer(GetType(Object), {GetType(matchCode)})
        Dim w As New IO.StringWriter()
        s.Serialize(w, matchCode.Item2)
        Dim x = XElement.Parse(w.ToString())
        Dim tipo = CStr(x.Attribute(XName.Get("type", "http://www.w3.org/2001/XMLSchema-instance"))).Split(":"c)
        Assert.Equal(TIPI, x.GetNamespaceOfPrefix(tipo(0)).NamespaceName)
        Assert.Equal({"matchCode", "2"}, {tipo(1), x.Value})
        Dim xml = "<anyType xmlns:q=""" & TIPI & """ p:type=""q:matchCode"" xmlns:p=""http://www.w3.org/2001/XMLSchema-instance"">1</anyType>"
        Assert.Equal(matchCode.Item1, s.Deserialize(New IO.StringReader(xml)))
    End Sub

    <Fact>
    Public Sub IGestoriRicevonoIRisultatiOLErrore()
        Dim letto As Object = Nothing
        Dim gestore As New checkVatCompletedEventHandler(Sub(o, e) letto = e.name)
        gestore(Nothing, New checkVatCompletedEventArgs({"IT", "123", Date.Today, True, "Rossi", "Roma"}, Nothing, False, Nothing))
        Assert.Equal("Rossi", letto)

        Dim errore As New Exception("VIES non risponde")
        Dim gestoreApprox As New checkVatApproxCompletedEventHandler(Sub(o, e) letto = e.traderCityMatch)
        Dim risultati As Object() = {"IT", "123", Date.Today, True, "Rossi", Nothing, "Via Roma 1", "Via Roma", "00100", "Roma", matchCode.Item1, matchCode.Item2, matchCode.Item1, matchCode.Item1, matchCode.Item2, "WAPIAAAA"}
        gestoreApprox(Nothing, New checkVatApproxCompletedEventArgs(risultati, Nothing, False, Nothing))
        Assert.Equal(matchCode.Item2, letto)
        Dim fallito As New checkVatApproxCompletedEventArgs(risultati, errore, False, Nothing)
        Assert.Same(errore, Assert.Throws(Of TargetInvocationException)(Sub() gestoreApprox(Nothing, fallito)).InnerException)
    End Sub

End Class
