Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    '''   The plug-in's strings (Resources.resx) and its logo, a blank placeholder icon embedded beside them.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("MarineWeightSchedule.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = Value
            End Set
        End Property

        ''' <summary>The plug-in's logo: a blank placeholder icon.</summary>
        Friend ReadOnly Property Logo_Plugin_Report() As Global.System.Drawing.Icon
            Get
                Return New Global.System.Drawing.Icon(GetType(Resources).Assembly.GetManifestResourceStream("MarineWeightSchedule.Logo_Plugin_Report.ico"))
            End Get
        End Property

        ''' <summary>"Block mass"</summary>
        Friend ReadOnly Property Gblock_Str_BlockMass() As String
            Get
                Return ResourceManager.GetString("Gblock_Str_BlockMass", resourceCulture)
            End Get
        End Property

        ''' <summary>"GBlock name"</summary>
        Friend ReadOnly Property Gblock_Str_GBlockName() As String
            Get
                Return ResourceManager.GetString("Gblock_Str_GBlockName", resourceCulture)
            End Get
        End Property

        ''' <summary>"Gravity center of all copies"</summary>
        Friend ReadOnly Property Gblock_Str_GroupGLocation() As String
            Get
                Return ResourceManager.GetString("Gblock_Str_GroupGLocation", resourceCulture)
            End Get
        End Property

        ''' <summary>"is a GBlock"</summary>
        Friend ReadOnly Property Gblock_Str_IsAGBlock() As String
            Get
                Return ResourceManager.GetString("Gblock_Str_IsAGBlock", resourceCulture)
            End Get
        End Property

        ''' <summary>"is not a GBlock"</summary>
        Friend ReadOnly Property Gblock_Str_IsNotAGBlock() As String
            Get
                Return ResourceManager.GetString("Gblock_Str_IsNotAGBlock", resourceCulture)
            End Get
        End Property

        ''' <summary>"This block has no gravity center data: run GBlock_SetData first"</summary>
        Friend ReadOnly Property Gblock_Str_MissingGCenterData() As String
            Get
                Return ResourceManager.GetString("Gblock_Str_MissingGCenterData", resourceCulture)
            End Get
        End Property

        ''' <summary>"Every GBlock of the model has its data"</summary>
        Friend ReadOnly Property Gblock_Str_ModelEveryGBlocValid() As String
            Get
                Return ResourceManager.GetString("Gblock_Str_ModelEveryGBlocValid", resourceCulture)
            End Get
        End Property

        ''' <summary>"Select a block instance"</summary>
        Friend ReadOnly Property Gblock_Str_SelectABlockInst() As String
            Get
                Return ResourceManager.GetString("Gblock_Str_SelectABlockInst", resourceCulture)
            End Get
        End Property

        ''' <summary>"Gravity center of the block"</summary>
        Friend ReadOnly Property Gblock_Str_SelectBlockGravityCenter() As String
            Get
                Return ResourceManager.GetString("Gblock_Str_SelectBlockGravityCenter", resourceCulture)
            End Get
        End Property

        ''' <summary>"Select the GBlocks in the list"</summary>
        Friend ReadOnly Property Gblock_Str_SelectGBlockInList() As String
            Get
                Return ResourceManager.GetString("Gblock_Str_SelectGBlockInList", resourceCulture)
            End Get
        End Property

        ''' <summary>"Select one GBlock in the list"</summary>
        Friend ReadOnly Property Gblock_Str_SelectOneGBlockInList() As String
            Get
                Return ResourceManager.GetString("Gblock_Str_SelectOneGBlockInList", resourceCulture)
            End Get
        End Property

        ''' <summary>"GBlocks of the model"</summary>
        Friend ReadOnly Property Gblock_Title_ModelAnalysis() As String
            Get
                Return ResourceManager.GetString("Gblock_Title_ModelAnalysis", resourceCulture)
            End Get
        End Property

        ''' <summary>"Mass"</summary>
        Friend ReadOnly Property STD_Mass() As String
            Get
                Return ResourceManager.GetString("STD_Mass", resourceCulture)
            End Get
        End Property

        ''' <summary>"Name"</summary>
        Friend ReadOnly Property STD_Name() As String
            Get
                Return ResourceManager.GetString("STD_Name", resourceCulture)
            End Get
        End Property

    End Module
End Namespace
