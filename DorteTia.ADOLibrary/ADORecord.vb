' Exposes the members of ADO's Record object under the VB6 name ADODB.Record, but performs no
' record work. Every property and method carries the Obsolete attribute, while the two conversion
' operators do not. Getters return fixed values: Nothing for objects and strings, adModeUnknown,
' adSimpleRecord and adStateClosed. Each method and the Mode setter go through
' ADOException.UnsupportedMember. The ActiveConnection and Source setters do so only when given
' something other than Nothing. The only members with real work are the two VB6Variant
' conversions, which hand off to VB6Variant.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports DorteTia.VB6Library

''' <summary>Represents a record within a file system or database either as part of a Recordset (a row), or independently. Can be used to create or open a directory.</summary>
<Obsolete("The ADORecord class isn't supported")>
<VB6Object("ADODB.Record")>
<ProgId("ADOLibrary.Record")>
<DefaultProperty("Fields")>
Public Class ADORecord
    Inherits ADOElementBase

    ''' <summary>
    ''' The getter returns Nothing. The setter lets Nothing through without effect and sends any
    ''' other value to UnsupportedMember, so clearing the connection does not reach it.
    ''' </summary>
    <Obsolete("The ADORecord class isn't supported")>
    Public Property ActiveConnection As Object
        Get
            Return Nothing
        End Get
        Set(value As Object)
            If value IsNot Nothing Then
                ADOException.UnsupportedMember("The ADORecord class isn't supported")
            End If
        End Set
    End Property

    ''' <summary>
    ''' DispId 0 makes Fields the COM default member, as DefaultProperty does for designers; it
    ''' returns Nothing, so there is no field collection to index.
    ''' </summary>
    <DispId(0)> <Obsolete("The ADORecord class isn't supported")>
    Public ReadOnly Property Fields As ADOFields
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Reading gives adModeUnknown. Unlike ActiveConnection and Source, every assignment here goes
    ''' to UnsupportedMember, whatever the value.
    ''' </summary>
    <Obsolete("The ADORecord class isn't supported")>
    Public Property Mode As ADOConnectModeEnum
        Get
            Return ADOConnectModeEnum.adModeUnknown
        End Get
        Set(value As ADOConnectModeEnum)
            ADOException.UnsupportedMember("The ADORecord class isn't supported")
        End Set
    End Property

    <Obsolete("The ADORecord class isn't supported")>
    Public ReadOnly Property ParentURL As String
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Fixed at adSimpleRecord; no field backs it.
    ''' </summary>
    <Obsolete("The ADORecord class isn't supported")>
    Public ReadOnly Property RecordType As ADORecordTypeEnum
        Get
            Return ADORecordTypeEnum.adSimpleRecord
        End Get
    End Property

    ''' <summary>
    ''' Same rule as ActiveConnection: Nothing is accepted and ignored, and anything else goes to
    ''' UnsupportedMember.
    ''' </summary>
    <Obsolete("The ADORecord class isn't supported")>
    Public Property Source As Object
        Get
            Return Nothing
        End Get
        Set(value As Object)
            If value IsNot Nothing Then
                ADOException.UnsupportedMember("The ADORecord class isn't supported")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns adStateClosed on every call, as nothing in the class stores state that Open could
    ''' change.
    ''' </summary>
    <Obsolete("The ADORecord class isn't supported")>
    Public ReadOnly Property State As ADOObjectStateEnum
        Get
            Return ADOObjectStateEnum.adStateClosed
        End Get
    End Property

    ''' <summary>
    ''' Neither Cancel nor Close checks State first; both go straight to UnsupportedMember.
    ''' </summary>
    <Obsolete("The ADORecord class isn't supported")>
    Public Sub Cancel()
        ADOException.UnsupportedMember("The ADORecord class isn't supported")
    End Sub

    <Obsolete("The ADORecord class isn't supported")>
    Public Sub Close()
        ADOException.UnsupportedMember("The ADORecord class isn't supported")
    End Sub

    ''' <summary>
    ''' The string defaults join "(Missing Value)" with a vertical tab and a form feed, so an
    ''' omitted argument stays distinct from an explicit empty string. None of the arguments is
    ''' read.
    ''' </summary>
    <Obsolete("The ADORecord class isn't supported")>
    Public Function CopyRecord(Optional source As String = "(Missing Value)" & vbVerticalTab & vbFormFeed, Optional destination As String = "(Missing Value)" & vbVerticalTab & vbFormFeed, Optional userName As String = "(Missing Value)" & vbVerticalTab & vbFormFeed, Optional password As String = "(Missing Value)" & vbVerticalTab & vbFormFeed, Optional options As ADOCopyRecordOptionsEnum = ADOCopyRecordOptionsEnum.adCopyUnspecified, Optional [async] As Boolean = False) As String
        ADOException.UnsupportedMember("The ADORecord class isn't supported")
        ' Reached only if UnsupportedMember returns; it gives the function its String result.
        Return Nothing
    End Function

    <Obsolete("The ADORecord class isn't supported")>
    Public Sub DeleteRecord(Optional source As String = "(Missing Value)" & vbVerticalTab & vbFormFeed, Optional [async] As Boolean = False)
        ADOException.UnsupportedMember("The ADORecord class isn't supported")
    End Sub

    <Obsolete("The ADORecord class isn't supported")>
    Public Function GetChildren() As ADORecordset
        ADOException.UnsupportedMember("The ADORecord class isn't supported")
        Return Nothing
    End Function

    <Obsolete("The ADORecord class isn't supported")>
    Public Function MoveRecord(Optional source As String = "(Missing Value)" & vbVerticalTab & vbFormFeed, Optional destination As String = "(Missing Value)" & vbVerticalTab & vbFormFeed, Optional userName As String = "(Missing Value)" & vbVerticalTab & vbFormFeed, Optional Password As String = "(Missing Value)" & vbVerticalTab & vbFormFeed, Optional Options As ADOMoveRecordOptionsEnum = ADOMoveRecordOptionsEnum.adMoveUnspecified, Optional [Async] As Boolean = False) As String
        ADOException.UnsupportedMember("The ADORecord class isn't supported")
        Return Nothing
    End Function

    ''' <summary>
    ''' Source and ActiveConnection are Object, so they get the same marker default through the
    ''' Optional and DefaultParameterValue attributes rather than an Optional default clause.
    ''' </summary>
    <Obsolete("The ADORecord class isn't supported")>
    Public Sub Open(<[Optional]> <DefaultParameterValue("(Missing Value)" & vbVerticalTab & vbFormFeed)> Source As Object, <[Optional]> <DefaultParameterValue("(Missing Value)" & vbVerticalTab & vbFormFeed)> ActiveConnection As Object, Optional Mode As ADOConnectModeEnum = ADOConnectModeEnum.adModeUnknown, Optional CreateOptions As ADORecordCreateOptionsEnum = ADORecordCreateOptionsEnum.adFailIfNotExists, Optional Options As ADORecordOpenOptionsEnum = ADORecordOpenOptionsEnum.adOpenRecordUnspecified, Optional UserName As String = "(Missing Value)" & vbVerticalTab & vbFormFeed, Optional Password As String = "(Missing Value)" & vbVerticalTab & vbFormFeed)
        ADOException.UnsupportedMember("The ADORecord class isn't supported")
    End Sub

    ''' <summary>
    ''' Widening conversions to and from VB6Variant, delegated to ConvertToType and ConvertFromType,
    ''' let the record pass implicitly through variant-typed code.
    ''' </summary>
    Public Shared Widening Operator CType(var As VB6Variant) As ADORecord
        Return VB6Variant.ConvertToType(Of ADORecord)(var)
    End Operator

    Public Shared Widening Operator CType(obj As ADORecord) As VB6Variant
        Return VB6Variant.ConvertFromType(Of ADORecord)(obj)
    End Operator
End Class
