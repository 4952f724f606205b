''' <summary>
''' Wrapper around the gateway's sales order, handed out by the mtdGWayVerkoopOrder getters of
''' clsGWayFendaVel. The first GUID is the COM class ID and the second the interface ID.
''' </summary>
<Microsoft.VisualBasic.ComClass("9B93EBF4-8C14-4084-9AC7-334D3008CB57", "930032E5-9228-46A5-B3D3-FE0919E65169")> _
Public Class clsGWayVerkoopOrder

    Private varClsGWayVerkoopOrder As Object
    Private varClsGWayVerkoopOrderType As Type

    ''' <summary>
    ''' Friend access hands the raw gateway object back to the gateway.
    ''' </summary>
    Friend ReadOnly Property VerkoopOrderInternal() As Object
        Get
            Return varClsGWayVerkoopOrder
        End Get
    End Property

    ''' <summary>
    ''' Wraps an existing gateway object; passing Nothing fails at GetType.
    ''' </summary>
    Public Sub New(ByVal verkoopOrder As Object)
        varClsGWayVerkoopOrder = verkoopOrder
        varClsGWayVerkoopOrderType = verkoopOrder.GetType
    End Sub
End Class 'clsGWayVerkoopOrder
