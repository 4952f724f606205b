Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports NorraDex
Imports Xunit

''' <summary>
''' Installs the FendaVel stand-in for a test class the way its installer would:
''' HKLM\SOFTWARE\FendaVel\v98\InstallDir names the FendaVelProgram folder beside the tests (the
''' build copies FendaVel.exe there; a folder named FendaVel would be found by normal probing). Also gives each class a folder for its administrations.
''' </summary>
Public Class FendaVelInstallatie
    Implements IDisposable

    ''' <summary>
    ''' Registry path under HKLM that the constructor writes and Dispose removes.
    ''' NorraDexSupportTests writes other version keys under the same SOFTWARE\FendaVel parent, so
    ''' the parent key is only deleted once it is empty.
    ''' </summary>
    Friend Const conSleutel As String = "SOFTWARE\FendaVel\v98"
    ''' <summary>
    ''' Built once per fixture from a GUID in "N" format (32 hex digits, no hyphens), so two runs
    ''' never share a folder. The constructor creates it, and Dispose deletes it recursively
    ''' together with every administration and file the tests put in it.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "NorraDexTests-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        ' The key must exist before the first clsGWayFendaVel is created. xUnit builds this
        ' fixture before any test of the class runs. ZonderInstallatieFaaltDeEersteKlasse shows
        ' that creating the gateway without an installed program fails in its shared constructor.
        mtdSleutelZetten(conSleutel, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FendaVelProgram"))
        ' CreateDirectory does nothing if the folder already exists, so the constructor cannot
        ' fail on that step.
        Directory.CreateDirectory(Folder)
    End Sub

    ''' <summary>
    ''' CreateSubKey opens the key if it exists and creates it otherwise, and SetValue overwrites
    ''' any earlier InstallDir. The value is typed Object with an explicit kind so a caller can
    ''' write it as something other than a string, although every call shown uses the String
    ''' default.
    ''' </summary>
    Friend Shared Sub mtdSleutelZetten(parSleutel As String, parInstallDir As Object, Optional parSoort As RegistryValueKind = RegistryValueKind.String)
        Using varSleutel As RegistryKey = Registry.LocalMachine.CreateSubKey(parSleutel)
            varSleutel.SetValue("InstallDir", parInstallDir, parSoort)
        End Using
    End Sub

    ''' <summary>
    ''' Removes the version key, and SOFTWARE\FendaVel when nothing else is left in it.
    ''' </summary>
    Friend Shared Sub mtdSleutelWeg(parSleutel As String)
        ' Passing False means a key that is already gone raises no error, so this is harmless when
        ' setup stopped early or the key was removed before.
        Registry.LocalMachine.DeleteSubKeyTree(parSleutel, False)
        ' OpenSubKey returns Nothing when SOFTWARE\FendaVel is absent, which the IsNot Nothing
        ' check covers.
        Using varFendaVel As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\FendaVel")
            ' The parent is removed only when no version key and no value remain. For example,
            ' removing v7 in a support test while this fixture's v98 still exists leaves the
            ' parent in place.
            If varFendaVel IsNot Nothing AndAlso varFendaVel.SubKeyCount = 0 AndAlso varFendaVel.ValueCount = 0 Then
                ' DeleteSubKey would throw if subkeys remained, which the check above rules out,
                ' and False keeps it quiet if the key has already vanished.
                Registry.LocalMachine.DeleteSubKey("SOFTWARE\FendaVel", False)
            End If
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The key goes first, then the folder. Removing the key ends the installation setup for
        ' the whole class once all its tests are done.
        mtdSleutelWeg(conSleutel)
        ' Deletion is recursive because the tests leave administrations and a PDF file inside the
        ' folder.
        Directory.Delete(Folder, True)
    End Sub
End Class

''' <summary>
''' The jobs of issue 5, each through NorraDex's classes as a COM caller uses them: create the
''' object, call its members. Each test opens an administration of its own.
''' </summary>
Public Class NorraDexTests
    Implements IClassFixture(Of FendaVelInstallatie)

    ''' <summary>
    ''' Every test opens an administration with its own name (Job1, Job2 and so on) inside this one
    ''' shared folder, so tests share the folder but not their data.
    ''' </summary>
    Private ReadOnly varFolder As String

    ''' <summary>
    ''' xUnit creates one FendaVelInstallatie per test class and passes that same instance to the
    ''' constructor of every test instance.
    ''' </summary>
    Public Sub New(parInstallatie As FendaVelInstallatie)
        varFolder = parInstallatie.Folder
    End Sub

    ''' <summary>
    ''' Returns a gateway that already has an administration open. The caller owns it and disposes
    ''' it through its Using block.
    ''' </summary>
    Private Function mtdOpenen(parNaam As String) As clsGWayFendaVel
        ' Creating the gateway relies on the registry key that the fixture wrote.
        Dim varGw As New clsGWayFendaVel()
        ' Opens or creates the administration parNaam in the fixture folder. Every later call on
        ' the gateway works against this administration.
        varGw.mtdGWayAdmiOpenen(varFolder, parNaam)
        Return varGw
    End Function

    ''' <summary>
    ''' A balanced sales post on customer 7, invoice F-1 (date 1-3-2024, payment term 30 days).
    ''' </summary>
    Private Function mtdVerkoopPost(parGw As clsGWayFendaVel) As Integer
        ' Opens a post in day book 1800 with payment term 30. The due date is therefore 1-3-2024
        ' plus 30 days, which is 31-3-2024, as GrootboekLijstenLandenFacturenTransactiesEnPdf
        ' checks.
        parGw.mtdGWayJpAanmakenB(#3/1/2024#, 1800, "V-1", "Verkoop 1", 30)
        ' The debtor line debits 121 and carries customer 7 and invoice F-1; the invoice lookups
        ' and the PDF depend on both.
        parGw.mtdGWayJpRegelToevoegenV616(1300, "Debiteur", 121D, 0D, enmGWayRelatieSoort.encGWayRSKlant, 7, "F-1")
        ' Credits of 100 plus 21 equal the 121 debit, so the post balances. The 21 is 21 % of 100,
        ' and the invoice PDF shows a total of 121.00.
        parGw.mtdGWayJpRegelToevoegenV750(8000, "Omzet", 0D, 100D, enmGWayBtwID.encGWayBtwIDHoog)
        parGw.mtdGWayJpRegelToevoegenV750(1500, "Btw", 0D, 21D, enmGWayBtwID.encGWayBtwIDHoog)
        ' Closing writes the post and returns its ID, which the transaction test uses to check
        ' rollback and commit.
        Return parGw.mtdGWayJpSluitenMetID()
    End Function

    <Fact>
    Public Sub AdministratieOpenenLezenEnSluiten()
        Using varGw As clsGWayFendaVel = mtdOpenen("Job1")
            ' The folder property returns exactly the path that was passed to open the
            ' administration.
            Assert.Equal(varFolder, varGw.prpGWayAdmiFolderGet)
            Assert.True(varGw.prpGWayAdmiInEuroGet)
            Assert.Matches("^\d+(\.\d+){3}$", varGw.prpGWayVersieGateWayGet)
            Assert.Matches("^\d+(\.\d+){3}$", varGw.prpGWayVersieFendaVelGet())
            ' The names come back as Object, and CType fails with an InvalidCastException unless
            ' the value really is a String array.
            Assert.Contains("Job1", CType(varGw.mtdGWayAdmiNamenGet(), String()))
            ' The settings are captured before closing, because the property returns Nothing once
            ' the administration is closed.
            Dim varLogin As clsGWayLoginSettings = varGw.prpGWayLoginSettingsGet
            varGw.mtdGWayAdmiSluiten()
            Assert.Null(varGw.prpGWayLoginSettingsGet)
            ' With no administration open, the folder property throws InvalidOperationException
            ' instead of returning an empty value.
            Assert.Throws(Of InvalidOperationException)(Function() varGw.prpGWayAdmiFolderGet)
            ' Reopening from the saved settings returns True and points the gateway back to the
            ' same folder.
            Assert.True(varGw.mtdGWayAdmiOpenenViaLoginSettings(0, varLogin))
            Assert.Equal(varFolder, varGw.prpGWayAdmiFolderGet)
        End Using
    End Sub

    <Fact>
    Public Sub JournaalpostMakenTeruglezenWijzigenZoekenEnVerwijderen()
        Using varGw As clsGWayFendaVel = mtdOpenen("Job2")
            ' Opens a post; every line call below adds to it until the close call. The order is
            ' therefore create, add lines, optionally set the marking, then close.
            varGw.mtdGWayJpAanmakenB(#3/1/2024#, 1800, "V-1", "Verkoop 1", 30)
            ' The six lines balance: debits 121 plus 10 make 131, and credits 50, 50, 21 and 10
            ' make 131.
            varGw.mtdGWayJpRegelToevoegenV612(1300, "Debiteur", 121D, 0D, "F-1", 2)
            ' The variant-pointer form is called with zero pointers for both variant arguments.
            ' The count of six lines later shows that the line was still added.
            varGw.mtdGWayJpRegelToevoegenV612VariantPtr(8000, "Omzet", 0D, 50D, IntPtr.Zero, IntPtr.Zero)
            varGw.mtdGWayJpRegelToevoegenV616(8000, "Omzet", 0D, 50D, enmGWayRelatieSoort.encGWayRSKlant, 7, "F-1")
            varGw.mtdGWayJpRegelToevoegenV750(1500, "Btw", 0D, 21D, enmGWayBtwID.encGWayBtwIDHoog)
            ' The order number 4711 links the post to a sales order, which the lookup by order
            ' number checks below.
            varGw.mtdGWayJpRegelToevoegenV1000(1100, "Bank", 10D, 0D, enmGWayBtwID.encGWayBtwIDGeen, parVerkoopOrderNummer:=4711)
            varGw.mtdGWayJpRegelToevoegen(8000, "Omzet", 0D, 10D)
            ' The marking is set on the open post before closing, and it is read back from the
            ' stored post.
            varGw.mtdMarkeringInstellen(enmGWayMarkering.encGWayMarkeringVraag)
            Dim varID As Integer = varGw.mtdGWayJpSluitenMetID()

            Dim varPost As clsGWayJournaalPost = varGw.mtdGWayJournaalPostGet(varID)
            ' The payment term is converted with CInt because the property's type differs from the
            ' Integer array being compared.
            Assert.Equal({varID, 1800, 30}, {varPost.prpGWayJournaalPostIDGet, varPost.prpGWayDagboekGrootboekNummerGet, CInt(varPost.prpGwayBetalingsTermijnGet)})
            Assert.Equal({"Verkoop 1", "V-1"}, {varPost.prpGWayOmschrijvingGet, varPost.prpGWayBoekstukGet})
            Assert.Equal(#3/1/2024#, varPost.prpGWayDatumGet)
            Assert.Equal(enmGWayMarkering.encGWayMarkeringVraag, varPost.prpMarkeringGet)
            ' The six lines counted here match the six calls above.
            Assert.Equal(6, varPost.prpAantalRegels)
            ' The post is enumerable, and enumerating it yields the same six lines as its count.
            Assert.Equal(6, varPost.Cast(Of clsGWayJournaalRegel)().Count())
            ' Line indexes start at 1, so index 6 is the last of six lines.
            Assert.NotNull(varPost.mtdGetJournaalRegelOpIndex(6))
            Assert.Equal({varID}, varGw.mtdGWayJpIDsBetalingOpOrderNrGet(4711))

            ' The bank line and its counter line go; the post stays balanced.
            varPost.prpGWayOmschrijvingSet = "Verkoop 1 gewijzigd"
            ' The higher index is removed first, so index 5 still names the bank line whether or
            ' not later lines move up. The credit of 10 and the debit of 10 leave 121 against 121.
            varPost.mtdJpRegelRemove(6)
            varPost.mtdJpRegelRemove(5)
            ' Writes the changed copy back. The result is True here and False once the post is
            ' deleted.
            Assert.True(varGw.mtdGWayJpWijzigen(varPost))
            Assert.Equal(4, varGw.mtdGWayJournaalPostGet(varID).prpAantalRegels)
            ' The link to order 4711 lived only on the removed bank line, so the lookup is now
            ' empty.
            Assert.Empty(varGw.mtdGWayJpIDsBetalingOpOrderNrGet(4711))
            Assert.Equal({varID}, varGw.mtdGWayJpIDsMetOmschrijvingGet("Verkoop 1 gewijzigd"))
            Assert.Equal({varID}, varGw.mtdGWayJpIDsMetRelatiecodeGet(enmGWayRelatieSoort.encGWayRSKlant, 7))
            Assert.Equal({varID}, varGw.mtdGWayJpIDsMetRelatiecodeFactuurNrGet(enmGWayRelatieSoort.encGWayRSKlant, 7, "F-1"))
            ' F-1 is found as a sales invoice. The same number searched as a purchase invoice
            ' finds nothing.
            Assert.Equal({varID}, varGw.mtdGWayJpIDsMetFactuurNrGet(enmGWayFactuurSoort.encGWayFactuurSoortVerkoop, "F-1"))
            Assert.Empty(varGw.mtdGWayJpIDsMetFactuurNrGet(enmGWayFactuurSoort.encGWayFactuurSoortInkoop, "F-1"))

            ' Uses the form without a payment term, on cash day book 1000, with a balanced 5
            ' against 5.
            varGw.mtdGWayJpAanmaken(#3/2/2024#, 1000, "K-1", "Kas")
            varGw.mtdGWayJpRegelToevoegen(1000, "Kas", 5D, 0D)
            varGw.mtdGWayJpRegelToevoegen(4000, "Kosten", 0D, 5D)
            varGw.mtdGWayJpSluiten()
            ' In this fresh administration the second post gets ID 2. Single also checks that no
            ' other post carries the description "Kas".
            Assert.Equal(2, varGw.mtdGWayJpIDsMetOmschrijvingGet("Kas").Single())

            varGw.mtdGWayJpVerwijderen(varID)
            ' Reading a deleted ID returns Nothing rather than throwing.
            Assert.Null(varGw.mtdGWayJournaalPostGet(varID))
            ' Writing back a copy of a deleted post returns False instead of raising an error.
            Assert.False(varGw.mtdGWayJpWijzigen(varPost))
        End Using
    End Sub

    <Fact>
    Public Sub VerkoopOrderMakenLezenOpslaanEnVerwijderen()
        Using varGw As clsGWayFendaVel = mtdOpenen("Job3")
            ' The article is never given the gateway; it writes into the administration that varGw
            ' has open. Its free stock below reflects orders placed through varGw.
            Dim varArtikel As New clsGWArtikel()
            varArtikel.prpArtikelcodeSet = "A1"
            varArtikel.prpOmschrijvingSet = "Schroef"
            varArtikel.prpVerkoopprijsSet = 2.5D
            varArtikel.mtdGWayArtikelWrite()

            ' Passed for every optional Object argument that the test leaves unset.
            Dim varLeeg As Object = Nothing
            ' The first argument is the template (1) and the second the customer (7). This order
            ' becomes order number 1.
            varGw.mtdGWayVerkoopOrderAanmakenG(1, 7, #4/1/2024#, "Order G", "Memo", 1, "KENM", "jan", enmGWayAbonnementInterval.encGWayAbonnementIntervalGeen, varLeeg, varLeeg, varLeeg, varLeeg, varLeeg, varLeeg, varLeeg, varLeeg, 14, varLeeg, "Eenmalig", #4/1/2024#, "EM-1")
            ' Across the four article lines the quantities are 4, 1, 2 and 1, which is 8 pieces of
            ' A1. The text line adds none.
            varGw.mtdGWayVerkoopOrderRegelToevoegenArtikelA("A1", 4D)
            varGw.mtdGWayVerkoopOrderRegelToevoegenArtikelB("A1", "Schroef los", 1D, 3D, 10D)
            varGw.mtdGWayVerkoopOrderRegelToevoegenArtikelC("A1", 2D, 2D, 0D)
            varGw.mtdGWayVerkoopOrderRegelToevoegenArtikelD("A1", "Schroef D", 1D, 5D)
            varGw.mtdGWayVerkoopOrderRegelToevoegenTekst("Tekstregel")
            varGw.mtdGWayVerkoopOrderExtraVeldInstellen(1, "REF-9")
            varGw.mtdGWayVerkoopOrderRegelExtraVeldInstellen(1, 1, "SN-1")
            varGw.mtdGWayVerkoopOrderKostenBedragenSet(5D, 1.5D)
            varGw.mtdAfwijkendVerkoopFactuurAdresInstellen("Naam", "Contact", "Straat 1", "1234 AB", "Plaats", 1)
            ' Closing stores the order and reserves its 8 pieces, so free stock drops from 0 to
            ' -8.
            Dim varID As Integer = varGw.mtdGWayVerkoopOrderSluitenGet()
            Assert.Equal(-8D, varArtikel.prpVoorraadVrijGet)

            varGw.mtdGWayVerkoopOrderAanmakenA(1, 7, #4/2/2024#, "Order A")
            ' The A to F forms are each closed straight away. IDs follow the order of closing: A
            ' goes to customer 7, and B to F go to customer 8.
            varGw.mtdGWayVerkoopOrderSluiten()
            varGw.mtdGWayVerkoopOrderAanmakenB(1, 8, #4/2/2024#, "Order B", "", 0)
            varGw.mtdGWayVerkoopOrderSluiten()
            varGw.mtdGWayVerkoopOrderAanmakenC(1, 8, #4/2/2024#, "Order C", "", 0, "K")
            varGw.mtdGWayVerkoopOrderSluiten()
            varGw.mtdGWayVerkoopOrderAanmakenD(1, 8, #4/2/2024#, "Order D", "", 0, "K", "jan")
            varGw.mtdGWayVerkoopOrderSluiten()
            varGw.mtdGWayVerkoopOrderAanmakenE(1, 8, #4/2/2024#, "Order E", "", 0, "K", "jan", enmGWayAbonnementInterval.encGWayAbonnementIntervalPerWeken, 2, varLeeg, 1, varLeeg, varLeeg, #4/2/2024#, varLeeg, 10)
            varGw.mtdGWayVerkoopOrderSluiten()
            varGw.mtdGWayVerkoopOrderAanmakenF(1, 8, #4/2/2024#, "Order F", "", 0, "K", "jan", enmGWayAbonnementInterval.encGWayAbonnementIntervalGeen, varLeeg, varLeeg, varLeeg, varLeeg, varLeeg, varLeeg, varLeeg, varLeeg, 30)
            Dim varFID As Integer = varGw.mtdGWayVerkoopOrderSluitenGet()

            ' Customer 7 has the G order and the A order, with consecutive IDs.
            Assert.Equal({varID, varID + 1}, varGw.mtdGWayOrderIDsMetRelatieSoortEnCodeGet(enmGWayRelatieSoort.encGWayRSKlant, 7))
            ' B to E get IDs 3 to 6, which fits only when G got 1 and A got 2. F's ID comes from
            ' the closing call.
            Assert.Equal({3, 4, 5, 6, varFID}, varGw.mtdGWayOrderIDsMetRelatieSoortEnCodeGet(enmGWayRelatieSoort.encGWayRSKlant, 8))
            Assert.Equal(varID, varGw.mtdGWayVerkoopOrderNummerToOrderID(1))
            Dim varOrder As clsGWayVerkoopOrder = varGw.mtdGWayVerkoopOrderByNummerGet(1)
            Assert.NotNull(varOrder)
            ' Saving an order that was just read by ID succeeds without changes.
            varGw.mtdGWayVerkoopOrderOpslaan(varGw.mtdGWayVerkoopOrderByIDGet(varID))
            ' Deletes by order number. The number then maps to 0, and the 8 reserved pieces are
            ' released, bringing free stock back to 0.
            varGw.mtdGWayVerkoopOrderVerwijderen(1)
            Assert.Equal(0, varGw.mtdGWayVerkoopOrderNummerToOrderID(1))
            Assert.Equal(0D, varArtikel.prpVoorraadVrijGet)
            ' The copy read before deletion cannot be saved and throws, whereas the journal post's
            ' write-back returns False.
            Assert.Throws(Of InvalidOperationException)(Sub() varGw.mtdGWayVerkoopOrderOpslaan(varOrder))
        End Using
    End Sub

    <Fact>
    Public Sub InkoopOrderMakenLezenWijzigenEnVerwijderen()
        Using varGw As clsGWayFendaVel = mtdOpenen("Job3b")
            Dim varArtikel As New clsGWArtikel()
            varArtikel.prpArtikelcodeSet = "B1"
            varArtikel.prpOmschrijvingSet = "Bout"
            varArtikel.prpInkoopprijsSet = 0.75D
            varArtikel.mtdGWayArtikelWrite()

            ' Template 2 and supplier 300. The lookups below use these as the template ID and
            ' relation code.
            varGw.mtdGWayInkoopOrderAanmaken(2, 300, #5/1/2024#, "Inkoop 1", "Memo", "B-1")
            varGw.mtdGWayInkoopOrderRegelToevoegenArtikel("B1", "Bout M8", 100D, 0.7D, 5D, 3)
            varGw.mtdGWayInkoopOrderRegelToevoegenTekst("Vracht", 12.5D, 3)
            ' Adds 50 of B1 with the remaining line fields left to the article's defaults.
            varGw.mtdGWayInkoopOrderRegelToevoegenArtikelMetDefaults("B1", 50D)
            varGw.mtdGWayInkoopOrderExtraVeldInstellen(1, "LEV-REF")
            varGw.mtdGWayInkoopOrderRegelExtraVeldInstellen(3, 1, "P-7")
            Dim varID As Integer = varGw.mtdGWayInkoopOrderSluitenGet()

            Dim varOrder As clsGWayInkoopOrder = varGw.mtdGWayInkoopOrderByIDGet(varID)
            ' Three lines and one extra data value, matching the calls above.
            Assert.Equal({varID, 2, 300, 3, 1}, {varOrder.prpOrderIDGet, varOrder.prpSjabloonIdGet, varOrder.prpRelatieCodeGet, varOrder.prpOrderRegelCountGet, varOrder.prpExtraDataCount})
            Assert.Equal({"Inkoop 1", "Memo", "Inkooporder", "LEV-REF"}, {varOrder.prpOmschrijvingGet, varOrder.prpMemoGet, varOrder.prpSjabloonOmschrijvingGet, CStr(varOrder.prpExtraDataGet(1))})
            Assert.Equal(#5/1/2024#, varOrder.prpDatumGet)
            ' A freshly closed purchase order may still be changed.
            Assert.True(varOrder.prpMagGewijzigd)

            varOrder.prpMemoLet = "Nieuw memo"
            varOrder.prpExtraDataSet(1) = "REF-2"
            varOrder.mtdOrderRegelVerwijderen(varOrder.prpOrderRegelGet(2))
            varOrder.mtdOrderRegelToevoegen()
            varOrder.mtdOrderRegelToevoegen()
            ' Saves the changed order. Reading it again by number 1 shows the new memo, the new
            ' extra value and four lines.
            varGw.mtdGWayInkoopOrderOpslaan(varOrder)
            varOrder = varGw.mtdGWayInkoopOrderByNummerGet(1)
            Assert.Equal({"Nieuw memo", "REF-2"}, {varOrder.prpMemoGet, CStr(varOrder.prpExtraDataGet(1))})
            Assert.Equal(4, varOrder.prpOrderRegelCountGet)

            ' An order built from scratch, with no ID and no gateway, is added when saved, as
            ' order number 2.
            Dim varNieuw As New clsGWayInkoopOrder()
            varNieuw.prpRelatieCodeLet = 300
            varNieuw.prpOmschrijvingLet = "Inkoop 2"
            varNieuw.prpDatumLet = #5/2/2024#
            varGw.mtdGWayInkoopOrderOpslaan(varNieuw)
            ' Both saved orders are found under supplier 300 with the supplier relation kind.
            Assert.Equal(2, varGw.mtdGWayOrderIDsMetRelatieSoortEnCodeGet(enmGWayRelatieSoort.encGWayRSLeverancier, 300).Length)
            Assert.Equal("Inkoop 2", varGw.mtdGWayInkoopOrderByNummerGet(2).prpOmschrijvingGet)

            varGw.mtdGWayInkoopOrderVerwijderen(1)
            ' Only the order saved from scratch remains, and its ID follows the first order's ID.
            Assert.Equal({varID + 1}, varGw.mtdGWayOrderIDsMetRelatieSoortEnCodeGet(enmGWayRelatieSoort.encGWayRSLeverancier, 300))
            ' Deleting a number that no longer exists throws instead of doing nothing.
            Assert.Throws(Of InvalidOperationException)(Sub() varGw.mtdGWayInkoopOrderVerwijderen(1))
        End Using
    End Sub

    <Fact>
    Public Sub KlantVeldenSchrijvenEnTeruglezen()
        Using varGw As clsGWayFendaVel = mtdOpenen("Job4")
            Dim varKlant As New clsGWKlant()
            ' In a fresh administration the first free customer code is 1. The write below lands
            ' on code 1 without the test setting it.
            Assert.Equal(1, varKlant.mtdRelatieCodeAutomatischBepalen())
            varKlant.prpNaam = "Jansen BV"
            varKlant.prpVestigingAdres = "Dorpsstraat 1"
            varKlant.prpVestigingAdresPlaats = "Utrecht"
            ' Looks up the country by code alone, with an empty name.
            varKlant.prpVestigingAdresLandID = varKlant.mtdGWayLandIDRead("NL", "")
            varKlant.prpAanmanen = enmGWayAanmanen.encGWayAanmanenConsument
            varKlant.prpFactuurKorting = 12.5D
            varKlant.prpKrediettermijn = 14
            varKlant.prpElektronischFactureren = True
            ' Turning off the separate correspondence address makes reads return the business
            ' address as the correspondence address, as checked below.
            Assert.True(varKlant.mtdCorrespondentieAdresAfwijkendInstellen(False))
            varKlant.mtdExtraVeldDataOpNaamSet("Regio", "Midden")
            ' The type of each extra field follows the value given: text for "Midden" and a date
            ' for this one.
            varKlant.mtdExtraVeldDataOpNaamSet("Sinds", #1/1/2020#)
            Assert.True(varKlant.mtdGWayKlantWrite())
            ' The same object is reused under code 2 with a new name. The True argument is passed
            ' on to the write that also updates orders.
            varKlant.prpRelatieCode = 2
            varKlant.prpNaam = "Pietersen"
            Assert.True(varKlant.mtdGWayKlantWriteOrderUpdate(True))

            Dim varGelezen As New clsGWKlant()
            Assert.True(varGelezen.mtdGWayKlantRead(1))
            ' The correspondence fields equal the business address because no separate address was
            ' kept.
            Assert.Equal({"Jansen BV", "Dorpsstraat 1", "Utrecht"}, {varGelezen.prpNaam, varGelezen.prpCorrespondentieAdres, varGelezen.prpCorrespondentieAdresPlaats})
            Assert.Equal(enmGWayAanmanen.encGWayAanmanenConsument, varGelezen.prpAanmanen)
            ' With no posts, the outstanding balance of a new customer is 0.
            Assert.Equal({12.5D, 0D}, {varGelezen.prpFactuurKorting, varGelezen.prpOpenstaandSaldo})
            Assert.True(varGelezen.prpElektronischFactureren)
            Assert.False(varGelezen.prpNonActiefGet)
            Assert.Equal(2, varGelezen.mtdExtraVeldenCountGet())
            ' Extra fields keep the order in which they were first set, so index 1 is "Regio".
            Assert.Equal({"Regio", "Midden"}, {varGelezen.mtdExtraVeldNaamGet(1), CStr(varGelezen.mtdExtraVeldDataOpIndexGet(1))})
            Assert.Equal(enmGWayDataType.encDateTime, varGelezen.mtdExtraVeldDataTypeOpNaamGet("Sinds"))
            Assert.Equal(enmGWayDataType.encText, varGelezen.mtdExtraVeldDataTypeOpIndexGet(1))
            ' Changing a value by index is visible when reading by name.
            varGelezen.mtdExtraVeldDataOpIndexSet(1, "Noord")
            Assert.Equal("Noord", varGelezen.mtdExtraVeldDataOpNaamGet("Regio"))
            ' ReadNext walks on from the last read customer in code order: 1, then 2, then False.
            Assert.True(varGelezen.mtdGWayKlantReadNext())
            Assert.Equal("Pietersen", varGelezen.prpNaam)
            Assert.False(varGelezen.mtdGWayKlantReadNext())
            ' Reading an unknown code returns False and clears the loaded fields, so the name
            ' becomes Nothing.
            Assert.False(varGelezen.mtdGWayKlantRead(99))
            Assert.Null(varGelezen.prpNaam)
            ' Lists come back as "name;id" lines, separated by CRLF as the extra fields list in
            ' GrootboekLijstenLandenFacturenTransactiesEnPdf shows.
            Assert.Contains("Standaard;1", varGelezen.mtdGWayKlantKortinggroepLijst())

            varKlant.mtdGwayDoorlopendeIncassoToevoegen(1, enmGWayIncassoSoort.encGWayCore, "Contributie", #1/1/2024#, "M-1")
            varKlant.mtdGwayDoorlopendeIncassoToevoegen(1, enmGWayIncassoSoort.encGWayB2b, "Huur", #1/2/2024#, "M-2")
            ' For a list such as "Contributie;N" CRLF "Huur;N+1", splitting on ';' and CR gives
            ' "Contributie", "N", LF "Huur", "N+1". Element 1 is therefore the first mandate's ID.
            Dim varMandaat As Integer = CInt(varKlant.mtdGwayDoorlopendeIncassoLijst(1).Split(";"c, ControlChars.Cr)(1))
            varKlant.mtdGwayDoorlopendeIncassoWijzigen(varMandaat, "Contributie 2024", #1/1/2024#, "M-1", True)
            ' The second mandate's ID is one higher. Once withdrawn, it no longer appears in the
            ' list.
            varKlant.mtdGwayDoorlopendeIncassoIntrekken(varMandaat + 1, #6/1/2024#)
            ' Only the renamed first mandate remains, with no trailing separator.
            Assert.Equal("Contributie 2024;" & varMandaat, varKlant.mtdGwayDoorlopendeIncassoLijst(1))
            Assert.Equal(2, varKlant.mtdGWayMandaadHistorieAantal(1))
            ' Adding a mandate for a customer that does not exist throws.
            Assert.Throws(Of InvalidOperationException)(Sub() varKlant.mtdGwayDoorlopendeIncassoToevoegen(99, enmGWayIncassoSoort.encGWayCore, "X", #1/1/2024#, "X"))
        End Using
    End Sub

    <Fact>
    Public Sub ArtikelVeldenVoorraadEnPrijs()
        Using varGw As clsGWayFendaVel = mtdOpenen("Job4b")
            Dim varKlant As New clsGWKlant()
            varKlant.prpRelatieCode = 5
            ' The customer carries only a code and a 20 % invoice discount, which is enough for
            ' the price calculation below.
            varKlant.prpFactuurKorting = 20D
            varKlant.mtdGWayKlantWrite()

            Dim varArtikel As New clsGWArtikel()
            ' Article codes are strings, and in a fresh administration the first automatic code is
            ' "1".
            Assert.Equal("1", varArtikel.mtdArtikelcodeAutomatischBepalen())
            varArtikel.prpOmschrijvingSet = "Moer"
            varArtikel.prpVerkoopprijsSet = 10D
            varArtikel.prpMaxKortingsPercentageSet = 15D
            ' The cap only applies when this flag is set.
            varArtikel.prpMaxKortingsPercentageGebruikenSet = True
            varArtikel.prpEenheidSet = "st"
            ' Group 1 is listed as "Omzet hoog;1" at the end of this test.
            varArtikel.prpArtikelOmzetgroepIDSet = 1
            ' A Decimal value makes the extra field a currency field.
            varArtikel.mtdExtraVeldDataOpNaamSet("Gewicht", 0.25D)
            Assert.True(varArtikel.mtdGWayArtikelWrite())
            ' The reused object keeps all other fields and is written as a second article, "2".
            varArtikel.prpArtikelcodeSet = "2"
            varArtikel.prpOmschrijvingSet = "Ring"
            varArtikel.mtdGWayArtikelWrite()

            Dim varGelezen As New clsGWArtikel()
            Assert.True(varGelezen.mtdGWayArtikelRead("1"))
            Assert.Equal({"1", "Moer", "st"}, {varGelezen.prpArtikelcodeGet, varGelezen.prpOmschrijvingGet, varGelezen.prpEenheidGet})
            ' The order unit was never set and reads back as 1.
            Assert.Equal({10D, 15D, 1D}, {varGelezen.prpVerkoopprijsGet, varGelezen.prpMaxKortingsPercentageGet, varGelezen.prpBestelEenheidGet})
            Assert.Equal(enmGWayDataType.encCurrency, varGelezen.mtdExtraVeldDataTypeOpIndexGet(1))
            Assert.Equal(0.25D, varGelezen.mtdExtraVeldDataOpNaamGet("Gewicht"))
            ' Customer 5's 20 % discount is capped at the article's 15 %.
            Assert.Equal(8.5D, varGelezen.mtdGWayVerkoopprijsGet(5, 1D, #1/1/2024#))
            ' Customer 6 does not exist, so the list price of 10 applies without discount.
            Assert.Equal(10D, varGelezen.mtdGWayVerkoopprijsGet(6, 1D, #1/1/2024#))
            ' A mutation of 40 and one of -3 give 37. The article is read again before checking,
            ' so the test sees the stored stock.
            varGelezen.mtdGWayVoorraadMutatie(40D, #1/1/2024#, 1)
            varGelezen.mtdGWayVoorraadMutatie(-3D, #1/2/2024#, 2)
            Assert.True(varGelezen.mtdGWayArtikelRead("1"))
            ' With no orders reserving anything, technical and free stock are equal.
            Assert.Equal({37D, 37D}, {varGelezen.prpVoorraadTechnischGet, varGelezen.prpVoorraadVrijGet})
            ' An unknown mutation reason throws.
            Assert.Throws(Of InvalidOperationException)(Sub() varGelezen.mtdGWayVoorraadMutatie(1D, #1/1/2024#, 99))
            ' ReadNext after reading "1" reaches "2", then returns False.
            Assert.True(varGelezen.mtdGWayArtikelReadNext())
            Assert.Equal("Ring", varGelezen.prpOmschrijvingGet)
            Assert.False(varGelezen.mtdGWayArtikelReadNext())
            Assert.Contains("Omzet hoog;1", varGelezen.mtdGWayArtikelomzetgroepLijst())
        End Using
    End Sub

    <Fact>
    Public Sub ArtikelExtraVeldOpNaamViaEenVariant()
        Using varGw As clsGWayFendaVel = mtdOpenen("Job4c")
            Dim varArtikel As New clsGWArtikel()
            ' 24 bytes holds a VARIANT on 64-bit; it takes 16 on 32-bit.
            Dim varVariant As IntPtr = Marshal.AllocHGlobal(24)
            ' Writes 0.5 as a double variant, which holds no allocated memory, so FreeHGlobal
            ' alone releases it.
            Marshal.GetNativeVariantForObject(0.5, varVariant)
            ' The setter reads the variant during this call, which is why the memory can be freed
            ' straight after.
            varArtikel.mtdExtraVeldDataOpNaamSetVariantPtr("Gewicht") = varVariant
            Marshal.FreeHGlobal(varVariant)
            ' The article was never written, so the value comes from the object itself and reads
            ' back as the Double 0.5.
            Assert.Equal(0.5, varArtikel.mtdExtraVeldDataOpNaamGet("Gewicht"))
        End Using
    End Sub

    <Fact>
    Public Sub GrootboekLijstenLandenFacturenTransactiesEnPdf()
        Using varGw As clsGWayFendaVel = mtdOpenen("Job5")
            Assert.True(varGw.mtdGWayGrootboekBestaat(8000))
            Assert.Equal("Omzet", varGw.mtdGWayGrootboekOmschrijving(8000))
            ' The names come back as Object and are cast. Kas group holds only ledger 1000.
            Assert.Equal({1000}, CType(varGw.mtdGWayGrootboekNummersInGroepGet(enmGWayGrootboekGroep.enmGWayGGDagboekKas), Integer()))
            ' After renumbering, the description stays with 4100 and 4000 no longer exists.
            varGw.mtdGWayGrootboekRekeningNummerWijzigen(4000, 4100)
            Assert.Contains("Algemene kosten;4100", varGw.mtdGWayGrootboekRekeningLijst())
            Assert.False(varGw.mtdGWayGrootboekBestaat(4000))
            Assert.Contains("Verkooporder;1", varGw.mtdGWayOrderSjabloonLijst())
            Assert.Contains("Inkooporder;2", varGw.mtdGWayInkoopOrderSjabloonLijst())
            ' An exact match: two CRLF-separated lines with no trailing separator.
            Assert.Equal("Referentie klant;1" & vbCrLf & "Leverdatum;2", varGw.mtdGWayExtraVeldenLijst(1, True, True))
            Assert.Contains("Breuk;2", varGw.mtdGWayArtikelVoorraadMutatieRedenLijst())
            Assert.Contains("Algemeen;1", varGw.mtdGWayKostenPlaatsenLijst())
            ' The current Windows user is listed with ID 1.
            Assert.Contains(Environment.UserName & ";1", varGw.mtdGWayGebruikersLijst())

            Dim varSupport As New clsGwaySupport()
            Dim varNL As Integer = varSupport.mtdGWayLandIDRead("NL", "")
            ' Looking up by code and by name gives the same ID.
            Assert.Equal(varNL, varSupport.mtdGWayLandIDRead("", "Netherlands"))
            Assert.Equal({"NL", "NLD", "Netherlands"}, {varSupport.mtdGWayLandCodeRead(varNL), varSupport.mtdGWayLandCodeISORead(varNL), varSupport.mtdGWayLandNaamRead(varNL)})
            Assert.Contains("Netherlands;" & varNL, varGw.mtdGWayLandenLijst())

            varGw.mtdGWayTransactionBegin()
            ' The post's ID is returned inside the transaction, yet after rollback it cannot be
            ' read.
            Dim varTeruggedraaid As Integer = mtdVerkoopPost(varGw)
            varGw.mtdGWayTransactionRollback()
            Assert.Null(varGw.mtdGWayJournaalPostGet(varTeruggedraaid))
            varGw.mtdGWayTransactionBegin()
            Dim varID As Integer = mtdVerkoopPost(varGw)
            ' Commit keeps the post. It supplies invoice F-1 for customer 7, which everything
            ' below uses.
            varGw.mtdGWayTransactionCommit()
            Assert.NotNull(varGw.mtdGWayJournaalPostGet(varID))

            Dim varFacturen As New clsGWayFacturen()
            ' Succeeds with an end date after the invoice date of 1-3-2024.
            Assert.True(varFacturen.mtdGWayFactuurRead(1, 10, #12/31/2024#))
            ' With an end date of 1-2-2024, before the invoice date, nothing is read.
            Assert.False(varFacturen.mtdGWayFactuurRead(1, 10, #2/1/2024#))
            varFacturen.mtdGWayFactuurClear()
            Assert.Equal({"F-1"}, CType(varGw.mtdGWayFactuurNrsMetRelatiecodeGet(enmGWayRelatieSoort.encGWayRSKlant, 7), String()))
            ' 1-3-2024 plus the 30-day term gives 31-3-2024.
            Assert.Equal(#3/31/2024#, varGw.mtdGWayVerkoopFactuurVervalDatumGet("F-1"))

            ' Decoding as ASCII makes it possible to look for the text in the PDF's literal
            ' strings.
            Dim varPdf As String = Text.Encoding.ASCII.GetString(varGw.mtdGWayPdfFactuurBytes("F-1"))
            Assert.StartsWith("%PDF-", varPdf)
            Assert.Contains("(Factuur F-1)", varPdf)
            ' 121.00 is the 100 turnover plus the 21 VAT.
            Assert.Contains("(Totaal  121.00)", varPdf)
            Dim varBestand As String = Path.Combine(varFolder, "F-1.pdf")
            varGw.mtdGWayPdfFactuurOpslaan("F-1", varBestand, False)
            ' The saved file holds the same bytes as the in-memory PDF.
            Assert.Equal(varPdf, File.ReadAllText(varBestand, Text.Encoding.ASCII))
            ' With overwrite False, an existing file makes the save throw.
            Assert.Throws(Of InvalidOperationException)(Sub() varGw.mtdGWayPdfFactuurOpslaan("F-1", varBestand, False))
            ' The message of the last error can be read by method name through clsGwaySupport.
            Assert.Contains("bestaat al", varSupport.mtdGWayFoutBoodschap("mtdGWayPdfFactuurOpslaan"))
            ' With overwrite True the same file is replaced without an error.
            varGw.mtdGWayPdfFactuurOpslaan("F-1", varBestand, True)
        End Using
    End Sub

    <Fact>
    Public Sub LicentiecodeWordtGeweigerd()
        Using varGw As clsGWayFendaVel = mtdOpenen("Job6")
            varGw.mtdGWayModuleNiveauSet("Boekhouden", 3)
            Dim varModules(,) As String = {{"Orders", "2"}}
            ' The 2D array holds one row per module, with the name in column 0 and the level in
            ' column 1.
            varGw.mtdModulesNiveausSet(varModules)
            ' Levels come back as "name;level" strings, in the order they were set.
            Assert.Equal({"Boekhouden;3", "Orders;2"}, CType(varGw.mtdGetModuleNiveauCDKey(), String()))
            ' The key is rejected with False rather than an exception, and the message is left for
            ' clsGwaySupport.
            Assert.False(varGw.mtdGWaySetFendavelCDKey("Jansen BV", "ABCD-EFGH-IJKL"))
            Assert.NotEmpty(New clsGwaySupport().mtdGWayFoutBoodschap("mtdGWaySetFendavelCDKey"))
        End Using
    End Sub

    ''' <summary>
    ''' The reflection call wraps the gateway's exception; the caller gets the gateway's own.
    ''' </summary>
    <Fact>
    Public Sub GatewayFoutBereiktDeAanroeperZelf()
        Using varGw As clsGWayFendaVel = mtdOpenen("Job7")
            ' Opens a post in cash day book 1000 and gives it only a debit of 5, so it cannot
            ' balance.
            varGw.mtdGWayJpAanmaken(#1/1/2024#, 1000, "K-1", "Scheef")
            varGw.mtdGWayJpRegelToevoegen(1000, "Kas", 5D, 0D)
            ' Closing an unbalanced post throws, and the message says so.
            Dim varFout As Exception = Assert.Throws(Of InvalidOperationException)(Sub() varGw.mtdGWayJpSluiten())
            Assert.Contains("niet in balans", varFout.Message)
            ' Ledger 9999 does not exist, so adding a line on it throws.
            Assert.Throws(Of InvalidOperationException)(Sub() varGw.mtdGWayJpRegelToevoegen(9999, "Onbekend", 1D, 0D))
            ' 8000 is a ledger but not a day book, so a post cannot be opened on it.
            Assert.Throws(Of InvalidOperationException)(Sub() varGw.mtdGWayJpAanmaken(#1/1/2024#, 8000, "X", "Geen dagboek"))
        End Using
    End Sub

    <Fact>
    Public Sub V612ViaVariantsGeeftDeGatewayFoutDoor()
        Using varGw As clsGWayFendaVel = mtdOpenen("Job7b")
            ' A post must be open; otherwise the failure would concern that instead of ledger
            ' 9999.
            varGw.mtdGWayJpAanmaken(#1/1/2024#, 1000, "K-1", "Kas")
            ' The variant-pointer route surfaces the same exception type as the plain route.
            Assert.Throws(Of InvalidOperationException)(Sub() varGw.mtdGWayJpRegelToevoegenV612VariantPtr(9999, "Onbekend", 1D, 0D, IntPtr.Zero, IntPtr.Zero))
        End Using
    End Sub

    <Fact>
    Public Sub MarkeringViaEenVariantGeeftDeGatewayFoutDoor()
        Using varGw As clsGWayFendaVel = mtdOpenen("Job7c")
            Dim varVariant As IntPtr = Marshal.AllocHGlobal(24)
            ' An Integer variant, with no post open on this gateway.
            Marshal.GetNativeVariantForObject(CInt(enmGWayMarkering.encGWayMarkeringVraag), varVariant)
            ' Record.Exception captures the exception so the memory is freed before any assertion
            ' can fail.
            Dim varFout As Exception = Record.Exception(Sub() varGw.mtdMarkeringInstellenVariantPtr(varVariant))
            Marshal.FreeHGlobal(varVariant)
            ' IsType also checks that the exception is not wrapped by the variant call.
            Assert.Contains("geen journaalpost", Assert.IsType(Of InvalidOperationException)(varFout).Message)
        End Using
    End Sub

    <Fact>
    Public Sub InkoopOrderViaEenVariantGeeftDeGatewayFoutDoor()
        Using varGw As clsGWayFendaVel = mtdOpenen("Job7d")
            ' Closes the administration first, so the call fails for lack of an open
            ' administration.
            varGw.mtdGWayAdmiSluiten()
            Dim varVariant As IntPtr = Marshal.AllocHGlobal(24)
            Marshal.GetNativeVariantForObject(0, varVariant)
            ' A Function lambda is used because the call returns the order.
            Dim varFout As Exception = Record.Exception(Function() varGw.mtdGWayInkoopOrderByNummerGetVariantPtr(1, varVariant))
            Marshal.FreeHGlobal(varVariant)
            Assert.Contains("geen administratie", Assert.IsType(Of InvalidOperationException)(varFout).Message)
        End Using
    End Sub
End Class

''' <summary>
''' Support's rules for finding and loading the installed program, reached by reflection (the
''' module is Friend). Each test puts the found install folder back as it was.
''' </summary>
Public Class NorraDexSupportTests
    ''' <summary>
    ''' Looked up by full name because the module is Friend. All its members used here are shared.
    ''' </summary>
    Private Shared ReadOnly varSupport As Type = GetType(clsGWayFendaVel).Assembly.GetType("NorraDex.Support")
    ''' <summary>
    ''' Holds the install folder that Support found. The tests clear it to force a new search and
    ''' restore it afterwards.
    ''' </summary>
    Private Shared ReadOnly varInstallDir As FieldInfo = varSupport.GetField("_InstallDirFendaVel", BindingFlags.NonPublic Or BindingFlags.Static)

    ''' <summary>
    ''' Invokes a non-public shared member of Support by name.
    ''' </summary>
    Private Shared Function mtdRoep(parNaam As String, ParamArray parArgumenten() As Object) As Object
        Try
            ' Invoke wraps any exception thrown inside the method in a TargetInvocationException.
            Return varSupport.GetMethod(parNaam, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, parArgumenten)
        Catch ex As TargetInvocationException
            ' Rethrowing the inner exception lets Assert.Throws see the method's own exception
            ' type, such as OverflowException.
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>
    ''' Installs the given version keys (name, folder or Nothing for a folder that does not exist),
    ''' lets Support search from scratch, and returns the install folder it settled on.
    ''' </summary>
    Private Shared Function mtdGevondenMap(ParamArray parVersies() As String) As String
        ' Saved so the Finally can restore it, leaving the folder found for other tests intact.
        Dim varOud As Object = varInstallDir.GetValue(Nothing)
        Try
            ' Arguments come in pairs: the version name at even positions and its folder at odd
            ' positions.
            For varIndex As Integer = 0 To parVersies.Length - 1 Step 2
                ' Nothing becomes a fresh, nonexistent path, so that version has a key but no
                ' folder.
                FendaVelInstallatie.mtdSleutelZetten("SOFTWARE\FendaVel\" & parVersies(varIndex), If(parVersies(varIndex + 1), "/nergens/" & Guid.NewGuid().ToString("N")))
            Next
            ' Clearing the field makes Support search the registry again on the next resolve.
            varInstallDir.SetValue(Nothing, "")
            ' The handler is called for a name it does not provide and returns Nothing. The call
            ' is made for its side effect of searching and storing the folder.
            Assert.Null(mtdRoep("FindAssemblyHandler", Nothing, New ResolveEventArgs("Geen.Assembly")))
            Return CStr(varInstallDir.GetValue(Nothing))
        Finally
            ' Restored before the keys are removed, whether the search succeeded or threw.
            varInstallDir.SetValue(Nothing, varOud)
            For varIndex As Integer = 0 To parVersies.Length - 1 Step 2
                ' The parent key stays if the fixture's v98 or any other version key is still
                ' present.
                FendaVelInstallatie.mtdSleutelWeg("SOFTWARE\FendaVel\" & parVersies(varIndex))
            Next
        End Try
    End Function

    <Fact>
    Public Sub HoogsteVersieWintAlleenMetBestaandeMap()
        Dim varA As String = Path.GetTempPath().TrimEnd("/"c) & "/NorraDexA"
        Dim varB As String = Path.GetTempPath().TrimEnd("/"c) & "/NorraDexB"
        Directory.CreateDirectory(varA)
        Directory.CreateDirectory(varB)
        Try
            ' Both folders exist, so the higher version v8 wins. The folder comes back with a
            ' backslash appended.
            Assert.Equal(varB & "\", mtdGevondenMap("v7", varA, "v8", varB))
            ' A version whose folder does not exist is not accepted, leaving the result empty.
            Assert.Equal("", mtdGevondenMap("v9", Nothing))
            ' "v012" is opened as "v12", so v12's folder is the one found.
            Assert.Equal(varB & "\", mtdGevondenMap("v012", varA, "v12", varB))
        Finally
            ' A non-recursive delete is enough because the tests leave both folders empty.
            Directory.Delete(varA)
            Directory.Delete(varB)
        End Try
    End Sub

    <Fact>
    Public Sub ExeAlleenVoorDeKaleNaamFendaVel()
        Dim varMap As String = Path.Combine(Path.GetTempPath(), "NorraDexLaad-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(varMap)
        Try
            ' The same file is copied under its own name and as Hulp.dll.
            Dim varExe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FendaVelProgram", "FendaVel.exe")
            File.Copy(varExe, Path.Combine(varMap, "FendaVel.exe"))
            File.Copy(varExe, Path.Combine(varMap, "Hulp.dll"))
            ' The bare name "FendaVel" loads the .exe, and the loaded assembly reports the name
            ' FendaVel.
            Assert.Equal("FendaVel", CType(mtdRoep("LoadAssembly", "FendaVel", varMap & "\"), Assembly).GetName().Name)
            ' Other names are found as .dll files, even though this one holds the program's own
            ' code.
            Assert.NotNull(mtdRoep("LoadAssembly", "Hulp", varMap & "\"))
            ' A full display name is not the bare name, so the .exe is not tried and the result is
            ' Nothing.
            Assert.Null(mtdRoep("LoadAssembly", "FendaVel, Version=1.0.0.0, Culture=neutral, PublicKeyToken=null", varMap & "\"))
            ' A folder that does not exist gives Nothing rather than an exception.
            Assert.Null(mtdRoep("LoadAssembly", "FendaVel", varMap & "-weg\"))
        Finally
            Directory.Delete(varMap, True)
        End Try
    End Sub

    <Fact>
    Public Sub RegistryWaardeSoorten()
        Const conSleutel As String = "SOFTWARE\NorraDexTests"
        Using varSleutel As RegistryKey = Registry.LocalMachine.CreateSubKey(conSleutel)
            varSleutel.SetValue("Bin", New Byte() {1, 2}, RegistryValueKind.Binary)
            ' 300 fits a DWord and a Short but not a Byte, which the cases below rely on.
            varSleutel.SetValue("Dw", 300, RegistryValueKind.DWord)
            varSleutel.SetValue("Str", "tekst", RegistryValueKind.String)
            varSleutel.SetValue("Qw", 5L, RegistryValueKind.QWord)
            Try
                ' With a default of Nothing the binary value comes back as stored.
                Assert.Equal(New Byte() {1, 2}, mtdRoep("mtdRegistryValueGetIntern", varSleutel, "Bin", Nothing))
                ' A Boolean default does not convert the DWord; an Integer comes back.
                Assert.IsType(Of Integer)(mtdRoep("mtdRegistryValueGetIntern", varSleutel, "Dw", True))
                ' A Short default converts the DWord to Short.
                Assert.Equal(CShort(300), mtdRoep("mtdRegistryValueGetIntern", varSleutel, "Dw", CShort(0)))
                ' 300 exceeds the Byte maximum of 255, so the conversion throws OverflowException,
                ' surfaced unwrapped by mtdRoep.
                Assert.Throws(Of OverflowException)(Function() mtdRoep("mtdRegistryValueGetIntern", varSleutel, "Dw", CByte(0)))
                ' A String default leaves the DWord as an Integer.
                Assert.Equal(300, mtdRoep("mtdRegistryValueGetIntern", varSleutel, "Dw", "x"))
                Assert.Equal("tekst", mtdRoep("mtdRegistryValueGetIntern", varSleutel, "Str", ""))
                ' A QWord value is not returned; the default comes back instead.
                Assert.Equal("std", mtdRoep("mtdRegistryValueGetIntern", varSleutel, "Qw", "std"))
                Assert.Equal("std", mtdRoep("mtdRegistryValueGetIntern", varSleutel, "Ontbreekt", "std"))
                ' With no key, the default is returned.
                Assert.Equal("std", mtdRoep("mtdRegistryValueGetIntern", Nothing, "Str", "std"))
            Finally
                Registry.LocalMachine.DeleteSubKeyTree(conSleutel)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Without an installed program the first class used fails in its shared constructor, as the
    ''' code lets it. Run in a domain of its own, since a type whose initializer failed stays
    ''' unusable in its domain.
    ''' </summary>
    <Fact>
    Public Sub ZonderInstallatieFaaltDeEersteKlasse()
        ' The new domain has its own copies of shared state, so the type initializer runs fresh
        ' there and this domain's types stay usable.
        Dim varDomein As AppDomain = AppDomain.CreateDomain("ZonderFendaVel", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            ' DoCallBack runs the shared method in the new domain, and the exception returns to
            ' this domain across the boundary.
            Dim varFout As TypeInitializationException = Assert.Throws(Of TypeInitializationException)(Sub() varDomein.DoCallBack(AddressOf mtdGatewayMaken))
            ' The inner exception shows that the program assembly could not be found.
            Assert.IsType(Of FileNotFoundException)(varFout.InnerException)
        Finally
            ' Unloading discards the domain together with the type whose initializer failed.
            AppDomain.Unload(varDomein)
        End Try
    End Sub

    ''' <summary>
    ''' Shared, so no test instance has to cross into the other domain.
    ''' </summary>
    Private Shared Sub mtdGatewayMaken()
        ' Only the construction matters: it triggers the shared constructor.
        Dim varGw As New clsGWayFendaVel()
    End Sub
End Class
