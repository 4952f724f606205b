' Stand-in for the FendaVel accounting program: its article record (artikel) as the gateway hands
' it out. The object holds one article; Write stores a copy in the open administration and Read
' fills the object from it. Extra fields are defined by the first value set under a new name.

<Serializable>
Public Class clsGWArtikel
    Inherits clsGWExtraVeldenRecord
    Friend varArtikelcode As String
    Friend varLeverancierID As Integer
    Friend varLeverancierCode As Integer
    Friend varBestelEenheid As Decimal = 1D
    Friend varMinimaalBestelAantal As Decimal = 1D
    Friend varArtikelKortinggroepID As Integer
    Friend varArtikelOmzetgroepID As Integer
    Friend varAutomatischePrijs As Boolean
    Friend varEenheid As String
    Friend varVerkoopprijs As Decimal
    Friend varInkoopprijs As Decimal
    Friend varMaxKortingsPercentage As Decimal
    Friend varMaxKortingsPercentageGebruiken As Boolean
    Friend varMinimumVoorraad As Decimal
    Friend varVoorraadGewenst As Decimal
    Friend varOmschrijving As String
    Friend varVoorraadControle As Boolean
    Friend varNonActief As Boolean
    Friend varVoorraadTechnisch As Decimal

    Public ReadOnly Property prpArtikelcodeGet As String
        Get
            Return varArtikelcode
        End Get
    End Property

    Public WriteOnly Property prpArtikelcodeSet As String
        Set(value As String)
            varArtikelcode = value
        End Set
    End Property

    Public ReadOnly Property prpLeverancierIDGet As Integer
        Get
            Return varLeverancierID
        End Get
    End Property

    Public WriteOnly Property prpLeverancierIDSet As Integer
        Set(value As Integer)
            varLeverancierID = value
        End Set
    End Property

    Public ReadOnly Property prpLeverancierCodeGet As Integer
        Get
            Return varLeverancierCode
        End Get
    End Property

    Public WriteOnly Property prpLeverancierCodeSet As Integer
        Set(value As Integer)
            varLeverancierCode = value
        End Set
    End Property

    Public ReadOnly Property prpBestelEenheidGet As Decimal
        Get
            Return varBestelEenheid
        End Get
    End Property

    Public ReadOnly Property prpMinimaalBestelAantalGet As Decimal
        Get
            Return varMinimaalBestelAantal
        End Get
    End Property

    Public ReadOnly Property prpArtikelKortinggroepIDGet As Integer
        Get
            Return varArtikelKortinggroepID
        End Get
    End Property

    Public WriteOnly Property prpArtikelKortinggroepIDSet As Integer
        Set(value As Integer)
            varArtikelKortinggroepID = value
        End Set
    End Property

    Public ReadOnly Property prpArtikelOmzetgroepIDGet As Integer
        Get
            Return varArtikelOmzetgroepID
        End Get
    End Property

    Public WriteOnly Property prpArtikelOmzetgroepIDSet As Integer
        Set(value As Integer)
            varArtikelOmzetgroepID = value
        End Set
    End Property

    Public ReadOnly Property prpAutomatischePrijsGet As Boolean
        Get
            Return varAutomatischePrijs
        End Get
    End Property

    Public WriteOnly Property prpAutomatischePrijsSet As Boolean
        Set(value As Boolean)
            varAutomatischePrijs = value
        End Set
    End Property

    Public ReadOnly Property prpEenheidGet As String
        Get
            Return varEenheid
        End Get
    End Property

    Public WriteOnly Property prpEenheidSet As String
        Set(value As String)
            varEenheid = value
        End Set
    End Property

    Public ReadOnly Property prpVerkoopprijsGet As Decimal
        Get
            Return varVerkoopprijs
        End Get
    End Property

    Public WriteOnly Property prpVerkoopprijsSet As Decimal
        Set(value As Decimal)
            varVerkoopprijs = value
        End Set
    End Property

    Public ReadOnly Property prpInkoopprijsGet As Decimal
        Get
            Return varInkoopprijs
        End Get
    End Property

    Public WriteOnly Property prpInkoopprijsSet As Decimal
        Set(value As Decimal)
            varInkoopprijs = value
        End Set
    End Property

    Public ReadOnly Property prpMaxKortingsPercentageGet As Decimal
        Get
            Return varMaxKortingsPercentage
        End Get
    End Property

    Public WriteOnly Property prpMaxKortingsPercentageSet As Decimal
        Set(value As Decimal)
            varMaxKortingsPercentage = value
        End Set
    End Property

    Public ReadOnly Property prpMaxKortingsPercentageGebruikenGet As Boolean
        Get
            Return varMaxKortingsPercentageGebruiken
        End Get
    End Property

    Public WriteOnly Property prpMaxKortingsPercentageGebruikenSet As Boolean
        Set(value As Boolean)
            varMaxKortingsPercentageGebruiken = value
        End Set
    End Property

    Public ReadOnly Property prpMinimumVoorraadGet As Decimal
        Get
            Return varMinimumVoorraad
        End Get
    End Property

    Public WriteOnly Property prpMinimumVoorraadSet As Decimal
        Set(value As Decimal)
            varMinimumVoorraad = value
        End Set
    End Property

    Public ReadOnly Property prpVoorraadGewenstGet As Decimal
        Get
            Return varVoorraadGewenst
        End Get
    End Property

    Public WriteOnly Property prpVoorraadGewenstSet As Decimal
        Set(value As Decimal)
            varVoorraadGewenst = value
        End Set
    End Property

    Public ReadOnly Property prpOmschrijvingGet As String
        Get
            Return varOmschrijving
        End Get
    End Property

    Public WriteOnly Property prpOmschrijvingSet As String
        Set(value As String)
            varOmschrijving = value
        End Set
    End Property

    Public ReadOnly Property prpVoorraadControleGet As Boolean
        Get
            Return varVoorraadControle
        End Get
    End Property

    Public WriteOnly Property prpVoorraadControleSet As Boolean
        Set(value As Boolean)
            varVoorraadControle = value
        End Set
    End Property

    Public ReadOnly Property prpNonActiefGet As Boolean
        Get
            Return varNonActief
        End Get
    End Property

    Public ReadOnly Property prpVoorraadTechnischGet As Decimal
        Get
            Return varVoorraadTechnisch
        End Get
    End Property

    ''' <summary>
    ''' Technical stock less what the stored sales orders hold of this article.
    ''' </summary>
    Public ReadOnly Property prpVoorraadVrijGet As Decimal
        Get
            Return varVoorraadTechnisch - mtdAdmi("prpVoorraadVrijGet").varVerkoopOrders.SelectMany(Function(o) o.varRegels).Where(Function(r) String.Equals(r.varArtikelcode, varArtikelcode, StringComparison.OrdinalIgnoreCase)).Sum(Function(r) r.varAantal)
        End Get
    End Property

    Public Function mtdGWayArtikelWrite() As Boolean
        Dim varAdmi As clsAdministratie = mtdAdmi("mtdGWayArtikelWrite")
        If String.IsNullOrEmpty(varArtikelcode) Then
            Throw mtdFout("mtdGWayArtikelWrite", "Het artikel heeft geen artikelcode.")
        End If
        varAdmi.varArtikelen(varArtikelcode) = mtdKopie(Me)
        Return True
    End Function

    Public Function mtdGWayArtikelRead(parArtikelcode As String) As Boolean
        Dim varArtikel As clsGWArtikel = Nothing
        If mtdAdmi("mtdGWayArtikelRead").varArtikelen.TryGetValue(If(parArtikelcode, ""), varArtikel) Then
            mtdVeldenKopieren(varArtikel, Me)
            Return True
        End If
        mtdGWayArtikelClear()
        Return False
    End Function

    ''' <summary>
    ''' Reads the article with the next article code in order.
    ''' </summary>
    Public Function mtdGWayArtikelReadNext() As Boolean
        Dim varVolgende As String = mtdAdmi("mtdGWayArtikelReadNext").varArtikelen.Keys.FirstOrDefault(Function(k) String.Compare(k, If(varArtikelcode, ""), StringComparison.OrdinalIgnoreCase) > 0)
        Return varVolgende IsNot Nothing AndAlso mtdGWayArtikelRead(varVolgende)
    End Function

    Public Sub mtdGWayArtikelClear()
        mtdVeldenKopieren(New clsGWArtikel(), Me)
    End Sub

    ''' <summary>
    ''' One more than the highest numeric article code.
    ''' </summary>
    Public Function mtdArtikelcodeAutomatischBepalen() As String
        Dim varGetal As Integer
        varArtikelcode = (mtdAdmi("mtdArtikelcodeAutomatischBepalen").varArtikelen.Keys.Select(Function(k) If(Integer.TryParse(k, varGetal), varGetal, 0)).DefaultIfEmpty(0).Max() + 1).ToString()
        Return varArtikelcode
    End Function

    Friend Overrides Function mtdExtraVeldDefinities(parMethodNaam As String) As List(Of clsExtraVeld)
        Return mtdAdmi(parMethodNaam).varArtikelExtraVelden
    End Function

    ''' <summary>
    ''' Changes the stored article's technical stock by the quantity, for one of the
    ''' administration's mutation reasons.
    ''' </summary>
    Public Sub mtdGWayVoorraadMutatie(parAantal As Decimal, parDatum As Date, parMutatieReden As Integer)
        Dim varAdmi As clsAdministratie = mtdAdmi("mtdGWayVoorraadMutatie")
        Dim varArtikel As clsGWArtikel = Nothing
        If Not varAdmi.varArtikelen.TryGetValue(If(varArtikelcode, ""), varArtikel) Then
            Throw mtdFout("mtdGWayVoorraadMutatie", "Artikel {0} bestaat niet.", varArtikelcode)
        End If
        If Not varAdmi.varMutatieRedenen.Exists(Function(r) r.EndsWith(";" & parMutatieReden)) Then
            Throw mtdFout("mtdGWayVoorraadMutatie", "Mutatiereden {0} bestaat niet.", parMutatieReden)
        End If
        varArtikel.varVoorraadTechnisch += parAantal
        varVoorraadTechnisch = varArtikel.varVoorraadTechnisch
    End Sub

    ''' <summary>
    ''' The selling price less the customer's invoice discount, that discount capped at the
    ''' article's maximum when the article uses one.
    ''' </summary>
    Public Function mtdGWayVerkoopprijsGet(parRelatiecodeKlant As Integer, parVerkoopAantal As Decimal, parDatum As Date) As Decimal
        Dim varKlant As clsGWKlant = Nothing
        Dim varKorting As Decimal = 0D
        If mtdAdmi("mtdGWayVerkoopprijsGet").varKlanten.TryGetValue(parRelatiecodeKlant, varKlant) Then
            varKorting = varKlant.prpFactuurKorting
            If varMaxKortingsPercentageGebruiken Then varKorting = Math.Min(varKorting, varMaxKortingsPercentage)
        End If
        Return Math.Round(varVerkoopprijs * (1D - varKorting / 100D), 4)
    End Function

    Public Function mtdGWayArtikelomzetgroepLijst() As String
        Return mtdLijst(mtdAdmi("mtdGWayArtikelomzetgroepLijst").varOmzetgroepen)
    End Function
End Class
