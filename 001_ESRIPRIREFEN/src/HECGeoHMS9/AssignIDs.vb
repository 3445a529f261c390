' Adds an ArcMap command that fills HydroID, GridID, DrainID and NextDownID fields on a Subbasin
' layer and a River layer. OnCreate sets the caption, the category from HMSConfig and the help
' topic. OnClick takes the focus map, sets the cursor and calls AssignID. AssignID gathers the two
' layers through GetApLayersByWrapper and then runs four HMSFunctions steps in a fixed order. Each
' step returns 0 for success and 20000 for a silent stop; any other code raises an
' ApplicationException. OnClick shows that exception's message unless the message is "20000".
Option Strict Off
Option Explicit On 

Imports ESRI.PRIREFEN.HECGeoHMS9
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ApFramework9
Imports ApFramework9.vb6Util
Imports HECHMS9
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework

Namespace HECGeoHMS9
<Microsoft.VisualBasic.ComClass("89CA7B33-0537-43DB-BE1A-C68F197EE080", "6E6C7681-5FCC-4926-B119-6610F25EB9F9", "423CC91C-4AE5-450F-A536-0B73E9B1AF08")> _
Public Class AssignIDs
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "Class Constants"
    Public Const ClassId As String = "89CA7B33-0537-43DB-BE1A-C68F197EE080"
    Public Const InterfaceId As String = "6E6C7681-5FCC-4926-B119-6610F25EB9F9"
    Public Const EventsId As String = "423CC91C-4AE5-450F-A536-0B73E9B1AF08"
#End Region

