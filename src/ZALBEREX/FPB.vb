' Draws a horizontal bar whose filled share shows where Value sits between MainMin and MainMax,
' with an optional row of smaller bars of the same class along its lower half. The bar is painted
' onto the inner mainset control, and labCaption lies over it as a transparent text layer that
' also carries the tooltip. Setters store their state, then call setMainBar, setCaptionSize or
' Invalidate so that layout and painting catch up. setMainBar does nothing until the constructor
' has passed InitializeComponent. Sub-bars are child FPB instances kept in m_SubBars and built by
' makeSubBars once MultiBar is on; the indexed SubBar properties pass reads and writes through to
' them by 1-based index.
Option Explicit On
Option Strict On

Namespace ZALBEREX
Public Class FPB

#Region " variables "
    ''' <summary>
    ''' Kept between MainMin and MainMax by the Value setter; mainset_Paint turns it into the
    ''' horizontal split point.
    ''' </summary>
    Private m_Value As Integer
    Private m_MainMin As Integer
    Private m_MainMax As Integer
    Private m_ToolTipText As String
    Private m_ToolTipTitle As String
    ''' <summary>
    ''' Border of the inner mainset, since the constructor gives the control itself no border;
    ''' makeSubBars also hands it to each new sub-bar as that child's outer border.
    ''' </summary>
    Private m_innerBorderStyle As BorderStyle = BorderStyle.None
    Private m_SubBarsQty As Integer = 0
    ''' <summary>
    ''' Fill left of the split point. The constructor also copies it into mainset.BackColor, so the
    ''' one-pixel divider starts out the same colour as the fill.
    ''' </summary>
    Private m_BarForeColor As Color = SystemColors.Highlight
    ''' <summary>
    ''' Fill right of the split point, the part of the range not yet reached.
    ''' </summary>
    Private m_BarBackColor As Color = SystemColors.Control
    ''' <summary>
    ''' Sub-bars live in slots 1 to m_SubBarsQty and slot 0 is never filled, so the array length is
    ''' always m_SubBarsQty + 1 once built. It starts with slot 0 alone, and the sub-bar properties
    ''' take only indexes above slot 0.
    ''' </summary>
    Private m_SubBars(0) As FPB
    ''' <summary>
    ''' Set to True only on the children that makeSubBars creates; setMainBar then drops the top
    ''' margin so a sub-bar sits flush against its parent's main bar.
    ''' </summary>
    Private m_SubBar As Boolean = False
    Private m_MultiBar As Boolean = False
    ''' <summary>
    ''' Stays False while InitializeComponent runs, so any Resize raised by designer code leaves the
    ''' layout alone instead of measuring half-built controls.
    ''' </summary>
    Private m_initalised As Boolean = False
#End Region

#Region " constructor "
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call.
        Me.m_initalised = True

        m_Value = 0
        m_MainMin = 0
        m_MainMax = 100

        ' The outer control draws no border of its own; any visible border belongs to mainset
        ' through InnerBorderStyle.
        MyBase.BorderStyle = BorderStyle.None
        mainset.BorderStyle = Me.m_innerBorderStyle
        mainset.BackColor = Me.m_BarForeColor
        setMainBar()

        ' MultiBar is still False here, so makeSubBars returns at once and the main bar takes the
        ' full height.
        makeSubBars()
        setCaptionSize()

        Me.ttFBP.SetToolTip(labCaption, "")
        Me.Visible = True

    End Sub
#End Region

