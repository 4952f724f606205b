' Stand-in for the FendaVel accounting program: its main gateway class, with the members NorraDex
' calls by name. Administrations, journal posts and orders live in modGWayData for the life of the
' process; the journal post and orders being made are this object's own until they are closed.
' The licence call always refuses, and mtdGWayRunFendaVel starts nothing.
Imports System.Reflection

Public Class clsGWayFendaVel
    Implements IDisposable

    Private varJpOpen As clsGWayJournaalPost
    Private varVerkoopOrderOpen As clsGWayVerkoopOrder
    Private varInkoopOrderOpen As clsGWayInkoopOrder

    Public ReadOnly Property prpGWayVersieGateWayGet As String
        Get
            Return GetType(clsGWayFendaVel).Assembly.GetName().Version.ToString()
        End Get
    End Property

    Public Function prpGWayVersieFendaVelGet() As String
        Return GetType(clsGWayFendaVel).Assembly.GetCustomAttribute(Of AssemblyFileVersionAttribute)().Version
    End Function

    ''' <summary>
    ''' The administrations opened in this process.
    ''' </summary>
    Public Function mtdGWayAdmiNamenGet() As String()
        Return varAdministraties.Values.Select(Function(a) a.varNaam).Distinct(StringComparer.OrdinalIgnoreCase).OrderBy(Function(n) n).ToArray()
    End Function

    Public ReadOnly Property prpGWayLoginSettingsGet As clsGWayLoginSettings
        Get
            If varOpenAdmi Is Nothing Then
                Return Nothing
            End If
            Return New clsGWayLoginSettings(varOpenAdmi.varFolder, varOpenAdmi.varNaam)
        End Get
    End Property

    Public Function mtdGWayAdmiOpenenViaLoginSettings(parhWnd As Integer, parLoginSettings As clsGWayLoginSettings) As Boolean
        mtdGWayAdmiOpenen(parLoginSettings.varFolder, parLoginSettings.varNaam)
        Return True
    End Function

    Public ReadOnly Property prpGWayAdmiFolderGet As String
        Get
            Return mtdAdmi("prpGWayAdmiFolderGet").varFolder
        End Get
    End Property

    ''' <summary>
    ''' Opens the administration in an existing folder; the first time a folder and name are
    ''' opened, the administration is made with the standard set-up.
    ''' </summary>
    Public Sub mtdGWayAdmiOpenen(parFolder As String, parAdministratieNaam As String)
        If String.IsNullOrEmpty(parFolder) OrElse Not Directory.Exists(parFolder) Then
            Throw mtdFout("mtdGWayAdmiOpenen", "De map {0} bestaat niet.", parFolder)
        End If
        Dim varSleutel As String = Path.GetFullPath(parFolder).TrimEnd("/"c, "\"c) & "|" & parAdministratieNaam
        SyncLock varAdministraties
            If Not varAdministraties.ContainsKey(varSleutel) Then
                varAdministraties(varSleutel) = New clsAdministratie(parFolder, parAdministratieNaam)
            End If
            varOpenAdmi = varAdministraties(varSleutel)
            varTransactie = Nothing
        End SyncLock
    End Sub

    ''' <summary>
    ''' Every administration of this stand-in keeps its books in euro.
    ''' </summary>
    Public ReadOnly Property prpGWayAdmiInEuroGet As Boolean
        Get
            mtdAdmi("prpGWayAdmiInEuroGet")
            Return True
        End Get
    End Property

    Public Function mtdGWayGrootboekNummersInGroepGet(parGrootboekGroep As Integer) As Integer()
        Return mtdAdmi("mtdGWayGrootboekNummersInGroepGet").varGrootboeken.Where(Function(g) g.varGroep = parGrootboekGroep).Select(Function(g) g.varNummer).ToArray()
    End Function

    Public Function mtdGWayGrootboekOmschrijving(parGrootboekNummer As Integer) As String
        Return mtdAdmi("mtdGWayGrootboekOmschrijving").mtdGrootboek("mtdGWayGrootboekOmschrijving", parGrootboekNummer).varOmschrijving
    End Function

    Public Function mtdGWayGrootboekBestaat(parGrootboekNummer As Integer) As Boolean
        Return mtdAdmi("mtdGWayGrootboekBestaat").varGrootboeken.Exists(Function(g) g.varNummer = parGrootboekNummer)
    End Function

    Public Function mtdGWayGrootboekRekeningLijst() As String
        Return mtdLijst(mtdAdmi("mtdGWayGrootboekRekeningLijst").varGrootboeken.OrderBy(Function(g) g.varNummer).Select(Function(g) g.varOmschrijving & ";" & g.varNummer))
    End Function

    ''' <summary>
    ''' Renumbers a ledger account and every journal post and line booked on it.
    ''' </summary>
    Public Sub mtdGWayGrootboekRekeningNummerWijzigen(parOudNummer As Integer, parNieuwNummer As Integer)
        Dim varAdmi As clsAdministratie = mtdAdmi("mtdGWayGrootboekRekeningNummerWijzigen")
        Dim varGrootboek As clsGrootboek = varAdmi.mtdGrootboek("mtdGWayGrootboekRekeningNummerWijzigen", parOudNummer)
        If varAdmi.varGrootboeken.Exists(Function(g) g.varNummer = parNieuwNummer) Then
            Throw mtdFout("mtdGWayGrootboekRekeningNummerWijzigen", "Grootboekrekening {0} bestaat al.", parNieuwNummer)
        End If
        varGrootboek.varNummer = parNieuwNummer
        For Each varPost As clsGWayJournaalPost In varAdmi.varJournaalPosten
            If varPost.varDagboek = parOudNummer Then varPost.varDagboek = parNieuwNummer
            For Each varRegel As clsGWayJournaalRegel In varPost.varRegels
                If varRegel.varGrootboekNummer = parOudNummer Then varRegel.varGrootboekNummer = parNieuwNummer
            Next
        Next
    End Sub

#Region "Journaalposten"

    Public Sub mtdGWayJpAanmaken(parDate As Date, parGrootboekNummerDagboek As Integer, parBoekstuk As String, parOmschrijving As String)
        Dim varDagboek As clsGrootboek = mtdAdmi("mtdGWayJpAanmaken").mtdGrootboek("mtdGWayJpAanmaken", parGrootboekNummerDagboek)
        If varDagboek.varGroep < 1 OrElse varDagboek.varGroep > 7 Then
            Throw mtdFout("mtdGWayJpAanmaken", "Grootboekrekening {0} is geen dagboek.", parGrootboekNummerDagboek)
        End If
        varJpOpen = New clsGWayJournaalPost With {.varDatum = parDate, .varDagboek = parGrootboekNummerDagboek, .varBoekstuk = parBoekstuk, .varOmschrijving = parOmschrijving}
    End Sub

    Public Sub mtdGWayJpAanmakenB(parDate As Date, parGrootboekNummerDagboek As Integer, parBoekstuk As String, parOmschrijving As String, parVerkoopBetalingsTermijn As Object)
        mtdGWayJpAanmaken(parDate, parGrootboekNummerDagboek, parBoekstuk, parOmschrijving)
        varJpOpen.prpGwayBetalingsTermijnSet = parVerkoopBetalingsTermijn
    End Sub

    Private Sub mtdRegelToevoegen(parMethodNaam As String, parRegel As clsGWayJournaalRegel)
        If varJpOpen Is Nothing Then
            Throw mtdFout(parMethodNaam, "Er is geen journaalpost aangemaakt.")
        End If
        mtdAdmi(parMethodNaam).mtdGrootboek(parMethodNaam, parRegel.varGrootboekNummer)
        varJpOpen.varRegels.Add(parRegel)
    End Sub

    Public Sub mtdGWayJpRegelToevoegen(parGrootboekNummer As Integer, parOmschrijving As String, parDebetBedrag As Decimal, parCreditBedrag As Decimal)
        mtdRegelToevoegen("mtdGWayJpRegelToevoegen", New clsGWayJournaalRegel With {.varGrootboekNummer = parGrootboekNummer, .varOmschrijving = parOmschrijving, .varDebet = parDebetBedrag, .varCredit = parCreditBedrag})
    End Sub

    ''' <summary>
    ''' The two last values are Optional here, so a caller's Missing.Value arrives as Nothing.
    ''' </summary>
    Public Sub mtdGWayJpRegelToevoegenV612(parGrootboekNummer As Integer, parOmschrijving As String, parDebetBedrag As Decimal, parCreditBedrag As Decimal, Optional parFactuurNummerID As Object = Nothing, Optional KostenPlaatsenID As Object = Nothing)
        mtdRegelToevoegen("mtdGWayJpRegelToevoegenV612", New clsGWayJournaalRegel With {.varGrootboekNummer = parGrootboekNummer, .varOmschrijving = parOmschrijving, .varDebet = parDebetBedrag, .varCredit = parCreditBedrag,
                          .varFactuurNummer = If(mtdWeggelaten(parFactuurNummerID), "", CStr(parFactuurNummerID)), .varKostenplaatsNummer = If(mtdWeggelaten(KostenPlaatsenID), 0, CInt(KostenPlaatsenID))})
    End Sub

    Public Sub mtdGWayJpRegelToevoegenV616(parGrootboekNummer As Integer, parOmschrijving As String, parDebetBedrag As Decimal, parCreditBedrag As Decimal, parFactuurRelatieSoort As Integer, parFactuurRelatieCode As Integer, parFactuurNummer As String, parKostenplaatsenNummer As Integer)
        mtdGWayJpRegelToevoegenV1000(parGrootboekNummer, parOmschrijving, parDebetBedrag, parCreditBedrag, 0, parFactuurRelatieSoort, parFactuurRelatieCode, parFactuurNummer, parKostenplaatsenNummer, 0)
    End Sub

    Public Sub mtdGWayJpRegelToevoegenV750(parGrootboekNummer As Integer, parOmschrijving As String, parDebetBedrag As Decimal, parCreditBedrag As Decimal, parBtwID As Integer, parFactuurRelatieSoort As Integer, parFactuurRelatieCode As Integer, parFactuurNummer As String, parKostenplaatsenNummer As Integer)
        mtdGWayJpRegelToevoegenV1000(parGrootboekNummer, parOmschrijving, parDebetBedrag, parCreditBedrag, parBtwID, parFactuurRelatieSoort, parFactuurRelatieCode, parFactuurNummer, parKostenplaatsenNummer, 0)
    End Sub

    Public Sub mtdGWayJpRegelToevoegenV1000(parGrootboekNummer As Integer, parOmschrijving As String, parDebetBedrag As Decimal, parCreditBedrag As Decimal, parBtwID As Integer, parFactuurRelatieSoort As Integer, parFactuurRelatieCode As Integer, parFactuurNummer As String, parKostenplaatsenNummer As Integer, parVerkoopOrderNummer As Integer)
        mtdRegelToevoegen("mtdGWayJpRegelToevoegen", New clsGWayJournaalRegel With {.varGrootboekNummer = parGrootboekNummer, .varOmschrijving = parOmschrijving, .varDebet = parDebetBedrag, .varCredit = parCreditBedrag, .varBtwID = parBtwID,
                          .varRelatieSoort = parFactuurRelatieSoort, .varRelatieCode = parFactuurRelatieCode, .varFactuurNummer = If(parFactuurNummer, ""), .varKostenplaatsNummer = parKostenplaatsenNummer, .varVerkoopOrderNummer = parVerkoopOrderNummer})
    End Sub

    Public Sub mtdMarkeringInstellen(parMarkering As Object)
        If varJpOpen Is Nothing Then
            Throw mtdFout("mtdMarkeringInstellen", "Er is geen journaalpost aangemaakt.")
        End If
        varJpOpen.varMarkering = CInt(parMarkering)
    End Sub

    Public Sub mtdGWayJpSluiten()
        mtdGWayJpSluitenMetID()
    End Sub

    ''' <summary>
    ''' Stores the post being made, when it balances, under the next journal post ID.
    ''' </summary>
    Public Function mtdGWayJpSluitenMetID() As Integer
        Dim varAdmi As clsAdministratie = mtdAdmi("mtdGWayJpSluiten")
        If varJpOpen Is Nothing Then
            Throw mtdFout("mtdGWayJpSluiten", "Er is geen journaalpost aangemaakt.")
        End If
        varJpOpen.mtdControleren("mtdGWayJpSluiten", varAdmi)
        varJpOpen.varID = varAdmi.mtdVolgende("JournaalPost")
        varAdmi.varJournaalPosten.Add(varJpOpen)
        varJpOpen = Nothing
        Return varAdmi.varJournaalPosten(varAdmi.varJournaalPosten.Count - 1).varID
    End Function

    ''' <summary>
    ''' Replaces the stored post with the same ID; False when there is none.
    ''' </summary>
    Public Function mtdGWayJpWijzigen(parGWayJournaalPostNieuw As clsGWayJournaalPost) As Boolean
        Dim varAdmi As clsAdministratie = mtdAdmi("mtdGWayJpWijzigen")
        Dim varIndex As Integer = varAdmi.varJournaalPosten.FindIndex(Function(p) p.varID = parGWayJournaalPostNieuw.varID)
        If varIndex < 0 Then
            Return False
        End If
        parGWayJournaalPostNieuw.mtdControleren("mtdGWayJpWijzigen", varAdmi)
        varAdmi.varJournaalPosten(varIndex) = mtdKopie(parGWayJournaalPostNieuw)
        Return True
    End Function

    Public Function mtdGWayJournaalPostGet(parJournaalPostID As Integer) As clsGWayJournaalPost
        Dim varPost As clsGWayJournaalPost = mtdAdmi("mtdGWayJournaalPostGet").varJournaalPosten.Find(Function(p) p.varID = parJournaalPostID)
        Return If(varPost Is Nothing, Nothing, mtdKopie(varPost))
    End Function

    Public Sub mtdGWayJpVerwijderen(parJournaalPostID As Integer)
        If mtdAdmi("mtdGWayJpVerwijderen").varJournaalPosten.RemoveAll(Function(p) p.varID = parJournaalPostID) = 0 Then
            Throw mtdFout("mtdGWayJpVerwijderen", "Journaalpost {0} bestaat niet.", parJournaalPostID)
        End If
    End Sub

    Private Function mtdJpIDs(parMethodNaam As String, parPost As Func(Of clsGWayJournaalPost, Boolean), parRegel As Func(Of clsGWayJournaalRegel, Boolean)) As Integer()
        Return mtdAdmi(parMethodNaam).varJournaalPosten.Where(Function(p) parPost(p) AndAlso p.varRegels.Any(parRegel)).Select(Function(p) p.varID).ToArray()
    End Function

    Public Function mtdGWayJpIDsMetRelatiecodeGet(parRelatieSoort As Integer, parRelatieCode As Integer) As Integer()
        Return mtdJpIDs("mtdGWayJpIDsMetRelatiecodeGet", Function(p) True, Function(r) r.varRelatieSoort = parRelatieSoort AndAlso r.varRelatieCode = parRelatieCode)
    End Function

    Public Function mtdGWayJpIDsMetOmschrijvingGet(parOmschrijving As String) As Integer()
        Return mtdJpIDs("mtdGWayJpIDsMetOmschrijvingGet", Function(p) String.Equals(p.varOmschrijving, parOmschrijving, StringComparison.OrdinalIgnoreCase), Function(r) True)
    End Function

    Public Function mtdGWayJpIDsMetRelatiecodeFactuurNrGet(parRelatieSoort As Integer, parRelatieCode As Integer, parFactuurNummer As String) As Integer()
        Return mtdJpIDs("mtdGWayJpIDsMetRelatiecodeFactuurNrGet", Function(p) True, Function(r) r.varRelatieSoort = parRelatieSoort AndAlso r.varRelatieCode = parRelatieCode AndAlso r.varFactuurNummer = parFactuurNummer)
    End Function

    ''' <summary>
    ''' A sales invoice (1) is booked on a customer, a purchase invoice (2) on a supplier; 0 takes
    ''' either.
    ''' </summary>
    Public Function mtdGWayJpIDsMetFactuurNrGet(parFactuurSoort As Integer, parFactuurNummer As String) As Integer()
        Return mtdJpIDs("mtdGWayJpIDsMetFactuurNrGet", Function(p) True, Function(r) r.varFactuurNummer = parFactuurNummer AndAlso (parFactuurSoort = 0 OrElse r.varRelatieSoort = parFactuurSoort - 1))
    End Function

    Public Function mtdGWayJpIDsBetalingOpOrderNrGet(parOrderNummer As Integer) As Integer()
        Return mtdJpIDs("mtdGWayJpIDsBetalingOpOrderNrGet", Function(p) True, Function(r) r.varVerkoopOrderNummer = parOrderNummer)
    End Function

