' Example of NorraDex: installs the FendaVel stand-in for this run (HKLM\SOFTWARE\FendaVel\v99
' \InstallDir naming the FendaVelProgram folder beside this program), opens an administration,
' makes a journal entry, reads it back by its ID and removes the key again. Run with
' MONO_IOMAP=all (see README).
Imports Microsoft.Win32
Imports NorraDex

Module modVoorbeeld
    ''' <summary>
    ''' Only this version key is created and later deleted, while its parent SOFTWARE\FendaVel is
    ''' removed only when nothing else is left under it.
    ''' </summary>
    Private Const conSleutel As String = "SOFTWARE\FendaVel\v99"

    Sub Main()
        ' The key is made before the Try, so if this line fails, the cleanup in Finally does not
        ' run.
        Dim varSleutel As RegistryKey = Registry.LocalMachine.CreateSubKey(conSleutel)
        ' InstallDir points at the FendaVelProgram folder in the directory this program runs from.
        varSleutel.SetValue("InstallDir", IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FendaVelProgram"))
        varSleutel.Close()
        ' The Finally removes the registry key even when opening or booking throws.
        Try
            Dim varAdmiFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "NorraDexExample")
            IO.Directory.CreateDirectory(varAdmiFolder)
            ' Using disposes the gateway even when a call inside throws, after the explicit close
            ' at the end of the block.
            Using varFendaVel As New clsGWayFendaVel()
                varFendaVel.mtdGWayAdmiOpenen(varAdmiFolder, "Voorbeeld BV")
                Console.WriteLine("Administratie {0} in {1}; gateway {2}, FendaVel {3}", "Voorbeeld BV", varFendaVel.prpGWayAdmiFolderGet, varFendaVel.prpGWayVersieGateWayGet, varFendaVel.prpGWayVersieFendaVelGet())

                ' Kasboek 1000: 121 ontvangen van klant 1 op factuur F2024-001.
                varFendaVel.mtdGWayJpAanmakenB(#3/15/2024#, 1000, "K-001", "Contante verkoop", 14)
                ' The lines balance: 121 debit on 1000 equals 100 credit on 8000 plus 21 credit on
                ' 1500.
                varFendaVel.mtdGWayJpRegelToevoegenV616(1000, "Ontvangen", 121D, 0D, enmGWayRelatieSoort.encGWayRSKlant, 1, "F2024-001", 0)
                varFendaVel.mtdGWayJpRegelToevoegenV750(8000, "Omzet", 0D, 100D, enmGWayBtwID.encGWayBtwIDHoog)
                varFendaVel.mtdGWayJpRegelToevoegenV612(1500, "Btw hoog", 0D, 21D)
                ' The ID returned when the entry is closed is the key for the read-back below.
                Dim varID As Integer = varFendaVel.mtdGWayJpSluitenMetID()
                Console.WriteLine("Journaalpost gemaakt met ID {0}", varID)

                Dim varPost As clsGWayJournaalPost = varFendaVel.mtdGWayJournaalPostGet(varID)
                Console.WriteLine("Teruggelezen: ID {0}, {1:dd-MM-yyyy}, dagboek {2} ({3}), boekstuk {4}, ""{5}"", termijn {6}, {7} regels",
                                  varPost.prpGWayJournaalPostIDGet, varPost.prpGWayDatumGet, varPost.prpGWayDagboekGrootboekNummerGet,
                                  varFendaVel.mtdGWayGrootboekOmschrijving(varPost.prpGWayDagboekGrootboekNummerGet), varPost.prpGWayBoekstukGet,
                                  varPost.prpGWayOmschrijvingGet, varPost.prpGwayBetalingsTermijnGet, varPost.prpAantalRegels)
                ' The invoice number here matches the one given on the first line of the entry.
                Console.WriteLine("Posten met factuur F2024-001: {0}; vervaldatum {1:dd-MM-yyyy}",
                                  String.Join(", ", varFendaVel.mtdGWayJpIDsMetFactuurNrGet(enmGWayFactuurSoort.encGWayFactuurSoortVerkoop, "F2024-001")),
                                  varFendaVel.mtdGWayVerkoopFactuurVervalDatumGet("F2024-001"))
                varFendaVel.mtdGWayAdmiSluiten()
            End Using
            ' A non-recursive Directory.Delete throws if the administration left any files in the
            ' folder.
            IO.Directory.Delete(varAdmiFolder)
        Finally
            Registry.LocalMachine.DeleteSubKeyTree(conSleutel)
            ' The parent is opened writable and comes back Nothing when it does not exist.
            Using varFendaVelSleutel As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\FendaVel", True)
                ' The parent is deleted only when it has no subkeys left, so any other FendaVel
                ' entries stay in place.
                If varFendaVelSleutel IsNot Nothing AndAlso varFendaVelSleutel.SubKeyCount = 0 Then
                    Registry.LocalMachine.DeleteSubKey("SOFTWARE\FendaVel")
                End If
            End Using
        End Try
    End Sub
End Module
