' Holds one named, typed dynamic property of an ADO object inside an ADOProperties collection,
' whose own Parent is the owning ADO element. Name and Type are fixed at construction, while
' Attributes and Value can change, and each getter and setter reports to ADOTrace. Assigning Value
' first runs CheckValueIsValid against the owner's kind, then stores the value, and for a
' connection's "Extended Properties" also writes it into the connection string.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports DorteTia.VB6Library

''' <summary>
''' Represents a dynamic property for an ADO object
''' </summary>
<VB6Object("ADODB.Property")>
<ProgId("ADOLibrary.Property")>
<DefaultProperty("Value")>
Public Class ADOProperty

    ''' <summary>
    ''' The owning collection; its Parent is the element whose kind decides which values
    ''' CheckValueIsValid accepts and whether Value is synced into a connection string.
    ''' </summary>
    Friend ReadOnly Parent As ADOProperties
    Private m_Attributes As Integer
    Private ReadOnly m_Name As String
    Private ReadOnly m_Type As ADODataTypeEnum
    Private m_Value As Object

    ''' <summary>
    ''' Friend, so only code inside this assembly, such as the owning collection, creates
    ''' properties.
    ''' </summary>
    Friend Sub New(parent As ADOProperties, name As String, type As ADODataTypeEnum, attributes As Integer, value As Object)
        Me.Parent = parent
        m_Name = name
        m_Type = type
        ' Attributes is set through the property, so construction is traced. The initial value
        ' is the provider's own and goes to the field: neither checked nor written back into
        ' the connection string, which an open or non-OleDb connection would refuse.
        Me.Attributes = attributes
        m_Value = value
    End Sub

    Public Property Attributes() As Integer
        Get
            ADOTrace.TraceMethodReturn(Me, m_Attributes)
            Return m_Attributes
        End Get
        Set(value As Integer)
            ADOTrace.TraceMethod(Me, value)
            m_Attributes = value
        End Set
    End Property

    Public ReadOnly Property Name As String
        Get
            ADOTrace.TraceMethodReturn(Me, m_Name)
            Return m_Name
        End Get
    End Property

    Public ReadOnly Property Type As ADODataTypeEnum
        Get
            ADOTrace.TraceMethodReturn(Me, m_Type)
            Return m_Type
        End Get
    End Property

    ''' <summary>
    ''' DispId 0 makes Value the default member for COM callers, matching the DefaultProperty
    ''' attribute on the class.
    ''' </summary>
    <DispId(0)>
    Public Property Value() As Object
        Get
            ADOTrace.TraceMethodReturn(Me, m_Value)
            Return m_Value
        End Get
        Set(value As Object)
            ADOTrace.TraceMethod(Me, value)
            ' Validation runs before the store, so a rejected value throws and the previous value
            ' stays in place.
            CheckValueIsValid(value)
            m_Value = value
            If TypeOf Parent.Parent Is ADOConnection AndAlso Name = "Extended Properties" Then
                Dim parentConnection = CType(Parent.Parent, ADOConnection)
                ' Extended properties syncs with the ConnectionString syntax of the OleDbConnection
                Dim connectionString = parentConnection.ConnectionString
                ADOHelpers.SetAttribute(connectionString, Name, Me.Value)
                parentConnection.ConnectionString = connectionString
            End If
        End Set
    End Property

    Private Sub CheckValueIsValid(value As Object)
        ' A property with no collection, or whose collection has no owner, accepts any value.
        If Parent Is Nothing OrElse Parent.Parent Is Nothing Then Exit Sub
        Dim parentElement As ADOElementBase = Parent.Parent
        If TypeOf parentElement Is ADOConnection Then
            If Name = "Prompt" Then
                ' CInt converts first, so 4 or "4" passes, 0 raises ArgumentException, and a
                ' non-numeric string fails in the conversion itself.
                If CInt(value) <> 4 Then Throw New ArgumentException("The Prompt dynamic property can be only assigned the value 4-adPromptNever")
            ElseIf Name = "Extended Properties" Then
                If CType(parentElement, ADOConnection).OleDbConnection Is Nothing Then
                    Throw New ArgumentException("The Extended Properties dynamic property can be only assigned if the parent connection is an OleDbConnection")
                End If
            End If
        ElseIf TypeOf parentElement Is ADORecordset OrElse TypeOf parentElement Is ADOCommand Then
            If Name = "Preserve On Commit" OrElse Name = "Preserve On Abort" Then
                ' CBool accepts anything that converts to True, so True or -1 pass while False or
                ' 0 raise ArgumentException.
                If Not CBool(value) Then Throw New ArgumentException("Preserve On Commit and Preserve On Abort dynamic properties are set to True and cannot be changed")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Widening, so a VB6Variant holding a property converts implicitly; the work is done by
    ''' VB6Variant.ConvertToType.
    ''' </summary>
    Public Shared Widening Operator CType(var As VB6Variant) As ADOProperty
        Return VB6Variant.ConvertToType(Of ADOProperty)(var)
    End Operator

    Public Shared Widening Operator CType(obj As ADOProperty) As VB6Variant
        Return VB6Variant.ConvertFromType(Of ADOProperty)(obj)
    End Operator

End Class