#Region " private methods "
    ''' <summary>
    ''' Brings m_SubBars into line with m_SubBarsQty: extra children are disposed, the array is
    ''' resized with Preserve so existing children survive, missing slots get new children, and
    ''' every slot is then placed in the lower half. It does nothing while MultiBar is off.
    ''' </summary>
    Private Sub makeSubBars()
        If Not Me.m_MultiBar Then Return

        Dim i As Integer

        'first remove any unwanted subbars
        If Me.m_SubBars IsNot Nothing Then
            ' An unchanged count returns before the layout loop, so existing children keep their
            ' positions until the next Resize.
            If Me.m_SubBarsQty = Me.m_SubBars.Length - 1 Then
                Return

            ElseIf Me.m_SubBarsQty < Me.m_SubBars.Length - 1 Then

                ' Slots above the new count are disposed before the ReDim below drops them from
                ' the array.
                For i = Me.m_SubBarsQty + 1 To Me.m_SubBars.Length - 1
                    Me.m_SubBars(i).Dispose()
                Next i
            End If
        End If

        'now resize to required number of subbars
        ReDim Preserve Me.m_SubBars(0 To Me.m_SubBarsQty)

        'lastly add & adjust required number of subbars
        If Not (Me.m_SubBarsQty > 0) Then
            Return
        End If

        ' Example: client width 300 and 3 sub-bars give a share of 100. Bars 1 and 2 start at 0
        ' and 100 with width 102, overlapping their right neighbour by 2 pixels. Bar 3 starts at
        ' 200 and takes the remaining 100.
        For i = 1 To Me.m_SubBarsQty
            ' Only empty slots get a new child, so colours and values already set on an existing
            ' sub-bar survive a change of count.
            If Me.m_SubBars(i) Is Nothing Then
                Me.m_SubBars(i) = New FPB
                Me.m_SubBars(i).BarBackColor = Me.m_BarBackColor
                Me.m_SubBars(i).BarForeColor = Me.m_BarForeColor
                Me.m_SubBars(i).MultiBar = False
                Me.m_SubBars(i).BorderStyle = Me.m_innerBorderStyle
                Me.m_SubBars(i).InnerBorderStyle = BorderStyle.None
                Me.m_SubBars(i).Visible = True
                ' MainMax is set before MainMin because each setter refuses a value that would not
                ' keep MainMin below MainMax.
                Me.m_SubBars(i).MainMax = Me.MainMax
                Me.m_SubBars(i).MainMin = Me.MainMin
                ' Adding the child to Controls makes it draw inside this control and get moved
                ' with it.
                Me.Controls.Add(Me.m_SubBars(i))
            End If

            Me.m_SubBars(i).SubBar = True
            ' Starts one pixel below the halfway line, just under the main bar, whose height
            ' setMainBar sets to half plus one.
            Me.m_SubBars(i).Top = CInt((Me.ClientSize.Height / 2) + 1)
            Me.m_SubBars(i).Height = Me.ClientSize.Height - Me.m_SubBars(i).Top
            Me.m_SubBars(i).Left = CInt(Me.ClientSize.Width / Me.m_SubBarsQty * (i - 1))
            If (i < Me.m_SubBarsQty) Then
                Me.m_SubBars(i).Width = CInt((Me.ClientSize.Width / Me.m_SubBarsQty) + 2)
            Else
                Me.m_SubBars(i).Width = Me.ClientSize.Width - Me.m_SubBars(i).Left
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sizes mainset to leave a one-pixel gap at each side. It takes the full height, or the top
    ''' half plus one when MultiBar is on, then trims the edges that the control's role needs.
    ''' Example: client height 40 with MultiBar on gives 21; a main bar then sits at Top 1 with
    ''' height 19, while a sub-bar sits at Top 0 with height 20.
    ''' </summary>
    Private Sub setMainBar()
        If Not Me.m_initalised Then Return

        Me.mainset.Left = 1
        Me.mainset.Width = Me.ClientSize.Width - 2

        If Me.m_MultiBar Then
            Me.mainset.Height = CInt((Me.ClientSize.Height / 2) + 1)
        Else
            Me.mainset.Height = Me.ClientSize.Height
        End If

        If Not Me.m_SubBar Then
            Me.mainset.Top = 1
            Me.mainset.Height -= 2
        Else
            Me.mainset.Top = 0
            Me.mainset.Height -= 1
        End If

        ' Invalidate is what makes mainset_Paint redraw the split after a Value or range change.
        Me.mainset.Invalidate()
    End Sub

    ''' <summary>
    ''' Moves the caption onto mainset and stretches it over the bar. Its transparent background
    ''' lets the painted bar show behind the text.
    ''' </summary>
    Private Sub setCaptionSize()
        labCaption.Parent = Me.mainset
        labCaption.Left = 0
        labCaption.Top = 0
        labCaption.Width = Me.ClientSize.Width
        labCaption.Height = mainset.Height
        labCaption.BackColor = Color.Transparent
    End Sub

    ''' <summary>
    ''' Re-lays out the main bar and the existing sub-bars after the control changes size.
    ''' </summary>
    Private Sub FPB_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        If Me.m_initalised Then
            setMainBar()

            If (Me.m_SubBars IsNot Nothing) Then
                Dim i As Integer
                ' While MultiBar is off the count may be ahead of the array, which makeSubBars only
                ' catches up once MultiBar is on again.
                For i = 1 To Math.Min(Me.m_SubBarsQty, Me.m_SubBars.GetUpperBound(0))
                    ' Here the sub-bars start exactly at half height, and CInt rounds halves to
                    ' even. Example: client height 41 gives Top 20 (20.5 rounds down) and Height
                    ' 20 (19.5 rounds up).
                    Me.m_SubBars(i).Top = CInt((Me.ClientSize.Height / 2))
                    Me.m_SubBars(i).Height = CInt(((Me.ClientSize.Height / 2) - 1))
                    Me.m_SubBars(i).Left = CInt(((Me.ClientSize.Width / Me.m_SubBarsQty) * (i - 1)))
                    If (i < Me.m_SubBarsQty) Then
                        Me.m_SubBars(i).Width = CInt(((Me.ClientSize.Width / Me.m_SubBarsQty) + 2))
                    Else
                        Me.m_SubBars(i).Width = Me.ClientSize.Width - Me.m_SubBars(i).Left
                    End If
                Next
            End If
        End If

        ' The caption is resized even before initialisation, because setCaptionSize does not
        ' depend on m_initalised.
        setCaptionSize()
    End Sub
