' Turns one article record into the values a webshop export needs. Each property takes the record
' and either reads its fields directly or looks values up in the database through a
' GenericDataLookup on the connection of _mandant.MainDevice, usually filtered by _mandant.Id.
' Text values are passed through ReplaceZeichen, with the flag True for HTML sources and False for
' plain text. Tax and Steuersatz both turn the record's Steuerklasse into a delivery tax code and
' then call getSteuercodeRek to reach the code valid at dtAppDate before reading its rate. Several
' outputs depend on numbered settings read from _mandant.PropertyManager, and yes/no flags come
' back as "1"/"0" or "true"/"false" strings.
Imports Sagede.Core.Tools
Imports Sagede.OfficeLine.Data

Partial Module ArticleValues
    Public durchlaeufe As Integer

    ''' <summary>
    ''' A non-empty USER_WebshopName from KHKArtikel for this client and article number always wins.
    ''' Otherwise the fallback depends on setting 71022: when it is -1 the name is Bezeichnung1 and
    ''' Bezeichnung2 joined by a space, e.g. "Shirt" and "Blue" give "Shirt Blue"; any other value
    ''' gives Bezeichnung1 alone.
    ''' </summary>
    Public ReadOnly Property Name(ByVal rs As IGenericRecordset) As String
        Get

            Dim iGenericConnection As IGenericConnection = DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection
            Dim genericDataLookup As New GenericDataLookup(iGenericConnection)
            Dim strName As String
            If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71022)) <> -1 Then

                ' Single quotes in the article number are doubled so the number fits inside the
                ' SQL string literal, e.g. O'Neil becomes O''Neil.
                strName = ConversionHelper.ToString(genericDataLookup.GetString("USER_WebshopName", "KHKArtikel", "Mandant= " & _mandant.Id & " and Artikelnummer='" & Replace(ConversionHelper.ToString(rs("Artikelnummer")), "'", "''") & "'"))

                ' This string comparison is true for any non-empty name.
                If strName > "" Then
                    Return Tools.ReplaceZeichen(strName)
                Else
                    Return Tools.ReplaceZeichen(ConversionHelper.ToString(rs("Bezeichnung1")))

                End If


            Else
                strName = ConversionHelper.ToString(genericDataLookup.GetString("USER_WebshopName", "KHKArtikel", "Mandant= " & _mandant.Id & " and Artikelnummer='" & Replace(ConversionHelper.ToString(rs("Artikelnummer")), "'", "''") & "'"))

                If strName > "" Then
                    Return Tools.ReplaceZeichen(strName)
                Else
                    Return Tools.ReplaceZeichen(ConversionHelper.ToString(rs("Bezeichnung1")) & " " & ConversionHelper.ToString(rs("Bezeichnung2")))

                End If


            End If
        End Get
    End Property
    ''' <summary>
    ''' Uses the same selection rules as Name, but puts "DEMO " in front after ReplaceZeichen has
    ''' run, so the prefix itself is never altered by the replacement. For example, "Shirt" becomes
    ''' "DEMO Shirt".
    ''' </summary>
    Public ReadOnly Property Name_Demo(ByVal rs As IGenericRecordset) As String
        Get

            Dim iGenericConnection As IGenericConnection = DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection
            Dim genericDataLookup As New GenericDataLookup(iGenericConnection)
            Dim strName As String
            If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71022)) <> -1 Then

                strName = ConversionHelper.ToString(genericDataLookup.GetString("USER_WebshopName", "KHKArtikel", "Mandant= " & _mandant.Id & " and Artikelnummer='" & Replace(ConversionHelper.ToString(rs("Artikelnummer")), "'", "''") & "'"))

                If strName > "" Then
                    strName = Tools.ReplaceZeichen(strName)
                    strName = "DEMO " & strName
                    Return strName
                Else
                    strName = Tools.ReplaceZeichen(ConversionHelper.ToString(rs("Bezeichnung1")))
                    strName = "DEMO " & strName
                    Return strName
                End If


            Else
                strName = ConversionHelper.ToString(genericDataLookup.GetString("USER_WebshopName", "KHKArtikel", "Mandant= " & _mandant.Id & " and Artikelnummer='" & Replace(ConversionHelper.ToString(rs("Artikelnummer")), "'", "''") & "'"))

                If strName > "" Then
                    strName = Tools.ReplaceZeichen(strName)
                    strName = "DEMO " & strName
                    Return strName
                Else
                    strName = Tools.ReplaceZeichen(ConversionHelper.ToString(rs("Bezeichnung1")) & " " & ConversionHelper.ToString(rs("Bezeichnung2")))
                    strName = "DEMO " & strName
                    Return strName

                End If


            End If

        End Get
    End Property
    ''' <summary>
    ''' Reads the delivery tax code (Lieferung) for the record's Steuerklasse with Land '*',
    ''' resolves it to the currently valid code and reads that code's rate. It then looks for a
    ''' SteuerID mapped to that rate for this client in the webshop tax-code table.
    ''' </summary>
    ReadOnly Property Tax(ByVal rs As IGenericRecordset) As Integer
        Get
            Dim iGenericConnection As IGenericConnection = DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection
            Dim genericDataLookup As New GenericDataLookup(iGenericConnection)

            Dim Steuercode As Int32 = Convert.ToInt32(genericDataLookup.GetDecimal("Lieferung", "KHKSteuerklassen", "Steuerklasse =" & rs("Steuerklasse") & " AND Land ='*'"))

            Steuercode = getSteuercodeRek(Steuercode)

            Dim Steuersatz As Decimal
            Steuersatz = genericDataLookup.GetDecimal("Steuersatz", "KHKSteuertabelle", "Steuercode =" & Steuercode & " AND Land ='*'")
            Dim iSteuerId As Integer
            ' The rate's decimal comma is replaced with a dot so that a value such as 2,5 reaches
            ' the SQL filter as 2.5.
            iSteuerId = ConversionHelper.ToInt32(genericDataLookup.GetInt32("SteuerID", "jaldetoWebshopSteuercodes", "Mandant=" & _mandant.Id & " AND Steuersatz=" & Replace(ConversionHelper.ToDecimal(Steuersatz), ",", ".") & ""))

            ' A result of 0 means no mapping row was found, so a fixed table is used: 19 gives 1,
            ' 7 gives 4, 20 gives 5, 10 gives 6, 8 gives 7, 2.5 gives 8, and any other rate gives
            ' 1.
            If iSteuerId = 0 Then
                If Steuersatz = 19 Then
                    Return 1
                ElseIf Steuersatz = 7 Then
                    Return 4
                ElseIf Steuersatz = 20 Then
                    Return 5
                ElseIf Steuersatz = 10 Then
                    Return 6
                ElseIf Steuersatz = 8 Then
                    Return 7
                ElseIf Steuersatz = 2.5 Then
                    Return 8
                Else : Return 1

                End If


            Else

                ' A configured mapping takes precedence over the fixed table, even for rates that
                ' the table also covers.
                Return iSteuerId

            End If

        End Get
    End Property
    ''' <summary>
    ''' Resolves the tax code the same way as Tax but returns the rate itself. For example, if the
    ''' resolved code has a rate of 19, the result is 19. The delivery code is read with GetInt32
    ''' here instead of converting a decimal.
    ''' </summary>
    ReadOnly Property Steuersatz(ByVal rs As IGenericRecordset) As Decimal
        Get
            Dim iGenericConnection As IGenericConnection = DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection
            Dim genericDataLookup As New GenericDataLookup(iGenericConnection)

            Dim Steuercode As Integer = genericDataLookup.GetInt32("Lieferung", "KHKSteuerklassen", "Steuerklasse =" & rs("Steuerklasse") & " AND Land ='*'")
            Steuercode = getSteuercodeRek(Steuercode)
            Dim dSteuersatz As Decimal
            dSteuersatz = genericDataLookup.GetDecimal("Steuersatz", "KHKSteuertabelle", "Steuercode =" & Steuercode & " AND Land ='*'")
            Return dSteuersatz
        End Get
    End Property

    ''' <summary>
    ''' Walks back along the AltBuchenAuf chain in KHKSteuertabelle until it reaches the code that
    ''' applies at dtAppDate. If the current code's GueltigAb lies after dtAppDate, the call repeats
    ''' with the older code. Example: code 5 starts after dtAppDate and points to 3, so the result
    ''' is whatever code 3 resolves to. Recursion stops only at a code that is already valid and not
    ''' replaced by a re-used older code.
    ''' </summary>
    Public Function getSteuercodeRek(ByVal iSteuercode As Integer)

        Dim iRueckgabe As Integer = 0
        Dim iAlteSteuer As Integer = ConversionHelper.ToInt32(_mandant.MainDevice.GenericConnection.Lookup.GetInt32("AltBuchenAuf", "KHKSteuertabelle", String.Format("Steuercode={0}", iSteuercode)))
        Dim dtMwsNeuAb As Date = ConversionHelper.ToDateTime(_mandant.MainDevice.GenericConnection.Lookup.GetDateTime("GueltigAb", "KHKSteuertabelle", String.Format("Steuercode={0}", iSteuercode)))
        ' ErneutGueltigAb and ErneutVerwenden are read from the older code (iAlteSteuer), not from
        ' the code being tested.
        Dim dtMwsNeuAllg As Date = ConversionHelper.ToDateTime(_mandant.MainDevice.GenericConnection.Lookup.GetDateTime("ErneutGueltigAb", "KHKSteuertabelle", String.Format("Steuercode={0}", iAlteSteuer)))
        Dim iErneutVerwenden As Int32 = CType(ConversionHelper.ToBoolean(_mandant.MainDevice.GenericConnection.Lookup.GetBoolean("ErneutVerwenden", "KHKSteuertabelle", String.Format("Steuercode={0}", iAlteSteuer))), Int32)
        If dtMwsNeuAb > dtAppDate Then
            iRueckgabe = getSteuercodeRek(iAlteSteuer)
        Else
            ' An older code marked for reuse whose ErneutGueltigAb already lies before dtAppDate
            ' takes over again, so the walk continues from it. Otherwise the current code stays.
            If CBool(iErneutVerwenden) Then
                If dtMwsNeuAllg < dtAppDate Then
                    iRueckgabe = getSteuercodeRek(iAlteSteuer)
                Else
                    iRueckgabe = iSteuercode
                End If

            Else
                iRueckgabe = iSteuercode
            End If
        End If
        Return iRueckgabe

    End Function

    ''' <summary>
    ''' Looks up the Vorauswahl flag in the webshop variant table by client, WebshopID, article
    ''' number and AuspraegungID. The integer result is converted to the string "1" or "0" on
    ''' return.
    ''' </summary>
    Public ReadOnly Property isMain(ByVal rs As IGenericRecordset, WebshopID As Integer) As String
        Get
            Dim iGenericConnection As IGenericConnection = DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection
            Dim genericDataLookup As New GenericDataLookup(iGenericConnection)
            Dim bVorauswahl As Boolean = CBool(ConversionHelper.ToDBBoolean(genericDataLookup.GetBoolean("Vorauswahl", "jaldetoWebshopArtikelVarianten", "Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(rs("Artikelnummer")), "'", "''") & "' AND AuspraegungID=" & ConversionHelper.ToInt32(rs("AuspraegungID")) & "")))
            If bVorauswahl Then
                Return 1
            Else
                Return 0
            End If

        End Get
    End Property

    Public ReadOnly Property isMainOVM(ByVal rs As IGenericRecordset) As String
        Get

            ' Reads Vorauswahl straight from the record instead of looking up
            ' jaldetoWebshopArtikelVarianten.
            Dim bVorauswahl As Boolean = ConversionHelper.ToBoolean(rs("Vorauswahl"))
            If bVorauswahl Then
                Return 1
            Else
                Return 0
            End If

        End Get
    End Property

    ''' <summary>
    ''' When setting 71094 is 0, the record's Hauptlieferant is matched against the Kto column of
    ''' the webshop manufacturer table. With any other value, the article's Hersteller from
    ''' KHKArtikel is matched against Matchcode instead. Whenever the source is empty or no positive
    ''' HerstellerID is found, setting 71023 is returned as the default.
    ''' </summary>
    Public ReadOnly Property SupplierId(ByVal rs As IGenericRecordset) As Integer
        Get
            Dim iGenericConnection As IGenericConnection = DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection
            Dim genericDataLookup As New GenericDataLookup(iGenericConnection)
            Dim strHersteller As String
            Dim iHerstellerId As Integer
            If _mandant.PropertyManager.GetValue(71094) = 0 Then
                If ConversionHelper.ToString(rs("Hauptlieferant")) <> "" Then


                    strHersteller = ConversionHelper.ToString(rs("Hauptlieferant"))
                    strHersteller = Replace(strHersteller, "'", "''")

                    iHerstellerId = ConversionHelper.ToInt32(genericDataLookup.GetInt32("HerstellerID", "jaldetoWebshopHersteller", "Mandant =" & _mandant.Id & " AND Kto ='" & strHersteller & "'"))

                    If iHerstellerId > 0 Then Return iHerstellerId
                    Return _mandant.PropertyManager.GetValue(71023)
                Else
                    Return _mandant.PropertyManager.GetValue(71023)

                End If
            Else
                ' Hersteller is read once to test whether it is empty and read again to use it.
                ' Quotes are doubled before it is placed in the Matchcode filter.
                If ConversionHelper.ToString(genericDataLookup.GetString("Hersteller", "KHKArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(rs("Artikelnummer")), "'", "''") & "'")) <> "" Then
                    strHersteller = ConversionHelper.ToString(genericDataLookup.GetString("Hersteller", "KHKArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(rs("Artikelnummer")), "'", "''") & "'"))
                    strHersteller = Replace(strHersteller, "'", "''")
                    iHerstellerId = ConversionHelper.ToInt32(genericDataLookup.GetInt32("HerstellerID", "jaldetoWebshopHersteller", "Mandant=" & _mandant.Id & " AND Matchcode='" & strHersteller & "'"))
                    If iHerstellerId > 0 Then Return iHerstellerId
                    Return _mandant.PropertyManager.GetValue(71023)
                Else
                    Return _mandant.PropertyManager.GetValue(71023)
                End If

            End If
        End Get
    End Property

    ''' <summary>
    ''' An empty Kurzbeschreibung returns String.Empty without calling ReplaceZeichen. Otherwise the
    ''' text goes through ReplaceZeichen with False.
    ''' </summary>
    Public ReadOnly Property ShortDescription(ByVal rs As IGenericRecordset) As String
        Get
            If ConversionHelper.ToString(rs("Kurzbeschreibung")) <> "" Then
                Dim ret As String
                ret = ReplaceZeichen(CStr(rs("Kurzbeschreibung")), False)

                Return ret

            Else : Return String.Empty
            End If

        End Get
    End Property
    ''' <summary>
    ''' A non-empty ArtikelbeschreibungHTML is preferred and passed with True. Only when it is empty
    ''' is the plain Artikelbeschreibung used, with False. If both are empty, the result is
    ''' String.Empty.
    ''' </summary>
    Public ReadOnly Property Description(ByVal rs As IGenericRecordset) As String
        Get

            If ConversionHelper.ToString(rs("ArtikelbeschreibungHTML")) = "" Then

                If ConversionHelper.ToString(rs("Artikelbeschreibung")) <> "" Then
                    Return Tools.ReplaceZeichen(ConversionHelper.ToString(rs("Artikelbeschreibung")), False)
                Else : Return String.Empty

                End If

            Else : Return Tools.ReplaceZeichen(ConversionHelper.ToString(rs("ArtikelbeschreibungHTML")), True)

            End If
        End Get
    End Property

    ''' <summary>
    ''' Setting 71005 chooses the source: 2 uses LangtextHTML or Langtext, and 1 uses
    ''' DimensionstextHTML or Dimensionstext. In both cases the HTML field is preferred in the same
    ''' way as in Description.
    ''' </summary>
    Public ReadOnly Property DescriptionTranslation(ByVal rs As IGenericRecordset) As String
        Get
            Dim strValue As String
            If _mandant.PropertyManager.GetValue(71005) = 2 Then

                If ConversionHelper.ToString(rs("LangtextHTML")) = "" Then

                    If ConversionHelper.ToString(rs("Langtext")) <> "" Then
                        Return Tools.ReplaceZeichen(ConversionHelper.ToString(rs("Langtext")), False)
                    Else : Return String.Empty

                    End If

                Else : Return Tools.ReplaceZeichen(ConversionHelper.ToString(rs("LangtextHTML")), True)

                End If

            ElseIf _mandant.PropertyManager.GetValue(71005) = 1 Then
                If ConversionHelper.ToString(rs("DimensionstextHTML")) = "" Then

                    If ConversionHelper.ToString(rs("Dimensionstext")) <> "" Then
                        Return Tools.ReplaceZeichen(ConversionHelper.ToString(rs("Dimensionstext")), False)

                    Else : Return String.Empty

                    End If

                Else : Return Tools.ReplaceZeichen(ConversionHelper.ToString(rs("DimensionstextHTML")), True)

                End If

            End If

            ' Only values of setting 71005 other than 1 and 2 reach this line, and strValue is
            ' never assigned on the way.
            Return ConversionHelper.ToString(strValue)
        End Get
    End Property

    ''' <summary>
    ''' A non-empty releasedate is formatted as a four-digit year, month and day separated by
    ''' dashes. An empty one gives String.Empty.
    ''' </summary>
    Public ReadOnly Property Added(ByVal rs As IGenericRecordset) As String
        Get

            If ConversionHelper.ToString(rs("releasedate")) <> "" Then
                Return Format(rs("releasedate"), "yyyy-MM-dd")

            Else : Return String.Empty

            End If

        End Get
    End Property

    ''' <summary>
    ''' IstSichtbar becomes "1" or "0" through the implicit conversion from the integer literals.
    ''' </summary>
    Public ReadOnly Property Active(ByVal rs As IGenericRecordset) As String
        Get

            If ConversionHelper.ToBoolean(rs("IstSichtbar")) = True Then

                Return 1
            Else
                Return 0

            End If

        End Get
    End Property

    ''' <summary>
    ''' Works like Active but reads VarianteAktiv from the variant record.
    ''' </summary>
    Public ReadOnly Property ActiveOVM(ByVal rs As IGenericRecordset) As String
        Get

            If ConversionHelper.ToBoolean(rs("VarianteAktiv")) = True Then

                Return 1
            Else
                Return 0

            End If

        End Get
    End Property

    ''' <summary>
    ''' Unlike Active, this returns the lowercase words "true" or "false" rather than 1 or 0.
    ''' </summary>
    Public ReadOnly Property Highlight(ByVal rs As IGenericRecordset) As String
        Get

            If ConversionHelper.ToBoolean(rs("Hervorheben")) = True Then

                Return "true"
            Else
                Return "false"

            End If

        End Get
    End Property

    ''' <summary>
    ''' Reads Abverkauf and returns "true" or "false" in the same form as Highlight.
    ''' </summary>
    Public ReadOnly Property Laststock(ByVal rs As IGenericRecordset) As String
        Get

            If ConversionHelper.ToBoolean(rs("Abverkauf")) = True Then

                Return "true"
            Else
                Return "false"


            End If

        End Get
    End Property

    ''' <summary>
    ''' Follows the same empty check and plain-text ReplaceZeichen call as ShortDescription.
    ''' </summary>
    Public ReadOnly Property Keywords(ByVal rs As IGenericRecordset) As String
        Get
            If ConversionHelper.ToString(rs("Keywords")) <> "" Then
                Dim ret As String
                ret = ReplaceZeichen(CStr(rs("Keywords")), False)

                Return ret

            Else : Return String.Empty
            End If

        End Get
    End Property

    ''' <summary>
    ''' When setting 71125 is -1, a non-empty Ordernumber replaces Artikelnummer, e.g. Artikelnummer
    ''' "A100" with Ordernumber "X-7" gives "X-7". Ordernumber is only considered when Artikelnummer
    ''' is non-empty.
    ''' </summary>
    Public ReadOnly Property Number(ByVal rs As IGenericRecordset) As String
        Get
            If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71125)) = -1 Then

                If ConversionHelper.ToString(rs("Artikelnummer")) <> "" Then
                    If ConversionHelper.ToString(rs("Ordernumber")) = "" Then
                        Return Tools.ReplaceZeichen(CStr(rs("Artikelnummer")), False)


                    Else : Return Tools.ReplaceZeichen(CStr(rs("Ordernumber")), False)
                    End If

                End If

            Else
                Dim iGenericConnection As IGenericConnection = DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection
                Dim genericDataLookup As New GenericDataLookup(iGenericConnection)
                ' Under this setting an article that is the parent of at least one row in
                ' jaldetoWebshopArtikelVariantenChildren gets ".H" appended, e.g. "A100" becomes
                ' "A100.H". Ordernumber is ignored in this branch.
                If ConversionHelper.ToString(genericDataLookup.GetString("Artikelnummer", "jaldetoWebshopArtikelVariantenChildren", "Mandant=" & _mandant.Id & " AND WebshopID=" & rs("WebshopID") & " AND VaterArtikelnummer='" & Replace(ConversionHelper.ToString(rs("Artikelnummer")), "'", "''") & "'")) = "" Then
                    Return Tools.ReplaceZeichen(CStr(rs("Artikelnummer")), False)

                Else
                    Return Tools.ReplaceZeichen(CStr(rs("Artikelnummer")), False) & ".H"
                End If

            End If
            ' This line is reached only when setting 71125 is -1 and Artikelnummer is empty,
            ' whatever Ordernumber holds.
            Return String.Empty

        End Get
    End Property


    ''' <summary>
    ''' Joins the article number and AuspraegungID with an underscore, e.g. "A100" and 3 give
    ''' "A100_3". The result does not go through ReplaceZeichen.
    ''' </summary>
    Public ReadOnly Property VarNumber(ByVal rs As IGenericRecordset) As String
        Get

            Dim iGenericConnection As IGenericConnection = DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection
            Dim genericDataLookup As New GenericDataLookup(iGenericConnection)


            ' Or evaluates both sides, and String.Empty comes back only when the article number is
            ' empty and AuspraegungID is 0.
            If ConversionHelper.ToString(rs("Artikelnummer")) <> "" Or ConversionHelper.ToInt32(rs("AuspraegungID")) <> 0 Then


                Dim sVarNumber = ConversionHelper.ToString((rs("Artikelnummer") & "_" & rs("AuspraegungID")))

                Return sVarNumber

            Else : Return String.Empty
            End If

        End Get
    End Property

End Module
