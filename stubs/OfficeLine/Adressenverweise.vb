' Stand-in for Office Line (host program, not here): the address references (KHKAdressenverweise) the
' connector reads with MainDevice.Entities.Adressenverweise.GetList(QueryParameterList).
Namespace Sagede.OfficeLine.Data
    Public Class QueryParameterList
        Friend ReadOnly Clauses As New List(Of KeyValuePair(Of String, Object))

        Public Sub AddClauseParameter(name As String, value As Object)
            Clauses.Add(New KeyValuePair(Of String, Object)(name, value))
        End Sub
    End Class
End Namespace

Namespace Sagede.OfficeLine.Data.Entities.Main
    Partial Public Class MainEntities
        Public ReadOnly Adressenverweise As AdressenverweiseAdapter
    End Class

    Public Class AdressenverweiseItem
        Public Property Adresse As Integer
        Public Property Verweis As String
    End Class

    Public Class AdressenverweiseSet
        Inherits List(Of AdressenverweiseItem)
    End Class

    Public Class AdressenverweiseAdapter
        Private ReadOnly _device As IGenericDevice

        Friend Sub New(device As IGenericDevice)
            _device = device
        End Sub

        ''' <summary>The references whose columns equal every clause's value.</summary>
        Public Function GetList(parameters As QueryParameterList) As AdressenverweiseSet
            Dim result As New AdressenverweiseSet
            Using cmd = DirectCast(_device.GenericConnection, GenericConnection).Command("SELECT Adresse, Verweis FROM KHKAdressenverweise WHERE " & String.Join(" AND ", parameters.Clauses.Select(Function(c, i) c.Key & "=@p" & i)))
                For i = 0 To parameters.Clauses.Count - 1
                    cmd.Parameters.Add(SqlDialect.Parameter("p" & i, parameters.Clauses(i).Value))
                Next
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        result.Add(New AdressenverweiseItem With {.Adresse = reader.GetInt32(0), .Verweis = reader.GetString(1)})
                    End While
                End Using
            End Using
            Return result
        End Function
    End Class
End Namespace
