' Shared geoprocessing and configuration-file helpers for ApConfigGP, which builds on ApConfig. It
' runs the CreateRasterCatalog tool and opens what it made. It also maps geometry types to
' keywords, gathers tool messages, and fills ApLayers from a hashtable of GP values. It merges an
' XML node into the configuration held by ApConfig.apProgMgr's XML manager, and keeps per-user
' .ahd copies under the ApplicationData folder. Last, it copies files and rewrites environment
' values in a GP settings node. Most methods report failure through a ByRef message, a Boolean or
' an exit code, not by throwing.
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports System.IO
Imports ESRI.ArcGIS.DataSourcesFile


Namespace HECGeoHMS9
Partial Public Class ApConfigGP
    Inherits ApConfig
#Region " Variables "


#End Region

#Region " Methods "


    ''' <summary>
    ''' Passes the target location and layer name to the tool, then opens the dataset at
    ''' location\name. If an exception occurs, exMessage gets the exception text and the function
    ''' returns Nothing, because the Catch has no Return.
    ''' </summary>
    Public Shared Function CreateRasterCatalogGP(ByVal apLayer As ApFramework9.ApLayer, _
                                                 ByRef exMessage As String) As IDataset

        Try

            Dim pGPUtilities As New GPUtilities
            Dim paramVals As IVariantArray = New VarArray

            paramVals.Add(apLayer.TargetLocation)
            paramVals.Add(apLayer.Name)


            Dim gp As New GeoProcessor
            Dim gpResult As IGeoProcessorResult = gp.Execute("CreateRasterCatalog_management", paramVals, Nothing)
            ' Geoprocessor severity 2 means error, so a run that ends with warnings (severity 1)
            ' still clears exMessage.
            If gpResult.MaxSeverity < 2 Then
                exMessage = ""
            Else
                exMessage = ReturnGPMessages(gpResult)
            End If

            ' The open is tried even after the tool reported errors, so callers must check
            ' exMessage as well as the returned dataset.
            Dim openDS As IDataset = pGPUtilities.OpenDatasetFromLocation(apLayer.TargetLocation & "\" & apLayer.Name)

            Return openDS

        Catch ex As Exception
            exMessage = ex.ToString
        End Try
    End Function
    ''' <summary>
    ''' Any type not listed, such as esriGeometryEnvelope, keeps the default "POLYGON". The Catch
    ''' returns "" and puts the message and stack trace into exceptionMessage.
    ''' </summary>
    Public Shared Function ReturnGeometryTypeString(ByVal geometryType As esriGeometryType, ByRef exceptionMessage As String) As String
        Try
            Dim geometryTypeString As String = "POLYGON"

            Select Case geometryType
                Case esriGeometryType.esriGeometryPoint
                    geometryTypeString = "POINT"
                Case esriGeometryType.esriGeometryMultipoint
                    geometryTypeString = "MULTIPOINT"
                Case esriGeometryType.esriGeometryPolyline
                    geometryTypeString = "POLYLINE"
                Case esriGeometryType.esriGeometryPolygon
                    geometryTypeString = "POLYGON"
            End Select

            Return geometryTypeString
        Catch ex As Exception
            exceptionMessage = ex.Message & "," & ex.StackTrace
            Return ""
        Finally

        End Try
       

    End Function
    ''' <summary>
    ''' Every message is prefixed with a CRLF, so two messages A and B give vbCrLf &amp; A &amp;
    ''' vbCrLf &amp; B. With zero messages the uninitialised string is returned as Nothing.
    ''' </summary>
    Public Shared Function ReturnGPMessages(ByVal gpResult As IGeoProcessorResult) As String
        Dim resultMessages As String

        For index As Long = 0 To gpResult.MessageCount - 1
            resultMessages = resultMessages & vbCrLf & gpResult.GetMessage(CInt(index))
        Next
        Return resultMessages
    End Function
    ''' <summary>
    ''' Each layer is updated in place by ApConfig, as an input or output layer according to
    ''' ForInput, using the GP value stored under its TagName. The same layer objects are then
    ''' re-added, keyed by TagName, to a new collection. Non-empty update messages are appended to
    ''' exMessage line by line.
    ''' </summary>
    Public Shared Function GetApLayersByGPValueCollection(ByRef apProgMgr As ApFramework9.ApProgWorkMgr, _
                                                          ByVal configNodeName As String, _
                                                          ByVal mapElementName As String, _
                                                          ByVal apLayers As ApFramework9.ApLayers, _
                                                          ByVal gpValues As Hashtable, _
                                                          ByRef exMessage As String) As ApFramework9.ApLayers

        Try

            Dim apLayer As ApFramework9.ApLayer
            Dim inputApLayers As New ApFramework9.ApLayers

            Dim gpValue As IGPValue
            Dim returnMessage As String
            For Each apLayer In apLayers
                ' A Hashtable returns Nothing for a missing key, so a layer without a matching GP
                ' value is passed to the update call with a Nothing value.
                gpValue = CType(gpValues(apLayer.TagName), IGPValue)
                returnMessage = ""
                If apLayer.ForInput Then
                    ApConfig.UpdateInputApLayerWithData(apProgMgr, configNodeName, mapElementName, gpValue, apLayer, returnMessage)
                Else
                    ApConfig.UpdateOutputApLayerWithData(apProgMgr, configNodeName, mapElementName, gpValue, apLayer, returnMessage)
                End If
                If returnMessage <> "" Then
                    exMessage = exMessage & vbCrLf & returnMessage
                End If

                inputApLayers.Add(apLayer, apLayer.TagName)
            Next

            Return inputApLayers
        Catch ex As Exception
            ' Any exception replaces whatever messages were gathered so far and makes the function
            ' return Nothing instead of a partial collection.
            exMessage = ex.ToString
            Return Nothing
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Returns 0 when the document's root node was added or merged. It returns 1 when the document
    ''' has no root, 3 when the configuration root node is not found, and 4 when that node has no
    ''' child list. If a runtime error occurs, it returns that error's number instead.
    ''' </summary>
    Public Shared Function MergeXML(ByVal oXmlDoc As MSXML2.IXMLDOMDocument2) As Integer

        ' Any runtime error jumps to L0 and returns the runtime error number as the exit code.
        On Error GoTo L0
        Dim hasError As Integer = 0
        Dim exitCode As Integer = 0

        'Check the document 
        Dim pDocNode As MSXML2.IXMLDOMNode = oXmlDoc.documentElement
        If pDocNode Is Nothing Then
            exitCode = 1
            hasError = 1
            GoTo L0
        End If
        Dim pDocNodeName As String = pDocNode.baseName
        Dim pXMLMgr As ApFramework9.ApXmlMgr = ApConfig.apProgMgr.pXMLMgr

        'Get the Config node specified 
        Dim pListNode As MSXML2.IXMLDOMNode = pXMLMgr.GetNodeByName(ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkcConfigRootNode), Nothing)
        If pListNode Is Nothing Then
            exitCode = 3
            hasError = 1
            GoTo L0
        End If

        'Get the child node list
        Dim pChildNodeList As MSXML2.IXMLDOMNodeList
        pChildNodeList = pListNode.childNodes
        If pChildNodeList Is Nothing Then
            exitCode = 4
            hasError = 1
            GoTo L0
        End If

        'Look for NodeName in pListNode
        Dim pNode As MSXML2.IXMLDOMNode = pChildNodeList.nextNode()
        Dim pExistingNode As MSXML2.IXMLDOMNode = Nothing
        While Not pNode Is Nothing
            If pNode.baseName = pDocNodeName Then
                pExistingNode = pNode
                Exit While
            End If
            pNode = pChildNodeList.nextNode()
        End While

        Dim resultMessage As String


        ' A new root is appended as a deep clone, so the incoming document is not moved. An
        ' existing node is merged by the XML manager, matching on ApConfig.K_TagName.
        If pExistingNode Is Nothing Then
            'Add the node into the config node 
            Dim pListElement As MSXML2.IXMLDOMElement = pListNode
            pListElement.appendChild(pDocNode.cloneNode(True))
            resultMessage = "ConfigNode: " & pDocNode.nodeName & " is added to the Configuration XML."
            ''If the node does not exist, add it to the specific Node 

        Else
            pXMLMgr.UpdateAllNodes(pExistingNode, pDocNode.cloneNode(True), ApConfig.K_TagName)

            resultMessage = "ConfigNode: " & pDocNode.nodeName & " is merged into the Configuration XML."


        End If

        Return exitCode

