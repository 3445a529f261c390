' Adds a map command that writes a meteorologic model file using inverse-distance precipitation,
' and optionally a gage file, from three map layers. OnCreate sets the command's caption, category
' and help topic. OnClick captures the focus map and active view, checks that the ApFramework9
' work manager extension is loaded, then calls InverseDistanceWp. That method describes the
' Subbasin, Centroid and GagePoint layers with their required fields, lets ApConfig.apProgMgr
' match them to map layers, and passes the result to InverseDistanceWk. InverseDistanceWk asks for
' the output path, writes one block per gage point, temporarily joins centroid attributes onto the
' subbasin layer to write one node block per subbasin, then removes the join and closes the files.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI

Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.SystemUI

Imports ESRI.ArcGIS.GeoDatabaseUI
Imports ESRI.ArcGIS.CartoUI

Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.esriSystem

Imports System.IO

Imports System.Xml
Imports ESRI.PRIREFEN.ApHydro

Namespace HECGeoHMS9

''' <summary>
''' Exposes the command to COM under the three identifiers declared below, so the host can create it
''' as a registered component.
''' </summary>
<ComClass(InverseDistance.ClassId, InverseDistance.InterfaceId, InverseDistance.EventsId)> _
Public Class InverseDistance
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

    ''' <summary>
    ''' These identifiers are part of the COM registration; changing them makes the host treat the
    ''' command as a different class.
    ''' </summary>
    Public Const ClassId As String = "3977b7c9-bb11-4125-84a3-6b56f3d8dc56"
    Public Const InterfaceId As String = "cdce4ddd-f8fd-4371-aafc-73cc141fbaa6"
    Public Const EventsId As String = "1d149f17-d287-48f7-bc07-30f15659e8f7"

    ''' <summary>
    ''' The host application passed to OnCreate; it is used for the document, the extension lookup
    ''' and the status bar.
    ''' </summary>
    Private m_app As IApplication

    Private m_doc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private m_map As ESRI.ArcGIS.Carto.IMap
    ''' <summary>
    ''' Set in OnClick from the focus map. InverseDistanceWk reads m_map.Name and refreshes
    ''' m_activeview, so OnClick must run before it.
    ''' </summary>
    Private m_activeview As ESRI.ArcGIS.Carto.IActiveView
    ''' <summary>
    ''' Built in OnCreate; it supplies the tools category and the project ID used to find the basin
    ''' header table.
    ''' </summary>
    Private m_hmsConfig As HMSConfig
    ''' <summary>
    ''' Created in OnClick and reused by InverseDistanceWk, which sets it again before writing.
    ''' </summary>
    Private m_mousecursor As IMouseCursor

    Private m_hmsFunctions As New HMSFunctions

    ''' <summary>
    ''' Help topic text; spaces become underscores when InverseDistanceWp puts it into the help
    ''' link.
    ''' </summary>
    Private m_helpTopic As String

    Private m_utilsGen As ApFramework9.ApUtilsGen

    Public Sub New()

        m_utilsGen = New ApFramework9.ApUtilsGenClass
    End Sub

    ''' <summary>
    ''' Fills the BaseCommand fields from configuration; this runs once when the host creates the
    ''' command, before any click.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)

        ' The hook is the host application, and HMSConfig is built from it.
        m_app = hook
        m_hmsConfig = New HMSConfig(m_app, True)

        m_bitmap = Nothing
        m_category = m_hmsConfig.ToolsCategory
        m_caption = "Inverse Distance"
        m_message = "Inverse Distance"
        ' The command name joins category and caption with an underscore, e.g. category X gives
        ' X_Inverse Distance.
        m_name = m_category & "_" & m_caption
        m_toolTip = m_caption
        m_helpFile = ApConfig.helpFileName

        ' The help topic is read from configuration under the key Weighted Gage only when the
        ' program manager exists.
        If Not ApConfig.apProgMgr Is Nothing Then
            m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(), "Weighted Gage", ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkHelpTopic))
        End If
        ' An empty topic falls back to the caption, so the help link always has an anchor.
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)

    End Sub

    ''' <summary>
    ''' Refreshes the document, map and view references on every click, because the focus map can
    ''' change between clicks.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            m_doc = CType(m_app.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
            m_map = m_doc.FocusMap()
            m_activeview = m_map

            m_mousecursor = New MouseCursor
            m_mousecursor.setCursor(2)

            Dim apPrgWork As ApFramework9.ApProgWorkMgr
            Dim apFrameworkUID As UID = New UID

            ' The extension is looked up by ProgID. FindExtensionByCLSID returns Nothing when it
            ' is not loaded, which ends the click with a message.
            apFrameworkUID = New UID
            apFrameworkUID.Value = "ApFramework9.ApProgWorkMgr"
            apPrgWork = m_app.FindExtensionByCLSID(apFrameworkUID)

            If apPrgWork Is Nothing Then
                MsgBox("ApFramework9.ApProgWorkMgr is not loaded.")
                Return
            End If
            ' Zero means not silent, so the text returned by InverseDistanceWk is shown in a
            ' message box.
            Dim silent As Integer = 0
            Call InverseDistanceWp(silent)
        Catch ex As Exception
            ' An exception whose message text is exactly 20000 is not shown; the same number marks
            ' a user cancel in InverseDistanceWp's error check.
            If (StrComp(ex.Message, 20000, vbTextCompare) <> 0) Then
                MsgBox(ex.Message, vbInformation + vbOKOnly, m_caption)
            End If
        Finally
        End Try
    End Sub

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Purpose: Workflow HCG function.
    ' Date: 12/28/2005
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Sub InverseDistanceWp(ByVal silent As Integer)
        ' Builds the layer request, asks the program manager to match it to map layers, and runs
        ' the writer only when a non-empty layer set comes back.
        Try
            ' Every framework call below goes through apProgMgr, so the method stops early when it
            ' is missing.
            If (ApConfig.apProgMgr Is Nothing) Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If
            Dim apLayers As ApFramework9.ApLayers
            Dim apLayer As ApFramework9.ApLayer
            Dim apFields As ApFramework9.ApFields
            Dim apField As ApFramework9.ApField
            Dim dColl As ApFramework9.dCollection
            Dim apError As ApFramework9.ApError
            Dim errMsg As String

            ' Each ApLayer is created with a tag name and the fields it must supply; the program
            ' manager later binds the tags to real layers and the fields to real columns.
            apLayers = New ApFramework9.ApLayers

            '===============================================================
            ' Create a layer
            apLayer = apLayers.Create("Subbasin", True)
            apFields = apLayer.Fields

            apField = apFields.Create("NAME")

            apFields.Add(apField, apField.TagName)

            ' HYDROID is the subbasin key that InverseDistanceWk later joins to the centroid
            ' DRAINID field.
            apField = apFields.Create("HYDROID")

            apFields.Add(apField, apField.TagName)
            ' Update apLayer to apLayers collection
            apLayers.Add(apLayer, apLayer.TagName)
            '***************************************************************
            ' Create a layer
            apLayer = apLayers.Create("Centroid", True)
            apFields = apLayer.Fields

            ' DRAINID holds the HYDROID of the subbasin a centroid belongs to; LATDMS and LONGDMS
            ' hold the DMS text that is converted to degrees for each node.
            apField = apFields.Create("DRAINID")

            apFields.Add(apField, apField.TagName)

            apField = apFields.Create("LATDMS")

            apFields.Add(apField, apField.TagName)

            apField = apFields.Create("LONGDMS")

            apFields.Add(apField, apField.TagName)
            ' Update apLayer to apLayers collection
            apLayers.Add(apLayer, apLayer.TagName)
            '***************************************************************
            ' Create a layer
            apLayer = apLayers.Create("GagePoint", True)
            apFields = apLayer.Fields

            apField = apFields.Create("NAME")

            apFields.Add(apField, apField.TagName)

            ' GAGETYPE is created with apFieldNoCheck, so a gage layer without that column is
            ' still accepted; InverseDistanceWk then tests FieldExist and writes Non Recording.
            apField = apFields.Create("GAGETYPE", ApFramework9.ApFieldMustExist.apFieldNoCheck)

            apFields.Add(apField, apField.TagName)

            apField = apFields.Create("LATDMS")

            apFields.Add(apField, apField.TagName)

            apField = apFields.Create("LONGDMS")

            apFields.Add(apField, apField.TagName)

            ' Update apLayer to apLayers collection
            apLayers.Add(apLayer, apLayer.TagName)

            '===============================================================
            '** Message **
            ' Name:
            ' 1:Required layer
            ' 2:Optional layer
            ' 3:Build global layer list
            ' Value:
            ' 1: Subbasin Layer, 2:Centroid Point Layer, 3:Gage point
            ' Return:
            '   0:Operation canceled (Apps need to do nothing at this point)
            '   1:String only (Apps need to display a message box)
            '   2:apLayers
            '   3:dCollection in which contains the optional layer
            '*
            dColl = New ApFramework9.dCollection

            ' Add required layer apLayers into collection
            dColl.Add(Me.Caption, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkCaption))


            ' The help link is the application path, the help file and the topic anchor, e.g.
            ' topic Weighted Gage becomes the anchor Weighted_Gage.
            dColl.Add(ApConfigBasic.getAppPath() & ApConfig.helpFileName & "::/HEC-GeoHMS4.2.htm#" & _
                    Replace(Trim(m_helpTopic), " ", "_"), ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkHelpFile))

            dColl.Add("", ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkHelpTopic))
            dColl.Add(1, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkProgDebug))
            ' The map name and the config node tell the program manager which map and which
            ' settings to search.
            dColl.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkMapName))
            dColl.Add(ApConfig.configNodeName("HECGeoHMS.xml"), ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkConfigNodeName))

            ' The returned collection carries the chosen layers at index 0 or, when those are
            ' Nothing, an ApError at index 1.
            dColl = ApConfig.apProgMgr.GetApLayersByCollection(apLayers, dColl)

            '
            ' We can handle the following situation:
            '       dColl is nothing
            '       dColl has apLayers and users click cancel button
            '       dColl has apError
            '       dColl has apLayers
            '
            If (dColl Is Nothing) Then
                '
                ' This scenario in this specific project will not happen, it is just a
                ' good practical.
                '
                errMsg = "Problem with input themes.  Operation cancelled!"
                ' Exceptions thrown in this method go to the Catch at its end, which shows only
                ' the message.
                Throw New System.ApplicationException(errMsg)
            End If

            apLayers = dColl.GetValue(0)

            ' If both the layers and the ApError are Nothing, the method ends with no message.
            If (apLayers Is Nothing) Then
                apError = dColl.GetValue(1)
                If Not (apError Is Nothing) Then
                    errMsg = "Problem with input themes.  Operation cancelled!"
                    ' Error number 20000 ends the method without a message; OnClick's handler also
                    ' hides this code.
                    If (apError.Number = 20000) Then
                        Exit Sub
                    End If
                    ' Any other error puts the framework's error text in front of the message.
                    errMsg = apError.toString & " " & errMsg
                    Throw New System.ApplicationException(errMsg)
                End If
            ElseIf (apLayers.Count = 0) Then
                errMsg = "Problem with input layers,Operation cancelled!"
                Throw New System.ApplicationException(errMsg)
            Else
                '********
                Dim msg As String
                ' The writer returns an empty string when it finished, or stopped after showing
                ' its own message, and error text otherwise.
                msg = InverseDistanceWk(apLayers, Me.Caption)
                If (msg <> "") Then
                    If (silent = 0) Then
                        MsgBox(msg, vbInformation + vbOKOnly, Me.Caption)
                    End If
                End If

            End If

        Catch ex As Exception
            MsgBox(ex.Message, vbInformation + vbOKOnly, "AddLatLongWp")
        End Try
    End Sub

    ''' <summary>
    ''' Writes the met file, and the gage file when allowed, from the resolved layers, and returns
    ''' text for the caller to show, empty when nothing needs showing. It depends on m_map,
    ''' m_mousecursor and m_activeview, which OnClick sets.
    ''' </summary>
    Public Function InverseDistanceWk(ByVal apLayers As ApFramework9.ApLayers, ByVal title As String) As String

        ' Cursors, streams and writers are declared outside the Try so that Finally can release
        ' whichever ones were opened.
        Dim srGage As ICursor = Nothing
        Dim srSubbasin As IFeatureCursor = Nothing
        Dim srGagePoint As IFeatureCursor = Nothing
        Dim fsGageFile As FileStream = Nothing
        Dim fsMetFile As FileStream = Nothing
        Dim swGageFile As StreamWriter = Nothing
        Dim swMetFile As StreamWriter = Nothing
        ' Stays False unless the gage file is new or the user agrees to overwrite it; every write
        ' to the gage file checks it.
        Dim writeGage As Boolean
        Dim msgTitle As String
        Dim modelVersion As String
        Dim bNullSub As Boolean
        ' Set only after the join succeeds, so the Catch removes joins only from a layer that was
        ' actually joined.
        Dim joinedLayer As ESRI.ArcGIS.Carto.IFeatureLayer = Nothing

        '-------------------------------------------------
        Try
            ' In layer {GagePoint Feature Class}
            Dim apLayerGagePoint As ApFramework9.ApLayer
            apLayerGagePoint = apLayers.GetApLayerByTagName("GagePoint")

            Dim clyrGagePoint As ESRI.ArcGIS.Carto.IFeatureLayer = apLayerGagePoint.pLayer
            Dim fcGagePoint As ESRI.ArcGIS.Geodatabase.IFeatureClass
            Dim apFieldGagePointName As ApFramework9.ApField
            Dim apFieldGagePointType As ApFramework9.ApField
            Dim apFieldGagePointLatDms As ApFramework9.ApField
            Dim apFieldGagePointLongDms As ApFramework9.ApField

            fcGagePoint = clyrGagePoint.FeatureClass
            ' UpdateFieldsIndex fills each ApField's column index for this feature class; every
            ' feature.Value read below depends on those indexes.
            apLayerGagePoint.Fields.UpdateFieldsIndex(fcGagePoint)
            apFieldGagePointName = apLayerGagePoint.Fields.GetApFieldByTagName("NAME")
            apFieldGagePointType = apLayerGagePoint.Fields.GetApFieldByTagName("GAGETYPE")
            apFieldGagePointLatDms = apLayerGagePoint.Fields.GetApFieldByTagName("LATDMS")
            apFieldGagePointLongDms = apLayerGagePoint.Fields.GetApFieldByTagName("LONGDMS")

            ' In layer {Subbasin Feature Class}
            Dim apLayerSubbasin As ApFramework9.ApLayer
            apLayerSubbasin = apLayers.GetApLayerByTagName("Subbasin")

            Dim clyrSubbasin As ESRI.ArcGIS.Carto.IFeatureLayer = apLayerSubbasin.pLayer
            Dim fcSubbasin As ESRI.ArcGIS.Geodatabase.IFeatureClass
            Dim apFieldSubbasinHydoid As ApFramework9.ApField
            Dim apFieldSubbasinName As ApFramework9.ApField

            fcSubbasin = clyrSubbasin.FeatureClass
            apLayerSubbasin.Fields.UpdateFieldsIndex(fcSubbasin)
            apFieldSubbasinName = apLayerSubbasin.Fields.GetApFieldByTagName("NAME")
            apFieldSubbasinHydoid = apLayerSubbasin.Fields.GetApFieldByTagName("HYDROID")

            ' The output folder comes from the configured raster location for this map; a folder
            ' without a trailing backslash gets one, so the default met file is
            ' folder\mapname.met.
            Dim filePath As String = ApConfig.apProgMgr.GetRasterLocation(ApConfig.configNodeName(), m_map.Name)
            Dim pattern As String
            Dim mapName As String

            filePath = IIf(Microsoft.VisualBasic.Right(filePath, 1) = "\", filePath, filePath & "\")
            ' The file name uses the map held by apProgMgr, not m_map.
            mapName = ApConfig.apProgMgr.pMap.Name
            pattern = filePath & mapName & ".met"

            ' A selection form still held in the shared slot is closed first, so only one is open.
            If (Not (HMSMetFileSelectionForms.MetFilePathForm Is Nothing)) Then
                HMSMetFileSelectionForms.MetFilePathForm.Close()
            End If

            Dim frm As New frmMetFileSelection(filePath)
            HMSMetFileSelectionForms.MetFilePathForm = frm
            HMSMetFileSelectionForms.MetFilePathForm.txtMetFile.Text = pattern

            ' ShowDialog blocks until the form closes; if the shared slot is Nothing afterwards,
            ' that counts as a cancel and an empty string is returned.
            HMSMetFileSelectionForms.MetFilePathForm.ShowDialog()

            Dim gagFile As String
            If HMSMetFileSelectionForms.MetFilePathForm Is Nothing Then
                Return ""
            End If

            pattern = HMSMetFileSelectionForms.MetFilePathForm.txtMetFile.Text
            ' The gage path drops the last four characters of the met path and adds .gage, so
            ' Basin.met becomes Basin.gage; a path shorter than four characters throws.
            gagFile = pattern.Substring(0, pattern.Length - 4) & ".gage"

            Dim exist As FileInfo
            exist = New FileInfo(pattern)
            ' An existing met file is deleted only after the user agrees; a No answer returns an
            ' empty string before any file is opened.
            If (exist.Exists) Then
                If (MsgBox(pattern & " already exists. Do you want to overwrite?", MsgBoxStyle.YesNo, "Overwrite") = MsgBoxResult.No) Then
                    Return ""
                End If
                exist.Delete()
            End If
            '*************************************************
            fsMetFile = New FileStream(pattern, FileMode.OpenOrCreate, FileAccess.Write)

            swMetFile = New StreamWriter(fsMetFile)

            '*************************************************
            exist = New FileInfo(gagFile)

            ' Declining to overwrite the gage file does not cancel the run: the met file is still
            ' written and writeGage stays False.
            If (exist.Exists) Then
                If (MsgBox(gagFile & " already exists. Do you want to overwrite?", MsgBoxStyle.YesNo, "Gage File Overwrite") = MsgBoxResult.Yes) Then
                    writeGage = True
                    exist.Delete()
                End If
            Else
                writeGage = True
            End If

            modelVersion = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(), "HMSModel", "HMSVersion")
            ' An empty configured model version falls back to the default, which both file headers
            ' then use.
            modelVersion = IIf(modelVersion = "", "3.4.0", modelVersion)
            If (writeGage) Then
                fsGageFile = New FileStream(gagFile, FileMode.OpenOrCreate, FileAccess.Write)
                swGageFile = New StreamWriter(fsGageFile)

                ' The gage manager header reuses the met file's base name, so both files carry the
                ' same model name.
                swGageFile.WriteLine("Gage Manager: " & System.IO.Path.GetFileNameWithoutExtension(fsMetFile.Name))
                swGageFile.WriteLine("     Version: " & modelVersion)
                swGageFile.WriteLine("End:")
                swGageFile.WriteLine("")
            End If

            '*************************************************
            ' In layer {Centroid Feature Class}
            Dim apLayerCentr As ApFramework9.ApLayer
            apLayerCentr = apLayers.GetApLayerByTagName("Centroid")

            Dim clyrCentr As ESRI.ArcGIS.Carto.IFeatureLayer = apLayerCentr.pLayer
            Dim fcCentr As ESRI.ArcGIS.Geodatabase.IFeatureClass
            Dim apFieldCentrHydoid As ApFramework9.ApField
            Dim apFieldCentrLatDms As ApFramework9.ApField
            Dim apFieldCentrLongDms As ApFramework9.ApField

            fcCentr = clyrCentr.FeatureClass
            apLayerCentr.Fields.UpdateFieldsIndex(fcCentr)
            apFieldCentrHydoid = apLayerCentr.Fields.GetApFieldByTagName("DRAINID")
            apFieldCentrLatDms = apLayerCentr.Fields.GetApFieldByTagName("LATDMS")
            apFieldCentrLongDms = apLayerCentr.Fields.GetApFieldByTagName("LONGDMS")

            Dim feaSubbasin As IFeature
            srSubbasin = fcSubbasin.Search(Nothing, False)
            feaSubbasin = srSubbasin.NextFeature

            Dim gagepointName As Object
            Dim bNullHydroID As Boolean
            '****************************************************
            m_mousecursor.setCursor(2)
            ' The status bar shows progress while the gage and subbasin loops run.
            m_app.StatusBar.Message(0) = "Defining meteorologic model - Inverse Distance."
            '****************************************************
            Dim pDataset As ESRI.ArcGIS.Geodatabase.IDataset
            Dim srWrkSp As IWorkspace
            Dim pGeoDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset

            pDataset = fcSubbasin
            srWrkSp = pDataset.Workspace
            pGeoDataset = fcSubbasin
            Dim unitSystem As String
            ' The unit system is read from the PROJUNIT field of the BasinHeader table for this
            ' project ID in the subbasin workspace; it drives the met header and the gage units.
            unitSystem = m_hmsFunctions.ReturnHMSUnit(srWrkSp, "BasinHeader" & m_hmsConfig.ProjectID, "PROJUNIT")

            Dim subbasinName As Object

            Dim srDispTable As IDisplayTable
            Dim srTable As ITable

            Dim rowsr As IRow
            Dim latDMS As Object, longDMS As Object
            Dim degrees As Double

            Dim tmpArray As String()
            Dim tmpArray2 As String()

            Dim metMess As String


            ' The met file is written in this order: header, one block per gage, the precipitation
            ' parameter block, then one block per subbasin. Each block ends with End:.
            swMetFile.WriteLine("Meteorology: " & System.IO.Path.GetFileNameWithoutExtension(fsMetFile.Name))
            swMetFile.WriteLine("   Description: Met model created with HEC-GeoHMS v5.0")
            swMetFile.WriteLine("   Last Modified Date: " & Date.Now.Date)
            swMetFile.WriteLine("   Last Modified Time: " & Date.Now.ToString("HH:mm:ss"))
            swMetFile.WriteLine("   Version: " & modelVersion)
            swMetFile.WriteLine("   Unit System: " & unitSystem)
            swMetFile.WriteLine("   Precipitation Method: Inverse Distance Squared")
            swMetFile.WriteLine("   Snowmelth Method: None")
            swMetFile.WriteLine("Use Basin Model: " & mapName)
            swMetFile.WriteLine("End:")
            swMetFile.WriteLine("")

            ' Gage points are read in cursor order with no filter; each gives a Gage block in the
            ' met file and, when writeGage is set, a matching block in the gage file.
            srGagePoint = fcGagePoint.Search(Nothing, False)
            Dim feaGagePoint As IFeature
            feaGagePoint = srGagePoint.NextFeature

            While Not feaGagePoint Is Nothing
                gagepointName = feaGagePoint.Value(apFieldGagePointName.index)
                '**********************************************
                If IsDBNull(gagepointName) Then
                    bNullHydroID = True
                    MsgBox("Gage polygon with Null name found. Assign names and try again!", MsgBoxStyle.OkOnly, title)
                    Return ""
                End If
                swMetFile.WriteLine("Gage: " & gagepointName)
                ' Without a GAGETYPE column every gage is Non Recording. With it, Recording in any
                ' letter case gives Recording, any other value gives Non Recording, and Null
                ' writes no type line.
                If (Not apFieldGagePointType.FieldExist) Then
                    swMetFile.WriteLine("   Type: Non Recording")
                Else
                    Dim gageType As Object
                    gageType = feaGagePoint.Value(apFieldGagePointType.index)
                    If Not IsDBNull(gageType) Then
                        If (StrComp(gageType, "Recording", vbTextCompare) = 0) Then
                            swMetFile.WriteLine("   Type: Recording")
                        Else
                            swMetFile.WriteLine("   Type: Non Recording")
                        End If
                    End If
                End If
                swMetFile.WriteLine("End:")

                swMetFile.WriteLine("")

                '***************************************************
                If (writeGage) Then
                    latDMS = feaGagePoint.Value(apFieldGagePointLatDms.index)
                    longDMS = feaGagePoint.Value(apFieldGagePointLongDms.index)
                    swGageFile.WriteLine("Gage: " & gagepointName)
                    swGageFile.WriteLine("     Unit System: " & unitSystem)
                    ' English units give precipitation in inches; any other unit system gives
                    ' millimetres.
                    If (StrComp(unitSystem, "English", vbTextCompare) = 0) Then
                        swGageFile.WriteLine("     Units: IN")
                    Else
                        swGageFile.WriteLine("     Units: MM")
                    End If

                    swGageFile.WriteLine("     Gage Type: Precipitation")
                    ' Every gage gets the same fixed one-day start and end time.
                    swGageFile.WriteLine("     Start Time: 1 January 2000, 00:00")
                    swGageFile.WriteLine("     End Time: 2 January 2000, 00:00")
                    ' Latitude and longitude lines are written only when both DMS values are
                    ' non-Null.
                    If (Not (IsDBNull(latDMS) Or IsDBNull(longDMS))) Then
                        tmpArray = latDMS.ToString.Split("_"c)
                        ' DMS text is split on underscores and needs at least three parts; strings
                        ' convert implicitly to Double. Example: "29_45_30" gives 29 + 45/60 +
                        ' 30/3600 = 29.7583; minutes and seconds take the sign of the degrees.
                        degrees = tmpArray(0) + If(tmpArray(0).StartsWith("-"), -1, 1) * ((tmpArray(1) / 60) + (tmpArray(2) / 3600))
                        swGageFile.WriteLine("     Latitude Degrees: " & degrees)

                        tmpArray2 = longDMS.ToString.Split("_"c)
                        degrees = tmpArray2(0) + If(tmpArray2(0).StartsWith("-"), -1, 1) * ((tmpArray2(1) / 60) + (tmpArray2(2) / 3600))
                        swGageFile.WriteLine("     Longitude Degrees: " & degrees)
                    End If
                    swGageFile.WriteLine("End:")
                    swGageFile.WriteLine("")
                End If
                feaGagePoint = srGagePoint.NextFeature
            End While
            ' The cursor is released here and set to Nothing so that Finally does not release it a
            ' second time.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(srGagePoint)
            srGagePoint = Nothing

            ' The parameter block follows all gage blocks and comes before the subbasin blocks.
            swMetFile.WriteLine("Precip Method Parameters: Inverse Distance")
            swMetFile.WriteLine("   Set Missing Data to Zero: No")
            swMetFile.WriteLine("   Use Indexing: No")
            swMetFile.WriteLine("End:")
            swMetFile.WriteLine("")

            ' Joins the centroid class to the subbasin layer on HYDROID = DRAINID, so each
            ' subbasin row carries its centroid's DMS fields; a non-empty msgTitle reports a
            ' failed join and is returned for display.
            Dim geoFeatureLayer As IGeoFeatureLayer = clyrSubbasin
            pDataset = fcCentr
            ESRI.PRIREFEN.ApHydro.GDBHelper.JoinTableToLayer(geoFeatureLayer, fcCentr, apFieldSubbasinHydoid.Name, apFieldCentrHydoid.Name, msgTitle)
            If (msgTitle <> "") Then
                Return msgTitle
            End If
            joinedLayer = clyrSubbasin
            srDispTable = clyrSubbasin
            ' The display table includes the joined columns, which the subbasin feature class
            ' alone does not.
            srTable = srDispTable.DisplayTable

            srGage = srTable.Search(Nothing, False)

            ' Joined columns can carry the joined class's browse name as a prefix, as Name:LATDMS;
            ' FindField returns -1 when that form is absent, so the plain name is tried next.
            Dim FIELD_PointLatDMS As Long = srTable.FindField(pDataset.BrowseName & ":" & apFieldCentrLatDms.Name)

            If (FIELD_PointLatDMS = -1) Then
                FIELD_PointLatDMS = srTable.FindField(apFieldCentrLatDms.Name)
            End If

            Dim FIELD_PointLongDMS As Long = srTable.FindField(pDataset.BrowseName & ":" & apFieldCentrLongDms.Name)
            If (FIELD_PointLongDMS = -1) Then
                FIELD_PointLongDMS = srTable.FindField(apFieldCentrLongDms.Name)
            End If

            rowsr = srGage.NextRow()

            While Not (rowsr Is Nothing)

                ' The name is read from the subbasin feature fetched by the row's OID, because
                ' apFieldSubbasinName.index was set on the unjoined class and may not match the
                ' display table's column order.
                feaSubbasin = fcSubbasin.GetFeature(rowsr.OID)
                latDMS = rowsr.Value(FIELD_PointLatDMS)
                longDMS = rowsr.Value(FIELD_PointLongDMS)

                subbasinName = feaSubbasin.Value(apFieldSubbasinName.index)

                ' Subbasins missing a name or either DMS value get no node lines; bNullSub records
                ' this for the warning after the loop.
                If (IsDBNull(subbasinName) Or IsDBNull(latDMS) Or IsDBNull(longDMS)) Then
                    bNullSub = True
                Else
                    swMetFile.WriteLine("Subbasin: " & subbasinName)
                    swMetFile.WriteLine("Node: " & subbasinName)
                    tmpArray = latDMS.ToString.Split("_"c)
                    ' Same conversion as for gages, e.g. -95_30_0 gives -95 + -1 * (30/60 +
                    ' 0/3600) = -95.5.
                    degrees = tmpArray(0) + If(tmpArray(0).StartsWith("-"), -1, 1) * ((tmpArray(1) / 60) + (tmpArray(2) / 3600))
                    swMetFile.WriteLine("Node Latitude Degrees: " & degrees)

                    tmpArray2 = longDMS.ToString.Split("_"c)
                    degrees = tmpArray2(0) + If(tmpArray2(0).StartsWith("-"), -1, 1) * ((tmpArray2(1) / 60) + (tmpArray2(2) / 3600))
                    swMetFile.WriteLine("Node Longitude Degrees: " & degrees)
                    ' Each subbasin has one node at its centroid, and every node weight is 1.0.
                    swMetFile.WriteLine("Node Weight: 1.0")
                End If

                swMetFile.WriteLine("End:")
                rowsr = srGage.NextRow()
            End While
            ' Released and cleared here so that Finally skips it.
            If Not srGage Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(srGage)
                srGage = Nothing
            End If
            ' The join is removed after the loop so the subbasin layer goes back to its own
            ' fields.
            ESRI.PRIREFEN.ApHydro.GDBHelper.RemoveAllJoinsLayer(clyrSubbasin, msgTitle)
            '******************************************
            If bNullSub Then
                MsgBox("Subbasins with Null Name, LatDMS or LongDMS are skipped and no entry is made in the met file!", MsgBoxStyle.OkOnly, title)
                Return ""
            End If
            '******************************************
            If (writeGage) Then
                ' The success message names the gage file only when it was written.
                metMess = "Following met and gage files are successfully created!"
                metMess = metMess & vbCrLf & "Met file " & pattern & "."
                metMess = metMess & vbCrLf & "Gage file " & gagFile & "."
                MsgBox(metMess, MsgBoxStyle.OkOnly, title)
            Else
                MsgBox("Met file " & pattern & " is successfully created!", MsgBoxStyle.OkOnly, title)
            End If
            Return ""
        Catch ex As Exception
            ' The full exception text is returned to the caller for display.
            If Not (joinedLayer Is Nothing) Then
                ' Joins are removed on failure too, as the normal path does after the loop.
                ESRI.PRIREFEN.ApHydro.GDBHelper.RemoveAllJoinsLayer(joinedLayer, msgTitle)
            End If
            Return ex.ToString
        Finally
            ' Finally releases whatever is still open on every exit path, including the early
            ' returns inside the Try.
            If Not (srGagePoint Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(srGagePoint)
                srGagePoint = Nothing
            End If
            If Not (srSubbasin Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(srSubbasin)
                srSubbasin = Nothing
            End If
            If Not srGage Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(srGage)
                srGage = Nothing
            End If

            ' Each writer is flushed and closed before its stream; closing the StreamWriter also
            ' closes its stream, so the later stream Close does nothing more.
            If Not (swMetFile Is Nothing) Then
                swMetFile.Flush()
                swMetFile.Close()
                swMetFile = Nothing
            End If

            If Not (fsMetFile Is Nothing) Then
                fsMetFile.Close()
                fsMetFile = Nothing
            End If

            If Not (swGageFile Is Nothing) Then
                swGageFile.Flush()
                swGageFile.Close()
                swGageFile = Nothing
            End If

            If Not (fsGageFile Is Nothing) Then
                fsGageFile.Close()
                fsGageFile = Nothing
            End If
            ' Redraws the map after the join changes; this needs m_activeview, which OnClick sets.
            m_activeview.Refresh()

        End Try
    End Function
End Class
End Namespace
