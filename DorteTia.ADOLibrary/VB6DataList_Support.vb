' Adjusts stored properties of DataList and DataCombo controls read from form files. The binary
' Bindings data is replaced and renamed RowSource, Object.DataMember becomes RowMember, and
' MatchEntry is normalized.
#If USEADO Then
Imports DorteTia.VB6Library
Imports DorteTia.VBMigrationEngine

<VB6ControlSupportAttribute(GetType(VB6DataList))>
<VB6ControlSupportAttribute(GetType(VB6DataCombo))>
Public Class VB6DataList_Support : Inherits VB6ObjectSupportBase

    Public Overrides Function ParseProperties(ByVal objInfo As Object) As Object
        Dim info = DirectCast(objInfo, ControlSupportInfo)
        Dim vbComp = info.Component

        ' translate the "Bindings" binary property into "RowSource"
        If ResourceUtils.ReplaceBinaryProperty(vbComp, "Bindings", info.FileBytes, VB6BinaryFormat.BindingCollection, Nothing) Then
            ' The rename happens only when the binary replacement reports success.
            vbComp.RenameProperty("Bindings", "RowSource")
        End If

        vbComp.RenameProperty("Object.DataMember", "RowMember")

        ' set correct enumeration value for MatchEntry
        If vbComp.GetPropertyValue(Of Integer)("MatchEntry", 0) <> 0 Then
            ' Any nonzero stored value, for example 2, becomes 1.
            vbComp.Properties("MatchEntry") = 1
        End If

        Return Nothing
    End Function


End Class
#End If