#End Region

#Region "Facturen"

    Public Function mtdGWayFactuurNrsMetRelatiecodeGet(parRelatieSoort As Integer, parRelatieCode As Integer) As String()
        Return mtdAdmi("mtdGWayFactuurNrsMetRelatiecodeGet").mtdFacturen().Where(Function(f) f.varRelatieSoort = parRelatieSoort AndAlso f.varRelatieCode = parRelatieCode).Select(Function(f) f.varNummer).ToArray()
    End Function

    ''' <summary>
    ''' The invoice date plus the payment term of its journal post, or else the customer's credit
    ''' term.
    ''' </summary>
    Public Function mtdGWayVerkoopFactuurVervalDatumGet(parFactuurNummer As String) As Date
        Dim varAdmi As clsAdministratie = mtdAdmi("mtdGWayVerkoopFactuurVervalDatumGet")
        Dim varFactuur As clsFactuur = varAdmi.mtdFactuur("mtdGWayVerkoopFactuurVervalDatumGet", parFactuurNummer)
        Dim varTermijn As Integer = 0
        If Not mtdWeggelaten(varFactuur.varBetalingsTermijn) Then
            varTermijn = CInt(varFactuur.varBetalingsTermijn)
        ElseIf varAdmi.varKlanten.ContainsKey(varFactuur.varRelatieCode) Then
            varTermijn = varAdmi.varKlanten(varFactuur.varRelatieCode).prpKrediettermijn
        End If
        Return varFactuur.varDatum.AddDays(varTermijn)
    End Function

    Public Function mtdGWayPdfFactuurBytes(parFactuurNummer As String) As Byte()
        Dim varAdmi As clsAdministratie = mtdAdmi("mtdGWayPdfFactuurBytes")
        Dim varFactuur As clsFactuur = varAdmi.mtdFactuur("mtdGWayPdfFactuurBytes", parFactuurNummer)
        Dim varRegels As New List(Of String) From {varAdmi.varNaam, "Factuur " & varFactuur.varNummer, "Datum " & varFactuur.varDatum.ToString("dd-MM-yyyy")}
        If varFactuur.varRelatieSoort = 0 AndAlso varAdmi.varKlanten.ContainsKey(varFactuur.varRelatieCode) Then
            varRegels.Add("Aan " & varAdmi.varKlanten(varFactuur.varRelatieCode).prpNaam)
            varRegels.Add("Vervaldatum " & mtdGWayVerkoopFactuurVervalDatumGet(parFactuurNummer).ToString("dd-MM-yyyy"))
        End If
        For Each varRegel As clsGWayJournaalRegel In varFactuur.varPosten.SelectMany(Function(p) p.varRegels).Except(varFactuur.varRegels)
            varRegels.Add(String.Format(CultureInfo.InvariantCulture, "{0}  {1:0.00}", varRegel.varOmschrijving, varRegel.varCredit - varRegel.varDebet))
        Next
        varRegels.Add(String.Format(CultureInfo.InvariantCulture, "Totaal  {0:0.00}", varFactuur.varRegels.Sum(Function(r) r.varDebet - r.varCredit)))
        Return mtdPdf(varRegels)
    End Function

    Public Sub mtdGWayPdfFactuurOpslaan(parFactuurNummer As String, parDoelFile As String, parOverschrijven As Boolean)
        Dim varPdf() As Byte = mtdGWayPdfFactuurBytes(parFactuurNummer)
        If File.Exists(parDoelFile) AndAlso Not parOverschrijven Then
            Throw mtdFout("mtdGWayPdfFactuurOpslaan", "Het bestand {0} bestaat al.", parDoelFile)
        End If
        File.WriteAllBytes(parDoelFile, varPdf)
    End Sub