#Region "Class Variables"
    ''' <summary>
    ''' Taken straight from the hook in OnCreate without a type check; every later document and map
    ''' lookup goes through it.
    ''' </summary>
    Dim m_app As ESRI.ArcGIS.Framework.IApplication
    Private m_doc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private m_map As ESRI.ArcGIS.Carto.IMap
    Private m_activeview As ESRI.ArcGIS.Carto.IActiveView

    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As ESRI.ArcGIS.Framework.IMouseCursor
    ''' <summary>
    ''' Created with the instance; it does the layer gathering and all four ID steps in AssignID.
    ''' </summary>
    Private m_hmsFunctions As New HMSFunctions
    Private m_helpTopic As String

#End Region

#Region "New"
    Dim m_utilsGen As New ApFramework9.ApUtilsGen
#End Region

#Region "Member Variables"

    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = hook

        m_hmsConfig = New HMSConfig(m_app, True, "hms")
        Me.m_bitmap = Nothing
        Me.m_category = m_hmsConfig.ToolsCategory
        Me.m_caption = "Assign IDs"
        Me.m_message = "Assign IDs"
        Me.m_name = Me.m_category & "_" & Me.m_caption 'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand")
        Me.m_toolTip = Me.m_caption
        Me.m_helpFile = ApConfig.helpFileName
        ' apProgMgr is Nothing when the framework is not loaded. In that case m_helpTopic stays
        ' Nothing, which VB treats as equal to "" on the next line, so the topic falls back to
        ' "Assign IDs".
        If Not ApConfig.apProgMgr Is Nothing Then
            ' The help topic is read from the "AssignDrainID" function entry of the framework
            ' configuration, with "" as the default.
            m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "AssignDrainID", ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkHelpTopic), "")
        End If
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
    End Sub

    Public Overrides Sub OnClick()
        Try
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = m_map
            m_mousecursor = New ESRI.ArcGIS.Framework.MouseCursor
            m_mousecursor.SetCursor(2)

            ' A silent argument of 0 lets AssignID show its success message at the end.
            AssignID(0)

        Catch ex As Exception
            ' StrComp compares the message with "20000" as text. That message is how AssignID
            ' marks a cancelled run, so it is swallowed and no box appears.
            If StrComp(ex.Message, 20000, vbTextCompare) = 0 Then
                'do nothing
            Else
                MsgBox(ex.Message, vbInformation, m_caption)
            End If
        Finally

        End Try
    End Sub


    Private Sub AssignID(ByVal silent As Integer)
        Try
            ' Checked before anything else, because parms and the layer lookup below both call
            ' apProgMgr.
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If


            '2008-03-01 ~ Look up UniqueIDMgr
            Dim m_utilUniqueID9 As Object
            Dim nUID As New ESRI.ArcGIS.esriSystem.UID
            nUID.value = "ApUniqueIDMgrExt.UniqueIDMgr"
            ' The UniqueIDMgr extension is found through the editor. A missing extension only
            ' produces a warning, and execution goes on to the ID steps anyway.
            m_utilUniqueID9 = ApConfig.Editor.FindExtension(nUID)
            If m_utilUniqueID9 Is Nothing Then MsgBox("UniqueIDMgrExt is not found, load the extension and try again!")

            ' These comma lists are parallel: position 0 describes Subbasin and position 1
            ' describes River, so every list must keep that order and length.
            Dim sCheck As String = "Subbasin,River"
            Dim inputtheme As String = "1,1"
            Dim DefTheme As String = "0,0"
            Dim inputRequired As String = "0,0"
            Dim sRequired As String = "4,3"
            Dim inputzfactor As String = ""
            Dim inputunits As String = ""
            Dim InputThemeGeodatabase As String = "Watershed,River"

            Dim GridID As String = "Watershed,River"
            Dim drainIDs As String = "Watershed,River"
            Dim strCaption As String = "Assign IDs"
            Dim pMxAppRef = m_app
            m_doc = pMxAppRef.Document
            m_map = m_doc.FocusMap

            ' GetApLayersByWrapper reads these ten values by position, so inserting or reordering
            ' entries shifts the meaning of every later slot.
            Dim inputs(9) As Object
            inputs(0) = sCheck
            inputs(1) = inputtheme
            inputs(2) = DefTheme
            inputs(3) = inputRequired
            inputs(4) = sRequired
            inputs(5) = inputzfactor
            inputs(6) = inputunits
            inputs(7) = InputThemeGeodatabase

            inputs(8) = GridID
            inputs(9) = drainIDs

            Dim parms(5) As Object
            parms(0) = strCaption
            ' The help file path is the application path joined directly to the help file name,
            ' with no separator added here.
            parms(1) = ApConfigBasic.getAppPath & ApConfig.helpFileName
            parms(2) = m_helpTopic
            parms(3) = "1"
            ' Identifies the focus map to the framework by its element name, taken from m_map just
            ' refreshed above.
            parms(4) = ApConfig.apProgMgr.GetElementName(m_map)
            parms(5) = ApConfig.configNodeName


            ' Each entry starts with a layer tag and a field tag, then settings, then the field
            ' name three times. Three entries belong to Subbasin and four to River; NEXTDOWNID
            ' exists only on River.
            Dim ModTags As New Collection
            ModTags.Add("Subbasin,HYDROID, 0, 1, 8, 0, 1, HydroID, HydroID, HydroID")
            ModTags.Add("Subbasin,GRIDID, 0, 1, 8, 0, 1, GridID, GridID, GridID")
            ModTags.Add("Subbasin,DRAINID, 0, 1, 8, 0, 1, DrainID, DrainID, DrainID")
            ModTags.Add("River,GRIDID, 0, 1, 8, 0, 1, GridID, GridID, GridID")
            ModTags.Add("River,DRAINID, 0, 1, 8, 0, 1, DrainID, DrainID, DrainID")
            ModTags.Add("River,HYDROID, 0, 1, 8, 0, 1, HydroID, HydroID, HydroID")
            ModTags.Add("River,NEXTDOWNID, 0, 1, 8, 0, 1, NextDownID, NextDownID, NextDownID")
            ' The result is read by index: slot 0 holds the ApLayers, and slot 1 holds an ApError
            ' when slot 0 is Nothing.
            Dim LayersColl As ApFramework9.dCollection = m_hmsFunctions.GetApLayersByWrapper(ApConfig.apProgMgr, inputs, parms, ModTags)

            Dim apLayers As ApFramework9.ApLayers
            If LayersColl Is Nothing Then
                Dim msg As String = "Problem with input themes.  Operation cancelled!"
                Dim apErr As New System.ApplicationException(msg)
                Throw apErr
            Else
                apLayers = LayersColl.GetValue(0)
                ' If both the layers and the error are Nothing, no exception is thrown, and the
                ' sub ends without doing any work or showing any message.
                If apLayers Is Nothing Then
                    Dim apError As ApError
                    apError = LayersColl.GetValue(1)
                    If Not apError Is Nothing Then
                        Dim msg As String = "Problem with input themes.  Operation cancelled!"
                        If apError.Number = 20000 Then
                            ' An error number of 20000 becomes the bare message "20000", which
                            ' OnClick recognises and hides.
                            msg = 20000
                            Dim apErr As New System.ApplicationException(msg)
                            Throw apErr
                        Else
                            msg = apError.toString & " " & msg
                            Dim apErr As New System.ApplicationException(msg)
                            Throw apErr
                        End If
                    End If
                Else
                    If apLayers.Count = 0 Then
                        Dim msg As String = "Problem with input layers,Operation cancelled!"
                        Dim apErr As New System.ApplicationException(msg)
                        Throw apErr
                    End If

                    ' The layers are fetched by the tag names used in sCheck and ModTags, not by
                    ' their display names.
                    Dim rivLayer As ApLayer = apLayers.GetApLayerByTagName("River")
                    Dim subLayer As ApLayer = apLayers.GetApLayerByTagName("Subbasin")

                    Dim rtn As Long

                    ' The river layer's grid code comes from "GRID_CODE" and the subbasin layer's
                    ' from "GRIDCODE", so each call passes its own layer's field name.
                    rtn = m_hmsFunctions.CallPopulateHydroIDGridID(m_app, rivLayer, "GRID_CODE")
                    ' Not binds looser than =, so this means "neither 0 nor 20000". For example,
                    ' rtn = 20000 moves on to the next step, while rtn = 5 throws.
                    If Not rtn = 0 And Not rtn = 20000 Then
                        Dim msg As String = "Could not populate HydroID GridID!"
                        Dim apErr As New System.ApplicationException(msg)
                        Throw apErr
                    Else
                        m_mousecursor.SetCursor(2)
                        rtn = m_hmsFunctions.CallPopulateHydroIDGridID(m_app, subLayer, "GRIDCODE")
                        If Not rtn = 0 And Not rtn = 20000 Then
                            Dim msg As String = "Could not populate HydroID GridID!"
                            Dim apErr As New System.ApplicationException(msg)
                            Throw apErr
                        Else
                            ' DrainID needs both layers and runs only after both HydroID/GridID
                            ' steps have passed.
                            rtn = m_hmsFunctions.PopulateDrainID(m_app, subLayer, rivLayer) 'Note: Populate Drain ID will not work for Local Drain Model.
                            If Not rtn = 0 And Not rtn = 20000 Then
                                Dim msg As String = "Could not populate DrainID!"
                                Dim apErr As New System.ApplicationException(msg)
                                Throw apErr
                            Else
                                ' NextDownID is computed within the river layer alone, and its
                                ' result decides the final message.
                                rtn = m_hmsFunctions.FindNextDownstreamIDSameFCWk(m_app, rivLayer, strCaption)
                                If Not rtn = 0 And Not rtn = 20000 Then
                                    Dim msg As String = "Could not populate NextDown ID!"
                                    Dim apErr As New System.ApplicationException(msg)
                                    Throw apErr
                                Else
                                    ' The message box appears only when silent is 0 and the last
                                    ' step did not return 20000; a 20000 from that step ends the
                                    ' run with no message.
                                    If rtn <> 20000 AndAlso silent = 0 Then
                                        If rtn = 0 Then
                                            MsgBox("IDs are assigned!", vbInformation, strCaption)
                                        Else
                                            MsgBox("Error occurred while assigning IDs!", vbInformation, strCaption)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ' Every failure is passed on to OnClick, which decides whether to show it.
            Throw ex
        End Try
    End Sub
#End Region


End Class
End Namespace
