' Draws a circular busy or progress indicator as a tool strip item: a ring of Elements dots or
' spokes whose opacity shows where Value lies between Minimum and Maximum. Changes to Value,
' BallSize and Elements raise ValueChanged, and its handler invalidates the item, so OnPaint
' redraws it through PaintNew, CalcPoints and the two drawing helpers. StartGoing and StopGoing
' set the private Automatic flag. Its AutomaticChanged handler saves the user's range, switches to
' the range 0 to Elements, and starts or stops a timer whose ticks add 1 to Value. Endless,
' Automatic and IsGoing all read one field, gl_Endless.
Imports Microsoft.VisualBasic
Imports System
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Drawing.Design
Imports System.Windows.Forms.Design

#Region "Namespace ControlProject.DotProgress"

''' <summary>
''' Dots fills a circle at each ring point, and Lines draws a spoke from the centre to each point.
''' </summary>
Public Enum Style
    Dots
    Lines
End Enum

''' <summary>
''' Offers the item in the StatusStrip designer only.
''' </summary>
<ToolStripItemDesignerAvailability(ToolStripItemDesignerAvailability.StatusStrip), ToolboxBitmap(GetType(DotProgressBar), "DotProgressBar.bmp")> _
Public Class DotProgressBar
    Inherits ToolStripItem

