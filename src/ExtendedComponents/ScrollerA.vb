' A double-buffered control that scrolls multi-line text upward through a perspective warp, over
' an animated backdrop of drifting stars, shooting stars and nebula clouds. Each m_Timer tick
' lowers the scroll offset by one pixel, calls Animate to move every particle, and invalidates the
' control. OnPaint then layers the cached nebula and star bitmaps, the live shooting stars, the
' warped text path with its shadow and glow, and the fog gradients. Stars are re-rendered into
' starField every third tick and nebulae into nebulaField every thirtieth, and OnResize recreates
' both bitmaps at the new client size. Start, and any change of text or font, puts the text back
' below the bottom edge.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Namespace ExtendedComponents
Partial Public Class ScrollerA

    ''' <summary>
    ''' Background star that drifts away from the control's centre while its size pulses along a
    ''' sine wave; coordinates are client pixels.
    ''' </summary>
    Private Class Star
        Public Position As PointF
        Public Speed As Single
        Public Size As Single
        Public Color As Color
        Private bounds As Size
        Private pulse As Single
        Private pulseSpeed As Single

        Public Sub New(rnd As Random, bounds As Size)
            Me.bounds = bounds
            Reset(rnd, bounds)
        End Sub

        Public Sub Reset(rnd As Random, bounds As Size)
            Me.bounds = bounds
            Position = New PointF(rnd.Next(0, bounds.Width), rnd.Next(0, bounds.Height))
            ' Speed falls in [1, 4) and Size in [0.8, 3.0).
            Speed = CSng(rnd.NextDouble() * 3.0F + 1.0F)
            Size = CSng(rnd.NextDouble() * 2.2 + 0.8)
            ' Brightness grows with speed; e.g. Speed 2.5 gives lum 215, so case 0 yields RGB(195,
            ' 255, 200) and case 1 yields RGB(175, 255, 170).
            Dim lum = CInt(170 + Speed * 18)
            If lum > 255 Then lum = 255
            Select Case rnd.Next(0, 4)
                Case 0
                    Color = Color.FromArgb(lum - 20, 255, 200)
                Case 1
                    Color = Color.FromArgb(lum - 40, 255, 170)
                Case 2
                    Color = Color.FromArgb(180, 255, 220)
                Case Else
                    Color = Color.FromArgb(140, 255, 190)
            End Select
            ' A random starting phase keeps the stars from pulsing in step; pulseSpeed is 0.02 to
            ' 0.1 radians per tick.
            pulse = CSng(rnd.NextDouble() * Math.PI * 2)
            pulseSpeed = CSng(rnd.NextDouble() * 0.08 + 0.02)
        End Sub

        Public Sub Move(zoomFactor As Single, bounds As Size)
            ' The step is proportional to the distance from the centre, so stars speed up as they
            ' move out; e.g. 200 px right of centre at Speed 2 moves 0.2 px per tick, while a star
            ' exactly at the centre stays still. Animate resets stars that leave the client area.
            Dim dx = CSng(Position.X - bounds.Width / 2)
            Dim dy = CSng(Position.Y - bounds.Height / 2)
            Position = New PointF(Position.X + dx * 0.0005F * Speed * zoomFactor, Position.Y + dy * 0.0005F * Speed * zoomFactor)
            pulse += pulseSpeed
        End Sub

        Public Sub Draw(g As Graphics)
            ' pulseStrength swings between 0.6 and 1.1, and the drawn size never drops below 0.8
            ' px.
            Dim pulseStrength = 0.85F + 0.25F * CSng(Math.Sin(pulse))
            Dim starSize = Math.Max(0.8F, Size * pulseStrength)
            ' The faint halo (alpha 35) has twice the core's diameter and is painted first, so the
            ' solid core sits on top of it.
            Using aura As New SolidBrush(Color.FromArgb(35, Color))
                g.FillEllipse(aura, Position.X - starSize, Position.Y - starSize, starSize * 2, starSize * 2)
            End Using
            Using b As New SolidBrush(Color)
                g.FillEllipse(b, Position.X - starSize / 2, Position.Y - starSize / 2, starSize, starSize)
            End Using
        End Sub
    End Class

    ''' <summary>
    ''' Meteor that starts on a random edge, flies toward a random point in the middle half of the
    ''' control, and keeps its recent positions as a fading tail.
    ''' </summary>
    Private Class ShootingStar
        Public Position As PointF
        Public Tail As List(Of PointF)
        Public Speed As Single
        Public Direction As PointF
        Public Length As Integer
        Public Life As Integer
        Public MaxLife As Integer
        Public Color As Color
        Private bounds As Size
        Private ReadOnly rnd As Random
        Public Sub New(rnd As Random, bounds As Size)
            Me.rnd = rnd
            Me.bounds = bounds
            Reset()
        End Sub

        Public ReadOnly Property IsFinished() As Boolean
            Get
                Return Life <= 0
            End Get
        End Property

        Public Sub Reset()
            Dim side = rnd.Next(0, 4)
            Select Case side
                Case 0
                    Position = New PointF(rnd.Next(0, bounds.Width), 0)
                Case 1
                    Position = New PointF(bounds.Width, rnd.Next(0, bounds.Height))
                Case 2
                    Position = New PointF(rnd.Next(0, bounds.Width), bounds.Height)
                Case 3
                    Position = New PointF(0, rnd.Next(0, bounds.Height))
            End Select
            ' Random.Next excludes the upper bound; for width 1 both bounds are 0 and the target x
            ' is 0.
            Dim centerX = rnd.Next(bounds.Width \ 4, bounds.Width * 3 \ 4)
            Dim centerY = rnd.Next(bounds.Height \ 4, bounds.Height * 3 \ 4)
            Dim target As New PointF(centerX, centerY)
            Direction = New PointF(target.X - Position.X, target.Y - Position.Y)
            Dim dirLength = CSng(Math.Sqrt(Direction.X * Direction.X + Direction.Y * Direction.Y))
            Direction = New PointF(Direction.X / dirLength, Direction.Y / dirLength)
            Speed = CSng(rnd.NextDouble() * 14 + 10)
            Length = rnd.Next(26, 55)
            ' Lifetime is the number of ticks needed to reach the target plus the tail length;
            ' e.g. distance 300 at Speed 15 with Length 40 gives 20 + 40 = 60 ticks.
            MaxLife = CInt(dirLength / Speed) + Length
            Life = MaxLife
            Tail = New List(Of PointF)()
            Dim bright = rnd.Next(220, 255)
            Color = Color.FromArgb(255, bright, 255, 255)
        End Sub

        ''' <summary>
        ''' Each tick advances the head by Speed pixels, puts it at the front of Tail and trims Tail
        ''' to Length points. Once the head is more than 100 px outside, Life is capped at Length,
        ''' so the meteor finishes within that many more ticks.
        ''' </summary>
        Public Sub Move()
            If Life > 0 Then
                Position = New PointF(Position.X + Direction.X * Speed, Position.Y + Direction.Y * Speed)
                Tail.Insert(0, Position)
                If Tail.Count > Length Then
                    Tail.RemoveAt(Tail.Count - 1)
                End If
                Life -= 1
                If Position.X < -100 OrElse Position.X > bounds.Width + 100 OrElse Position.Y < -100 OrElse Position.Y > bounds.Height + 100 Then
                    Life = Math.Min(Life, Length)
                End If
            End If
        End Sub

        Public Sub Draw(g As Graphics)
            ' A segment needs two points, so nothing is drawn until the second Move.
            If Tail.Count < 2 Then Return
            For i = 0 To Tail.Count - 2
                ' Tail(0) is the newest point; alpha fades from 180 there toward 0 at the end.
                ' Width tapers from Length/3.5 down to 1, e.g. Length 35 starts at 10 px.
                Dim alpha = CInt(180 * (1.0F - CSng(i) / Math.Max(1, Tail.Count)))
                Dim width = Math.Max(1.0F, CSng(Length - i) / 3.5F)
                Using p As New Pen(Color.FromArgb(alpha, Color), width)
                    g.DrawLine(p, Tail(i), Tail(i + 1))
                End Using
            Next
            ' The head dot is drawn at the newest position, at least 2.5 px across.
            Dim headSize = Math.Max(2.5F, Length / 5.0F)
            Using b As New SolidBrush(Color)
                g.FillEllipse(b, Tail(0).X - headSize / 2, Tail(0).Y - headSize / 2, headSize, headSize)
            End Using
        End Sub
    End Class

    ''' <summary>
    ''' Soft background cloud: an irregular 12-point polygon, filled from a translucent centre to a
    ''' transparent rim, drifting slowly right and down.
    ''' </summary>
    Private Class NebulaCloud
        Public Position As PointF
        Public Size As SizeF
        Public Color As Color
        Public Speed As Single
        Private bounds As Size
        Private ReadOnly rnd As Random
        Private path As GraphicsPath
        Private brush As PathGradientBrush
        Public Sub New(rnd As Random, bounds As Size)
            Me.rnd = rnd
            Me.bounds = bounds
            Reset()
            ' The shape is built after Reset because it reads the Size and Color that Reset
            ' chooses. Wrapping in Move does not rebuild it, so a cloud keeps its shape and colour
            ' for its whole life.
            CreateNebulaShape()
        End Sub

        Private Sub CreateNebulaShape()
            path = New GraphicsPath()
            Dim pts As New List(Of PointF)()
            ' The polygon is in the cloud's own local coordinates, centred in its Size box; Draw
            ' moves it to Position.
            Dim cx = Size.Width / 2, cy = Size.Height / 2, r1 = Size.Width / 2, r2 = Size.Height / 2
            For i = 0 To 11
                Dim angle = CSng(i * Math.PI * 2 / 12)
                ' Each vertex lies at 30 % to 100 % of the ellipse radius, which makes the outline
                ' ragged.
                Dim rad = 0.3F + CSng(rnd.NextDouble()) * 0.7F
                Dim x = cx + CSng(Math.Cos(angle)) * r1 * rad
                Dim y = cy + CSng(Math.Sin(angle)) * r2 * rad
                pts.Add(New PointF(CSng(x), CSng(y)))
            Next
            path.AddPolygon(pts.ToArray())
            ' System.Drawing.Color is written out because Color inside this class names the field.
            ' The single surround colour applies to every edge point.
            brush = New PathGradientBrush(path) With {
                .CenterColor = System.Drawing.Color.FromArgb(42, Color),
                .SurroundColors = {System.Drawing.Color.FromArgb(0, Color)}
            }
        End Sub

        Public Sub Reset()
            ' Width and height are each chosen in 220 to 519 px.
            Size = New SizeF(rnd.Next(220, 520), rnd.Next(220, 520))
            Position = New PointF(rnd.Next(0, bounds.Width), rnd.Next(0, bounds.Height))
            Select Case rnd.Next(0, 4)
                Case 0
                    Color = Color.FromArgb(0, 255, 170)
                Case 1
                    Color = Color.FromArgb(0, 220, 140)
                Case 2
                    Color = Color.FromArgb(80, 255, 210)
                Case Else
                    Color = Color.FromArgb(0, 180, 120)
            End Select
            ' Speed is 0.05 to 0.2 px per tick horizontally, and a quarter of that vertically.
            Speed = CSng(rnd.NextDouble() * 0.15 + 0.05)
        End Sub

        Public Sub Move(bounds As Size)
            Me.bounds = bounds
            Position = New PointF(Position.X + Speed, Position.Y + Speed * 0.25F)
            ' When a cloud leaves past the right or bottom edge, it re-enters fully left of the
            ' control at a random height from minus half its own height to half the control
            ' height.
            If Position.X > bounds.Width OrElse Position.Y > bounds.Height Then
                Position = New PointF(-Size.Width, rnd.Next(-CInt(Size.Height / 2), bounds.Height \ 2))
            End If
        End Sub

        Public Sub Draw(g As Graphics)
            ' Saving and restoring the state keeps one cloud's translation from shifting the next
            ' cloud on the shared Graphics.
            Dim state = g.Save()
            g.TranslateTransform(Position.X, Position.Y)
            g.FillPath(brush, path)
            g.Restore(state)
        End Sub
    End Class

    Private ReadOnly stars As List(Of Star)
    Private ReadOnly shootingStars As List(Of ShootingStar)
    Private ReadOnly nebula As List(Of NebulaCloud)
    ''' <summary>
    ''' A single generator is passed to every particle, so all random choices come from one
    ''' sequence.
    ''' </summary>
    Private ReadOnly rnd As New Random()
    Private Const StarCount As Integer = 150
    Private Const MaxShootingStars As Integer = 3
    Private Const NebulaCount As Integer = 5
    ''' <summary>
    ''' Frame number of the last shooting-star spawn, used to enforce the gap between spawns.
    ''' </summary>
    Private lastShootingStarTime As Integer = 0
    Private frameCount As Integer = 0
    Private starField As Bitmap
    Private nebulaField As Bitmap
    ''' <summary>
    ''' Fixed at 1, so star drift depends only on each star's Speed.
    ''' </summary>
    Private ReadOnly zoomFactor As Single = 1.0F
    Public Sub New()
        InitializeComponent()
        stars = New List(Of Star)()
        shootingStars = New List(Of ShootingStar)()
        nebula = New List(Of NebulaCloud)()
        ' User painting with optimized double buffering avoids flicker at the timer's rate;
        ' ResizeRedraw repaints the whole control on resize.
        Me.SetStyle(ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
        For i = 0 To StarCount - 1
            ' SafeClientSize keeps both dimensions at least 1, so Random.Next ranges and Bitmap
            ' sizes stay valid before the control has a real size.
            stars.Add(New Star(rnd, SafeClientSize()))
        Next
        For i = 0 To NebulaCount - 1
            nebula.Add(New NebulaCloud(rnd, SafeClientSize()))
        Next
        starField = New Bitmap(Math.Max(1, Me.ClientSize.Width), Math.Max(1, Me.ClientSize.Height))
        nebulaField = New Bitmap(Math.Max(1, Me.ClientSize.Width), Math.Max(1, Me.ClientSize.Height))
        UpdateStarField()
        UpdateNebulaField()
        ' 30 ms gives about 33 ticks per second.
        m_Timer.Interval = 30
    End Sub

    Private m_text() As String = {}
    ''' <summary>
    ''' Distance from the client bottom edge down to the bottom of the last text line; it goes
    ''' negative once the text block has risen above that edge.
    ''' </summary>
    Private m_scrollingOffset As Integer = 0
    ''' <summary>
    ''' Width of the warped text's top edge as a percentage of the control width.
    ''' </summary>
    Private m_topPartSizePercent As Integer = 50
    Private m_font As Font = New Font("Segoe UI", 24.0F, FontStyle.Bold, GraphicsUnit.Pixel)
    Private m_textalignment As StringAlignment = StringAlignment.Center
    Private m_withFog As Boolean = True
    Private m_Stars As Boolean = True
    Public Property TextToScroll As String
        Get
            Return String.Join(Chr(10), m_text)
        End Get
        Set(value As String)
            ' Null or empty text gives no lines. CRLF and lone CR become LF before splitting, so
            ' the getter joins lines with LF only.
            If String.IsNullOrEmpty(value) Then
                m_text = {}
            Else
                value = value.Replace(Chr(13) & Chr(10), Chr(10)).Replace(Chr(13), Chr(10))
                m_text = value.Split({Chr(10)}, StringSplitOptions.None)
            End If
            ' Any text change restarts the scroll from below the bottom edge.
            ResetScrollPosition()
            Me.Invalidate()
        End Set
    End Property

    Public Property Interval As Integer
        Get
            Return m_Timer.Interval
        End Get
        Set(value As Integer)
            ' Passed straight to the timer, with no range check here.
            m_Timer.Interval = value
        End Set
    End Property

    Public Property TextFont As Font
        Get
            Return m_font
        End Get
        Set(value As Font)
            m_font = value
            ' A new font changes the line height, and with it the total text height, so the offset
            ' is recomputed.
            ResetScrollPosition()
            Me.Invalidate()
        End Set
    End Property

    Public Property TextAlignment As StringAlignment
        Get
            Return m_textalignment
        End Get
        Set(value As StringAlignment)
            m_textalignment = value
            Me.Invalidate()
        End Set
    End Property

    Public Property WithFog As Boolean
        Get
            Return m_withFog
        End Get
        Set(value As Boolean)
            m_withFog = value
            Me.Invalidate()
        End Set
    End Property

    Public Property WithStars As Boolean
        Get
            Return m_Stars
        End Get
        Set(value As Boolean)
            m_Stars = value
            Me.Invalidate()
        End Set
    End Property

    Public Property TopPartSizePercent As Integer
        Get
            Return m_topPartSizePercent
        End Get
        Set(value As Integer)
            ' Accepts 10 through 100 inclusive; any other value throws.
            If (value >= 10 AndAlso value <= 100) Then
                m_topPartSizePercent = value
                Me.Invalidate()
            Else
                Throw New InvalidEnumArgumentException("Wert muss größer als 10 und kleiner als 100 sein.")
            End If
        End Set
    End Property

    Private Function SafeClientSize() As Size
        Return New Size(Math.Max(1, Me.ClientSize.Width), Math.Max(1, Me.ClientSize.Height))
    End Function

    Private Function GetLineHeight() As Integer
        ' Rounded up and kept at least 1, so the line positions always advance.
        Return Math.Max(1, CInt(Math.Ceiling(m_font.GetHeight())))
    End Function

    Private Sub ResetScrollPosition()
        Dim lineHeight = GetLineHeight()
        ' Places the top of the first line four line heights below the bottom edge. With no lines,
        ' one line height is still counted. E.g. 3 lines at 30 px give an offset of 90 + 120 =
        ' 210.
        Dim totalTextHeight = Math.Max(1, m_text.Length) * lineHeight
        Dim bottomGap = lineHeight * 4
        m_scrollingOffset = totalTextHeight + bottomGap
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        e.Graphics.CompositingQuality = CompositingQuality.HighQuality
        e.Graphics.InterpolationMode = InterpolationMode.HighQualityBicubic
        e.Graphics.TextRenderingHint = TextRenderingHint.AntiAliasGridFit
        ' Layers from back to front: background, nebulae, stars (if enabled), shooting stars, top
        ' glow band, text, top fog, bottom darkening.
        e.Graphics.Clear(BackColor)
        If nebulaField IsNot Nothing Then
            e.Graphics.DrawImage(nebulaField, 0, 0)
        End If
        If m_Stars AndAlso starField IsNot Nothing Then
            e.Graphics.DrawImage(starField, 0, 0)
        End If
        For Each s In shootingStars
            s.Draw(e.Graphics)
        Next
        ' A faint teal band fades to transparent over the top half.
        Using aurora As New LinearGradientBrush(New Rectangle(0, 0, Width, Math.Max(1, Height \ 2)), Color.FromArgb(20, 20, 120, 95), Color.FromArgb(0, 0, 0, 0), LinearGradientMode.Vertical)
            e.Graphics.FillRectangle(aurora, New Rectangle(0, 0, Width, Height \ 2))
        End Using
        Dim lineHeight = GetLineHeight()
        Using gph As New GraphicsPath()
            Using strf As New StringFormat(StringFormat.GenericTypographic)
                strf.Alignment = m_textalignment
                ' The anchor x matches the alignment, so StringFormat centres or right-aligns each
                ' line on it.
                Dim x As Integer
                Select Case strf.Alignment
                    Case StringAlignment.Center
                        x = Me.ClientSize.Width \ 2
                    Case StringAlignment.Far
                        x = Me.ClientSize.Width
                    Case Else
                        x = 0
                End Select
                For i = m_text.Length - 1 To 0 Step -1
                    ' Line i sits (n - i) line heights above offset + height; e.g. the last line's
                    ' top is at offset + height - lineHeight.
                    Dim y = (m_scrollingOffset + Me.ClientSize.Height) - (m_text.Length - i) * lineHeight
                    Dim pos As New Point(x, y)
                    ' Only lines that overlap the visible height are added, so long texts do not
                    ' build large paths.
                    If pos.Y + lineHeight > 0 AndAlso pos.Y < Me.Height Then gph.AddString(m_text(i), m_font.FontFamily, CInt(m_font.Style), m_font.Size, pos, strf)
                Next
                If gph.PointCount > 0 Then
                    ' E.g. width 800 at 50 % gives 400: the top edge maps to x 200 through 600
                    ' while the bottom corners stay at full width. With WarpMode.Perspective, text
                    ' shrinks as it rises.
                    Dim topPartWidth = CInt(Me.Width * m_topPartSizePercent / 100.0F)
                    gph.Warp({New PointF((Me.Width - topPartWidth) / 2, 0), New PointF(Me.Width - (Me.Width - topPartWidth) / 2, 0), New PointF(0, Me.Height), New PointF(Me.Width, Me.Height)}, New RectangleF(Me.ClientRectangle.X, Me.ClientRectangle.Y, Me.ClientRectangle.Width, Me.ClientRectangle.Height), Nothing, WarpMode.Perspective)
                    ' The shadow is a copy of the warped path moved 3 px down and filled with
                    ' 70-alpha black.
                    Using pShadow As GraphicsPath = CType(gph.Clone(), GraphicsPath)
                        Using shadowMatrix As New Matrix()
                            shadowMatrix.Translate(0, 3)
                            pShadow.Transform(shadowMatrix)
                        End Using
                        Using shadowBrush As New SolidBrush(Color.FromArgb(70, 0, 0, 0))
                            e.Graphics.FillPath(shadowBrush, pShadow)
                        End Using
                    End Using
                    ' Three strokes of 12, 6 and 2 px, from faint to brighter, build the glow. The
                    ' fill is painted over them, so only their outer halves remain visible.
                    Using glowA As New Pen(Color.FromArgb(24, 0, 255, 170), 12)
                        glowA.LineJoin = LineJoin.Round
                        e.Graphics.DrawPath(glowA, gph)
                    End Using
                    Using glowB As New Pen(Color.FromArgb(45, 80, 255, 210), 6)
                        glowB.LineJoin = LineJoin.Round
                        e.Graphics.DrawPath(glowB, gph)
                    End Using
                    Using coreEdge As New Pen(Color.FromArgb(35, 255, 255, 255), 2)
                        coreEdge.LineJoin = LineJoin.Round
                        e.Graphics.DrawPath(coreEdge, gph)
                    End Using
                    ' The vertical fill runs from opaque near-white at the top to a slightly
                    ' translucent green at the bottom.
                    Using coreFill As New LinearGradientBrush(New Rectangle(0, 0, Me.Width, Me.Height), Color.FromArgb(255, 235, 255, 245), Color.FromArgb(220, StarCount, 255, 220), LinearGradientMode.Vertical)
                        e.Graphics.FillPath(coreFill, gph)
                    End Using
                End If
            End Using
        End Using
        ' Top fog fades from alpha 220 of BackColor to transparent, hiding text as it recedes
        ' toward the top.
        If m_withFog Then
            Using backgr As LinearGradientBrush = New LinearGradientBrush(New Rectangle(0, 0, Me.Width, Math.Max(1, Me.Height \ 2)), Color.FromArgb(220, Me.BackColor), Color.FromArgb(0, Me.BackColor), LinearGradientMode.Vertical)
                e.Graphics.FillRectangle(backgr, New Rectangle(0, 0, Me.Width, Me.Height \ 2))
            End Using
        End If
        ' The bottom half darkens gradually toward alpha 90 of BackColor.
        Using backgrUnder As LinearGradientBrush = New LinearGradientBrush(New Rectangle(0, Me.Height \ 2, Me.Width, Math.Max(1, Me.Height \ 2)), Color.FromArgb(0, Me.BackColor), Color.FromArgb(90, Me.BackColor), LinearGradientMode.Vertical)
            e.Graphics.FillRectangle(backgrUnder, New Rectangle(0, Me.Height \ 2, Me.Width, Me.Height \ 2))
        End Using
    End Sub

    Private Sub m_Timer_Tick(sender As Object, e As EventArgs) Handles m_Timer.Tick
        ' One pixel per tick, about 33 px per second at the default interval.
        m_scrollingOffset -= 1
        ' Resets once the bottom of the text block has passed above the top edge.
        If m_scrollingOffset < -Me.ClientSize.Height Then ResetScrollPosition()
        Animate()
        Me.Invalidate()
    End Sub

    Private Sub Animate()
        frameCount += 1
        For Each s In stars
            s.Move(zoomFactor, SafeClientSize())
            ' Outward drift eventually pushes every star out, so stars recycle to random positions
            ' continually.
            If s.Position.X < 0 OrElse s.Position.X > Me.ClientSize.Width OrElse s.Position.Y < 0 OrElse s.Position.Y > Me.ClientSize.Height Then s.Reset(rnd, SafeClientSize())
        Next
        ' Finished meteors are removed before the spawn check, which frees room for new ones.
        shootingStars.RemoveAll(Function(ss) ss.IsFinished)
        ' A spawn needs fewer than 3 live meteors, more than 180 ticks since the last one (about
        ' 5.4 s at 30 ms), and a 2 % roll on that tick.
        If shootingStars.Count < MaxShootingStars AndAlso frameCount - lastShootingStarTime > 180 AndAlso rnd.Next(0, 100) < 2 Then
            shootingStars.Add(New ShootingStar(rnd, SafeClientSize()))
            lastShootingStarTime = frameCount
        End If
        For Each s In shootingStars
            s.Move()
        Next
        For Each n In nebula
            n.Move(SafeClientSize())
        Next
        ' The cached bitmaps lag their particles: stars by up to two ticks, nebulae by up to 29
        ' ticks (at most about 6 px of drift).
        If frameCount Mod 3 = 0 Then UpdateStarField()
        If frameCount Mod 30 = 0 Then UpdateNebulaField()
    End Sub

    Private Sub UpdateStarField()
        If starField Is Nothing Then Return
        Using starG = Graphics.FromImage(starField)
            ' Clearing to transparent lets the earlier layers show through where no particle is
            ' drawn.
            starG.Clear(Color.Transparent)
            For Each s In stars
                s.Draw(starG)
            Next
        End Using
    End Sub

    Private Sub UpdateNebulaField()
        If nebulaField Is Nothing Then Return
        Using nebulaG = Graphics.FromImage(nebulaField)
            nebulaG.Clear(Color.Transparent)
            For Each n In nebula
                n.Draw(nebulaG)
            Next
        End Using
    End Sub

    Public Sub Start()
        ' Restarting always begins with the text below the bottom edge; Stop only halts the timer
        ' and leaves the offset as it is.
        ResetScrollPosition()
        m_Timer.Start()
    End Sub

    Public Sub [Stop]()
        m_Timer.Stop()
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        ' The old bitmaps are disposed before new ones are made at the new size. The Nothing
        ' checks cover a resize that happens before they are first created.
        If starField IsNot Nothing Then starField.Dispose()
        If nebulaField IsNot Nothing Then nebulaField.Dispose()
        starField = New Bitmap(Math.Max(1, Me.ClientSize.Width), Math.Max(1, Me.ClientSize.Height))
        nebulaField = New Bitmap(Math.Max(1, Me.ClientSize.Width), Math.Max(1, Me.ClientSize.Height))
        UpdateStarField()
        UpdateNebulaField()
        Me.Invalidate()
    End Sub
End Class
End Namespace
