Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI

Namespace HECGeoHMS9
''' <summary>
''' Map tool: once it is selected in ArcMap, it receives the mouse events overridden below.
''' </summary>
<ComClass(BatchPointDelineation.ClassId, BatchPointDelineation.InterfaceId, BatchPointDelineation.EventsId), _
ProgId("ESRI.PRIREFEN.HECGeoHMS9.BatchPointDelineation")> _
Public NotInheritable Class BatchPointDelineation
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "5fe3de26-1392-4cd6-a924-b69c9024c82a"
    Public Const InterfaceId As String = "de19bec9-5dfb-4401-9cc0-86a3453f6db4"
    Public Const EventsId As String = "dcfd21c2-3ac4-429f-b023-e3737aada8b8"
#End Region

#Region "COM Registration Function(s)"

    ''' <summary>
    ''' ComVisible(False) keeps the registration helpers off the COM interface while regasm still
    ''' calls them.
    ''' </summary>
    <ComRegisterFunction()> _
    <ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call
    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call

    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' With this ClassId the key is
        ' "HKEY_CLASSES_ROOT\CLSID\{5fe3de26-1392-4cd6-a924-b69c9024c82a}", and the doubled braces
        ' print literally.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Puts the tool in the same ArcMap commands category as the basin-subdivide command.
        MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region
    Private m_application As IApplication

    Public Sub New()
        MyBase.New()
        m_category = "HEC-GeoHMS"
        m_caption = "Batch Point Delineation"
        m_message = m_caption
        m_toolTip = m_caption
        ' Gives "HEC-GeoHMS_Batch Point Delineation".
        m_name = m_category + "_" + m_caption

        Try
            ' Resource names follow the class name, so renaming the class means renaming the
            ' embedded "BatchPointDelineation.bmp" and "BatchPointDelineation.cur". Both are
            ' looked up relative to this type's namespace.
            Dim bitmapResourceName As String = Me.GetType().Name & ".bmp"
            m_bitmap = New Bitmap(Me.GetType(), bitmapResourceName)
            ' Runs only if the bitmap loaded. A missing bitmap leaves both the image and the
            ' cursor Nothing, while a missing cursor keeps the bitmap.
            m_cursor = New Cursor(Me.GetType(), Me.GetType().Name & ".cur")
        Catch ex As Exception
            ' Failures are only traced, so the tool is still created without an icon or cursor.
            ' The "Invalid Bitmap" label is used for cursor failures too.
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try

    End Sub

#Region "Overridden Class Methods"

    ''' <summary>
    ''' Occurs when this tool is created
    ''' </summary>
    ''' <param name="hook">Instance of the application</param>
    ''' <remarks></remarks>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If hook Is Nothing Then
            Exit Sub
        End If

        ' A hook that is not an IApplication throws at this cast before the ArcMap check runs.
        m_application = CType(hook, IApplication)

        'Disable if it is not ArcMap
        If TypeOf hook Is IMxApplication Then
            ' Only ArcMap implements IMxApplication, so the tool stays disabled in other
            ' applications.
            m_enabled = True
        Else
            m_enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Occurs when this command is clicked
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub OnClick()
    End Sub

    ''' <summary>
    ''' Occurs when this tool is clicked
    ''' </summary>
    ''' <param name="Button">Mouse button that is down</param>
    ''' <param name="Shift">Status of shift key</param>
    ''' <param name="X">X coordinate of impact point</param>
    ''' <param name="Y">Y coordinate of impact point</param>
    ''' <remarks></remarks>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
    End Sub

    ''' <summary>
    ''' Occurs when this tool is moved
    ''' </summary>
    ''' <param name="Button">Mouse button that is down</param>
    ''' <param name="Shift">Status of shift key</param>
    ''' <param name="X">X coordinate of impact point</param>
    ''' <param name="Y">Y coordinate of impact point</param>
    ''' <remarks></remarks>
    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
    End Sub

    ''' <summary>
    ''' Occurs when this tool is released
    ''' </summary>
    ''' <param name="Button">Mouse button that is up</param>
    ''' <param name="Shift">Status of shift key</param>
    ''' <param name="X">X coordinate of impact point</param>
    ''' <param name="Y">Y coordinate of impact point</param>
    ''' <remarks></remarks>
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
    End Sub

#End Region
End Class
End Namespace
