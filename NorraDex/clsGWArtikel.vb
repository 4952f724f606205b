' Exposes an article object from a separately loaded assembly to COM clients by forwarding its
' members through reflection. The constructor creates the inner object by type name from the
' assembly named in Support._AssemblyName and caches its runtime Type. Most members then look up a
' member of the same name on that Type and get, set or invoke it on the cached instance. The two
' fields are the only state; they are set once per instance and shared by every member. The shared
' constructor runs Support.InitializeFendaVelReference before any instance is built, and
' exceptions raised by reflection calls are rethrown as their InnerException.
Imports System.Runtime.InteropServices
Imports System.Reflection

''' <summary>
''' ComClass takes the class ID first and the interface ID second, and COM registrations bind to
''' these GUIDs. Only public members appear on the generated interface, laid out in declaration
''' order, so reordering members changes what early-bound clients expect.
''' </summary>
<ComClass("CF5D8A18-C32B-4134-9735-1298AAD5C2A3", "38474807-63C8-4d43-8541-B60A1213F9AD")> _
Public Class clsGWArtikel
    ''' <summary>
    ''' Inner article instance created in the constructor. Its type is known only at run time, so it
    ''' is held as Object and reached only through reflection.
    ''' </summary>
    Private varClsGWArtikel As Object
    ''' <summary>
    ''' Runtime Type of the inner instance, cached once so each member can look up its counterpart
    ''' by name without calling GetType again.
    ''' </summary>
    Private varClsGWArtikelType As Type

    ''' <summary>
    ''' Each value is split into a ReadOnly Get property and a separate WriteOnly Set property for
    ''' COM. Each one forwards to the member with exactly the same name on the inner type, so
    ''' renaming one here without the inner type leaves GetProperty with nothing to find.
    ''' </summary>
    Public ReadOnly Property prpArtikelcodeGet() As String
        Get
            Try
                ' GetValue with an empty index array reads a non-indexed property and returns
                ' Object, which is converted to String on return. A failure inside the inner
                ' getter arrives wrapped in a TargetInvocationException, which is why the catch
                ' rethrows the InnerException.
                Return varClsGWArtikelType.GetProperty("prpArtikelcodeGet").GetValue(varClsGWArtikel, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
    End Property

    Public WriteOnly Property prpArtikelcodeSet() As String
        Set(ByVal Value As String)
            Try
                ' SetValue forwards Value boxed as Object, so the inner property must accept a
                ' String.
                varClsGWArtikelType.GetProperty("prpArtikelcodeSet").SetValue(varClsGWArtikel, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property


    Public ReadOnly Property prpLeverancierIDGet() As Integer
        Get
            Try
                Return varClsGWArtikelType.GetProperty("prpLeverancierIDGet").GetValue(varClsGWArtikel, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
    End Property

    Public WriteOnly Property prpLeverancierIDSet() As Integer
        Set(ByVal Value As Integer)
            Try
                varClsGWArtikelType.GetProperty("prpLeverancierIDSet").SetValue(varClsGWArtikel, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    Public ReadOnly Property prpLeverancierCodeGet() As Integer
        Get
            Try
                Return varClsGWArtikelType.GetProperty("prpLeverancierCodeGet").GetValue(varClsGWArtikel, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
    End Property

    Public WriteOnly Property prpLeverancierCodeSet() As Integer
        Set(ByVal Value As Integer)
            Try
                varClsGWArtikelType.GetProperty("prpLeverancierCodeSet").SetValue(varClsGWArtikel, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Currency marshaling hands the Decimal to COM as a CURRENCY, a 64-bit integer scaled by
    ''' 10,000, so only four decimal places survive; for example, 2.5 is carried as 25000. The order
    ''' unit has no Set counterpart here, so COM clients can only read it.
    ''' </summary>
    Public ReadOnly Property prpBestelEenheidGet() As <MarshalAs(UnmanagedType.Currency)> Decimal
        Get
            Try
                Return varClsGWArtikelType.GetProperty("prpBestelEenheidGet").GetValue(varClsGWArtikel, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Like the order unit, the minimum order quantity is read-only to COM callers.
    ''' </summary>
    Public ReadOnly Property prpMinimaalBestelAantalGet() As <MarshalAs(UnmanagedType.Currency)> Decimal
        Get
            Try
                Return varClsGWArtikelType.GetProperty("prpMinimaalBestelAantalGet").GetValue(varClsGWArtikel, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
    End Property

    Public ReadOnly Property prpArtikelKortinggroepIDGet() As Integer
        Get
            Try
                Return varClsGWArtikelType.GetProperty("prpArtikelKortinggroepIDGet").GetValue(varClsGWArtikel, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
    End Property

    Public WriteOnly Property prpArtikelKortinggroepIDSet() As Integer
        Set(ByVal Value As Integer)
            Try
                varClsGWArtikelType.GetProperty("prpArtikelKortinggroepIDSet").SetValue(varClsGWArtikel, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    Public ReadOnly Property prpArtikelOmzetgroepIDGet() As Integer
        Get
            Try
                Return varClsGWArtikelType.GetProperty("prpArtikelOmzetgroepIDGet").GetValue(varClsGWArtikel, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
    End Property

    Public WriteOnly Property prpArtikelOmzetgroepIDSet() As Integer
        Set(ByVal Value As Integer)
            Try
                varClsGWArtikelType.GetProperty("prpArtikelOmzetgroepIDSet").SetValue(varClsGWArtikel, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    Public ReadOnly Property prpAutomatischePrijsGet() As Boolean
        Get
            Try
                Return varClsGWArtikelType.GetProperty("prpAutomatischePrijsGet").GetValue(varClsGWArtikel, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
    End Property

    Public WriteOnly Property prpAutomatischePrijsSet() As Boolean
        Set(ByVal Value As Boolean)
            Try
                varClsGWArtikelType.GetProperty("prpAutomatischePrijsSet").SetValue(varClsGWArtikel, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    Public ReadOnly Property prpEenheidGet() As String
        Get
            Try
                Return varClsGWArtikelType.GetProperty("prpEenheidGet").GetValue(varClsGWArtikel, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
    End Property

    Public WriteOnly Property prpEenheidSet() As String
        Set(ByVal Value As String)
            Try
                varClsGWArtikelType.GetProperty("prpEenheidSet").SetValue(varClsGWArtikel, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    Public ReadOnly Property prpVerkoopprijsGet() As <MarshalAs(UnmanagedType.Currency)> Decimal
        Get
            Try
                Return varClsGWArtikelType.GetProperty("prpVerkoopprijsGet").GetValue(varClsGWArtikel, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
    End Property

    Public WriteOnly Property prpVerkoopprijsSet() As Decimal
        Set(<MarshalAs(UnmanagedType.Currency)> ByVal Value As Decimal)
            Try
                varClsGWArtikelType.GetProperty("prpVerkoopprijsSet").SetValue(varClsGWArtikel, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    Public ReadOnly Property prpInkoopprijsGet() As <MarshalAs(UnmanagedType.Currency)> Decimal
        Get
            Try
                Return varClsGWArtikelType.GetProperty("prpInkoopprijsGet").GetValue(varClsGWArtikel, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
    End Property

    Public WriteOnly Property prpInkoopprijsSet() As Decimal
        Set(<MarshalAs(UnmanagedType.Currency)> ByVal Value As Decimal)
            Try
                varClsGWArtikelType.GetProperty("prpInkoopprijsSet").SetValue(varClsGWArtikel, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    Public ReadOnly Property prpMaxKortingsPercentageGet() As <MarshalAs(UnmanagedType.Currency)> Decimal
        Get
            Try
                Return varClsGWArtikelType.GetProperty("prpMaxKortingsPercentageGet").GetValue(varClsGWArtikel, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
    End Property

    Public WriteOnly Property prpMaxKortingsPercentageSet() As Decimal
        Set(<MarshalAs(UnmanagedType.Currency)> ByVal Value As Decimal)
            Try
                varClsGWArtikelType.GetProperty("prpMaxKortingsPercentageSet").SetValue(varClsGWArtikel, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    Public ReadOnly Property prpMaxKortingsPercentageGebruikenGet() As Boolean
        Get
            Try
                Return varClsGWArtikelType.GetProperty("prpMaxKortingsPercentageGebruikenGet").GetValue(varClsGWArtikel, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
    End Property

    Public WriteOnly Property prpMaxKortingsPercentageGebruikenSet() As Boolean
        Set(ByVal Value As Boolean)
            Try
                varClsGWArtikelType.GetProperty("prpMaxKortingsPercentageGebruikenSet").SetValue(varClsGWArtikel, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    Public ReadOnly Property prpMinimumVoorraadGet() As <MarshalAs(UnmanagedType.Currency)> Decimal
        Get
            Try
                Return varClsGWArtikelType.GetProperty("prpMinimumVoorraadGet").GetValue(varClsGWArtikel, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
    End Property

    Public ReadOnly Property prpVoorraadGewenstGet() As <MarshalAs(UnmanagedType.Currency)> Decimal
        Get
            Try
                Return varClsGWArtikelType.GetProperty("prpVoorraadGewenstGet").GetValue(varClsGWArtikel, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
    End Property

    Public WriteOnly Property prpMinimumVoorraadSet() As Decimal
        Set(<MarshalAs(UnmanagedType.Currency)> ByVal Value As Decimal)
            Try
                varClsGWArtikelType.GetProperty("prpMinimumVoorraadSet").SetValue(varClsGWArtikel, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    Public WriteOnly Property prpVoorraadGewenstSet() As Decimal
        Set(<MarshalAs(UnmanagedType.Currency)> ByVal Value As Decimal)
            Try
                varClsGWArtikelType.GetProperty("prpVoorraadGewenstSet").SetValue(varClsGWArtikel, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    Public ReadOnly Property prpOmschrijvingGet() As String
        Get
            Try
                Return varClsGWArtikelType.GetProperty("prpOmschrijvingGet").GetValue(varClsGWArtikel, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
    End Property

    Public WriteOnly Property prpOmschrijvingSet() As String
        Set(ByVal Value As String)
            Try
                varClsGWArtikelType.GetProperty("prpOmschrijvingSet").SetValue(varClsGWArtikel, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    Public ReadOnly Property prpVoorraadControleGet() As Boolean
        Get
            Try
                Return varClsGWArtikelType.GetProperty("prpVoorraadControleGet").GetValue(varClsGWArtikel, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
    End Property

    Public WriteOnly Property prpVoorraadControleSet() As Boolean
        Set(ByVal Value As Boolean)
            Try
                varClsGWArtikelType.GetProperty("prpVoorraadControleSet").SetValue(varClsGWArtikel, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Only a reader exists for the inactive flag, so COM callers cannot change it through this
    ''' wrapper.
    ''' </summary>
    Public ReadOnly Property prpNonActiefGet() As Boolean
        Get
            Try
                Return varClsGWArtikelType.GetProperty("prpNonActiefGet").GetValue(varClsGWArtikel, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
    End Property

    ''' <summary>
    ''' GetMethod by name alone needs a single public method of that name on the inner type;
    ''' overloads would make it raise AmbiguousMatchException. Invoke returns Object, which is
    ''' converted to Boolean on return.
    ''' </summary>
    Public Function mtdGWayArtikelWrite() As Boolean
        Try
            Return varClsGWArtikelType.GetMethod("mtdGWayArtikelWrite").Invoke(varClsGWArtikel, New Object() {})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    Public Function mtdGWayArtikelRead(ByVal parArtikelcode As String) As Boolean
        Try
            ' The argument array is matched to the inner method's parameters by position, so
            ' parArtikelcode must stay its only element.
            Return varClsGWArtikelType.GetMethod("mtdGWayArtikelRead").Invoke(varClsGWArtikel, New Object() {parArtikelcode})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    Public Function mtdGWayArtikelReadNext() As Boolean
        Try
            ' No arguments are passed, so what is read depends only on state inside the cached
            ' inner instance, which this wrapper keeps for its whole lifetime.
            Return varClsGWArtikelType.GetMethod("mtdGWayArtikelReadNext").Invoke(varClsGWArtikel, New Object() {})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    Public Sub mtdGWayArtikelClear()
        Try
            ' Because this wrapper is a Sub, whatever Invoke returns is discarded.
            varClsGWArtikelType.GetMethod("mtdGWayArtikelClear").Invoke(varClsGWArtikel, New Object() {})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    Public Function mtdArtikelcodeAutomatischBepalen() As String
        Try
            Return varClsGWArtikelType.GetMethod("mtdArtikelcodeAutomatischBepalen").Invoke(varClsGWArtikel, New Object() {})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>
    ''' Technical and free stock are read-only here; neither has a Set wrapper.
    ''' </summary>
    Public ReadOnly Property prpVoorraadTechnischGet() As <MarshalAs(UnmanagedType.Currency)> Decimal
        Get
            Try
                Return varClsGWArtikelType.GetProperty("prpVoorraadTechnischGet").GetValue(varClsGWArtikel, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
    End Property

    Public ReadOnly Property prpVoorraadVrijGet() As <MarshalAs(UnmanagedType.Currency)> Decimal
        Get
            Try
                Return varClsGWArtikelType.GetProperty("prpVoorraadVrijGet").GetValue(varClsGWArtikel, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
    End Property

    Public Function mtdExtraVeldenCountGet() As Integer
        Try
            Return varClsGWArtikelType.GetMethod("mtdExtraVeldenCountGet").Invoke(varClsGWArtikel, New Object() {})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>
    ''' The index-based extra-field calls pass parIndex straight through, so its valid range and
    ''' starting value are whatever the inner object enforces.
    ''' </summary>
    Public Function mtdExtraVeldNaamGet(ByVal parIndex As Integer) As String
        Try
            Return varClsGWArtikelType.GetMethod("mtdExtraVeldNaamGet").Invoke(varClsGWArtikel, New Object() {parIndex})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    Public Function mtdExtraVeldDataOpIndexGet(ByVal parIndex As Integer) As Object
        Try
            ' The inner value is returned as Object unchanged, so COM receives it as a VARIANT of
            ' whatever type the inner object produced.
            Return varClsGWArtikelType.GetMethod("mtdExtraVeldDataOpIndexGet").Invoke(varClsGWArtikel, New Object() {parIndex})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    Public Function mtdExtraVeldDataOpNaamGet(ByVal parNaam As String) As Object
        Try
            Return varClsGWArtikelType.GetMethod("mtdExtraVeldDataOpNaamGet").Invoke(varClsGWArtikel, New Object() {parNaam})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    Public Sub mtdExtraVeldDataOpIndexSet(ByVal parIndex As Integer, ByVal parValue As Object)
        Try
            varClsGWArtikelType.GetMethod("mtdExtraVeldDataOpIndexSet").Invoke(varClsGWArtikel, New Object() {parIndex, parValue})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' This parameterized WriteOnly property is for callers that hand over a pointer to a native
    ''' VARIANT. GetObjectForNativeVariant converts it to a managed Object; for example, a VT_I4
    ''' becomes a boxed Integer. The result goes through mtdExtraVeldDataOpIndexSet, so errors
    ''' surface the same way as a direct call. The pointer must reference a valid VARIANT while the
    ''' setter runs.
    ''' </summary>
    Public WriteOnly Property mtdExtraVeldDataOpIndexSetVariantPtr(ByVal parIndex As Integer) As IntPtr
        Set(ByVal value As IntPtr)
            mtdExtraVeldDataOpIndexSet(parIndex, System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(value))
        End Set
    End Property

    ''' <summary>
    ''' Uses the same VARIANT conversion as the index form, but is keyed by field name and routed
    ''' through mtdExtraVeldDataOpNaamSet.
    ''' </summary>
    Public WriteOnly Property mtdExtraVeldDataOpNaamSetVariantPtr(ByVal parNaam As String) As IntPtr
        Set(ByVal value As IntPtr)
            mtdExtraVeldDataOpNaamSet(parNaam, System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(value))
        End Set
    End Property


    Public Sub mtdExtraVeldDataOpNaamSet(ByVal parNaam As String, ByVal parValue As Object)
        Try
            varClsGWArtikelType.GetMethod("mtdExtraVeldDataOpNaamSet").Invoke(varClsGWArtikel, New Object() {parNaam, parValue})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    Public Function mtdExtraVeldDataTypeOpIndexGet(ByVal parIndex As Integer) As enmGWayDataType
        Try
            ' The Object from Invoke is converted to enmGWayDataType on return, so the inner
            ' method's result must be convertible to that enum.
            Return varClsGWArtikelType.GetMethod("mtdExtraVeldDataTypeOpIndexGet").Invoke(varClsGWArtikel, New Object() {parIndex})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    Public Function mtdExtraVeldDataTypeOpNaamGet(ByVal parNaam As String) As enmGWayDataType
        Try
            Return varClsGWArtikelType.GetMethod("mtdExtraVeldDataTypeOpNaamGet").Invoke(varClsGWArtikel, New Object() {parNaam})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    Public Sub mtdGWayVoorraadMutatie(<MarshalAs(UnmanagedType.Currency)> ByVal parAantal As Decimal, ByVal parDatum As Date, ByVal parMutatieReden As Integer)
        Try
            ' The arguments are listed in the inner method's parameter order. parAantal crosses
            ' COM as CURRENCY, so a quantity keeps at most four decimals before it is forwarded as
            ' Decimal.
            varClsGWArtikelType.GetMethod("mtdGWayVoorraadMutatie").Invoke(varClsGWArtikel, New Object() {parAantal, parDatum, parMutatieReden})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    Public Function mtdGWayVerkoopprijsGet(ByVal parRelatiecodeKlant As Integer, <MarshalAs(UnmanagedType.Currency)> ByVal parVerkoopAantal As Decimal, ByVal parDatum As Date) As <MarshalAs(UnmanagedType.Currency)> Decimal
        Try
            ' Both the quantity argument and the returned price use Currency marshaling. The inner
            ' result comes back as Object and is converted to Decimal before COM scales it; for
            ' example, a price of 7.5 is carried to the caller as the integer 75000.
            Return varClsGWArtikelType.GetMethod("mtdGWayVerkoopprijsGet").Invoke(varClsGWArtikel, New Object() {parRelatiecodeKlant, parVerkoopAantal, parDatum})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    Public Function mtdGWayArtikelomzetgroepLijst() As String
        Try
            Return varClsGWArtikelType.GetMethod("mtdGWayArtikelomzetgroepLijst").Invoke(varClsGWArtikel, New Object() {})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>
    ''' Order matters here: the inner instance must exist before its Type can be cached, and the
    ''' shared constructor has already prepared Support._AssemblyName by the time this runs.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' CreateInstanceAndUnwrap loads the assembly by display name, runs the inner type's public
        ' parameterless constructor and returns the object rather than an ObjectHandle. The type
        ' name must match the inner class exactly, namespace included.
        varClsGWArtikel = AppDomain.CurrentDomain.CreateInstanceAndUnwrap(Support._AssemblyName, "FendaVelGatewayInterface.clsGWArtikel")
        ' GetType on the instance yields its actual runtime type, which the reflection lookups in
        ' the other members use.
        varClsGWArtikelType = varClsGWArtikel.GetType
    End Sub

    ''' <summary>
    ''' Runs once, before the first instance is constructed. This guarantees
    ''' InitializeFendaVelReference has run before the instance constructor uses
    ''' Support._AssemblyName.
    ''' </summary>
    Shared Sub New()
        Support.InitializeFendaVelReference()
    End Sub

End Class
