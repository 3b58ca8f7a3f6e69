Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry

Namespace SelteRen
Public Module RhinoFunctions

    ''' <summary>
    ''' The block definition of an instance reference in the active document, or Nothing.
    ''' </summary>
    Public Function GetInstanceDef(InstanceRef As InstanceReferenceGeometry) As InstanceDefinition
        If InstanceRef Is Nothing Then Return Nothing
        Return RhinoDoc.ActiveDoc.InstanceDefinitions.Find(InstanceRef.ParentIdefId, True)
    End Function

End Module
End Namespace
