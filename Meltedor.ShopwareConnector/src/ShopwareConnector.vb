Imports Sagede.OfficeLine.Engine
Imports OLSysIInterop81
Imports jaldeto.Shopware81
Imports Sagede.OfficeLine.Data.Entities.Main
Imports Sagede.OfficeLine.Data
Imports Sagede.Shared.Core
Imports Sagede.Core.Tools

Imports System.Runtime.InteropServices
Imports Meltedor.Billsafe.Connector

''' <summary>
''' Serves as a COM-visible entry point through which a host program drives a Shopware shop. Most
''' methods pass their arguments to a helper routine, or open a modal dialog form, and add little
''' logic of their own. State that these routines and forms share sits in Shared fields, reached as
''' ShopwareConnector. This state covers the engine Mandant, application date, calendar week,
''' warehouse selection, connection ID and log paths. InitMandant (for COM callers) or
''' InitMandantNET (for .NET callers) has to run first, because BildUpload, SetBillsafe and
''' UpdateBestellungen use _mandant directly. All instances see the same fields, so the last Init
''' call decides which mandant every later call works on.
''' </summary>
<ComClass()>
Public Class ShopwareConnector

#Region "COM-Interface"
    ''' <summary>
    ''' Parameterless public constructor, which COM clients need in order to create the class. It
    ''' sets no state, so an Init method must follow before any work is done.
    ''' </summary>
    Public Sub New()
    End Sub 'New

#End Region

    ''' <summary>
    ''' Shared, so one mandant serves every instance and every helper that reads
    ''' ShopwareConnector._mandant. It stays Nothing until InitMandant or InitMandantNET assigns it.
    ''' </summary>
    <ComVisible(True)>
    Public Shared _mandant As Sagede.OfficeLine.Engine.Mandant

    ''' <summary>
    ''' COM entry point. It unwraps the interop mandant into the engine Mandant and fills the shared
    ''' date, warehouse and connection fields. DirectCast throws InvalidCastException if the
    ''' argument is not the Interop81 Mandant class. The log paths keep their default values on this
    ''' path.
    ''' </summary>
    Sub InitMandant(ByVal Mandant As OLSysIInterop81.Mandant, ByVal piConnID As Integer, Optional ByVal pdtAppDate As DateTime = Nothing, Optional ByVal piAppDateKW As Integer = Nothing)
        '   Setzen aller benötigten Werte der API

        ShopwareConnector._mandant = DirectCast(Mandant, Sagede.OfficeLine.Interop81.Mandant).GetRealObject

        'appDate und appDateKW als globale Variablen
        If pdtAppDate <> Nothing Then
            ' Reached only when a date was passed. An omitted date arrives as Nothing, which for
            ' DateTime is its minimum value, so it takes the Else branch and uses today's date at
            ' midnight.
            ShopwareConnector.dtAppDate = pdtAppDate
        Else
            ShopwareConnector.dtAppDate = Now.Date
        End If
        ' The optional week defaults to Nothing, which is 0 for an Integer. An omitted or
        ' non-positive week therefore leaves the earlier shared value unchanged, which is 0 on
        ' first use.
        If piAppDateKW > 0 Then
            ShopwareConnector.iAppDateKW = piAppDateKW
        End If


        Dim lookup As GenericDataLookup
        ' Builds a lookup on the mandant's main connection and reads the Lagerauswahl column of
        ' this mandant's webshop settings row into sLager.
        lookup = New GenericDataLookup(ShopwareConnector._mandant.MainDevice.GenericConnection)
        sLager = ConversionHelper.ToString(lookup.GetString("Lagerauswahl", "jaldetoWebshop", "Mandant=" & ShopwareConnector._mandant.Id))

        ' Only InitMandant stores the connection ID; InitMandantNET leaves iConnID as it was.
        iConnID = piConnID
    End Sub

    ''' <summary>
    ''' .NET entry point. It takes the engine Mandant directly and always uses today as the
    ''' application date. Unlike InitMandant, it also derives the log paths, and it leaves
    ''' iAppDateKW and iConnID untouched.
    ''' </summary>
    Public Sub InitMandantNET(ByVal Mandant As Sagede.OfficeLine.Engine.Mandant, Optional ByVal pbSQLLog As Boolean = True)
        ShopwareConnector._mandant = Mandant
        ShopwareConnector.dtAppDate = Now.Date
        Dim lookup As GenericDataLookup
        lookup = New GenericDataLookup(ShopwareConnector._mandant.MainDevice.GenericConnection)


        ' Same lookup as in InitMandant, so both entry points fill sLager the same way.
        sLager = ConversionHelper.ToString(lookup.GetString("Lagerauswahl", "jaldetoWebshop", "Mandant=" & ShopwareConnector._mandant.Id))

        ' The value of mandant property 71067 is used as a directory prefix and joined without a
        ' separator. For example, a value of D:\Shop\ yields D:\Shop\Log.log, so the stored value
        ' has to end with a backslash.
        sPathServiceLog = ConversionHelper.ToString(ShopwareConnector._mandant.PropertyManager.GetValue(71067)) & "Log.log"
        sPathServiceLogDetail = ConversionHelper.ToString(ShopwareConnector._mandant.PropertyManager.GetValue(71067)) & "LogDetail.log"

        ShopwareConnector.bSQLLog = False
    End Sub

    Public Shared bSQLLog As Boolean = False


#Region "Globale:"
    ''' <summary>
    ''' Integer flags kept for the whole process; nothing in this class assigns or reads them.
    ''' </summary>
    Public Shared bBestellstatus As Integer
    Public Shared bDubletten As Integer
    Public Shared bWebshop As Integer
    Public Shared bLager As Integer

    Public Shared bLFRG As Integer
    Public Shared bSubshops As Integer
    Public Shared bShopware4 As Integer
    Public Shared bCrossSelling As Integer
    Public Shared bKundenmanagement As Integer
    ''' <summary>
    ''' Application date and calendar week, filled by the Init methods and read by the helpers
    ''' through the class name.
    ''' </summary>
    Public Shared dtAppDate As Date
    Public Shared iAppDateKW As Integer
    Public Shared sLager As String
    Public Shared iConnID As Integer
    ''' <summary>
    ''' Fixed default log paths. Only InitMandantNET replaces them; after InitMandant these defaults
    ''' stay in use.
    ''' </summary>
    Public Shared sPathServiceLog As String = "C:\tmp\ShopwareService\Log.log"
    Public Shared sPathServiceLogDetail As String = "C:\tmp\ShopwareService\LogDetail.log"