#End Region

#Region "Licentie en modules"

    ''' <summary>
    ''' No licence key is accepted by this stand-in, whatever module levels are set.
    ''' </summary>
    Public Function mtdGWaySetFendavelCDKey(parLicentieHouder As String, parLicentieCode As String) As Boolean
        mtdFout("mtdGWaySetFendavelCDKey", "De licentiecode wordt niet geaccepteerd.")
        Return False
    End Function

    Public Sub mtdGWayModuleNiveauSet(parNaam As String, parNiveau As Integer)
        varModuleNiveaus(parNaam) = parNiveau
    End Sub

    Public Function mtdGetModuleNiveauCDKey() As String()
        Return varModuleNiveaus.Select(Function(m) m.Key & ";" & m.Value).ToArray()
    End Function

    ''' <summary>
    ''' Each row holds a module name and its level.
    ''' </summary>
    Public Sub mtdModulesNiveausSet(parModules(,) As String)
        For varRij As Integer = parModules.GetLowerBound(0) To parModules.GetUpperBound(0)
            mtdGWayModuleNiveauSet(parModules(varRij, parModules.GetLowerBound(1)), CInt(parModules(varRij, parModules.GetLowerBound(1) + 1)))
        Next
    End Sub

#End Region

    ''' <summary>
    ''' The begin takes a copy of the open administration; a rollback puts it back.
    ''' </summary>
    Public Sub mtdGWayTransactionBegin()
        Dim varAdmi As clsAdministratie = mtdAdmi("mtdGWayTransactionBegin")
        If varTransactie IsNot Nothing Then
            Throw mtdFout("mtdGWayTransactionBegin", "Er loopt al een transactie.")
        End If
        varTransactie = mtdKopie(varAdmi)
    End Sub

    Public Sub mtdGWayTransactionCommit()
        If varTransactie Is Nothing Then
            Throw mtdFout("mtdGWayTransactionCommit", "Er loopt geen transactie.")
        End If
        varTransactie = Nothing
    End Sub

    Public Sub mtdGWayTransactionRollback()
        If varTransactie Is Nothing Then
            Throw mtdFout("mtdGWayTransactionRollback", "Er loopt geen transactie.")
        End If
        SyncLock varAdministraties
            For Each varSleutel As String In varAdministraties.Keys.ToList()
                If varAdministraties(varSleutel) Is varOpenAdmi Then varAdministraties(varSleutel) = varTransactie
            Next
            varOpenAdmi = varTransactie
            varTransactie = Nothing
        End SyncLock
    End Sub

    Public Sub mtdGWayAdmiSluiten()
        mtdAdmi("mtdGWayAdmiSluiten")
        varOpenAdmi = Nothing
        varTransactie = Nothing
        Dispose()
    End Sub

    ''' <summary>
    ''' The program window is not stood in for: nothing is started.
    ''' </summary>
    Public Sub mtdGWayRunFendaVel(parAdministratieNaam As String)
    End Sub

