' Adds an ArcMap command that runs a terrain preprocessing geoprocessing tool, picked by the user,
' on a DEM raster layer. OnCreate stores the application hook and works out the help file and
' topic. OnClick requires a saved document, caches the focus map and view, asks for confirmation
' and then calls TerrainPreprocessingWp. That wrapper asks ApFramework9 to resolve one required
' raster tagged "DEM" and passes the result to TerrainPreprocessingWk, which reads the threshold
' and method list from configuration, shows the selection form and runs the chosen tool. OnCreate
' must run before OnClick, because m_app is set only there, and OnClick must run before the
' worker, which reads m_map, m_activeview and m_mousecursor.
Option Strict Off
Option Explicit On
Imports System
Imports System.Runtime.InteropServices
Imports System.Drawing

Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApHydro.HMSConfig
Imports ESRI.PRIREFEN.ApHydro.HMSFunctions

Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.CartoUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports MSXML2

Imports ESRI.ArcGis.Utility
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGis.SpatialAnalyst

Imports System.Runtime.Serialization.Formatters.Soap
Imports ESRI.PRIREFEN.HECGeoHMS9

Namespace HECGeoHMS9


<ComClass("2248b800-fc4e-43f6-a7f8-f63cf238de22", "7dbf4a09-647a-4aff-9932-eee3600c16cc", "a2a175f5-92a3-4322-8942-83a34af74ff2"), _
  ProgId("ESRI.PRIREFEN.HECGeoHMS9.TerrainPreprocessing")> _
