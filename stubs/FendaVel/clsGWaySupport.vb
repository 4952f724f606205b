' Stand-in for the FendaVel accounting program: its support class (error messages, countries) and
' its invoice reader (clsGWayFacturen), as the gateway hands them out.

Public Class clsGwaySupport
    ''' <summary>
    ''' The message of the last error the named gateway method raised or noted; empty when none.
    ''' </summary>
    Public Function mtdGWayFoutBoodschap(parMethodNaam As String) As String
        Dim varBoodschap As String = ""
        SyncLock varFoutBoodschappen
            varFoutBoodschappen.TryGetValue(If(parMethodNaam, ""), varBoodschap)
        End SyncLock
        Return If(varBoodschap, "")
    End Function

    Public Function mtdGWayLandIDRead(parLandCode As String, parLandnaam As String) As Integer
        Return mtdLandID(parLandCode, parLandnaam)
    End Function

    Public Function mtdGWayLandNaamRead(parLandID As Integer) As String
        Return mtdLand("mtdGWayLandNaamRead", parLandID).EnglishName
    End Function

    Public Function mtdGWayLandCodeISORead(parLandID As Integer) As String
        Return mtdLand("mtdGWayLandCodeISORead", parLandID).ThreeLetterISORegionName
    End Function

    Public Function mtdGWayLandCodeRead(parLandID As Integer) As String
        Return mtdLand("mtdGWayLandCodeRead", parLandID).TwoLetterISORegionName
    End Function
End Class

''' <summary>
''' Reads the sales invoices of a range of customers up to a date; Clear forgets them.
''' </summary>
Public Class clsGWayFacturen
    Private varFacturen As New List(Of String)

    Public Function mtdGWayFactuurRead(parVanRelatieCode As Integer, parTotRelatieCode As Integer, parEindDatum As Date) As Boolean
        varFacturen = mtdAdmi("mtdGWayFactuurRead").mtdFacturen().Where(Function(f) f.varRelatieSoort = 0 AndAlso f.varRelatieCode >= parVanRelatieCode AndAlso f.varRelatieCode <= parTotRelatieCode AndAlso f.varDatum <= parEindDatum).Select(Function(f) f.varNummer).ToList()
        Return varFacturen.Count > 0
    End Function

    Public Sub mtdGWayFactuurClear()
        varFacturen.Clear()
    End Sub
End Class