#Region "Verkooporders"

    Private Function mtdVerkoopOrderAanmaken(parMethodNaam As String, parSjabloonID As Integer, parRelatieCode As Integer, parDatum As Date, parOmschrijving As String) As clsGWayVerkoopOrder
        varVerkoopOrderOpen = New clsGWayVerkoopOrder With {.varRelatieCode = parRelatieCode, .varDatum = parDatum, .varOmschrijving = parOmschrijving}
        varVerkoopOrderOpen.mtdSjabloonInstellen(mtdAdmi(parMethodNaam).mtdSjabloon(parMethodNaam, parSjabloonID, True))
        Return varVerkoopOrderOpen
    End Function

    Public Sub mtdGWayVerkoopOrderAanmakenA(parSjabloonID As Integer, parRelatieCode As Integer, parDatum As Date, parOmschrijving As String)
        mtdVerkoopOrderAanmaken("mtdGWayVerkoopOrderAanmaken", parSjabloonID, parRelatieCode, parDatum, parOmschrijving)
    End Sub

    Public Sub mtdGWayVerkoopOrderAanmakenB(parSjabloonID As Integer, parRelatieCode As Integer, parDatum As Date, parOmschrijving As String, parOrderMemo As String, parKostenplaatsenNummer As Integer)
        mtdGWayVerkoopOrderAanmakenD(parSjabloonID, parRelatieCode, parDatum, parOmschrijving, parOrderMemo, parKostenplaatsenNummer, Nothing, Nothing)
    End Sub

    Public Sub mtdGWayVerkoopOrderAanmakenC(parSjabloonID As Integer, parRelatieCode As Integer, parDatum As Date, parOmschrijving As String, parOrderMemo As String, parKostenplaatsenNummer As Integer, parBetalingsKenmerk As String)
        mtdGWayVerkoopOrderAanmakenD(parSjabloonID, parRelatieCode, parDatum, parOmschrijving, parOrderMemo, parKostenplaatsenNummer, parBetalingsKenmerk, Nothing)
    End Sub

    Public Sub mtdGWayVerkoopOrderAanmakenD(parSjabloonID As Integer, parRelatieCode As Integer, parDatum As Date, parOmschrijving As String, parOrderMemo As String, parKostenplaatsenNummer As Integer, parBetalingsKenmerk As String, parVerkoperLoginNaam As String)
        Dim varOrder As clsGWayVerkoopOrder = mtdVerkoopOrderAanmaken("mtdGWayVerkoopOrderAanmaken", parSjabloonID, parRelatieCode, parDatum, parOmschrijving)
        varOrder.varMemo = If(parOrderMemo, "")
        varOrder.varKostenplaatsNummer = parKostenplaatsenNummer
        varOrder.mtdGegevens("BetalingsKenmerk,VerkoperLoginNaam", parBetalingsKenmerk, parVerkoperLoginNaam)
    End Sub

    Public Sub mtdGWayVerkoopOrderAanmakenE(parSjabloonID As Integer, parRelatieCode As Integer, parDatum As Date, parOmschrijving As String, parOrderMemo As String, parKostenplaatsenNummer As Integer, parBetalingsKenmerk As String, parVerkoperLoginNaam As String, parAbonnementIntervalSoort As Integer, parAbonnementIntervalAantal As Object, parAbonnementTijdstipMaand As Object, parAbonnementTijdstipWeekDag As Object, parAbonnementTijdstipMaandDag As Object, parAbonnementTijdstipWeekVanMaandDag As Object, parAbonnementBegindatum As Object, parAbonnementEindDatum As Object, parAbonnementEindeNaAantal As Object)
        mtdGWayVerkoopOrderAanmakenD(parSjabloonID, parRelatieCode, parDatum, parOmschrijving, parOrderMemo, parKostenplaatsenNummer, parBetalingsKenmerk, parVerkoperLoginNaam)
        varVerkoopOrderOpen.mtdGegevens("AbonnementIntervalSoort,AbonnementIntervalAantal,AbonnementTijdstipMaand,AbonnementTijdstipWeekDag,AbonnementTijdstipMaandDag,AbonnementTijdstipWeekVanMaandDag,AbonnementBegindatum,AbonnementEindDatum,AbonnementEindeNaAantal",
                                        parAbonnementIntervalSoort, parAbonnementIntervalAantal, parAbonnementTijdstipMaand, parAbonnementTijdstipWeekDag, parAbonnementTijdstipMaandDag, parAbonnementTijdstipWeekVanMaandDag, parAbonnementBegindatum, parAbonnementEindDatum, parAbonnementEindeNaAantal)
    End Sub

    Public Sub mtdGWayVerkoopOrderAanmakenF(parSjabloonID As Integer, parRelatieCode As Integer, parDatum As Date, parOmschrijving As String, parOrderMemo As String, parKostenplaatsenNummer As Integer, parBetalingsKenmerk As String, parVerkoperLoginNaam As String, parAbonnementIntervalSoort As Integer, parAbonnementIntervalAantal As Object, parAbonnementTijdstipMaand As Object, parAbonnementTijdstipWeekDag As Object, parAbonnementTijdstipMaandDag As Object, parAbonnementTijdstipWeekVanMaandDag As Object, parAbonnementBegindatum As Object, parAbonnementEindDatum As Object, parAbonnementEindeNaAantal As Object, parBetalingsTermijn As Object)
        mtdGWayVerkoopOrderAanmakenE(parSjabloonID, parRelatieCode, parDatum, parOmschrijving, parOrderMemo, parKostenplaatsenNummer, parBetalingsKenmerk, parVerkoperLoginNaam, parAbonnementIntervalSoort, parAbonnementIntervalAantal, parAbonnementTijdstipMaand, parAbonnementTijdstipWeekDag, parAbonnementTijdstipMaandDag, parAbonnementTijdstipWeekVanMaandDag, parAbonnementBegindatum, parAbonnementEindDatum, parAbonnementEindeNaAantal)
        varVerkoopOrderOpen.mtdGegevens("BetalingsTermijn", parBetalingsTermijn)
    End Sub

    Public Sub mtdGWayVerkoopOrderAanmakenG(parSjabloonID As Integer, parRelatieCode As Integer, parDatum As Date, parOmschrijving As String, parOrderMemo As String, parKostenplaatsenNummer As Integer, parBetalingsKenmerk As String, parVerkoperLoginNaam As String, parAbonnementIntervalSoort As Integer, parAbonnementIntervalAantal As Object, parAbonnementTijdstipMaand As Object, parAbonnementTijdstipWeekDag As Object, parAbonnementTijdstipMaandDag As Object, parAbonnementTijdstipWeekVanMaandDag As Object, parAbonnementBegindatum As Object, parAbonnementEindDatum As Object, parAbonnementEindeNaAantal As Object, parBetalingsTermijn As Object, parDoorlopendeMachtigingID As Object, parEenmaligeMachtigingsOmschrijving As Object, parEenmaligeMachtigingsDatum As Object, parEenmaligeMachtigingsKenmerk As Object)
        mtdGWayVerkoopOrderAanmakenF(parSjabloonID, parRelatieCode, parDatum, parOmschrijving, parOrderMemo, parKostenplaatsenNummer, parBetalingsKenmerk, parVerkoperLoginNaam, parAbonnementIntervalSoort, parAbonnementIntervalAantal, parAbonnementTijdstipMaand, parAbonnementTijdstipWeekDag, parAbonnementTijdstipMaandDag, parAbonnementTijdstipWeekVanMaandDag, parAbonnementBegindatum, parAbonnementEindDatum, parAbonnementEindeNaAantal, parBetalingsTermijn)
        varVerkoopOrderOpen.mtdGegevens("DoorlopendeMachtigingID,EenmaligeMachtigingsOmschrijving,EenmaligeMachtigingsDatum,EenmaligeMachtigingsKenmerk", parDoorlopendeMachtigingID, parEenmaligeMachtigingsOmschrijving, parEenmaligeMachtigingsDatum, parEenmaligeMachtigingsKenmerk)
    End Sub

    Private Function mtdVerkoopOrderOpen(parMethodNaam As String) As clsGWayVerkoopOrder
        If varVerkoopOrderOpen Is Nothing Then
            Throw mtdFout(parMethodNaam, "Er is geen verkooporder aangemaakt.")
        End If
        Return varVerkoopOrderOpen
    End Function

    Private Function mtdArtikel(parMethodNaam As String, parArtikelcode As String) As clsGWArtikel
        Dim varArtikel As clsGWArtikel = Nothing
        If Not mtdAdmi(parMethodNaam).varArtikelen.TryGetValue(If(parArtikelcode, ""), varArtikel) Then
            Throw mtdFout(parMethodNaam, "Artikel {0} bestaat niet.", parArtikelcode)
        End If
        Return varArtikel
    End Function

    Private Sub mtdVerkoopRegel(parArtikelcode As String, parOmschrijving As String, parAantal As Decimal, parVerkoopprijs As Decimal?, parKorting As Decimal)
        Dim varOrder As clsGWayVerkoopOrder = mtdVerkoopOrderOpen("mtdGWayVerkoopOrderRegelToevoegen")
        Dim varRegel As New clsGWayOrderRegel With {.varArtikelcode = parArtikelcode, .varOmschrijving = parOmschrijving, .varAantal = parAantal, .varKortingPercentage = parKorting, .varKostenplaatsNummer = varOrder.varKostenplaatsNummer}
        If parOmschrijving Is Nothing OrElse Not parVerkoopprijs.HasValue Then
            Dim varArtikel As clsGWArtikel = mtdArtikel("mtdGWayVerkoopOrderRegelToevoegen", parArtikelcode)
            varRegel.varOmschrijving = If(parOmschrijving, varArtikel.prpOmschrijvingGet)
            varRegel.varPrijs = If(parVerkoopprijs, varArtikel.mtdGWayVerkoopprijsGet(varOrder.varRelatieCode, parAantal, varOrder.varDatum))
        Else
            varRegel.varPrijs = parVerkoopprijs.Value
        End If
        varOrder.varRegels.Add(varRegel)
    End Sub

    Public Sub mtdGWayVerkoopOrderRegelToevoegenArtikelA(parArtikelcode As String, parAantal As Decimal)
        mtdVerkoopRegel(parArtikelcode, Nothing, parAantal, Nothing, 0D)
    End Sub

    Public Sub mtdGWayVerkoopOrderRegelToevoegenArtikelB(parArtikelcode As String, parOmschrijving As String, parAantal As Decimal, parVerkoopprijs As Decimal, parRegelKortingPercentage As Decimal)
        mtdVerkoopRegel(parArtikelcode, parOmschrijving, parAantal, parVerkoopprijs, parRegelKortingPercentage)
    End Sub

    Public Sub mtdGWayVerkoopOrderRegelToevoegenArtikelC(parArtikelcode As String, parAantal As Decimal, parVerkoopprijs As Decimal, parRegelKortingPercentage As Decimal)
        mtdVerkoopRegel(parArtikelcode, Nothing, parAantal, parVerkoopprijs, parRegelKortingPercentage)
    End Sub

    Public Sub mtdGWayVerkoopOrderRegelToevoegenArtikelD(parArtikelcode As String, parOmschrijving As String, parAantal As Decimal, parRegelKortingPercentage As Decimal)
        mtdVerkoopRegel(parArtikelcode, parOmschrijving, parAantal, Nothing, parRegelKortingPercentage)
    End Sub

    Public Sub mtdGWayVerkoopOrderRegelToevoegenTekst(parOmschrijving As String)
        mtdVerkoopOrderOpen("mtdGWayVerkoopOrderRegelToevoegenTekst").varRegels.Add(New clsGWayOrderRegel With {.varOmschrijving = parOmschrijving})
    End Sub

    Public Sub mtdGWayVerkoopOrderExtraVeldInstellen(parExtraVeldNummer As Integer, parExtraVeldWaarde As Object)
        mtdVerkoopOrderOpen("mtdGWayVerkoopOrderExtraVeldInstellen").mtdExtraDataInstellen("mtdGWayVerkoopOrderExtraVeldInstellen", parExtraVeldNummer, parExtraVeldWaarde)
    End Sub

    Public Sub mtdGWayVerkoopOrderRegelExtraVeldInstellen(parVerkoopOrderRegelnummer As Integer, parExtraVeldNummer As Integer, parExtraVeldWaarde As Object)
        mtdVerkoopOrderOpen("mtdGWayVerkoopOrderRegelExtraVeldInstellen").mtdRegelExtraVeldInstellen("mtdGWayVerkoopOrderRegelExtraVeldInstellen", parVerkoopOrderRegelnummer, parExtraVeldNummer, parExtraVeldWaarde)
    End Sub

    Public Sub mtdGWayVerkoopOrderKostenBedragenSet(parKostenBedragA As Decimal, parKostenBedragB As Decimal)
        mtdVerkoopOrderOpen("mtdGWayVerkoopOrderKostenBedragenSet").mtdGegevens("KostenBedragA,KostenBedragB", parKostenBedragA, parKostenBedragB)
    End Sub

    Public Sub mtdAfwijkendVerkoopFactuurAdresInstellen(parAfwijkendFactuurNaam As String, parAfwijkendFactuurContactpersoon As String, parAfwijkendFactuurAdres As String, parAfwijkendFactuurPostcode As String, parAfwijkendFactuurPlaats As String, parAfwijkendFactuurLandID As Integer)
        mtdLand("mtdAfwijkendVerkoopFactuurAdresInstellen", parAfwijkendFactuurLandID)
        mtdVerkoopOrderOpen("mtdAfwijkendVerkoopFactuurAdresInstellen").mtdGegevens("AfwijkendFactuurNaam,AfwijkendFactuurContactpersoon,AfwijkendFactuurAdres,AfwijkendFactuurPostcode,AfwijkendFactuurPlaats,AfwijkendFactuurLandID",
                                        parAfwijkendFactuurNaam, parAfwijkendFactuurContactpersoon, parAfwijkendFactuurAdres, parAfwijkendFactuurPostcode, parAfwijkendFactuurPlaats, parAfwijkendFactuurLandID)
    End Sub

    Public Sub mtdGWayVerkoopOrderSluiten()
        mtdGWayVerkoopOrderSluitenGet()
    End Sub

    ''' <summary>
    ''' Stores the order being made under the next order ID and number; returns the ID.
    ''' </summary>
    Public Function mtdGWayVerkoopOrderSluitenGet() As Integer
        Dim varOrder As clsGWayVerkoopOrder = mtdVerkoopOrderOpen("mtdGWayVerkoopOrderSluiten")
        Dim varAdmi As clsAdministratie = mtdAdmi("mtdGWayVerkoopOrderSluiten")
        varOrder.varID = varAdmi.mtdVolgende("VerkoopOrderID")
        varOrder.varNummer = varAdmi.mtdVolgende("VerkoopOrderNummer")
        varAdmi.varVerkoopOrders.Add(varOrder)
        varVerkoopOrderOpen = Nothing
        Return varOrder.varID
    End Function

    Private Function mtdVolgNummer(parBackOrderVolgNummer As Object) As Integer
        Return If(mtdWeggelaten(parBackOrderVolgNummer), 0, CInt(parBackOrderVolgNummer))
    End Function

    Public Function mtdGWayVerkoopOrderByIDGet(parOrderId As Integer) As clsGWayVerkoopOrder
        Dim varOrder As clsGWayVerkoopOrder = mtdAdmi("mtdGWayVerkoopOrderByIDGet").varVerkoopOrders.Find(Function(o) o.varID = parOrderId)
        Return If(varOrder Is Nothing, Nothing, mtdKopie(varOrder))
    End Function

    Public Function mtdGWayVerkoopOrderByNummerGet(parOrderNummer As Integer, Optional parBackOrderVolgNummer As Object = Nothing) As clsGWayVerkoopOrder
        Dim varOrder As clsGWayVerkoopOrder = mtdAdmi("mtdGWayVerkoopOrderByNummerGet").varVerkoopOrders.Find(Function(o) o.varNummer = parOrderNummer AndAlso o.varBackOrderVolgNummer = mtdVolgNummer(parBackOrderVolgNummer))
        Return If(varOrder Is Nothing, Nothing, mtdKopie(varOrder))
    End Function

    Public Sub mtdGWayVerkoopOrderOpslaan(parVerkoopOrder As clsGWayVerkoopOrder)
        Dim varOrders As List(Of clsGWayVerkoopOrder) = mtdAdmi("mtdGWayVerkoopOrderOpslaan").varVerkoopOrders
        Dim varIndex As Integer = varOrders.FindIndex(Function(o) o.varID = parVerkoopOrder.varID)
        If varIndex < 0 Then
            Throw mtdFout("mtdGWayVerkoopOrderOpslaan", "Verkooporder {0} bestaat niet.", parVerkoopOrder.varID)
        End If
        varOrders(varIndex) = mtdKopie(parVerkoopOrder)
    End Sub

    Public Sub mtdGWayVerkoopOrderVerwijderen(parVerkoopOrderNummer As Integer, Optional parBackOrderVolgNummer As Object = Nothing)
        If mtdAdmi("mtdGWayVerkoopOrderVerwijderen").varVerkoopOrders.RemoveAll(Function(o) o.varNummer = parVerkoopOrderNummer AndAlso o.varBackOrderVolgNummer = mtdVolgNummer(parBackOrderVolgNummer)) = 0 Then
            Throw mtdFout("mtdGWayVerkoopOrderVerwijderen", "Verkooporder {0} bestaat niet.", parVerkoopOrderNummer)
        End If
    End Sub

    Public Function mtdGWayVerkoopOrderNummerToOrderID(parOrderNummer As Integer) As Integer
        Dim varOrder As clsGWayVerkoopOrder = mtdAdmi("mtdGWayVerkoopOrderNummerToOrderID").varVerkoopOrders.Find(Function(o) o.varNummer = parOrderNummer)
        Return If(varOrder Is Nothing, 0, varOrder.varID)
    End Function

    ''' <summary>
    ''' A customer's (0) sales orders or a supplier's (1) purchase orders.
    ''' </summary>
    Public Function mtdGWayOrderIDsMetRelatieSoortEnCodeGet(parRelatieSoort As Integer, parRelatieCode As Integer) As Integer()
        Dim varAdmi As clsAdministratie = mtdAdmi("mtdGWayOrderIDsMetRelatieSoortEnCodeGet")
        Dim varOrders As IEnumerable(Of clsGWayOrder) = If(parRelatieSoort = 0, varAdmi.varVerkoopOrders.Cast(Of clsGWayOrder)(), varAdmi.varInkoopOrders.Cast(Of clsGWayOrder)())
        Return varOrders.Where(Function(o) o.varRelatieCode = parRelatieCode).Select(Function(o) o.varID).ToArray()
    End Function

