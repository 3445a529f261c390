' Exports the map's Subbasin and River feature classes with the geoprocessor's
' FeatureClassToFeatureClass tool into the folder that the framework reports for the current map.
' OnCreate stores the ArcMap application and help settings. OnClick requires a saved document,
' caches the focus map and its active view, and then calls the workflow proxy. The proxy declares
' the two themes, builds the option collection, lets the framework resolve the layers, and passes
' them to the worker, which runs both conversions and collects any error messages. The proxy and
' worker read m_map and m_activeview, which only OnClick sets, so they depend on a prior click.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ApFramework9

Imports ESRI.PRIREFEN.ApHydro

Namespace HECGeoHMS9

    ''' <summary>
    ''' The ComClass and ProgId attributes expose the command to COM, which is how ArcMap finds and
    ''' creates it.
    ''' </summary>
    <ComClass(ExportShapeFiles.ClassId, ExportShapeFiles.InterfaceId, ExportShapeFiles.EventsId), _
     ProgId("ESRI.PRIREFEN.HECGeoHMS9.ExportShapeFiles")> _
    Public Class ExportShapeFiles
        Implements ESRI.ArcGIS.SystemUI.ICommand


#Region "COM GUID"
        ''' <summary>
        ''' These GUIDs identify the class and its interfaces in the registry, so changing them
        ''' breaks any existing registration of the command.
        ''' </summary>
        Public Const ClassId As String = "eb3ec6df-7c65-4712-bbde-430804e920f2"
        Public Const InterfaceId As String = "ee5aa81a-9828-40f4-8b20-0af4356050f9"
        Public Const EventsId As String = "5f9e3335-08e4-496e-af14-7acd40ff8f30"
#End Region

        ''' <summary>
        ''' Set once in OnCreate from the hook. The document, map and view fields below are
        ''' refreshed on every click.
        ''' </summary>
        Private m_app As IApplication
        Private m_doc As IMxDocument
        Private m_map As IMap
        Private m_activeview As IActiveView
        Private m_mousecursor As IMouseCursor
        Private m_helpFile As String
        Private m_helpTopic As String
        Private m_hmsConfig As HMSConfig
        Private m_hmsFunctions As HMSFunctions = New HMSFunctions
        Private m_utilsGen As ApFramework9.ApUtilsGenClass = New ApFramework9.ApUtilsGenClass

#Region "Operations"
        ''' <summary>
        ''' The empty getter returns the Integer default 0, so the command supplies no bitmap.
        ''' </summary>
        Public ReadOnly Property Bitmap() As Integer Implements ICommand.Bitmap
            Get
            End Get
        End Property

        Public ReadOnly Property Caption() As String Implements ICommand.Caption
            Get
                Return "Background Shape File"
            End Get
        End Property

        Public ReadOnly Property Category() As String Implements ICommand.Category
            Get
                Return "GeoHMS9"
            End Get
        End Property

        ''' <summary>
        ''' The empty getter returns False, so the command never shows as checked.
        ''' </summary>
        Public ReadOnly Property Checked() As Boolean Implements ICommand.Checked
            Get
            End Get
        End Property

        ''' <summary>
        ''' The command is always enabled. OnClick's saved-document check is the only gate before
        ''' the export runs.
        ''' </summary>
        Public ReadOnly Property Enabled() As Boolean Implements ICommand.Enabled
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' The empty getter returns 0.
        ''' </summary>
        Public ReadOnly Property HelpContextID() As Integer Implements ICommand.HelpContextID
            Get
            End Get
        End Property

        Public ReadOnly Property HelpFile() As String Implements ICommand.HelpFile
            Get
                Return m_helpFile
            End Get
        End Property

        Public ReadOnly Property Message() As String Implements ICommand.Message
            Get
                Return "Background Shape File"
            End Get
        End Property

        Public ReadOnly Property Name() As String Implements ICommand.Name
            Get
                Return "Background Shape File"
            End Get
        End Property

        Public Sub OnClick() Implements ICommand.OnClick
            Try
                Try
                    'Make sure Arcmap document has been saved.
                    If Not ApConfig.apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", Me.Tooltip, False) Then Return

                    ' The document, map and view are read again on each click so the export
                    ' follows whichever map has focus at that moment.
                    Me.m_doc = CType(m_app.Document, IMxDocument)
                    Me.m_map = m_doc.FocusMap
                    Me.m_activeview = CType(Me.m_map, IActiveView)

                    m_mousecursor = New MouseCursor
                    m_mousecursor.SetCursor(2)
                    ' Passing 0 means not silent, so the proxy shows the worker's result message.
                    ExportShapeFilesWp(0)

                Catch ex As Exception
                    ' A message that equals "20000" in a text comparison is treated as a quiet
                    ' cancel. This mirrors the ApError number 20000 that the proxy treats as a
                    ' user cancel.
                    If StrComp(ex.Message, 20000, CompareMethod.Text) <> 0 Then
                        MsgBox(ex.Message, MsgBoxStyle.Information, Me.Caption)
                    End If
                Finally
                End Try
            Catch ex As Exception
                ' The outer handler reports failures that escape the inner handler, including any
                ' failure of the message box itself.
                ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
            End Try
        End Sub
#End Region


#Region "Creation"
        ''' <summary>
        ''' The hook is kept as the IApplication that OnClick later reads the document from.
        ''' </summary>
        Public Sub OnCreate(ByVal hook As Object) Implements ICommand.OnCreate

            Try
                m_app = hook

                Me.m_helpFile = ApConfig.helpFileName
                Me.m_hmsConfig = New HMSConfig(Nothing, True, "hms")
                If ApConfig.apProgMgr IsNot Nothing Then
                    ' The help topic is looked up only when the framework's program manager is
                    ' loaded. Otherwise it stays empty and falls back to the caption on the next
                    ' line.
                    m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "ExportShapeFiles", ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkHelpTopic), "")
                End If
                m_helpTopic = IIf(m_helpTopic = "", Caption, m_helpTopic)
                ' This fixed assignment overrides the configured or caption-based value, so the
                ' help link always targets the "Background Map" topic.
                m_helpTopic = "Background Map"
            Catch ex As Exception
                ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)

            End Try
        End Sub
