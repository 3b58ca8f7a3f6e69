Imports Newtonsoft.Json

Namespace SelteRen
''' <summary>
''' Text forms of the plug-in's records: JSON through Newtonsoft.Json.
''' </summary>
Public Module SelteRen_DotNetExtensions

    Public Function Serialize(Of T)(Item As T) As String
        Return JsonConvert.SerializeObject(Item)
    End Function

    ''' <summary>
    ''' Reads an item back from its JSON text. Text that is not such an item gives Nothing; the error
    ''' message (followed by the reason) is written to the error output unless Silent is set.
    ''' </summary>
    Public Function Deserialize(Of T)(Text As String, ErrorMessage As String, Optional Silent As Boolean = False) As T
        Try
            Return JsonConvert.DeserializeObject(Of T)(Text)
        Catch ex As JsonException
            If Not Silent Then Console.Error.WriteLine(ErrorMessage & ": " & ex.Message)
            Return Nothing
        End Try
    End Function

End Module
End Namespace
