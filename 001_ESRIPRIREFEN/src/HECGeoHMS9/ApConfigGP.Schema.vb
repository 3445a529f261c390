' Helpers for the ApConfig geoprocessing tools: they adjust parameter values that hold table
' schemas, build coded-value and field domains for tool parameters, set up a project's document,
' geodatabase, raster workspace and XML configuration, and add fields or create feature classes
' and tables. SetArcHydroEnvironment reads geoprocessing environment values, loads the
' configuration through ApProgWorkMgr, derives file names from the last template path, and opens
' or creates workspaces. It then copies the TemplateView layer list into a MapViews entry, saves
' the file and writes the environment values back. The field and table helpers pass positional
' arguments to GeoProcessor.Execute and treat a maximum severity below 2 as success. The shared
' configNodeName set there is what later XPath lookups depend on.
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Geoprocessing
Imports ApFramework9
Namespace HECGeoHMS9
Partial Public Class ApConfigGP
    Inherits ApConfig

    ''' <summary>
    ''' Adds to a copy of the parameter's DETable every apLayer field it lacks, taking each new
    ''' field's name and type from ahdApLayer's field with the same tag, then packs the copy into
    ''' gpPararam. It returns True when it completes; an exception falls through the empty Catch and
    ''' yields the Boolean default False.
    ''' </summary>
    Public Shared Function UpdateGPParameterWithFields(ByRef gpPararam As IGPParameter, ByVal apLayer As ApLayer, ByVal ahdApLayer As ApLayer) As Boolean
        Try
            '//update the parameter that is a DETable only at this time.
            '//import ahd apLayer into apLayer.
            '// this is because the input data could have missing layers.
            '// also when the data model changes between releases the model info will not reflect model lif in data
            Dim gpDeTableParam As IGPValue
            Dim gpParamClone As IGPValue
            Dim pGPClone As IClone
            ' Edits go to a clone of the unpacked value, and only PackGPValue commits them to the
            ' parameter.
            gpDeTableParam = m_gpUtilities.UnpackGPValue(gpPararam)

            pGPClone = gpDeTableParam
            gpParamClone = pGPClone.Clone

            ' If decoding yields Nothing, no field is added, nothing is packed, and True is still
            ' returned.
            Dim pDeTable As IDETable = m_gpUtilities.DecodeDETable(gpParamClone)
            Dim layerFields As ApFields = apLayer.Fields
            Dim ahdApFields As ApFields = ahdApLayer.Fields

            If Not pDeTable Is Nothing Then
                For Each layerField As ApField In layerFields
                    ' Presence is checked by the layer field's Name, so a field already in the
                    ' value is left as it is.
                    Dim gpfield As IField = m_gpUtilities.FindField(gpParamClone, layerField.Name)
                    If gpfield Is Nothing Then
                        '//if field being added is an HMS field update it
                        Dim ahdApField As ApField = ahdApLayer.Fields.GetApFieldByTagName(layerField.TagName)
                        '//add field from ahdZonal2d
                        Dim pfields As IFieldsEdit = pDeTable.Fields
                        Dim pfield As IFieldEdit = New ESRI.ArcGIS.Geodatabase.Field()
                        pfield.Name = ahdApField.Name
                        pfield.Type = ahdApField.FieldType
                        pfields.AddField(pfield)
                        ' Assigning Fields back writes the edited collection into the DETable held
                        ' by the clone.
                        pDeTable.Fields = pfields
                    End If

                    ' Packing runs once per layer field, so after the loop the parameter holds the
                    ' clone with every addition.
                    m_gpUtilities.PackGPValue(gpParamClone, gpPararam)

                Next
            End If

            Return True
        Catch ex As Exception

        End Try

    End Function
    ''' <summary>
    ''' Copies the input parameter's value into the output parameter when it decodes as a DETable,
    ''' so the output starts with the input's schema. The two parameters get separate value objects
    ''' because a clone is packed. It returns True on completion and False by default after an
    ''' exception.
    ''' </summary>
    Public Shared Function UpdateOutputDETableWithInput(ByRef gpInputPararam As IGPParameter, ByRef gpOutputPararam As IGPParameter) As Boolean
        Try
            Dim gpDeTableParam As IGPValue
            Dim gpParamClone As IGPValue
            Dim pGPClone As IClone
            gpDeTableParam = m_gpUtilities.UnpackGPValue(gpInputPararam)

            pGPClone = gpDeTableParam
            gpParamClone = pGPClone.Clone

            Dim pDeTable As IDETable = m_gpUtilities.DecodeDETable(gpParamClone)
            If Not pDeTable Is Nothing Then

                m_gpUtilities.PackGPValue(gpParamClone, gpOutputPararam)


            End If
            Return True
        Catch ex As Exception

        End Try
    End Function