#End Region

#Region " public properties"
    ''' <summary>
    ''' Default property, so fpb(2) = colour sets the BackColor of sub-bar 2 itself; this is not the
    ''' painted bar colour, which SubBarBackColor handles.
    ''' </summary>
    Default Public Property SubBarMainBackColor(ByVal idx As Integer) As Color
        Get
            ' Index 0 and anything past the last built slot fail this test. Getters then return a
            ' fixed fallback and setters do nothing, so these properties never raise for a bad
            ' index.
            If (idx > Me.m_SubBars.GetLowerBound(0)) And (idx <= Me.m_SubBars.GetUpperBound(0)) Then
                Return Me.m_SubBars(idx).BackColor
            Else
                Return SystemColors.Control
            End If
        End Get
        Set(value As Color)
            If (idx > Me.m_SubBars.GetLowerBound(0)) And (idx <= Me.m_SubBars.GetUpperBound(0)) Then
                Me.m_SubBars(idx).BackColor = value
                Me.m_SubBars(idx).Invalidate()
            End If
        End Set
    End Property

    Public Property SubBar() As Boolean
        Get
            Return Me.m_SubBar
        End Get
        Set(ByVal Value As Boolean)
            Me.m_SubBar = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes the range top of one sub-bar. The child's own MainMax setter still refuses
    ''' a value not above that child's MainMin.
    ''' </summary>
    Public Property SubBarMax(ByVal idx As Integer) As Integer
        Get
            If (idx > Me.m_SubBars.GetLowerBound(0)) And (idx <= Me.m_SubBars.GetUpperBound(0)) Then
                Return Me.m_SubBars(idx).MainMax
            Else
                Return 0
            End If
        End Get
        Set(value As Integer)
            If (idx > Me.m_SubBars.GetLowerBound(0)) And (idx <= Me.m_SubBars.GetUpperBound(0)) Then
                If (Me.m_SubBars(idx).MainMax > Me.m_SubBars(idx).MainMin) Then
                    Me.m_SubBars(idx).MainMax = value
                    ' Example: a child with range 0 to 100 and Value 80 gets max 50, so its Value
                    ' drops to 50. Asking for -5 instead leaves max at 100 and Value at 80.
                    If (Me.m_SubBars(idx).Value > Me.m_SubBars(idx).MainMax) Then Me.m_SubBars(idx).Value = Me.m_SubBars(idx).MainMax
                    Me.mainset.Invalidate()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Mirror of SubBarMax for the range bottom: a raised minimum pulls the child's Value up to it.
    ''' </summary>
    Public Property SubBarMin(ByVal idx As Integer) As Integer
        Get
            If (idx > Me.m_SubBars.GetLowerBound(0)) And (idx <= Me.m_SubBars.GetUpperBound(0)) Then
                Return Me.m_SubBars(idx).MainMin
            Else
                Return 0
            End If
        End Get
        Set(value As Integer)
            If (idx > Me.m_SubBars.GetLowerBound(0)) And (idx <= Me.m_SubBars.GetUpperBound(0)) Then
                If (Me.m_SubBars(idx).MainMin < Me.m_SubBars(idx).MainMax) Then
                    Me.m_SubBars(idx).MainMin = value
                    If (Me.m_SubBars(idx).Value < Me.m_SubBars(idx).MainMin) Then Me.m_SubBars(idx).Value = Me.m_SubBars(idx).MainMin
                    Me.mainset.Invalidate()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sets the child's mainset background, which appears as the child's one-pixel divider.
    ''' </summary>
    Public Property SubBarDividerColor(ByVal idx As Integer) As Color
        Get
            If (idx > Me.m_SubBars.GetLowerBound(0)) And (idx <= Me.m_SubBars.GetUpperBound(0)) Then
                Return Me.m_SubBars(idx).BarDividerColor
            Else
                Return SystemColors.Control
            End If
        End Get
        Set(value As Color)
            If (idx > Me.m_SubBars.GetLowerBound(0)) And (idx <= Me.m_SubBars.GetUpperBound(0)) Then
                Me.m_SubBars(idx).BarDividerColor = value
                Me.mainset.Invalidate()
            End If
        End Set
    End Property

    Public Property SubBarTextForeColor(ByVal idx As Integer) As Color
        Get
            If (idx > Me.m_SubBars.GetLowerBound(0)) And (idx <= Me.m_SubBars.GetUpperBound(0)) Then
                Return Me.m_SubBars(idx).BarTextForeColor
            Else
                Return SystemColors.Control
            End If
        End Get
        Set(value As Color)
            If (idx > Me.m_SubBars.GetLowerBound(0)) And (idx <= Me.m_SubBars.GetUpperBound(0)) Then
                Me.m_SubBars(idx).BarTextForeColor = value
            End If
        End Set
    End Property

    Public Property SubBarForeColor(ByVal idx As Integer) As Color
        Get
            If (idx > Me.m_SubBars.GetLowerBound(0)) And (idx <= Me.m_SubBars.GetUpperBound(0)) Then
                Return Me.m_SubBars(idx).BarForeColor
            Else
                Return SystemColors.Control
            End If
        End Get
        Set(value As Color)
            If (idx > Me.m_SubBars.GetLowerBound(0)) And (idx <= Me.m_SubBars.GetUpperBound(0)) Then
                Me.m_SubBars(idx).BarForeColor = value
            End If
        End Set
    End Property

    Public Property SubBarBackColor(ByVal idx As Integer) As Color
        Get
            If (idx > Me.m_SubBars.GetLowerBound(0)) And (idx <= Me.m_SubBars.GetUpperBound(0)) Then
                Return Me.m_SubBars(idx).BarBackColor
            Else
                Return SystemColors.Control
            End If
        End Get
        Set(value As Color)
            If (idx > Me.m_SubBars.GetLowerBound(0)) And (idx <= Me.m_SubBars.GetUpperBound(0)) Then
                Me.m_SubBars(idx).BarBackColor = value
            End If
        End Set
    End Property

    Public Property SubBarText(ByVal idx As Integer) As String
        Get
            If (idx > Me.m_SubBars.GetLowerBound(0)) And (idx <= Me.m_SubBars.GetUpperBound(0)) Then
                Return Me.m_SubBars(idx).BarText
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            If (idx > Me.m_SubBars.GetLowerBound(0)) And (idx <= Me.m_SubBars.GetUpperBound(0)) Then
                Me.m_SubBars(idx).BarText = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' An invalid index returns this control's own tooltip colour instead of a fixed colour.
    ''' </summary>
    Public Property SubBarToolTipBackColor(ByVal idx As Integer) As Color
        Get
            If (idx > Me.m_SubBars.GetLowerBound(0)) And (idx <= Me.m_SubBars.GetUpperBound(0)) Then
                Return Me.m_SubBars(idx).ToolTipBackColor
            Else
                Return Me.ttFBP.BackColor
            End If
        End Get
        Set(value As Color)
            If (idx > Me.m_SubBars.GetLowerBound(0)) And (idx <= Me.m_SubBars.GetUpperBound(0)) Then
                Me.m_SubBars(idx).ToolTipBackColor = value
            End If
        End Set
    End Property

    Public Property SubBarToolTipText(ByVal idx As Integer) As String
        Get
            If (idx > Me.m_SubBars.GetLowerBound(0)) And (idx <= Me.m_SubBars.GetUpperBound(0)) Then
                Return Me.m_SubBars(idx).ToolTipText
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            If (idx > Me.m_SubBars.GetLowerBound(0)) And (idx <= Me.m_SubBars.GetUpperBound(0)) Then
                Me.m_SubBars(idx).ToolTipText = value
            End If
        End Set
    End Property

    Property SubBarToolTipTitle(ByVal idx As Integer) As String
        Get
            If (idx > Me.m_SubBars.GetLowerBound(0)) _
            And (idx <= Me.m_SubBars.GetUpperBound(0)) Then
                Return Me.m_SubBars(idx).ToolTipTitle
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            If (idx > Me.m_SubBars.GetLowerBound(0)) _
            And (idx <= Me.m_SubBars.GetUpperBound(0)) Then
                Me.m_SubBars(idx).ToolTipTitle = value
            End If
        End Set
    End Property

    Public Property SubBarValue(ByVal idx As Integer) As Integer
        Get
            If (idx > Me.m_SubBars.GetLowerBound(0)) And (idx <= Me.m_SubBars.GetUpperBound(0)) Then
                Return Me.m_SubBars(idx).Value
            Else
                Return 0
            End If
        End Get
        Set(value As Integer)
            If (idx > Me.m_SubBars.GetLowerBound(0)) And (idx <= Me.m_SubBars.GetUpperBound(0)) Then
                Me.m_SubBars(idx).Value = value
            End If
        End Set
    End Property

    Public Property BarText() As String
        Get
            Return Me.labCaption.Text
        End Get
        Set(ByVal Value As String)
            Me.labCaption.Text = Value
        End Set
    End Property

    Public Property ToolTipBackColor() As Color
        Get
            Return Me.ttFBP.BackColor
        End Get
        Set(ByVal Value As Color)
            Me.ttFBP.BackColor = Value
        End Set
    End Property

    Public Property ToolTipText() As String
        Get
            Return Me.m_ToolTipText
        End Get
        Set(ByVal ttText As String)
            Me.m_ToolTipText = ttText
            ' The tip is attached to labCaption, which covers the whole bar, so hovering anywhere
            ' over the bar shows it.
            Me.ttFBP.SetToolTip(labCaption, Me.m_ToolTipText)
        End Set
    End Property

    ''' <summary>
    ''' With propogate True, the title is also copied to every built sub-bar. A Nothing value is
    ''' stored as an empty title by calling the setter again.
    ''' </summary>
    Property ToolTipTitle(Optional propogate As Boolean = False) As String
        Get
            Return Me.m_ToolTipTitle
        End Get
        Set(value As String)
            If (value IsNot Nothing) Then
                Me.m_ToolTipTitle = value
                Me.ttFBP.ToolTipTitle = value
                If (propogate) Then
                    Dim i As Integer
                    ' The loop runs over every built slot, including any left over while MultiBar
                    ' is off.
                    For i = 1 To Me.m_SubBars.GetUpperBound(0)
                        Me.m_SubBars(i).ToolTipTitle = value
                    Next i
                End If
            ElseIf (propogate) Then
                Me.ToolTipTitle(True) = ""
            Else
                Me.ToolTipTitle() = ""
            End If
        End Set
    End Property

    Public Property BarTextForeColor() As Color
        Get
            Return Me.labCaption.ForeColor
        End Get
        Set(ByVal Value As Color)
            Me.labCaption.ForeColor = Value
        End Set
    End Property

    Public Property BarBackColor() As Color
        Get
            Return Me.m_BarBackColor
        End Get
        Set(value As Color)
            Me.m_BarBackColor = value
            Me.mainset.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' mainset_Paint leaves one column at divider - 1 unfilled, so mainset.BackColor shows there as
    ''' a thin line between the filled and unfilled parts.
    ''' </summary>
    Public Property BarDividerColor() As Color
        Get
            Return Me.mainset.BackColor
        End Get
        Set(value As Color)
            Me.mainset.BackColor = value
            Me.mainset.Invalidate()
        End Set
    End Property

    Public Property BarForeColor() As Color
        Get
            Return Me.m_BarForeColor
        End Get
        Set(value As Color)
            Me.m_BarForeColor = value
            Me.mainset.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Stores the wanted count; makeSubBars applies it only when MultiBar is on, so setting
    ''' MultiBar later builds the children.
    ''' </summary>
    Property SubBars() As Integer
        Get
            Return Me.m_SubBarsQty
        End Get
        Set(value As Integer)
            Me.m_SubBarsQty = value
            Me.makeSubBars()
        End Set
    End Property

    Property InnerBorderStyle() As BorderStyle
        Get
            Return Me.m_innerBorderStyle
        End Get
        Set(value As BorderStyle)
            Me.m_innerBorderStyle = value
            Me.mainset.BorderStyle = Me.m_innerBorderStyle
        End Set
    End Property

    ''' <summary>
    ''' Turning MultiBar on builds any pending sub-bars. Turning it off only gives the main bar the
    ''' full height again; existing children stay in Controls.
    ''' </summary>
    Public Property MultiBar() As Boolean
        Get
            Return Me.m_MultiBar
        End Get
        Set(ByVal Value As Boolean)
            Me.m_MultiBar = Value
            If Me.m_MultiBar Then Me.makeSubBars()
            Me.setMainBar()
            Me.setCaptionSize()
        End Set
    End Property

    Public Property Value() As Integer
        Get
            Return Me.m_Value
        End Get
        Set(ByVal Value As Integer)
            ' Out-of-range values are clamped. Example: with range 0 to 100, 150 is stored as 100
            ' and -5 as 0.
            If (Value >= Me.m_MainMin) And (Value <= Me.m_MainMax) Then
                Me.m_Value = Value
            ElseIf (Value < Me.m_MainMin) Then
                Me.m_Value = Me.m_MainMin
            Else
                Me.m_Value = Me.m_MainMax
            End If
            Me.setMainBar()
        End Set
    End Property

    ''' <summary>
    ''' A minimum not below MainMax is ignored, so moving a range upward, for example from 0 to 100
    ''' into 200 to 300, needs MainMax set first.
    ''' </summary>
    Public Property MainMin() As Integer
        Get
            Return Me.m_MainMin
        End Get
        Set(ByVal Value As Integer)
            If (Value < Me.m_MainMax) Then Me.m_MainMin = Value
            Me.setMainBar()
        End Set
    End Property

    ''' <summary>
    ''' A maximum not above MainMin is ignored, so moving a range downward needs MainMin set first.
    ''' </summary>
    Public Property MainMax() As Integer
        Get
            Return Me.m_MainMax
        End Get
        Set(ByVal Value As Integer)
            If Value > Me.m_MainMin Then Me.m_MainMax = Value
            Me.setMainBar()
        End Set
    End Property


    ''' <summary>
    ''' Each member takes the numeric value of the matching Windows Forms BorderStyle, so casting
    ''' between the two types keeps its meaning.
    ''' </summary>
    Public Enum bordertype
        None = System.Windows.Forms.BorderStyle.None
        FixedSingle = System.Windows.Forms.BorderStyle.FixedSingle
        Fixed3D = System.Windows.Forms.BorderStyle.Fixed3D
    End Enum
