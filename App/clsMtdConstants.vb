''' <summary>
''' Exposes a registry subkey path, a set of characters not allowed in folder names and the
''' application icon. The constants are hidden from COM, so COM clients read the two strings through
''' instance properties that return the shared constants, while the icon is .NET-only. The two GUID
''' constants give the COM class and interface identities.
''' </summary>
<ComClass(clsMtdConstants.conMtdConstantsIdClass, clsMtdConstants.conMtdConstantsInterface)>
Public Class clsMtdConstants

#Region "Constants en variabelen"

    ' object voor com plug in
    Friend Const conMtdConstantsIdClass As String = "06FE2D76-682B-4893-8B8E-1B89A89EFB50"
    Friend Const conMtdConstantsInterface As String = "27496E5C-0EDB-43ca-B53D-CB9EB4FB517C"

    <System.Runtime.InteropServices.ComVisible(False)>
    Public Const conStringFendaVelPreFolder As String = "Software\FendaVel\v7\"
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Const conStringFolderInvalidChars As String = "/[]`!'""|<>*?"

#End Region

    Public ReadOnly Property conStringFendaVelPreFolderCom As String
        Get
            Return clsMtdConstants.conStringFendaVelPreFolder
        End Get
    End Property

    Public ReadOnly Property conStringFolderInvalidCharsCom As String
        Get
            Return clsMtdConstants.conStringFolderInvalidChars
        End Get
    End Property

    <System.Runtime.InteropServices.ComVisible(False)>
    Public Shared ReadOnly Property prpFendavelIcon() As System.Drawing.Icon
        Get
            Return My.Resources.FendaVelIcon
        End Get
    End Property

End Class