#End Region

#Region "Allgemein"

    ''' <summary>
    ''' Runs VergleichLagerbestand once with fixed arguments and returns the constant text
    ''' regardless of what that call did.
    ''' </summary>
    Public Function jaldetoTest() As String
        Dim sTest As String = "Test Shopware"

        VergleichLagerbestand("00200050", 0, 263, 0)

        Return sTest
    End Function

#Region "Import"
    Sub ReadOrders()
        IReadOrders()
    End Sub 'ReadOrders

    Sub UpdateOrders()
        ' Fully qualified because inside this class the bare name UpdateOrders binds to this Sub
        ' itself, which would make it call itself.
        Meltedor.ShopwareConnector.UpdateOrders.IUpdateOrders()
    End Sub 'UpdateOrders
#End Region
#End Region

#Region "Category/KAT"
    Sub UpdateOrderByID(ByVal OrderID As Integer, ByVal OrderStatusId As Integer)
        ' Qualified for the same reason as in UpdateOrders: the class member of that name hides
        ' the target.
        Meltedor.ShopwareConnector.UpdateOrders.IUpdateOrderByID(OrderID, OrderStatusId)
    End Sub 'UpdateOrderByID

    Sub UpdateOrderByOrderNumber(ByVal OrderNumber As Integer, ByVal OrderStatusId As Integer, Optional ByVal bDCM As Boolean = False)
        Meltedor.ShopwareConnector.UpdateOrders.IUpdateOrderByOrderNumber(OrderNumber, OrderStatusId, bDCM)
    End Sub 'UpdateOrderByOrderNumber

    Sub UpdateOrderTrackingCodeByOrderNumber(ByVal OrderNumber As Integer, ByVal TrackingCode As String, Optional ByVal bDCM As Boolean = False)
        Meltedor.ShopwareConnector.UpdateOrders.IUpdateOrderTrackingCodeByOrderNumber(OrderNumber, TrackingCode, bDCM)
    End Sub 'UpdateOrderTrackingCodeByOrderNumber

    Sub AddCategory(ByVal catId As Integer, ByVal KatIdShop As Integer, ByVal WebshopID As Integer)
        IAddCategory(catId, KatIdShop, WebshopID)
    End Sub

    Sub DeleteCategory(ByVal catId As Integer)
        IDeleteCategory(catId)
    End Sub 'DeleteCategory

    Sub UpdateCategory(ByVal catId As Integer, ByVal KatIdShop As Integer)
        IUpdateCategory(catId, KatIdShop)
    End Sub 'UpdateCategory

