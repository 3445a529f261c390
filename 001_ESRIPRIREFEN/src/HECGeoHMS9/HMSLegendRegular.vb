Imports System
Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem

Imports ApFramework9
Imports ApUniqueIDMgr


Namespace HECGeoHMS9
''' <summary>
''' This command switches the HMSNode and HMSLink layers back to the regular legend. It mirrors
''' HMSLegend, except that it passes False as the toggle's second argument. ClassId must stay equal
''' to the ComClass class ID.
''' </summary>
<ComClass(HMSLegendRegular.ClassId, HMSLegendRegular.InterfaceId, HMSLegendRegular.EventsId)> _
Public Class HMSLegendRegular : Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

    Public Const ClassId As String = "37865F54-9E9C-4C78-A7CF-7CEDB0633027"
    Public Const InterfaceId As String = "EF607D43-0CA9-4589-8F2B-89D69BA88287"
    Public Const EventsId As String = "B6E5A040-7362-4C10-AC82-6DC798CB0F39"

    'This is the application
    Private m_app As ESRI.ArcGIS.Framework.IApplication

    'This is the current document
    Private m_doc As ESRI.ArcGIS.ArcMapUI.IMxDocument

    'This is the current map
    Private m_map As ESRI.ArcGIS.Carto.IMap
    Private m_activeview As ESRI.ArcGIS.Carto.IActiveView

    'HMS Configuration
    Private m_hmsConfig As HMSConfig

    'The mouse cursor
    Private m_mousecursor As ESRI.ArcGIS.Framework.IMouseCursor
    Private m_hmsFunctions As New HMSFunctions
    Private m_helpTopic As String
    Private m_utilsGen As ApUtilsGen
	Private m_progMgr As ApProgWorkMgr

    ''' <summary>
    ''' Replacement for class constructor
    ''' </summary>
    Public Sub New()
        MyBase.New()

	End Sub

    ''' <summary>
    ''' Occurs when this command is created
    ''' </summary>
    ''' <param name="hook">Instance of the application</param>
    Public Overrides Sub OnCreate(ByVal hook As Object)

        m_app = CType(hook, IApplication)
        ' This must run before m_category is assigned, because ToolsCategory is read from this
        ' config.
        m_hmsConfig = New HMSConfig(m_app, True, "hms")
        MyBase.m_bitmap = Nothing  ' ButtonImage
        MyBase.m_category = m_hmsConfig.ToolsCategory
        MyBase.m_caption = "Regular Legend"
        MyBase.m_message = "Regular Legend"
        MyBase.m_name = MyBase.m_category & "_" & MyBase.m_caption
        MyBase.m_toolTip = MyBase.m_caption
        MyBase.m_helpFile = ApConfig.helpFileName
        If Not ApConfig.apProgMgr Is Nothing Then
            m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "RegularLegend", ApConfig.apProgMgr.GetResString(ApKeyConstants.apkHelpTopic), "")
        End If
        m_helpTopic = IIf(m_helpTopic = "", MyBase.m_caption, m_helpTopic)
		' This overrides the configured "RegularLegend" topic, so help always opens the HMS_Legend
		' anchor, the same one the HMS Legend command uses.
		m_helpTopic = "HMS Legend"

    End Sub

    ''' <summary>
    ''' Occurs when this command is clicked
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim cApLayers As ApLayers
        Dim tStart As Long = Date.Now.Ticks
        Try
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap

            m_activeview = m_map
            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)

            ' The shared manager is preferred. Only when it is Nothing is the extension looked up
            ' on the application by its ProgID.
            m_progMgr = ApConfig.apProgMgr
            If m_progMgr Is Nothing Then
                Dim progMgrUid As New UID
                progMgrUid = New UID
                progMgrUid.Value = "ApFramework9.ApProgWorkMgr"
                m_progMgr = m_app.FindExtensionByCLSID(progMgrUid)
            End If
            ' Without the manager no layer lookup is possible, so the command tells the user and
            ' stops.
            If m_progMgr Is Nothing Then
                MsgBox("ApFramework9.ApProgWorkMgr is not loaded.")
                Exit Sub
            End If

            cApLayers = New ApLayers
            Dim errNumber As Integer = FindLayers(cApLayers)
            ' Only 0 means the layers were resolved. A result of 1 (manager error 20000) or 2 (any
            ' exception) leaves the legend unchanged and shows no message.
            If errNumber = 0 Then

                ' These tag names must match the ones created in FindLayers.
                Dim cApNodeLayer As ApLayer = cApLayers.GetApLayerByTagName("HMSNode")
                Dim cApLinkLayer As ApLayer = cApLayers.GetApLayerByTagName("HMSLink")

                Dim pFLayerNode As IFeatureLayer = cApNodeLayer.pLayer
                Dim pFLayerLink As IFeatureLayer = cApLinkLayer.pLayer

                'change legends
                HMSConfig.toggleHMSLegend(cApLayers, False, True)

            End If


        Catch ex As Exception
            ' An exception whose message is exactly "20000" is not shown to the user.
            If StrComp(ex.Message, 20000, CompareMethod.Text) <> 0 Then  'error from othe programs
                MsgBox(Me.GetType().ToString & ", " & ex.ToString)
            End If
        Finally
            ' Bit 1 of iProgDebug turns on the timing log, which measures from tStart. The entry
            ' reads "HMSLegend completed." for this command as well.
            If Not m_progMgr Is Nothing AndAlso (m_progMgr.iProgDebug And 1) = 1 Then
                ApConfigBasic.write2Log("HMSLegend completed. ", True, tStart, True)
            End If
            cApLayers = Nothing
        End Try
    End Sub


    ''' <summary>
    ''' Find all the layers needed
    ''' </summary>
    ''' <param name="cApLayers">The collection of layers</param>
    ''' <returns>The error number</returns>
    Private Function FindLayers(ByRef cApLayers As ApLayers) As Integer
        Dim cApLayer As ApLayer
        Dim cdCollection As dCollection
        Dim dcApLayers As dCollection
        Dim iNumOfLayers As Integer = 0
        Try
            ' This replaces the caller's collection. On success it is replaced again by the layer
            ' group the manager returns.
            cApLayers = New ApLayers

            ' "HMSLink" and "HMSNode" are the keys OnClick looks up, so they must stay in step
            ' with it.
            cApLayer = cApLayers.Create("HMSLink", True, ApLayerType.apFeatureLayer, ApLayerCreation.apLayerMustExist, Nothing, esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple, False, "", "", "", "", ApHas.apHasFalse, ApHas.apHasFalse, "", True)
            With cApLayers
                .Add(cApLayer, cApLayer.TagName)
            End With

            cApLayer = cApLayers.Create("HMSNode", True, ApLayerType.apFeatureLayer, ApLayerCreation.apLayerMustExist, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApHas.apHasFalse, ApHas.apHasFalse, "", True)
            With cApLayers
                .Add(cApLayer, cApLayer.TagName)
            End With

            cdCollection = New dCollection
            With cdCollection
                .Add(m_caption, m_progMgr.GetResString(ApKeyConstants.apkCaption))
                ' Because m_helpTopic is fixed in OnCreate, this always ends in
                ' "...HEC-GeoHMS4.2.htm#HMS_Legend".
                .Add(ApConfigBasic.getAppPath & ApConfig.helpFileName & "::/HEC-GeoHMS4.2.htm#" & Replace(Trim(m_helpTopic), " ", "_"), m_progMgr.GetResString(ApKeyConstants.apkHelpFile))
                .Add("", m_progMgr.GetResString(ApKeyConstants.apkHelpTopic))
                .Add(0, m_progMgr.GetResString(ApKeyConstants.apkProgDebug))
                .Add(m_map.Name, m_progMgr.GetResString(ApKeyConstants.apkMapName))
                .Add(ApConfig.configNodeName, m_progMgr.GetResString(ApKeyConstants.apkConfigNodeName))
            End With
            dcApLayers = m_progMgr.GetApLayersByCollection(cApLayers, cdCollection)
            ' Checks for an error
            cApLayers = dcApLayers(ApKeyConstants.ApKeyLayers)
            ' A missing layer group signals failure, and the error entry tells whether it was
            ' 20000 or something else.
            If cApLayers Is Nothing Then    'there is a problem
                Dim oApError As ApError = dcApLayers(ApKeyConstants.ApKeyApError)
                If Not oApError Is Nothing Then
                    ' Error 20000 is returned as 1 instead of being thrown, so OnClick skips the
                    ' legend change silently.
                    If oApError.Number = 20000 Then
                        iNumOfLayers = 1
                    Else
                        Throw New System.ApplicationException(oApError.Description)
                    End If
                Else
                    Throw New System.ApplicationException("")
                End If
            End If

        Catch ex As Exception
            ' Every other failure, including the throws above, is reduced to 2 and is not reported
            ' to the user.
            iNumOfLayers = 2
        End Try

        Return iNumOfLayers
    End Function

End Class
End Namespace
