''' <summary>
''' Wraps an object created from another assembly and forwards every journal-post member to it by
''' reflection, looking each member up by its name on the wrapped object's runtime type. The class
''' is exposed to COM through the ComClass attribute. Plain getters and setters pass values straight
''' through, while the VariantPtrSet properties first turn a native VARIANT pointer into a managed
''' value and then reuse the matching Set property. Journal lines come back as new
''' clsGWayJournaalRegel wrappers, and enumeration builds them by index from 1 up to
''' prpAantalRegels. The shared constructor runs once before any instance constructor.
''' </summary>
<Microsoft.VisualBasic.ComClass("B0790EC3-4D58-4548-BF60-CE638AF1B255", "CBE01D16-B4CF-4c53-ACD0-779E8020FB71")> _
Public Class clsGWayJournaalPost
    Implements System.Collections.IEnumerable

    ''' <summary>
    ''' The wrapped object that receives every forwarded call. It is set only by the constructors
    ''' and is also handed out unchanged through JournaalPostInternal.
    ''' </summary>
    Private varClsGWayJournaalPost As Object
    ''' <summary>
    ''' Runtime type of the wrapped object, cached once in the constructor so that each member
    ''' lookup by name works against the same type.
    ''' </summary>
    Private varClsGWayJournaalPostType As Type

    Public ReadOnly Property prpGWayOmschrijvingGet() As String
        Get
            Try
                ' The property is looked up by a name that matches this property's own name, so
                ' renaming a member on either side breaks the link only at run time. The Object
                ' returned by GetValue is converted implicitly to String on return.
                Return varClsGWayJournaalPostType.GetProperty("prpGWayOmschrijvingGet").GetValue(varClsGWayJournaalPost, Nothing)
            Catch ex As System.Exception
                ' Exceptions thrown inside a member called through reflection arrive wrapped in a
                ' TargetInvocationException, so rethrowing InnerException gives callers the
                ' wrapped object's own exception. Every forwarding member below follows this
                ' pattern.
                Throw ex.InnerException
            End Try
        End Get
    End Property

    Public WriteOnly Property prpGWayOmschrijvingSet() As String
        Set(ByVal Value As String)
            Try
                ' SetValue passes Nothing as the index argument because the forwarded property has
                ' no parameters.
                varClsGWayJournaalPostType.GetProperty("prpGWayOmschrijvingSet").SetValue(varClsGWayJournaalPost, Value, Nothing)
            Catch ex As System.Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property


    Public ReadOnly Property prpGWayDatumGet() As Date
        Get
            Try
                ' GetValue returns Object, and the implicit conversion to Date happens here, so a
                ' value that cannot convert fails in this wrapper.
                Return varClsGWayJournaalPostType.GetProperty("prpGWayDatumGet").GetValue(varClsGWayJournaalPost, Nothing)
            Catch ex As System.Exception
                Throw ex.InnerException
            End Try
        End Get
    End Property


    Public WriteOnly Property prpGWayDatumSet() As Date
        Set(ByVal Value As Date)
            Try
                varClsGWayJournaalPostType.GetProperty("prpGWayDatumSet").SetValue(varClsGWayJournaalPost, Value, Nothing)
            Catch ex As System.Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property


    Public ReadOnly Property prpGWayBoekstukGet() As String
        Get
            Try
                Return varClsGWayJournaalPostType.GetProperty("prpGWayBoekstukGet").GetValue(varClsGWayJournaalPost, Nothing)
            Catch ex As System.Exception
                Throw ex.InnerException
            End Try
        End Get

    End Property

    Public WriteOnly Property prpGWayBoekstukSet() As String
        Set(ByVal Value As String)
            Try
                varClsGWayJournaalPostType.GetProperty("prpGWayBoekstukSet").SetValue(varClsGWayJournaalPost, Value, Nothing)
            Catch ex As System.Exception
                Throw ex.InnerException
            End Try
        End Set

    End Property


    Public ReadOnly Property prpGWayDagboekGrootboekNummerGet() As Integer
        Get
            Try
                ' Read-only on both sides. No Set counterpart exists for this value or for the two
                ' ID properties that follow.
                Return varClsGWayJournaalPostType.GetProperty("prpGWayDagboekGrootboekNummerGet").GetValue(varClsGWayJournaalPost, Nothing)
            Catch ex As System.Exception
                Throw ex.InnerException
            End Try
        End Get
    End Property

    Public ReadOnly Property prpGWayDagboekGrootboekIDGet() As Integer
        Get
            Try
                Return varClsGWayJournaalPostType.GetProperty("prpGWayDagboekGrootboekIDGet").GetValue(varClsGWayJournaalPost, Nothing)
            Catch ex As System.Exception
                Throw ex.InnerException
            End Try
        End Get
    End Property

    Public ReadOnly Property prpGWayJournaalPostIDGet() As Integer
        Get
            Try
                Return varClsGWayJournaalPostType.GetProperty("prpGWayJournaalPostIDGet").GetValue(varClsGWayJournaalPost, Nothing)
            Catch ex As System.Exception
                Throw ex.InnerException
            End Try
        End Get
    End Property


    Public ReadOnly Property prpMarkeringGet() As enmGWayMarkering
        Get
            Try
                ' The boxed result is converted to enmGWayMarkering, so the wrapped property's
                ' enum values must fit this enum's underlying type.
                Return varClsGWayJournaalPostType.GetProperty("prpMarkeringGet").GetValue(varClsGWayJournaalPost, Nothing)
            Catch ex As System.Exception
                Throw ex.InnerException
            End Try
        End Get
    End Property

    Public WriteOnly Property prpMarkeringSet() As enmGWayMarkering
        Set(ByVal Value As enmGWayMarkering)
            Try
                varClsGWayJournaalPostType.GetProperty("prpMarkeringSet").SetValue(varClsGWayJournaalPost, Value, Nothing)
            Catch ex As System.Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property
    Public ReadOnly Property prpGwayBetalingsTermijnGet() As Object
        Get
            Try
                ' Returned as Object with no conversion, so whatever the wrapped property holds,
                ' including Nothing, reaches the caller unchanged.
                Return varClsGWayJournaalPostType.GetProperty("prpGwayBetalingsTermijnGet").GetValue(varClsGWayJournaalPost, Nothing)
            Catch ex As System.Exception
                Throw ex.InnerException
            End Try
        End Get
    End Property
    Public WriteOnly Property prpGwayBetalingsTermijnSet() As Object
        Set(ByVal Value As Object)
            Try
                varClsGWayJournaalPostType.GetProperty("prpGwayBetalingsTermijnSet").SetValue(varClsGWayJournaalPost, Value, Nothing)
            Catch ex As System.Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property
    Public WriteOnly Property prpGwayBetalingsTermijnVariantPtrSet() As IntPtr
        Set(ByVal Value As IntPtr)
            ' GetObjectForNativeVariant reads the VARIANT at the given pointer into a managed
            ' object, which then goes through the normal Set property and its reflection and
            ' rethrow handling. There is no Try here because that Set property already has one.
            prpGwayBetalingsTermijnSet = System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(Value)
        End Set
    End Property
    Public ReadOnly Property prpGwayIncassoEenmaligMachtigingIDGet() As Object
        Get
            Try
                Return varClsGWayJournaalPostType.GetProperty("prpGwayIncassoEenmaligMachtigingIDGet").GetValue(varClsGWayJournaalPost, Nothing)
            Catch ex As System.Exception
                Throw ex.InnerException
            End Try
        End Get
    End Property
    Public ReadOnly Property prpGwayIncassoDoorlopendMachtigingIDGet() As Object
        Get
            Try
                Return varClsGWayJournaalPostType.GetProperty("prpGwayIncassoDoorlopendMachtigingIDGet").GetValue(varClsGWayJournaalPost, Nothing)
            Catch ex As System.Exception
                Throw ex.InnerException
            End Try
        End Get
    End Property
    Public WriteOnly Property prpGwayIncassoDoorlopendMachtigingIDSet() As Object
        Set(ByVal Value As Object)
            Try
                varClsGWayJournaalPostType.GetProperty("prpGwayIncassoDoorlopendMachtigingIDSet").SetValue(varClsGWayJournaalPost, Value, Nothing)
            Catch ex As System.Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property
    Public WriteOnly Property prpGwayIncassoDoorlopendMachtigingIDVariantPtrSet() As IntPtr
        Set(ByVal Value As IntPtr)
            ' Same pattern as the payment-term pointer setter: the VARIANT's contents are
            ' converted to a managed object and forwarded through the Object-typed Set property.
            prpGwayIncassoDoorlopendMachtigingIDSet = System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(Value)
        End Set
    End Property
    Public ReadOnly Property prpGwayIncassoEenmaligDatumGet() As Object
        Get
            Try
                Return varClsGWayJournaalPostType.GetProperty("prpGwayIncassoEenmaligDatumGet").GetValue(varClsGWayJournaalPost, Nothing)
            Catch ex As System.Exception
                Throw ex.InnerException
            End Try
        End Get
    End Property
    Public WriteOnly Property prpGwayIncassoEenmaligDatumSet() As Object
        Set(ByVal Value As Object)
            Try
                varClsGWayJournaalPostType.GetProperty("prpGwayIncassoEenmaligDatumSet").SetValue(varClsGWayJournaalPost, Value, Nothing)
            Catch ex As System.Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property
    Public WriteOnly Property prpGwayIncassoEenmaligDatumVariantPtrSet() As IntPtr
        Set(ByVal Value As IntPtr)
            prpGwayIncassoEenmaligDatumSet = System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(Value)
        End Set
    End Property
    Public ReadOnly Property prpGwayIncassoEenmaligOmschrijvingGet() As String
        Get
            Try
                Return varClsGWayJournaalPostType.GetProperty("prpGwayIncassoEenmaligOmschrijvingGet").GetValue(varClsGWayJournaalPost, Nothing)
            Catch ex As System.Exception
                Throw ex.InnerException
            End Try
        End Get
    End Property
    Public WriteOnly Property prpGwayIncassoEenmaligOmschrijvingSet() As String
        Set(ByVal Value As String)
            Try
                varClsGWayJournaalPostType.GetProperty("prpGwayIncassoEenmaligOmschrijvingSet").SetValue(varClsGWayJournaalPost, Value, Nothing)
            Catch ex As System.Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property
    Public WriteOnly Property prpGwayIncassoEenmaligOmschrijvingVariantPtrSet() As IntPtr
        Set(ByVal Value As IntPtr)
            ' The Set property is String-typed, so the managed object from the VARIANT is
            ' converted to String before it is forwarded. A VARIANT whose contents cannot convert
            ' fails here, before any reflection call.
            prpGwayIncassoEenmaligOmschrijvingSet = System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(Value)
        End Set
    End Property
    Public ReadOnly Property prpGwayIncassoEenmaligKenmerkGet() As String
        Get
            Try
                Return varClsGWayJournaalPostType.GetProperty("prpGwayIncassoEenmaligKenmerkGet").GetValue(varClsGWayJournaalPost, Nothing)
            Catch ex As System.Exception
                Throw ex.InnerException
            End Try
        End Get
    End Property
    Public WriteOnly Property prpGwayIncassoEenmaligKenmerkSet() As String
        Set(ByVal Value As String)
            Try
                varClsGWayJournaalPostType.GetProperty("prpGwayIncassoEenmaligKenmerkSet").SetValue(varClsGWayJournaalPost, Value, Nothing)
            Catch ex As System.Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property
    Public WriteOnly Property prpGwayIncassoEenmaligKenmerkVariantPtrSet() As IntPtr
        Set(ByVal Value As IntPtr)
            prpGwayIncassoEenmaligKenmerkSet = System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(Value)
        End Set
    End Property

    ''' <summary>
    ''' Implements IEnumerable.GetEnumerator by copying the lines into a new Visual Basic
    ''' Collection. The enumerator therefore walks a snapshot: lines added or removed afterwards do
    ''' not show up in an enumeration already in progress.
    ''' </summary>
    Public Function NewEnum() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Dim colGwayJournaalRegels As New Collection
        Dim index As Integer
        ' Indexes run from 1 upward, and the upper bound is read once when the loop starts. For
        ' example, with prpAantalRegels = 3 the loop calls mtdGetJournaalRegelOpIndex with 1, 2
        ' and 3. With a count of 0 the loop does not run and the enumerator is empty.
        For index = 1 To prpAantalRegels
            colGwayJournaalRegels.Add(mtdGetJournaalRegelOpIndex(index))
        Next
        ' Each element is a fresh clsGWayJournaalRegel wrapper, so two enumerations give different
        ' wrapper instances for the same line.
        Return colGwayJournaalRegels.GetEnumerator
    End Function

    ''' <summary>
    ''' The index is passed through unchanged. NewEnum relies on it being 1-based.
    ''' </summary>
    Public Function mtdGetJournaalRegelOpIndex(ByRef parIndex As Integer) As clsGWayJournaalRegel
        Dim varJournaalRegelInternal As Object
        Try
            ' parIndex is copied into the argument array, so any change the wrapped method makes
            ' to its argument is not written back to the caller's variable, despite ByRef.
            varJournaalRegelInternal = varClsGWayJournaalPostType.GetMethod("mtdGetJournaalRegelOpIndex").Invoke(varClsGWayJournaalPost, New Object() {parIndex})
        Catch ex As System.Exception
            Throw ex.InnerException
        End Try
        ' Reached only if Invoke succeeded. The returned object is wrapped without a null check.
        Return New clsGWayJournaalRegel(varJournaalRegelInternal)
    End Function

    Public Sub mtdJpRegelRemove(ByVal parIndex As Integer)
        Try
            ' The index goes to the wrapped method unchanged. Line indexes that callers already
            ' hold may refer to different lines after a removal.
            varClsGWayJournaalPostType.GetMethod("mtdJpRegelRemove").Invoke(varClsGWayJournaalPost, New Object() {parIndex})
        Catch ex As System.Exception
            Throw ex.InnerException
        End Try
    End Sub

    Public Function mtdJpRegelAdd() As clsGWayJournaalRegel
        Dim varJournaalRegelInternal As Object
        Try
            ' An empty argument array matches a parameterless method on the wrapped type.
            varJournaalRegelInternal = varClsGWayJournaalPostType.GetMethod("mtdJpRegelAdd").Invoke(varClsGWayJournaalPost, New Object() {})
        Catch ex As System.Exception
            Throw ex.InnerException
        End Try
        Return New clsGWayJournaalRegel(varJournaalRegelInternal)
    End Function

    ''' <summary>
    ''' The count that NewEnum uses as its last index, read freshly from the wrapped object on each
    ''' access.
    ''' </summary>
    Public ReadOnly Property prpAantalRegels() As Integer
        Get
            Try
                Return varClsGWayJournaalPostType.GetProperty("prpAantalRegels").GetValue(varClsGWayJournaalPost, Nothing)
            Catch ex As System.Exception
                Throw ex.InnerException
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Friend access lets other wrappers in this assembly pass the underlying object back into
    ''' wrapped calls, where the wrapped side expects its own types rather than these wrappers.
    ''' </summary>
    Friend ReadOnly Property JournaalPostInternal() As Object
        Get
            Return varClsGWayJournaalPost
        End Get
    End Property

    ''' <summary>
    ''' Wraps an existing object, as mtdGetJournaalRegelOpIndex-style results do for lines. Passing
    ''' Nothing fails at GetType with a NullReferenceException.
    ''' </summary>
    Public Sub New(ByVal journaalPost As Object)
        varClsGWayJournaalPost = journaalPost
        ' Caching the type here is what every member lookup depends on.
        varClsGWayJournaalPostType = journaalPost.GetType
    End Sub

    ''' <summary>
    ''' Creates a fresh wrapped instance in the current AppDomain, used when COM or .NET callers
    ''' construct this class directly.
    ''' </summary>
    Public Sub New()
        ' CreateInstanceAndUnwrap loads the type by its full name from the assembly named by
        ' _AssemblyName and returns the object itself, not an ObjectHandle.
        varClsGWayJournaalPost = AppDomain.CurrentDomain.CreateInstanceAndUnwrap(_AssemblyName, "FendaVelGatewayInterface.clsGWayJournaalPost")
        varClsGWayJournaalPostType = varClsGWayJournaalPost.GetType
    End Sub

    ''' <summary>
    ''' Runs once per AppDomain before the first instance is created, so InitializeFendaVelReference
    ''' has completed before either instance constructor runs.
    ''' </summary>
    Shared Sub New()
        InitializeFendaVelReference()
    End Sub
End Class 'clsGWayJournaalPost
