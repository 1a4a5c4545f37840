Option Strict Off
Option Explicit On
Imports System.ComponentModel
Namespace ZALBEREX
Public Class FBB

    ''' <summary>
    ''' Each member takes the matching ToolTipIcon value, so a cast between the two enums keeps its
    ''' meaning.
    ''' </summary>
    Public Enum TTIcon
        TTNone = ToolTipIcon.None
        TTInfo = ToolTipIcon.Info
        TTWarning = ToolTipIcon.Warning
        TTError = ToolTipIcon.Error
    End Enum
    
    Private m_bar() As PictureBox
    Private m_Value() As Integer
    Private m_ToolTip() As System.Windows.Forms.ToolTip
    Private m_BorderStyle As BorderStyle
    Private m_borderColor As Color

    Private m_NumBars As Integer = 1

    Public Sub New()
        MyBase.New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        NumBars = 1
        ' This must come after NumBars is set. The BarValue setter reads the bounds of m_Value,
        ' which stays Nothing until Makebars has run.
        BarValue(0) = 1
        Makebars()
        setCaptionSize()
        labCaption.Font = Me.Font
        labCaption.Text = ""
        labCaption.BackColor = Color.Transparent
        BorderStyle = BorderStyle.None
        BorderColor = SystemColors.GradientInactiveCaption
        Me.Visible = True
        Me.Invalidate()
    End Sub

    Private Sub Makebars()
        If m_bar Is Nothing Then
            AddNewBar()
        End If
        ' After the call above, m_bar always has at least one element. Growing appends new bars.
        ' Shrinking disposes the dropped bars and tooltips, then keeps only the first m_NumBars
        ' entries of all three arrays. Either way the widths are then recomputed for the current
        ' size and the control repaints.
        If m_bar.Length < m_NumBars Then
            For k As Integer = m_bar.Length To m_NumBars - 1
                AddNewBar()
            Next
        Else
            For k As Integer = m_NumBars To m_bar.Length - 1
                m_bar(k).Dispose()
                m_ToolTip(k).Dispose()
            Next
            ReDim Preserve m_bar(m_NumBars - 1)
            ReDim Preserve m_Value(m_NumBars - 1)
            ReDim Preserve m_ToolTip(m_NumBars - 1)
        End If
        AdjustWidths()
        Me.Invalidate()
    End Sub

    Private Sub AddNewBar()
        Dim n As Integer
        n = 0
        ' n is the new length, and the new bar sits at index n - 1.
        If m_bar Is Nothing Then n = 1 Else n = m_bar.Length + 1
        ReDim Preserve m_bar(n - 1)
        ReDim Preserve m_Value(n - 1)
        ReDim Preserve m_ToolTip(n - 1)
        ' Create a picture box that looks like a control
        m_bar(n - 1) = New PictureBox
        m_bar(n - 1).BackColor = SystemColors.Control
        ' Set the default value
        m_Value(n - 1) = 1
        ' Move the picturebox within the boundary of the control and calculate the length of each bar
        m_bar(n - 1).Top = 1
        ' The new bar has value 1, so widths are recomputed to include it.
        AdjustWidths()
        ' The picture boxes stay hidden. Their bounds only tell FBB_Paint where to fill each bar's
        ' color on the control itself, and the tooltips go on the control, which the user hovers.
        m_bar(n - 1).Visible = False
        m_bar(n - 1).Parent = Me

        m_ToolTip(n - 1) = New System.Windows.Forms.ToolTip
        m_ToolTip(n - 1).ToolTipIcon = ToolTipIcon.Info
        m_ToolTip(n - 1).IsBalloon = True
        m_ToolTip(n - 1).ToolTipTitle = "Balance Bar"
        ' The default text numbers bars from 1, while idx counts from 0.
        m_ToolTip(n - 1).SetToolTip(Me, "Bar " & CStr(n))
        m_ToolTip(n - 1).UseFading = True
        m_ToolTip(n - 1).UseAnimation = False
        m_ToolTip(n - 1).ShowAlways = False
        m_ToolTip(n - 1).ReshowDelay = 100
        m_ToolTip(n - 1).InitialDelay = 1000
        m_ToolTip(n - 1).AutoPopDelay = 60000

    End Sub

    Private Sub AdjustWidths()
        ' Set the width of each bar to indicate its share of the value
        Dim Left As Integer = 1
        Dim TotVal As Integer = 0
        Dim z As Integer
        Dim pv() As Integer

        ' This works on a copy so the zero-total fallback below never changes the stored values.
        ReDim pv(UBound(m_Value))                                               ' Create a shadow array containing the bar values
        For z = 0 To UBound(pv)
            pv(z) = m_Value(z)
            TotVal = TotVal + pv(z)
        Next z
        ' If every value is zero, bar 0 is treated as 1. This avoids dividing by zero and makes
        ' bar 0 fill the whole width.
        If TotVal = 0 Then
            pv(0) = 1
            TotVal = 1
        End If
        ' The two pixels taken off leave a one-pixel margin on each side. For example, Width 194
        ' with values 1,2,1 gives 192 / 4 = 48 pixels per point.
        Dim PixelsPerPoint As Double = (Me.Width - 2) / TotVal                  ' Calculate how many pixels each percentage point represents
        ' Bars after the last positive value get no width, so FBB_Paint draws nothing for them. z
        ' is never below 0 here, because the total is positive.
        For z = UBound(pv) To 0 Step -1                                         ' Find the last element with a not-null value and use it for calculating the end of the ownerdraw bar
            If pv(z) > 0 Then Exit For
        Next z
        For k As Integer = 0 To z - 1
            m_bar(k).Left = Left
            m_bar(k).Width = Int(pv(k) * PixelsPerPoint)                    'The ownerdraw bars width is calculted by multiplying his percentage value in points 
            Left = Left + m_bar(k).Width                                    'by the number of pixels for each point
            m_bar(k).Height = Me.Height - 2
            m_bar(k).Invalidate()
        Next k
        m_bar(z).Left = Left
        ' The last bar takes whatever pixels remain after truncation. For example, Width 100 with
        ' values 1,1,1: 98 / 3 = 32.67, so the first two bars get 32 each and the last gets 100 -
        ' 1 - 65 = 34.
        m_bar(z).Width = Me.Width - 1 - Left                                 'Make sure the last visible bar reach exactely to the end of the control client area
        Left = Left + m_bar(z).Width
        m_bar(z).Height = Me.Height - 2
        m_bar(z).Invalidate()
        For k As Integer = z + 1 To UBound(pv)
            m_bar(k).Width = 0
        Next k
    End Sub

    Private Sub setCaptionSize()
        labCaption.Parent = Me
        labCaption.Left = 0
        labCaption.Top = 0
        labCaption.TextAlign = ContentAlignment.MiddleCenter
        labCaption.Width = Me.ClientSize.Width
        labCaption.Height = Me.Height
        labCaption.BackColor = Color.Transparent
        ' The label stays hidden. The caption is drawn in FBB_Paint instead.
        labCaption.Visible = False
    End Sub

    'tooltip background color
    Default Public Property TooltipBackColor(ByVal idx As Integer) As Color
        Get
            ' An index outside the tooltip array returns the control's BackColor.
            If idx >= 0 And idx < m_ToolTip.Length Then TooltipBackColor = m_ToolTip(idx).BackColor Else TooltipBackColor = Me.BackColor
        End Get
        Set(ByVal Value As Color)
            If idx >= m_bar.GetLowerBound(0) And idx <= m_bar.GetUpperBound(0) Then
                m_ToolTip(idx).BackColor = Value
            End If
        End Set
    End Property

    ' control/bar background color
    Public Property BarBackColor(ByVal idx As Integer) As Color
        Get
            ' The getter has no range check, unlike the setter.
            BarBackColor = m_bar(idx).BackColor
        End Get
        Set(ByVal Value As Color)
            If idx >= m_bar.GetLowerBound(0) And idx <= m_bar.GetUpperBound(0) Then
                m_bar(idx).BackColor = Value
                Me.Invalidate()
            End If
        End Set
    End Property

    Public Property [BarValue](ByVal idx As Integer) As Integer
        Get
            [BarValue] = m_Value(idx)
        End Get
        Set(ByVal Value As Integer)
            If idx >= m_Value.GetLowerBound(0) And idx <= m_Value.GetUpperBound(0) Then
                m_Value(idx) = [Value]
                AdjustWidths()
                Me.Invalidate()
            End If
        End Set
    End Property

    Public Property NumBars() As Integer
        Get
            NumBars = m_NumBars
        End Get
        Set(ByVal Value As Integer)
            m_NumBars = Value
            Makebars()
        End Set
    End Property

    Public Property BarToolTipText(ByVal idx As Integer) As String
        Get
            If idx >= m_bar.GetLowerBound(0) And idx <= m_bar.GetUpperBound(0) Then
                BarToolTipText = m_ToolTip(idx).GetToolTip(Me)
            Else
                BarToolTipText = ""
            End If
        End Get
        Set(ByVal Value As String)

            If idx >= m_bar.GetLowerBound(0) And idx <= m_bar.GetUpperBound(0) Then
                m_ToolTip(idx).SetToolTip(Me, Value)
            End If

        End Set
    End Property

    ''' <summary>
    ''' In the getter, -1 reads bar 0. In the setter, -1 applies the title to every bar.
    ''' </summary>
    Public Property BarToolTipTitle(Optional ByVal idx As Integer = -1) As String
        Get
            If idx = -1 Then idx = 0
            If idx >= m_bar.GetLowerBound(0) And idx <= m_bar.GetUpperBound(0) Then
                BarToolTipTitle = m_ToolTip(idx).ToolTipTitle
            Else
                BarToolTipTitle = ""
            End If
        End Get
        Set(ByVal Value As String)
            If idx > -1 Then
                If idx >= m_bar.GetLowerBound(0) And idx <= m_bar.GetUpperBound(0) Then
                    m_ToolTip(idx).ToolTipTitle = Value
                End If
            Else
                For k As Integer = 0 To m_ToolTip.Length - 1
                    m_ToolTip(k).ToolTipTitle = Value
                Next
            End If
        End Set
    End Property

    Public Property BarText() As String
        Get
            BarText = labCaption.Text
        End Get
        Set(ByVal Value As String)
            For k As Integer = 0 To m_NumBars - 1
                m_bar(k).Invalidate()
            Next
            labCaption.Text = Value
            setCaptionSize()
            Me.Invalidate()
        End Set
    End Property

    Public Property BorderStyle() As BorderStyle
        Get
            BorderStyle = m_BorderStyle
        End Get
        Set(ByVal Value As BorderStyle)
            m_BorderStyle = Value
            ' FixedSingle is not passed to the base class. FBB_Paint draws it instead, by filling
            ' the whole control with BorderColor. The bars then cover everything except their
            ' one-pixel margin.
            If m_BorderStyle <> BorderStyle.FixedSingle Then MyBase.BorderStyle = m_BorderStyle
        End Set
    End Property

    Public Property BorderColor() As Color
        Get
            BorderColor = m_borderColor
        End Get
        Set(ByVal Value As Color)
            m_borderColor = Value
        End Set
    End Property

    Private Sub FBB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Dim i As Integer
        Dim strFont As Font

        Dim strFormat As StringFormat

        Dim solbrush As SolidBrush = Nothing
        Dim fillRect As System.Drawing.Rectangle = Nothing

        If Me.BorderStyle = Windows.Forms.BorderStyle.FixedSingle Then

            solbrush = New SolidBrush(Me.m_borderColor)
            fillRect = New Rectangle(0, 0, Me.Width, Me.Height)
            e.Graphics.FillRectangle(solbrush, fillRect)
            solbrush.Dispose()

        End If

        ' draw the bars with background color
        For i = 0 To m_NumBars - 1
            'create brush for Bar background
            solbrush = New SolidBrush(m_bar(i).BackColor)
            fillRect = New Rectangle(m_bar(i).Left, m_bar(i).Top, m_bar(i).Width, m_bar(i).Height)
            'fill rectangle to create background color
            e.Graphics.FillRectangle(solbrush, fillRect)
            'relaese bar background brush
            solbrush.Dispose()

        Next i

        ' The caption is drawn in this fixed font, whatever the control's Font or the label's font
        ' is.
        strFont = New Font(FontFamily.GenericSansSerif, 9)

        strFormat = New StringFormat(StringFormatFlags.NoClip)
        strFormat.Alignment = StringAlignment.Center

        Dim captionRC As RectangleF = New RectangleF(Me.ClientRectangle.Left, Me.ClientRectangle.Top, Me.ClientRectangle.Width, Me.ClientRectangle.Height)

        solbrush = New SolidBrush(Me.ForeColor)
        ' write caption if it is not empty
        Try
            ' Any exception from drawing is ignored, so the brush and font below are still
            ' disposed.
            e.Graphics.DrawString(Me.labCaption.Text, strFont, solbrush, captionRC, strFormat)
        Catch ex As Exception
        End Try
        'relaese caption brush
        solbrush.Dispose()
        'release allocated resources
        strFormat.Dispose()
        strFont.Dispose()

    End Sub
    Private Sub FBB_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        Makebars()
        setCaptionSize()
    End Sub

    ' Every bar's tooltip is on the control, so only the one of the bar under the pointer is active.
    Private Sub FBB_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        For k As Integer = 0 To m_bar.Length - 1
            m_ToolTip(k).Active = m_bar(k).Bounds.Contains(e.Location)
        Next
    End Sub

    Private Sub labCaption_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles labCaption.Paint

    End Sub
End Class
End Namespace
