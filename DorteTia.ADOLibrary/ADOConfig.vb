Imports System.ComponentModel

''' <summary>Represents options that control ADO.NET Library.</summary>
Public Class ADOConfig

#Region "SynchronizingObject"
    ''' <summary>
    ''' Shared by every caller in the process. It stays Nothing until SynchronizingObject is
    ''' assigned.
    ''' </summary>
    Private Shared m_SynchronizingObject As ISynchronizeInvoke
#End Region

#Region "OracleSupport"
    ''' <summary>Represents a value which indicates whether Oracle data sources are supported. Since you don't need System.Data.OracleClient namespace for Oracle database compilation, you can reduce the size of the application by setting this option to False in such cases</summary>
    Public Shared OracleSupport As Boolean = True
#End Region

#Region "LibraryKind"
    ''' <summary>
    ''' Defaults to OleDb until LibraryKind is assigned.
    ''' </summary>
    Private Shared m_LibraryKind As ADOLibraryKind = ADOLibraryKind.OleDb

    ''' <summary>Represents the value indicating the kind of library to work with: OleDb of System.Data.OleDb namespace or common if the types from the base System.Data namespace are used</summary>
    Public Shared Property LibraryKind As ADOLibraryKind
        Get
            Return m_LibraryKind
        End Get
        Set(value As ADOLibraryKind)
            ' The check runs before the assignment, so the field is written only after the
            ' check returns and a rejected value never becomes current.
            ADOHelpers.CheckLibraryKindValue(value)
            m_LibraryKind = value
        End Set
    End Property
#End Region

#Region "SynchronizingObject"
    ''' <summary>Represents synchronizing object for methods (including properties accessors) which call ActiveX events</summary>
    Public Shared Property SynchronizingObject As System.ComponentModel.ISynchronizeInvoke
        Get
            Return m_SynchronizingObject
        End Get
        Set(value As System.ComponentModel.ISynchronizeInvoke)
            m_SynchronizingObject = value
        End Set
    End Property

#End Region

#Region "ThrowOnUnsupportedMembers"
    ''' <summary>
    ''' Declared as Object rather than Boolean so that Nothing can mean "not set here". The
    ''' setter only takes a Boolean, so once a value is assigned there is no way back to Nothing
    ''' through this property.
    ''' </summary>
    Private Shared m_ThrowOnUnsupportedMembers As Object = Nothing

    ''' <summary>Represents a value which determines whether unsupported members should throw exceptions</summary>
    Public Shared Property ThrowOnUnsupportedMembers As Boolean
        Get
            ' While unset, the value comes from VB6Library.VB6Config.ThrowOnUnsupportedMembers
            ' at each read. Later changes there keep taking effect until this property is
            ' assigned.
            If m_ThrowOnUnsupportedMembers Is Nothing Then Return VB6Library.VB6Config.ThrowOnUnsupportedMembers
            ' Once assigned, the field holds a boxed Boolean, so CBool returns exactly the
            ' value last set.
            If m_ThrowOnUnsupportedMembers IsNot Nothing AndAlso CBool(m_ThrowOnUnsupportedMembers) Then Return True
            Return False
        End Get
        Set(value As Boolean)
            m_ThrowOnUnsupportedMembers = value
        End Set
    End Property


#End Region

#Region "IgnoreDataSchema"
    ''' <summary>Represents a value which controls whether the data providers should ignore the data schema and omit the data type specification in method arguments</summary>
    Private Shared m_IgnoreDataSchema As Boolean = False

    ''' <summary>Represents a value which controls whether the data providers should ignore the data schema and omit the data type specification in method arguments</summary>
    Public Shared Property IgnoreDataSchema As Boolean
        Get
            Return m_IgnoreDataSchema
        End Get
        Set(value As Boolean)
            m_IgnoreDataSchema = value
        End Set
    End Property
#End Region

#Region "EnforceConstraintsOnLoad"
    ''' <summary>Represents a value which controls whether constraints should be enforced in the result data set after a call of the Load method</summary>
    Private Shared m_EnforceConstraintsOnLoad As Boolean = False

    ''' <summary>Represents a value which controls whether constraints should be enforced in the result data set after a call of the Load method</summary>
    Public Shared Property EnforceConstraintsOnLoad As Boolean
        Get
            Return m_EnforceConstraintsOnLoad
        End Get
        Set(value As Boolean)
            m_EnforceConstraintsOnLoad = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Defaults to False. Like the other options, it is one shared value for the whole process.
    ''' </summary>
    Private Shared m_BatchUpdatesSetAllValues As Boolean = False

    Public Shared Property BatchUpdatesSetAllValues As Boolean
        Get
            Return m_BatchUpdatesSetAllValues
        End Get
        Set(ByVal value As Boolean)
            m_BatchUpdatesSetAllValues = value
        End Set
    End Property

    ''' <summary>Allow changes to the queries after a call of the UpdateBatch method without the explicit command</summary>
    Private Shared m_AllowImplicitUpdateBatch As Boolean = True
    ''' <summary>Allow changes to the query after a call of the UpdateBatch method without the explicit command</summary>
    Public Shared Property AllowImplicitUpdateBatch As Boolean
        Get
            Return m_AllowImplicitUpdateBatch
        End Get
        Set(ByVal value As Boolean)
            m_AllowImplicitUpdateBatch = value
        End Set
    End Property

End Class