#Region "Returns domains"


    ''' <summary>
    ''' Builds a two-entry coded domain for a Boolean parameter: True is shown as trueString and
    ''' False as falseString. It returns Nothing if building fails.
    ''' </summary>
    Public Shared Function ReturnBooleanDomain(ByVal trueString As String, ByVal falseString As String) As IGPDomain
        Try
            Dim gpDomain As IGPDomain
            Dim gpCodedDomain As IGPCodedValueDomain = New GPCodedValueDomain

            Dim gpBooleanTure As IGPBoolean = New GPBoolean()
            gpBooleanTure.Value = True
            Dim gpBooleanFalse As IGPBoolean = New GPBoolean()
            gpBooleanFalse.Value = False

            gpCodedDomain.AddCode(gpBooleanTure, trueString)
            gpCodedDomain.AddCode(gpBooleanFalse, falseString)
            gpDomain = gpCodedDomain
            Return gpDomain
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Each array element becomes both the code and its shown name, so {"Yes","No"} gives two codes
    ''' spelled exactly so. An empty array has upper bound -1, so the loop is skipped and an empty
    ''' domain is returned. A Nothing array throws in GetUpperBound, and the method returns Nothing.
    ''' </summary>
    Public Shared Function ReturnStringDomain(ByVal value() As String) As IGPDomain
        Try
            Dim gpDomain As IGPDomain
            Dim gpCodedDomain As IGPCodedValueDomain = New GPCodedValueDomain
            Dim s As String
            Dim upperLoop As Integer = value.GetUpperBound(0)


            Dim i As Integer
            For i = 0 To upperLoop
                s = value(i)
                gpCodedDomain.AddStringCode(s, s)
            Next

            gpDomain = gpCodedDomain
            Return gpDomain
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same loop as ReturnStringDomain, but it returns the coded-value interface so callers can add
    ''' or read codes without casting.
    ''' </summary>
    Public Shared Function ReturnStringCodeValueDomain(ByVal value() As String) As IGPCodedValueDomain
        Try
            Dim s As String
            Dim upperLoop As Integer = value.GetUpperBound(0)
            Dim gpCodedDomain As IGPCodedValueDomain = New GPCodedValueDomain
            Dim i As Integer
            For i = 0 To upperLoop
                s = value(i)
                gpCodedDomain.AddStringCode(s, s)
            Next
            Return gpCodedDomain
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Field domain that offers only double, integer, single and small-integer fields. It hides the
    ''' listed geometry and object-id names so they cannot be picked. After an exception it returns
    ''' Nothing, the default for the reference return type.
    ''' </summary>
    Public Shared Function ReturnNumericFieldDomain() As IGPDomain
        Try

            Dim fieldDomain As IGPFieldDomain
            fieldDomain = New GPFieldDomain
            ' Exclusion is by exact field name, so these system fields are removed even though
            ' Shape_Area and Shape_Length are numeric.
            fieldDomain.AddExcludeField("Shape_Area")
            fieldDomain.AddExcludeField("Shape_Length")
            fieldDomain.AddExcludeField("OBJECTID")
            fieldDomain.AddExcludeField("OID")
            fieldDomain.AddExcludeField("FID")
            fieldDomain.AddType(esriFieldType.esriFieldTypeDouble)
            fieldDomain.AddType(esriFieldType.esriFieldTypeInteger)
            fieldDomain.AddType(esriFieldType.esriFieldTypeSingle)
            fieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)


            Dim gpdomain As IGPDomain
            gpdomain = fieldDomain
            Return gpdomain

        Catch ex As Exception

        End Try
    End Function