#End Region

#Region "Artikel"
    Sub AddArticle(ByVal WebshopID As Integer, ByVal Artikelnummer As String, Optional ByVal ShopUpload As Boolean = False, Optional ByVal Demo As Boolean = False, Optional ByVal bService As Boolean = False)        'Anlegen von ArtNr mit Service

        IAddArticle(WebshopID, Artikelnummer, ShopUpload, Demo, bService)
    End Sub 'AddArticle


    Sub DeleteArticleByID(ByVal id As Integer, ByVal WithMedia As Boolean, ByVal WebshopID As Integer)
        IDeleteArticleById(id, WithMedia, WebshopID)
    End Sub 'DeleteArticleByID

    Sub UpdateArticle(ByVal WebshopID As Integer, ByVal Artikelnummer As String, Optional ByVal Abfrage As Boolean = False, Optional ByVal medien As Boolean = False, Optional ByVal Demo As Boolean = False, Optional ByVal bDCM As Boolean = False)
        IUpdateArticle(WebshopID, Artikelnummer, Abfrage, medien, Demo, bDCM)
    End Sub 'UpdateArticle

    Sub UpdateImages(ByVal WebshopID As Integer, ByVal Artikelnummer As String)
        ' Always passes False as the third argument; a COM caller has no way to change it.
        ' UpdateDownloads below does the same.
        IUpdateImages(WebshopID, Artikelnummer, False)
    End Sub

    Sub UpdateDownloads(ByVal WebshopID As Integer, ByVal Artikelnummer As String)
        IUpdateDownloads(WebshopID, Artikelnummer, False)
    End Sub


    Sub UpdateMedia(ByVal WebshopID As Integer, ByVal Artikelnummer As String, Optional ByVal Kat As Boolean = False)
        IUpdateMedia(WebshopID, Artikelnummer, Kat)
    End Sub

    Sub UpdateInstock(ByVal iMode As Integer, ByVal WebshopID As Integer, ByVal mitVarianten As Boolean, Optional ByVal Lagerkennung As String = "", Optional ByVal iKatID As Integer = 0)
        ''' <summary>
        ''' Update von Medien, Kurzbeschreibung und Bestand (Ausführbar aus OL)
        ''' </summary>
        ''' <param name="iMode"></param>
        ''' <param name="WebshopID"></param>
        ''' <param name="mitVarianten"></param>
        ''' <param name="Lagerkennung"></param> Wird im Massenupdate nicht benötigt, wird hier nicht angezeigt. 
        ''' <param name="iKatID"></param>
        ''' <remarks></remarks>
        IUpdateInstock(iMode, WebshopID, mitVarianten, Lagerkennung, iKatID)
    End Sub

    'Update durch Service
    Sub UpdateArticles(ByVal WebshopID As Integer, ByVal WithMedia As Boolean, ByVal geaendert As Boolean, Optional MediaUpload As Boolean = True)
        IUpdateArticles(WebshopID, WithMedia, geaendert, MediaUpload)
    End Sub 'UpdateArticles

    'Zukünftig einzusetzende Funktion zur Aktualisierung von Artikeln eines Artikels lt Kategorie im Subshop
    Sub UpdateArticlesByKatId(ByVal WebshopID As Integer, ByVal KatId As Integer, ByVal WithMedia As Boolean)
        IUpdateArticlesByKatId(WebshopID, KatId, WithMedia)
    End Sub 'UpdateArticlesByKatId

    Sub UpdatePrices(ByVal WebshopID As Integer, Optional ByVal KatID As Integer = 0)
        '' Variable mit Kategorieauswahl übergeben:
        '' KatID = 0 -> alle
        '' KatID > 0 -> Kategorieauswahl
        IUpdatePrices(WebshopID, KatID)
    End Sub
#End Region

#Region "Erstanmeldung"
    Sub AddDataFirstTime(ByVal WebshopID As Integer)
        IAddDataFirstTime(WebshopID)
    End Sub 'AddDataFirstTime
#End Region

#Region "Löschen von Bildern, Downloads"
    Sub DeleteImagesfromArticle(ByVal ShopID As Integer)
        iDeleteImagesfromArticle(ShopID)
    End Sub 'DeleteImagesfromArticle

    Sub DeleteDownloadsfromArticle(ByVal ShopID As Integer)
        iDeleteDownloadsfromArticle(ShopID)
    End Sub 'DeleteDownloadsfromArticle

#End Region

#Region "Fehlerprotokoll"
    Sub EndeFehlerprotokoll()
        ' Always passes an empty string to EndeFehlerTextFile, so the caller cannot choose the
        ' file.
        EndeFehlerTextFile("")
    End Sub

    Sub StartTextinFile(ByVal Datei As String)
        AnfangTextFile(Datei)
    End Sub

    Sub TextinFile(ByVal Text As String, ByVal Datei As String)
        TextinTextFile(Text, Datei)
    End Sub


#End Region

#Region "Subshop Kategorien"

    Sub AddSubshopCategories(ByVal WebshopID As Integer, ByVal StammKat As Integer, ByVal newWebshopID As Integer)
        add_CatId(WebshopID, StammKat, newWebshopID)
    End Sub
#End Region

#Region "Kundenmanagement Informationen aus Shopware holen -> Kundennummer"
    Function ReadCustomer(customerID As Integer) As String
        ReadCustomer = IReadCustomer(customerID)
    End Function
#End Region

#Region "Rechnungszahlung/Date"
    Public Function UpdatePaymentStatusByOrderID(orderID As Integer) As Boolean
        UpdatePaymentStatusByOrderID = IUpdatePaymentStatusByOrderID(orderID)

    End Function
    Public Function UpdateOpenOrdersPaymentStatus() As Boolean
        UpdateOpenOrdersPaymentStatus = IUpdateOpenOrdersPaymentStatus
    End Function

#End Region

#Region "EMail"
    Sub SendMail(ByVal Recipient As String, ByVal Subject As String, Optional ByVal Body As String = "")
        ISendMail(Recipient, Subject, Body)
    End Sub
#End Region

    ''' <summary>
    ''' Declared without an As clause, so it returns whatever GetFailArticle yields, typed as
    ''' Object.
    ''' </summary>
    Function FailArticle()
        FailArticle = GetFailArticle()
    End Function

    Sub Berechtigungen(ByVal KundenNr As String, ByVal Version As String)
        gPruefeBerechtigung(KundenNr, Version)
    End Sub

    Sub Create_EigenschaftenSets()
        Create_Artikeleigenschaften_Sets()
    End Sub

    Sub Delete_EigenschaftenSets(ByVal ID As Integer)
        Delete_Artikeleigenschaften_Sets(ID)
    End Sub
    Sub Update_EigenschaftenSets()
        Update_Artikeleigenschaften_Sets()
    End Sub

    Sub Lizenz_abrufen(ByVal KundenNr As String, ByVal Version As String)
        LizenzUpdate(KundenNr, Version)
    End Sub

    Sub Lizenz_pruefen(ByVal KundenNr As String, ByVal Version As String)
        Lizenzupdate_pruefen(KundenNr, Version)
    End Sub

    Sub Delete_Cache()
        IDelete_Cache()
    End Sub

    Sub XMLArticleIDImport(ByVal XMLFile As String)
        Dim XMLImport As frmXMLImport
        ' ShowDialog blocks until the user closes the form, so this call returns only after the
        ' import dialog is finished. Every other dialog-opening method here behaves the same way.
        XMLImport = New frmXMLImport(XMLFile)
        XMLImport.ShowDialog()
    End Sub

    Sub GetArticle(ByVal Artikelnummer As String)
        IGetArticle(Artikelnummer)
    End Sub

#Region "PDF-Rechnung Upload"
    Function PDFRechnungUpload(ByVal Datei As String) As Boolean
        PDFRechnungUpload = IPDFRechnungUpload(Datei)
    End Function

    Function PDFMultiUpload() As Boolean
        PDFMultiUpload = IPDFMultiUpload()
    End Function
#End Region

#Region "Export OL ? Webshop"

    Sub Kunden(ByVal Adresse As Integer, Optional ByVal Kto As String = "", Optional ByVal Zahlungsart As Integer = 5)
        IKunden(Adresse, Kto, Zahlungsart)
    End Sub

#End Region

#Region "Kundengruppen erstellen"
    Sub CreateKundengruppe(ByVal Kuerzel As String, Optional ByVal NameKG As String = "")
        ICreateKundegruppe(Kuerzel, NameKG)
    End Sub
#End Region

#Region "Kundengruppen updaten"
    Sub UpdateKundengruppe(ByVal Kuerzel As String, ByVal CustomerGroupID As Integer)
        IUpdateKundengruppe(Kuerzel, CustomerGroupID)
    End Sub
#End Region

#Region "Kundengruppen löschen"
    Sub DeleteKundengruppe(ByVal CustomerGroupID As Integer)
        IDeleteKundengruppe(CustomerGroupID)
    End Sub
#End Region

#Region "Kategorien auslesen"
    Sub GetCategory()
        Dim fGetCategories As frmGetCategories
        fGetCategories = New frmGetCategories()
        fGetCategories.ShowDialog()
    End Sub
#End Region

    Sub BildUpload(ByVal Datei As String, ByVal DateiPfad As String)
        ' The upload runs only when mandant property 71307, converted to Int32, compares equal to
        ' True; otherwise the call does nothing.
        If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71307)) = True Then
            IBildUpload(Datei, DateiPfad)
        End If
    End Sub
    Sub DownloadUpload(ByVal Datei As String, ByVal DateiPfad As String)
        ' Same gate as in BildUpload, but read from property 71309.
        If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71309)) = True Then
            IDownloadUpload(Datei, DateiPfad)
        End If
    End Sub
    ''' <summary>
    ''' No As clause, so the result of get_ServerDate is returned as Object.
    ''' </summary>
    Function ServerDate()
        ServerDate = get_ServerDate()
    End Function
    Sub APIUpload(ByVal Datei As String, ByVal DateiPfad As String)
        IAPIUpload(Datei, DateiPfad)
    End Sub
    Sub ImportSupplier()
        Dim fImportSuppliers As frmImportSuppliers
        fImportSuppliers = New frmImportSuppliers()
        fImportSuppliers.ShowDialog()
    End Sub

    Sub ImportUnits()
        Dim fImportUnits As frmImportUnits
        fImportUnits = New frmImportUnits()
        fImportUnits.ShowDialog()
    End Sub