#Region "Eventhandlers"

    ''' <summary>
    ''' Drives automatic mode: each Tick adds 1 to Value. Its Interval is exposed as RotationSpeed.
    ''' </summary>
    Private myTimer As New Timer
#End Region

#Region "Local Variables"

    Private gl_Maximum As Integer = 100
    Private gl_Minimum As Integer = 0
    Private gl_Value As Integer = 0
    ' Fields are initialized in order, so these come after the ones they copy.
    Private oldMax As Integer = Maximum
    ''' <summary>
    ''' oldMax, oldMin and oldValue hold the user's range while automatic mode replaces it, and they
    ''' are restored when the mode ends.
    ''' </summary>
    Private oldMin As Integer = Minimum
    Private oldValue As Integer = Value
    Private gl_BallSize As Integer = 5
    Private gl_Elements As Integer = 7
    Private gl_Endless As Boolean
    Private gl_MiddleCircleSize As Integer = 12
    Private gl_Style As Style = Style.Dots
    Private gl_ShowPercentage As Boolean = False
    ''' <summary>
    ''' The field initializer reads ForeColor before the constructor calls Init, so the text colour
    ''' does not pick up the green that Init assigns.
    ''' </summary>
    Private gl_FontColor As Color = ForeColor

#End Region

#Region "Eigene Events"

    Public Event ValueChanged(ByVal sender As Object, ByVal e As EventArgs)

    Public Event AutomaticChanged(ByVal sender As Object, ByVal e As EventArgs)

    Public Event MiddleCircleSizeChanged(ByVal sender As Object, ByVal e As EventArgs)

    Public Event ShowPercentageChanged(ByVal sender As Object, ByVal e As EventArgs)

#End Region

#Region "Properties"

    Public ReadOnly Property Progress() As Integer
        Get
            Return CalcPercentage()
        End Get
    End Property

    Public Property Maximum() As Integer
        Get
            Return gl_Maximum
        End Get
        Set(ByVal value As Integer)
            gl_Maximum = value
        End Set
    End Property

    Public Property Minimum() As Integer
        Get
            Return gl_Minimum
        End Get
        Set(ByVal value As Integer)
            gl_Minimum = value
        End Set
    End Property

    Public Property Value() As Integer
        Get
            Return gl_Value
        End Get
        Set(ByVal value As Integer)
            ' Above Maximum, Value wraps to Minimum. In automatic mode it wraps on reaching
            ' Maximum too, which makes the timer loop 0 to Elements - 1.
            If value > Maximum OrElse (value = Maximum AndAlso Automatic) Then
                value = Minimum
            End If
            gl_Value = value
            ' The event is raised even when the stored value does not change, so every assignment
            ' repaints the item.
            RaiseEvent ValueChanged(Me, New EventArgs)
        End Set
    End Property
    <DefaultValue(5)> _
    Public Property BallSize() As Integer
        Get
            Return gl_BallSize
        End Get
        Set(ByVal value As Integer)
            If value < 1 Then
                ' Elements is the divisor in the alpha step and the angle step. Values below 1 are
                ' refused with an OverflowException that wraps a DivideByZeroException.
                Throw (New OverflowException("Elementanzahl zu klein.", New DivideByZeroException("Es wurde versucht durch 0 zu teilen.")))
            End If
            gl_BallSize = value
            RaiseEvent ValueChanged(Me, New EventArgs)
        End Set
    End Property
    <DefaultValue(7)> _
    Public Property Elements() As Integer
        Get
            Return gl_Elements
        End Get
        Set(ByVal value As Integer)
            If value < 1 Then
                Throw (New OverflowException("Elementanzahl zu klein.", New DivideByZeroException("Es wurde versucht durch 0 zu teilen.")))
            End If
            gl_Elements = value
            RaiseEvent ValueChanged(Me, New EventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Setting this writes the shared flag without raising AutomaticChanged, so the timer and the
    ''' range stay as they are.
    ''' </summary>
    Public Property Endless() As Boolean
        Get
            Return gl_Endless
        End Get
        Set(ByVal value As Boolean)
            gl_Endless = value
        End Set
    End Property

    Public Property MiddleCircleSize() As Integer
        Get
            Return gl_MiddleCircleSize
        End Get
        Set(ByVal value As Integer)
            gl_MiddleCircleSize = value
            RaiseEvent MiddleCircleSizeChanged(Me, New EventArgs)
        End Set
    End Property
    <DefaultValue(Style.Dots)> _
    Public Property Style() As Style
        Get
            Return gl_Style
        End Get
        Set(ByVal value As Style)
            ' No event is raised here, so a new style shows only after the next invalidation.
            gl_Style = value
        End Set
    End Property
    <DefaultValue(True)> _
    Private Property Automatic() As Boolean
        Get
            Return gl_Endless
        End Get
        Set(ByVal value As Boolean)
            gl_Endless = value
            RaiseEvent AutomaticChanged(Me, New EventArgs)
        End Set
    End Property

    Public ReadOnly Property IsGoing() As Boolean
        Get
            Return gl_Endless
        End Get
    End Property
    <DefaultValue(100)> _
    Public Property RotationSpeed() As Integer
        Get
            Return myTimer.Interval
        End Get
        Set(ByVal value As Integer)
            myTimer.Interval = value
        End Set
    End Property
    <DefaultValue(False)> _
    Public Property ShowPercentage() As Boolean
        Get
            Return gl_ShowPercentage
        End Get
        Set(ByVal value As Boolean)
            gl_ShowPercentage = value
            RaiseEvent ShowPercentageChanged(Me, New EventArgs)
        End Set
    End Property
    <DefaultValue(GetType(Color), "ControlText")> _
    Public Property FontColor() As Color
        Get
            Return gl_FontColor
        End Get
        Set(ByVal value As Color)
            ' No event is raised, so the new colour appears at the next repaint.
            gl_FontColor = value
        End Set
    End Property

#End Region

#Region "Eigene Methods"

    Protected Overrides Sub OnPaint(ByVal pe As PaintEventArgs)
        ' The ring is painted first, so the percentage text lands on top of it.
        PaintNew(pe)
        If Enabled AndAlso ShowPercentage Then
            ' Centres the text on the item, shifted 2 pixels right and down. Integer
            ' division truncates.
            Dim myBrush As New SolidBrush(FontColor)
            pe.Graphics.DrawString(String.Concat(Progress.ToString(), "%"), Font, myBrush, (Width \ 2 + 2) - CInt(pe.Graphics.MeasureString(String.Concat(Progress.ToString(), "%"), Font).Width) \ 2, (Height \ 2 + 2) - CInt(pe.Graphics.MeasureString(String.Concat(Progress.ToString(), "%"), Font).Height) \ 2)
            myBrush.Dispose()
        End If

    End Sub

    Private Sub PaintNew(ByVal pe As PaintEventArgs)
        'Graphics auslesen und GlättungsFlag setzen
        Dim myG As Graphics = pe.Graphics
        myG.SmoothingMode = Drawing2D.SmoothingMode.HighQuality

        'Elipsenmittelpunkt, Radius und andere nützliche Dinge berechnen -------------------------------------------------------------------------------
        Dim CalcRect As New Rectangle(0, 0, Width, Height)

        If Style = ControlProject.Style.Dots Then
            ' Each ball is drawn with its top-left corner on a ring point. Shrinking the area by
            ' BallSize + 1 keeps the whole ball inside the item.
            CalcRect.Width -= (BallSize + 1)
            CalcRect.Height -= (BallSize + 1)
        End If
        'Number Of Balls speichern -------------------------------------------------------------------------------
        Dim myList() As PointF = CalcPoints(gl_Elements, BallSize, CalcRect)
        Dim ctr As Integer = 0

        Dim Alpha As Integer
        Dim nowPoint As PointF
        ' Number of elements to highlight, scaled from the current percentage.
        Dim litCount As Integer = WhichOne()

        For Each nowPoint In myList
            If Enabled Then
                If Automatic Then
                    ' A brightness gradient that shifts one step per tick. With Elements 7 and
                    ' Value 3, the percentage is 43 and litCount is 3, so the step is 36 and ctr 0
                    ' to 4 gives 108 to 252. Then ctr 5 gives 288 - 255 = 33, and ctr 6 gives 69.
                    Alpha = (ctr + litCount) * (255 \ Elements)
                    If Alpha > 255 Then Alpha -= 255
                Else
                    ' Manual mode lights the last litCount elements fully and dims the rest. With
                    ' Elements 7 and 43 percent, ctr 4, 5 and 6 get 255.
                    If ctr >= (Elements - litCount) Then
                        Alpha = 255
                    Else
                        Alpha = 40
                    End If
                End If
            Else
                Alpha = 40
            End If
            ' A negative alpha, as when Value is below Minimum, is mirrored. Anything above 255 is
            ' capped, because Color.FromArgb only accepts 0 to 255.
            If Alpha < 0 Then
                Alpha = Alpha * -1
            ElseIf Alpha > 255 Then
                Alpha = 255
            End If
            Select Case Style
                Case ControlProject.Style.Dots
                    DrawPoint(myG, Alpha, nowPoint, CalcRect, BallSize)
                Case ControlProject.Style.Lines
                    DrawLines(myG, Alpha, nowPoint, CalcRect, BallSize)
            End Select
            ctr += 1

        Next nowPoint

    End Sub

    Private Sub DrawPoint(ByRef myG As Graphics, ByVal Alpha As Integer, ByVal myPoint As PointF, ByVal CalcRect As Rectangle, ByVal BallSize As Integer)
        Dim myBrush As Brush = New SolidBrush(Color.FromArgb(Alpha, ForeColor))
        ' Ring points are relative to the centre, so half the area is added to place each ball.
        myG.FillEllipse(myBrush, myPoint.X + CInt(CalcRect.Width / 2), myPoint.Y + CInt(CalcRect.Height / 2), CSng(BallSize), CSng(BallSize))
        myBrush.Dispose()
    End Sub

    Private Sub DrawLines(ByRef myG As Graphics, ByVal Alpha As Integer, ByVal myPoint As PointF, ByVal CalcRect As Rectangle, ByVal BallSize As Integer)
        Dim myPen As New Pen(Color.FromArgb(Alpha, ForeColor), BallSize)
        myG.DrawLine(myPen, New PointF(CSng(CalcRect.Width / 2), CSng(CalcRect.Height / 2)), New PointF(myPoint.X + CInt(CalcRect.Width / 2), myPoint.Y + CInt(CalcRect.Height / 2)))
        myPen.Dispose()
        ' After each spoke, a hub of MiddleCircleSize is filled with BackColor over the centre.
        ' The spokes then appear to start at the hub's edge.
        Dim myRect As New Rectangle(CInt(CalcRect.Width / 2) - MiddleCircleSize \ 2, CInt(CalcRect.Height / 2) - MiddleCircleSize \ 2, MiddleCircleSize, MiddleCircleSize)
        Dim myBrush As New SolidBrush(BackColor)
        myG.FillEllipse(myBrush, myRect)
        myBrush.Dispose()
    End Sub


    Private Function CalcPercentage() As Integer

        ' With Minimum 0, Maximum 100 and Value 37 this returns 37. If Maximum equals Minimum
        ' and Value is not Minimum, the division gives infinity and CInt throws
        ' OverflowException.
        Dim range As Integer = (-1 * Minimum) + Maximum

        If Value <> Minimum Then
            ' Rounds the share of the range to a whole percent. CInt rounds halves to even.
            Return CInt((Value - Minimum) / range * 100)
        Else
            Return 0
        End If
    End Function

    Private Function WhichOne() As Integer
        ' With Elements 7 and 43 percent, 7 * 0.43 = 3.01, which rounds to 3.
        Return CInt(Elements * (CalcPercentage() / 100))
    End Function

    ''' <summary>
    ''' Calculate the locations of the balls.
    ''' </summary>
    ''' <param name="Amount">Amount of balls</param>
    ''' <param name="DrawRect">Area of the item</param>
    ''' <returns>List of Locations</returns>
    Private Function CalcPoints(ByVal Amount As Integer, ByVal BallSize As Integer, ByVal DrawRect As Rectangle) As PointF()
        Dim array(Amount - 1) As PointF
        For i As Integer = 0 To Amount - 1
            ' The angle works out to 360 minus i times 2π/Amount, in radians. The points are
            ' therefore evenly spaced and go the other way round, starting from a fixed offset.
            ' Cosine and sine are scaled by half the width and half the height, so a non-square
            ' area gives an ellipse.
            array(i).X = CSng(DrawRect.Width / 2 * Math.Cos(360 - i * (360 / Amount) * (Math.PI / 180)))
            array(i).Y = CSng(DrawRect.Height / 2 * Math.Sin(360 - i * (360 / Amount) * (Math.PI / 180)))
        Next
        Return array
    End Function

    Public Sub Init()
        ' Squares the item and gives it a blank bitmap with an image display style, so the item is
        ' laid out as an image.
        Height = Width
        Image = New Bitmap(Width, Height)
        DisplayStyle = ToolStripItemDisplayStyle.Image
        ForeColor = Color.Green
    End Sub

    Protected Overrides ReadOnly Property DefaultSize() As Size
        Get
            Return New Size(16, 16)
        End Get
    End Property

    Private Sub My_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.ValueChanged
        ' Repaints after any change to Value, BallSize or Elements.
        Invalidate()
    End Sub

    Private Sub Me_myTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        Value += 1
    End Sub

    Private Sub Me_AutomaticChanged(ByVal sender As Object, ByVal e As EventArgs)
        If gl_Endless Then
            ' The user's range is saved before it is overwritten. Maximum is set to Elements
            ' before Value, so the ticks run 0 to Elements - 1 and then wrap.
            oldMax = Maximum
            oldMin = Minimum
            oldValue = Value

            Maximum = Elements
            Minimum = 0
            Value = 0
        Else
            ' Maximum and Minimum are restored before Value, so Value's wrap check uses the
            ' restored range. Automatic is already false by then, so Value is not wrapped when it
            ' equals Maximum.
            Maximum = oldMax
            Minimum = oldMin
            Value = oldValue
        End If

        If gl_Endless Then
            myTimer.Start()
        Else
            myTimer.Stop()
        End If
    End Sub

    Private Sub Me_OnEnabledChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.EnabledChanged
        ' Pauses and resumes the timer with Enabled, but only in automatic mode.
        If Not Enabled And Automatic Then
            myTimer.Stop()
        ElseIf Enabled And Automatic Then
            myTimer.Start()
        End If
    End Sub

    Private Sub OnMiddleCircleSizeChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.MiddleCircleSizeChanged
        Invalidate()
    End Sub

    Private Sub OnShowPercentageChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.ShowPercentageChanged
        Invalidate()
    End Sub

    Public Sub StartGoing()
        Automatic = True
    End Sub

    Public Sub StopGoing()
        Automatic = False
    End Sub

#End Region


    Public Sub New()
        Init()
        AddHandler myTimer.Tick, AddressOf Me_myTimer_Tick
        ' Wired here rather than with Handles, so that Me_AutomaticChanged runs whenever Automatic
        ' is set.
        AddHandler AutomaticChanged, AddressOf Me_AutomaticChanged

    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ' The timer is disposed only on an explicit Dispose, and then the base item is
            ' released.
            myTimer.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class

#End Region