#End Region

#Region "Tooltip"
        Public ReadOnly Property Tooltip() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Tooltip
            Get
                Return "Export Shape Files"
            End Get
        End Property
#End Region

        ' '''''''''''''''''''''
        ' Workflow proxy
        ' '''''''''''''''''''''
        Private Sub ExportShapeFilesWp(ByVal silent As Integer)
            Try
                ' Every later framework call goes through apProgMgr, so the proxy stops here when
                ' it is missing.
                If ApConfig.apProgMgr Is Nothing Then MsgBox("ApFramework9 is not loaded, load the framework and try again!") : Return

                'Prepare inputs
                'Define some themes
                Dim myThemes As ApLayers = New ApLayersClass
                Dim aLayer As ApLayer
                ' add sub-basin theme
                aLayer = myThemes.Create("Subbasin", True, ApFramework9.ApLayerType.apFeatureLayer, , , esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple)
                ' The themes are keyed by their tag names. The worker looks them up again by
                ' "Subbasin" and "River", so those strings must stay in step.
                myThemes.Add(aLayer, aLayer.TagName)

                aLayer = myThemes.Create("River", True, ApFramework9.ApLayerType.apFeatureLayer, , , esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple)
                myThemes.Add(aLayer, aLayer.TagName)

                Dim optValues As New DCollection
                optValues.Add(Caption, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkCaption))
                ' Builds a compiled-help link with spaces replaced by underscores. For example,
                ' the topic "Background Map" yields "...::/HEC-GeoHMS4.2.htm#Background_Map".
                optValues.Add(ApConfigBasic.getAppPath & ApConfig.helpFileName & "::/HEC-GeoHMS4.2.htm#" & Replace(Trim(m_helpTopic), " ", "_"), ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkHelpFile))
                optValues.Add("", ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkHelpTopic))
                optValues.Add(1, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkProgDebug))
                optValues.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkMapName))
                optValues.Add(ApConfig.configNodeName("HECGeoHMS.xml"), ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkConfigNodeName))

                'Collect User Inputs and put them into a DCollection with the themes
                optValues = ApConfig.apProgMgr.GetApLayersByCollection(myThemes, optValues)
                ' A Nothing result means the framework could not resolve the inputs at all.
                If optValues Is Nothing Then
                    Throw New ApplicationException("Problem with input themes.  Operation cancelled!")
                Else
                    'User inputs may be ok (e.g., should not have empty label field)
                    myThemes = CType(optValues.GetValue(0), ApLayers)
                    ' The returned collection holds the resolved themes at index 0 and an ApError
                    ' at index 1. When the themes are Nothing, the error decides the outcome:
                    ' number 20000 returns quietly as a cancel, and any other number throws with
                    ' the error text prefixed. When both are Nothing, nothing happens.
                    If myThemes Is Nothing Then
                        Dim layerError As ApError = CType(optValues.GetValue(1), ApError)
                        If layerError IsNot Nothing Then
                            Dim errMsg As String = "Problem with input themes.  Operation cancelled!"
                            If layerError.Number <> 20000 Then
                                errMsg = layerError.toString & " " & errMsg
                                Throw New ApplicationException(errMsg)
                            Else
                                Return
                            End If
                        End If
                    Else
                        'Operation Functions
                        If myThemes.Count = 0 Then
                            Throw New ApplicationException("Problem with input layers,Operation cancelled!")
                        Else
                            ' The worker returns a success text, geoprocessing messages or
                            ' exception text, so its result is never empty. The message therefore
                            ' appears whenever silent is 0.
                            Dim outMsg As String = ExportShapeFilesWk(myThemes, Caption)
                            If outMsg <> "" And silent = 0 Then
                                MsgBox(outMsg, MsgBoxStyle.Information, Caption)
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Exceptions thrown above end up here and are shown with the proxy's name as the
                ' title.
                MsgBox(ex.Message, MsgBoxStyle.Information, "ExportShapeFilesWp")
            End Try
        End Sub
