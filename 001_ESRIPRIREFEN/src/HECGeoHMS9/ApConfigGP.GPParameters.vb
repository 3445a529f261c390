' Builds ArcGIS geoprocessing parameter objects for tool definitions. Each GetGPParameter factory
' creates a GPParameter, wraps the supplied default in a GP value of the matching type, and sets
' the name, display name, data type, direction, parameter type and, where one is passed in, a
' domain. The ApLayer helpers turn a layer description into the matching GP data type, a
' feature-class geometry domain, or a GP value built from a path and alias through the shared
' m_gpUtilities. Every method catches its own exceptions and then returns Nothing, so callers must
' check each result before using it. The only shared state these methods touch is m_gpUtilities.
Imports System
Imports Microsoft.Win32
Imports System.Xml.Serialization
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.Serialization.Formatters.Soap
Imports ESRI.PRIREFEN.HECGeoHMS9
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.CartoUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Controls
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports ESRI.ArcGIS.GeoprocessingUI
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ArcCatalog
Imports ESRI.ArcGIS.ArcCatalogUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.esriSystem
Imports Microsoft.VisualBasic
Imports PRIREFEN = ESRI.PRIREFEN.HECGeoHMS9
Namespace HECGeoHMS9
''' <summary>
''' Class for Configuration
''' </summary>
Partial Public Class ApConfigGP
    Inherits ApConfig

#Region "'  Constants"
#End Region
#Region " Member Variables"
#End Region
#Region "'  GPParameter Utilities"
    ''' <summary>
    ''' Builds a long-integer parameter whose numeric domain enforces a lower bound; for example,
    ''' defaultValue 5 with lowlimit 1 gives a default of 5 that accepts 1 and above. defaultValue
    ''' is narrowed with CInt, so a Long outside the Int32 range raises OverflowException, and the
    ''' Catch turns that into Nothing. No upper limit is set, so only the low end is checked.
    ''' </summary>
    Public Shared Function GetGPParameterLong(ByVal defaultValue As Long, ByVal lowlimit As Double, ByVal paramName As String, ByVal displayName As String, ByVal direction As ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection, ByVal paramType As ESRI.ArcGIS.Geoprocessing.esriGPParameterType) As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit
        Try

            Dim pGPParameter As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit = New ESRI.ArcGIS.Geoprocessing.GPParameter
            Dim pGPLong As IGPLong = New ESRI.ArcGIS.Geoprocessing.GPLong
            pGPLong.Value = CInt(defaultValue)

            Dim pGPNumericDomain As IGPNumericDomain = New ESRI.ArcGIS.Geoprocessing.GPNumericDomain
            pGPNumericDomain.LowLimit = lowlimit
            ' The low limit is inclusive, so with lowlimit 0 an entry of 0 passes and -1 is
            ' rejected.
            pGPNumericDomain.LowLimitInclusive = True
            pGPParameter = New ESRI.ArcGIS.Geoprocessing.GPParameter
            With pGPParameter
                .Name = paramName
                .DisplayName = displayName
                .DataType = New ESRI.ArcGIS.Geoprocessing.GPLongType
                .Direction = direction
                .Value = pGPLong
                .ParameterType = paramType
                ' Attaching the numeric domain is what makes the framework check entries against
                ' the low limit; without it any long value would pass.
                .Domain = pGPNumericDomain
            End With
            Return pGPParameter
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a Boolean parameter with the given default and attaches whatever gpDomain the caller
    ''' supplies. The Catch has no Return, so on any exception the function ends with its implicit
    ''' default of Nothing.
    ''' </summary>
    Public Shared Function GetGPParameterBoolean(ByVal gpDomain As IGPDomain, ByVal defaultValue As Boolean, ByVal paramName As String, ByVal displayName As String, ByVal direction As ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection, ByVal paramType As ESRI.ArcGIS.Geoprocessing.esriGPParameterType) As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit
        Try

            Dim pGPParameter As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit = New ESRI.ArcGIS.Geoprocessing.GPParameter
            Dim pGPBoolean As ESRI.ArcGIS.Geoprocessing.IGPBoolean = New ESRI.ArcGIS.Geoprocessing.GPBoolean
            pGPBoolean.Value = defaultValue
            pGPParameter = New ESRI.ArcGIS.Geoprocessing.GPParameter
            With pGPParameter
                .Name = paramName
                .DisplayName = displayName
                .DataType = New ESRI.ArcGIS.Geoprocessing.GPBooleanType
                .Direction = direction
                .Value = pGPBoolean
                .ParameterType = paramType
                .Domain = gpDomain
                .DataType = New ESRI.ArcGIS.Geoprocessing.GPBooleanType
                .Direction = direction
                .ParameterType = paramType
                .Domain = gpDomain
            End With
            Return pGPParameter
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Builds a folder parameter with no domain. GPUtilities.CreateParameterValue turns the default
    ''' path text into a value using the same DEFolderType and direction as the parameter, so the
    ''' value agrees with the declared data type. On an exception the function falls through to its
    ''' implicit Nothing.
    ''' </summary>
    Public Shared Function GetGPParameterFolder(ByVal defaultValue As String, ByVal paramName As String, ByVal displayName As String, ByVal direction As ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection, ByVal paramType As ESRI.ArcGIS.Geoprocessing.esriGPParameterType) As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit
        Try

            Dim pGPParameter As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit = New ESRI.ArcGIS.Geoprocessing.GPParameter
            Dim lGpUtilities As ESRI.ArcGIS.Geoprocessing.GPUtilities
            lGpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilities


            pGPParameter = New ESRI.ArcGIS.Geoprocessing.GPParameter
            With pGPParameter
                .Name = paramName
                .DisplayName = displayName
                .DataType = New ESRI.ArcGIS.DataSourcesFile.DEFolderType
                .Direction = direction
                .Value = lGpUtilities.CreateParameterValue(defaultValue, New ESRI.ArcGIS.DataSourcesFile.DEFolderType(), direction)
                .ParameterType = paramType
                .Direction = direction
                .ParameterType = paramType
            End With
            Return pGPParameter
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Follows the same pattern as the folder factory but uses DEFileType, so defaultValue is read
    ''' as a file path. gpDomain is attached, so the caller's domain limits which files are valid.
    ''' On an exception the function falls through to its implicit Nothing.
    ''' </summary>
    Public Shared Function GetGPParameterFile(ByVal gpDomain As IGPDomain, ByVal defaultValue As String, ByVal paramName As String, ByVal displayName As String, ByVal direction As ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection, ByVal paramType As ESRI.ArcGIS.Geoprocessing.esriGPParameterType) As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit
        Try

            Dim pGPParameter As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit = New ESRI.ArcGIS.Geoprocessing.GPParameter
            Dim lGpUtilities As ESRI.ArcGIS.Geoprocessing.GPUtilities
            lGpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilities
            pGPParameter = New ESRI.ArcGIS.Geoprocessing.GPParameter
            With pGPParameter
                .Name = paramName
                .DisplayName = displayName
                .DataType = New ESRI.ArcGIS.DataSourcesFile.DEFileType
                .Direction = direction
                .Value = lGpUtilities.CreateParameterValue(defaultValue, New ESRI.ArcGIS.DataSourcesFile.DEFileType(), direction)
                .ParameterType = paramType
                .Direction = direction
                .ParameterType = paramType
                .Domain = gpDomain
            End With
            Return pGPParameter
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Unlike GetGPParameterString, this variant attaches gpDomain, so entries are validated
    ''' against that domain. The default is stored as given and is not checked against the domain
    ''' here.
    ''' </summary>
    Public Shared Function GetGPParameterStringDomain(ByVal gpDomain As IGPDomain, ByVal defaultValue As String, ByVal paramName As String, ByVal displayName As String, ByVal direction As ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection, ByVal paramType As ESRI.ArcGIS.Geoprocessing.esriGPParameterType) As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit
        Try

            Dim pGPLong As IGPString = New ESRI.ArcGIS.Geoprocessing.GPString
            pGPLong.Value = defaultValue

            Dim pGPParameter As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit = New ESRI.ArcGIS.Geoprocessing.GPParameter
            With pGPParameter
                .Name = paramName
                .DisplayName = displayName
                .DataType = New ESRI.ArcGIS.Geoprocessing.GPStringType
                .Value = pGPLong
                .Direction = direction
                .ParameterType = paramType
                .Domain = gpDomain
            End With
            Return pGPParameter
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a linear-unit parameter that holds both a number and its unit; for example,
    ''' defaultUnit esriMeters with defaultValue 30 gives a default of 30 meters. No domain is
    ''' attached, so no range or unit limit is enforced by this parameter.
    ''' </summary>
    Public Shared Function GetGPParameterLinearUnit(ByVal defaultUnit As ESRI.ArcGIS.esriSystem.esriUnits, ByVal defaultValue As Double, ByVal paramName As String, ByVal displayName As String, ByVal direction As ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection, ByVal paramType As ESRI.ArcGIS.Geoprocessing.esriGPParameterType) As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit
        Try

            Dim pGPLinearUnit As ESRI.ArcGIS.Geoprocessing.IGPLinearUnit = New ESRI.ArcGIS.Geoprocessing.GPLinearUnit
            pGPLinearUnit.Units = defaultUnit
            pGPLinearUnit.Value = defaultValue

            Dim pGPParameter As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit = New ESRI.ArcGIS.Geoprocessing.GPParameter
            With pGPParameter
                .Name = paramName
                .DisplayName = displayName
                .DataType = New ESRI.ArcGIS.Geoprocessing.GPLinearUnitType
                .Value = pGPLinearUnit
                .Direction = direction
                .ParameterType = paramType
            End With
            Return pGPParameter
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#Region " GetGPMultiValueString"
    ''' <summary>
    ''' Builds a multivalue string parameter: gpcodeValueDomain supplies the available choices, and
    ''' each string in valueChecked becomes its own GPString member of the value. The multivalue
    ''' value and the multivalue type share the same GPStringType member type, so the value matches
    ''' the declared data type.
    ''' </summary>
    Public Shared Function GetGPParameterMultivalueString(ByVal gpcodeValueDomain As IGPCodedValueDomain, ByVal valueChecked As String(), _
           ByVal paramName As String, ByVal displayName As String, ByVal direction As ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection, _
           ByVal paramType As ESRI.ArcGIS.Geoprocessing.esriGPParameterType) As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit

        Try
            Dim parameterValue As String
            Dim counter As Integer
            Dim gpmultivalue As ESRI.ArcGIS.Geoprocessing.IGPMultiValue

            Dim gpmultivaluetype As ESRI.ArcGIS.Geoprocessing.IGPMultiValueType
            Dim gpStringType As ESRI.ArcGIS.Geodatabase.IGPDataType
            Dim codedStringParameter As ESRI.ArcGIS.Geoprocessing.IGPString
            Dim itemInt As Integer
            Dim codedvaluestringparameter As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3
            Dim uIDshouldAvalue As ESRI.ArcGIS.esriSystem.UIDClass


            gpStringType = New ESRI.ArcGIS.Geoprocessing.GPStringType

            gpmultivalue = New ESRI.ArcGIS.Geoprocessing.GPMultiValue
            gpmultivalue.MemberDataType = gpStringType

            gpmultivaluetype = New ESRI.ArcGIS.Geoprocessing.GPMultiValueType
            gpmultivaluetype.MemberDataType = gpStringType

            ' GetUpperBound(0) is the last index, so {"A","B"} gives 1 and the loop adds two
            ' members. An empty array gives -1, so no members are added and the value starts with
            ' nothing checked. A Nothing array throws here, and the Catch returns Nothing.
            counter = valueChecked.GetUpperBound(0)
            For itemInt = 0 To counter
                parameterValue = valueChecked(itemInt)

                codedStringParameter = New ESRI.ArcGIS.Geoprocessing.GPString
                codedStringParameter.Value = parameterValue
                gpmultivalue.AddValue(codedStringParameter)

            Next
            ' This UID is assigned below as the parameter's ControlCLSID, which selects by class
            ' id the control used to show this parameter.
            uIDshouldAvalue = New ESRI.ArcGIS.esriSystem.UIDClass
            uIDshouldAvalue.Value = "{38C34610-C7F7-11D5-A693-0008C711C8C1}"

            codedvaluestringparameter = New ESRI.ArcGIS.Geoprocessing.GPParameter
            With codedvaluestringparameter
                .Name = paramName
                .DisplayName = displayName
                .DataType = gpmultivaluetype
                .Value = gpmultivalue
                .Direction = direction
                .ParameterType = paramType
                .Domain = gpcodeValueDomain

                .ControlCLSID = uIDshouldAvalue
            End With

            Return codedvaluestringparameter

        Catch ex As Exception
            Return Nothing
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Builds a plain string parameter with no domain, so any text is accepted; the default is
    ''' wrapped in a GPString.
    ''' </summary>
    Public Shared Function GetGPParameterString(ByVal defaultValue As String, ByVal paramName As String, ByVal displayName As String, ByVal direction As ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection, ByVal paramType As ESRI.ArcGIS.Geoprocessing.esriGPParameterType) As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit
        Try

            Dim pGPString As IGPString = New ESRI.ArcGIS.Geoprocessing.GPString
            pGPString.Value = defaultValue

            Dim pGPParameter As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit = New ESRI.ArcGIS.Geoprocessing.GPParameter
            With pGPParameter
                .Name = paramName
                .DisplayName = displayName
                .DataType = New ESRI.ArcGIS.Geoprocessing.GPStringType
                .Value = pGPString
                .Direction = direction
                .ParameterType = paramType
            End With
            Return pGPParameter
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a field parameter: gpDomain limits which fields are valid, and the default field name
    ''' is carried as text.
    ''' </summary>
    Public Shared Function GetGPParameterField(ByVal gpDomain As IGPDomain, ByVal defaultValue As String, ByVal paramName As String, ByVal displayName As String, ByVal direction As ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection, ByVal paramType As ESRI.ArcGIS.Geoprocessing.esriGPParameterType) As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit
        Try

            Dim pGPString As IGPString = New ESRI.ArcGIS.Geoprocessing.GPString
            pGPString.Value = defaultValue

            Dim pGPParameter As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit = New ESRI.ArcGIS.Geoprocessing.GPParameter
            With pGPParameter
                .Name = paramName
                .DisplayName = displayName
                ' The data type is FieldType while the value set below is a GPString holding the
                ' default field name.
                .DataType = New ESRI.ArcGIS.Geodatabase.FieldType
                .Value = pGPString
                .Direction = direction
                .ParameterType = paramType
                .Domain = gpDomain
            End With
            Return pGPParameter
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a date parameter whose value is a new GPDate with no date assigned, so no default
    ''' date is supplied.
    ''' </summary>
    Public Shared Function GetGPParameterDate(ByVal paramName As String, ByVal displayName As String, ByVal direction As ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection, ByVal paramType As ESRI.ArcGIS.Geoprocessing.esriGPParameterType) As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit
        Try

            Dim pGPParameter As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit = New ESRI.ArcGIS.Geoprocessing.GPParameter
            Dim pGPDate As ESRI.ArcGIS.Geoprocessing.IGPDate = New ESRI.ArcGIS.Geoprocessing.GPDate

            pGPParameter = New ESRI.ArcGIS.Geoprocessing.GPParameter
            With pGPParameter
                .Name = paramName
                .DisplayName = displayName
                .DataType = New ESRI.ArcGIS.Geoprocessing.GPDateType
                .Direction = direction
                .Value = pGPDate
                .ParameterType = paramType
            End With
            Return pGPParameter
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Creates and returns an IGpParameterEdit based on a predefined GPExtent
    ''' </summary>
    Public Shared Function GetGPParameterExtent(ByVal defaultValue As ESRI.ArcGIS.Geoprocessing.esriGPExtentEnum, ByVal paramName As String, _
        ByVal displayName As String, ByVal direction As ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection, _
        ByVal paramType As ESRI.ArcGIS.Geoprocessing.esriGPParameterType) As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit
        Try
            Dim pGPExtent As IGPExtent = New ESRI.ArcGIS.Geoprocessing.GPExtent
            ' Only the predefined extent choice is set. The two Nothing arguments pass no further
            ' objects, so the value depends solely on defaultValue.
            pGPExtent.SetExtent(defaultValue, Nothing, Nothing)

            Dim pGPParameter As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit = New ESRI.ArcGIS.Geoprocessing.GPParameter
            With pGPParameter
                .Name = paramName
                .DisplayName = displayName
                .DataType = New ESRI.ArcGIS.Geoprocessing.GPExtentType
                .Value = pGPExtent
                .Direction = direction
                .ParameterType = paramType
            End With

            Return pGPParameter
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Maps a layer kind to the GP data type that a parameter for that layer should declare: raster
    ''' layer, feature layer, table view or raster catalog layer. Any other kind returns Nothing. An
    ''' exception, such as one from a Nothing apLayer, passes through the empty Catch and Finally
    ''' and returns the implicit Nothing.
    ''' </summary>
    Public Shared Function GetGPDataTypeFromApLayer(ByVal apLayer As ApFramework9.ApLayer) As ESRI.ArcGIS.Geodatabase.IGPDataType
        Try
            Select Case apLayer.LayerType
                Case ApFramework9.ApLayerType.apRasterLayer
                    Return New ESRI.ArcGIS.Geoprocessing.GPRasterLayerType
                Case ApFramework9.ApLayerType.apFeatureLayer
                    Return New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerType
                Case ApFramework9.ApLayerType.apTableLayer
                    Return New ESRI.ArcGIS.Geoprocessing.GPTableViewType
                Case ApFramework9.ApLayerType.apRasterCatalogLayer
                    Return New ESRI.ArcGIS.Geoprocessing.GPRasterCatalogLayerType
                Case Else
                    Return Nothing
            End Select
        Catch ex As Exception
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Produces a geometry-restricting feature-class domain for feature layers only. Every other
    ''' layer kind returns Nothing, so no geometry restriction is built for it.
    ''' </summary>
    Public Shared Function GPDomainFromApLayer(ByVal apLayer As ApFramework9.ApLayer) As ESRI.ArcGIS.Geodatabase.IGPDomain
        Try
            Dim curApLayerType As ApFramework9.ApLayerType = apLayer.LayerType
            Select Case curApLayerType
                Case ApFramework9.ApLayerType.apFeatureLayer
                    Dim pGpFeatureClassDomain As ESRI.ArcGIS.Geoprocessing.IGPFeatureClassDomain = New ESRI.ArcGIS.Geoprocessing.GPFeatureClassDomain
                    ' esriGeometryAny is expanded into line, polygon, point and polyline, so the
                    ' domain admits all four. Any other shape type becomes the only allowed
                    ' geometry; for example, a polygon layer admits only polygon feature classes.
                    If apLayer.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryAny Then
                        pGpFeatureClassDomain.AddType(ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryLine)
                        pGpFeatureClassDomain.AddType(ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon)
                        pGpFeatureClassDomain.AddType(ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint)
                        pGpFeatureClassDomain.AddType(ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline)
                    Else
                        pGpFeatureClassDomain.AddType(apLayer.ShapeType)
                    End If
                    Return pGpFeatureClassDomain
                Case Else
                    Return Nothing
            End Select
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Builds a GP value that names the layer's dataset, for raster and feature layers only; table
    ''' and other layer kinds return Nothing. The text is TargetLocation followed by TargetDatasets,
    ''' then the alias, converted through m_gpUtilities. If m_gpUtilities is Nothing, the call
    ''' throws and the function returns Nothing.
    ''' </summary>
    Public Shared Function GPValueFromApLayer(ByVal apLayer As ApFramework9.ApLayer, ByVal direction As ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection) As ESRI.ArcGIS.Geodatabase.IGPValue
        Try
            Dim curApLayerType As ApFramework9.ApLayerType = apLayer.LayerType
            Dim GpGeoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
            Select Case curApLayerType
                Case ApFramework9.ApLayerType.apRasterLayer
                    Dim pathName As String = apLayer.TargetLocation + apLayer.TargetDatasets
                    ' When both location and dataset text are empty, the alias alone is passed.
                    If pathName = "" Then
                        Return m_gpUtilities.CreateParameterValue(apLayer.Alias, New ESRI.ArcGIS.Geoprocessing.GPRasterLayerType, direction)
                    Else
                        ' A separator is added only when missing. For example, TargetLocation
                        ' "C:\proj" with TargetDatasets "" becomes "C:\proj\", and with alias
                        ' "Fil" the value text is "C:\proj\Fil". A location that already ends in a
                        ' backslash is not doubled.
                        If pathName.EndsWith("\") = False Then pathName = pathName + "\"
                        Return m_gpUtilities.CreateParameterValue(pathName + apLayer.Alias, New ESRI.ArcGIS.Geoprocessing.GPRasterLayerType, direction)
                    End If
                Case ApFramework9.ApLayerType.apFeatureLayer
                    Dim pathName As String = apLayer.TargetLocation + apLayer.TargetDatasets
                    If pathName = "" Then
                        Return m_gpUtilities.CreateParameterValue(apLayer.Alias, New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerType, direction)
                    Else
                        ' Uses the same path rule as the raster branch; only the data type passed
                        ' to CreateParameterValue differs.
                        If pathName.EndsWith("\") = False Then pathName = pathName + "\"
                        Return m_gpUtilities.CreateParameterValue(pathName + apLayer.Alias, New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerType, direction)
                    End If
                Case Else
                    Return Nothing
            End Select
        Catch ex As Exception
        Finally
        End Try
    End Function
    ''' <summary>
    ''' This overload takes the location from the caller instead of the layer and also handles table
    ''' layers. TargetDatasets is not used, so the value text is just the location plus the alias.
    ''' </summary>
    Public Shared Function GPValueFromApLayer(ByVal targetLocation As String, ByVal apLayer As ApFramework9.ApLayer, ByVal direction As ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection) As ESRI.ArcGIS.Geodatabase.IGPValue
        Try
            Dim curApLayerType As ApFramework9.ApLayerType = apLayer.LayerType
            ' Non-empty locations other than K_DEFAULTLOCATION get a trailing backslash. The next
            ' step clears any location that contains K_DEFAULTLOCATION, so a path that merely
            ' includes that text is dropped as well, leaving only the alias.
            If targetLocation <> "" And targetLocation <> ApConfigGP.K_DEFAULTLOCATION Then
                If targetLocation.EndsWith("\") = False Then targetLocation = targetLocation + "\"
            End If
            If targetLocation.Contains(ApConfigGP.K_DEFAULTLOCATION) Then targetLocation = ""
            Select Case curApLayerType
                Case ApFramework9.ApLayerType.apRasterLayer
                    ' Example: targetLocation "D:\hms" with alias "Subbasin" gives
                    ' "D:\hms\Subbasin" as a raster layer value; an empty location gives just
                    ' "Subbasin".
                    Return m_gpUtilities.CreateParameterValue(targetLocation + apLayer.Alias, New ESRI.ArcGIS.Geoprocessing.GPRasterLayerType, direction)
                Case ApFramework9.ApLayerType.apFeatureLayer
                    Return m_gpUtilities.CreateParameterValue(targetLocation + apLayer.Alias, New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerType, direction)
                Case ApFramework9.ApLayerType.apTableLayer
                    Return m_gpUtilities.CreateParameterValue(targetLocation + apLayer.Alias, New ESRI.ArcGIS.Geoprocessing.GPTableViewType, direction)
                Case Else
                    Return Nothing
            End Select
        Catch ex As Exception
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Builds a derived output raster parameter whose value text is "%scratchworkspace%" followed
    ''' directly by name, with no separator inserted. So name "fil" gives "%scratchworkspace%fil",
    ''' and a caller that needs a separator must include it, as in "\fil". No display name is set,
    ''' and the direction and parameter type are fixed rather than passed in.
    ''' </summary>
    Public Shared Function GetGPParameterRasterTemp(ByVal paramName As String, ByVal name As String) As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit
        Try
            Dim pGPParameter As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit = New ESRI.ArcGIS.Geoprocessing.GPParameter

            With pGPParameter
                .Name = paramName
                .DataType = New ESRI.ArcGIS.Geoprocessing.GPRasterLayerType
                .Value = m_gpUtilities.CreateParameterValue("%scratchworkspace%" + name, New ESRI.ArcGIS.Geoprocessing.GPRasterLayerType, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput)
                .Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput
                .ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeDerived
            End With
            Return pGPParameter
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds a derived output feature-layer parameter whose value is an empty GPFeatureLayer. The
    ''' value names no dataset until something assigns one. Direction and parameter type are fixed,
    ''' so only the two names come from the caller.
    ''' </summary>
    Public Shared Function GetGPParameterDerivedFeatureTypeClass(ByVal paramName As String, ByVal displayName As String) As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit
        Try
            Dim pGPParameter As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit = New ESRI.ArcGIS.Geoprocessing.GPParameter
            With pGPParameter
                .DataType = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerType
                .Value = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayer
                .Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                .DisplayName = displayName
                .Name = paramName
                .ParameterType = esriGPParameterType.esriGPParameterTypeDerived
            End With
            Return pGPParameter

        Catch ex As Exception
            Return Nothing
        End Try
    End Function
#End Region
End Class  ' Configuration
End Namespace  ' ESRI.PRIREFEN.HECGeoHMS9
