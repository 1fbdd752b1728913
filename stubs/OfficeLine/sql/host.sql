-- Stand-in for the Office Line database: the host ERP's tables (KHK*, USys*) in their plainest form,
-- only the columns the add-on and the stand-in's business objects use. Booleans are smallint (-1/0),
-- texts citext (case-insensitive like the ERP's collation), amounts numeric(19,4).
CREATE TABLE khkmandanten (
    Mandant smallint NOT NULL, Jahr smallint NOT NULL DEFAULT 0, Eigenschaft int NOT NULL,
    Wert citext, Bezeichnung citext,
    PRIMARY KEY (Mandant, Jahr, Eigenschaft));

CREATE TABLE khkgruppen (
    Mandant smallint NOT NULL, Typ int NOT NULL, Gruppe citext NOT NULL, Bezeichnung citext,
    PRIMARY KEY (Mandant, Typ, Gruppe));

CREATE TABLE khktan (
    Mandant smallint NOT NULL, Tabelle citext NOT NULL, Tan int NOT NULL DEFAULT 0,
    PRIMARY KEY (Mandant, Tabelle));

CREATE TABLE khkartikel (
    Mandant smallint NOT NULL, Artikelnummer citext NOT NULL,
    Bezeichnung1 citext, Bezeichnung2 citext, Artikelgruppe citext, Variante citext,
    Steuerklasse smallint DEFAULT 1, Hersteller citext, HArtikelnummer citext,
    Basismengeneinheit citext, Lagermengeneinheit citext, Verkaufsmengeneinheit citext, Grundpreiseinheit citext,
    GrundpreisBasis numeric(19,4) DEFAULT 1, UmrechnungsFaktorLME numeric(19,4) DEFAULT 1,
    UmrechnungsfaktorVK numeric(19,4) DEFAULT 1, UmrechnungsfaktorGP numeric(19,4) DEFAULT 1,
    Stuecklistentyp smallint DEFAULT 0, Langtext text, Dimensionstext text,
    Breite numeric(19,4), Laenge numeric(19,4), Hoehe numeric(19,4),
    USER_WebshopName citext, USER_jaldetoWebshopLieferzeit citext,
    USER_jaldetoWebshopArtikelInsert smallint DEFAULT 0, USER_jaldetoWebshopArtikelUpdate smallint DEFAULT 0,
    PRIMARY KEY (Mandant, Artikelnummer));

CREATE TABLE khkartikelvarianten (
    Mandant smallint NOT NULL, Artikelnummer citext NOT NULL, AuspraegungID int NOT NULL DEFAULT 0,
    Lagerbestand numeric(19,4) DEFAULT 0, LagerbestandOhneDispo numeric(19,4) DEFAULT 0,
    LagerbestandVerfuegbar numeric(19,4) DEFAULT 0, Meldebestand numeric(19,4) DEFAULT 0,
    ABCKlasse citext, EANNummer citext, Gewicht numeric(19,4), GewichtLME numeric(19,4),
    HatZubehoer smallint DEFAULT 0, Hauptlieferant citext, Wiederbeschaffungszeit smallint,
    MittlererEK numeric(19,4), LetzterEK numeric(19,4), KalkulatorischerEK numeric(19,4),
    PRIMARY KEY (Mandant, Artikelnummer, AuspraegungID));

CREATE TABLE khkvarianten (
    Mandant smallint NOT NULL, Variante citext NOT NULL, Auspraegungen smallint,
    BezAuspraegung1 citext, BezAuspraegung2 citext,
    PRIMARY KEY (Mandant, Variante));

CREATE TABLE khkvariantenauspraegungen (
    Mandant smallint NOT NULL, AuspraegungID int NOT NULL, Variante citext,
    Auspraegung1 citext, Auspraegung2 citext,
    PRIMARY KEY (Mandant, AuspraegungID));

CREATE TABLE khkartikelstueckliste (
    Mandant smallint NOT NULL, Stueckliste citext NOT NULL, Element citext NOT NULL,
    AuspraegungID int NOT NULL DEFAULT 0, Menge numeric(19,4));

CREATE TABLE khkartikelzubehoer (
    Mandant smallint NOT NULL, Ursprungsnummer citext NOT NULL, Zubehoernummer citext NOT NULL);

CREATE TABLE khkartikelbezeichnung (
    Mandant smallint NOT NULL, Artikelnummer citext NOT NULL, Sprache citext NOT NULL,
    Bezeichnung1 citext, Bezeichnung2 citext,
    PRIMARY KEY (Mandant, Artikelnummer, Sprache));

CREATE TABLE khkpreislisten (
    Mandant smallint NOT NULL, ID int NOT NULL, Basisliste int, IstBruttopreis smallint DEFAULT 0,
    PRIMARY KEY (Mandant, ID));

CREATE TABLE khkpreislistenartikel (
    Mandant smallint NOT NULL, ListeID int NOT NULL, Artikelnummer citext NOT NULL,
    AuspraegungID int NOT NULL DEFAULT 0, AbMenge numeric(19,4) NOT NULL DEFAULT 0, Einzelpreis numeric(19,4));

CREATE TABLE khklagerorte (
    Mandant smallint NOT NULL, Lagerkennung citext NOT NULL,
    IstSperrlager smallint DEFAULT 0, IstDispoLager smallint DEFAULT -1,
    PRIMARY KEY (Mandant, Lagerkennung));

CREATE TABLE khklagerplaetze (
    Mandant smallint NOT NULL, PlatzID int NOT NULL, Lagerkennung citext,
    PRIMARY KEY (Mandant, PlatzID));

CREATE TABLE khklagerplatzbestaende (
    Mandant smallint NOT NULL, PlatzID int NOT NULL, Artikelnummer citext NOT NULL,
    AuspraegungID int NOT NULL DEFAULT 0, Bestand numeric(19,4) DEFAULT 0, Lagerkennung citext,
    PRIMARY KEY (Mandant, PlatzID, Artikelnummer, AuspraegungID));

CREATE TABLE khkdispoartikel (
    Mandant smallint NOT NULL, Artikelnummer citext NOT NULL, AuspraegungID int NOT NULL DEFAULT 0,
    Type smallint NOT NULL, Liefertermin timestamp, Menge numeric(19,4));

CREATE TABLE khkvkbelegarten (
    Kennzeichen citext PRIMARY KEY, Bezeichnung citext, Erfassungsart int,
    GGBestellt smallint DEFAULT 0, GGGeliefert smallint DEFAULT 0, GGBerechnet smallint DEFAULT 0,
    GGBerechnetWirkung smallint DEFAULT 0, Disposition smallint DEFAULT 0, FibuUebergabe smallint DEFAULT 0);

CREATE TABLE khkekbelegarten (
    Kennzeichen citext PRIMARY KEY, Bezeichnung citext, GGBestellt smallint DEFAULT 0, GGGeliefert smallint DEFAULT 0,
    GGBerechnet smallint DEFAULT 0, GGBerechnetWirkung smallint DEFAULT 0, Disposition smallint DEFAULT 0, FibuUebergabe smallint DEFAULT 0);

CREATE TABLE khkekbelege (
    Mandant smallint NOT NULL, BelID int GENERATED BY DEFAULT AS IDENTITY PRIMARY KEY,
    Belegkennzeichen citext, Belegdatum timestamp, Periode int, Kto citext, Wkz citext, Bruttobetrag numeric(19,4),
    ReferenzBelID int, Zahlungskond citext, Inkassoart smallint);

CREATE TABLE khkekbelegepositionen (
    Mandant smallint NOT NULL, BelPosID int GENERATED BY DEFAULT AS IDENTITY PRIMARY KEY, BelID int NOT NULL,
    VorPosID int, Position int, Positionstyp smallint, Artikelnummer citext, AuspraegungID int DEFAULT 0,
    Menge numeric(19,4), Steuercode int);

CREATE TABLE khkvkbelege (
    Mandant smallint NOT NULL, BelID int GENERATED BY DEFAULT AS IDENTITY PRIMARY KEY,
    Belegkennzeichen citext, Belegnummer int, Belegdatum timestamp, Periode int, Kto citext, Wkz citext,
    Fremdwaehrungskurs numeric(19,6), Bruttobetrag numeric(19,4), Bearbeiter citext, ReferenzBelID int,
    A0Anrede citext, A0Name1 citext, A0Name2 citext, A0Strasse citext, A0Postleitzahl citext, A0Ort citext,
    A0Land citext, A0Zusatz citext,
    A1Anrede citext, A1Name1 citext, A1Name2 citext, A1Strasse citext, A1Postleitzahl citext, A1Ort citext,
    A1Land citext, A1Zusatz citext,
    USER_jaldetoWebshopBestellID int, USER_jaldetoWebshopStatusStorno smallint DEFAULT 0, USER_Trackingcode citext,
    Zahlungskond citext, Inkassoart smallint);

CREATE TABLE khkvkvorgaengepositionen (
    Mandant smallint NOT NULL, VorPosID int GENERATED BY DEFAULT AS IDENTITY PRIMARY KEY,
    Artikelnummer citext, AuspraegungID int DEFAULT 0,
    GGBestellt numeric(19,4) DEFAULT 0, GGGeliefert numeric(19,4) DEFAULT 0, GGBerechnet numeric(19,4) DEFAULT 0);

CREATE TABLE khkvkbelegepositionen (
    Mandant smallint NOT NULL, BelPosID int GENERATED BY DEFAULT AS IDENTITY PRIMARY KEY,
    BelID int NOT NULL, VorPosID int, Position int, Positionstyp smallint,
    Artikelnummer citext, AuspraegungID int DEFAULT 0, Bezeichnung1 citext,
    Menge numeric(19,4), MengeBasis numeric(19,4), Einzelpreis numeric(19,4),
    Rabatt numeric(19,4) DEFAULT 0, RabattBetrag numeric(19,4) DEFAULT 0, USER_Bestellnummer citext,
    Steuercode int);

CREATE TABLE khklagerplatzbuchungen (
    Mandant smallint NOT NULL, BuchungsHandle int GENERATED BY DEFAULT AS IDENTITY PRIMARY KEY, PlatzID int,
    Artikelnummer citext, AuspraegungID int DEFAULT 0, Menge numeric(19,4));

CREATE TABLE khkvkbelegepositionenseriennr (
    Mandant smallint NOT NULL, BelPosID int NOT NULL, Seriennummer citext NOT NULL);

CREATE TABLE khkadressen (
    Mandant smallint NOT NULL, Adresse int GENERATED BY DEFAULT AS IDENTITY,
    Matchcode citext, Anrede citext, Ansprache citext, Name1 citext, Name2 citext,
    LieferStrasse citext, LieferPLZ citext, LieferOrt citext, LieferLand citext, LieferZusatz citext,
    Telefon citext, Telefax citext, EMail citext, Memo text, Erstkontakt timestamp,
    USER__jaldetoShopCustomerNumber citext, USER_Newsletter smallint DEFAULT 0,
    A1Besteuerung smallint DEFAULT 0, Aktiv smallint DEFAULT -1, Abladestelle citext, Auswertungskennzeichen citext,
    Gruppe citext, Homepage citext, Kategorie citext, Mobilfunk citext, PostStrasse citext, PostPLZ citext,
    PostOrt citext, PostLand citext, PostZusatz citext, Referenz citext, Sprache citext, Werkschluessel citext,
    PRIMARY KEY (Mandant, Adresse));

CREATE TABLE khkkontokorrent (
    Mandant smallint NOT NULL, Kto citext NOT NULL, KtoArt citext DEFAULT 'D', Adresse int, Matchcode citext,
    Preiskennzeichen smallint DEFAULT 0, Zahlungskond citext, Versand citext, Lieferbedingung citext,
    EUUStID citext, USER_jaldetoWebshopKunde smallint DEFAULT 0,
    Preisliste int, Rabattliste int, TransferSchemaID int, Aktiv smallint DEFAULT -1, Bebuchbarkeit smallint DEFAULT 0,
    Besteuerung smallint DEFAULT 0, EUDreiecksgeschaeft smallint DEFAULT 0, Inkassoart smallint DEFAULT 0,
    IstGesperrt smallint DEFAULT 0, Liefermoral smallint DEFAULT 0, Mahnwesen smallint DEFAULT 0,
    Nettobedingung smallint DEFAULT 0, Provisionsfaehig smallint DEFAULT 0, Skontobedingung1 smallint DEFAULT 0,
    Skontobedingung2 smallint DEFAULT 0, Teillieferungen smallint DEFAULT 0, Zahlungsavis smallint DEFAULT 0,
    Zahlungsmoral smallint DEFAULT 0, Zahlungsverkehr smallint DEFAULT 0, Kreditlimit numeric(19,4) DEFAULT 0,
    Rabattsatz numeric(19,4) DEFAULT 0, Skontoprozent1 numeric(19,4) DEFAULT 0, Skontoprozent2 numeric(19,4) DEFAULT 0,
    LetzteMahnung timestamp, LetzterUmsatz timestamp, ABCKlasse citext, Auswertungskennzeichen citext,
    DataNormLiefKuerzel citext, Erloescode citext, EULand citext, Formularvariante citext, GegenKto citext,
    Geschaeftsart citext, Gruppe citext, Kostenstelle citext, Kostentraeger citext, KtoTyp citext, KundenSteuerNr citext,
    Rabattgruppe citext, Rechnungsempfaenger citext, Rechnungskreis citext, Referenznummer citext, Sammelkto citext,
    Tour citext, Verkehrszweig citext, Vertreter citext, WKz citext,
    PRIMARY KEY (Mandant, Kto));

CREATE TABLE khkadressenverweise (
    Mandant smallint NOT NULL, Adresse int NOT NULL, Verweis citext, Kategorie smallint);

CREATE TABLE khkwaehrungen (
    Mandant smallint NOT NULL, Wkz citext NOT NULL, Kurs numeric(19,6), PRIMARY KEY (Mandant, Wkz));

CREATE TABLE khkansprechpartner (
    Mandant smallint NOT NULL, Nummer int GENERATED BY DEFAULT AS IDENTITY, Adresse int,
    Anrede citext, Ansprechpartner citext, Vorname citext, Nachname citext,
    Telefon citext, Telefax citext, EMail citext, USER_jaldetoWebshopAP smallint DEFAULT 0,
    PRIMARY KEY (Mandant, Nummer));

CREATE TABLE khkbankverbindungend (
    Mandant smallint NOT NULL, ID int NOT NULL, Adresse int, Attribut smallint,
    Zahlung smallint DEFAULT 0, Lastschrift smallint DEFAULT 0,
    ZahlungStandard smallint DEFAULT 0, LastschriftStandard smallint DEFAULT 0,
    Matchcode citext, IBAN citext, Swift citext, Institut citext, Lastschriftkennzeichen citext,
    Konto citext, BLZ citext,
    PRIMARY KEY (Mandant, ID));

CREATE TABLE khksteuerklassen (
    Steuerklasse smallint NOT NULL, Land citext NOT NULL DEFAULT '*', Lieferung int,
    PRIMARY KEY (Steuerklasse, Land));

CREATE TABLE khksteuertabelle (
    Steuercode int PRIMARY KEY, Land citext, Steuersatz numeric(19,4), AltBuchenAuf int,
    GueltigAb timestamp, ErneutGueltigAb timestamp, ErneutVerwenden smallint DEFAULT 0);

CREATE TABLE usysclassfields (
    Class citext NOT NULL, Field citext NOT NULL, ComboBoxSource citext, ComboBoxMode smallint,
    PRIMARY KEY (Class, Field));

CREATE TABLE usysuserdefinedgroups (
    ID int PRIMARY KEY, Property citext);

CREATE TABLE khkbuchungsjournal (
    ID int GENERATED BY DEFAULT AS IDENTITY PRIMARY KEY, Mandant smallint NOT NULL, Journal int, Periode int,
    KontoSoll citext, KontoHaben citext, BuchungsBetrag numeric(19,4), Wkz citext, SteuerCode int,
    SteuerBetrag numeric(19,4), BelegNummer citext, BuchungsText citext, BelegDatum timestamp,
    BuchungsDatum timestamp, Attribut int,
    SitzungsHandle int, AdressHandle int);

CREATE TABLE khkbuchungssitzungen (
    Mandant smallint NOT NULL, SitzungsHandle int GENERATED BY DEFAULT AS IDENTITY PRIMARY KEY, Periode int,
    Bezeichnung citext, Datum timestamp, Journal int, Status int, Benutzer citext);