#Region "Workflow"


        ''' <summary>
        ''' Returns a message instead of throwing, so callers only need to display the result.
        ''' </summary>
        Public Function ExportShapeFilesWk(ByVal apLayers As ApLayers, ByVal title As String) As String
            Try
                Dim pSubbasinLayer As ApLayer = apLayers.GetApLayerByTagName("Subbasin")
                Dim pRiverTerminusLayer As ApLayer = apLayers.GetApLayerByTagName("River")
                ' The output folder comes from the framework's raster location for the current
                ' map's configuration.
                Dim targetPath As String = ApConfig.apProgMgr.GetRasterLocation(ApConfig.configNodeName(""), m_map.Name)
                ' Ensures a trailing backslash, so "C:\proj" becomes "C:\proj\".
                ' Already-terminated paths are left unchanged.
                targetPath = IIf(Right(targetPath, 1) = "\", targetPath, targetPath & "\")

                ' create path for feature class to feature class conversion
                Dim argArray As IVariantArray = New VarArrayClass
                ' The input path is TargetLocation\TargetDatasets\Name. The output keeps the
                ' layer's own name in targetPath, so a layer named Subbasin produces Subbasin in
                ' that folder.
                argArray.Add(pSubbasinLayer.TargetLocation & "\" & pSubbasinLayer.TargetDatasets & "\" & pSubbasinLayer.Name)
                argArray.Add(targetPath)
                argArray.Add(pSubbasinLayer.Name)

                ' Create the geoprocessor and execute the converion tools
                Dim pGeoProcessor As New GeoProcessor
                ' The current AddOutputsToMap setting is saved and turned off so the exported
                ' copies are not added to the map. It is restored after the second conversion.
                Dim req As Boolean = pGeoProcessor.AddOutputsToMap
                pGeoProcessor.AddOutputsToMap = False
                Dim gpResult As IGeoProcessorResult = pGeoProcessor.Execute("FeatureClassToFeatureClass_conversion", _
                                                                            argArray, Nothing)
                Dim outMsg As String
                ' In geoprocessing severities, 0 is informational, 1 is a warning and 2 is an
                ' error. A result with only warnings therefore counts as success and adds no text.
                If gpResult.MaxSeverity < 2 Then ' no problem
                    outMsg = ""
                Else
                    outMsg = HMSConfig.ReturnGPMessages(gpResult)
                End If

                ' create path for feature class to feature class conversion
                argArray = New VarArrayClass
                ' The same folder and naming scheme are used for the River layer, with a fresh
                ' argument array.
                argArray.Add(pRiverTerminusLayer.TargetLocation & "\" & pRiverTerminusLayer.TargetDatasets & "\" & pRiverTerminusLayer.Name)
                argArray.Add(targetPath)
                argArray.Add(pRiverTerminusLayer.Name)

                gpResult = pGeoProcessor.Execute("FeatureClassToFeatureClass_conversion", _
                                                 argArray, Nothing)
                pGeoProcessor.AddOutputsToMap = req
                If gpResult.MaxSeverity < 2 Then ' no problem
                    outMsg = outMsg
                Else
                    ' The River messages are appended on a new line after any Subbasin messages,
                    ' so both failures are reported together.
                    outMsg += vbCrLf & HMSConfig.ReturnGPMessages(gpResult)
                End If
                ' An empty message means both conversions had no errors, so the fixed success text
                ' is returned.
                If outMsg = "" Then
                    Return "Subbasin and River shape files successfully created!"
                Else
                    Return outMsg
                End If
            Catch ex As Exception
                ' The full exception text, including the stack trace, is returned and shown to the
                ' user.
                Return ex.ToString
            Finally
                ' The view refresh and the temp-file cleanup run whether the conversions
                ' succeeded, reported errors or threw.
                m_activeview.Refresh()
                ApConfig.apProgMgr.pUtils.try2RemoveTempFiles("", "")
            End Try

        End Function

#End Region

    End Class

End Namespace
