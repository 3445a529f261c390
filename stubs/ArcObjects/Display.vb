' Stand-in for the host's ESRI.ArcGIS.Display: screen display and its map transformation, colors and
' symbols (plain holders; the host draws layer outlines only), and the cancel tracker.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Display

    ''' <summary>
    ''' In ArcObjects this enum has more members (the dash-dot styles are 3 and 4). Only the shown
    ''' styles exist here, so code that names any other style will not compile against this stub.
    ''' </summary>
    Public Enum esriSimpleLineStyle
        esriSLSSolid = 0
        esriSLSDash = 1
        esriSLSDot = 2
        esriSLSNull = 5
    End Enum

    Public Enum esriSimpleFillStyle
        esriSFSSolid = 0
        esriSFSNull = 1
        esriSFSHollow = 1
        esriSFSDiagonalCross = 7
    End Enum

    Public Enum esriSimpleMarkerStyle
        esriSMSCircle = 0
        esriSMSSquare = 1
        esriSMSCross = 2
        esriSMSX = 3
        esriSMSDiamond = 4
    End Enum

    Public Interface IDisplayTransformation
        Function ToMapPoint(ByVal X As Integer, ByVal Y As Integer) As IPoint
        Sub FromMapPoint(ByVal mapPoint As IPoint, ByRef X As Integer, ByRef Y As Integer)
        Property VisibleBounds() As IEnvelope
    End Interface

    Public Interface IScreenDisplay
        ReadOnly Property DisplayTransformation() As IDisplayTransformation
        ReadOnly Property hWnd() As Integer
    End Interface

    Public Interface IColor
        Property RGB() As Integer
    End Interface

    Public Interface IRgbColor
        Inherits IColor
        Property Red() As Integer
        Property Green() As Integer
        Property Blue() As Integer
    End Interface

    Public Class RgbColor
        Implements IRgbColor

        Public Property Red() As Integer Implements IRgbColor.Red
        Public Property Green() As Integer Implements IRgbColor.Green
        Public Property Blue() As Integer Implements IRgbColor.Blue

        Public Property RGB() As Integer Implements IColor.RGB
            Get
                Return Red Or (Green << 8) Or (Blue << 16)
            End Get
            Set(ByVal value As Integer)
                Red = value And 255
                Green = (value >> 8) And 255
                Blue = (value >> 16) And 255
            End Set
        End Property
    End Class

    Public Class RgbColorClass
        Inherits RgbColor
    End Class

    Public Interface ISymbol
    End Interface

    Public Interface IMarkerSymbol
        Inherits ISymbol
        Property Color() As IColor
        Property Size() As Double
    End Interface

    Public Interface ISimpleMarkerSymbol
        Inherits IMarkerSymbol
        Property Style() As esriSimpleMarkerStyle
    End Interface

    Public Interface ILineSymbol
        Inherits ISymbol
        Property Color() As IColor
        Property Width() As Double
    End Interface

    Public Interface ISimpleLineSymbol
        Inherits ILineSymbol
        Property Style() As esriSimpleLineStyle
    End Interface

    Public Interface IFillSymbol
        Inherits ISymbol
        Property Color() As IColor
        Property Outline() As ILineSymbol
    End Interface

    Public Interface ISimpleFillSymbol
        Inherits IFillSymbol
        Property Style() As esriSimpleFillStyle
    End Interface

    Public Interface ITextSymbol
        Inherits ISymbol
    End Interface

    Public Class SimpleMarkerSymbol
        Implements ISimpleMarkerSymbol

        Public Property Color() As IColor Implements IMarkerSymbol.Color
        Public Property Size() As Double Implements IMarkerSymbol.Size
        Public Property Style() As esriSimpleMarkerStyle Implements ISimpleMarkerSymbol.Style
    End Class

    Public Class SimpleMarkerSymbolClass
        Inherits SimpleMarkerSymbol
    End Class

    Public Class SimpleLineSymbol
        Implements ISimpleLineSymbol

        Public Property Color() As IColor Implements ILineSymbol.Color
        Public Property Width() As Double Implements ILineSymbol.Width
        Public Property Style() As esriSimpleLineStyle Implements ISimpleLineSymbol.Style
    End Class

    Public Class SimpleLineSymbolClass
        Inherits SimpleLineSymbol
    End Class

    Public Class SimpleFillSymbol
        Implements ISimpleFillSymbol

        Public Property Color() As IColor Implements IFillSymbol.Color
        Public Property Outline() As ILineSymbol Implements IFillSymbol.Outline
        Public Property Style() As esriSimpleFillStyle Implements ISimpleFillSymbol.Style
    End Class

    Public Class SimpleFillSymbolClass
        Inherits SimpleFillSymbol
    End Class

    ''' <summary>Lets a long operation be cancelled; the host never cancels, so Continue answers True.</summary>
    Public Class CancelTracker
        Implements ITrackCancel

        Private m_cancelled As Boolean

        Public Function [Continue]() As Boolean Implements ITrackCancel.Continue
            Return Not m_cancelled
        End Function

        Public Sub Cancel() Implements ITrackCancel.Cancel
            m_cancelled = True
        End Sub

        Public Sub Reset() Implements ITrackCancel.Reset
            m_cancelled = False
        End Sub

        ''' <summary>
        ''' CancelOnClick and CancelOnKeyPress are only stored here. No click or key press ever
        ''' cancels, so only a call to Cancel makes Continue answer False. In ArcObjects, setting
        ''' them lets the user's click or key press cancel the operation.
        ''' </summary>
        Public Property CancelOnClick() As Boolean Implements ITrackCancel.CancelOnClick
        Public Property CancelOnKeyPress() As Boolean Implements ITrackCancel.CancelOnKeyPress
        Public Property Progressor() As IProgressor Implements ITrackCancel.Progressor
    End Class

    Public Class CancelTrackerClass
        Inherits CancelTracker
    End Class

    ''' <summary>A cancel tracker that is a step progressor as well: the one a tool runs with, and the status bar's progress bar.</summary>
    Public Class StepProgressor
        Inherits CancelTracker
        Implements ESRI.ArcGIS.esriSystem.IStepProgressor

        Public Property MinRange() As Integer Implements ESRI.ArcGIS.esriSystem.IStepProgressor.MinRange
        Public Property MaxRange() As Integer Implements ESRI.ArcGIS.esriSystem.IStepProgressor.MaxRange
        Public Property StepValue() As Integer = 1 Implements ESRI.ArcGIS.esriSystem.IStepProgressor.StepValue
        Public Property Position() As Integer Implements ESRI.ArcGIS.esriSystem.IStepProgressor.Position
        Public Property Message() As String Implements ESRI.ArcGIS.esriSystem.IStepProgressor.Message

        Public Sub [Step]() Implements ESRI.ArcGIS.esriSystem.IStepProgressor.Step
            Position += StepValue
        End Sub

        Public Function OffsetPosition(ByVal offset As Integer) As Integer Implements ESRI.ArcGIS.esriSystem.IStepProgressor.OffsetPosition
            Position += offset
            Return Position
        End Function

        ''' <summary>
        ''' Show and Hide do nothing in this stub, and nothing is drawn. In ArcObjects they show and
        ''' hide the progressor on screen.
        ''' </summary>
        Public Sub Show() Implements ESRI.ArcGIS.esriSystem.IStepProgressor.Show
        End Sub

        Public Sub Hide() Implements ESRI.ArcGIS.esriSystem.IStepProgressor.Hide
        End Sub
    End Class

End Namespace

Namespace ESRI.ArcGIS.Carto

    Public Class TrackCancel
        Inherits ESRI.ArcGIS.Display.CancelTracker
    End Class

End Namespace
