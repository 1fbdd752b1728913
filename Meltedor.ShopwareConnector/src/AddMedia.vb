''' <summary>
''' Calls a remote endpoint, built from GetCredentials plus a mode and query parameters, and reads
''' its JSON replies. addMedia creates a media entry and returns its id, and get_mediaPath looks up
''' that entry's path by id.
''' </summary>
Module AddMedia

    Public Function addMedia(description As String, file As String, albumID As Integer) As Integer
        Dim wbClient As New Net.WebClient
        Dim url, response, credentials As String
        Dim data As String = ""
        Dim sb As New Text.StringBuilder

        credentials = GetCredentials()

        ' With empty credentials no request is sent, and 0 serves as the no-id result.
        If credentials = "" Then
            addMedia = 0
            Exit Function
        End If

        ' The album id is written as a quoted string, while description and file go through the
        ' serializer so quotes and backslashes in them are escaped.
        data = sb.Append("{" & """" & "album" & """" & ":" & """" & albumID & """" & ",").ToString
        data = sb.Append("""" & "description" & """" & ":" & New System.Web.Script.Serialization.JavaScriptSerializer().Serialize(description) & ",").ToString
        data = sb.Append("""" & "file" & """" & ":" & New System.Web.Script.Serialization.JavaScriptSerializer().Serialize(file) & ",").ToString
        ' The closing brace is added only to data, not to the builder.
        data = sb.Append("""" & "relations" & """" & ":" & """" & "&{Farbe:schwarz}" & """").ToString & "}"

        url = credentials & "&mode=30&data=" & Uri.EscapeDataString(data)
        ' Network errors here are outside the Try and reach the caller.
        response = wbClient.DownloadString(url)

        Dim uploaded As Boolean
        Try
            Dim objserializer As New System.Web.Script.Serialization.JavaScriptSerializer()
            Dim dctData As Dictionary(Of String, Object) = objserializer.Deserialize(Of Dictionary(Of String, Object))(response)
            ' A missing key or unparsable reply falls into the Catch, which warns the user and
            ' returns 0.
            Return dctData("data")("id")
        Catch ex As Exception
            MsgBox("Media wurde nicht hinzugefügt!", MsgBoxStyle.Exclamation, "Mediaupload")
            uploaded = False
            addMedia = 0
        End Try

    End Function

    Public Function get_mediaPath(ByVal mediaID As Integer) As String
        Dim wbClient As New Net.WebClient
        Dim url As String
        Dim response As String
        Dim credentials As String
        credentials = GetCredentials()

        If credentials = "" Then
            get_mediaPath = String.Empty
            Exit Function
        End If

        url = credentials & "&mode=20&section=media/" & mediaID
        response = wbClient.DownloadString(url)

        Try
            Dim objserializer As New System.Web.Script.Serialization.JavaScriptSerializer()
            Dim dctData As Dictionary(Of String, Object) = objserializer.Deserialize(Of Dictionary(Of String, Object))(response)
            ' A failed lookup returns an empty string without a message box.
            Return dctData("data")("path")
        Catch ex As Exception
            Return String.Empty
        End Try

    End Function
End Module
