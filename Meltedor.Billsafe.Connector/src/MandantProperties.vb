Namespace Utils
    ''' <summary>
    ''' Mandant properties the article upload reads by name. A name whose setting other code reads
    ''' by number carries that number; the others are on/off switches (-1 = on) of their own.
    ''' </summary>
    Public Enum MandantProperties
        Pfad_UebertragungsFehler = 71067
        BilderUebertragen = 71088
        Demo_ArtikelAufShopUebertragen = 71103
        VariantenItemMatrix = 71125
        LagTyp = 71138
        PreisgruppeBerechnen = 71144
        BilderMitUebertragen = 71307
        DownloadsMitUebertragen = 71309
        EinkaufspreisverwendenVarianten = 71368
        NetRequestInsert = 71401
        ArtikelIstBezeichnungSchrift
        Artikelsteuersatz
        ArtikelPageTitle
        ArtikelHerstellerID
        ArtikelKurztext
        ArtikelLangtext
        ArtikelHinzufuegen
        ArtikelAktiv
        Highlight
        Keywords
        UebertragenKategorieUpdaten
        Ausverkaufsliste
        ArtikelIstUebersetzung
        Prop_Artikel_Links
        Prop_Artikel_Zubehoer
        Prop_Artikel_AehnlicheArtikel
        Prop_Item_Eigenschaften
        UebertragenEinkaufspreisVarianten
        BestandUebertragen
        VersandkostenFrei
        EANUebertragen
        Preisuebertragung_Variante
        UebergabeAttribute
        LieferzeitwertUebertragen
        PrioHstNr
        GewichtVerwenden
        Einheit
        MindestAnzahl
        BreiteUebertragen
        LaengeUebertragen
        HoeheUebertragen
        Preiseinheit
        Referenzeinheit
        Packinhalt
        DefaultPreisueberragung
        RabattsatzUebergeben
        DefaultImagePath
        DefaultDownloadPath
    End Enum
End Namespace
