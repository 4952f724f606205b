' Exposes a customer record to COM clients by forwarding every property and method, through
' reflection, to an inner object created at run time from an assembly that Support locates. The
' shared constructor prepares that assembly reference once. Each instance's constructor then
' creates one inner object and caches its runtime type. Every member looks up its target on that
' cached type by a name string and passes values through unchanged, apart from VB's conversion of
' the boxed result. No customer data is kept in this class, so reads, writes, record navigation,
' clearing and extra-field access all act on the inner object's own state. Exceptions raised
' inside the inner object are unwrapped from the reflection wrapper and thrown again to the
' caller.
Imports System.Reflection
Imports System.Runtime.InteropServices

''' <summary>
''' The first GUID is the COM class identity and the second is the interface identity that ComClass
''' generates from the public members; registered COM clients bind to these values, so changing
''' either one stops those clients from finding the class.
''' </summary>
<ComClass("486B981C-E3E4-42bb-A19B-813646210DC8",
          "3A9B3F57-0542-4855-8E45-55E71CF0F632")>
Public Class clsGWKlant

    ''' <summary>
    ''' The inner object that holds all customer state; it is typed Object because its type is only
    ''' known at run time, and every member of this class reads or changes it through
    ''' varClsGWKlantType.
    ''' </summary>
    Private varClsGWKlant As Object
    ''' <summary>
    ''' The runtime type of varClsGWKlant, fetched once in New so each property or method call only
    ''' has to look up its member by name instead of asking the object for its type again.
    ''' </summary>
    Private varClsGWKlantType As System.Type

    ''' <summary>
    ''' Klantnummer
    ''' </summary>
    Public Property prpRelatieCode As Integer
        Get
            ' Every forwarding member follows this shape: look up the member by its exact name
            ' string, invoke it on varClsGWKlant, and unwrap any exception; a typo in the name is
            ' only detected when the member is first used, not at build time.
            Try
                ' The empty Object array is the index argument for a non-indexed property.
                ' GetValue returns a boxed Object, and VB converts it to Integer implicitly, so a
                ' Nothing result becomes 0; that implicit narrowing from Object only compiles with
                ' Option Strict Off.
                Return varClsGWKlantType.GetProperty("prpRelatieCode").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                ' Reflection wraps an exception thrown inside the invoked member in a
                ' TargetInvocationException; throwing its InnerException hands the caller the
                ' original exception type and message instead of the reflection wrapper.
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As Integer)
            Try
                ' The Integer is boxed into the Object that SetValue takes; no range or existence
                ' check is done here, so any rule on the value is enforced only by the inner
                ' object's own setter.
                varClsGWKlantType.GetProperty("prpRelatieCode").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Relatienummer waarnaar gefactureerd moet worden.
    ''' </summary>
    Public Property prpRelatieCodeFactuurNaar As Integer
        Get
            Try
                ' Stored apart from prpRelatieCode; this wrapper does not check that the number
                ' refers to an existing relation or default it to prpRelatieCode, it just reads
                ' the inner value.
                Return varClsGWKlantType.GetProperty("prpRelatieCodeFactuurNaar").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As Integer)
            Try
                ' Writes only the invoice-to number; prpRelatieCode is left untouched, so the two
                ' can point at different relations.
                varClsGWKlantType.GetProperty("prpRelatieCodeFactuurNaar").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Naam van de Klant
    ''' </summary>
    Public Property prpNaam As String
        Get
            Try
                ' For String properties the boxed result passes through the implicit conversion
                ' unchanged, and Nothing stays Nothing rather than becoming an empty string, so
                ' callers must allow for both.
                Return varClsGWKlantType.GetProperty("prpNaam").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                ' The string is passed as given, including Nothing or an empty string; no
                ' trimming, length limit or format check takes place in this wrapper.
                varClsGWKlantType.GetProperty("prpNaam").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Contactpersoon van de klant aan de vestiging/post-adres van het bedrijf.
    ''' </summary>
    Public Property prpVestigingAdresContactpersoon As String
        Get
            Try
                ' Read from the inner object on every access; nothing is cached here, so a value
                ' can change between two reads if a read or clear call runs in between.
                Return varClsGWKlantType.GetProperty("prpVestigingAdresContactpersoon").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                varClsGWKlantType.GetProperty("prpVestigingAdresContactpersoon").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Adres van de Klant
    ''' </summary>
    Public Property prpVestigingAdres As String
        Get
            Try
                ' Together with the postcode, place and land ID properties below, this forms one
                ' address, but each part is read and written separately; setting one does not
                ' change the others.
                Return varClsGWKlantType.GetProperty("prpVestigingAdres").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                varClsGWKlantType.GetProperty("prpVestigingAdres").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Postcode van de Klant
    ''' </summary>
    Public Property prpVestigingAdresPostcode As String
        Get
            Try
                Return varClsGWKlantType.GetProperty("prpVestigingAdresPostcode").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                varClsGWKlantType.GetProperty("prpVestigingAdresPostcode").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Internet-website van de Klant
    ''' </summary>
    Public Property prpWebSiteUrl As String
        Get
            Try
                ' No URL validation happens in this wrapper; whatever the inner property holds is
                ' returned as it stands.
                Return varClsGWKlantType.GetProperty("prpWebSiteUrl").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                varClsGWKlantType.GetProperty("prpWebSiteUrl").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Kvknummer van de Klant
    ''' </summary>
    Public Property prpKvkNummer As Integer
        Get
            Try
                ' As with every Integer property here, a Nothing from the inner object arrives as
                ' 0, so 0 cannot be told apart from an unset value at this level.
                Return varClsGWKlantType.GetProperty("prpKvkNummer").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As Integer)
            Try
                varClsGWKlantType.GetProperty("prpKvkNummer").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Credit kaartnummer van de Klant
    ''' </summary>
    Public Property prpCreditCardNummer As Integer
        Get
            Try
                ' The Integer value comes straight from the inner property of this name;
                ' prpCreditCardNummer2 below is a separate String member and is not kept in step
                ' with it by this class.
                Return varClsGWKlantType.GetProperty("prpCreditCardNummer").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As Integer)
            Try
                varClsGWKlantType.GetProperty("prpCreditCardNummer").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Credit kaartnummer van de Klant
    ''' </summary>
    Public Property prpCreditCardNummer2 As String
        Get
            Try
                ' An independent String member on the inner object; writing it does not touch
                ' prpCreditCardNummer, and reading it returns Nothing when the inner value is
                ' Nothing.
                Return varClsGWKlantType.GetProperty("prpCreditCardNummer2").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                varClsGWKlantType.GetProperty("prpCreditCardNummer2").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Aftrefbrieven, reminders en aanmaningen voor deze klant aan- of uitzetten.
    ''' </summary>
    Public Property prpAanmanen As enmGWayAanmanen
        Get
            Try
                ' The boxed result is converted to enmGWayAanmanen by its numeric value, so the
                ' inner property's values must line up with the members of this enum for the
                ' result to be meaningful.
                Return varClsGWKlantType.GetProperty("prpAanmanen").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As enmGWayAanmanen)
            Try
                ' The enum is boxed with its own type before SetValue; the inner property receives
                ' it as passed, and no check is made here that the value is one of the defined
                ' members.
                varClsGWKlantType.GetProperty("prpAanmanen").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Plaats van de Klant
    ''' </summary>
    Public Property prpVestigingAdresPlaats As String
        Get
            Try
                Return varClsGWKlantType.GetProperty("prpVestigingAdresPlaats").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                varClsGWKlantType.GetProperty("prpVestigingAdresPlaats").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Code van het land van de Klant
    ''' </summary>
    Public Property prpVestigingAdresLandID As Integer
        Get
            Try
                ' mtdGWayLandIDRead returns an Integer from the inner object that fits this
                ' property; the wrapper does not look up or validate the ID when it is read or
                ' set.
                Return varClsGWKlantType.GetProperty("prpVestigingAdresLandID").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As Integer)
            Try
                varClsGWKlantType.GetProperty("prpVestigingAdresLandID").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Contactpersoon van de klant aan het correspondentie-adres van het bedrijf.
    ''' </summary>
    Public Property prpCorrespondentieAdresContactpersoon As String
        Get
            Try
                ' The correspondence-address parts are separate inner members from the
                ' establishment-address parts; copying one set to the other is not done in this
                ' class.
                Return varClsGWKlantType.GetProperty("prpCorrespondentieAdresContactpersoon").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                varClsGWKlantType.GetProperty("prpCorrespondentieAdresContactpersoon").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Correspondentie adres van de Klant
    ''' </summary>
    Public Property prpCorrespondentieAdres As String
        Get
            Try
                Return varClsGWKlantType.GetProperty("prpCorrespondentieAdres").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                varClsGWKlantType.GetProperty("prpCorrespondentieAdres").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Correspondentie postcode van de Klant
    ''' </summary>
    Public Property prpCorrespondentieAdresPostcode As String
        Get
            Try
                Return varClsGWKlantType.GetProperty("prpCorrespondentieAdresPostcode").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                varClsGWKlantType.GetProperty("prpCorrespondentieAdresPostcode").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Correspondentie plaats van de Klant
    ''' </summary>
    Public Property prpCorrespondentieAdresPlaats As String
        Get
            Try
                Return varClsGWKlantType.GetProperty("prpCorrespondentieAdresPlaats").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                varClsGWKlantType.GetProperty("prpCorrespondentieAdresPlaats").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Code van het correspondentie-land van de Klant
    ''' </summary>
    Public Property prpCorrespondentieAdresLandID As Integer
        Get
            Try
                ' Read in the same way as prpVestigingAdresLandID but from a separate inner
                ' member, so the two land IDs can differ.
                Return varClsGWKlantType.GetProperty("prpCorrespondentieAdresLandID").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As Integer)
            Try
                varClsGWKlantType.GetProperty("prpCorrespondentieAdresLandID").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Telefoonnummer van de Klant
    ''' </summary>
    Public Property prpTelefoon As String
        Get
            Try
                Return varClsGWKlantType.GetProperty("prpTelefoon").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                varClsGWKlantType.GetProperty("prpTelefoon").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Mobiel telefoonnummer van de Klant
    ''' </summary>
    Public Property prpTelefoonMobiel As String
        Get
            Try
                Return varClsGWKlantType.GetProperty("prpTelefoonMobiel").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                varClsGWKlantType.GetProperty("prpTelefoonMobiel").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' FaxNummer van de Klant
    ''' </summary>
    Public Property prpFax As String
        Get
            Try
                Return varClsGWKlantType.GetProperty("prpFax").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                varClsGWKlantType.GetProperty("prpFax").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' E-mail van de Klant
    ''' </summary>
    Public Property prpEmail As String
        Get
            Try
                ' The plain e-mail field is distinct from the per-document addresses below; this
                ' class does not fall back from one to another when a field is empty.
                Return varClsGWKlantType.GetProperty("prpEmail").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                varClsGWKlantType.GetProperty("prpEmail").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Hier vult u het e-mailadres waar u de offertes naartoe wilt sturen in.
    ''' </summary>
    Public Property prpOfferteEmailAdres As String
        Get
            Try
                Return varClsGWKlantType.GetProperty("prpOfferteEmailAdres").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                varClsGWKlantType.GetProperty("prpOfferteEmailAdres").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Hier vult u het e-mailadres waar eventueel een kopie wilt bewaren, in.
    ''' </summary>
    Public Property prpOfferteCcEmailAdres As String
        Get
            Try
                Return varClsGWKlantType.GetProperty("prpOfferteCcEmailAdres").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                varClsGWKlantType.GetProperty("prpOfferteCcEmailAdres").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Hier vult u het e-mailadres waar u bevestigingen wilt sturen, in.
    ''' </summary>
    Public Property prpBevestigingEmailAdres As String
        Get
            Try
                Return varClsGWKlantType.GetProperty("prpBevestigingEmailAdres").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                varClsGWKlantType.GetProperty("prpBevestigingEmailAdres").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Hier vult u het e-mailadres waar eventueel een kopie wilt bewaren, in.
    ''' </summary>
    Public Property prpBevestigingCcEmailAdres As String
        Get
            Try
                Return varClsGWKlantType.GetProperty("prpBevestigingCcEmailAdres").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                varClsGWKlantType.GetProperty("prpBevestigingCcEmailAdres").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Hier vult u het e-mailadres waar u facturen naartoe wilt sturen. 
    ''' Dit veld wordt gebruikt bij EDI-Mail Facturen, aan dit adres wordt een UBL-factuur bijlage vanuit FendaVel gemaild.
    ''' </summary>
    Public Property prpFactuurEmailAdres As String
        Get
            Try
                ' The invoice address and its CC address are separate inner members; which of them
                ' is used when sending is decided outside this class.
                Return varClsGWKlantType.GetProperty("prpFactuurEmailAdres").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                varClsGWKlantType.GetProperty("prpFactuurEmailAdres").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Hier vult u het e-mailadres waar eventueel een kopie wilt bewaren, in.
    ''' </summary>
    Public Property prpFactuurCcEmailAdres As String
        Get
            Try
                Return varClsGWKlantType.GetProperty("prpFactuurCcEmailAdres").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                varClsGWKlantType.GetProperty("prpFactuurCcEmailAdres").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Hier vult u het e-mailadres waar u aanmaningen naartoe wilt sturen, in.
    ''' </summary>
    Public Property prpAanmaningEmailAdres As String
        Get
            Try
                Return varClsGWKlantType.GetProperty("prpAanmaningEmailAdres").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                varClsGWKlantType.GetProperty("prpAanmaningEmailAdres").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Hier vult u het e-mailadres waar eventueel een kopie wilt bewaren, in.
    ''' </summary>
    Public Property prpAanmaningCcEmailAdres As String
        Get
            Try
                Return varClsGWKlantType.GetProperty("prpAanmaningCcEmailAdres").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                varClsGWKlantType.GetProperty("prpAanmaningCcEmailAdres").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Als de klant in staat is een UBL-bestand in te lezen (dit is een bestand met een standaardformat exact
    ''' zoals in FendaVel), dan kan hier aangegeven worden dat het een elektronisch factuuradres betreft.
    ''' </summary>
    Public Property prpElektronischFactureren As Boolean
        Get
            Try
                ' For Boolean properties the implicit conversion turns a Nothing result into
                ' False, so an unset inner value reads as False.
                Return varClsGWKlantType.GetProperty("prpElektronischFactureren").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Try
                ' The Boolean is boxed and passed unchanged; this wrapper does not tie it to
                ' prpUblBestandAlsBijlage or the e-mail address properties.
                varClsGWKlantType.GetProperty("prpElektronischFactureren").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Als u de factuur per mail als bijlage wilt ontvangen bij elektronisch factureren, dan kunt u dit aanvinken.
    ''' </summary>
    Public Property prpUblBestandAlsBijlage As Boolean
        Get
            Try
                ' Independent of prpElektronischFactureren at this level; each flag is read and
                ' stored as its own inner member.
                Return varClsGWKlantType.GetProperty("prpUblBestandAlsBijlage").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Try
                varClsGWKlantType.GetProperty("prpUblBestandAlsBijlage").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Geeft aan dat offertes via e-mail verstuurd kunnen worden als actief is.
    ''' </summary>
    Public Property prpOfferteEmailen As Boolean
        Get
            Try
                Return varClsGWKlantType.GetProperty("prpOfferteEmailen").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Try
                varClsGWKlantType.GetProperty("prpOfferteEmailen").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Geeft aan dat Bevestigingen via e-mail verstuurd kunnen worden als actief is.
    ''' </summary>
    Public Property prpBevestigingEmailen As Boolean
        Get
            Try
                Return varClsGWKlantType.GetProperty("prpBevestigingEmailen").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Try
                varClsGWKlantType.GetProperty("prpBevestigingEmailen").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Geeft aan dat Aanmaningen via e-mail verstuurd kunnen worden als actief is.
    ''' </summary>
    Public Property prpAanmaningEmailen As Boolean
        Get
            Try
                Return varClsGWKlantType.GetProperty("prpAanmaningEmailen").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Try
                varClsGWKlantType.GetProperty("prpAanmaningEmailen").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Btw-nummer van de Klant
    ''' </summary>
    Public Property prpBtwNummer As String
        Get
            Try
                Return varClsGWKlantType.GetProperty("prpBtwNummer").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                varClsGWKlantType.GetProperty("prpBtwNummer").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Standaard factuurkorting van de Klant
    ''' </summary>
    Public Property prpFactuurKorting As <MarshalAs(UnmanagedType.Currency)> Decimal
        Get
            Try
                ' MarshalAs Currency makes COM clients receive this Decimal as the COM CURRENCY
                ' type, a 64-bit integer scaled by 10000, so 12.5 travels as 125000 and only four
                ' decimal places can be carried across.
                Return varClsGWKlantType.GetProperty("prpFactuurKorting").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As Decimal)
            Try
                ' The Decimal is boxed as is; no rounding to four places happens here, so any
                ' rounding occurs only when the value crosses the COM boundary.
                varClsGWKlantType.GetProperty("prpFactuurKorting").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Krediettermijn van de Klant
    ''' </summary>
    Public Property prpKrediettermijn As Integer
        Get
            Try
                ' A Nothing result reads as 0 through the implicit Integer conversion; no unit or
                ' range is applied in this wrapper.
                Return varClsGWKlantType.GetProperty("prpKrediettermijn").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As Integer)
            Try
                varClsGWKlantType.GetProperty("prpKrediettermijn").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Rekeningnummer bij de Bank
    ''' </summary>
    Public Property prpRekeningnummerBank As Integer
        Get
            Try
                Return varClsGWKlantType.GetProperty("prpRekeningnummerBank").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As Integer)
            Try
                varClsGWKlantType.GetProperty("prpRekeningnummerBank").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Bank 2
    ''' </summary>
    Public Property prpRekeningnummerBank2 As <MarshalAs(UnmanagedType.Currency)> Decimal
        Get
            Try
                ' Declared with the same Currency marshaling as the other Decimal properties, so
                ' COM callers see a fixed-point value with four decimal places.
                Return varClsGWKlantType.GetProperty("prpRekeningnummerBank2").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As Decimal)
            Try
                varClsGWKlantType.GetProperty("prpRekeningnummerBank2").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Het IBAN van de bank.
    ''' </summary>
    Public Property prpIban As String
        Get
            Try
                ' Passed through as text; no IBAN check-digit or length validation takes place in
                ' this wrapper.
                Return varClsGWKlantType.GetProperty("prpIban").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                varClsGWKlantType.GetProperty("prpIban").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' BIC bankcode.
    ''' </summary>
    Public Property prpBic As String
        Get
            Try
                Return varClsGWKlantType.GetProperty("prpBic").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                varClsGWKlantType.GetProperty("prpBic").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Naam aan wiens rekening de overschrijving uitgevoerd moet worden
    ''' </summary>
    Public Property prpRekeningnummerNaamHouder As String
        Get
            Try
                Return varClsGWKlantType.GetProperty("prpRekeningnummerNaamHouder").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                varClsGWKlantType.GetProperty("prpRekeningnummerNaamHouder").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Plaats van de rekeninghouder
    ''' </summary>
    Public Property prpRekeningnummerPlaatsHouder As String
        Get
            Try
                Return varClsGWKlantType.GetProperty("prpRekeningnummerPlaatsHouder").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                varClsGWKlantType.GetProperty("prpRekeningnummerPlaatsHouder").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Incasseren: True, er kan gebruik gemaakt worden van automatische incasso
    ''' </summary>
    Public Property prpIncasseren As Boolean
        Get
            Try
                Return varClsGWKlantType.GetProperty("prpIncasseren").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Try
                varClsGWKlantType.GetProperty("prpIncasseren").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Incasso soort; Eenmalige machtiging, doorlopende machtiging of geen actieve machtiging
    ''' </summary>
    Public Property prpIncassoSoort As enmGWayIncassoSoort
        Get
            Try
                ' Uses the same enmGWayIncassoSoort type that mtdGwayDoorlopendeIncassoToevoegen
                ' takes, so a value read here can be passed straight to that method.
                Return varClsGWKlantType.GetProperty("prpIncassoSoort").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As enmGWayIncassoSoort)
            Try
                varClsGWKlantType.GetProperty("prpIncassoSoort").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' True: wanneer het correspondentieadres van de klant afwijkt van het bezoekadres en verzendadres 
    ''' </summary>
    Public Property prpCorrespondentieAdresAfwijkend As Boolean
        Get
            Try
                ' This setter writes the inner flag directly, while
                ' mtdCorrespondentieAdresAfwijkendInstellen below calls a separate inner method
                ' and returns its result; this wrapper does not link the two paths.
                Return varClsGWKlantType.GetProperty("prpCorrespondentieAdresAfwijkend").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Try
                varClsGWKlantType.GetProperty("prpCorrespondentieAdresAfwijkend").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Geeft aan of de relatie niet actief is.
    ''' </summary>
    Public ReadOnly Property prpNonActiefGet As Boolean
        Get
            Try
                ' ReadOnly, so COM clients see only a getter; the value can change only through
                ' the inner object, for example after a read call loads another customer.
                Return varClsGWKlantType.GetProperty("prpNonActiefGet").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
    End Property

  ''' <summary>
  ''' Method wrappers use the same pattern as the properties, but look up a MethodInfo by name and
  ''' build an argument array whose order must match the inner method's parameter list exactly.
  ''' </summary>
  Public Function mtdCorrespondentieAdresAfwijkendInstellen(parCorrespondentieAdresAfwijkend As Boolean) _
    As Boolean
    Try
      ' GetMethod with only a name requires the inner type to have exactly one public method of
      ' that name; an overload would make the lookup ambiguous.
      Dim mtdMethod As MethodInfo =
        varClsGWKlantType.GetMethod("mtdCorrespondentieAdresAfwijkendInstellen")

      ' In VB the number in Dim prms(0) is the upper bound, so this array has one element,
      ' matching the one parameter of the inner method.
      Dim prms(0) As Object

      prms(0) = parCorrespondentieAdresAfwijkend

      ' Invoke returns the inner method's result as a boxed Object; CBool converts it, so a
      ' Nothing result would read as False.
      Return CBool(mtdMethod.Invoke(varClsGWKlant, prms))
    Catch ex As Exception
      Throw ex.InnerException
    End Try
  End Function

    ''' <summary>
    ''' Notitievelden, kunt u gebruiken om een klant aan te passen
    ''' </summary>
    Public Property prpMemo As String
        Get
            Try
                ' Free-text field passed through unchanged; any line breaks or length in the memo
                ' are left to the inner object.
                Return varClsGWKlantType.GetProperty("prpMemo").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                varClsGWKlantType.GetProperty("prpMemo").SetValue(varClsGWKlant, Value, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Set
    End Property

  Public Property prpKredietLimiet As <MarshalAs(UnmanagedType.Currency)> Decimal
    Get
      Try
        ' No summary here, but it behaves like the other Currency-marshaled Decimals: a limit of
        ' 2500.75 reaches COM clients as the scaled integer 25007500.
        Return varClsGWKlantType.GetProperty("prpKredietLimiet").GetValue(varClsGWKlant, New Object() {})
      Catch ex As Exception
        Throw ex.InnerException
      End Try
    End Get
    Set(ByVal Value As Decimal)
      Try
        varClsGWKlantType.GetProperty("prpKredietLimiet").SetValue(varClsGWKlant, Value, New Object() {})
      Catch ex As Exception
        Throw ex.InnerException
      End Try
    End Set
  End Property

    ''' <summary>
    ''' Toevoegen en evt. wijzigen van een klant in FendaVel gemaakt.
    ''' </summary>
    Public Function mtdGWayKlantWrite() As Boolean
        ' Writing without updating orders is the False case of mtdGWayKlantWriteOrderUpdate, so
        ' both entry points share one reflection path and one error-unwrapping path.
        Return mtdGWayKlantWriteOrderUpdate(False)
    End Function

  Public Function mtdGWayKlantWriteOrderUpdate(parUpdateOrders As Boolean) As Boolean
    Try
      ' Whether the inner object adds or updates a record, and what happens to existing orders, is
      ' decided by the inner method; this wrapper only forwards the flag and returns its Boolean.
      Dim mtdMethod As MethodInfo = varClsGWKlantType.GetMethod("mtdGWayKlantWriteOrderUpdate")

      Dim prms(0) As Object

      prms(0) = parUpdateOrders

      ' The Boolean result reaches the caller unchanged; exceptions from the write come out
      ' through the catch below rather than as a False return.
      Return CBool(mtdMethod.Invoke(varClsGWKlant, prms))
    Catch ex As Exception
      Throw ex.InnerException
    End Try
  End Function

    ''' <summary>
    ''' De klantnummer van de klant die je wilt uitlezen. 
    ''' Bij het uitlezen van de klant kan er gebruikt gemaakt worden van de klarietgegevens.
    ''' </summary>
    ''' <param name="parRelatieCode">ID van de klant</param>
    ''' <returns>True: Klant is gevonden , False: klant niet gevonden</returns>
    Function mtdGWayKlantRead(ByVal parRelatieCode As Integer) As Boolean
        ' With no access modifier a Function in a VB class is Public, so this is exposed to COM
        ' clients like the other members.
        Try
            Dim mtdMethod As MethodInfo = varClsGWKlantType.GetMethod("mtdGWayKlantRead")

            Dim prms(0) As Object

            ' The relation code is boxed into the argument array; after a True result the property
            ' getters above read whatever the inner object has loaded, since this class stores
            ' nothing itself.
            prms(0) = parRelatieCode

            Return CBool(mtdMethod.Invoke(varClsGWKlant, prms))
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>
    ''' Met de methode GWayKlantReadNext kunt u alle klanten uitlezen als 
    ''' u een for-next of do-loop construction gebruikt.
    ''' </summary>
    ''' <returns>True: klant is gevonden , False: klant niet gevonden</returns>
    Public Function mtdGWayKlantReadNext() As Boolean
        Try
            ' Takes no arguments, so any position for stepping through customers lives in the
            ' inner object; calling this repeatedly until it returns False walks the records the
            ' inner object supplies.
            Dim mtdMethod As MethodInfo = varClsGWKlantType.GetMethod("mtdGWayKlantReadNext")

            Return CBool(mtdMethod.Invoke(varClsGWKlant, New Object() {}))
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>
    ''' In de tabel Land wordt bepaald of het een normaal land of een EU-land is.
    ''' Gebruik voor de ID de tabelwaarde Land-Code.
    ''' </summary>
    ''' <param name="parLandCode">Code van het land.</param>
    ''' <param name="parLandnaam">Land naam.</param>
    ''' <returns> Retourneert de LandID-waarde van het gevraagde land.</returns>
    Public Function mtdGWayLandIDRead(ByVal parLandCode As String, ByVal parLandnaam As String) _
    As Integer
        Try
            Dim mtdMethod As MethodInfo = varClsGWKlantType.GetMethod("mtdGWayLandIDRead")

            ' Two elements, upper bound 1: land code first, then land name, in the order the inner
            ' method expects.
            Dim prms(1) As Object

            prms(0) = parLandCode

            prms(1) = parLandnaam

            ' CInt turns a Nothing result into 0, so a missing land cannot be told apart from an
            ' ID of 0 at this level.
            Return CInt(mtdMethod.Invoke(varClsGWKlant, prms))
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function


    ''' <summary>
    ''' Alle eigenschappen van uw klant weer leeg maken.
    ''' </summary>
    Public Sub mtdGWayKlantClear()
        Try
            Dim mtdMethod As MethodInfo = varClsGWKlantType.GetMethod("mtdGWayKlantClear")

            ' The inner method's return value, if any, is discarded; afterwards every property
            ' getter reflects the cleared inner state.
            mtdMethod.Invoke(varClsGWKlant, New Object() {})
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    Public Function mtdRelatieCodeAutomatischBepalen() As Integer
        Try
            Dim mtdMethod As MethodInfo = varClsGWKlantType.GetMethod("mtdRelatieCodeAutomatischBepalen")

            ' Only returns the number produced by the inner object; the wrapper does not assign it
            ' to prpRelatieCode, so a caller who wants to use it must set that property itself.
            Return CInt(mtdMethod.Invoke(varClsGWKlant, New Object() {}))
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function


    ''' <summary>
    ''' Alleen lezen: Het saldo van alle facturen, reminders, aanmaningen waar het openstaande saldo niet 0 is.
    ''' </summary>
    Public ReadOnly Property prpOpenstaandSaldo As <MarshalAs(UnmanagedType.Currency)> Decimal
        Get
            Try
                ' ReadOnly and marshaled as Currency; the sum itself is produced by the inner
                ' object on each read, not computed or cached here.
                Return varClsGWKlantType.GetProperty("prpOpenstaandSaldo").GetValue(varClsGWKlant, New Object() {})
            Catch ex As Exception
                Throw ex.InnerException
            End Try
        End Get
    End Property

    Public Function mtdExtraVeldenCountGet() As Integer
        Try
            Dim mtdMethod As MethodInfo = varClsGWKlantType.GetMethod("mtdExtraVeldenCountGet")

            ' The count comes from the inner object and bounds the index values a caller can pass
            ' to the index-based extra-field methods below.
            Return CInt(mtdMethod.Invoke(varClsGWKlant, New Object() {}))
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    Public Function mtdExtraVeldNaamGet(ByVal parIndex As Integer) As String
        Try
            Dim mtdMethod As MethodInfo = varClsGWKlantType.GetMethod("mtdExtraVeldNaamGet")

            Dim prms(0) As Object

            prms(0) = parIndex

            ' CStr turns a Nothing name into Nothing; an index outside the range the inner object
            ' accepts surfaces as the inner exception, unwrapped by the catch.
            Return CStr(mtdMethod.Invoke(varClsGWKlant, prms))
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function


  Public Function mtdExtraVeldDataOpIndexGet(parIndex As Integer) As Object
    Try
      Dim mtdMethod As MethodInfo = varClsGWKlantType.GetMethod("mtdExtraVeldDataOpIndexGet")

      Dim prms(0) As Object

      prms(0) = parIndex

      ' The value is returned boxed and not converted, because extra fields can hold different
      ' data types; mtdExtraVeldDataTypeOpIndexGet tells the caller which type to expect.
      Return mtdMethod.Invoke(varClsGWKlant, prms)
    Catch ex As Exception
      Throw ex.InnerException
    End Try
  End Function

  Public Function mtdExtraVeldDataOpNaamGet(parNaam As String) As Object
    Try
      Dim mtdMethod As MethodInfo = varClsGWKlantType.GetMethod("mtdExtraVeldDataOpNaamGet")

      Dim prms(0) As Object

      prms(0) = parNaam

      ' Same as the index variant but looked up by field name, so a name returned by
      ' mtdExtraVeldNaamGet can be used here.
      Return mtdMethod.Invoke(varClsGWKlant, prms)
    Catch ex As Exception
      Throw ex.InnerException
    End Try
  End Function


    Public Sub mtdExtraVeldDataOpIndexSet(ByVal parIndex As Integer, ByVal parValue As Object)
        Try
            Dim mtdMethod As MethodInfo = varClsGWKlantType.GetMethod("mtdExtraVeldDataOpIndexSet")

            Dim prms(1) As Object

            prms(0) = parIndex

            ' The value is passed as a plain Object; any conversion to the field's data type is
            ' left to the inner method.
            prms(1) = parValue

            mtdMethod.Invoke(varClsGWKlant, prms)
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

  Public WriteOnly Property mtdExtraVeldDataOpIndexSetVariantPtr(parIndex As Integer) As IntPtr
    Set(ByVal value As IntPtr)
      ' A write-only indexed property that lets COM callers hand over a pointer to a native
      ' VARIANT; GetObjectForNativeVariant turns it into a managed Object before the normal index
      ' setter runs, so the pointer must refer to a valid VARIANT.
      mtdExtraVeldDataOpIndexSet(parIndex, Marshal.GetObjectForNativeVariant(value))
    End Set
  End Property

    Public Sub mtdExtraVeldDataOpNaamSet(ByVal parNaam As String, ByVal parValue As Object)
        Try
            Dim mtdMethod As MethodInfo = varClsGWKlantType.GetMethod("mtdExtraVeldDataOpNaamSet")

            Dim prms(1) As Object

            prms(0) = parNaam

            prms(1) = parValue

            ' Positional arguments: the field name first, then the value, matching the inner
            ' method's parameter order.
            mtdMethod.Invoke(varClsGWKlant, prms)
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

  Public WriteOnly Property mtdExtraVeldDataOpNaamSetVariantPtr(parNaam As String) As IntPtr
    Set(ByVal value As IntPtr)
      ' Same conversion as the index variant, then forwarded by name; any exception from the name
      ' setter arrives already unwrapped.
      mtdExtraVeldDataOpNaamSet(parNaam, Marshal.GetObjectForNativeVariant(value))
    End Set
  End Property

    Public Function mtdExtraVeldDataTypeOpIndexGet(ByVal parIndex As Integer) As enmGWayDataType
        Try
            Dim mtdMethod As MethodInfo = varClsGWKlantType.GetMethod("mtdExtraVeldDataTypeOpIndexGet")

            Dim prms(0) As Object

            prms(0) = parIndex

            ' CType converts the boxed result to enmGWayDataType by value, so the inner data-type
            ' values must match this enum's members.
            Return CType(mtdMethod.Invoke(varClsGWKlant, prms), enmGWayDataType)
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    Public Function mtdExtraVeldDataTypeOpNaamGet(ByVal parNaam As String) As enmGWayDataType
        Try
            Dim mtdMethod As MethodInfo = varClsGWKlantType.GetMethod("mtdExtraVeldDataTypeOpNaamGet")

            Dim prms(0) As Object

            prms(0) = parNaam

            ' Lets a caller check the type before reading or writing a field by name, since the
            ' data getters return an unconverted Object.
            Return CType(mtdMethod.Invoke(varClsGWKlant, prms), enmGWayDataType)
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>
    ''' In een string wordt een lijst van koppelingen van de klant-kortingsgroep teruggegeven.
    ''' </summary>
    ''' <returns>Lijst van SortOmschrijving;SortCode</returns>
    Public Function mtdGWayKlantKortinggroepLijst() As String
        Try
            Dim mtdMethod As MethodInfo = varClsGWKlantType.GetMethod("mtdGWayKlantKortinggroepLijst")

            ' The list string is built by the inner object; CStr turns a Nothing result into
            ' Nothing rather than an empty string.
            Return CStr(mtdMethod.Invoke(varClsGWKlant, New Object() {}))
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    Public Function mtdGwayDoorlopendeIncassoLijst(ByVal parRelatieCode As Integer) As String
        Try
            Dim mtdMethod As MethodInfo = varClsGWKlantType.GetMethod("mtdGwayDoorlopendeIncassoLijst")

            Dim prms(0) As Object

            prms(0) = parRelatieCode

            ' Takes the relation code explicitly instead of using prpRelatieCode, so it can query
            ' a customer other than the one currently loaded.
            Return CStr(mtdMethod.Invoke(varClsGWKlant, prms))
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function


    Public Sub mtdGwayDoorlopendeIncassoToevoegen(ByVal parRelatieCode As Integer, _
                ByVal parIncassoSoort As enmGWayIncassoSoort, ByVal parOmschrijving As String, _
                ByVal parMachtigingsDatum As Date, ByVal parKenmerk As String)
        Try
            Dim mtdMethod As MethodInfo = varClsGWKlantType.GetMethod("mtdGwayDoorlopendeIncassoToevoegen")

            ' Five elements, upper bound 4, filled in parameter order: relation code, incasso
            ' kind, description, mandate date, reference; swapping any two would pass values to
            ' the wrong inner parameter.
            Dim prms(4) As Object

            prms(0) = parRelatieCode

            prms(1) = parIncassoSoort

            prms(2) = parOmschrijving

            ' The Date is boxed as a DateTime value; no check against today or other dates is made
            ' here.
            prms(3) = parMachtigingsDatum

            prms(4) = parKenmerk

            mtdMethod.Invoke(varClsGWKlant, prms)
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub


    Public Sub mtdGwayDoorlopendeIncassoWijzigen(ByVal parMandaadId As Integer, _
                ByVal parOmschrijving As String, ByVal parMachtigingsDatum As Date, _
                ByVal parKenmerk As String, ByVal parWijzigSequenceType As Boolean)
        Try
            Dim mtdMethod As MethodInfo = varClsGWKlantType.GetMethod("mtdGwayDoorlopendeIncassoWijzigen")

            ' Unlike Toevoegen, the first argument here is the mandate ID, not a relation code,
            ' and there is no incasso kind; the final Boolean is passed through to the inner
            ' method.
            Dim prms(4) As Object

            prms(0) = parMandaadId

            prms(1) = parOmschrijving

            prms(2) = parMachtigingsDatum

            prms(3) = parKenmerk

            prms(4) = parWijzigSequenceType

            mtdMethod.Invoke(varClsGWKlant, prms)
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub


    Public Sub mtdGwayDoorlopendeIncassoIntrekken(ByVal parMandaadId As Integer, _
                        ByVal parIntrekkingsDatum As Date)
        Try
            Dim mtdMethod As MethodInfo = varClsGWKlantType.GetMethod("mtdGwayDoorlopendeIncassoIntrekken")

            ' Two elements: mandate ID, then withdrawal date, in the inner method's order.
            Dim prms(1) As Object

            prms(0) = parMandaadId

            prms(1) = parIntrekkingsDatum

            mtdMethod.Invoke(varClsGWKlant, prms)
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Sub

    Public Function mtdGWayMandaadHistorieAantal(relatieCode As Integer) As Integer
        Try
            Dim mtdMethod As MethodInfo = varClsGWKlantType.GetMethod("mtdGWayMandaadHistorieAantal")

            Dim prms(0) As Object

            prms(0) = relatieCode

            ' CInt turns a Nothing result into 0, so a relation without history and one the inner
            ' object cannot find both read as 0 here.
            Return CInt(mtdMethod.Invoke(varClsGWKlant, prms))
        Catch ex As Exception
            Throw ex.InnerException
        End Try
    End Function

    Sub New()
        ' Runs after the shared constructor has finished, so the assembly reference prepared by
        ' Support is in place before this instance is built.
        MyBase.New()

        ' Creates the gateway's own customer object in the current AppDomain, using the assembly
        ' named by Support._AssemblyName and the type's parameterless constructor. The type name
        ' is matched only as a string, so renaming or moving FendaVelGatewayInterface.clsGWKlant
        ' fails here at run time, not at build time. Each wrapper gets its own gateway instance.
        varClsGWKlant = AppDomain.CurrentDomain.CreateInstanceAndUnwrap(Support._AssemblyName, _
                                                                        "FendaVelGatewayInterface.clsGWKlant")

        ' Cached once per instance; every later member lookup uses this type, so the inner object
        ' must not be replaced without refreshing this field too.
        varClsGWKlantType = varClsGWKlant.GetType
    End Sub

    ''' <summary>
    ''' Runs once, before the first clsGWKlant is constructed. Support.InitializeFendaVelReference
    ''' has therefore finished before New reads Support._AssemblyName. If this work moves into the
    ''' instance constructor, it must still come before CreateInstanceAndUnwrap.
    ''' </summary>
    Shared Sub New()
        Support.InitializeFendaVelReference()
    End Sub
End Class
