''' <summary>
''' Exposes a COM-visible facade over a gateway object that it creates at run time from the assembly
''' named in _AssemblyName. Each property and method is forwarded through reflection to the member
''' of the same name on that one gateway instance. A call goes from the caller into a wrapper
''' member, which looks the member up on the cached gateway Type, invokes it on varClsGWayFendaVel
''' with the arguments in declaration order, and converts the Object result to the declared return
''' type. Gateway objects that come back are wrapped in clsGWay wrapper classes, and wrappers passed
''' in are unwrapped to their internal objects. Members ending in VariantPtr turn native VARIANT
''' pointers into managed objects and hand off to their Object-based counterparts, while the shared
''' constructor must prepare the gateway reference before the instance constructor creates the
''' gateway.
''' </summary>
<ComClass("44A080CB-6FF3-4B4E-8065-FAFF81A294CE", "EADB1780-2EF7-45D1-8EB2-2E30610823CF")> _
Public Class clsGWayFendaVel
    Implements IDisposable

    ''' <summary>
    ''' Reads the gateway property of the same name with PropertyInfo.GetValue. It passes an empty
    ''' index array because the property takes no arguments. The Object that comes back becomes a
    ''' String through Visual Basic's implicit late conversion, so a Nothing result reaches the
    ''' caller as Nothing rather than an empty string.
    ''' </summary>
    ReadOnly Property prpGWayVersieGateWayGet() As String
        Get
            Try
                Return varClsGWayFendaVelType.GetProperty("prpGWayVersieGateWayGet").GetValue(varClsGWayFendaVel, New Object() {})
            Catch ex As Exception
                ' Reflection wraps anything the gateway throws in a TargetInvocationException.
                ' Rethrowing the inner exception gives the caller the gateway's own exception and
                ' message. This pattern repeats in every member below that invokes the gateway.
                Throw ex.InnerException
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Although the name starts with prp, this is a Function, and it reaches the gateway through
    ''' GetMethod, not GetProperty. The gateway must therefore expose prpGWayVersieFendaVelGet as an
    ''' ordinary method. GetMethod does not find a property under its plain name, because a
    ''' property's getter is a separate method named get_ followed by the property name.
    ''' </summary>
    Function prpGWayVersieFendaVelGet() As String
        Try
            Return varClsGWayFendaVelType.GetMethod("prpGWayVersieFendaVelGet").Invoke(varClsGWayFendaVel, New Object() {})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>
    ''' No return type is declared, so the function returns Object. The gateway's result reaches the
    ''' caller exactly as it was returned, with no conversion, and a COM client receives it as a
    ''' VARIANT.
    ''' </summary>
    Function mtdGWayAdmiNamenGet()
        Try
            Return varClsGWayFendaVelType.GetMethod("mtdGWayAdmiNamenGet").Invoke(varClsGWayFendaVel, New Object() {})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>
    ''' Fetches the gateway's login settings object and gives the caller a clsGWayLoginSettings
    ''' built around it, not the gateway object itself. When the gateway returns Nothing, the
    ''' property returns Nothing instead of a wrapper around an empty reference, so callers can test
    ''' the result with IsNot Nothing.
    ''' </summary>
    ReadOnly Property prpGWayLoginSettingsGet() As clsGWayLoginSettings
        Get
            ' Declared before the Try so that the value stays in scope after End Try, where the
            ' Nothing check and the wrapping take place.
            Dim varLoginSettingsInternal As Object
            Try
                varLoginSettingsInternal = varClsGWayFendaVelType.GetProperty("prpGWayLoginSettingsGet").GetValue(varClsGWayFendaVel, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
            'clsGWayLoginSettings als wrapper object voor LoginSettingsinternal teruggeven, aangezien internal objecten niet geshared worden door remoting
            If varLoginSettingsInternal IsNot Nothing Then
                Return New clsGWayLoginSettings(varLoginSettingsInternal)
            Else
                Return Nothing
            End If

        End Get
    End Property

    ''' <summary>
    ''' Unwraps parGWayLoginSettings to its LoginSettingsInternal object, because the gateway method
    ''' receives that object and not the wrapper. Settings obtained from prpGWayLoginSettingsGet can
    ''' therefore be passed straight back in. The wrapper argument must not be Nothing, since its
    ''' internal object is read while the argument array is being built. parhWnd goes first in the
    ''' array, and the Object result is converted to Boolean.
    ''' </summary>
    Function mtdGWayAdmiOpenenViaLoginSettings(ByVal parhWnd As Integer, ByVal parGWayLoginSettings As clsGWayLoginSettings) As Boolean
        Try
            Return varClsGWayFendaVelType.GetMethod("mtdGWayAdmiOpenenViaLoginSettings").Invoke(varClsGWayFendaVel, New Object() {parhWnd, parGWayLoginSettings.LoginSettingsInternal})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    ReadOnly Property prpGWayAdmiFolderGet() As String
        Get
            Try
                Return varClsGWayFendaVelType.GetProperty("prpGWayAdmiFolderGet").GetValue(varClsGWayFendaVel, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Has no result, so whatever Invoke returns is discarded. The arguments are matched to the
    ''' gateway by position only, so parFolder must stay first and parAdministratieNaam second in
    ''' the array; swapping them would compile but open with the values reversed.
    ''' </summary>
    Sub mtdGWayAdmiOpenen(ByVal parFolder As String, ByVal parAdministratieNaam As String)
        Try
            varClsGWayFendaVelType.GetMethod("mtdGWayAdmiOpenen").Invoke(varClsGWayFendaVel, New Object() {parFolder, parAdministratieNaam})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' The Object from GetValue becomes a Boolean through Visual Basic's implicit conversion. If
    ''' the gateway reported a number instead, 0 would become False and any other value True.
    ''' </summary>
    ReadOnly Property prpGWayAdmiInEuroGet() As Boolean
        Get
            Try
                Return varClsGWayFendaVelType.GetProperty("prpGWayAdmiInEuroGet").GetValue(varClsGWayFendaVel, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
    End Property

    ''' <summary>
    ''' No return type is declared, so the gateway's result is passed back as Object without
    ''' conversion, whatever collection or value it is. The enum argument is boxed into the argument
    ''' array and keeps its underlying number.
    ''' </summary>
    Function mtdGWayGrootboekNummersInGroepGet(ByVal parGrootboekGroep As enmGWayGrootboekGroep)
        Try
            Return varClsGWayFendaVelType.GetMethod("mtdGWayGrootboekNummersInGroepGet").Invoke(varClsGWayFendaVel, New Object() {parGrootboekGroep})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>
    ''' Forwards one ledger number and converts the gateway's Object result to String. A Nothing
    ''' result stays Nothing.
    ''' </summary>
    Function mtdGWayGrootboekOmschrijving(ByVal parGrootboekNummer As Integer) As String
        Try
            Return varClsGWayFendaVelType.GetMethod("mtdGWayGrootboekOmschrijving").Invoke(varClsGWayFendaVel, New Object() {parGrootboekNummer})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>
    ''' The result is converted from Object to Boolean, so the caller gets True or False directly
    ''' and does not need to inspect the gateway's own result type.
    ''' </summary>
    Function mtdGWayGrootboekBestaat(ByVal parGrootboekNummer As Integer) As Boolean
        Try
            Return varClsGWayFendaVelType.GetMethod("mtdGWayGrootboekBestaat").Invoke(varClsGWayFendaVel, New Object() {parGrootboekNummer})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>
    ''' Starts a journal post on the gateway. The wrapper itself stores nothing between calls. The
    ''' lines added later through the mtdGWayJpRegelToevoegen members and the closing call through
    ''' mtdGWayJpSluiten or mtdGWayJpSluitenMetID must therefore reach the same gateway instance.
    ''' They do, because every member of this object targets the one instance in varClsGWayFendaVel,
    ''' which means the whole sequence has to go through one wrapper object.
    ''' </summary>
    Sub mtdGWayJpAanmaken(ByVal parDate As DateTime, ByVal parGrootboekNummerDagboek As Integer, ByVal parBoekstuk As String, ByVal parOmschrijving As String)
        Try
            varClsGWayFendaVelType.GetMethod("mtdGWayJpAanmaken").Invoke(varClsGWayFendaVel, New Object() {parDate, parGrootboekNummerDagboek, parBoekstuk, parOmschrijving})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' Same four leading arguments as mtdGWayJpAanmaken, plus a fifth typed as Object. Any value,
    ''' including Nothing, is placed in the array as the fifth element without checks, and the
    ''' gateway decides what it accepts.
    ''' </summary>
    Sub mtdGWayJpAanmakenB(ByVal parDate As DateTime, ByVal parGrootboekNummerDagboek As Integer, ByVal parBoekstuk As String, ByVal parOmschrijving As String, ByVal parVerkoopBetalingsTermijn As Object)
        Try
            varClsGWayFendaVelType.GetMethod("mtdGWayJpAanmakenB").Invoke(varClsGWayFendaVel, New Object() {parDate, parGrootboekNummerDagboek, parBoekstuk, parOmschrijving, parVerkoopBetalingsTermijn})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' Both amounts are marshaled from COM as Currency, a 64-bit integer scaled by 10,000. A COM
    ''' value of 1250.5 is held on the COM side as 12505000 and arrives here as the Decimal 1250.5.
    ''' The Decimals are then boxed and passed to the gateway unchanged, in the order debit then
    ''' credit.
    ''' </summary>
    Sub mtdGWayJpRegelToevoegen(ByVal parGrootboekNummer As Integer, ByVal parOmschrijving As String, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Currency)> ByVal parDebetBedrag As Decimal, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Currency)> ByVal parCreditBedrag As Decimal)
        Try
            varClsGWayFendaVelType.GetMethod("mtdGWayJpRegelToevoegen").Invoke(varClsGWayFendaVel, New Object() {parGrootboekNummer, parOmschrijving, parDebetBedrag, parCreditBedrag})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' The last two parameters carry the Optional attribute, so the generated type library marks
    ''' them optional and COM clients may leave them out. Whatever arrives, the Object values are
    ''' put in the six-element array as received and forwarded in that position.
    ''' </summary>
    Sub mtdGWayJpRegelToevoegenV612(ByVal parGrootboekNummer As Integer, ByVal parOmschrijving As String, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Currency)> ByVal parDebetBedrag As Decimal, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Currency)> ByVal parCreditBedrag As Decimal, <System.Runtime.InteropServices.Optional()> ByVal parFactuurNummerID As Object, <System.Runtime.InteropServices.Optional()> ByVal KostenPlaatsenID As Object)
        Try
            varClsGWayFendaVelType.GetMethod("mtdGWayJpRegelToevoegenV612").Invoke(varClsGWayFendaVel, New Object() {parGrootboekNummer, parOmschrijving, parDebetBedrag, parCreditBedrag, parFactuurNummerID, KostenPlaatsenID})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' Lets COM callers pass the two optional values as pointers to native VARIANTs. A zero pointer
    ''' is replaced by System.Reflection.Missing.Value, which reflection treats as an omitted
    ''' argument. Any other pointer is read into a managed object by
    ''' Marshal.GetObjectForNativeVariant. For example, a caller that supplies only a cost-centre
    ''' VARIANT and passes 0 for the invoice pointer sends Missing for the invoice and the converted
    ''' value for the cost centre.
    ''' </summary>
    Sub mtdGWayJpRegelToevoegenV612VariantPtr(ByVal parGrootboekNummer As Integer, ByVal parOmschrijving As String, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Currency)> ByVal parDebetBedrag As Decimal, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Currency)> ByVal parCreditBedrag As Decimal, ByVal parFactuurNummerID As IntPtr, ByVal KostenPlaatsenID As IntPtr)
        Try
            mtdGWayJpRegelToevoegenV612(parGrootboekNummer, parOmschrijving, parDebetBedrag, parCreditBedrag, If(parFactuurNummerID = 0, System.Reflection.Missing.Value, System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(parFactuurNummerID)), If(KostenPlaatsenID = 0, System.Reflection.Missing.Value, System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(KostenPlaatsenID)))
        Catch ex As Exception
            ' The member called above has already unwrapped the gateway's exception.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the V612 member, the optional parameters here have real defaults. These are filled in
    ''' at the call site: encGWayRSKlant, 0, an empty string and 0. All eight values are always put
    ''' in the array, so the gateway never sees an omitted argument. A caller that passes only the
    ''' first four gets those four defaults forwarded explicitly.
    ''' </summary>
    Sub mtdGWayJpRegelToevoegenV616(ByVal parGrootboekNummer As Integer, ByVal parOmschrijving As String, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Currency)> ByVal parDebetBedrag As Decimal, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Currency)> ByVal parCreditBedrag As Decimal, Optional ByVal parFactuurRelatieSoort As enmGWayRelatieSoort = enmGWayRelatieSoort.encGWayRSKlant, Optional ByVal parFactuurRelatieCode As Integer = 0, Optional ByVal parFactuurNummer As String = "", Optional ByVal parKostenplaatsenNummer As Integer = 0)
        Try
            varClsGWayFendaVelType.GetMethod("mtdGWayJpRegelToevoegenV616").Invoke(varClsGWayFendaVel, New Object() {parGrootboekNummer, parOmschrijving, parDebetBedrag, parCreditBedrag, parFactuurRelatieSoort, parFactuurRelatieCode, parFactuurNummer, parKostenplaatsenNummer})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' parMarkering has no type, so it is Object, and any value the caller gives, including
    ''' Nothing, is forwarded unchanged as the single argument.
    ''' </summary>
    Sub mtdMarkeringInstellen(ByVal parMarkering)
        Try
            varClsGWayFendaVelType.GetMethod("mtdMarkeringInstellen").Invoke(varClsGWayFendaVel, New Object() {parMarkering})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' There is no zero check here, unlike mtdGWayJpRegelToevoegenV612VariantPtr, so parMarkering
    ''' must always point at a valid VARIANT before it is converted and passed to
    ''' mtdMarkeringInstellen.
    ''' </summary>
    Sub mtdMarkeringInstellenVariantPtr(ByVal parMarkering As IntPtr)
        Try
            mtdMarkeringInstellen(System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(parMarkering))
        Catch ex As Exception
            ' The member called above has already unwrapped the gateway's exception.
            Throw
        End Try
    End Sub


    ''' <summary>
    ''' Differs from V616 by the required parBtwID, which sits before the optional relation and
    ''' invoice parameters. It therefore becomes the fifth element of the nine-element argument
    ''' array, and the gateway's parameter list must have it in that same position.
    ''' </summary>
    Sub mtdGWayJpRegelToevoegenV750(ByVal parGrootboekNummer As Integer, ByVal parOmschrijving As String, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Currency)> ByVal parDebetBedrag As Decimal, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Currency)> ByVal parCreditBedrag As Decimal, ByVal parBtwID As enmGWayBtwID, Optional ByVal parFactuurRelatieSoort As enmGWayRelatieSoort = enmGWayRelatieSoort.encGWayRSKlant, Optional ByVal parFactuurRelatieCode As Integer = 0, Optional ByVal parFactuurNummer As String = "", Optional ByVal parKostenplaatsenNummer As Integer = 0)
        Try
            varClsGWayFendaVelType.GetMethod("mtdGWayJpRegelToevoegenV750").Invoke(varClsGWayFendaVel, New Object() {parGrootboekNummer, parOmschrijving, parDebetBedrag, parCreditBedrag, parBtwID, parFactuurRelatieSoort, parFactuurRelatieCode, parFactuurNummer, parKostenplaatsenNummer})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' Extends V750 with parVerkoopOrderNummer, which defaults to 0. The argument array has ten
    ''' elements in declaration order, and every omitted optional value is sent as its default, not
    ''' as Missing.
    ''' </summary>
    Sub mtdGWayJpRegelToevoegenV1000(ByVal parGrootboekNummer As Integer, ByVal parOmschrijving As String, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Currency)> ByVal parDebetBedrag As Decimal, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Currency)> ByVal parCreditBedrag As Decimal, ByVal parBtwID As enmGWayBtwID, Optional ByVal parFactuurRelatieSoort As enmGWayRelatieSoort = enmGWayRelatieSoort.encGWayRSKlant, Optional ByVal parFactuurRelatieCode As Integer = 0, Optional ByVal parFactuurNummer As String = "", Optional ByVal parKostenplaatsenNummer As Integer = 0, Optional ByVal parVerkoopOrderNummer As Integer = 0)
        Try
            varClsGWayFendaVelType.GetMethod("mtdGWayJpRegelToevoegenV1000").Invoke(varClsGWayFendaVel, New Object() {parGrootboekNummer, parOmschrijving, parDebetBedrag, parCreditBedrag, parBtwID, parFactuurRelatieSoort, parFactuurRelatieCode, parFactuurNummer, parKostenplaatsenNummer, parVerkoopOrderNummer})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' Closes the journal post that was started and filled through the earlier calls on this same
    ''' gateway instance. The gateway's return value, if any, is discarded.
    ''' </summary>
    Sub mtdGWayJpSluiten()
        Try
            varClsGWayFendaVelType.GetMethod("mtdGWayJpSluiten").Invoke(varClsGWayFendaVel, New Object() {})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' Closes the journal post like mtdGWayJpSluiten but also returns an Integer. The Object from
    ''' Invoke is converted to Integer, so a non-numeric result would fail that conversion.
    ''' </summary>
    Function mtdGWayJpSluitenMetID() As Integer
        Try
            Return varClsGWayFendaVelType.GetMethod("mtdGWayJpSluitenMetID").Invoke(varClsGWayFendaVel, New Object() {})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>
    ''' Takes a clsGWayJournaalPost and sends its JournaalPostInternal object to the gateway, so a
    ''' post obtained from mtdGWayJournaalPostGet can be handed back here. The argument must not be
    ''' Nothing, because its internal object is read while the array is being built. The result is
    ''' converted to Boolean.
    ''' </summary>
    Function mtdGWayJpWijzigen(ByVal parGWayJournaalPostNieuw As clsGWayJournaalPost) As Boolean
        Try
            Return varClsGWayFendaVelType.GetMethod("mtdGWayJpWijzigen").Invoke(varClsGWayFendaVel, New Object() {parGWayJournaalPostNieuw.JournaalPostInternal})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>
    ''' The wrapper keeps no transaction state. Pairing this call with mtdGWayTransactionCommit or
    ''' mtdGWayTransactionRollback, and making those calls on the same wrapper object, is left to
    ''' the caller and the gateway.
    ''' </summary>
    Sub mtdGWayTransactionBegin()
        Try
            varClsGWayFendaVelType.GetMethod("mtdGWayTransactionBegin").Invoke(varClsGWayFendaVel, New Object() {})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' Forwards the commit to the gateway instance shared by all members. Any work done through
    ''' other members of this wrapper in between reached that same instance.
    ''' </summary>
    Sub mtdGWayTransactionCommit()
        Try
            varClsGWayFendaVelType.GetMethod("mtdGWayTransactionCommit").Invoke(varClsGWayFendaVel, New Object() {})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' Forwards the rollback. If the gateway throws, the caller receives the gateway's own
    ''' exception, as with every other member.
    ''' </summary>
    Sub mtdGWayTransactionRollback()
        Try
            varClsGWayFendaVelType.GetMethod("mtdGWayTransactionRollback").Invoke(varClsGWayFendaVel, New Object() {})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' Forwards the close to the gateway. The wrapper's own reference to the gateway stays in
    ''' place; only Dispose clears it.
    ''' </summary>
    Sub mtdGWayAdmiSluiten()
        Try
            varClsGWayFendaVelType.GetMethod("mtdGWayAdmiSluiten").Invoke(varClsGWayFendaVel, New Object() {})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' Forwards a single administration name as the only element of the argument array.
    ''' </summary>
    Sub mtdGWayRunFendaVel(ByVal parAdministratieNaam As String)
        Try
            varClsGWayFendaVelType.GetMethod("mtdGWayRunFendaVel").Invoke(varClsGWayFendaVel, New Object() {parAdministratieNaam})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' The order-creation members A to G each take the previous variant's arguments in the same
    ''' leading order and append more. A has four, B six, C seven, D eight, E seventeen, F eighteen
    ''' and G twenty-two. Each member forwards to the gateway method with its own letter, so a
    ''' caller picks the variant by how many values it needs to supply.
    ''' </summary>
    Sub mtdGWayVerkoopOrderAanmakenA(ByVal parSjabloonID As Integer, ByVal parRelatieCode As Integer, ByVal parDatum As Date, ByVal parOmschrijving As String)
        Try
            varClsGWayFendaVelType.GetMethod("mtdGWayVerkoopOrderAanmakenA").Invoke(varClsGWayFendaVel, New Object() {parSjabloonID, parRelatieCode, parDatum, parOmschrijving})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' Adds parOrderMemo and parKostenplaatsenNummer after the four arguments of variant A, which
    ''' makes a six-element argument array.
    ''' </summary>
    Sub mtdGWayVerkoopOrderAanmakenB(ByVal parSjabloonID As Integer, ByVal parRelatieCode As Integer, ByVal parDatum As Date, ByVal parOmschrijving As String, ByVal parOrderMemo As String, ByVal parKostenplaatsenNummer As Integer)
        Try
            varClsGWayFendaVelType.GetMethod("mtdGWayVerkoopOrderAanmakenB").Invoke(varClsGWayFendaVel, New Object() {parSjabloonID, parRelatieCode, parDatum, parOmschrijving, parOrderMemo, parKostenplaatsenNummer})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' Variant B's arguments plus parBetalingsKenmerk as the seventh element.
    ''' </summary>
    Sub mtdGWayVerkoopOrderAanmakenC(ByVal parSjabloonID As Integer, ByVal parRelatieCode As Integer, ByVal parDatum As Date, ByVal parOmschrijving As String, ByVal parOrderMemo As String, ByVal parKostenplaatsenNummer As Integer, ByVal parBetalingsKenmerk As String)
        Try
            varClsGWayFendaVelType.GetMethod("mtdGWayVerkoopOrderAanmakenC").Invoke(varClsGWayFendaVel, New Object() {parSjabloonID, parRelatieCode, parDatum, parOmschrijving, parOrderMemo, parKostenplaatsenNummer, parBetalingsKenmerk})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' Variant C's arguments plus parVerkoperLoginNaam as the eighth element.
    ''' </summary>
    Sub mtdGWayVerkoopOrderAanmakenD(ByVal parSjabloonID As Integer, ByVal parRelatieCode As Integer, ByVal parDatum As Date, ByVal parOmschrijving As String, ByVal parOrderMemo As String, ByVal parKostenplaatsenNummer As Integer, ByVal parBetalingsKenmerk As String, ByVal parVerkoperLoginNaam As String)
        Try
            varClsGWayFendaVelType.GetMethod("mtdGWayVerkoopOrderAanmakenD").Invoke(varClsGWayFendaVel, New Object() {parSjabloonID, parRelatieCode, parDatum, parOmschrijving, parOrderMemo, parKostenplaatsenNummer, parBetalingsKenmerk, parVerkoperLoginNaam})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub


    ''' <summary>
    ''' Adds the interval kind as an enum, followed by eight Object parameters. The Object
    ''' parameters accept any value, including Nothing, and each is forwarded unchanged in position
    ''' ten to seventeen.
    ''' </summary>
    Sub mtdGWayVerkoopOrderAanmakenE(ByVal parSjabloonID As Integer, ByVal parRelatieCode As Integer, ByVal parDatum As Date, ByVal parOmschrijving As String, ByVal parOrderMemo As String, ByVal parKostenplaatsenNummer As Integer, ByVal parBetalingsKenmerk As String, ByVal parVerkoperLoginNaam As String, ByVal parAbonnementIntervalSoort As enmGWayAbonnementInterval, ByVal parAbonnementIntervalAantal As Object, ByVal parAbonnementTijdstipMaand As Object, ByVal parAbonnementTijdstipWeekDag As Object, ByVal parAbonnementTijdstipMaandDag As Object, ByVal parAbonnementTijdstipWeekVanMaandDag As Object, ByVal parAbonnementBegindatum As Object, ByVal parAbonnementEindDatum As Object, ByVal parAbonnementEindeNaAantal As Object)
        Try
            varClsGWayFendaVelType.GetMethod("mtdGWayVerkoopOrderAanmakenE").Invoke(varClsGWayFendaVel, New Object() {parSjabloonID, parRelatieCode, parDatum, parOmschrijving, parOrderMemo, parKostenplaatsenNummer, parBetalingsKenmerk, parVerkoperLoginNaam, parAbonnementIntervalSoort, parAbonnementIntervalAantal, parAbonnementTijdstipMaand, parAbonnementTijdstipWeekDag, parAbonnementTijdstipMaandDag, parAbonnementTijdstipWeekVanMaandDag, parAbonnementBegindatum, parAbonnementEindDatum, parAbonnementEindeNaAantal})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' Converts each of the eight pointers with Marshal.GetObjectForNativeVariant and calls
    ''' mtdGWayVerkoopOrderAanmakenE, which already unwraps the gateway's exception, so this member
    ''' needs no Try. Nothing here checks for zero, so every pointer must point at a valid VARIANT.
    ''' An exception raised while converting one reaches the caller directly, before the order
    ''' variant is called.
    ''' </summary>
    Sub mtdGWayVerkoopOrderAanmakenEVariantPtr(ByVal parSjabloonID As Integer, ByVal parRelatieCode As Integer, ByVal parDatum As Date, ByVal parOmschrijving As String, ByVal parOrderMemo As String, ByVal parKostenplaatsenNummer As Integer, ByVal parBetalingsKenmerk As String, ByVal parVerkoperLoginNaam As String, ByVal parAbonnementIntervalSoort As enmGWayAbonnementInterval, ByVal parAbonnementIntervalAantal As IntPtr, ByVal parAbonnementTijdstipMaand As IntPtr, ByVal parAbonnementTijdstipWeekDag As IntPtr, ByVal parAbonnementTijdstipMaandDag As IntPtr, ByVal parAbonnementTijdstipWeekVanMaandDag As IntPtr, ByVal parAbonnementBegindatum As IntPtr, ByVal parAbonnementEindDatum As IntPtr, ByVal parAbonnementEindeNaAantal As IntPtr)
        mtdGWayVerkoopOrderAanmakenE(parSjabloonID, parRelatieCode, parDatum, parOmschrijving, parOrderMemo, parKostenplaatsenNummer, parBetalingsKenmerk, parVerkoperLoginNaam, parAbonnementIntervalSoort, System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(parAbonnementIntervalAantal), System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(parAbonnementTijdstipMaand), System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(parAbonnementTijdstipWeekDag), System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(parAbonnementTijdstipMaandDag), System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(parAbonnementTijdstipWeekVanMaandDag), System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(parAbonnementBegindatum), System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(parAbonnementEindDatum), System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(parAbonnementEindeNaAantal))
    End Sub

    ''' <summary>
    ''' Variant E plus parBetalingsTermijn, which becomes the eighteenth element. It is typed Object
    ''' and forwarded without checks.
    ''' </summary>
    Sub mtdGWayVerkoopOrderAanmakenF(ByVal parSjabloonID As Integer, ByVal parRelatieCode As Integer, ByVal parDatum As Date, ByVal parOmschrijving As String, ByVal parOrderMemo As String, ByVal parKostenplaatsenNummer As Integer, ByVal parBetalingsKenmerk As String, ByVal parVerkoperLoginNaam As String, ByVal parAbonnementIntervalSoort As enmGWayAbonnementInterval, ByVal parAbonnementIntervalAantal As Object, ByVal parAbonnementTijdstipMaand As Object, ByVal parAbonnementTijdstipWeekDag As Object, ByVal parAbonnementTijdstipMaandDag As Object, ByVal parAbonnementTijdstipWeekVanMaandDag As Object, ByVal parAbonnementBegindatum As Object, ByVal parAbonnementEindDatum As Object, ByVal parAbonnementEindeNaAantal As Object, ByVal parBetalingsTermijn As Object)
        Try
            varClsGWayFendaVelType.GetMethod("mtdGWayVerkoopOrderAanmakenF").Invoke(varClsGWayFendaVel, New Object() {parSjabloonID, parRelatieCode, parDatum, parOmschrijving, parOrderMemo, parKostenplaatsenNummer, parBetalingsKenmerk, parVerkoperLoginNaam, parAbonnementIntervalSoort, parAbonnementIntervalAantal, parAbonnementTijdstipMaand, parAbonnementTijdstipWeekDag, parAbonnementTijdstipMaandDag, parAbonnementTijdstipWeekVanMaandDag, parAbonnementBegindatum, parAbonnementEindDatum, parAbonnementEindeNaAantal, parBetalingsTermijn})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' Like the E pointer variant, but with a ninth pointer for parBetalingsTermijn. All nine
    ''' pointers are converted in parameter order, each must point at a VARIANT, and the call is
    ''' then handed to mtdGWayVerkoopOrderAanmakenF.
    ''' </summary>
    Sub mtdGWayVerkoopOrderAanmakenFVariantPtr(ByVal parSjabloonID As Integer, ByVal parRelatieCode As Integer, ByVal parDatum As Date, ByVal parOmschrijving As String, ByVal parOrderMemo As String, ByVal parKostenplaatsenNummer As Integer, ByVal parBetalingsKenmerk As String, ByVal parVerkoperLoginNaam As String, ByVal parAbonnementIntervalSoort As enmGWayAbonnementInterval, ByVal parAbonnementIntervalAantal As IntPtr, ByVal parAbonnementTijdstipMaand As IntPtr, ByVal parAbonnementTijdstipWeekDag As IntPtr, ByVal parAbonnementTijdstipMaandDag As IntPtr, ByVal parAbonnementTijdstipWeekVanMaandDag As IntPtr, ByVal parAbonnementBegindatum As IntPtr, ByVal parAbonnementEindDatum As IntPtr, ByVal parAbonnementEindeNaAantal As IntPtr, ByVal parBetalingsTermijn As IntPtr)
        mtdGWayVerkoopOrderAanmakenF(parSjabloonID, parRelatieCode, parDatum, parOmschrijving, parOrderMemo, parKostenplaatsenNummer, parBetalingsKenmerk, parVerkoperLoginNaam, parAbonnementIntervalSoort, System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(parAbonnementIntervalAantal), System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(parAbonnementTijdstipMaand), System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(parAbonnementTijdstipWeekDag), System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(parAbonnementTijdstipMaandDag), System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(parAbonnementTijdstipWeekVanMaandDag), System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(parAbonnementBegindatum), System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(parAbonnementEindDatum), System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(parAbonnementEindeNaAantal), System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(parBetalingsTermijn))
    End Sub

    ''' <summary>
    ''' Variant F plus four Object parameters appended at positions nineteen to twenty-two. None of
    ''' them is checked here.
    ''' </summary>
    Sub mtdGWayVerkoopOrderAanmakenG(ByVal parSjabloonID As Integer, ByVal parRelatieCode As Integer, ByVal parDatum As Date, ByVal parOmschrijving As String, ByVal parOrderMemo As String, ByVal parKostenplaatsenNummer As Integer, ByVal parBetalingsKenmerk As String, ByVal parVerkoperLoginNaam As String, ByVal parAbonnementIntervalSoort As enmGWayAbonnementInterval, ByVal parAbonnementIntervalAantal As Object, ByVal parAbonnementTijdstipMaand As Object, ByVal parAbonnementTijdstipWeekDag As Object, ByVal parAbonnementTijdstipMaandDag As Object, ByVal parAbonnementTijdstipWeekVanMaandDag As Object, ByVal parAbonnementBegindatum As Object, ByVal parAbonnementEindDatum As Object, ByVal parAbonnementEindeNaAantal As Object, ByVal parBetalingsTermijn As Object, ByVal parDoorlopendeMachtigingID As Object, ByVal parEenmaligeMachtigingsOmschrijving As Object, ByVal parEenmaligeMachtigingsDatum As Object, ByVal parEenmaligeMachtigingsKenmerk As Object)
        Try
            varClsGWayFendaVelType.GetMethod("mtdGWayVerkoopOrderAanmakenG").Invoke(varClsGWayFendaVel, New Object() {parSjabloonID, parRelatieCode, parDatum, parOmschrijving, parOrderMemo, parKostenplaatsenNummer, parBetalingsKenmerk, parVerkoperLoginNaam, parAbonnementIntervalSoort, parAbonnementIntervalAantal, parAbonnementTijdstipMaand, parAbonnementTijdstipWeekDag, parAbonnementTijdstipMaandDag, parAbonnementTijdstipWeekVanMaandDag, parAbonnementBegindatum, parAbonnementEindDatum, parAbonnementEindeNaAantal, parBetalingsTermijn, parDoorlopendeMachtigingID, parEenmaligeMachtigingsOmschrijving, parEenmaligeMachtigingsDatum, parEenmaligeMachtigingsKenmerk})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' Converts all thirteen pointers from parAbonnementIntervalAantal onward, in parameter order,
    ''' and hands the call to mtdGWayVerkoopOrderAanmakenG. As in the other pointer variants without
    ''' a zero test, every pointer must address a valid VARIANT.
    ''' </summary>
    Sub mtdGWayVerkoopOrderAanmakenGVariantPtr(ByVal parSjabloonID As Integer, ByVal parRelatieCode As Integer, ByVal parDatum As Date, ByVal parOmschrijving As String, ByVal parOrderMemo As String, ByVal parKostenplaatsenNummer As Integer, ByVal parBetalingsKenmerk As String, ByVal parVerkoperLoginNaam As String, ByVal parAbonnementIntervalSoort As enmGWayAbonnementInterval, ByVal parAbonnementIntervalAantal As IntPtr, ByVal parAbonnementTijdstipMaand As IntPtr, ByVal parAbonnementTijdstipWeekDag As IntPtr, ByVal parAbonnementTijdstipMaandDag As IntPtr, ByVal parAbonnementTijdstipWeekVanMaandDag As IntPtr, ByVal parAbonnementBegindatum As IntPtr, ByVal parAbonnementEindDatum As IntPtr, ByVal parAbonnementEindeNaAantal As IntPtr, ByVal parBetalingsTermijn As IntPtr, ByVal parDoorlopendeMachtigingID As IntPtr, ByVal parEenmaligeMachtigingsOmschrijving As IntPtr, ByVal parEenmaligeMachtigingsDatum As IntPtr, ByVal parEenmaligeMachtigingsKenmerk As IntPtr)
        mtdGWayVerkoopOrderAanmakenG(parSjabloonID, parRelatieCode, parDatum, parOmschrijving, parOrderMemo, parKostenplaatsenNummer, parBetalingsKenmerk, parVerkoperLoginNaam, parAbonnementIntervalSoort, System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(parAbonnementIntervalAantal), System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(parAbonnementTijdstipMaand), System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(parAbonnementTijdstipWeekDag), System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(parAbonnementTijdstipMaandDag), System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(parAbonnementTijdstipWeekVanMaandDag), System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(parAbonnementBegindatum), System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(parAbonnementEindDatum), System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(parAbonnementEindeNaAantal), System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(parBetalingsTermijn), System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(parDoorlopendeMachtigingID), System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(parEenmaligeMachtigingsOmschrijving), System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(parEenmaligeMachtigingsDatum), System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(parEenmaligeMachtigingsKenmerk))
    End Sub

    ''' <summary>
    ''' The Optional attribute lets COM callers omit the second value. It is forwarded as an Object
    ''' exactly as received, and the gateway decides how to treat a missing back-order number.
    ''' </summary>
    Sub mtdGWayVerkoopOrderVerwijderen(ByVal parVerkoopOrderNummer As Integer, <System.Runtime.InteropServices.Optional()> ByVal parBackOrderVolgNummer As Object)
        Try
            varClsGWayFendaVelType.GetMethod("mtdGWayVerkoopOrderVerwijderen").Invoke(varClsGWayFendaVel, New Object() {parVerkoopOrderNummer, parBackOrderVolgNummer})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' Reads the back-order value from the native VARIANT and delegates to
    ''' mtdGWayVerkoopOrderVerwijderen. A zero pointer is not replaced by Missing here, so the
    ''' pointer must be valid.
    ''' </summary>
    Sub mtdGWayVerkoopOrderVerwijderenVariantPtr(ByVal parVerkoopOrderNummer As Integer, ByVal parBackOrderVolgNummer As IntPtr)
        mtdGWayVerkoopOrderVerwijderen(parVerkoopOrderNummer, System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(parBackOrderVolgNummer))
    End Sub

    ''' <summary>
    ''' Six arguments forwarded in order. The last one is a document number string, which a
    ''' sales-order variant of the same shape does not take.
    ''' </summary>
    Sub mtdGWayInkoopOrderAanmaken(ByVal parSjabloonID As Integer, ByVal parRelatieCode As Integer, ByVal parDatum As Date, ByVal parOmschrijving As String, ByVal parOrderMemo As String, ByVal parBoekstuknummer As String)
        Try
            varClsGWayFendaVelType.GetMethod("mtdGWayInkoopOrderAanmaken").Invoke(varClsGWayFendaVel, New Object() {parSjabloonID, parRelatieCode, parDatum, parOmschrijving, parOrderMemo, parBoekstuknummer})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' Same shape as mtdGWayVerkoopOrderVerwijderen: an order number plus an optional Object
    ''' back-order value, passed as received.
    ''' </summary>
    Sub mtdGWayInkoopOrderVerwijderen(ByVal parInkoopOrderNummer As Integer, <System.Runtime.InteropServices.Optional()> ByVal parBackOrderVolgNummer As Object)
        Try
            varClsGWayFendaVelType.GetMethod("mtdGWayInkoopOrderVerwijderen").Invoke(varClsGWayFendaVel, New Object() {parInkoopOrderNummer, parBackOrderVolgNummer})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' Converts the pointer and delegates to mtdGWayInkoopOrderVerwijderen. As in the sales-side
    ''' pointer member, no zero check is made.
    ''' </summary>
    Sub mtdGWayInkoopOrderVerwijderenVariantPtr(ByVal parInkoopOrderNummer As Integer, ByVal parBackOrderVolgNummer As IntPtr)
        mtdGWayInkoopOrderVerwijderen(parInkoopOrderNummer, System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(parBackOrderVolgNummer))
    End Sub

    ''' <summary>
    ''' Three amounts are marshaled as Currency, so COM callers can supply at most four decimal
    ''' places. For example, a quantity of 2.5 arrives as 25000 on the COM side and as 2.5 here. The
    ''' boxed Decimals go to the gateway in the order quantity, price, discount, with the
    ''' cost-centre number last.
    ''' </summary>
    Sub mtdGWayInkoopOrderRegelToevoegenArtikel(ByVal parArtikelcode As String, ByVal parOmschrijving As String, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Currency)> ByVal parAantal As Decimal, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Currency)> ByVal parInkoopprijs As Decimal, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Currency)> ByVal parKortingsPercentage As Decimal, ByVal parKostenplaatsenNummer As Integer)
        Try
            varClsGWayFendaVelType.GetMethod("mtdGWayInkoopOrderRegelToevoegenArtikel").Invoke(varClsGWayFendaVel, New Object() {parArtikelcode, parOmschrijving, parAantal, parInkoopprijs, parKortingsPercentage, parKostenplaatsenNummer})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' A text-only purchase line with one Currency price and a cost-centre number, forwarded as a
    ''' three-element array.
    ''' </summary>
    Sub mtdGWayInkoopOrderRegelToevoegenTekst(ByVal parOmschrijving As String, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Currency)> ByVal parInkoopprijs As Decimal, ByVal parKostenplaatsenNummer As Integer)
        Try
            varClsGWayFendaVelType.GetMethod("mtdGWayInkoopOrderRegelToevoegenTekst").Invoke(varClsGWayFendaVel, New Object() {parOmschrijving, parInkoopprijs, parKostenplaatsenNummer})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' Only the article code and a Currency quantity are passed. Any other line values are left to
    ''' the gateway.
    ''' </summary>
    Sub mtdGWayInkoopOrderRegelToevoegenArtikelMetDefaults(ByVal parArtikelcode As String, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Currency)> ByVal parAantal As Decimal)
        Try
            varClsGWayFendaVelType.GetMethod("mtdGWayInkoopOrderRegelToevoegenArtikelMetDefaults").Invoke(varClsGWayFendaVel, New Object() {parArtikelcode, parAantal})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' Five strings and an integer country id are forwarded positionally. Swapping two string
    ''' arguments would compile silently and put each value in the wrong address field.
    ''' </summary>
    Sub mtdAfwijkendVerkoopFactuurAdresInstellen(ByVal parAfwijkendFactuurNaam As String, ByVal parAfwijkendFactuurContactpersoon As String, ByVal parAfwijkendFactuurAdres As String, ByVal parAfwijkendFactuurPostcode As String, ByVal parAfwijkendFactuurPlaats As String, ByVal parAfwijkendFactuurLandID As Integer)
        Try
            varClsGWayFendaVelType.GetMethod("mtdAfwijkendVerkoopFactuurAdresInstellen").Invoke(varClsGWayFendaVel, New Object() {parAfwijkendFactuurNaam, parAfwijkendFactuurContactpersoon, parAfwijkendFactuurAdres, parAfwijkendFactuurPostcode, parAfwijkendFactuurPlaats, parAfwijkendFactuurLandID})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' The two amounts are Currency-marshaled Decimals forwarded as A then B.
    ''' </summary>
    Sub mtdGWayVerkoopOrderKostenBedragenSet(<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Currency)> ByVal parKostenBedragA As Decimal, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Currency)> ByVal parKostenBedragB As Decimal)
        Try
            varClsGWayFendaVelType.GetMethod("mtdGWayVerkoopOrderKostenBedragenSet").Invoke(varClsGWayFendaVel, New Object() {parKostenBedragA, parKostenBedragB})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' The sales-line variants differ only in which values they send. A sends code and quantity; B
    ''' adds description, price and discount; C sends code, quantity, price and discount without a
    ''' description; D sends code, description, quantity and discount without a price. Each goes to
    ''' the gateway method with the same letter.
    ''' </summary>
    Sub mtdGWayVerkoopOrderRegelToevoegenArtikelA(ByVal parArtikelcode As String, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Currency)> ByVal parAantal As Decimal)
        Try
            varClsGWayFendaVelType.GetMethod("mtdGWayVerkoopOrderRegelToevoegenArtikelA").Invoke(varClsGWayFendaVel, New Object() {parArtikelcode, parAantal})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' Five arguments: the article code and description strings, then three Currency values in the
    ''' order quantity, price, discount percentage.
    ''' </summary>
    Sub mtdGWayVerkoopOrderRegelToevoegenArtikelB(ByVal parArtikelcode As String, ByVal parOmschrijving As String, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Currency)> ByVal parAantal As Decimal, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Currency)> ByVal parVerkoopprijs As Decimal, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Currency)> ByVal parRegelKortingPercentage As Decimal)
        Try
            varClsGWayFendaVelType.GetMethod("mtdGWayVerkoopOrderRegelToevoegenArtikelB").Invoke(varClsGWayFendaVel, New Object() {parArtikelcode, parOmschrijving, parAantal, parVerkoopprijs, parRegelKortingPercentage})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' Same as variant B but without the description, so the argument array has four elements.
    ''' </summary>
    Sub mtdGWayVerkoopOrderRegelToevoegenArtikelC(ByVal parArtikelcode As String, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Currency)> ByVal parAantal As Decimal, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Currency)> ByVal parVerkoopprijs As Decimal, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Currency)> ByVal parRegelKortingPercentage As Decimal)
        Try
            varClsGWayFendaVelType.GetMethod("mtdGWayVerkoopOrderRegelToevoegenArtikelC").Invoke(varClsGWayFendaVel, New Object() {parArtikelcode, parAantal, parVerkoopprijs, parRegelKortingPercentage})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' Code, description, quantity and discount, with no price argument. The gateway method D
    ''' decides the price.
    ''' </summary>
    Sub mtdGWayVerkoopOrderRegelToevoegenArtikelD(ByVal parArtikelcode As String, ByVal parOmschrijving As String, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Currency)> ByVal parAantal As Decimal, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Currency)> ByVal parRegelKortingPercentage As Decimal)
        Try
            varClsGWayFendaVelType.GetMethod("mtdGWayVerkoopOrderRegelToevoegenArtikelD").Invoke(varClsGWayFendaVel, New Object() {parArtikelcode, parOmschrijving, parAantal, parRegelKortingPercentage})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' parExtraVeldWaarde is Object, so a value of any type, including Nothing, reaches the gateway
    ''' together with the field number.
    ''' </summary>
    Sub mtdGWayVerkoopOrderExtraVeldInstellen(ByVal parExtraVeldNummer As Integer, ByVal parExtraVeldWaarde As Object)
        Try
            varClsGWayFendaVelType.GetMethod("mtdGWayVerkoopOrderExtraVeldInstellen").Invoke(varClsGWayFendaVel, New Object() {parExtraVeldNummer, parExtraVeldWaarde})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' This and the next three pointer members each read one native VARIANT and delegate to the
    ''' matching Object-based member further down the class, which handles the gateway call and its
    ''' exception. None of them checks for a zero pointer.
    ''' </summary>
    Sub mtdGWayVerkoopOrderExtraVeldInstellenVariantPtr(ByVal parExtraVeldNummer As Integer, ByVal parExtraVeldWaarde As IntPtr)
        mtdGWayVerkoopOrderExtraVeldInstellen(parExtraVeldNummer, System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(parExtraVeldWaarde))
    End Sub

    ''' <summary>
    ''' Passes the line number and field number through unchanged and converts only the value
    ''' pointer.
    ''' </summary>
    Sub mtdGWayVerkoopOrderRegelExtraVeldInstellenVariantPtr(ByVal parVerkoopOrderRegelnummer As Integer, ByVal parExtraVeldNummer As Integer, ByVal parExtraVeldWaarde As IntPtr)
        mtdGWayVerkoopOrderRegelExtraVeldInstellen(parVerkoopOrderRegelnummer, parExtraVeldNummer, System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(parExtraVeldWaarde))
    End Sub

    ''' <summary>
    ''' Purchase-order counterpart of mtdGWayVerkoopOrderExtraVeldInstellenVariantPtr.
    ''' </summary>
    Sub mtdGWayInkoopOrderExtraVeldInstellenVariantPtr(ByVal parExtraVeldNummer As Integer, ByVal parExtraVeldWaarde As IntPtr)
        mtdGWayInkoopOrderExtraVeldInstellen(parExtraVeldNummer, System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(parExtraVeldWaarde))
    End Sub

    ''' <summary>
    ''' Purchase-order line counterpart. The line number and field number pass through unchanged.
    ''' </summary>
    Sub mtdGWayInkoopOrderRegelExtraVeldInstellenVariantPtr(ByVal parInkoopOrderRegelnummer As Integer, ByVal parExtraVeldNummer As Integer, ByVal parExtraVeldWaarde As IntPtr)
        mtdGWayInkoopOrderRegelExtraVeldInstellen(parInkoopOrderRegelnummer, parExtraVeldNummer, System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(parExtraVeldWaarde))
    End Sub


    ''' <summary>
    ''' Three arguments: the line number, the field number and the value as an Object, forwarded
    ''' without checks.
    ''' </summary>
    Sub mtdGWayVerkoopOrderRegelExtraVeldInstellen(ByVal parVerkoopOrderRegelnummer As Integer, ByVal parExtraVeldNummer As Integer, ByVal parExtraVeldWaarde As Object)
        Try
            varClsGWayFendaVelType.GetMethod("mtdGWayVerkoopOrderRegelExtraVeldInstellen").Invoke(varClsGWayFendaVel, New Object() {parVerkoopOrderRegelnummer, parExtraVeldNummer, parExtraVeldWaarde})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' Same shape as the sales-order header member, but aimed at the purchase-order gateway method.
    ''' </summary>
    Sub mtdGWayInkoopOrderExtraVeldInstellen(ByVal parExtraVeldNummer As Integer, ByVal parExtraVeldWaarde As Object)
        Try
            varClsGWayFendaVelType.GetMethod("mtdGWayInkoopOrderExtraVeldInstellen").Invoke(varClsGWayFendaVel, New Object() {parExtraVeldNummer, parExtraVeldWaarde})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' Purchase-order line counterpart of mtdGWayVerkoopOrderRegelExtraVeldInstellen.
    ''' </summary>
    Sub mtdGWayInkoopOrderRegelExtraVeldInstellen(ByVal parInkoopOrderRegelnummer As Integer, ByVal parExtraVeldNummer As Integer, ByVal parExtraVeldWaarde As Object)
        Try
            varClsGWayFendaVelType.GetMethod("mtdGWayInkoopOrderRegelExtraVeldInstellen").Invoke(varClsGWayFendaVel, New Object() {parInkoopOrderRegelnummer, parExtraVeldNummer, parExtraVeldWaarde})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' Adds a line that carries only a description. No amount or article code is sent.
    ''' </summary>
    Sub mtdGWayVerkoopOrderRegelToevoegenTekst(ByVal parOmschrijving As String)
        Try
            varClsGWayFendaVelType.GetMethod("mtdGWayVerkoopOrderRegelToevoegenTekst").Invoke(varClsGWayFendaVel, New Object() {parOmschrijving})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' Closes the sales order that was built up on this gateway instance and discards any result.
    ''' </summary>
    Sub mtdGWayVerkoopOrderSluiten()
        Try
            varClsGWayFendaVelType.GetMethod("mtdGWayVerkoopOrderSluiten").Invoke(varClsGWayFendaVel, New Object() {})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' Closes the sales order like mtdGWayVerkoopOrderSluiten but also returns an Integer converted
    ''' from the gateway's Object result.
    ''' </summary>
    Function mtdGWayVerkoopOrderSluitenGet() As Integer
        Try
            Return varClsGWayFendaVelType.GetMethod("mtdGWayVerkoopOrderSluitenGet").Invoke(varClsGWayFendaVel, New Object() {})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>
    ''' Purchase-order counterpart of mtdGWayVerkoopOrderSluiten.
    ''' </summary>
    Sub mtdGWayInkoopOrderSluiten()
        Try
            varClsGWayFendaVelType.GetMethod("mtdGWayInkoopOrderSluiten").Invoke(varClsGWayFendaVel, New Object() {})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' Purchase-order counterpart of mtdGWayVerkoopOrderSluitenGet, with the result converted to
    ''' Integer.
    ''' </summary>
    Function mtdGWayInkoopOrderSluitenGet() As Integer
        Try
            Return varClsGWayFendaVelType.GetMethod("mtdGWayInkoopOrderSluitenGet").Invoke(varClsGWayFendaVel, New Object() {})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>
    ''' This and the other list members return a single String produced by the gateway. Its layout
    ''' is whatever the gateway builds, and it is not parsed here.
    ''' </summary>
    Function mtdGWayOrderSjabloonLijst() As String
        Try
            Return varClsGWayFendaVelType.GetMethod("mtdGWayOrderSjabloonLijst").Invoke(varClsGWayFendaVel, New Object() {})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    Function mtdGWayInkoopOrderSjabloonLijst() As String
        Try
            Return varClsGWayFendaVelType.GetMethod("mtdGWayInkoopOrderSjabloonLijst").Invoke(varClsGWayFendaVel, New Object() {})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    Function mtdGWayGrootboekRekeningLijst() As String
        Try
            Return varClsGWayFendaVelType.GetMethod("mtdGWayGrootboekRekeningLijst").Invoke(varClsGWayFendaVel, New Object() {})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>
    ''' Three arguments are forwarded: the template id and two Boolean switches, in that order. The
    ''' String result comes back unchanged.
    ''' </summary>
    Function mtdGWayExtraVeldenLijst(ByVal parSjabloonID As Integer, ByVal parVerkopen As Boolean, ByVal parHoofdvelden As Boolean) As String
        Try
            Return varClsGWayFendaVelType.GetMethod("mtdGWayExtraVeldenLijst").Invoke(varClsGWayFendaVel, New Object() {parSjabloonID, parVerkopen, parHoofdvelden})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>
    ''' Forwards the old and the new number positionally. Reversing the arguments would compile
    ''' without error but would ask the gateway for the opposite change.
    ''' </summary>
    Sub mtdGWayGrootboekRekeningNummerWijzigen(ByVal parOudNummer As Integer, ByVal parNieuwNummer As Integer)
        Try
            varClsGWayFendaVelType.GetMethod("mtdGWayGrootboekRekeningNummerWijzigen").Invoke(varClsGWayFendaVel, New Object() {parOudNummer, parNieuwNummer})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' Returns the gateway's list as a String without changes.
    ''' </summary>
    Function mtdGWayLandenLijst() As String
        Try
            Return varClsGWayFendaVelType.GetMethod("mtdGWayLandenLijst").Invoke(varClsGWayFendaVel, New Object() {})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    Function mtdGWayArtikelVoorraadMutatieRedenLijst() As String
        Try
            Return varClsGWayFendaVelType.GetMethod("mtdGWayArtikelVoorraadMutatieRedenLijst").Invoke(varClsGWayFendaVel, New Object() {})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>
    ''' Returns the gateway's list as a String without changes.
    ''' </summary>
    Function mtdGWayKostenPlaatsenLijst() As String
        Try
            Return varClsGWayFendaVelType.GetMethod("mtdGWayKostenPlaatsenLijst").Invoke(varClsGWayFendaVel, New Object() {})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    Function mtdGWayGebruikersLijst() As String
        Try
            Return varClsGWayFendaVelType.GetMethod("mtdGWayGebruikersLijst").Invoke(varClsGWayFendaVel, New Object() {})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function


    ''' <summary>
    ''' Returns System.Array marshaled to COM as a SAFEARRAY of BSTR. The gateway's result must
    ''' therefore be an array that the conversion from Object to System.Array accepts; a result that
    ''' is not an array fails that conversion.
    ''' </summary>
    Function mtdGWayFactuurNrsMetRelatiecodeGet(ByVal parRelatieSoort As enmGWayRelatieSoort, ByVal parRelatieCode As Integer) As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.SafeArray, SafeArraySubType:=System.Runtime.InteropServices.VarEnum.VT_BSTR)> System.Array
        Try
            Return varClsGWayFendaVelType.GetMethod("mtdGWayFactuurNrsMetRelatiecodeGet").Invoke(varClsGWayFendaVel, New Object() {parRelatieSoort, parRelatieCode})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>
    ''' The Object result is converted to Date. A COM client receives a DATE value.
    ''' </summary>
    Function mtdGWayVerkoopFactuurVervalDatumGet(ByVal parFactuurNummer As String) As Date
        Try
            Return varClsGWayFendaVelType.GetMethod("mtdGWayVerkoopFactuurVervalDatumGet").Invoke(varClsGWayFendaVel, New Object() {parFactuurNummer})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>
    ''' Converting Object to Integer() is a reference cast, not an element-by-element conversion.
    ''' The gateway must therefore return an actual Integer array; an array of another element type
    ''' would fail the cast.
    ''' </summary>
    Function mtdGWayJpIDsMetRelatiecodeGet(ByVal parRelatieSoort As enmGWayRelatieSoort, ByVal parRelatieCode As Integer) As Integer()
        Try
            Return varClsGWayFendaVelType.GetMethod("mtdGWayJpIDsMetRelatiecodeGet").Invoke(varClsGWayFendaVel, New Object() {parRelatieSoort, parRelatieCode})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>
    ''' Searches by description. As with the other id-list members, the result must be an Integer
    ''' array.
    ''' </summary>
    Function mtdGWayJpIDsMetOmschrijvingGet(ByVal parOmschrijving As String) As Integer()
        Try
            Return varClsGWayFendaVelType.GetMethod("mtdGWayJpIDsMetOmschrijvingGet").Invoke(varClsGWayFendaVel, New Object() {parOmschrijving})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>
    ''' Three arguments forwarded in order: the relation kind, the relation code and the invoice
    ''' number.
    ''' </summary>
    Function mtdGWayJpIDsMetRelatiecodeFactuurNrGet(ByVal parRelatieSoort As enmGWayRelatieSoort, ByVal parRelatieCode As Integer, ByVal parFactuurNummer As String) As Integer()
        Try
            Return varClsGWayFendaVelType.GetMethod("mtdGWayJpIDsMetRelatiecodeFactuurNrGet").Invoke(varClsGWayFendaVel, New Object() {parRelatieSoort, parRelatieCode, parFactuurNummer})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>
    ''' Takes an invoice kind enum in place of a relation. The result must be an Integer array.
    ''' </summary>
    Function mtdGWayJpIDsMetFactuurNrGet(ByVal parFactuurSoort As enmGWayFactuurSoort, ByVal parFactuurNummer As String) As Integer()
        Try
            Return varClsGWayFendaVelType.GetMethod("mtdGWayJpIDsMetFactuurNrGet").Invoke(varClsGWayFendaVel, New Object() {parFactuurSoort, parFactuurNummer})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>
    ''' A single order number is forwarded, and the result must be an Integer array.
    ''' </summary>
    Function mtdGWayJpIDsBetalingOpOrderNrGet(ByVal parOrderNummer As Integer) As Integer()
        Try
            Return varClsGWayFendaVelType.GetMethod("mtdGWayJpIDsBetalingOpOrderNrGet").Invoke(varClsGWayFendaVel, New Object() {parOrderNummer})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>
    ''' Fetches a journal post by id and wraps it in clsGWayJournaalPost. When the gateway returns
    ''' Nothing, the function returns Nothing, so a caller can detect a missing post with IsNot
    ''' Nothing before passing the post to mtdGWayJpWijzigen.
    ''' </summary>
    Function mtdGWayJournaalPostGet(ByVal parJournaalPostID As Integer) As clsGWayJournaalPost
        ' Declared before the Try so that the result is still in scope for the Nothing check after
        ' End Try.
        Dim varJournaalPostInternal As Object
        Try
            varJournaalPostInternal = varClsGWayFendaVelType.GetMethod("mtdGWayJournaalPostGet").Invoke(varClsGWayFendaVel, New Object() {parJournaalPostID})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
        'clsGWayJournaalPost als wrapper object voor JournaalPostInternal teruggeven, aangezien internal objecten niet geshared worden door remoting
        If varJournaalPostInternal IsNot Nothing Then
            Return New clsGWayJournaalPost(varJournaalPostInternal)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Forwards the id. Nothing comes back to report whether a post existed, so failures show up
    ''' only as exceptions from the gateway.
    ''' </summary>
    Sub mtdGWayJpVerwijderen(ByVal parJournaalPostID As Integer)
        Try
            varClsGWayFendaVelType.GetMethod("mtdGWayJpVerwijderen").Invoke(varClsGWayFendaVel, New Object() {parJournaalPostID})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' The target path and the overwrite flag are forwarded as given. Whether an existing file is
    ''' replaced depends on parOverschrijven and on how the gateway handles it.
    ''' </summary>
    Sub mtdGWayPdfFactuurOpslaan(ByVal parFactuurNummer As String, ByVal parDoelFile As String, ByVal parOverschrijven As Boolean)
        Try
            varClsGWayFendaVelType.GetMethod("mtdGWayPdfFactuurOpslaan").Invoke(varClsGWayFendaVel, New Object() {parFactuurNummer, parDoelFile, parOverschrijven})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' Returns the invoice as a byte array, marshaled to COM as a SAFEARRAY of unsigned bytes. The
    ''' gateway's result must be a Byte array for the conversion from Object to succeed.
    ''' </summary>
    Function mtdGWayPdfFactuurBytes(ByVal parFactuurNummer As String) As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.SafeArray, SafeArraySubType:=System.Runtime.InteropServices.VarEnum.VT_UI1)> Byte()
        Try
            Return varClsGWayFendaVelType.GetMethod("mtdGWayPdfFactuurBytes").Invoke(varClsGWayFendaVel, New Object() {parFactuurNummer})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>
    ''' Forwards the two strings as given and converts the result to Boolean.
    ''' </summary>
    Function mtdGWaySetFendavelCDKey(ByVal parLicentieHouder As String, ByVal parLicentieCode As String) As Boolean
        Try
            Return varClsGWayFendaVelType.GetMethod("mtdGWaySetFendavelCDKey").Invoke(varClsGWayFendaVel, New Object() {parLicentieHouder, parLicentieCode})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>
    ''' Forwards one name and one integer level.
    ''' </summary>
    Sub mtdGWayModuleNiveauSet(ByVal parNaam As String, ByVal parNiveau As Integer)
        Try
            varClsGWayFendaVelType.GetMethod("mtdGWayModuleNiveauSet").Invoke(varClsGWayFendaVel, New Object() {parNaam, parNiveau})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub


    ''' <summary>
    ''' Takes no arguments and returns a SAFEARRAY of BSTR, so the gateway's result must be an
    ''' array.
    ''' </summary>
    Function mtdGetModuleNiveauCDKey() As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.SafeArray, SafeArraySubType:=System.Runtime.InteropServices.VarEnum.VT_BSTR)> System.Array
        Try
            Return varClsGWayFendaVelType.GetMethod("mtdGetModuleNiveauCDKey").Invoke(varClsGWayFendaVel, New Object() {})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>
    ''' Takes a two-dimensional String array ByRef and places that array reference as the single
    ''' element of the argument array.
    ''' </summary>
    Sub mtdModulesNiveausSet(ByRef parModules(,) As String)
        Try
            varClsGWayFendaVelType.GetMethod("mtdModulesNiveausSet").Invoke(varClsGWayFendaVel, New Object() {parModules})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' Wraps the gateway's order in clsGWayVerkoopOrder. Unlike mtdGWayJournaalPostGet, there is no
    ''' Nothing check, so a wrapper is always returned even when the gateway returned Nothing.
    ''' </summary>
    Function mtdGWayVerkoopOrderByIDGet(ByVal parOrderId As Integer) As clsGWayVerkoopOrder
        Dim varVerkoopOrderInternal As Object
        Try
            varVerkoopOrderInternal = varClsGWayFendaVelType.GetMethod("mtdGWayVerkoopOrderByIDGet").Invoke(varClsGWayFendaVel, New Object() {parOrderId})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
        'clsGWayVerkoopOrder als wrapper object voor VerkoopOrderInternal teruggeven, aangezien internal objecten niet geshared worden door remoting
        Return New clsGWayVerkoopOrder(varVerkoopOrderInternal)
    End Function

    ''' <summary>
    ''' The back-order value is an optional Object forwarded as received. As in the ID variant, the
    ''' result is always wrapped, without a Nothing check.
    ''' </summary>
    Function mtdGWayVerkoopOrderByNummerGet(ByVal parOrderNummer As Integer, <System.Runtime.InteropServices.Optional()> ByVal parBackOrderVolgNummer As Object) As clsGWayVerkoopOrder
        Dim varVerkoopOrderInternal As Object
        Try
            varVerkoopOrderInternal = varClsGWayFendaVelType.GetMethod("mtdGWayVerkoopOrderByNummerGet").Invoke(varClsGWayFendaVel, New Object() {parOrderNummer, parBackOrderVolgNummer})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
        'clsGWayVerkoopOrder als wrapper object voor VerkoopOrderInternal teruggeven, aangezien internal objecten niet geshared worden door remoting
        Return New clsGWayVerkoopOrder(varVerkoopOrderInternal)
    End Function

    ''' <summary>
    ''' Calls the gateway method mtdGWayVerkoopOrderByNummerGet directly rather than going through
    ''' the Object-based member, so it repeats the invoke, the exception unwrap and the wrapping
    ''' itself. The pointer is converted inside the Try, and it must be a valid VARIANT pointer.
    ''' </summary>
    Function mtdGWayVerkoopOrderByNummerGetVariantPtr(ByVal parOrderNummer As Integer, ByVal parBackOrderVolgNummer As IntPtr) As clsGWayVerkoopOrder
        Dim varVerkoopOrderInternal As Object
        Try
            varVerkoopOrderInternal = varClsGWayFendaVelType.GetMethod("mtdGWayVerkoopOrderByNummerGet").Invoke(varClsGWayFendaVel, New Object() {parOrderNummer, System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(parBackOrderVolgNummer)})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
        'clsGWayVerkoopOrder als wrapper object voor VerkoopOrderInternal teruggeven, aangezien internal objecten niet geshared worden door remoting
        Return New clsGWayVerkoopOrder(varVerkoopOrderInternal)
    End Function

    ''' <summary>
    ''' Sends the order's VerkoopOrderInternal object to the gateway, so an order read through one
    ''' of the ByIDGet or ByNummerGet members can be saved back. The argument must not be Nothing.
    ''' </summary>
    Sub mtdGWayVerkoopOrderOpslaan(ByVal parVerkoopOrder As clsGWayVerkoopOrder)
        Try
            varClsGWayFendaVelType.GetMethod("mtdGWayVerkoopOrderOpslaan").Invoke(varClsGWayFendaVel, New Object() {parVerkoopOrder.VerkoopOrderInternal})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' Forwards the relation kind and code. The result must be an actual Integer array.
    ''' </summary>
    Function mtdGWayOrderIDsMetRelatieSoortEnCodeGet(ByVal parRelatieSoort As enmGWayRelatieSoort, ByVal parRelatieCode As Integer) As Integer()
        Try
            Return varClsGWayFendaVelType.GetMethod("mtdGWayOrderIDsMetRelatieSoortEnCodeGet").Invoke(varClsGWayFendaVel, New Object() {parRelatieSoort, parRelatieCode})
        Catch ex As Exception
            Throw ex.InnerException
        End Try

    End Function

    ''' <summary>
    ''' Converts the gateway's Object result to Integer, so it maps an order number to an id without
    ''' any lookup in this class.
    ''' </summary>
    Function mtdGWayVerkoopOrderNummerToOrderID(ByVal parOrderNummer As Integer) As Integer
        Try
            Return varClsGWayFendaVelType.GetMethod("mtdGWayVerkoopOrderNummerToOrderID").Invoke(varClsGWayFendaVel, New Object() {parOrderNummer})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>
    ''' Purchase-order counterpart of mtdGWayVerkoopOrderByIDGet. It always returns a
    ''' clsGWayInkoopOrder wrapper, whatever the gateway returned.
    ''' </summary>
    Function mtdGWayInkoopOrderByIDGet(ByVal parOrderId As Integer) As clsGWayInkoopOrder
        Dim varInkoopOrderInternal As Object
        Try
            varInkoopOrderInternal = varClsGWayFendaVelType.GetMethod("mtdGWayInkoopOrderByIDGet").Invoke(varClsGWayFendaVel, New Object() {parOrderId})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
        'clsGWayInkoopOrder als wrapper object voor InkoopOrderInternal teruggeven, aangezien internal objecten niet geshared worden door remoting
        Return New clsGWayInkoopOrder(varInkoopOrderInternal)
    End Function

    ''' <summary>
    ''' Forwards the order number and the optional back-order Object, then wraps the result without
    ''' a Nothing check.
    ''' </summary>
    Function mtdGWayInkoopOrderByNummerGet(ByVal parOrderNummer As Integer, <System.Runtime.InteropServices.Optional()> ByVal parBackOrderVolgNummer As Object) As clsGWayInkoopOrder
        Dim varInkoopOrderInternal As Object
        Try
            varInkoopOrderInternal = varClsGWayFendaVelType.GetMethod("mtdGWayInkoopOrderByNummerGet").Invoke(varClsGWayFendaVel, New Object() {parOrderNummer, parBackOrderVolgNummer})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
        'clsGWayInkoopOrder als wrapper object voor InkoopOrderInternal teruggeven, aangezien internal objecten niet geshared worden door remoting
        Return New clsGWayInkoopOrder(varInkoopOrderInternal)
    End Function

    ''' <summary>
    ''' Unlike the sales-side pointer variant, this one converts the pointer and delegates to
    ''' mtdGWayInkoopOrderByNummerGet, so the wrapping and the exception unwrap happen there.
    ''' </summary>
    Function mtdGWayInkoopOrderByNummerGetVariantPtr(ByVal parOrderNummer As Integer, ByVal parBackOrderVolgNummer As IntPtr) As clsGWayInkoopOrder
        Try
            Return mtdGWayInkoopOrderByNummerGet(parOrderNummer, System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(parBackOrderVolgNummer))
        Catch ex As Exception
            ' The member called above has already unwrapped the gateway's exception.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Sends the wrapper's InkoopOrderInternal object to the gateway. The argument must not be
    ''' Nothing.
    ''' </summary>
    Sub mtdGWayInkoopOrderOpslaan(ByVal parInkoopOrder As clsGWayInkoopOrder)
        Try
            varClsGWayFendaVelType.GetMethod("mtdGWayInkoopOrderOpslaan").Invoke(varClsGWayFendaVel, New Object() {parInkoopOrder.InkoopOrderInternal})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' Disposes the gateway through the overridable Dispose(Boolean) and then tells the garbage
    ''' collector that no finalization is needed for this object.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' The one gateway instance that every member invokes. It is set in the instance constructor
    ''' and cleared by Dispose, and all journal, order and transaction calls share its state.
    ''' </summary>
    Private varClsGWayFendaVel As Object

    ''' <summary>
    ''' The gateway's Type, set once in the constructor and used for every member lookup. Only the
    ''' Type is cached; each call still looks up its MethodInfo or PropertyInfo by name.
    ''' </summary>
    Private varClsGWayFendaVelType As System.Type

    ''' <summary>
    ''' Ignores the disposing flag and always disposes the gateway. Dispose is called on an Object
    ''' variable, so the call is resolved late at run time and the gateway must have a public
    ''' Dispose. Once the reference is cleared, no member of this wrapper can reach the gateway any
    ''' more, so the object must not be used or disposed again.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        varClsGWayFendaVel.Dispose()
        varClsGWayFendaVel = Nothing
    End Sub

    ''' <summary>
    ''' COM creates the class through this public parameterless constructor. By the time it runs,
    ''' the shared constructor has already executed.
    ''' </summary>
    Sub New()
        MyBase.New()
        ' Creates an instance of the named gateway type from the assembly in _AssemblyName inside
        ' the current AppDomain and returns the unwrapped object. The gateway type must have a
        ' public parameterless constructor. Any failure to load the assembly or create the type
        ' surfaces here, when the wrapper is constructed.
        varClsGWayFendaVel = System.AppDomain.CurrentDomain.CreateInstanceAndUnwrap(_AssemblyName, "FendaVelGatewayInterface.clsGWayFendaVel")

        ' The gateway's type is read once and reused for every GetMethod and GetProperty lookup,
        ' so a lookup never needs the instance. Each call still passes varClsGWayFendaVel as the
        ' target.
        varClsGWayFendaVelType = varClsGWayFendaVel.GetType()
    End Sub

    ''' <summary>
    ''' The shared constructor runs once, before the first instance is built. Whatever
    ''' InitializeFendaVelReference prepares is therefore in place before CreateInstanceAndUnwrap
    ''' in the instance constructor.
    ''' </summary>
    Shared Sub New()
        InitializeFendaVelReference()
    End Sub

End Class