#End Region

#Region "Inkooporders"

    Public Sub mtdGWayInkoopOrderAanmaken(parSjabloonID As Integer, parRelatieCode As Integer, parDatum As Date, parOmschrijving As String, parOrderMemo As String, parBoekstuknummer As String)
        varInkoopOrderOpen = New clsGWayInkoopOrder With {.varRelatieCode = parRelatieCode, .varDatum = parDatum, .varOmschrijving = parOmschrijving, .varMemo = If(parOrderMemo, "")}
        varInkoopOrderOpen.mtdSjabloonInstellen(mtdAdmi("mtdGWayInkoopOrderAanmaken").mtdSjabloon("mtdGWayInkoopOrderAanmaken", parSjabloonID, False))
        varInkoopOrderOpen.mtdGegevens("Boekstuknummer", parBoekstuknummer)
    End Sub

    Private Function mtdInkoopOrderOpen(parMethodNaam As String) As clsGWayInkoopOrder
        If varInkoopOrderOpen Is Nothing Then
            Throw mtdFout(parMethodNaam, "Er is geen inkooporder aangemaakt.")
        End If
        Return varInkoopOrderOpen
    End Function

    Public Sub mtdGWayInkoopOrderRegelToevoegenArtikel(parArtikelcode As String, parOmschrijving As String, parAantal As Decimal, parInkoopprijs As Decimal, parKortingsPercentage As Decimal, parKostenplaatsenNummer As Integer)
        mtdInkoopOrderOpen("mtdGWayInkoopOrderRegelToevoegen").varRegels.Add(New clsGWayOrderRegel With {.varArtikelcode = parArtikelcode, .varOmschrijving = parOmschrijving, .varAantal = parAantal, .varPrijs = parInkoopprijs, .varKortingPercentage = parKortingsPercentage, .varKostenplaatsNummer = parKostenplaatsenNummer})
    End Sub

    Public Sub mtdGWayInkoopOrderRegelToevoegenTekst(parOmschrijving As String, parInkoopprijs As Decimal, parKostenplaatsenNummer As Integer)
        mtdGWayInkoopOrderRegelToevoegenArtikel("", parOmschrijving, 0D, parInkoopprijs, 0D, parKostenplaatsenNummer)
    End Sub

    ''' <summary>
    ''' Description and purchase price come from the article.
    ''' </summary>
    Public Sub mtdGWayInkoopOrderRegelToevoegenArtikelMetDefaults(parArtikelcode As String, parAantal As Decimal)
        mtdInkoopOrderOpen("mtdGWayInkoopOrderRegelToevoegenArtikelMetDefaults")
        Dim varArtikel As clsGWArtikel = mtdArtikel("mtdGWayInkoopOrderRegelToevoegenArtikelMetDefaults", parArtikelcode)
        mtdGWayInkoopOrderRegelToevoegenArtikel(varArtikel.prpArtikelcodeGet, varArtikel.prpOmschrijvingGet, parAantal, varArtikel.prpInkoopprijsGet, 0D, 0)
    End Sub

    Public Sub mtdGWayInkoopOrderExtraVeldInstellen(parExtraVeldNummer As Integer, parExtraVeldWaarde As Object)
        mtdInkoopOrderOpen("mtdGWayInkoopOrderExtraVeldInstellen").mtdExtraDataInstellen("mtdGWayInkoopOrderExtraVeldInstellen", parExtraVeldNummer, parExtraVeldWaarde)
    End Sub

    Public Sub mtdGWayInkoopOrderRegelExtraVeldInstellen(parInkoopOrderRegelnummer As Integer, parExtraVeldNummer As Integer, parExtraVeldWaarde As Object)
        mtdInkoopOrderOpen("mtdGWayInkoopOrderRegelExtraVeldInstellen").mtdRegelExtraVeldInstellen("mtdGWayInkoopOrderRegelExtraVeldInstellen", parInkoopOrderRegelnummer, parExtraVeldNummer, parExtraVeldWaarde)
    End Sub

    Public Sub mtdGWayInkoopOrderSluiten()
        mtdGWayInkoopOrderSluitenGet()
    End Sub

    Public Function mtdGWayInkoopOrderSluitenGet() As Integer
        Dim varOrder As clsGWayInkoopOrder = mtdInkoopOrderOpen("mtdGWayInkoopOrderSluiten")
        mtdInkoopOrderBewaren(varOrder)
        varInkoopOrderOpen = Nothing
        Return varOrder.varID
    End Function

    ''' <summary>
    ''' An order without an ID (made with New) is stored as a new one.
    ''' </summary>
    Private Sub mtdInkoopOrderBewaren(parOrder As clsGWayInkoopOrder)
        Dim varAdmi As clsAdministratie = mtdAdmi("mtdGWayInkoopOrderOpslaan")
        parOrder.varID = varAdmi.mtdVolgende("InkoopOrderID")
        parOrder.varNummer = varAdmi.mtdVolgende("InkoopOrderNummer")
        varAdmi.varInkoopOrders.Add(parOrder)
    End Sub

    Public Function mtdGWayInkoopOrderByIDGet(parOrderId As Integer) As clsGWayInkoopOrder
        Dim varOrder As clsGWayInkoopOrder = mtdAdmi("mtdGWayInkoopOrderByIDGet").varInkoopOrders.Find(Function(o) o.varID = parOrderId)
        Return If(varOrder Is Nothing, Nothing, mtdKopie(varOrder))
    End Function

    Public Function mtdGWayInkoopOrderByNummerGet(parOrderNummer As Integer, Optional parBackOrderVolgNummer As Object = Nothing) As clsGWayInkoopOrder
        Dim varOrder As clsGWayInkoopOrder = mtdAdmi("mtdGWayInkoopOrderByNummerGet").varInkoopOrders.Find(Function(o) o.varNummer = parOrderNummer AndAlso o.varBackOrderVolgNummer = mtdVolgNummer(parBackOrderVolgNummer))
        Return If(varOrder Is Nothing, Nothing, mtdKopie(varOrder))
    End Function

    Public Sub mtdGWayInkoopOrderOpslaan(parInkoopOrder As clsGWayInkoopOrder)
        Dim varOrders As List(Of clsGWayInkoopOrder) = mtdAdmi("mtdGWayInkoopOrderOpslaan").varInkoopOrders
        Dim varIndex As Integer = varOrders.FindIndex(Function(o) o.varID = parInkoopOrder.varID)
        If parInkoopOrder.varID = 0 Then
            mtdInkoopOrderBewaren(mtdKopie(parInkoopOrder))
        ElseIf varIndex < 0 Then
            Throw mtdFout("mtdGWayInkoopOrderOpslaan", "Inkooporder {0} bestaat niet.", parInkoopOrder.varID)
        Else
            varOrders(varIndex) = mtdKopie(parInkoopOrder)
        End If
    End Sub

    Public Sub mtdGWayInkoopOrderVerwijderen(parInkoopOrderNummer As Integer, Optional parBackOrderVolgNummer As Object = Nothing)
        If mtdAdmi("mtdGWayInkoopOrderVerwijderen").varInkoopOrders.RemoveAll(Function(o) o.varNummer = parInkoopOrderNummer AndAlso o.varBackOrderVolgNummer = mtdVolgNummer(parBackOrderVolgNummer)) = 0 Then
            Throw mtdFout("mtdGWayInkoopOrderVerwijderen", "Inkooporder {0} bestaat niet.", parInkoopOrderNummer)
        End If
    End Sub

