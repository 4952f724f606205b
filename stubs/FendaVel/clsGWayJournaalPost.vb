' Stand-in for the FendaVel accounting program: a journal post (journaalpost) and its lines, as
' the gateway hands them out. A post read through mtdGWayJournaalPostGet is a copy; changes reach
' the administration through mtdGWayJpWijzigen.

''' <summary>
''' A journal post; lines are numbered from 1.
''' </summary>
<Serializable>
Public Class clsGWayJournaalPost
    Friend varID As Integer
    Friend varDatum As Date
    Friend varDagboek As Integer
    Friend varBoekstuk As String = ""
    Friend varOmschrijving As String = ""
    Friend varMarkering As Integer
    Friend varBetalingsTermijn As Object
    Friend varEenmaligMachtigingID As Object
    Friend varDoorlopendMachtigingID As Object
    Friend varEenmaligDatum As Object
    Friend varEenmaligOmschrijving As String = ""
    Friend varEenmaligKenmerk As String = ""
    Friend varRegels As New List(Of clsGWayJournaalRegel)

    Public ReadOnly Property prpGWayOmschrijvingGet As String
        Get
            Return varOmschrijving
        End Get
    End Property

    Public WriteOnly Property prpGWayOmschrijvingSet As String
        Set(value As String)
            varOmschrijving = value
        End Set
    End Property

    Public ReadOnly Property prpGWayDatumGet As Date
        Get
            Return varDatum
        End Get
    End Property

    Public WriteOnly Property prpGWayDatumSet As Date
        Set(value As Date)
            varDatum = value
        End Set
    End Property

    Public ReadOnly Property prpGWayBoekstukGet As String
        Get
            Return varBoekstuk
        End Get
    End Property

    Public WriteOnly Property prpGWayBoekstukSet As String
        Set(value As String)
            varBoekstuk = value
        End Set
    End Property

    Public ReadOnly Property prpGWayDagboekGrootboekNummerGet As Integer
        Get
            Return varDagboek
        End Get
    End Property

    Public ReadOnly Property prpGWayDagboekGrootboekIDGet As Integer
        Get
            Return mtdAdmi("prpGWayDagboekGrootboekIDGet").mtdGrootboek("prpGWayDagboekGrootboekIDGet", varDagboek).varID
        End Get
    End Property

    Public ReadOnly Property prpGWayJournaalPostIDGet As Integer
        Get
            Return varID
        End Get
    End Property

    Public ReadOnly Property prpMarkeringGet As Integer
        Get
            Return varMarkering
        End Get
    End Property

    Public WriteOnly Property prpMarkeringSet As Integer
        Set(value As Integer)
            varMarkering = value
        End Set
    End Property

    Public ReadOnly Property prpGwayBetalingsTermijnGet As Object
        Get
            Return varBetalingsTermijn
        End Get
    End Property

    Public WriteOnly Property prpGwayBetalingsTermijnSet As Object
        Set(value As Object)
            varBetalingsTermijn = If(mtdWeggelaten(value), Nothing, value)
        End Set
    End Property

    Public ReadOnly Property prpGwayIncassoEenmaligMachtigingIDGet As Object
        Get
            Return varEenmaligMachtigingID
        End Get
    End Property

    Public ReadOnly Property prpGwayIncassoDoorlopendMachtigingIDGet As Object
        Get
            Return varDoorlopendMachtigingID
        End Get
    End Property

    Public WriteOnly Property prpGwayIncassoDoorlopendMachtigingIDSet As Object
        Set(value As Object)
            varDoorlopendMachtigingID = If(mtdWeggelaten(value), Nothing, value)
        End Set
    End Property

    Public ReadOnly Property prpGwayIncassoEenmaligDatumGet As Object
        Get
            Return varEenmaligDatum
        End Get
    End Property

    Public WriteOnly Property prpGwayIncassoEenmaligDatumSet As Object
        Set(value As Object)
            varEenmaligDatum = If(mtdWeggelaten(value), Nothing, value)
        End Set
    End Property

    Public ReadOnly Property prpGwayIncassoEenmaligOmschrijvingGet As String
        Get
            Return varEenmaligOmschrijving
        End Get
    End Property

    Public WriteOnly Property prpGwayIncassoEenmaligOmschrijvingSet As String
        Set(value As String)
            varEenmaligOmschrijving = value
        End Set
    End Property

    Public ReadOnly Property prpGwayIncassoEenmaligKenmerkGet As String
        Get
            Return varEenmaligKenmerk
        End Get
    End Property

    Public WriteOnly Property prpGwayIncassoEenmaligKenmerkSet As String
        Set(value As String)
            varEenmaligKenmerk = value
        End Set
    End Property

    Public Function mtdGetJournaalRegelOpIndex(parIndex As Integer) As clsGWayJournaalRegel
        If parIndex < 1 OrElse parIndex > varRegels.Count Then
            Throw mtdFout("mtdGetJournaalRegelOpIndex", "Journaalregel {0} bestaat niet.", parIndex)
        End If
        Return varRegels(parIndex - 1)
    End Function

    Public Sub mtdJpRegelRemove(parIndex As Integer)
        varRegels.Remove(mtdGetJournaalRegelOpIndex(parIndex))
    End Sub

    Public Function mtdJpRegelAdd() As clsGWayJournaalRegel
        varRegels.Add(New clsGWayJournaalRegel())
        Return varRegels(varRegels.Count - 1)
    End Function

    Public ReadOnly Property prpAantalRegels As Integer
        Get
            Return varRegels.Count
        End Get
    End Property

    ''' <summary>
    ''' A post is stored only when its debit and credit totals are equal. A one-off direct-debit
    ''' mandate gets its ID when the post that carries it is stored.
    ''' </summary>
    Friend Sub mtdControleren(parMethodNaam As String, parAdmi As clsAdministratie)
        Dim varDebet As Decimal = varRegels.Sum(Function(r) r.varDebet)
        Dim varCredit As Decimal = varRegels.Sum(Function(r) r.varCredit)
        If varRegels.Count = 0 OrElse varDebet <> varCredit Then
            Throw mtdFout(parMethodNaam, "Journaalpost is niet in balans: debet {0}, credit {1}.", varDebet, varCredit)
        End If
        For Each varRegel As clsGWayJournaalRegel In varRegels
            parAdmi.mtdGrootboek(parMethodNaam, varRegel.varGrootboekNummer)
        Next
        If varEenmaligMachtigingID Is Nothing AndAlso Not String.IsNullOrEmpty(varEenmaligKenmerk) Then
            varEenmaligMachtigingID = parAdmi.mtdVolgende("Mandaat")
        End If
    End Sub
End Class

''' <summary>
''' A journal line; the gateway gives it no members of its own.
''' </summary>
<Serializable>
Public Class clsGWayJournaalRegel
    Friend varGrootboekNummer As Integer
    Friend varOmschrijving As String = ""
    Friend varDebet As Decimal
    Friend varCredit As Decimal
    Friend varFactuurNummer As String = ""
    Friend varKostenplaatsNummer As Integer
    Friend varRelatieSoort As Integer
    Friend varRelatieCode As Integer
    Friend varBtwID As Integer
    Friend varVerkoopOrderNummer As Integer
End Class
