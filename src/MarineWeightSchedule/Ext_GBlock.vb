' Implements the GBlock commands: listing every block definition, renaming a GBlock, selecting its
' instances, cycling through instances that lack GBlock data, and entering a block's gravity
' center, mass and name. Each command first sets the UI culture from Rhino's language setting, so
' the My.Resources prompts follow it. GCenterBlockDataClass reads and writes the data on
' definitions or instances. GBlock_Common.PickGBLockDefinitionFromList turns the names the user
' picks back into definitions for Rename and Select. SelectNextMissingData keeps its position in
' plug-in settings, so each run moves on to the next instance.
Imports System.Globalization
Imports System.Threading
Imports MarineWeightSchedule.SelteRen
Imports Rhino
Imports Rhino.Commands
Imports Rhino.Input
Imports Rhino.DocObjects
Imports Rhino.Input.Custom
Imports Rhino.UI

Namespace MarineWeightSchedule

<System.Runtime.InteropServices.Guid("128f6238-230c-4943-b0d8-f4579a397b53")> _
Public Class TK_Command_GBlock_GetList
    Inherits SelteRen.SelteRenCommand
    Protected Overrides ReadOnly Property CommandContextHelpUrl As String
        Get
            Return "https://wiki.vendor.example/doku.php?id=start:plugins:marineweightschedule:mws-usermanual#gblock_getlist"
        End Get
    End Property

    Public Overrides ReadOnly Property EnglishName() As String
        Get
            Return "GBlock_GetList"
        End Get
    End Property

    ''' <summary>
    ''' Two passes over the definitions. The first finds the longest name, which sets the column
    ''' width. The second builds one line per definition. In scripted mode each line is echoed to
    ''' the command line as it is built. In interactive mode all lines are shown together in one
    ''' text dialog at the end.
    ''' </summary>
    Protected Overrides Function RunTkCommand(doc As RhinoDoc, mode As RunMode) As Result
        Dim intLanguage As Integer = ApplicationSettings.AppearanceSettings.LanguageIdentifier
        Thread.CurrentThread.CurrentUICulture = New CultureInfo(intLanguage)

        ' Starts at 1, so an empty document or empty names still give a width of 1. For example,
        ' names "A" and "Hull" give 4.
        Dim intMaxLength As Integer = 1
        For Each objGBlockDef As InstanceDefinition In doc.InstanceDefinitions
            If (objGBlockDef.Name.Length > intMaxLength) Then
                intMaxLength = objGBlockDef.Name.Length
            End If
        Next

        RhinoApp.WriteLine(My.Resources.Gblock_Title_ModelAnalysis)
        Dim strResult As String = ""
        ' Creer une liste de tous les GBlock du document
        For Each gBlockDef As InstanceDefinition In doc.InstanceDefinitions

            ' A Nothing result marks a definition without GBlock data, so it is reported as not a
            ' GBlock.
            Dim objGblock As GCenterBlockDataClass =
                    GCenterBlockDataClass.ReadFromGBlockDef(gBlockDef, doc)
            ' The two quotes add two characters to every name, so to the padding target too.
            Dim strNameWithQuote As String = FixNameLength("""" & gBlockDef.Name & """", intMaxLength + 2)
            Dim strLine As String
            If (objGblock Is Nothing) Then
                strLine = String.Format("{0}  {1}",
                                               strNameWithQuote,
                                               My.Resources.Gblock_Str_IsNotAGBlock)
                If (mode = RunMode.Scripted) Then
                    RhinoApp.WriteLine(strLine)
                End If
            Else
                strLine = String.Format("{0}  {1}      {2}={3}   {4}: ""{5}""",
                                               strNameWithQuote,
                                               My.Resources.Gblock_Str_IsAGBlock,
                                               My.Resources.STD_Mass,
                                               objGblock.MassWithUnit,
                                               My.Resources.Gblock_Str_GBlockName,
                                               objGblock.Name)
                If (mode = RunMode.Scripted) Then
                    RhinoApp.WriteLine(strLine)
                End If
            End If
            ' Every line, GBlock or not, is appended here for the interactive dialog shown after
            ' the loop.
            strResult = strResult & strLine & vbNewLine
        Next
        If (mode = RunMode.Interactive) Then
            Dialogs.ShowTextDialog(strResult, My.Resources.Gblock_Title_ModelAnalysis)

        End If
        Return Result.Success
    End Function

    ''' <summary>
    ''' Pads with trailing spaces only. Names already at or beyond MaxLength come back unchanged,
    ''' never cut.
    ''' </summary>
    Private Function FixNameLength(name As String, MaxLength As Integer) As String
        ' Each missing character adds one space. For example, a quoted length of 4 with
        ' MaxLength 10 runs the loop 6 times, giving 10 characters.
        If (name.Length < MaxLength) Then
            Dim strNewName As String = name
            For i As Integer = name.Length + 1 To MaxLength
                strNewName = strNewName & " "
            Next
            Return strNewName
        Else
            Return name
        End If
    End Function

End Class

Public Class Command_GBlock_Rename
    Inherits SelteRen.SelteRenCommand
    Protected Overrides ReadOnly Property CommandContextHelpUrl As String
        Get
            Return "https://wiki.vendor.example/doku.php?id=start:plugins:marineweightschedule:mws-usermanual#gblock_rename"
        End Get
    End Property

    Public Overrides ReadOnly Property EnglishName() As String
        Get
            Return "GBlock_Rename"
        End Get
    End Property

    ''' <summary>
    ''' Lets the user choose one GBlock by name, edits that name in a box, and writes the changed
    ''' data back onto the chosen definition. When several definitions carry the chosen name, only
    ''' the first one in document order (Item(0)) is renamed.
    ''' </summary>
    Protected Overrides Function RunTkCommand(doc As RhinoDoc, mode As RunMode) As Result
        Dim intLanguage As Integer = ApplicationSettings.AppearanceSettings.LanguageIdentifier
        Thread.CurrentThread.CurrentUICulture = New CultureInfo(intLanguage)
        ' List des Instances Def du modele
        Dim lstGBlocks As List(Of InstanceDefinition) =
            GBlock_Common.PickGBLockDefinitionFromList(doc, False)

        ' Aucune instance selection
        If (lstGBlocks Is Nothing OrElse lstGBlocks.Count = 0) Then
            ' The picker returns Nothing when the document holds no GBlock, when the dialog is
            ' cancelled, or when no definition matches.
            Return Result.Cancel
        End If

        Dim objGblock As GCenterBlockDataClass = GCenterBlockDataClass.ReadFromGBlockDef(lstGBlocks.Item(0), doc)
        If (objGblock Is Nothing) Then
            Return Result.Failure
        End If

        Dim strNewName As String = objGblock.Name
        ' The box opens preset to the current name, and the False argument makes it single-line.
        ' Closing it without confirming ends the command with nothing changed.
        If Not Dialogs.ShowEditBox("GBlock",
                            "Enter the new GBlock's name",
                            objGblock.Name,
                            False,
                            strNewName) Then
            Return Result.Cancel
        End If
        ' The name changes only in memory until SetGBlockData stores the whole object on the
        ' definition.
        objGblock.Name = strNewName
        GCenterBlockDataClass.SetGBlockData(lstGBlocks.Item(0), objGblock)

        Return Result.Success
    End Function

End Class

<System.Runtime.InteropServices.Guid("ce765157-0cf5-4359-ab9a-33b09363d983")> _
Public Class TK_Command_Gblock_Select
    Inherits SelteRen.SelteRenCommand
    Protected Overrides ReadOnly Property CommandContextHelpUrl As String
        Get
            Return "https://wiki.vendor.example/doku.php?id=start:plugins:marineweightschedule:mws-usermanual#gblock_select"
        End Get
    End Property

    Public Overrides ReadOnly Property EnglishName() As String
        Get
            Return "Gblock_Select"
        End Get
    End Property


    ''' <summary>
    ''' Clears the selection first, so afterwards only instances of the chosen GBlocks are selected.
    ''' A picked name selects the instances of every definition carrying that name.
    ''' </summary>
    Protected Overrides Function RunTkCommand(doc As RhinoDoc, mode As RunMode) As Result
        Dim intLanguage As Integer = ApplicationSettings.AppearanceSettings.LanguageIdentifier
        Thread.CurrentThread.CurrentUICulture = New CultureInfo(intLanguage)
        ' Aucune instance selection
        doc.Objects.UnselectAll(False)

        ' List des Instances Def du modele
        Dim lstGBlocks As List(Of InstanceDefinition) =
            GBlock_Common.PickGBLockDefinitionFromList(doc, True)

        ' A list that is not Nothing is never empty, because the picker returns Nothing rather
        ' than an empty list.
        If (lstGBlocks Is Nothing) Then
            Return Result.Cancel
        End If

        For Each gBlockDef As InstanceDefinition In lstGBlocks
            ' Instances placed in layout space are skipped by the test below, so only model-space
            ' instances get selected.
            Dim arrInst() As InstanceObject = gBlockDef.GetReferences(0)
            For Each gBlockInst As InstanceObject In arrInst
                ' Selection les instances du layout
                If (gBlockInst.Attributes.Space = ActiveSpace.ModelSpace) Then
                    ' The extra True flags let the selection go through whatever the layer locking
                    ' and layer visibility.
                    gBlockInst.Select(True, True, True, True, True, True)
                End If
            Next
        Next
        ' Redraws so the new selection highlight appears at once.
        doc.Views.Redraw()
        Return Result.Success
    End Function

End Class

<System.Runtime.InteropServices.Guid("b8298887-85d8-4a30-b0b1-3031f021c304")> _
Public Class TK_Command_GBlock_SelectNextMissingData
    Inherits SelteRen.SelteRenCommand
    Protected Overrides ReadOnly Property CommandContextHelpUrl As String
        Get
            Return "https://wiki.vendor.example/doku.php?id=start:plugins:marineweightschedule:mws-usermanual#gblock_selectnextmissingdata"
        End Get
    End Property

    Public Overrides ReadOnly Property EnglishName() As String
        Get
            Return "GBlock_SelectNextMissingData"
        End Get
    End Property

    ''' <summary>
    ''' Builds a list holding at most one instance per in-use definition: the first visible
    ''' model-space instance that has no GBlock data. Each run then moves one step through that
    ''' list, selects the entry and zooms to it.
    ''' </summary>
    Protected Overrides Function RunTkCommand(doc As RhinoDoc, mode As RunMode) As Result
        Dim intLanguage As Integer = ApplicationSettings.AppearanceSettings.LanguageIdentifier
        Thread.CurrentThread.CurrentUICulture = New CultureInfo(intLanguage)
        Dim lstObjets As New List(Of InstanceObject)

        ' Scan le modèle pour trouver les gblock absent
        For Each gBlock As InstanceDefinition In RhinoDoc.ActiveDoc.InstanceDefinitions
            If (gBlock.InUse(0)) Then
                For Each instGblock As InstanceObject In gBlock.GetReferences(0)
                    If (instGblock.Attributes.Space = ActiveSpace.ModelSpace AndAlso
                        instGblock.Visible) Then
                        ' Is in model space and visible
                        Dim objGblock As GCenterBlockDataClass = Nothing
                        Dim ptGBlock As New Geometry.Point3d()
                        If Not GCenterBlockDataClass.GetGBlockData(instGblock, objGblock, ptGBlock) Then
                            lstObjets.Add(instGblock)
                            ' Exit For leaves only the inner loop over instances, so scanning goes
                            ' on with the next definition.
                            Exit For
                        End If
                    End If
                Next
            End If
        Next

        ' Aucune instance selection
        If (lstObjets.Count = 0) Then
            RhinoApp.WriteLine(My.Resources.Gblock_Str_ModelEveryGBlocValid)
            Return Result.Success
        End If

        ' Recupere l'index du dernier objet selectione
        Dim index As Integer = PlugIn.Settings.GetInteger("Ext_GBlock_MissingIndex", 0)
        ' The stored index moves forward and wraps to 0 past the end. With 3 entries, a stored 2
        ' becomes 3, which is over 2, so it becomes 0. A stored 0 becomes 1. On the first run the
        ' default 0 gives 1, the second entry, whenever the list has more than one.
        index += 1
        If (index > lstObjets.Count - 1) Then index = 0
        ' Saved before selecting, so the next run continues from this position. If the list has
        ' shrunk since then, the wrap above keeps the index in range.
        PlugIn.Settings.SetInteger("Ext_GBlock_MissingIndex", index)

        ' Selctionne l'objet
        Dim rhObj As InstanceObject = lstObjets(index)
        doc.Objects.UnselectAll(False)
        rhObj.Select(True, True)
        ' Zooms the active viewport to the instance's bounding box. The False argument asks for
        ' the fast, possibly looser box rather than an accurate one.
        doc.Views.ActiveView.ActiveViewport.ZoomBoundingBox(rhObj.Geometry.GetBoundingBox(False))
        Return Result.Success
    End Function

End Class

<System.Runtime.InteropServices.Guid("ba9c717b-6075-404c-942b-3f210566b10e")> _
Public Class TK_Command_GBlock_SetData
    Inherits SelteRen.SelteRenCommand
    Protected Overrides ReadOnly Property CommandContextHelpUrl As String
        Get
            Return "https://wiki.vendor.example/doku.php?id=start:plugins:marineweightschedule:mws-usermanual#gblock_setdata"
        End Get
    End Property

    Public Overrides ReadOnly Property EnglishName() As String
        Get
            Return "GBlock_SetData"
        End Get
    End Property
    ''' <summary>
    ''' Prompts for one block instance. Point, mass and name start from its existing GBlock data;
    ''' without data, the name starts from the block definition. Then three prompts follow, and only
    ''' after all of them succeed is the data written onto the instance.
    ''' </summary>
    Protected Overrides Function RunTkCommand(doc As RhinoDoc, mode As RunMode) As Result
        Dim intLanguage As Integer = ApplicationSettings.AppearanceSettings.LanguageIdentifier
        Thread.CurrentThread.CurrentUICulture = New CultureInfo(intLanguage)
        ' Demande a l'utilisateur de selectionne l'objet a mettre a jour
        Dim go As New GCenterBlockDataClass.GetInstanceRef()
        go.SetCommandPrompt(My.Resources.Gblock_Str_SelectABlockInst)
        go.EnablePreSelect(True, True)
        go.Get()

        If (go.CommandResult() <> Result.Success) Then Return Result.Nothing
        If (go.Object(0) Is Nothing) Then Return Result.Failure

        ' Recupere les information de GCenter si elle exist
        Dim rhObject As RhinoObject = go.Object(0).Object()
        Dim ptG As Geometry.Point3d = New Geometry.Point3d()
        Dim dblMass As Double = 0
        Dim strObjName As String = ""

        ' Get existing data
        Dim objGblock As New GCenterBlockDataClass()
        Dim ptGBlock As New Geometry.Point3d()
        Dim bRet As Boolean = GCenterBlockDataClass.GetGBlockData(rhObject, objGblock, ptGBlock)
        If (bRet) Then
            ptG = ptGBlock
            dblMass = objGblock.Mass
            strObjName = objGblock.Name
        Else
            Try
                ' If the geometry is not an instance reference or no definition is found, the
                ' exception is swallowed and the name stays empty.
                Dim geoRef As Geometry.InstanceReferenceGeometry = TryCast(rhObject.Geometry, Geometry.InstanceReferenceGeometry)
                strObjName = doc.InstanceDefinitions.Find(geoRef.ParentIdefId, True).Name
            Catch ex As Exception
            End Try
        End If

        ' Demande a l'utilisateur la position du global gravity center
        Dim rgPt As Result = RhinoGet.GetPoint(My.Resources.Gblock_Str_SelectBlockGravityCenter, True, ptG)
        ' Any prompt result other than Success, the name's included, ends the command before
        ' anything is written; the data is saved only after all three prompts.
        If (rgPt <> Result.Success) Then
            Return Result.Failure
        End If

        ' Demande a l'utilisateur le poids du bloc
        Dim rgDbl As Result = RhinoGet.GetNumber(My.Resources.Gblock_Str_BlockMass & " (kg)", bRet, dblMass)
        ' bRet is passed above as acceptNothing. With existing data, pressing Enter keeps the
        ' current mass; without it, a number must be typed.
        If (rgDbl <> Result.Success) Then
            Return Result.Failure
        End If

        ' Demande a l'utilisateur le nom du bloc
        If (mode = RunMode.Scripted) Then
            ' The True argument accepts an empty reply, which keeps the prefilled name.
            If (RhinoGet.GetString(My.Resources.Gblock_Str_GBlockName, True, strObjName) <> Result.Success) Then
                Return Result.Failure
            End If
        ElseIf Not Dialogs.ShowEditBox(My.Resources.STD_Name, My.Resources.Gblock_Str_GBlockName, strObjName, False, strObjName) Then
            Return Result.Failure
        End If

        ' Save the data
        GCenterBlockDataClass.SetGBlockData(rhObject, dblMass, ptG, strObjName)
        Return Result.Success
    End Function

End Class

Public Class GBlock_Common
    ''' <summary>
    ''' Collects the GBlock names of all definitions that carry data, lets the user pick one or
    ''' several, then maps each picked name back to definitions by comparing names. A name shared by
    ''' several definitions therefore returns all of them. Returns Nothing when the document has no
    ''' GBlock, when the dialog is cancelled, or when nothing matches.
    ''' </summary>
    Public Shared Function PickGBLockDefinitionFromList(doc As RhinoDoc,
                                                        Optional Multiple As Boolean = True) _
        As List(Of InstanceDefinition)
        ' Compose la liste de tous les gblock presents dans le document
        ' Une seule instance par GBlock
        Dim lstGBlockName As New List(Of String)
        For Each objGBlockDef As InstanceDefinition In doc.InstanceDefinitions
            Dim objGblock As GCenterBlockDataClass =
                    GCenterBlockDataClass.ReadFromGBlockDef(objGBlockDef, doc)

            If (objGblock IsNot Nothing) Then
                lstGBlockName.Add(objGblock.Name)
            End If
        Next

        If (lstGBlockName.Count = 0) Then
            Return Nothing
        End If
        ' Demande a l'utilisateur de selectionner un GBlock
        Dim strSelectedBlock() As String = Nothing
        If (Multiple) Then
            strSelectedBlock = Dialogs.ShowMultiListBox(
                                        "GBlock",
                                        My.Resources.Gblock_Str_SelectGBlockInList,
                                        lstGBlockName)
        Else
            ' The single pick is wrapped in a one-element array, so both branches feed the same
            ' matching loop.
            strSelectedBlock = New String() {Dialogs.ShowListBox(
                                        "GBlock",
                                        My.Resources.Gblock_Str_SelectOneGBlockInList,
                                        lstGBlockName)}
        End If
        If (strSelectedBlock Is Nothing) Then
            Return Nothing
        End If

        ' Compile la liste des instances de GBlock selectionner
        Dim lstGblocksDef As New List(Of InstanceDefinition)
        For Each strObjSelectedBlock As String In strSelectedBlock
            ' For each picked name, every definition is read again and compared by its GBlock
            ' name.
            For Each objGBlockDef As InstanceDefinition In doc.InstanceDefinitions
                Dim objGblock As GCenterBlockDataClass =
                    GCenterBlockDataClass.ReadFromGBlockDef(objGBlockDef, doc)
                If (objGblock IsNot Nothing)
                    If (objGblock.Name = strObjSelectedBlock) Then
                        lstGblocksDef.Add(objGBlockDef)
                    End If
                End If
            Next
        Next

        ' Callers therefore never receive an empty list, only Nothing or at least one definition.
        If (lstGblocksDef.Count > 0) Then
            Return lstGblocksDef
        End If

        Return Nothing
    End Function
End Class

End Namespace
