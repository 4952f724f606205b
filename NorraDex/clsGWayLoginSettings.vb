''' <summary>
''' Wrapper around the gateway's login settings, handed out by
''' clsGWayFendaVel.prpGWayLoginSettingsGet. The first GUID is the COM class ID and the second the
''' interface ID.
''' </summary>
<Microsoft.VisualBasic.ComClass("B81846EF-E55E-4E1E-A411-8D46E917A1B8", "740FE917-ACD1-4618-BF14-D6F6297DC71D")> _
Public Class clsGWayLoginSettings

    Private varClsGWayLoginSettings As Object
    Private varClsGWayLoginSettingsType As Type

    ''' <summary>
    ''' Friend access hands the raw gateway object back to the gateway.
    ''' </summary>
    Friend ReadOnly Property LoginSettingsInternal() As Object
        Get
            Return varClsGWayLoginSettings
        End Get
    End Property

    ''' <summary>
    ''' Wraps an existing gateway object; passing Nothing fails at GetType.
    ''' </summary>
    Public Sub New(ByVal loginSettings As Object)
        varClsGWayLoginSettings = loginSettings
        varClsGWayLoginSettingsType = loginSettings.GetType
    End Sub
End Class 'clsGWayLoginSettings
