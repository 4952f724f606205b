''' <summary>
''' Wrapper around the gateway's journal line, handed out by clsGWayJournaalPost. The first GUID is
''' the COM class ID and the second the interface ID.
''' </summary>
<Microsoft.VisualBasic.ComClass("3C2B4183-95D9-47C3-A8A2-D7C81FB10252", "1B135E34-DCEA-43B2-BA32-03FCB3BF617E")> _
Public Class clsGWayJournaalRegel

    Private varClsGWayJournaalRegel As Object
    Private varClsGWayJournaalRegelType As Type

    ''' <summary>
    ''' Wraps an existing gateway object; passing Nothing fails at GetType.
    ''' </summary>
    Public Sub New(ByVal journaalRegel As Object)
        varClsGWayJournaalRegel = journaalRegel
        varClsGWayJournaalRegelType = journaalRegel.GetType
    End Sub
End Class 'clsGWayJournaalRegel