L0:
        ' hasError marks the deliberate jumps, so their codes 1, 3 and 4 are kept. Only a jump
        ' caused by a runtime error takes Err.Number as the exit code.
        If hasError = 0 AndAlso Err.Number <> 0 Then
            exitCode = Err.Number
        End If


        Return exitCode

    End Function
    Public Sub New(ByVal pApp As IApplication)
        MyBase.New(pApp)
    End Sub
    Public Sub New(ByVal pApp As IApplication, ByVal K_CONFIGFILENAME As String, Optional ByVal bCreateLog As Boolean = True, Optional ByVal LogFileHd As String = "Ap")
        ' The extra empty string is passed to the base constructor as its fifth argument.
        MyBase.New(pApp, K_CONFIGFILENAME, bCreateLog, LogFileHd, "")
    End Sub
    ''' <summary>
    ''' Leaves ahdName alone if that file exists. Otherwise, if the template appPath &amp;
    ''' K_AHCONFIGFILENAME exists, it redirects to a per-user copy. If the template is missing too,
    ''' the original name is returned even though no file exists there.
    ''' </summary>
    Public Shared Function CheckAndCreateAHD(ByVal ahdName As String, Optional ByVal updateToolboxEnvironment As Boolean = False) As String
        Try

            If ApConfigBasic.fileExist(ahdName) = False Then
                Dim fileInfo As System.IO.FileInfo = New IO.FileInfo(ApConfig.appPath & K_AHCONFIGFILENAME)
                If fileInfo.Exists = True Then

                    Dim userDocPath As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)

                    Dim directoryPath As String = userDocPath + "\ESRI\ArcHydroTools"
                    Dim directoryObject As System.IO.DirectoryInfo = New IO.DirectoryInfo(directoryPath)
                    If directoryObject.Exists = False Then
                        directoryObject.Create()
                    End If

                    ' For example, a missing "C:\p\x.ahd" becomes
                    ' "<ApplicationData>\ESRI\ArcHydroTools\ArcHydroTools.ahd". A copy already
                    ' there is reused, not overwritten.
                    ahdName = directoryPath + "\ArcHydroTools.ahd"
                    Dim fileInfo2 As FileInfo = New FileInfo(ahdName)
                    If fileInfo2.Exists = False Then
                        fileInfo.CopyTo(fileInfo2.FullName)
                    End If
                End If

            End If
            Return ahdName
        Catch ex As Exception
            Dim fileInfo As System.IO.FileInfo = Nothing
            Dim fileInfo2 As System.IO.FileInfo = Nothing
            Dim directoryObject As System.IO.DirectoryInfo = Nothing

            Return ahdName
        Finally

        End Try


    End Function
    ''' <summary>
    ''' Works like CheckAndCreateAHD, except the template is found through the install path stored
    ''' in the "Path" value of a LocalMachine registry key. The per-user copy goes to
    ''' ESRI\GeoHMSTools\GeoHMSTools.ahd.
    ''' </summary>
    Public Shared Function CheckAndCreateGeoHMSAHD(ByVal geohmsAHDName As String, Optional ByVal updateToolboxEnvironment As Boolean = False) As String
        Try

            If ApConfigBasic.fileExist(geohmsAHDName) = False Then
                'First determine the installation location of GeoHMS2
                Dim geoHMSRegKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(K_REG_GEOHMSLOCATION_KEY, False)

                Dim pathStr As String = geoHMSRegKey.GetValue("Path")
                geoHMSRegKey.Close()
                Dim configFilePath As String = pathStr & "\Bin\BrinoDor.xml"
                Dim fileInfo As FileInfo = New FileInfo(configFilePath)
                If fileInfo.Exists = True Then
                    Dim userDocPath As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)

                    Dim directoryPath As String = userDocPath + "\ESRI\GeoHMSTools"
                    Dim directoryObject As DirectoryInfo = New DirectoryInfo(directoryPath)
                    If directoryObject.Exists = False Then
                        directoryObject.Create()
                    End If

                    geohmsAHDName = directoryPath + "\GeoHMSTools.ahd"
                    Dim fileInfo2 As FileInfo = New FileInfo(geohmsAHDName)
                    If fileInfo2.Exists = False Then
                        fileInfo.CopyTo(fileInfo2.FullName)
                    End If
                End If

            End If
            Return geohmsAHDName
        Catch ex As Exception
            Dim fileInfo As FileInfo = Nothing
            Dim fileInfo2 As FileInfo = Nothing

            Return geohmsAHDName
        Finally

        End Try


    End Function
    ''' <summary>
    ''' Copies the files directly in fromPath, plus the files directly inside each of its immediate
    ''' subdirectories. Deeper levels are not copied. Existing destination files are deleted first
    ''' so CopyTo does not fail.
    ''' </summary>
    Public Shared Function CopyDirectoryFiles(ByVal fromPath As String, ByVal toPath As String) As Boolean

        Try


            Dim srcDir As DirectoryInfo = New DirectoryInfo(fromPath)
            Dim destDir As DirectoryInfo = New DirectoryInfo(toPath)

            ' If either directory is missing, nothing is copied but the function still returns
            ' True. Only an exception gives False, and files already copied stay in place.
            If srcDir.Exists AndAlso destDir.Exists Then
                For Each srcFile As FileInfo In srcDir.GetFiles()
                    Dim destFile As FileInfo = New FileInfo(destDir.FullName & "\" & srcFile.Name)
                    If destFile.Exists Then destFile.Delete()
                    srcFile.CopyTo(destFile.FullName)
                Next

                For Each srcDirectory As DirectoryInfo In srcDir.GetDirectories()
                    ' CreateSubdirectory does not fail when the subdirectory already exists, so
                    ' repeated runs simply refresh the files.
                    destDir.CreateSubdirectory(srcDirectory.Name)
                    For Each srcFile As FileInfo In srcDirectory.GetFiles()
                        Dim destFile As FileInfo = New FileInfo(destDir.FullName & "\" & srcDirectory.Name & "\" & srcFile.Name)
                        If destFile.Exists Then destFile.Delete()
                        srcFile.CopyTo(destFile.FullName)
                    Next
                Next

            End If


            Return True
        Catch ex As Exception

            Return False

        End Try

    End Function
    ''' <summary>
    ''' FileInfo.Extension includes the leading dot, so fileExtension must include it as well.
    ''' Source files with no extension give "" and match only an empty fileExtension.
    ''' </summary>
    Public Shared Function CopyFiles(ByVal fromPath As String, ByVal toPath As String, ByVal fileExtension As String) As Boolean

        Try
            Dim srcDir As DirectoryInfo = New DirectoryInfo(fromPath)
            Dim destDir As DirectoryInfo = New DirectoryInfo(toPath)

            If srcDir.Exists AndAlso destDir.Exists Then
                For Each srcFile As FileInfo In srcDir.GetFiles()
                    ' Only files with the given extension (such as ".rai") are copied, matched
                    ' case-insensitively, so "X.RAI" is included.
                    If StrComp(srcFile.Extension, fileExtension, CompareMethod.Text) = 0 Then
                        Dim destFile As FileInfo = New FileInfo(destDir.FullName & "\" & srcFile.Name)
                        If destFile.Exists Then destFile.Delete()
                        srcFile.CopyTo(destFile.FullName)
                    End If
                Next
            End If
            Return True
        Catch ex As Exception

            Return False

        End Try

    End Function


    ''' <summary>
    ''' Detects which environment the settings node describes by looking at its first two children.
    ''' For the document environment it writes ahdName and ahdFileName into the Value element. For
    ''' the project environment it writes projectName. It returns True even when neither name
    ''' matches and nothing changes.
    ''' </summary>
    Public Shared Function UpdateEnvValuesInXML(ByVal ahdName As String, _
                                                ByVal projectName As String, _
                                                ByVal ahdFileName As String, _
                                                ByVal gpSettingsXMLNode As System.Xml.XmlNode, _
                                                ByVal ahdocumentEnvName As String, _
                                                ByVal ahprojectEnvName As String, _
                                                ByRef exMessage As String) As Boolean

        Try
            Dim xmlNode As System.Xml.XmlNode
            ' Or evaluates both sides, so a settings node with fewer than two children throws
            ' here. The method then returns False with the exception text.
            If gpSettingsXMLNode.FirstChild.InnerText = ahdocumentEnvName _
                    Or gpSettingsXMLNode.FirstChild.NextSibling.InnerText = ahdocumentEnvName Then

                Dim valueXML As System.Xml.XmlNode
                For i = 0 To gpSettingsXMLNode.ChildNodes.Count - 1
                    xmlNode = gpSettingsXMLNode.ChildNodes(i)
                    ' Only the first direct child named "Value" is used.
                    If xmlNode.Name = "Value" Then
                        valueXML = xmlNode
                        Exit For
                    End If
                Next

                If Not valueXML Is Nothing Then
                    For i = 0 To valueXML.ChildNodes.Count - 1
                        xmlNode = valueXML.ChildNodes(i)
                        If xmlNode.Name = "CatalogPath" Then
                            ' The text is set through the child's first child, so a CatalogPath or
                            ' K_NAME element with no child node throws and the method returns
                            ' False.
                            xmlNode.FirstChild.InnerText = ahdName
                        ElseIf xmlNode.Name = K_NAME Then
                            xmlNode.FirstChild.InnerText = ahdFileName
                        End If
                    Next
                End If

            ElseIf gpSettingsXMLNode.FirstChild.InnerText = ahprojectEnvName _
                Or gpSettingsXMLNode.FirstChild.NextSibling.InnerText = ahprojectEnvName Then

                Dim valueXML As System.Xml.XmlNode
                For i = 0 To gpSettingsXMLNode.ChildNodes.Count - 1
                    xmlNode = gpSettingsXMLNode.ChildNodes(i)
                    If xmlNode.Name = "Value" Then
                        valueXML = xmlNode
                        Exit For
                    End If
                Next

                If Not valueXML Is Nothing Then
                    For i = 0 To valueXML.ChildNodes.Count - 1
                        xmlNode = valueXML.ChildNodes(i)
                        ' For the project environment the value sits one level deeper, in a
                        ' "Value" element nested inside the outer "Value" element.
                        If xmlNode.Name = "Value" Then
                            xmlNode.FirstChild.InnerText = projectName
                            Exit For
                        End If
                    Next
                End If
            End If


            Return True
        Catch ex As Exception
            exMessage = ex.ToString
            Return False
        End Try
    End Function
#End Region
  
End Class
End Namespace
