' Stand-in for the FendaVel accounting program: what its customer (clsGWKlant) and article
' (clsGWArtikel) records share, their extra fields. The administration defines the fields (by the
' first value set under a new name); the record keeps its own values of them.

<Serializable>
Public MustInherit Class clsGWExtraVeldenRecord
    ' Protected, so that mtdVeldenKopieren (which reads the record's type) copies it too.
    Protected varExtraVelden As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>The open administration's definitions of this kind of record's extra fields.</summary>
    Friend MustOverride Function mtdExtraVeldDefinities(parMethodNaam As String) As List(Of clsExtraVeld)

    Public Function mtdExtraVeldenCountGet() As Integer
        Return mtdExtraVeldDefinities("mtdExtraVeldenCountGet").Count
    End Function

    Public Function mtdExtraVeldNaamGet(parIndex As Integer) As String
        Return mtdExtraVeld("mtdExtraVeldNaamGet", mtdExtraVeldDefinities("mtdExtraVeldNaamGet"), parIndex).varNaam
    End Function

    Public Function mtdExtraVeldDataOpIndexGet(parIndex As Integer) As Object
        Return mtdExtraVeldDataOpNaamGet(mtdExtraVeldNaamGet(parIndex))
    End Function

    Public Function mtdExtraVeldDataOpNaamGet(parNaam As String) As Object
        Dim varWaarde As Object = Nothing
        varExtraVelden.TryGetValue(mtdExtraVeld("mtdExtraVeldDataOpNaamGet", mtdExtraVeldDefinities("mtdExtraVeldDataOpNaamGet"), parNaam, Nothing).varNaam, varWaarde)
        Return varWaarde
    End Function

    Public Sub mtdExtraVeldDataOpIndexSet(parIndex As Integer, parValue As Object)
        varExtraVelden(mtdExtraVeldNaamGet(parIndex)) = parValue
    End Sub

    Public Sub mtdExtraVeldDataOpNaamSet(parNaam As String, parValue As Object)
        varExtraVelden(mtdExtraVeld("mtdExtraVeldDataOpNaamSet", mtdExtraVeldDefinities("mtdExtraVeldDataOpNaamSet"), parNaam, parValue).varNaam) = parValue
    End Sub

    Public Function mtdExtraVeldDataTypeOpIndexGet(parIndex As Integer) As Integer
        Return mtdExtraVeld("mtdExtraVeldDataTypeOpIndexGet", mtdExtraVeldDefinities("mtdExtraVeldDataTypeOpIndexGet"), parIndex).varDataType
    End Function

    Public Function mtdExtraVeldDataTypeOpNaamGet(parNaam As String) As Integer
        Return mtdExtraVeld("mtdExtraVeldDataTypeOpNaamGet", mtdExtraVeldDefinities("mtdExtraVeldDataTypeOpNaamGet"), parNaam, Nothing).varDataType
    End Function
End Class