Public Class TerrainPreprocessing
    Implements ESRI.ArcGIS.SystemUI.ICommand

    ''' <summary>
    ''' m_hmsFunctions and m_utilsGen are created in the constructor, and m_hmsConfig is created in
    ''' OnCreate.
    ''' </summary>
    Dim m_hmsFunctions As HMSFunctions
    Dim m_utilsGen As ApFramework9.ApUtilsGen
    Dim m_hmsConfig As HMSConfig

    'status bar
    Dim m_app As IApplication
    ''' <summary>
    ''' Re-read from m_app.Document on every click, so the command follows whichever document is
    ''' open.
    ''' </summary>
    Dim m_doc As IMxDocument

    ''' <summary>
    ''' Created in OnClick, and the worker calls SetCursor(2) on this same object again just before
    ''' the model run.
    ''' </summary>
    Dim m_mousecursor As IMouseCursor
    'help
    Private m_helpFile As String
    ''' <summary>
    ''' Filled in OnCreate, falling back to Caption when the configuration gives nothing, then
    ''' handed to the framework as the help topic.
    ''' </summary>
    Private m_helpTopic As String

    Public Sub New()
        MyBase.New()
        m_hmsFunctions = New HMSFunctions
        m_utilsGen = New ApFramework9.ApUtilsGen

    End Sub

    Public ReadOnly Property Bitmap() As Integer Implements ESRI.ArcGIS.SystemUI.ICommand.Bitmap
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Caption
        Get
            Caption = "Terrain Preprocessing"
        End Get
    End Property

    Public ReadOnly Property Category() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Category
        Get
            Category = "GeoHMS9"
        End Get
    End Property

    Public ReadOnly Property Checked() As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Checked
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property Enabled() As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Enabled
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property HelpContextID() As Integer Implements ESRI.ArcGIS.SystemUI.ICommand.HelpContextID
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.SystemUI.ICommand.HelpFile
        Get
            Return m_helpFile
        End Get
    End Property

    Public ReadOnly Property Message() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Message
        Get
            Message = "Terrain Preprocessing"
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Name
        Get
            Name = "Terrain Preprocessing"
        End Get
    End Property

    ''' <summary>
    ''' Both are set in OnClick. The wrapper reads m_map.Name, and the worker's Finally block
    ''' refreshes m_activeview.
    ''' </summary>
    Dim m_map As IMap
    Dim m_activeview As IActiveView
    Public Sub OnClick() Implements ESRI.ArcGIS.SystemUI.ICommand.OnClick
        Dim bSave As Boolean, strMSG As String
        Try
            Try
                ' Stops before any state is cached if the user leaves the document unsaved.
                bSave = ApConfig.apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", Tooltip, False)
                If bSave = False Then Exit Sub

                '
                'initialize
                m_doc = m_app.Document
                m_map = m_doc.FocusMap
                ' Assigning the map to an IActiveView variable compiles because Option Strict Off
                ' allows the implicit interface cast.
                m_activeview = m_map

                m_mousecursor = New MouseCursorClass
                m_mousecursor.SetCursor(2)


                strMSG = "You are about a run a model that may take long time to complete."
                strMSG = strMSG & vbNewLine & "Please wait for the notification message after the model run is completed."
                strMSG = strMSG & vbNewLine & "Do you want to continue?"
                ' Answering No exits before any layer is requested or any form is shown.
                If MsgBox(strMSG, vbYesNo, Caption) = vbNo Then Exit Sub

                'run the WP
                TerrainPreprocessingWp(0)
            Catch ex As Exception
                ' An exception whose message is exactly "20000" (case-insensitive) is swallowed
                ' silently, and every other message is shown to the user.
                If StrComp((ex.Message), CStr(20000), CompareMethod.Text) <> 0 Then
                    MsgBox(ex.Message, MsgBoxStyle.Information, Caption)
                End If
            Finally
            End Try
        Catch ex As Exception
            ' Reached only if something fails outside the inner handler, for example while that
            ' handler shows its message.
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try

    End Sub

    Public Sub OnCreate(ByVal hook As Object) Implements ESRI.ArcGIS.SystemUI.ICommand.OnCreate
        Try
            ' hook object

            m_app = hook
            ' Only the file name is stored here; the wrapper adds the application path before
            ' passing it to the framework.
            m_helpFile = ApConfig.helpFileName
            'Standard procedure to get config object part of the dataset

            m_hmsConfig = New HMSConfig(Nothing, True, "hms")


            ' When apProgMgr is Nothing, m_helpTopic stays empty, and the next line replaces it
            ' with the caption.
            If Not ApConfig.apProgMgr Is Nothing Then
                m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName("") _
                                , "ComputeSubbasinParameters", ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkHelpTopic) _
                                , "")
            End If


            ' With no configured topic, the result is "Terrain Preprocessing".
            m_helpTopic = IIf(m_helpTopic = "", Caption, m_helpTopic)
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub

    Public ReadOnly Property Tooltip() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Tooltip
        Get
            Tooltip = "Terrain Preprocessing"
        End Get
    End Property

    ''' <summary>
    ''' A nonzero silent suppresses the final result message; OnClick always passes 0.
    ''' </summary>
    Private Sub TerrainPreprocessingWp(ByVal silent As Integer)
        ' windows program wrapper (used as a systems wide interface for the function)

        Dim theInputLayers As ApFramework9.ApLayers
        Dim theDemLayer As ApFramework9.ApLayer
        Dim theDC As ApFramework9.dCollection
        Dim eErr As ApFramework9.ApError
        Dim myErr As System.ApplicationException
        Dim strErrMSG As String
        Dim tDescr As String

        Try
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If
            theInputLayers = New ApFramework9.ApLayers
            ' Requests one required raster layer tagged "DEM" that must already exist in the map.
            ' This tag is how the worker looks the layer up again.
            theDemLayer = theInputLayers.Create("DEM", True, ApFramework9.ApLayerType.apRasterLayer, ApFramework9.ApLayerCreation.apLayerMustExist, Nothing, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple, False, "", "", "", "", ApFramework9.ApHas.apHasFalse, ApFramework9.ApHas.apHasFalse, "", True)
            theInputLayers.Add(theDemLayer, theDemLayer.TagName)

            ' Each entry is keyed by a resource string from the program manager, and together they
            ' tell the framework how to present the layer choice.
            theDC = New ApFramework9.dCollection

            theDC.Add(Caption, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkCaption))
            theDC.Add(ApConfigBasic.getAppPath & ApConfig.helpFileName, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkHelpFile))
            theDC.Add(m_helpTopic, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkHelpTopic))
            theDC.Add(1, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkProgDebug))
            theDC.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkMapName))
            theDC.Add(ApConfig.configNodeName("HECGeoHMS.xml"), ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkConfigNodeName))
            ' The returned collection holds the resolved layers at index 0 and an ApError at index
            ' 1 when resolution failed. Nothing means the request could not be handled at all.
            theDC = ApConfig.apProgMgr.GetApLayersByCollection(theInputLayers, theDC)
            If theDC Is Nothing Then
                strErrMSG = "Problem with input themes.  Operation cancelled!"
                myErr = New System.ApplicationException(strErrMSG)
                Throw myErr
            End If
            theInputLayers = theDC(0)
            If theInputLayers Is Nothing Then
                eErr = theDC(1)
                If eErr IsNot Nothing Then
                    strErrMSG = "Problem with input themes.  Operation cancelled!"
                    ' Error number 20000 ends the run quietly. Any other error gets its text put
                    ' in front of the message and is rethrown, to be shown by the Catch below.
                    If eErr.Number <> 20000 Then

                        strErrMSG = eErr.toString & " " & strErrMSG
                        myErr = New System.ApplicationException(strErrMSG)
                        Throw myErr
                    Else
                        Exit Sub
                    End If
                End If
            Else

                ' An empty layer set is treated like a failed selection.
                If theInputLayers.Count = 0 Then
                    strErrMSG = "Problem with input layers,Operation cancelled!"
                    myErr = New System.ApplicationException(strErrMSG)
                    Throw myErr
                End If

                ' An empty result means the dialog was cancelled, so no message box appears.
                tDescr = TerrainPreprocessingWk(theInputLayers, Caption)
                If tDescr <> "" And silent = 0 Then
                    MsgBox(tDescr, MsgBoxStyle.Information, Caption)
                End If
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "TerrainPreprocessingWp")
        End Try

    End Sub
    ''' <summary>
    ''' Returns a success text, the geoprocessing messages when the tool reports errors, the
    ''' exception text on failure, or an empty string when the dialog is cancelled. The view is
    ''' refreshed in every case.
    ''' </summary>
    Function TerrainPreprocessingWk(ByVal apLayers As ApFramework9.ApLayers _
                                       , ByVal title As String) As String
        Try
            Dim theDemLayer As ApFramework9.ApLayer
            Dim theDemLayerRF As IRasterLayer     'Input raster surface
            Dim theinputDS As IDataset

            'local parameters
            Dim thresholdMethods As Hashtable
            Dim thresholdNumCells As String
            Dim gp As GeoProcessor
            Dim gpResult As IGeoProcessorResult
            Dim i As Integer
            Dim pNode As MSXML2.IXMLDOMNode
            Dim pChildItemNode As MSXML2.IXMLDOMNode
            Dim scrName As String
            Dim theOutValArr As IVariantArray
            Dim commandItem As ICommandItem
            Dim inUID As UID
            Dim frmTerrainPP As frmTerrainPreProSelection
            Dim ws As IWorkspace


            theDemLayer = apLayers.GetApLayerByTagName("DEM")
            theDemLayerRF = theDemLayer.pLayer
            thresholdNumCells = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName("") _
                            , "StreamDefinition", "ThresholdNumCells", "")
            ' An empty or non-numeric setting falls back to 5000. For example, "" and "abc" both
            ' become "5000", while "1200" is kept.
            thresholdNumCells = IIf(thresholdNumCells = "", 5000, thresholdNumCells)
            thresholdNumCells = IIf(IsNumeric(thresholdNumCells), thresholdNumCells, 5000)

            thresholdMethods = New System.Collections.Hashtable
            ' Each child node maps its first attribute (the name shown in the form's combo box) to
            ' its second attribute (the tool name given to gp.Execute). A duplicate name makes
            ' Hashtable.Add throw, and a missing node fails on childNodes; both end in the Catch.
            pNode = ApConfig.apProgMgr.GetFunctionParamNode(ApConfig.configNodeName(""), "TerrainPrepro", "PreproMethods", "")
            For i = 0 To pNode.childNodes.length - 1

                pChildItemNode = pNode.childNodes.item(i)
                thresholdMethods.Add(pChildItemNode.attributes.item(0).text, pChildItemNode.attributes.item(1).text)
            Next
            ' Any form still held in TerrainMethodForm is closed before a new one replaces it.
            If Not TerrainMethodForm Is Nothing Then
                TerrainMethodForm.Close()
            End If

            frmTerrainPP = New frmTerrainPreProSelection
            frmTerrainPP.m_hash = thresholdMethods
            frmTerrainPP.txtCells.Text = thresholdNumCells
            TerrainMethodForm = frmTerrainPP
            ' ShowDialog blocks until the form closes, and the form's bOK flag decides whether the
            ' tool runs.
            TerrainMethodForm.ShowDialog()
            If Not TerrainMethodForm Is Nothing Then
                If TerrainMethodForm.bOK Then

                    ' The combo box text must match a hashtable key exactly, because the default
                    ' comparer is case-sensitive.
                    scrName = thresholdMethods(TerrainMethodForm.cboMethods.Text)
                    ' The raster layer is used as an IDataset. Its workspace path and dataset name
                    ' form the input path; for example, workspace "D:\work" and name "dem" give
                    ' "D:\work\dem".
                    theinputDS = theDemLayerRF
                    'get the workspace
                    ws = theinputDS.Workspace

                    inUID = New UIDClass
                    ' This identifies the geoprocessing command line command. It is executed once
                    ' before the run and once after it.
                    inUID.Value = "esriGeoprocessingUI.GPCommandLineCmd"

                    ' If the command is not found, Find returns Nothing and the Execute call fails
                    ' into the Catch.
                    commandItem = m_app.Document.CommandBars.Find(inUID, False, False)
                    commandItem.Execute()

                    'Execute preprocessing methods
                    gp = New GeoProcessor

                    theOutValArr = New VarArray
                    theOutValArr.Add(ws.PathName & "\" & theinputDS.Name)
                    ' The tool receives two arguments in this order: the input raster path, then
                    ' the cell threshold as currently typed in the form.
                    theOutValArr.Add(frmTerrainPP.txtCells.Text)

                    m_mousecursor.SetCursor(2)

                    'status notification
                    m_app.StatusBar.Message(0) = "Running the model " & scrName & "..."
                    ' The call runs synchronously, so the status message stays up until the tool
                    ' finishes.
                    gpResult = gp.Execute(scrName, theOutValArr, Nothing)
                    'Pause out the command item
                    commandItem.Execute()

                    ' Geoprocessing severities are 0 for messages, 1 for warnings and 2 for
                    ' errors, so warnings still count as success.
                    If gpResult.MaxSeverity < 2 Then
                        TerrainPreprocessingWk = ""
                    Else
                        TerrainPreprocessingWk = HMSConfig.ReturnGPMessages(gpResult)
                    End If

                    If TerrainPreprocessingWk = "" Then
                        TerrainPreprocessingWk = "Terrain preprocessing successfully completed!"
                    Else
                        ' Returns the geoprocessing messages unchanged; the Finally block still
                        ' refreshes the view.
                        Exit Function
                    End If

                End If
            End If
        Catch ex As Exception
            TerrainPreprocessingWk = ex.ToString
        Finally
            ' Runs on success, failure and cancel alike.
            m_activeview.Refresh()
        End Try


    End Function



End Class
End Namespace
