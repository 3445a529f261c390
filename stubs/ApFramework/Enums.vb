' Stand-in for the enumerations of the outside framework ApFramework9 (plus the runtime enum VBRUN) that the code uses.
'
' One member per value: the code names each value of an enumeration by its one member (in
' ApKeyConstants, 0 is both a collection key and the success code). The evidence is noted where
' the name alone does not tell it (file:line; HG/ is the code folder HECGeoHMS9 under
' 001_ESRIPRIREFEN/src).

Namespace ApFramework9

    ''' <summary>
    ''' Keys of ApProgWorkMgr.GetResString(key), which returns a fixed string that the code uses
    ''' as a dCollection key and as a function-parameter name; also a few codes the code compares
    ''' with results and errors.
    ''' </summary>
    Public Enum ApKeyConstants

        ' --- Resource keys -------------------------------------------------------
        apkCaption = 101            ' dialog title / function name (slot 1 of the layer request)
        apkHelpTopic = 102          ' help-topic parameter name, and slot 3 of the layer request
        apkMapName = 103            ' map name (slot 5)
        apkProgDebug = 105          ' debug / silent / verbose flag (slot 4)
        apkcConfigRootNode = 109    ' parent node of the config nodes: HG/ApConfigGP.ConfigFiles.vb:171, used as the root of
                                    ' the path GetResString(109) & "/" & config & "/" & GetResString(112) in HG/HMSFunctionsML.vb:62
        apkConfigNodeName = 132     ' config node name (slot 6)
        apkHelpFile = 136           ' help file / help link (slot 2)
        apkApLayers = 143           ' hashtable key of the ApLayers handed to the split workers

        ' --- Keys of the dCollection that GetApLayersByCollection / GetApLayersByWrapper return:
        '     item 0 = ApLayers, item 1 = ApError (the code also reads them as GetValue(CStr(0)) / CStr(1)).
        ApKeyLayers = 0                             ' HG/IdentifyOutlets.vb:157 (its comment says "= 0")
        ApKeyApError = 1                            ' HG/IdentifyOutlets.vb:160

        ' --- Result and error codes. The cancel code is the ApError.Number 20000 that the code tests
        '     elsewhere (HG/HMSLegendRegular.vb:195, HG/MapToHMSUnits.vb:207); it is also thrown and
        '     compared as message text, where VB turns the member into its number "20000".
        AP_TOOL_CANCELLED = 20000                   ' HG/AddProjectPoints.vb:115,120,264
        ApSuccess = 0                               ' HG/IdentifyOutlets.vb:187,347
        ApErrorUnknown = -1                         ' HG/IdentifyOutlets.vb:354: any value other than ApSuccess and the cancel code
    End Enum

    ''' <summary>
    ''' Constants the code compares with a user cancel (ApError.Number or exception text).
    ''' </summary>
    Public Enum ApConstants
        ApConst_UserCancel = 20000                  ' HG/HMSSchematicTopo.vb:375 (apError.Number)
    End Enum

    ''' <summary>
    ''' Kind of data an ApLayer asks for.
    ''' </summary>
    Public Enum ApLayerType
        apFeatureLayer = 0
        apRasterLayer = 1
        apTableLayer = 2
        apRasterCatalogLayer = 3
    End Enum

    ''' <summary>
    ''' Whether an ApLayer must already be in the map or may be made as a new output.
    ''' </summary>
    Public Enum ApLayerCreation
        apLayerMustExist = 0        ' HG/SubbasinDivideTool.vb:362-372: input grids and features
        apLayerCreate = 1
    End Enum

    ''' <summary>
    ''' What the framework does with a requested field (ApField.MustExist); HG/ApConfigGP.LayerData.vb:124-131
    ''' reports a missing field for 1 and 2 and adds it for 3.
    ''' </summary>
    Public Enum ApFieldMustExist
        apFieldNoCheck = 0          ' optional, not checked
        apFieldMustExist = 1        ' must exist
        apFieldMustExistUseName = 2 ' must exist under the name given
        apFieldCreateIfMissing = 3  ' created when missing (HG/SubbasinDivideTool.vb:376-382)
    End Enum

    ''' <summary>
    ''' hasZ / hasM of an ApLayer; only apHasTrue enables Z or M (HG/ApConfigGP.Schema.vb:593-603).
    ''' </summary>
    Public Enum ApHas
        apHasFalse = 0              ' HG/GPCentroidElevation.vb:203,289,301
        apHasTrue = 1               ' HG/ApConfigGP.Schema.vb:593,599
        apHasNA = 2
    End Enum

    ''' <summary>
    ''' Constants of the program manager: a location type returned by GetLocationType and the keys
    ''' of GetAppConst. The values are this stand-in's own; ApProgWorkMgr must use the same ones.
    ''' </summary>
    Public Enum ApProgConstants
        lmatFileGeodatabase = 1     ' HG/ApConfigGP.Schema.vb:278,285 (compared with the Short location type)
        lmacidTableName = 101       ' HG/ApConfigGP.Schema.vb:310 GetAppConst: name of the unique-ID table
        lmacidGDBInfoTable = 102    ' HG/ApConfigGP.Schema.vb:310 GetAppConst: name of the geodatabase info table
    End Enum

    ''' <summary>
    ''' Cursor codes for IMouseCursor.SetCursor.
    ''' </summary>
    Public Enum MouseCursorConstants
        apcWait = 2                 ' HG/FeaturesToRaster.vb:141,362,365; the code elsewhere passes 2 ("1 = Arrow; 2 = Wait", HG/GageWeights.vb:111)
    End Enum

    ''' <summary>
    ''' Message codes. StrComp(ex.Message, apcUserEndedAction, …) (HG/FeaturesToRaster.vb:149)
    ''' turns the member into its number, "20000", the cancel text the code throws.
    ''' </summary>
    Public Enum ApMessageConstants
        apcUserEndedAction = 20000
    End Enum

    ''' <summary>
    ''' Holder of the request-wrapper types.
    ''' </summary>
    Public Class ApModuleBasic
        Private Sub New()
        End Sub

        Public Enum WrapperTypes
            wpInput = 1             ' HG/StartNewProject.vb:261: CStr(…) fills slot 4 of the wrapper header, where
                                    ' most callers pass "1" (e.g. HG/MuskingumCunge.vb:140, HG/AssignIDs.vb:144)
        End Enum
    End Class

    ''' <summary>Result codes of a framework function: success, or input cancelled by the user.</summary>
    Public Enum ue
        UE_SUCCESS = 0
        UE_INPUTCANCEL = 20000
    End Enum

    ''' <summary>The framework's fixed message texts.</summary>
    Public NotInheritable Class ApMessages
        Public Const MSG_SAVE_DOCUMENT As String = "Please save the map document first."
    End Class

End Namespace

' A runtime type library of an older Visual Basic.
Namespace Global.VBRUN

    Public Enum FormShowConstants
        vbModeless = 0
        vbModal = 1
    End Enum

End Namespace
