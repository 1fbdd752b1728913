' Stand-in for the shop gateway (the real gateway script and shop are not here): the store it keeps
' in memory and in a JSON file, loaded at start and written after each change.
Module Store
    Public Data As JObject
    Public FilePath As String
    Public CmdApiKey As String = ""
    Public ReadOnly Gate As New Object

    Public ReadOnly Collections As String() = {"articles", "categories", "media", "customers", "customerGroups", "suppliers",
        "propertyGroups", "orders", "countries", "orderStates", "paymentStates", "units", "billsafe"}

    ' Default state lists of a fresh shop: id:name:description, '|' between entries.
    Const OrderStates As String = "-1:cancelled:Abgebrochen|0:open:Offen|1:in_process:In Bearbeitung (Wartet)|2:completed:Komplett abgeschlossen|" &
        "3:partially_completed:Teilweise abgeschlossen|4:cancelled_rejected:Storniert / Abgelehnt|5:ready_for_delivery:Zur Lieferung bereit|" &
        "6:partially_delivered:Teilweise ausgeliefert|7:completely_delivered:Komplett ausgeliefert|8:clarification_required:Klärung notwendig"
    Const PaymentStates As String = "9:partially_invoiced:Teilweise in Rechnung gestellt|10:completely_invoiced:Komplett in Rechnung gestellt|" &
        "11:partially_paid:Teilweise bezahlt|12:completely_paid:Komplett bezahlt|13:1st_reminder:1. Mahnung|14:2nd_reminder:2. Mahnung|" &
        "15:3rd_reminder:3. Mahnung|16:encashment:Inkasso|17:open:Offen|18:reserved:Reserviert|19:delayed:Verzögert|20:re_crediting:Wiedergutschrift|" &
        "21:review_necessary:Überprüfung notwendig"

    Function Fresh() As JObject
        Dim o As New JObject From {{"nextId", 1}, {"settings", New JObject}}
        For Each c In Collections
            o(c) = New JArray
        Next
        DirectCast(o("categories"), JArray).Add(New JObject From {{"id", 1}, {"parentId", 0}, {"name", "Root"}, {"position", 0}, {"active", 1}})
        For Each pair In {New String() {"orderStates", OrderStates}, New String() {"paymentStates", PaymentStates}}
            For Each entry In pair(1).Split("|"c)
                Dim f = entry.Split(":"c)
                DirectCast(o(pair(0)), JArray).Add(New JObject From {{"id", CInt(f(0))}, {"name", f(1)}, {"description", f(2)}})
            Next
        Next
        Return o
    End Function

    Sub Load()
        Data = If(File.Exists(FilePath), DirectCast(ParseJ(File.ReadAllText(FilePath)), JObject), Fresh())
        For Each c In Collections
            If Data(c) Is Nothing Then Data(c) = New JArray
        Next
        If Data("settings") Is Nothing Then Data("settings") = New JObject
    End Sub

    Sub Save()
        File.WriteAllText(FilePath, Data.ToString(Formatting.Indented))
    End Sub

    Function Col(name As String) As JArray
        Return DirectCast(Data(name), JArray)
    End Function

    Function Setting(name As String) As String
        Return S(Data("settings")(name))
    End Function

    Function ValidKey() As String
        Return If(CmdApiKey <> "", CmdApiKey, Setting("apikey"))
    End Function

    Function Find(colName As String, id As String) As JObject
        For Each o As JObject In Col(colName)
            If S(o("id")) = id Then Return o
        Next
        Return Nothing
    End Function

    Function NewId() As Integer
        Dim id = CInt(Data("nextId"))
        Data("nextId") = id + 1
        Return id
    End Function

    ' Adds an item (id first; a new id when it has none) or replaces the one with the same id.
    Function AddItem(colName As String, item As JObject) As JObject
        Dim id As JToken = item("id")
        If id Is Nothing OrElse S(id) = "" Then
            id = NewId()
        ElseIf id.Type = JTokenType.Integer AndAlso CInt(id) >= CInt(Data("nextId")) Then
            Data("nextId") = CInt(id) + 1
        End If
        Dim o = WithId(id, item)
        Dim old = Find(colName, S(id))
        If old IsNot Nothing Then old.Replace(o) Else Col(colName).Add(o)
        Return o
    End Function

    Function WithId(id As JToken, item As JObject) As JObject
        Dim o As New JObject From {{"id", id}}
        For Each p In item.Properties()
            If p.Name <> "id" Then o.Add(p.Name, p.Value)
        Next
        Return o
    End Function

    ' Merges src into target: objects key by key, everything else replaced.
    Sub MergeInto(target As JObject, src As JObject)
        For Each p In src.Properties()
            If p.Name = "id" Then Continue For
            If TypeOf target(p.Name) Is JObject AndAlso TypeOf p.Value Is JObject Then
                MergeInto(DirectCast(target(p.Name), JObject), DirectCast(p.Value, JObject))
            Else
                target(p.Name) = p.Value.DeepClone()
            End If
        Next
    End Sub

    Function ParseJ(text As String) As JToken
        Return JsonConvert.DeserializeObject(Of JToken)(text, New JsonSerializerSettings With {.DateParseHandling = DateParseHandling.None})
    End Function

    Function S(t As JToken) As String
        If t Is Nothing OrElse t.Type = JTokenType.Null Then Return ""
        If TypeOf t Is JValue Then Return Convert.ToString(DirectCast(t, JValue).Value, CultureInfo.InvariantCulture)
        Return t.ToString(Formatting.None)
    End Function

    ' Numbers arrive culture-formatted ("19,99") or plain.
    Function Dec(value As String) As Decimal
        Dim d As Decimal
        Decimal.TryParse(value.Replace(",", "."), NumberStyles.Any, CultureInfo.InvariantCulture, d)
        Return d
    End Function

    Function Flag(t As JToken) As Integer
        Select Case S(t).ToLowerInvariant()
            Case "1", "-1", "true" : Return 1
            Case Else : Return 0
        End Select
    End Function
End Module
