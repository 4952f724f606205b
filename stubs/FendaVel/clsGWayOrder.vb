' Stand-in for the FendaVel accounting program: sales and purchase orders and their lines, as the
' gateway hands them out. An order read by ID or number is a copy; changes reach the
' administration through mtdGWayVerkoopOrderOpslaan / mtdGWayInkoopOrderOpslaan.

''' <summary>
''' What sales and purchase orders share. Extra data and lines are numbered from 1.
''' </summary>
<Serializable>
Public MustInherit Class clsGWayOrder
    Friend varID As Integer
    Friend varNummer As Integer
    Friend varBackOrderVolgNummer As Integer
    Friend varSjabloonID As Integer
    Friend varSjabloonOmschrijving As String = ""
    Friend varRegelvelden() As String = {}
    Friend varRelatieCode As Integer
    Friend varDatum As Date
    Friend varOmschrijving As String = ""
    Friend varMemo As String = ""
    Friend varKostenplaatsNummer As Integer
    Friend varExtraData As New List(Of Object)
    Friend varRegels As New List(Of clsGWayOrderRegel)
    ''' <summary>
    ''' The other values a caller gives (payment reference, salesperson, subscription, mandate,
    ''' costs, other invoice address, document number), by their parameter names.
    ''' </summary>
    Friend varGegevens As New Dictionary(Of String, Object)

    Friend Sub mtdSjabloonInstellen(parSjabloon As clsSjabloon)
        varSjabloonID = parSjabloon.varID
        varSjabloonOmschrijving = parSjabloon.varOmschrijving
        varRegelvelden = parSjabloon.varRegelvelden
        varExtraData = New List(Of Object)(New Object(parSjabloon.varHoofdvelden.Length - 1) {})
    End Sub

    Friend Sub mtdGegevens(parNamen As String, ParamArray parWaarden() As Object)
        Dim varNamen() As String = parNamen.Split(","c)
        For varIndex As Integer = 0 To varNamen.Length - 1
            If Not mtdWeggelaten(parWaarden(varIndex)) Then
                varGegevens(varNamen(varIndex)) = parWaarden(varIndex)
            End If
        Next
    End Sub

    Friend Sub mtdExtraDataInstellen(parMethodNaam As String, parIndex As Integer, parWaarde As Object)
        If parIndex < 1 OrElse parIndex > varExtraData.Count Then
            Throw mtdFout(parMethodNaam, "Extra veld {0} bestaat niet in sjabloon {1}.", parIndex, varSjabloonID)
        End If
        varExtraData(parIndex - 1) = parWaarde
    End Sub

    Friend Function mtdRegel(parMethodNaam As String, parIndex As Integer) As clsGWayOrderRegel
        If parIndex < 1 OrElse parIndex > varRegels.Count Then
            Throw mtdFout(parMethodNaam, "Orderregel {0} bestaat niet.", parIndex)
        End If
        Return varRegels(parIndex - 1)
    End Function

    Friend Sub mtdRegelExtraVeldInstellen(parMethodNaam As String, parRegelNummer As Integer, parExtraVeldNummer As Integer, parWaarde As Object)
        If parExtraVeldNummer < 1 OrElse parExtraVeldNummer > varRegelvelden.Length Then
            Throw mtdFout(parMethodNaam, "Extra regelveld {0} bestaat niet in sjabloon {1}.", parExtraVeldNummer, varSjabloonID)
        End If
        mtdRegel(parMethodNaam, parRegelNummer).varExtraVelden(parExtraVeldNummer) = parWaarde
    End Sub
End Class

''' <summary>
''' A sales order; the gateway gives it no members of its own.
''' </summary>
<Serializable>
Public Class clsGWayVerkoopOrder
    Inherits clsGWayOrder
End Class

<Serializable>
Public Class clsGWayInkoopOrder
    Inherits clsGWayOrder

    ''' <summary>
    ''' Orders are never received or invoiced by this stand-in, so each one may still be changed.
    ''' </summary>
    Public ReadOnly Property prpMagGewijzigd As Boolean
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property prpExtraDataCount As Integer
        Get
            Return varExtraData.Count
        End Get
    End Property

    Public ReadOnly Property prpExtraDataGet(parIndex As Integer) As Object
        Get
            If parIndex < 1 OrElse parIndex > varExtraData.Count Then
                Throw mtdFout("prpExtraDataGet", "Extra veld {0} bestaat niet in sjabloon {1}.", parIndex, varSjabloonID)
            End If
            Return varExtraData(parIndex - 1)
        End Get
    End Property

    Public WriteOnly Property prpExtraDataSet(parIndex As Integer) As Object
        Set(value As Object)
            mtdExtraDataInstellen("prpExtraDataSet", parIndex, value)
        End Set
    End Property

    Public ReadOnly Property prpSjabloonOmschrijvingGet As String
        Get
            Return varSjabloonOmschrijving
        End Get
    End Property

    Public ReadOnly Property prpSjabloonIdGet As Integer
        Get
            Return varSjabloonID
        End Get
    End Property

    Public ReadOnly Property prpOrderIDGet As Integer
        Get
            Return varID
        End Get
    End Property

    Public ReadOnly Property prpMemoGet As String
        Get
            Return varMemo
        End Get
    End Property

    Public WriteOnly Property prpMemoLet As String
        Set(value As String)
            varMemo = value
        End Set
    End Property

    Public ReadOnly Property prpOmschrijvingGet As String
        Get
            Return varOmschrijving
        End Get
    End Property

    Public WriteOnly Property prpOmschrijvingLet As String
        Set(value As String)
            varOmschrijving = value
        End Set
    End Property

    Public ReadOnly Property prpDatumGet As Date
        Get
            Return varDatum
        End Get
    End Property

    Public WriteOnly Property prpDatumLet As Date
        Set(value As Date)
            varDatum = value
        End Set
    End Property

    Public ReadOnly Property prpRelatieCodeGet As Integer
        Get
            Return varRelatieCode
        End Get
    End Property

    Public WriteOnly Property prpRelatieCodeLet As Integer
        Set(value As Integer)
            varRelatieCode = value
        End Set
    End Property

    Public ReadOnly Property prpOrderRegelCountGet As Integer
        Get
            Return varRegels.Count
        End Get
    End Property

    Public ReadOnly Property prpOrderRegelGet(parIndex As Integer) As clsGWayOrderRegel
        Get
            Return mtdRegel("prpOrderRegelGet", parIndex)
        End Get
    End Property

    Public Function mtdOrderRegelToevoegen() As clsGWayOrderRegel
        varRegels.Add(New clsGWayOrderRegel())
        Return varRegels(varRegels.Count - 1)
    End Function

    Public Sub mtdOrderRegelVerwijderen(parOrderRegel As clsGWayOrderRegel)
        If Not varRegels.Remove(parOrderRegel) Then
            Throw mtdFout("mtdOrderRegelVerwijderen", "De orderregel hoort niet bij order {0}.", varNummer)
        End If
    End Sub
End Class

''' <summary>
''' An order line; the gateway gives it no members of its own. Extra fields are keyed by number.
''' </summary>
<Serializable>
Public Class clsGWayOrderRegel
    Friend varArtikelcode As String = ""
    Friend varOmschrijving As String = ""
    Friend varAantal As Decimal
    Friend varPrijs As Decimal
    Friend varKortingPercentage As Decimal
    Friend varKostenplaatsNummer As Integer
    Friend varExtraVelden As New Dictionary(Of Integer, Object)
End Class
