' Stand-in for the FendaVel accounting program: its data. Every administration opened in this
' process is kept in memory for the life of the process, so what a caller writes through one
' gateway object can be read back through another. A new administration starts with a small
' standard set-up (ledger accounts, one sales and one purchase order template, cost centres,
' stock mutation reasons, discount and turnover groups); everything else is what callers give.
Imports System.Reflection
Imports System.Runtime.Serialization.Formatters.Binary

Friend Module modGWayData
    ''' <summary>
    ''' Administrations by folder and name.
    ''' </summary>
    Friend varAdministraties As New Dictionary(Of String, clsAdministratie)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' The administration opened last; customers, articles, invoices and orders work on it.
    ''' </summary>
    Friend varOpenAdmi As clsAdministratie
    ''' <summary>
    ''' Copy of the open administration taken at mtdGWayTransactionBegin, put back by a rollback.
    ''' </summary>
    Friend varTransactie As clsAdministratie
    ''' <summary>
    ''' The last error message per method name, for clsGwaySupport.mtdGWayFoutBoodschap.
    ''' </summary>
    Friend varFoutBoodschappen As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Friend varModuleNiveaus As New SortedDictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    Private varLanden As List(Of RegionInfo)

    ''' <summary>
    ''' Notes the message under the method's name and returns the exception the gateway throws.
    ''' </summary>
    Friend Function mtdFout(parMethodNaam As String, parBoodschap As String, ParamArray parArgs() As Object) As Exception
        Dim varBoodschap As String = String.Format(parBoodschap, parArgs)
        SyncLock varFoutBoodschappen
            varFoutBoodschappen(parMethodNaam) = varBoodschap
        End SyncLock
        Return New InvalidOperationException(varBoodschap)
    End Function

    Friend Function mtdAdmi(parMethodNaam As String) As clsAdministratie
        If varOpenAdmi Is Nothing Then
            Throw mtdFout(parMethodNaam, "Er is geen administratie geopend.")
        End If
        Return varOpenAdmi
    End Function

    ''' <summary>
    ''' A deep copy, so a caller's object and the stored one never share lines or fields.
    ''' </summary>
    Friend Function mtdKopie(Of T)(parObject As T) As T
        Dim varFormatter As New BinaryFormatter()
        Using varStream As New MemoryStream()
            varFormatter.Serialize(varStream, parObject)
            varStream.Position = 0
            Return DirectCast(varFormatter.Deserialize(varStream), T)
        End Using
    End Function

    ''' <summary>
    ''' Copies every field of a stored record into the caller's object (Read and Clear).
    ''' </summary>
    Friend Sub mtdVeldenKopieren(parVan As Object, parNaar As Object)
        Dim varBron As Object = mtdKopie(parVan)
        For Each varVeld As FieldInfo In parNaar.GetType().GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
            varVeld.SetValue(parNaar, varVeld.GetValue(varBron))
        Next
    End Sub

    ''' <summary>
    ''' True for an argument the caller left out (Nothing, Missing, DBNull or an empty string).
    ''' </summary>
    Friend Function mtdWeggelaten(parWaarde As Object) As Boolean
        Return parWaarde Is Nothing OrElse TypeOf parWaarde Is Missing OrElse TypeOf parWaarde Is DBNull OrElse (TypeOf parWaarde Is String AndAlso CStr(parWaarde) = "")
    End Function

    ''' <summary>
    ''' The gateway's lists: one "Omschrijving;Code" entry a line.
    ''' </summary>
    Friend Function mtdLijst(parRegels As IEnumerable(Of String)) As String
        Return String.Join(vbCrLf, parRegels)
    End Function

    ''' <summary>
    ''' The countries the runtime knows, ordered by their two-letter code; a country's ID is its
    ''' place in that order.
    ''' </summary>
    Friend Function mtdLanden() As List(Of RegionInfo)
        If varLanden Is Nothing Then
            Dim varPerCode As New SortedDictionary(Of String, RegionInfo)(StringComparer.Ordinal)
            For Each varCultuur As CultureInfo In CultureInfo.GetCultures(CultureTypes.SpecificCultures)
                Try
                    Dim varRegio As New RegionInfo(varCultuur.Name)
                    If varRegio.TwoLetterISORegionName.Length = 2 AndAlso Char.IsLetter(varRegio.TwoLetterISORegionName(0)) Then
                        varPerCode(varRegio.TwoLetterISORegionName.ToUpperInvariant()) = varRegio
                    End If
                Catch ex As ArgumentException
                End Try
            Next
            varLanden = varPerCode.Values.ToList()
        End If
        Return varLanden
    End Function

    Friend Function mtdLand(parMethodNaam As String, parLandID As Integer) As RegionInfo
        If parLandID < 1 OrElse parLandID > mtdLanden().Count Then
            Throw mtdFout(parMethodNaam, "Land {0} bestaat niet.", parLandID)
        End If
        Return mtdLanden()(parLandID - 1)
    End Function

    ''' <summary>
    ''' Looks a country up by its two- or three-letter code, or by its name when no code is given;
    ''' 0 when none matches.
    ''' </summary>
    Friend Function mtdLandID(parLandCode As String, parLandnaam As String) As Integer
        Dim varLanden As List(Of RegionInfo) = mtdLanden()
        For varIndex As Integer = 0 To varLanden.Count - 1
            Dim varRegio As RegionInfo = varLanden(varIndex)
            If Not String.IsNullOrEmpty(parLandCode) Then
                If String.Equals(parLandCode, varRegio.TwoLetterISORegionName, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(parLandCode, varRegio.ThreeLetterISORegionName, StringComparison.OrdinalIgnoreCase) Then
                    Return varIndex + 1
                End If
            ElseIf String.Equals(parLandnaam, varRegio.EnglishName, StringComparison.OrdinalIgnoreCase) Then
                Return varIndex + 1
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' An extra field by its 1-based index.
    ''' </summary>
    Friend Function mtdExtraVeld(parMethodNaam As String, parVelden As List(Of clsExtraVeld), parIndex As Integer) As clsExtraVeld
        If parIndex < 1 OrElse parIndex > parVelden.Count Then
            Throw mtdFout(parMethodNaam, "Extra veld {0} bestaat niet.", parIndex)
        End If
        Return parVelden(parIndex - 1)
    End Function

    ''' <summary>
    ''' An extra field by its name; a value set under a new name defines the field, its data type
    ''' (enmGWayDataType) following the value.
    ''' </summary>
    Friend Function mtdExtraVeld(parMethodNaam As String, parVelden As List(Of clsExtraVeld), parNaam As String, parNieuweWaarde As Object) As clsExtraVeld
        Dim varVeld As clsExtraVeld = parVelden.Find(Function(v) String.Equals(v.varNaam, parNaam, StringComparison.OrdinalIgnoreCase))
        If varVeld Is Nothing Then
            If mtdWeggelaten(parNieuweWaarde) Then
                Throw mtdFout(parMethodNaam, "Extra veld {0} bestaat niet.", parNaam)
            End If
            Dim varDataType As Integer = 10
            Select Case Type.GetTypeCode(parNieuweWaarde.GetType())
                Case TypeCode.Boolean : varDataType = 1
                Case TypeCode.Byte, TypeCode.Int16, TypeCode.Int32, TypeCode.Int64 : varDataType = 4
                Case TypeCode.Decimal : varDataType = 5
                Case TypeCode.Single, TypeCode.Double : varDataType = 7
                Case TypeCode.DateTime : varDataType = 8
                Case TypeCode.String : If CStr(parNieuweWaarde).Length > 255 Then varDataType = 12
                Case Else : varDataType = 11
            End Select
            varVeld = New clsExtraVeld With {.varNaam = parNaam, .varDataType = varDataType}
            parVelden.Add(varVeld)
        End If
        Return varVeld
    End Function

    ''' <summary>
    ''' A one-page PDF (Helvetica, A4) with one text line per entry.
    ''' </summary>
    Friend Function mtdPdf(parRegels As IEnumerable(Of String)) As Byte()
        Dim varTekst As New Text.StringBuilder("BT /F1 11 Tf 50 800 Td 15 TL")
        For Each varRegel As String In parRegels
            varTekst.Append(" (").Append(varRegel.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)")).Append(") '")
        Next
        varTekst.Append(" ET")
        Dim varObjecten() As String = {
            "<< /Type /Catalog /Pages 2 0 R >>",
            "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
            "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 4 0 R >> >> /Contents 5 0 R >>",
            "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>",
            String.Format("<< /Length {0} >>" & vbLf & "stream" & vbLf & "{1}" & vbLf & "endstream", varTekst.Length, varTekst)}
        Dim varPdf As New Text.StringBuilder("%PDF-1.4" & vbLf)
        Dim varPosities As New List(Of Integer)
        For varIndex As Integer = 0 To varObjecten.Length - 1
            varPosities.Add(varPdf.Length)
            varPdf.AppendFormat("{0} 0 obj" & vbLf & "{1}" & vbLf & "endobj" & vbLf, varIndex + 1, varObjecten(varIndex))
        Next
        Dim varXref As Integer = varPdf.Length
        varPdf.AppendFormat("xref" & vbLf & "0 {0}" & vbLf & "0000000000 65535 f " & vbLf, varObjecten.Length + 1)
        For Each varPositie As Integer In varPosities
            varPdf.AppendFormat("{0:0000000000} 00000 n " & vbLf, varPositie)
        Next
        varPdf.AppendFormat("trailer" & vbLf & "<< /Size {0} /Root 1 0 R >>" & vbLf & "startxref" & vbLf & "{1}" & vbLf & "%%EOF" & vbLf, varObjecten.Length + 1, varXref)
        Return Text.Encoding.GetEncoding(1252).GetBytes(varPdf.ToString())
    End Function
End Module

''' <summary>
''' One administration: its ledger, journal, orders, customers, articles and set-up.
''' </summary>
<Serializable>
Friend Class clsAdministratie
    Friend varFolder As String
    Friend varNaam As String
    Friend varGrootboeken As New List(Of clsGrootboek)
    Friend varJournaalPosten As New List(Of clsGWayJournaalPost)
    Friend varVerkoopOrders As New List(Of clsGWayVerkoopOrder)
    Friend varInkoopOrders As New List(Of clsGWayInkoopOrder)
    Friend varKlanten As New SortedList(Of Integer, clsGWKlant)
    Friend varArtikelen As New SortedList(Of String, clsGWArtikel)(StringComparer.OrdinalIgnoreCase)
    Friend varKlantExtraVelden As New List(Of clsExtraVeld)
    Friend varArtikelExtraVelden As New List(Of clsExtraVeld)
    Friend varMandaten As New List(Of clsMandaat)
    Friend varSjablonen As New List(Of clsSjabloon)
    Friend varKostenPlaatsen As New List(Of String) From {"Algemeen;1", "Verkoop;2", "Inkoop;3"}
    Friend varMutatieRedenen As New List(Of String) From {"Inventarisatie;1", "Breuk;2", "Retour leverancier;3"}
    Friend varKortinggroepen As New List(Of String) From {"Standaard;1", "Groothandel;2"}
    Friend varOmzetgroepen As New List(Of String) From {"Omzet hoog;1", "Omzet laag;2", "Omzet vrijgesteld;3"}
    Private varTellers As New Dictionary(Of String, Integer)

    Friend Sub New(parFolder As String, parNaam As String)
        varFolder = parFolder
        varNaam = parNaam
        ' Groups follow enmGWayGrootboekGroep: 1 kas, 2 bank, 3 giro, 4 verkoop, 5 inkoop,
        ' 7 memoriaal, 8 balans; 0 for profit-and-loss accounts.
        For Each varRekening As String In {"1000;Kas;1", "1100;Bank;2", "1200;Giro;3", "1300;Debiteuren;8", "1400;Btw te vorderen;8", "1500;Btw af te dragen;8", "1600;Crediteuren;8", "1800;Verkoopboek;4", "1900;Inkoopboek;5", "2000;Memoriaal;7", "4000;Algemene kosten;0", "7000;Inkopen;0", "8000;Omzet;0"}
            Dim varDelen() As String = varRekening.Split(";"c)
            varGrootboeken.Add(New clsGrootboek With {.varID = mtdVolgende("Grootboek"), .varNummer = CInt(varDelen(0)), .varOmschrijving = varDelen(1), .varGroep = CInt(varDelen(2))})
        Next
        varSjablonen.Add(New clsSjabloon With {.varID = 1, .varVerkoop = True, .varOmschrijving = "Verkooporder", .varHoofdvelden = {"Referentie klant", "Leverdatum"}, .varRegelvelden = {"Serienummer"}})
        varSjablonen.Add(New clsSjabloon With {.varID = 2, .varVerkoop = False, .varOmschrijving = "Inkooporder", .varHoofdvelden = {"Referentie leverancier"}, .varRegelvelden = {"Partijnummer"}})
    End Sub

    ''' <summary>
    ''' The next number of a kind (journal post, order ID, order number, mandate, ...), from 1.
    ''' </summary>
    Friend Function mtdVolgende(parSoort As String) As Integer
        Dim varWaarde As Integer
        varTellers.TryGetValue(parSoort, varWaarde)
        varTellers(parSoort) = varWaarde + 1
        Return varWaarde + 1
    End Function

    Friend Function mtdGrootboek(parMethodNaam As String, parNummer As Integer) As clsGrootboek
        Dim varGrootboek As clsGrootboek = varGrootboeken.Find(Function(g) g.varNummer = parNummer)
        If varGrootboek Is Nothing Then
            Throw mtdFout(parMethodNaam, "Grootboekrekening {0} bestaat niet.", parNummer)
        End If
        Return varGrootboek
    End Function

    Friend Function mtdSjabloon(parMethodNaam As String, parSjabloonID As Integer, parVerkoop As Boolean) As clsSjabloon
        Dim varSjabloon As clsSjabloon = varSjablonen.Find(Function(s) s.varID = parSjabloonID AndAlso s.varVerkoop = parVerkoop)
        If varSjabloon Is Nothing Then
            Throw mtdFout(parMethodNaam, "Ordersjabloon {0} bestaat niet.", parSjabloonID)
        End If
        Return varSjabloon
    End Function

    ''' <summary>
    ''' Invoices are the journal lines that carry an invoice number (the open item on the relation),
    ''' grouped by relation kind and number; the invoice date is that of the first journal post
    ''' that books it, and the other lines of its posts are what it charges.
    ''' </summary>
    Friend Function mtdFacturen() As List(Of clsFactuur)
        Dim varFacturen As New List(Of clsFactuur)
        For Each varPost As clsGWayJournaalPost In varJournaalPosten
            For Each varRegel As clsGWayJournaalRegel In varPost.varRegels
                If Not String.IsNullOrEmpty(varRegel.varFactuurNummer) Then
                    Dim varFactuur As clsFactuur = varFacturen.Find(Function(f) f.varNummer = varRegel.varFactuurNummer AndAlso f.varRelatieSoort = varRegel.varRelatieSoort)
                    If varFactuur Is Nothing Then
                        varFactuur = New clsFactuur With {.varNummer = varRegel.varFactuurNummer, .varRelatieSoort = varRegel.varRelatieSoort, .varRelatieCode = varRegel.varRelatieCode, .varDatum = varPost.varDatum, .varBetalingsTermijn = varPost.varBetalingsTermijn}
                        varFacturen.Add(varFactuur)
                    End If
                    varFactuur.varRegels.Add(varRegel)
                    If Not varFactuur.varPosten.Contains(varPost) Then varFactuur.varPosten.Add(varPost)
                End If
            Next
        Next
        Return varFacturen
    End Function

    Friend Function mtdFactuur(parMethodNaam As String, parFactuurNummer As String) As clsFactuur
        Dim varFactuur As clsFactuur = mtdFacturen().Find(Function(f) f.varNummer = parFactuurNummer)
        If varFactuur Is Nothing Then
            Throw mtdFout(parMethodNaam, "Factuur {0} bestaat niet.", parFactuurNummer)
        End If
        Return varFactuur
    End Function
