'---------------------------------------------------------------------------------------------------
' PUBLIC ENUMERATIONS
'---------------------------------------------------------------------------------------------------
Public Enum enmGWayUpdateStatus
    encNone = 0
    encBestaand
    encBestaandGewijzigd
    encBestaandGewist
    encNieuw
End Enum
Public Enum enmGWayRelatieSoort
    encGWayRSKlant = 0          ' Klant
    encGWayRSLeverancier        ' Leverancier
End Enum
Public Enum enmGWayIncassoSoort
    encGWayGeen = 0
    encGWayCore
    encGWayB2b
End Enum
Public Enum enmGWayAbonnementInterval
    encGWayAbonnementIntervalGeen = 0
    encGWayAbonnementIntervalPerDagen ' PER DAGEN (Dagelijks)
    encGWayAbonnementIntervalPerWerkDag ' PER WERKDAG (Dag-Ma-Vr)
    encGWayAbonnementIntervalPerWeken ' PER WEKEN (Wekelijks)
    encGWayAbonnementIntervalDagPerMaand ' DAG PER MAAND (Maandelijks op de 1-de, 2e, ...)
    encGWayAbonnementIntervalDagInWeekPerMaand ' DAG IN WEEK PER MAAND (1-ste maandag, dinsdag, ... van iedere maand)
    encGWayAbonnementIntervalDagInMaandPerJaar ' DAG IN MAAND PER JAAR (Oudjaarsavond)
    encGWayAbonnementIntervalDagInWeekInMaandPerJaar ' DAG IN WEEK IN MAAND (3-de donderdag in December)
End Enum
Public Enum enmGWayAanmanen
    encGWayAanmanenNee = 0
    encGWayAanmanenOnderneming
    encGWayAanmanenConsument
End Enum
Public Enum enmGWayFactuurSoort
    encGWayFactuurSoortOnbepaald = 0
    encGWayFactuurSoortVerkoop
    encGWayFactuurSoortInkoop
End Enum
Public Enum enmGWayOrderAfhandelStatus
    encGwayInBehandeling = 0
    encGwayUitgevoerd
    encGwayService
End Enum
Public Enum enmGWayMarkering
    encGWayMarkeringGeen = 0
    encGWayMarkeringOnGelezen  ' Vlag
    encGWayMarkeringVraag  ' Roze Vlag
End Enum
Public Enum enmGWayBtwID
    encGWayBtwIDGeen = 0
    encGWayBtwIDLaag
    encGWayBtwIDHoog
    encGWayBtwIDOverig
End Enum
Public Enum enmGWayBtwType
    encGWayBtwTypeNvt = 0
    encGWayBtwTypeTeVorderen
    encGWayBtwTypeAfTeDragen
End Enum

''' <summary>
''' Values are explicit and not in order. A member added after encStdPicture without a value would
''' get 12, the same as encMemo.
''' </summary>
Public Enum enmGWayDataType
    encText = 10
    encMemo = 12
    encCurrency = 5
    encLong = 4
    encDouble = 7

		encDateTime = 8
		
    encBoolean = 1
    encStdPicture = 11
End Enum
''' <summary>
''' Numbering starts at 1 and skips 6: Inkoop is 5, Memoriaal 7, Balans 8.
''' </summary>
Public Enum enmGWayGrootboekGroep
    enmGWayGGDagboekKas = 1
    enmGWayGGDagboekBank
    enmGWayGGDagboekGiro
    enmGWayGGDagboekVerkoop
    enmGWayGGDagboekInkoop
    enmGWayGGDagboekMemoriaal = 7
    enmGWayGGDagboekBalans
End Enum
