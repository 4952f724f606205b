''' <summary>
''' Wrapper around the gateway's order line, handed out by clsGWayInkoopOrder. The first GUID is the
''' COM class ID and the second the interface ID.
''' </summary>
<Microsoft.VisualBasic.ComClass("470C0952-822B-4131-ADCC-C1C61A76EFCF", "F6799EBE-C010-4491-8FE0-A176EE666339")> _
Public Class clsGWayOrderRegel

    Private varClsGWayOrderRegel As Object
    Private varClsGWayOrderRegelType As Type

    ''' <summary>
    ''' Friend access hands the raw gateway object back to the gateway.
    ''' </summary>
    Friend ReadOnly Property OrderRegelInternal() As Object
        Get
            Return varClsGWayOrderRegel
        End Get
    End Property

    ''' <summary>
    ''' Wraps an existing gateway object; passing Nothing fails at GetType.
    ''' </summary>
    Public Sub New(ByVal orderRegel As Object)
        varClsGWayOrderRegel = orderRegel
        varClsGWayOrderRegelType = orderRegel.GetType
    End Sub
End Class 'clsGWayOrderRegel