#End Region
#Region "Set Arc Hydro Environment GP version"
    ''' <summary>
    ''' Ties the open document to a project document, geodatabase, feature dataset, raster workspace
    ''' and XML configuration, then publishes the names through the geoprocessing environment. It
    ''' returns reconstructXMLDocument's result, or False with exMessage set when any step throws.
    ''' The variable name chooses between the two check-and-create routines and between the two file
    ''' suffixes below.
    ''' </summary>
    Public Shared Function SetArcHydroEnvironment(ByVal app As IApplication, ByRef ahdName As String, ByRef exMessage As String, Optional ByVal ahdVariableName As String = K_ENVNAME_AHDOCUMENT, Optional ByVal ahProjectVariableName As String = "ahprojectname") As Boolean

        Dim pProgWorkMgr As ApProgWorkMgr
        Dim retValue As Boolean
        Dim pGeoDatabaseWorkSpace As IWorkspace
        Dim created As Boolean
        Dim pnodeTVLayers As MSXML2.IXMLDOMNode
        Dim pTVLayersNode As MSXML2.IXMLDOMNode
        Dim pApClonedTVLayersNode As MSXML2.IXMLDOMElement
        Dim pApMVNode As MSXML2.IXMLDOMNode
        Dim pApMVElement As MSXML2.IXMLDOMNode
        Dim pZonal2DFeatureDS As IFeatureDataset
        Dim par3 As MSXML2.IXMLDOMNode
        Dim pnewnode As MSXML2.IXMLDOMNode
        Dim dname As String
        Dim wsRasterWorkspace As IWorkspace
        Dim dRasterName As String
        'dRasterPath only holds the project path
        Dim dRasterPath As String


        Dim ahProjectName As String
        Dim sFiles As String
        Dim v As String
        Dim dlen As String
        Dim parray() As String
        Try

            pProgWorkMgr = New ApProgWorkMgr

            'Handle ahd projects open or create new
            '
            'Choices
            ' 1) ahdocument empty; create ahd by asking user, creating GDB and dataset if they don't exist
            ' 2) ahdocument exists with same name as document; use it
            ' 3) ahdocument exists with different name; throw error message that ahd does not correspond to open document.

            ahdName = GeoProcessor.GetEnvironmentValue(ahdVariableName)


            If ahdVariableName = K_ENVNAME_AHDOCUMENT Then
                ahdName = CheckAndCreateAHD(ahdName, False)
            End If

            If ahdVariableName = K_ENVNAME_GEOHMSDOCUMENT Then
                ahdName = CheckAndCreateGeoHMSAHD(ahdName, False)
            End If

            ' This environment value is replaced a few lines below by the name taken from the
            ' focus map.
            ahProjectName = GeoProcessor.GetEnvironmentValue(ahProjectVariableName)
            ' LoadXml's result becomes the shared configNodeName; every XPath query below and the
            ' later location setters are rooted at it.
            configNodeName = pProgWorkMgr.LoadXml(ahdName)

            'implement the localization v1.3 - replace the ArcHydro root element by project name
            Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument

            pMxDoc = CType(app.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)

            Dim pActiveMap As ESRI.ArcGIS.Carto.IMap
            pActiveMap = pMxDoc.FocusMap
            ' The project name taken from the focus map is used as the feature dataset name, the
            ' raster folder name and the MapViews child element name.
            ahProjectName = pProgWorkMgr.pUtils.GetMapElementName(pMxDoc, pActiveMap.Name, pActiveMap)

            'need to find the folder of the new ahd file

            sFiles = app.Templates.Item(app.Templates.Count - 1)
            parray = sFiles.Split("\")

            v = parray(parray.GetUpperBound(0))
            dlen = sFiles.Substring(0, sFiles.Length - v.Length)

            v = LCase(v)
            v = v.Substring(0, v.Length - 4)
            If ahdVariableName = K_ENVNAME_AHDOCUMENT Then
                ahdName = dlen & v & ".ahd"
            ElseIf ahdVariableName = K_ENVNAME_GEOHMSDOCUMENT Then
                ahdName = dlen & v & "_GeoHMS.ahd"

            End If

            Dim metaDataArchiveMethod As ApProgConstants = ApProgConstants.lmatFileGeodatabase
            Dim nLocationType As Short
            Dim sLocationType As String

            ' GetLocationType fills nLocationType by reference, and that short decides which kind
            ' of geodatabase to use.
            metaDataArchiveMethod = pProgWorkMgr.GetLocationType(ApConfig.configNodeName, nLocationType)
            sLocationType = CStr(nLocationType)

            ' Compared as a string with the file geodatabase constant. A match opens or creates
            ' <base>.gdb in the folder; otherwise CreateMDBWorkSpace is called with the same base
            ' name and folder.
            If sLocationType = ApProgConstants.lmatFileGeodatabase Then  'geodatabase
                'needs to set workspace type to NONE in case the user file geodatabase is selected
                pGeoDatabaseWorkSpace = pProgWorkMgr.pUtils.Try2OpenOrCreateFileGDB(dlen, v & ".gdb", app.hWnd, created, Nothing, True)
            Else
                pGeoDatabaseWorkSpace = pProgWorkMgr.pUtils.CreateMDBWorkSpace(v, created, dlen)
            End If

            If Not pGeoDatabaseWorkSpace Is Nothing Then
                Dim pFeatureWorkSpace As IFeatureWorkspace = pGeoDatabaseWorkSpace

                ' Opening throws when the dataset does not exist; the empty Catch leaves it
                ' Nothing so the check below creates it with the focus map's spatial reference.
                Try
                    'This accommodates instances where feature class components are left over in a GDB
                    'with no corresponding feature dataset or feature classes exist without a feature dataset
                    pZonal2DFeatureDS = pFeatureWorkSpace.OpenFeatureDataset(ahProjectName)
                Catch ex As Exception

                End Try

                If pZonal2DFeatureDS Is Nothing Then
                    pZonal2DFeatureDS = pProgWorkMgr.pUtils.CreateDataset(ahProjectName, pGeoDatabaseWorkSpace, pMxDoc.FocusMap.SpatialReference)
                End If

                ' Creates the unique-id tables in this workspace, named by application constants,
                ' with LAYERKEY, the HydroID field, LAYERNAME and IDNAME as the column names
                ' passed in.
                pProgWorkMgr.CreateUniqueIdTables(pGeoDatabaseWorkSpace, pProgWorkMgr.GetAppConst(ApProgConstants.lmacidTableName), pProgWorkMgr.GetAppConst(ApProgConstants.lmacidGDBInfoTable), "LAYERKEY", FN_HYDROID, "LAYERNAME", "", "IDNAME")

            End If
            ' The vector location stored in the configuration is the workspace path joined with
            ' the dataset name.
            dname = pGeoDatabaseWorkSpace.PathName & "\" & ahProjectName


            ' The raster workspace sits beside the document as folder plus project name; its
            ' PathName is stored as the raster location.
            wsRasterWorkspace = pProgWorkMgr.pUtils.CreateRasterWorkspace(dlen & ahProjectName, created)

            dRasterName = wsRasterWorkspace.PathName


            dRasterPath = dlen

            'update xml
            pTVLayersNode = pProgWorkMgr.pXMLMgr.DOMDoc.selectSingleNode("//" & ApConfig.configNodeName & "/TemplateView/ApLayers")
            ' A deep clone gives the map view its own copy of the template layer list, so later
            ' edits do not touch TemplateView.
            pApClonedTVLayersNode = pTVLayersNode.cloneNode(True)

            pnodeTVLayers = pProgWorkMgr.pXMLMgr.DOMDoc.selectSingleNode("//" & ApConfig.configNodeName & "/MapViews")
            par3 = pProgWorkMgr.pXMLMgr.DOMDoc.selectSingleNode("//" & ApConfig.configNodeName)

            ' With no MapViews node, both MapViews and the project element are appended under the
            ' root and the cloned layer list becomes the project element's first child.
            If pnodeTVLayers Is Nothing Then
                'The <MapViews> subnode does not exist. Create a new applayers note for the new mapview 
                pnodeTVLayers = CreateAndInsertNode(par3, "MapViews")
                pApMVNode = CreateAndInsertNode(pnodeTVLayers, ahProjectName)
                pnewnode = pApMVNode.insertBefore(pApClonedTVLayersNode, pApMVNode.firstChild)
            Else
                pApMVElement = pProgWorkMgr.pXMLMgr.DOMDoc.selectSingleNode("//" & ApConfig.configNodeName & "/MapViews/" & ahProjectName)
                ' An existing project element under MapViews is left untouched, so its layer
                ' settings survive a rerun; only a missing one is created with the clone.
                If pApMVElement Is Nothing Then
                    pApMVElement = CreateAndInsertNode(pnodeTVLayers, ahProjectName)
                    pnewnode = pApMVElement.insertBefore(pApClonedTVLayersNode, pApMVElement.firstChild)


                End If
            End If

            ' Locations go into the loaded XML before it is saved to ahdName. The environment
            ' values are then updated so later tools resolve the same document and project.
            pProgWorkMgr.SetRasterLocation(ApConfig.configNodeName, dRasterName, ahProjectName)
            pProgWorkMgr.SetVectorLocation(ApConfig.configNodeName, dname, ahProjectName)

            pProgWorkMgr.pXMLMgr.SaveNode2File(ahdName, ApConfig.configNodeName)
            GeoProcessor.SetEnvironmentValue(ahdVariableName, ahdName)
            GeoProcessor.SetEnvironmentValue(ahProjectVariableName, ahProjectName)

            retValue = reconstructXMLDocument() ' Rebuild the xml properties on Apmaplayouts
            Return retValue


        Catch ex As Exception
            exMessage = ex.ToString()
            retValue = False
        Finally
            'Release and cleanup xml nodes

            If Not pProgWorkMgr Is Nothing Then
                ' The Finally block releases the manager, workspaces and dataset on success and on
                ' failure, and clears the XML node references.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pProgWorkMgr)
                pProgWorkMgr = Nothing
            End If
            If Not pGeoDatabaseWorkSpace Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pGeoDatabaseWorkSpace)
                pGeoDatabaseWorkSpace = Nothing
            End If
            If Not wsRasterWorkspace Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(wsRasterWorkspace)
                wsRasterWorkspace = Nothing
            End If
            If Not pZonal2DFeatureDS Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pZonal2DFeatureDS)
                pZonal2DFeatureDS = Nothing

            End If

            pApMVElement = Nothing
            pTVLayersNode = Nothing
            pApClonedTVLayersNode = Nothing
            pnewnode = Nothing
            pnodeTVLayers = Nothing
            pApMVNode = Nothing
            par3 = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Creates an element with optional text and inserts it as the parent's first child, not at the
    ''' end, returning the inserted node.
    ''' </summary>
    Public Shared Function CreateAppendElement(ByVal parentNode As MSXML2.IXMLDOMNode, ByVal name As String, Optional ByVal innerText As String = Nothing) As MSXML2.IXMLDOMNode

        Dim vNode As MSXML2.IXMLDOMElement
        Dim returnNode As MSXML2.IXMLDOMNode
        vNode = parentNode.ownerDocument.createElement(name)
        If Not innerText Is Nothing Then
            vNode.text = innerText
        End If
        returnNode = parentNode.insertBefore(vNode, parentNode.firstChild)
        Return returnNode

    End Function
    ''' <summary>
    ''' Appends a new element as the parent's last child. In both branches the reference node is
    ''' Nothing (no children, or the last child's nextSibling), and insertBefore with Nothing
    ''' appends.
    ''' </summary>
    Public Shared Function CreateAndInsertNode(ByVal parentNode As MSXML2.IXMLDOMNode, ByVal name As String) As MSXML2.IXMLDOMNode

        Dim vNode As MSXML2.IXMLDOMElement
        Dim returnNode As MSXML2.IXMLDOMNode
        Dim vNextLastChild As MSXML2.IXMLDOMNode
        vNextLastChild = parentNode.lastChild
        vNode = parentNode.ownerDocument.createElement(name)

        If vNextLastChild Is Nothing Then
            returnNode = parentNode.insertBefore(vNode, vNextLastChild)
        Else
            returnNode = parentNode.insertBefore(vNode, vNextLastChild.nextSibling)
        End If
        Return returnNode

    End Function

#End Region

#Region "Function: AddFieldGP "
    'OVERLOADED
    'add a field to a layer as defined in application.xml
    'the layer can be referenced in by APDataClass2DString or APLayerName
    'ESRI.PRIREFEN.HECGeoHMS9.ApConfig.configNodeName must be set 
    Public Shared Function AddFieldGP(ByVal apLayer As ApLayer, ByVal fieldTag As String, ByRef exMessage As String) As Boolean
        ' Adds the field found by tag through the AddField_management tool on TargetLocation\Name.
        ' The arguments go in the tool's positional order: table, name, type, then empty
        ' precision, scale and length, alias, NULLABLE, empty required flag, and domain name.
        Try

            Dim layerField As ApField = apLayer.Fields.GetApFieldByTagName(fieldTag)

            Dim fieldTypeString As String
            fieldTypeString = GDBHelper.ReturnFieldTypeString(layerField.FieldType, exMessage)

            ' Any non-empty exMessage stops here, including one already present on entry, so
            ' callers must pass an empty string.
            If Not exMessage = "" Then
                AddFieldGP = False
                Exit Function

            End If

            Dim gp As ESRI.ArcGIS.Geoprocessing.GeoProcessor
            Dim pVarArr As IVariantArray
            Dim gpResult As IGeoProcessorResult


            pVarArr = New VarArray
            pVarArr.Add(apLayer.TargetLocation & "\" & apLayer.Name)
            pVarArr.Add(layerField.Name)
            pVarArr.Add(fieldTypeString)

            pVarArr.Add("")
            pVarArr.Add("")

            pVarArr.Add("")
            'if a table or featureclass, set nullable to true
            pVarArr.Add(layerField.Alias)
            pVarArr.Add("NULLABLE")
            pVarArr.Add("")
            pVarArr.Add(layerField.DomainName)
            gp = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
            gpResult = gp.Execute("AddField_management", pVarArr, Nothing)
            ' Severity 0 is a message, 1 a warning and 2 an error, so warnings still count as
            ' success; on error the tool's messages become exMessage.
            If gpResult.MaxSeverity < 2 Then
                AddFieldGP = True
            Else
                exMessage = ReturnGPMessages(gpResult)
                AddFieldGP = False
            End If
        Catch ex As Exception
            exMessage = ex.ToString
            AddFieldGP = False
        End Try
    End Function
    ''' <summary>
    ''' Adds the field found by tag directly through ArcObjects. Unlike the tool path, it sets the
    ''' length from FieldWidth, always makes the field nullable, and attaches the named domain only
    ''' when the feature class's workspace has it.
    ''' </summary>
    Public Shared Function AddFieldAO(ByRef inputFeatureClass As IFeatureClass, ByVal aplayer As ApLayer, ByVal fieldTag As String, ByRef exMessage As String) As Boolean
        Try

            Dim layerField As ApField = aplayer.Fields.GetApFieldByTagName(fieldTag)
            Dim ds As IDataset = inputFeatureClass
            Dim pDomain As IDomain
            ' A failed domain lookup is swallowed, so the field is still added, just without a
            ' domain.
            Try
                Dim wsDomains As IWorkspaceDomains = ds.Workspace
                pDomain = wsDomains.DomainByName(layerField.DomainName)

            Catch ex As Exception

            End Try


            Dim pField As IFieldEdit
            pField = New Field
            pField.Type = layerField.FieldType
            pField.Name = layerField.Name
            pField.IsNullable = True
            pField.AliasName = layerField.Alias
            pField.Length = layerField.FieldWidth
            If Not pDomain Is Nothing Then
                pField.Domain = pDomain
            End If
            inputFeatureClass.AddField(pField)

            AddFieldAO = True

        Catch ex As Exception
            exMessage = ex.ToString
            AddFieldAO = False
        End Try
    End Function
    'add a field to a layer as defined in application.xml
    'the layer can be referenced in by APDataClass2DString or APLayerName
    'ESRI.PRIREFEN.HECGeoHMS9.ApConfig.configNodeName must be set 
    Public Shared Function AddFieldGP(ByVal layerFullName As String, ByVal apField As ApField, ByRef exMessage As String) As Boolean
        ' Same tool call as the tag-based overload, but the caller supplies the full table path
        ' and the ApField directly, so no layer lookup is involved.
        Try

            Dim fieldTypeString As String
            fieldTypeString = ESRI.PRIREFEN.ApHydro.GDBHelper.ReturnFieldTypeString(apField.FieldType, exMessage)
            If Not exMessage = "" Then
                AddFieldGP = False
                Exit Function

            End If

            Dim gp As ESRI.ArcGIS.Geoprocessing.GeoProcessor
            Dim pVarArr As IVariantArray
            Dim gpResult As IGeoProcessorResult


            pVarArr = New VarArray
            pVarArr.Add(layerFullName)
            pVarArr.Add(apField.Name)
            pVarArr.Add(fieldTypeString)

            pVarArr.Add("")
            pVarArr.Add("")

            pVarArr.Add("")
            'if a table or featureclass, set nullable to true
            pVarArr.Add(apField.Alias)
            pVarArr.Add("NULLABLE")
            pVarArr.Add("")
            pVarArr.Add(apField.DomainName)
            gp = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
            gpResult = gp.Execute("AddField_management", pVarArr, Nothing)
            If gpResult.MaxSeverity < 2 Then
                AddFieldGP = True
            Else
                exMessage = ReturnGPMessages(gpResult)
                AddFieldGP = False
            End If
        Catch ex As Exception
            exMessage = ex.ToString
            AddFieldGP = False
        End Try
    End Function
#End Region


#Region "Import CreateFeatureClass into apLayer"
    ''' <summary>
    ''' Maps hasZ and hasM to the tool keywords: only apHasTrue gives ENABLED, and any other value
    ''' gives DISABLED. The result of GDBHelper.CreateFeatureClassGP is returned as is; after an
    ''' exception exMessage is set and Nothing is returned.
    ''' </summary>
    Public Shared Function CreateFeatureClassGP(ByVal apLayer As ApLayer, ByRef exMessage As String) As IFeatureClass
        Try
            Dim fcHasM As String
            Dim fcHasZ As String

            If apLayer.hasZ = ApHas.apHasTrue Then
                fcHasZ = "ENABLED"
            Else
                fcHasZ = "DISABLED"
            End If

            If apLayer.hasM = ApHas.apHasTrue Then
                fcHasM = "ENABLED"
            Else
                fcHasM = "DISABLED"
            End If

            Dim fc As IFeatureClass = GDBHelper.CreateFeatureClassGP(apLayer.TargetLocation, apLayer.Name, apLayer.ShapeType, exMessage, "", fcHasZ, fcHasM, Nothing, False)
            Return fc
        Catch ex As Exception
            exMessage = ex.ToString
        End Try
    End Function
#End Region

#Region "Import: CreateTable "

    ''' <summary>
    ''' Runs CreateTable_management with only the location and name, returning True when the highest
    ''' severity is below 2.
    ''' </summary>
    Public Shared Function CreateTableGP(ByVal datapath As String, ByVal name As String, ByRef exMessage As String) As Boolean

        Try
            Dim gp As ESRI.ArcGIS.Geoprocessing.GeoProcessor
            Dim pVarArr As IVariantArray
            Dim gpResult As IGeoProcessorResult
            pVarArr = New VarArray
            pVarArr.Add(datapath)
            pVarArr.Add(name)
            gp = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
            gpResult = gp.Execute("CreateTable_management", pVarArr, Nothing)
            If gpResult.MaxSeverity < 2 Then
                CreateTableGP = True
            Else
                exMessage = ReturnGPMessages(gpResult)
                CreateTableGP = False
            End If
        Catch ex As Exception
            exMessage = ex.ToString
            CreateTableGP = False

        End Try


    End Function

    ''' <summary>
    ''' Creates TargetLocation\Name with the tool and opens it from that path whether or not the
    ''' tool reported an error. Callers should check exMessage, which is empty on success, as well
    ''' as the returned table. After an exception exMessage is set and Nothing is returned.
    ''' </summary>
    Public Shared Function CreateTableGP(ByVal apLayer As ApLayer, ByRef exMessage As String) As ITable
        Try
            Dim gp As ESRI.ArcGIS.Geoprocessing.GeoProcessor
            Dim pVarArr As IVariantArray
            Dim gpResult As IGeoProcessorResult
            Dim gpUtils As New GPUtilities

            pVarArr = New VarArray
            pVarArr.Add(apLayer.TargetLocation)
            pVarArr.Add(apLayer.Name)
            gp = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
            gpResult = gp.Execute("CreateTable_management", pVarArr, Nothing)
            If gpResult.MaxSeverity < 2 Then
                exMessage = ""
            Else
                exMessage = ReturnGPMessages(gpResult)

            End If
            Dim tbl As ITable = gpUtils.OpenTableFromString(apLayer.TargetLocation & "\" & apLayer.Name)
            Return tbl
        Catch ex As Exception
            exMessage = ex.ToString


        End Try


    End Function
#End Region

End Class
End Namespace
