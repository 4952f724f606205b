' Stand-in for the FendaVel accounting program: its customer record (klant) as the gateway hands
' it out. The object holds one customer; Write stores a copy in the open administration and Read
' fills the object from it. Extra fields are defined by the first value set under a new name.
Imports System.Reflection

<Serializable>
Public Class clsGWKlant
    Inherits clsGWExtraVeldenRecord
    Public Property prpRelatieCode As Integer
    Public Property prpRelatieCodeFactuurNaar As Integer
    Public Property prpNaam As String
    Public Property prpVestigingAdresContactpersoon As String
    Public Property prpVestigingAdres As String
    Public Property prpVestigingAdresPostcode As String
    Public Property prpWebSiteUrl As String
    Public Property prpKvkNummer As Integer
    Public Property prpCreditCardNummer As Integer
    Public Property prpCreditCardNummer2 As String
    Public Property prpAanmanen As Integer
    Public Property prpVestigingAdresPlaats As String
    Public Property prpVestigingAdresLandID As Integer
    Public Property prpCorrespondentieAdresContactpersoon As String
    Public Property prpCorrespondentieAdres As String
    Public Property prpCorrespondentieAdresPostcode As String
    Public Property prpCorrespondentieAdresPlaats As String
    Public Property prpCorrespondentieAdresLandID As Integer
    Public Property prpTelefoon As String
    Public Property prpTelefoonMobiel As String
    Public Property prpFax As String
    Public Property prpEmail As String
    Public Property prpOfferteEmailAdres As String
    Public Property prpOfferteCcEmailAdres As String
    Public Property prpBevestigingEmailAdres As String
    Public Property prpBevestigingCcEmailAdres As String
    Public Property prpFactuurEmailAdres As String
    Public Property prpFactuurCcEmailAdres As String
    Public Property prpAanmaningEmailAdres As String
    Public Property prpAanmaningCcEmailAdres As String
    Public Property prpElektronischFactureren As Boolean
    Public Property prpUblBestandAlsBijlage As Boolean
    Public Property prpOfferteEmailen As Boolean
    Public Property prpBevestigingEmailen As Boolean
    Public Property prpAanmaningEmailen As Boolean
    Public Property prpBtwNummer As String
    Public Property prpFactuurKorting As Decimal
    Public Property prpKrediettermijn As Integer
    Public Property prpRekeningnummerBank As Integer
    Public Property prpRekeningnummerBank2 As Decimal
    Public Property prpIban As String
    Public Property prpBic As String
    Public Property prpRekeningnummerNaamHouder As String
    Public Property prpRekeningnummerPlaatsHouder As String
    Public Property prpIncasseren As Boolean
    Public Property prpIncassoSoort As Integer
    Public Property prpCorrespondentieAdresAfwijkend As Boolean
    Public Property prpMemo As String
    Public Property prpKredietLimiet As Decimal
    Private varNonActief As Boolean

    ''' <summary>
    ''' No gateway call makes a customer inactive, so a customer stays active.
    ''' </summary>
    Public ReadOnly Property prpNonActiefGet As Boolean
        Get
            Return varNonActief
        End Get
    End Property

    ''' <summary>
    ''' Debit less credit of the journal lines booked on this customer.
    ''' </summary>
    Public ReadOnly Property prpOpenstaandSaldo As Decimal
        Get
            Return mtdAdmi("prpOpenstaandSaldo").varJournaalPosten.SelectMany(Function(p) p.varRegels).Where(Function(r) r.varRelatieSoort = 0 AndAlso r.varRelatieCode = prpRelatieCode).Sum(Function(r) r.varDebet - r.varCredit)
        End Get
    End Property

    ''' <summary>
    ''' Without a different correspondence address, the establishment address serves for both.
    ''' </summary>
    Public Function mtdCorrespondentieAdresAfwijkendInstellen(parCorrespondentieAdresAfwijkend As Boolean) As Boolean
        prpCorrespondentieAdresAfwijkend = parCorrespondentieAdresAfwijkend
        If Not parCorrespondentieAdresAfwijkend Then
            prpCorrespondentieAdresContactpersoon = prpVestigingAdresContactpersoon
            prpCorrespondentieAdres = prpVestigingAdres
            prpCorrespondentieAdresPostcode = prpVestigingAdresPostcode
            prpCorrespondentieAdresPlaats = prpVestigingAdresPlaats
            prpCorrespondentieAdresLandID = prpVestigingAdresLandID
        End If
        Return True
    End Function

    ''' <summary>
    ''' Stores the customer under its relation code. Orders keep only the relation code, so there
    ''' is nothing in them to update.
    ''' </summary>
    Public Function mtdGWayKlantWriteOrderUpdate(parUpdateOrders As Boolean) As Boolean
        Dim varAdmi As clsAdministratie = mtdAdmi("mtdGWayKlantWrite")
        If prpRelatieCode <= 0 Then
            Throw mtdFout("mtdGWayKlantWrite", "De klant heeft geen relatiecode.")
        End If
        varAdmi.varKlanten(prpRelatieCode) = mtdKopie(Me)
        Return True
    End Function

    Public Function mtdGWayKlantRead(parRelatieCode As Integer) As Boolean
        Dim varKlant As clsGWKlant = Nothing
        If mtdAdmi("mtdGWayKlantRead").varKlanten.TryGetValue(parRelatieCode, varKlant) Then
            mtdVeldenKopieren(varKlant, Me)
            Return True
        End If
        mtdGWayKlantClear()
        Return False
    End Function

    ''' <summary>
    ''' Reads the customer with the next higher relation code.
    ''' </summary>
    Public Function mtdGWayKlantReadNext() As Boolean
        Dim varVolgende As Integer = mtdAdmi("mtdGWayKlantReadNext").varKlanten.Keys.FirstOrDefault(Function(k) k > prpRelatieCode)
        Return varVolgende > 0 AndAlso mtdGWayKlantRead(varVolgende)
    End Function

    Public Function mtdGWayLandIDRead(parLandCode As String, parLandnaam As String) As Integer
        Return mtdLandID(parLandCode, parLandnaam)
    End Function

    Public Sub mtdGWayKlantClear()
        mtdVeldenKopieren(New clsGWKlant(), Me)
    End Sub

    Public Function mtdRelatieCodeAutomatischBepalen() As Integer
        Dim varKlanten As SortedList(Of Integer, clsGWKlant) = mtdAdmi("mtdRelatieCodeAutomatischBepalen").varKlanten
        prpRelatieCode = If(varKlanten.Count = 0, 1, varKlanten.Keys(varKlanten.Count - 1) + 1)
        Return prpRelatieCode
    End Function

    Friend Overrides Function mtdExtraVeldDefinities(parMethodNaam As String) As List(Of clsExtraVeld)
        Return mtdAdmi(parMethodNaam).varKlantExtraVelden
    End Function

    Public Function mtdGWayKlantKortinggroepLijst() As String
        Return mtdLijst(mtdAdmi("mtdGWayKlantKortinggroepLijst").varKortinggroepen)
    End Function

    ''' <summary>
    ''' The customer's standing mandates that are not withdrawn, as "Omschrijving;MandaatID".
    ''' </summary>
    Public Function mtdGwayDoorlopendeIncassoLijst(parRelatieCode As Integer) As String
        Return mtdLijst(mtdAdmi("mtdGwayDoorlopendeIncassoLijst").varMandaten.Where(Function(m) m.varRelatieCode = parRelatieCode AndAlso Not m.varIntrekkingsDatum.HasValue).Select(Function(m) m.varOmschrijving & ";" & m.varID))
    End Function

    Public Sub mtdGwayDoorlopendeIncassoToevoegen(parRelatieCode As Integer, parIncassoSoort As Integer, parOmschrijving As String, parMachtigingsDatum As Date, parKenmerk As String)
        Dim varAdmi As clsAdministratie = mtdAdmi("mtdGwayDoorlopendeIncassoToevoegen")
        If Not varAdmi.varKlanten.ContainsKey(parRelatieCode) Then
            Throw mtdFout("mtdGwayDoorlopendeIncassoToevoegen", "Klant {0} bestaat niet.", parRelatieCode)
        End If
        varAdmi.varMandaten.Add(New clsMandaat With {.varID = varAdmi.mtdVolgende("Mandaat"), .varRelatieCode = parRelatieCode, .varIncassoSoort = parIncassoSoort, .varOmschrijving = parOmschrijving, .varDatum = parMachtigingsDatum, .varKenmerk = parKenmerk})
    End Sub

    Private Function mtdMandaat(parMethodNaam As String, parMandaadId As Integer) As clsMandaat
        Dim varMandaat As clsMandaat = mtdAdmi(parMethodNaam).varMandaten.Find(Function(m) m.varID = parMandaadId)
        If varMandaat Is Nothing Then
            Throw mtdFout(parMethodNaam, "Machtiging {0} bestaat niet.", parMandaadId)
        End If
        Return varMandaat
    End Function

    Public Sub mtdGwayDoorlopendeIncassoWijzigen(parMandaadId As Integer, parOmschrijving As String, parMachtigingsDatum As Date, parKenmerk As String, parWijzigSequenceType As Boolean)
        Dim varMandaat As clsMandaat = mtdMandaat("mtdGwayDoorlopendeIncassoWijzigen", parMandaadId)
        varMandaat.varOmschrijving = parOmschrijving
        varMandaat.varDatum = parMachtigingsDatum
        varMandaat.varKenmerk = parKenmerk
        varMandaat.varSequenceTypeGewijzigd = parWijzigSequenceType
    End Sub

    Public Sub mtdGwayDoorlopendeIncassoIntrekken(parMandaadId As Integer, parIntrekkingsDatum As Date)
        mtdMandaat("mtdGwayDoorlopendeIncassoIntrekken", parMandaadId).varIntrekkingsDatum = parIntrekkingsDatum
    End Sub

    ''' <summary>
    ''' All mandates the customer ever had, withdrawn ones included.
    ''' </summary>
    Public Function mtdGWayMandaadHistorieAantal(relatieCode As Integer) As Integer
        Return mtdAdmi("mtdGWayMandaadHistorieAantal").varMandaten.Where(Function(m) m.varRelatieCode = relatieCode).Count()
    End Function
End Class