End Class

<Serializable>
Friend Class clsGrootboek
    Friend varID As Integer
    Friend varNummer As Integer
    Friend varOmschrijving As String
    Friend varGroep As Integer
End Class

<Serializable>
Friend Class clsSjabloon
    Friend varID As Integer
    Friend varVerkoop As Boolean
    Friend varOmschrijving As String
    Friend varHoofdvelden() As String
    Friend varRegelvelden() As String
End Class

<Serializable>
Friend Class clsExtraVeld
    Friend varNaam As String
    Friend varDataType As Integer
End Class

<Serializable>
Friend Class clsMandaat
    Friend varID As Integer
    Friend varRelatieCode As Integer
    Friend varIncassoSoort As Integer
    Friend varOmschrijving As String
    Friend varDatum As Date
    Friend varKenmerk As String
    Friend varSequenceTypeGewijzigd As Boolean
    Friend varIntrekkingsDatum As Date?
End Class

Friend Class clsFactuur
    Friend varNummer As String
    Friend varRelatieSoort As Integer
    Friend varRelatieCode As Integer
    Friend varDatum As Date
    Friend varBetalingsTermijn As Object
    Friend varRegels As New List(Of clsGWayJournaalRegel)
    Friend varPosten As New List(Of clsGWayJournaalPost)
End Class