#Region "Supplier"

    Sub CreateSupplier(ByVal Name As String, ByVal Link As String)

        ' Qualified because this Sub's own name would otherwise bind to itself. UpdateSupplier and
        ' DeleteSupplier below are qualified for the same reason.
        Meltedor.ShopwareConnector.CreateSupplier.ICreateSupplier(Name, Link)

    End Sub

    Sub UpdateSupplier(ByVal Name As String, ByVal Link As String, ByVal SupplierID As Integer)

        Meltedor.ShopwareConnector.UpdateSupplier.IUpdateSupplier(Name, Link, SupplierID)

    End Sub

    Sub DeleteSupplier(ByVal SupplierID As Integer)

        Meltedor.ShopwareConnector.DeleteSupplier.IDeleteSupplier(SupplierID)

    End Sub
#End Region
    Sub SetPaymentStatus(ByVal PaymentStatus As Integer, ByVal OrderID As Integer, Optional ByVal bMsg As Boolean = True)
        ISetPaymentStatus(PaymentStatus, OrderID, bMsg)
    End Sub
    Sub ImportArticles(ByVal WebshopID As Integer)
        Dim fImportArticles As frmImportArticles
        fImportArticles = New frmImportArticles(WebshopID)
        fImportArticles.ShowDialog()
    End Sub

    ''' <summary>
    ''' Fetches the payment instruction for a transaction and stores it as one new row linked to the
    ''' webshop order. Nothing is written when the login data cannot be read or the reply reports no
    ''' success.
    ''' </summary>
    Sub SetBillsafe(ByVal WebshopBestellID As Integer, ByVal transactionId As Integer)
        Dim billsafe As BillsafeConnector

        Dim cBCData As CBankData
        billsafe = New BillsafeConnector
        cBCData = New CBankData
        Dim rsWebshopBillsafe As IGenericRecordset

        ' Mandant properties 72201 to 72204 are passed as login data in that order. ReadLoginData
        ' must return True before getPaymentInstruction is called at all.
        If billsafe.ReadLoginData(_mandant.PropertyManager.GetValue(72201), _mandant.PropertyManager.GetValue(72202), _mandant.PropertyManager.GetValue(72203), _mandant.PropertyManager.GetValue(72204)) Then
            cBCData = billsafe.getPaymentInstruction(transactionId)
            If cBCData.success Then
                Try
                    ' Created inside Try, so an error while opening or inserting is shown to the
                    ' user instead of reaching the COM caller.
                    rsWebshopBillsafe = New GenericRecordset(_mandant.MainDevice)
                    ' WHERE 1=2 matches no row, so the open recordset holds only the table's
                    ' column layout, ready for AddNew to add a single fresh row.
                    rsWebshopBillsafe.Open("SELECT * FROM jaldetoWebshopBillsafe WHERE 1=2", False)

                    rsWebshopBillsafe.AddNew()
                    rsWebshopBillsafe("WebshopBestellID") = WebshopBestellID
                    rsWebshopBillsafe("Mandant") = _mandant.Id
                    rsWebshopBillsafe("Empfaenger") = cBCData.empfaenger
                    rsWebshopBillsafe("IBAN") = cBCData.IBAN
                    rsWebshopBillsafe("BIC") = cBCData.BIC
                    rsWebshopBillsafe("Bank") = cBCData.Bank
                    rsWebshopBillsafe("Betrag") = cBCData.Betrag
                    rsWebshopBillsafe("Verwendungszweck") = cBCData.Referenz
                    ' Writes the row. Any error from opening up to this point ends in the message
                    ' box below and is not rethrown, so the caller cannot tell whether the row was
                    ' stored.
                    rsWebshopBillsafe.Update()

                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Fehler Billsafe")
                Finally
                    ' Runs after both success and failure, so the recordset is closed whenever
                    ' this point is reached.
                    Call rsWebshopBillsafe.Close()
                    rsWebshopBillsafe = Nothing
                End Try

            End If
        End If
    End Sub

    Sub UpdateUSERAttr(ByVal sArtikel As String, ByVal iWebshopID As Integer)
        IUpdateUSERAttr(sArtikel, iWebshopID)
    End Sub

#Region "Rechnungszahlung/Datum DCM?"
    Sub SetPaymentClearedDate(ByVal BezahltAm As DateTime, ByVal OrderID As Integer)
        ISetPaymentClearedDate(BezahltAm, OrderID)
    End Sub
#End Region

#Region "Export Tracking-Codes an geänderten Lieferschein"
    Sub SetPosShipped(ByVal UpdateString As String, ByVal OrderID As Integer, Optional ByVal bDCM As Boolean = False)
        ISetPosShipped(UpdateString, OrderID, bDCM)
    End Sub
#End Region

#Region "Aufruf formEimport_Export"
    ''' <summary>
    ''' Aufruf der Form für Ein und Export Shopware-Artikel
    ''' </summary>
    ''' <param name="iMode"> IMode = 1 Export per XML aus Shopware; iMode = 2 Export per OL-Web-Umgebung; iMode = 3 Import per XML von Shopware; iMode = 4 Import per XML von Shopware</param>
    ''' <param name="Pfad"></param>
    ''' <param name="Backup"></param> '' kann weggelassen werden
    ''' <remarks></remarks>
    Sub ImportExport(ByVal iMode As Integer, ByVal Pfad As String, ByVal Backup As String)

        Dim frmXMLImportExport As frmXMLGrundlagen

        frmXMLImportExport = New frmXMLGrundlagen(iMode, Pfad, Backup)
        frmXMLImportExport.ShowDialog()
    End Sub