#End Region

#Region "Lijsten"

    Public Function mtdGWayOrderSjabloonLijst() As String
        Return mtdLijst(mtdAdmi("mtdGWayOrderSjabloonLijst").varSjablonen.Where(Function(s) s.varVerkoop).Select(Function(s) s.varOmschrijving & ";" & s.varID))
    End Function

    Public Function mtdGWayInkoopOrderSjabloonLijst() As String
        Return mtdLijst(mtdAdmi("mtdGWayInkoopOrderSjabloonLijst").varSjablonen.Where(Function(s) Not s.varVerkoop).Select(Function(s) s.varOmschrijving & ";" & s.varID))
    End Function

    ''' <summary>
    ''' The template's extra fields on the order itself (hoofdvelden) or on its lines, numbered
    ''' from 1.
    ''' </summary>
    Public Function mtdGWayExtraVeldenLijst(parSjabloonID As Integer, parVerkopen As Boolean, parHoofdvelden As Boolean) As String
        Dim varSjabloon As clsSjabloon = mtdAdmi("mtdGWayExtraVeldenLijst").mtdSjabloon("mtdGWayExtraVeldenLijst", parSjabloonID, parVerkopen)
        Dim varVelden() As String = If(parHoofdvelden, varSjabloon.varHoofdvelden, varSjabloon.varRegelvelden)
        Return mtdLijst(varVelden.Select(Function(v, i) v & ";" & (i + 1)))
    End Function

    Public Function mtdGWayLandenLijst() As String
        Return mtdLijst(mtdLanden().Select(Function(l, i) l.EnglishName & ";" & (i + 1)))
    End Function

    Public Function mtdGWayArtikelVoorraadMutatieRedenLijst() As String
        Return mtdLijst(mtdAdmi("mtdGWayArtikelVoorraadMutatieRedenLijst").varMutatieRedenen)
    End Function

    Public Function mtdGWayKostenPlaatsenLijst() As String
        Return mtdLijst(mtdAdmi("mtdGWayKostenPlaatsenLijst").varKostenPlaatsen)
    End Function

    ''' <summary>
    ''' The one user of this stand-in: whoever runs the process.
    ''' </summary>
    Public Function mtdGWayGebruikersLijst() As String
        mtdAdmi("mtdGWayGebruikersLijst")
        Return mtdLijst({Environment.UserName & ";1"})
    End Function

#End Region

    ''' <summary>
    ''' Drops the journal post and orders this object was making; the administrations stay.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        varJpOpen = Nothing
        varVerkoopOrderOpen = Nothing
        varInkoopOrderOpen = Nothing
    End Sub
End Class

''' <summary>
''' The folder and name of an administration, to open it again through
''' mtdGWayAdmiOpenenViaLoginSettings; the gateway gives it no members of its own.
''' </summary>
Public Class clsGWayLoginSettings
    Friend varFolder As String
    Friend varNaam As String

    Friend Sub New(parFolder As String, parNaam As String)
        varFolder = parFolder
        varNaam = parNaam
    End Sub
End Class
