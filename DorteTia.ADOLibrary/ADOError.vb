Imports DorteTia.VB6Library

''' <summary>
''' Represents each individual error encountered during a provider error.  
''' </summary>
''' <remarks></remarks>
<System.Runtime.InteropServices.ProgId("ADOLibrary.Error")> _
<System.ComponentModel.DefaultProperty("Description")> _
<VB6ObjectAttribute("ADODB.Error")> _
Public Class ADOError
    ''' <summary>
    ''' All setters are Friend, so outside the library an error is read-only once built. NativeError
    ''' is assigned after construction by ADOErrors.
    ''' </summary>
    Private m_Number As Integer
    Private m_Description As String
    Private m_HelpContext As Integer
    Private m_HelpFile As String
    Private m_NativeError As Integer
    Private m_Source As String
    Private m_SQLState As String
    Private m_Exception As Exception

    ''' <summary>
    ''' Description comes from ADOException.GetDescription keyed on the number, so the text passed
    ''' in may not be what callers read back. Source is stored as given.
    ''' </summary>
    Friend Sub New(ByVal number As Integer, Optional ByVal description As String = "", Optional ByVal source As String = "")
        Me.Number = number
        Me.Description = ADOException.GetDescription(number, description)
        Me.Source = source
    End Sub

    ''' <summary>
    ''' Wraps an arbitrary exception. The number is fixed at 9999, while Description, Source and the
    ''' help fields stay unset, so readers must allow for Nothing.
    ''' </summary>
    Friend Sub New(ByVal exception As Exception)
        Me.Number = 9999
        Me.Exception = exception
    End Sub

    ''' <summary>
    ''' Indicates the unique error code value. 
    ''' </summary>
    ''' <remarks></remarks>
    Public Property Number() As Integer
        Get
            Return m_Number
        End Get
        Friend Set(ByVal value As Integer)
            m_Number = value
        End Set
    End Property

    ''' <summary>
    ''' Text description of the error.  
    ''' </summary>
    ''' <remarks></remarks>
    <System.Runtime.InteropServices.DispId(0)> _
    Public Property Description() As String
        Get
            Return m_Description
        End Get
        Friend Set(ByVal value As String)
            m_Description = value
        End Set
    End Property

    ''' <summary>
    ''' The context ID in the help file for the associated error.  
    ''' </summary>
    ''' <remarks></remarks>
    Public Property HelpContext() As Integer
        Get
            Return m_HelpContext
        End Get
        Friend Set(ByVal value As Integer)
            m_HelpContext = value
        End Set
    End Property

    ''' <summary>
    ''' The name of the help file.  
    ''' </summary>
    ''' <remarks></remarks>
    Public Property HelpFile() As String
        Get
            Return m_HelpFile
        End Get
        Friend Set(ByVal value As String)
            m_HelpFile = value
        End Set
    End Property

    ''' <summary>
    ''' Specific provider error code.  
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property NativeError() As Integer
        Get
            Return m_NativeError
        End Get
        Friend Set(ByVal value As Integer)
            m_NativeError = value
        End Set
    End Property

    ''' <summary>
    ''' The name of the provider or service that generated the error.  
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Source() As String
        Get
            Return m_Source
        End Get
        Friend Set(ByVal value As String)
            m_Source = value
        End Set
    End Property

    ''' <summary>
    ''' Five-digit code according to the ANSI SQL-92 specification 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SQLState() As String
        Get
            Return m_SQLState
        End Get
        Friend Set(ByVal value As String)
            m_SQLState = value
        End Set
    End Property

    ''' <summary>
    ''' The original exception, this member is extension to the ADO model.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Exception() As Exception
        Get
            ' Only the exception constructor sets this. Errors built from a number leave it
            ' Nothing.
            Return m_Exception
        End Get
        Friend Set(ByVal value As Exception)
            m_Exception = value
        End Set
    End Property

    ''' <summary>
    ''' These conversions let an error pass through VB6Variant-typed code. Both delegate to
    ''' VB6Variant's generic helpers.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal var As VB6Variant) As ADOError
        Return VB6Variant.ConvertToType(Of ADOError)(var)
    End Operator

    Public Shared Widening Operator CType(ByVal obj As ADOError) As VB6Variant
        Return VB6Variant.ConvertFromType(Of ADOError)(obj)
    End Operator

End Class