#End Region
#Region "Varianten löschen"
    Sub DeleteVarianten(ByVal sOrdernumber As String, ByVal iWebshopID As Integer)
        IDeleteVarianten(sOrdernumber, iWebshopID)
    End Sub
#End Region
    ''' <summary>
    ''' ''DCM-Massenupdate auslösen:   UpdateInstockDCM(32, "00100001",1,false)
    ''' </summary>
    ''' <param name="iWebshopID"></param>
    ''' <param name="sArtikelnummer"></param>
    ''' <param name="iAuspraegungID"></param>
    ''' <param name="bVar"></param>
    Sub UpdateInstockDCM(ByVal iWebshopID As Integer, ByVal sArtikelnummer As String, ByVal iAuspraegungID As Integer, ByVal bVar As Boolean)

        ' Qualified because the Sub UpdateInstockDCM hides the target of the same name, as in
        ' UpdateOrders.
        Call Meltedor.ShopwareConnector.UpdateInstockDCM.IUpdateInstockDCM(iWebshopID, sArtikelnummer, iAuspraegungID, bVar)

    End Sub

    ''' <summary>
    ''' Funktion "ReadCustomerAttr", die iCustomerID aus dem Shop anhand anhand iAttr ausliest. So bleibt der Zugriff auf alle Attributfelder später flexibel.
    ''' </summary>
    ''' <param name="iCustomerID,iAttr"></param>
    ''' <returns> Funktion Wert zurückgeben</returns>
    ''' <remarks></remarks>
    Function ReadCustomerAttr(iCustomerID As Integer, iAttr As Integer) As String
        ReadCustomerAttr = IReadCustomerAttr(iCustomerID, iAttr)
    End Function
    Sub ImportProperties(ByVal WebshopID As Integer)
        Dim fImportProperties As frmImportProperties

        fImportProperties = New frmImportProperties(WebshopID)
        fImportProperties.ShowDialog()

    End Sub

#Region "Service"
    Sub UpdateInstockService()
        ' Qualified for the same reason: the Sub UpdateInstockService would otherwise call itself.
        Meltedor.ShopwareConnector.UpdateInstockService.IUpdateInstockService()
    End Sub

    Sub ReadOrdersService()
        Call IReadOrdersService()
    End Sub

    Sub ServiceSettings()

        Dim fServiceSettings As frmServiceSettings

        fServiceSettings = New frmServiceSettings()
        fServiceSettings.ShowDialog()

    End Sub

    Sub MedienUploadNET(ByVal sArtikelnummer As String, ByVal iWebshopID As Integer, Optional ByVal bService As Boolean = False)
        UploadMedien(sArtikelnummer, iWebshopID, bService)
    End Sub
#End Region

#Region "MergeShop-Service"

    Function DeleteVariante(ByVal sOrdernumber As String, ByVal iWebshopID As Integer) As Boolean
        ' Unlike DeleteVarianten, this passes the Boolean outcome of IDeleteVariante back to the
        ' caller.
        Return IDeleteVariante(sOrdernumber, iWebshopID)
    End Function

#End Region
#Region "Seriennummern"
    Sub SetPosSerienNr(ByVal UpdateString As String, ByVal OrderID As Integer, Optional ByVal bDCM As Boolean = False)
        ISetPosSerienNr(UpdateString, OrderID, bDCM)
    End Sub
#End Region

    Sub ImportCrossSelling(ByVal WebshopID As Integer)
        Dim frmCrossSelling As frmImportCrossSelling

        frmCrossSelling = New frmImportCrossSelling(WebshopID)
        frmCrossSelling.ShowDialog()
    End Sub

    Sub ImportCategoryPositions(ByVal WebshopID As Integer)
        Dim fCategoryPos As frmImportCategoryPositions

        fCategoryPos = New frmImportCategoryPositions(WebshopID)
        fCategoryPos.ShowDialog()
    End Sub
    ''' <summary>
    ''' Order update of Meltedor.ShopwareServiceOrders.dll, loaded by name: that part references this one.
    ''' </summary>
    Sub UpdateBestellungen()
        ' Passing True to Type.GetType makes it throw when the assembly or type cannot be found,
        ' instead of handing Nothing to CreateInstance. The instance gets _mandant as its single
        ' constructor argument, so an Init method must have run first. UpdateOrders is then called
        ' late-bound through CallByName with no arguments.
        CallByName(Activator.CreateInstance(Type.GetType("Meltedor.ShopwareServiceOrders.MeltedorShopwareServiceOrders, Meltedor.ShopwareServiceOrders", True), _mandant), "UpdateOrders", CallType.Method)
    End Sub

End Class 'ShopwareConnector
