Imports System.Runtime.CompilerServices

Namespace SelteRen
Public Module SelteRen_DictionaryExtensions

    ''' <summary>
    ''' Adds quantity × (1 + margin / 100) to the entry of the key, or creates it with that value. The
    ''' margin is in percent, as in layer names: 10 m with a margin of 5 adds 10.5 m.
    ''' </summary>
    <Extension()>
    Public Sub CreateOrIncrement(dict As SortedDictionary(Of String, Double), key As String, quantity As Double, Optional margin As Double = 0)
        Dim Current As Double = 0
        dict.TryGetValue(key, Current)
        dict(key) = Current + quantity * (1 + margin / 100)
    End Sub

End Module
End Namespace
