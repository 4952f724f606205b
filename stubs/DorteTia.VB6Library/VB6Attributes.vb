' Stand-in for the maker's VB6 support library (DorteTia.VB6Library): the attributes with which
' migrated classes tell their VB6 origin (ProgID, default member, warnings, binary properties).
' They carry their values and do nothing else, as attributes do.

Namespace DorteTia.VB6Library

    Public Enum VB6WarningID
        None = 0
        OrientationNotSupported
        ObjectPropertyNotSupported
        NegotiateNotSupported
        AppearancePropertyNotSupported
        ObsoleteDataBindings
        ObjectProperty
        ReturningTheControlItself
    End Enum

    Public Enum VB6BinaryFormat
        StdPicture
        Win16to32
        BindingCollection
    End Enum

    ''' <summary>The VB6 ProgID of a class and how its members map.</summary>
    <AttributeUsage(AttributeTargets.Class Or AttributeTargets.Interface, Inherited:=False)>
    Public NotInheritable Class VB6ObjectAttribute
        Inherits Attribute

        Public Sub New(ByVal progId As String)
            Me.ProgID = progId
        End Sub

        Public ReadOnly Property ProgID As String
        Public Property DefaultMember As String = ""
        Public Property IgnoreMembers As String = ""
        Public Property TranslateProperties As String = ""

    End Class

    ''' <summary>The name under which a member is translated, and the warning that goes with it.</summary>
    <AttributeUsage(AttributeTargets.All, Inherited:=False)>
    Public NotInheritable Class VB6TranslateAttribute
        Inherits Attribute

        Public Sub New(ByVal name As String, ByVal id As VB6WarningID)
            Me.Name = name
            Me.WarningID = id
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property WarningID As VB6WarningID
        Public Property MemberNameCS As String = ""

    End Class

    ''' <summary>A warning that migrated code gets when it uses the member.</summary>
    <AttributeUsage(AttributeTargets.All, Inherited:=False)>
    Public NotInheritable Class VB6AnnotationAttribute
        Inherits Attribute

        Public Property WarningID As VB6WarningID

    End Class

    ''' <summary>The format of a property that a VB6 form stores as binary data.</summary>
    <AttributeUsage(AttributeTargets.Property, Inherited:=False)>
    Public NotInheritable Class VB6BinaryPropertyAttribute
        Inherits Attribute

        Public Sub New(ByVal format As VB6BinaryFormat, Optional ByVal width As Integer = -1, Optional ByVal height As Integer = -1)
            Me.Format = format
            Me.Width = width
            Me.Height = height
        End Sub

        Public ReadOnly Property Format As VB6BinaryFormat
        Public ReadOnly Property Width As Integer
        Public ReadOnly Property Height As Integer

    End Class

    ''' <summary>The control type that a support class translates.</summary>
    <AttributeUsage(AttributeTargets.Class, AllowMultiple:=True, Inherited:=False)>
    Public NotInheritable Class VB6ControlSupportAttribute
        Inherits Attribute

        Public Sub New(ByVal controlType As Type)
            Me.ControlType = controlType
        End Sub

        Public ReadOnly Property ControlType As Type

    End Class

End Namespace