#End Region

#Region " picturebox handlers"
    ''' <summary>
    ''' Fills mainset in two parts: the fore colour up to the split point and the back colour from
    ''' it to the right edge. The split is measured against this control's client width.
    ''' </summary>
    Private Sub mainset_Paint( _
    ByVal sender As Object, _
    ByVal e As System.Windows.Forms.PaintEventArgs _
                       ) Handles mainset.Paint
        Dim canvas As System.Drawing.Graphics = e.Graphics

        Dim BarFore As System.Drawing.SolidBrush
        Dim BarBack As System.Drawing.SolidBrush
        Dim rects As Rectangle

        Dim divider As Integer

        ' An empty or inverted range puts the split at 0, so the bar reads as empty instead of
        ' dividing by zero.
        If Me.m_MainMax - Me.m_MainMin > 0 Then
            ' The split point scales Value above MainMin across the control width. For width 518,
            ' range 0 to 100 and Value 50, the divider is 259.
            divider = CInt((Me.ClientSize.Width / (Me.m_MainMax - Me.m_MainMin)) * (Me.m_Value - Me.m_MainMin))
        Else
            divider = 0
        End If

        BarFore = New SolidBrush(Me.m_BarForeColor)
        ' The width is one short of divider, leaving the divider column that BarDividerColor shows
        ' through.
        rects = New Rectangle(0, 0, divider - 1, Me.mainset.Height)
        canvas.FillRectangle(BarFore, rects)
        BarFore.Dispose()

        BarBack = New SolidBrush(Me.m_BarBackColor)
        rects = New Rectangle(divider, 0, Me.ClientSize.Width - divider, Me.mainset.Height)
        canvas.FillRectangle(BarBack, rects)
        canvas = Nothing
        BarBack.Dispose()

    End Sub

    ''' <summary>
    ''' Keeps the caption sized to mainset whenever setMainBar changes its height.
    ''' </summary>
    Private Sub mainset_Resize(sender As Object, e As System.EventArgs) Handles mainset.Resize
        Me.setCaptionSize()
    End Sub
#End Region

End Class
End Namespace
