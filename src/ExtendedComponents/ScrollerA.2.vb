' Draws an animated space backdrop behind a block of text that scrolls upward and is
' perspective-warped into a trapezoid that narrows toward the top. Three private particle classes
' (stars, shooting stars and nebula clouds) each hold their own state and move and draw
' themselves, while the control keeps lists of them and a shared Random. Each timer tick lowers
' the scroll offset, calls Animate to move every particle, and invalidates the control. Stars and
' nebulae are painted into two cached bitmaps that are refreshed only every 3rd and 30th tick,
' while shooting stars and the text are painted directly in OnPaint. The constructor must create
' the lists before filling them and the bitmaps before the first field update, and OnResize
' rebuilds both bitmaps.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text

Namespace ExtendedComponents

    Partial Public Class ScrollerA

#Region "Klassen: Star, NebulaCloud, ShootingStar"

        ' Einzelne Sternstruktur mit Parallaxenbewegung (100% Desktop-Standard)
        Private Class Star
            ''' <summary>
            ''' Client-pixel position: Move pushes it away from the control's centre each tick, and
            ''' Animate resets the star once it leaves the client area.
            ''' </summary>
            Public Position As PointF
            Public Speed As Single            ' Geschwindigkeit von 1 (fern) bis 4 (nah)
            Public Size As Single             ' Sterngröße
            Public Color As Color             ' Leuchtfarbe
            Private bounds As Size
            ''' <summary>
            ''' Phase in radians, started at a random value in [0, 2π) so that stars do not pulse in
            ''' step; Draw turns its sine into a size factor.
            ''' </summary>
            Private pulse As Single           ' aktuelle Puls-Phase
            Private pulseSpeed As Single      ' Geschwindigkeit der Farb-Pulsation

            Public Sub New(rnd As Random, bounds As Size)
                Me.bounds = bounds
                Reset(rnd, bounds)
            End Sub

            ' Reset: zufällige Farben, pulsierende, "lebende" Sterne!
            Public Sub Reset(rnd As Random, bounds As Size)
                Me.bounds = bounds
                ' Random.Next excludes its upper bound, and callers pass SafeClientSize, so both
                ' ranges are at least 0 to 0.
                Position = New PointF(CSng(rnd.Next(0, bounds.Width)), CSng(rnd.Next(0, bounds.Height)))
                ' Speed lies in [1, 4); it scales the outward drift in Move and the red value of
                ' the first two palette entries below.
                Speed = CSng(rnd.NextDouble() * 3 + 1)
                Size = CSng(rnd.NextDouble() * 2.2 + 0.8)

                ' Desktop-Style Farbpalette (Grün-Blau/Weiß)
                Dim aktpuls As Integer = CInt(170 + Speed * 18)
                ' Speed below 4 keeps the sum at 242 or less. For example, Speed 2.5 gives 170 +
                ' 45 = 215, so case 0 yields red 195 and case 1 yields red 175.
                aktpuls = Math.Min(255, aktpuls)
                ' Next(0, 4) returns 0 to 3, so Case Else handles only 3; cases 2 and 3 ignore the
                ' star's speed.
                Select Case rnd.Next(0, 4)
                    Case 0
                        Color = Drawing.Color.FromArgb(aktpuls - 20, 255, 200) ' Etwas grünlich-weiß
                    Case 1
                        Color = Drawing.Color.FromArgb(aktpuls - 40, 255, 170) ' Hellgrün
                    Case 2
                        Color = Drawing.Color.FromArgb(180, 255, 220) ' Bläuliches Aquamarin
                    Case Else
                        Color = Drawing.Color.FromArgb(140, 255, 190) ' Weiß-grün
                End Select

                pulse = CSng(rnd.NextDouble() * Math.PI * 2)
                ' Phase step of 0.02 to 0.1 radians per Move call, so one full pulse takes roughly
                ' 63 to 314 ticks.
                pulseSpeed = CSng(rnd.NextDouble() * 0.08 + 0.02)
            End Sub

            ' Parallaxenbewegung – auf Nähe/Zentrum optimiert
            Public Sub Move(zoomFactor As Single, bounds As Size)
                ' Offset from the centre; the star moves along it by 0.05% × Speed × zoom per
                ' tick, so it speeds up as it moves outward. At 300 px right of centre with Speed
                ' 2 and zoom 1 it moves 0.3 px; a star exactly at the centre stays put.
                Dim deltaX As Single = CSng(Position.X - bounds.Width / 2)
                Dim deltaY As Single = CSng(Position.Y - bounds.Height / 2)
                Position = New PointF(
                Position.X + deltaX * 0.0005F * Speed * zoomFactor,
                Position.Y + deltaY * 0.0005F * Speed * zoomFactor
            )
                pulse += pulseSpeed
            End Sub

            ' Moderne Sternmalerei – Glow, Puls, Desktopstil
            Public Sub Draw(g As Graphics)
                ' Puls: Dynamik/Leuchten
                Dim aktsize As Single = 0.85F + 0.25F * CSng(Math.Sin(pulse))
                ' aktsize swings between 0.6 and 1.1; the 0.8 floor keeps tiny stars visible, so
                ' Size 0.8 × 0.6 = 0.48 is drawn as 0.8.
                Dim r As Single = Math.Max(0.8F, Size * aktsize)

                ' Weicher Glow-Effekt
                Using glow As New SolidBrush(Drawing.Color.FromArgb(35, Color))
                    ' The glow disc has radius r at alpha 35; the core below shares its centre
                    ' with radius r/2.
                    g.FillEllipse(glow, Position.X - r, Position.Y - r, r * 2, r * 2)
                End Using
                ' Kernstern
                Using brush As New SolidBrush(Color)
                    g.FillEllipse(brush, Position.X - r / 2, Position.Y - r / 2, r, r)
                End Using
            End Sub
        End Class

        ' Echte Sternschnuppe mit Richtung, Tail-Effekt, soft fade, Bewegungsrichtung
        Private Class ShootingStar
            Public Position As PointF
            ''' <summary>
            ''' Newest point sits at index 0; Move caps the list at Length entries.
            ''' </summary>
            Public Tail As List(Of PointF)
            Public Speed As Single
            Public Direction As PointF
            Public Length As Integer
            ''' <summary>
            ''' Decremented once per Move; IsFinished turns true at zero or below, and Animate then
            ''' removes the star.
            ''' </summary>
            Public Life As Integer
            Public MaxLife As Integer
            Public Color As Color
            Private bounds As Size
            Private ReadOnly rnd As Random

            Public ReadOnly Property IsFinished As Boolean
                Get
                    Return Life <= 0
                End Get
            End Property

            Public Sub New(rnd As Random, bounds As Size)
                Me.rnd = rnd
                Me.bounds = bounds
                Reset()
            End Sub

            Public Sub Reset()
                ' Chooses the starting edge: 0 top, 1 right, 2 bottom, 3 left.
                Select Case rnd.Next(0, 4)
                    Case 0
                        Position = New PointF(CSng(rnd.Next(0, bounds.Width)), 0)
                    Case 1
                        Position = New PointF(bounds.Width, CSng(rnd.Next(0, bounds.Height)))
                    Case 2
                        Position = New PointF(CSng(rnd.Next(0, bounds.Width)), bounds.Height)
                    Case 3
                        Position = New PointF(0, CSng(rnd.Next(0, bounds.Height)))
                End Select

                ' The target lies in the central half of each axis, so every path heads across the
                ' middle of the control.
                Dim target As New PointF(rnd.Next(bounds.Width \ 4, bounds.Width * 3 \ 4), rnd.Next(bounds.Height \ 4, bounds.Height * 3 \ 4))
                Direction = New PointF(CSng(target.X - Position.X), CSng(target.Y - Position.Y))
                Dim dist As Single = CSng(Math.Sqrt(Direction.X * Direction.X + Direction.Y * Direction.Y))
                ' Normalised to a unit vector so that Speed is measured in pixels per tick.
                Direction = New PointF(Direction.X / dist, Direction.Y / dist)
                Speed = CSng(rnd.NextDouble() * 14 + 10)
                Length = rnd.Next(26, 55)
                ' Ticks needed to reach the target, plus Length extra ticks so the tail keeps
                ' moving past it. For example, dist 400 and Speed 20 with Length 40 give 20 + 40 =
                ' 60 ticks.
                MaxLife = CInt(dist / Speed) + Length
                Life = MaxLife
                Tail = New List(Of PointF)()
                ' Farbgebung: reinweiß/cyanfarben, wie moderne Sternschnuppen
                Dim bright As Integer = rnd.Next(220, 255)
                ' Fully opaque, with red from 220 to 254 and full green and blue, so colours range
                ' from white to a faint cyan.
                Color = Drawing.Color.FromArgb(255, bright, 255, 255)
            End Sub

            Public Sub Move()
                If Life <= 0 Then Return
                Position = New PointF(CSng(Position.X + Direction.X * Speed), CSng(Position.Y + Direction.Y * Speed))
                ' Pushing to the front and trimming the back keeps the tail a sliding window of at
                ' most Length recent head positions.
                Tail.Insert(0, Position)
                If Tail.Count > Length Then Tail.RemoveAt(Tail.Count - 1)
                Life -= 1
                ' Reset kriteriums bei Herauslaufen
                If Position.X < -100 OrElse Position.X > bounds.Width + 100 OrElse Position.Y < -100 OrElse Position.Y > bounds.Height + 100 Then
                    ' Once the head is more than 100 px outside the area, the remaining life is
                    ' capped at Length ticks.
                    Life = Math.Min(Life, Length)
                End If
            End Sub

            Public Sub Draw(g As Graphics)
                ' At least two points are needed for one segment.
                If Tail.Count < 2 Then Return

                For i = 0 To Tail.Count - 2
                    ' Alpha falls from 180 at the head toward zero along the tail; with 40 points,
                    ' i = 38 gives 180 × 0.05 = 9.
                    Dim fade = CInt(180 * (1.0F - (CSng(i) / Math.Max(1, Tail.Count))))
                    ' Width is based on Length rather than the current tail size: Length 35 gives
                    ' 10 at the head and tapers to a minimum of 1.
                    Dim width = Math.Max(1, (Length - i) / 3.5F)
                    Using pen As New Pen(Drawing.Color.FromArgb(fade, Color), width)
                        g.DrawLine(pen, Tail(i), Tail(i + 1))
                    End Using
                Next
                ' Kopf soft glow
                Dim head As Single = Math.Max(2.5F, Length / 5.0F)
                Using bhead As New SolidBrush(Color)
                    g.FillEllipse(bhead, Tail(0).X - head / 2, Tail(0).Y - head / 2, head, head)
                End Using
            End Sub
        End Class

        ' Nebel, feng-Shui Farbverläufe, 100% Desktopästhetik
        Private Class NebulaCloud
            Public Position As PointF
            Public Size As SizeF
            Public Color As Color
            Public Speed As Single
            Private bounds As Size
            Private ReadOnly rnd As Random
            ''' <summary>
            ''' Shape and brush are built once from Size and Color; Reset alone changes neither of
            ''' them.
            ''' </summary>
            Private path As GraphicsPath
            Private brush As PathGradientBrush

            Public Sub New(rnd As Random, bounds As Size)
                Me.rnd = rnd
                Me.bounds = bounds
                Reset()
                ' Must follow Reset, because the shape is built from the Size and Color that Reset
                ' picks.
                CreateNebulaShape()
            End Sub

            ' Smooth Farbverlauf, Nebel in Grünblauweiß/Aqua, Schleier
            Private Sub CreateNebulaShape()
                ' Path coordinates are local, from 0 to Size; Draw translates them to Position.
                path = New GraphicsPath()
                Dim points As New List(Of PointF)
                Dim centerX = Me.Size.Width / 2
                Dim centerY = Me.Size.Height / 2
                Dim radiusX = Me.Size.Width / 2
                Dim radiusY = Me.Size.Height / 2

                ' Twelve vertices at 30° steps, each at a random 30% to 100% of the ellipse
                ' radius, form a lumpy blob. For example, Size 400×300 with i = 0 and factor 0.5
                ' gives the point (300, 150).
                For i = 0 To 11
                    Dim angle = CSng(i * Math.PI * 2 / 12)
                    Dim radiusFactor = 0.3F + CSng(rnd.NextDouble()) * 0.7F
                    Dim x = centerX + CSng(Math.Cos(angle)) * radiusX * radiusFactor
                    Dim y = centerY + CSng(Math.Sin(angle)) * radiusY * radiusFactor
                    points.Add(New PointF(x, y))
                Next
                path.AddPolygon(points.ToArray())

                ' The centre is drawn at alpha 42 and fades to fully transparent at the outline;
                ' the single surround colour applies to every edge point.
                brush = New PathGradientBrush(path) With {
                .CenterColor = Drawing.Color.FromArgb(42, Me.Color),
                .SurroundColors = {Drawing.Color.FromArgb(0, Me.Color)}
            }
            End Sub

            ' Nebel kommt von oben links, zieht behutsam rechts und unten vorbei
            Public Sub Reset()
                ' Width and height are each between 220 and 519 px.
                Me.Size = New SizeF(rnd.Next(220, 520), rnd.Next(220, 520))
                Position = New PointF(rnd.Next(0, bounds.Width), rnd.Next(0, bounds.Height))
                Select Case rnd.Next(0, 4)
                    Case 0
                        Color = Drawing.Color.FromArgb(0, 255, 170)
                    Case 1
                        Color = Drawing.Color.FromArgb(0, 220, 140)
                    Case 2
                        Color = Drawing.Color.FromArgb(80, 255, 210)
                    Case Else
                        Color = Drawing.Color.FromArgb(0, 180, 120)
                End Select
                ' Drift is 0.05 to 0.2 px per tick to the right, and a quarter of that downward.
                Speed = CSng(rnd.NextDouble() * 0.15 + 0.05)
            End Sub

            Public Sub Move(bounds As Size)
                Me.bounds = bounds
                ' Driftet soft zur Seite/unten
                Position = New PointF(Position.X + Speed, Position.Y + Speed * 0.25F)
                ' After passing the right or bottom edge, the cloud restarts fully left of the
                ' area (x = -width) at a random y from minus half its height to half the control
                ' height.
                If Position.X > bounds.Width OrElse Position.Y > bounds.Height Then
                    Position = New PointF(-Size.Width, rnd.Next(-CInt(Size.Height / 2), bounds.Height \ 2))
                End If
            End Sub

            Public Sub Draw(g As Graphics)
                ' Saving and restoring keeps the translation from carrying over to the next cloud
                ' drawn on the same Graphics.
                Dim state = g.Save()
                g.TranslateTransform(Position.X, Position.Y)
                g.FillPath(brush, path)
                g.Restore(state)
            End Sub
        End Class

#End Region

        ' ---- Weltraum-Parameter ----

        ' ---- Effekt-Properties etc. ----
        Private m_text As String() = Array.Empty(Of String)()
        ''' <summary>
        ''' Pixel units make Size the em height in pixels, which AddString in OnPaint uses directly.
        ''' </summary>
        Private m_font As Font = New Font("Segoe UI", 24, FontStyle.Bold, GraphicsUnit.Pixel)

        Public Sub New()
            InitializeComponent()
            stars = New List(Of Star)()
            shootingStars = New List(Of ShootingStar)()
            nebula = New List(Of NebulaCloud)()
            ' Double buffering with all painting in WM_PAINT avoids flicker on each tick;
            ' ResizeRedraw repaints on every resize.
            SetStyle(ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.UserPaint Or
                 ControlStyles.ResizeRedraw, True)

            ' ---- Sterne & Nebel erzeugen ----
            For i As Integer = 0 To StarCount - 1
                ' SafeClientSize clamps both sides to at least 1, so the Random ranges stay valid
                ' before layout gives the control a size.
                stars.Add(New Star(rnd, SafeClientSize()))
            Next
            For i As Integer = 0 To NebulaCount - 1
                nebula.Add(New NebulaCloud(rnd, SafeClientSize()))
            Next
            ' Bitmap needs positive dimensions, hence the minimum of 1×1.
            starField = New Bitmap(Math.Max(1, Me.ClientSize.Width), Math.Max(1, Me.ClientSize.Height))
            nebulaField = New Bitmap(Math.Max(1, Me.ClientSize.Width), Math.Max(1, Me.ClientSize.Height))
            UpdateStarField()
            UpdateNebulaField()
            ' 30 ms gives roughly 33 ticks per second.
            m_Timer.Interval = 30
        End Sub

        Public Property TextToScroll As String
            Get
                ' Lines are rejoined with LF only, so CRLF input comes back with LF line breaks.
                Return String.Join(vbLf, m_text)
            End Get
            Set(value As String)
                If String.IsNullOrEmpty(value) Then
                    m_text = Array.Empty(Of String)()
                Else
                    ' CRLF must be replaced before lone CR; the reverse order would turn each CRLF
                    ' into two LFs and add an empty line.
                    value = value.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
                    ' None keeps blank lines as empty rows, and a trailing newline yields a final
                    ' empty line.
                    m_text = value.Split(New String() {vbLf}, StringSplitOptions.None)
                End If
                ' New text restarts the scroll from below the control.
                ResetScrollPosition()
                Invalidate()
            End Set
        End Property

        Public Property Interval As Integer
            Get
                Return m_Timer.Interval
            End Get
            Set(value As Integer)
                ' Writes straight to the timer; Windows Forms rejects values below 1 with
                ' ArgumentOutOfRangeException.
                m_Timer.Interval = value
            End Set
        End Property

        Public Property TextFont As Font
            Get
                Return m_font
            End Get
            Set(value As Font)
                m_font = value
                ' A new font changes the line height, so the starting offset is recomputed.
                ResetScrollPosition()
                Invalidate()
            End Set
        End Property

        Public Property TextAlignment As StringAlignment
            Get
                Return m_textalignment
            End Get
            Set(value As StringAlignment)
                m_textalignment = value
                Invalidate()
            End Set
        End Property

        Public Property WithFog As Boolean
            Get
                Return m_withFog
            End Get
            Set(value As Boolean)
                m_withFog = value
                Invalidate()
            End Set
        End Property

        Public Property WithStars As Boolean
            Get
                Return m_Stars
            End Get
            Set(value As Boolean)
                m_Stars = value
                Invalidate()
            End Set
        End Property

        Public Property TopPartSizePercent As Integer
            Get
                Return m_topPartSizePercent
            End Get
            Set(value As Integer)
                ' Accepts 10 through 100 inclusive; the value sets how much of the width the top
                ' edge of the warped text spans.
                If value < 10 OrElse value > 100 Then
                    Throw New System.ComponentModel.InvalidEnumArgumentException("Wert muss größer als 10 und kleiner als 100 sein.")
                End If
                m_topPartSizePercent = value
                Invalidate()
            End Set
        End Property

        Private Function SafeClientSize() As Size
            Return New Size(Math.Max(1, Me.ClientSize.Width), Math.Max(1, Me.ClientSize.Height))
        End Function

        Private Function GetLineHeight() As Integer
            ' Rounded up and kept at least 1 so that line spacing is never zero.
            Return Math.Max(1, CInt(Math.Ceiling(m_font.GetHeight())))
        End Function

        Private Sub ResetScrollPosition()
            Dim lineHeight As Integer = GetLineHeight()
            ' Empty text counts as one line. For example, 5 lines at 32 px give 160 + 128 = 288,
            ' which OnPaint turns into a first line starting four line heights below the bottom
            ' edge.
            Dim textHeight As Integer = Math.Max(1, m_text.Length) * lineHeight
            Dim bottomGapOffset As Integer = lineHeight * 4
            m_scrollingOffset = textHeight + bottomGapOffset
        End Sub

#Region "Zeichnen: Desktop Weltraum + Text + Effekte"
        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
            e.Graphics.CompositingQuality = CompositingQuality.HighQuality
            e.Graphics.InterpolationMode = InterpolationMode.HighQualityBicubic
            e.Graphics.TextRenderingHint = TextRenderingHint.AntiAliasGridFit
            ' Both cached bitmaps are transparent, so this fill is the only opaque background.
            e.Graphics.Clear(BackColor)

            ' The nebula layer is always drawn; WithFog affects only the top fog below.
            If nebulaField IsNot Nothing Then
                e.Graphics.DrawImage(nebulaField, 0, 0)
            End If

            ' WithStars hides only the drawing; Animate keeps moving the stars.
            If m_Stars AndAlso starField IsNot Nothing Then
                e.Graphics.DrawImage(starField, 0, 0)
            End If

            For Each s In shootingStars
                s.Draw(e.Graphics)
            Next

            ' --- Top Nebula Highlight ---
            Using glow = New LinearGradientBrush(New Rectangle(0, 0, Width, Math.Max(1, Height \ 2)),
                Drawing.Color.FromArgb(20, 20, 120, 95),
                Drawing.Color.FromArgb(0, 0, 0, 0),
                LinearGradientMode.Vertical)
                ' Faint green tint fading to nothing across the top half.
                e.Graphics.FillRectangle(glow, New Rectangle(0, 0, Width, Height \ 2))
            End Using

            Dim lineHeight As Integer = GetLineHeight()
            Using path As GraphicsPath = New GraphicsPath()
                ' GenericTypographic drops the default padding, so each line lines up exactly at
                ' startX.
                Using textformat As StringFormat = New StringFormat(StringFormat.GenericTypographic)
                    textformat.Alignment = m_textalignment
                    Dim startX As Integer
                    Select Case textformat.Alignment
                        Case StringAlignment.Center
                            ' With Center, AddString centres each line on this x; with Far, it
                            ' right-aligns lines to it.
                            startX = ClientSize.Width \ 2
                        Case StringAlignment.Far
                            startX = ClientSize.Width
                        Case Else
                            startX = 0
                    End Select

                    For line As Integer = m_text.Length - 1 To 0 Step -1
                        Dim pos As Point = New Point(startX, m_scrollingOffset + ClientSize.Height - (m_text.Length - line) * lineHeight)
                        ' Only lines that overlap the visible height are added to the path.
                        If pos.Y + lineHeight > 0 AndAlso pos.Y < Height Then
                            path.AddString(m_text(line), m_font.FontFamily, CInt(m_font.Style), m_font.Size, pos, textformat)
                        End If
                    Next

                    ' With no visible lines the path is empty, and the warp and all drawing are
                    ' skipped.
                    If path.PointCount > 0 Then
                        ' For example, width 800 at 50% gives 400, so the top corners map to x =
                        ' 200 and x = 600 while the bottom keeps the full width, which makes the
                        ' text appear to recede.
                        Dim fogwidth As Integer = CInt(Width * m_topPartSizePercent / 100.0F)
                        ' Destination points run upper-left, upper-right, lower-left, lower-right,
                        ' and the whole client rectangle is mapped onto them.
                        path.Warp(New PointF() {
                        New PointF((Width - fogwidth) / 2.0F, 0.0F),
                        New PointF(Width - (Width - fogwidth) / 2.0F, 0.0F),
                        New PointF(0.0F, Height),
                        New PointF(Width, Height)
                    }, New RectangleF(ClientRectangle.X, ClientRectangle.Y, ClientRectangle.Width, ClientRectangle.Height), Nothing, WarpMode.Perspective)

                        ' Desktop-Drop-Shadow (sanft)
                        Using shadowPath = DirectCast(path.Clone(), GraphicsPath)
                            ' The shadow is a copy moved 3 px down and filled first, so the text
                            ' drawn later covers most of it.
                            Using m As Matrix = New Matrix()
                                m.Translate(0, 3)
                                shadowPath.Transform(m)
                            End Using
                            Using ombre As SolidBrush = New SolidBrush(Drawing.Color.FromArgb(70, 0, 0, 0))
                                e.Graphics.FillPath(ombre, shadowPath)
                            End Using
                        End Using
                        ' Nebel-Aqua-Glow
                        Using aquaGlow As Pen = New Pen(Drawing.Color.FromArgb(24, 0, 255, 170), 12)
                            aquaGlow.LineJoin = LineJoin.Round
                            e.Graphics.DrawPath(aquaGlow, path)
                        End Using
                        ' Zweiter Stern-Glow
                        Using sparkGlow As Pen = New Pen(Drawing.Color.FromArgb(45, 80, 255, 210), 6)
                            sparkGlow.LineJoin = LineJoin.Round
                            e.Graphics.DrawPath(sparkGlow, path)
                        End Using
                        ' Text outline, Desktop weiß
                        Using outlinePen As Pen = New Pen(Drawing.Color.FromArgb(35, 255, 255, 255), 2)
                            outlinePen.LineJoin = LineJoin.Round
                            e.Graphics.DrawPath(outlinePen, path)
                        End Using
                        ' Gradientfill: weißgrün bis grüngold, edel und dezent
                        Using fill As LinearGradientBrush = New LinearGradientBrush(New Rectangle(0, 0, Width, Height), Drawing.Color.FromArgb(255, 235, 255, 245), Drawing.Color.FromArgb(220, 150, 255, 220), LinearGradientMode.Vertical)
                            e.Graphics.FillPath(fill, path)
                        End Using
                    End If
                End Using
            End Using

            ' Desktop-Fog (oben und unten in Hintergrundfarbe)
            If m_withFog Then
                ' Background colour at alpha 220 at the top fades to 0 at mid-height, blending the
                ' receding text into the background.
                Using fogUpBrush As LinearGradientBrush = New LinearGradientBrush(New Rectangle(0, 0, Width, Math.Max(1, Height \ 2)), Drawing.Color.FromArgb(220, BackColor), Drawing.Color.FromArgb(0, BackColor), LinearGradientMode.Vertical)
                    e.Graphics.FillRectangle(fogUpBrush, New Rectangle(0, 0, Width, Height \ 2))
                End Using
            End If
            ' Always drawn: alpha 0 at mid-height rising to 90 at the bottom edge.
            Using fogDownBrush As LinearGradientBrush = New LinearGradientBrush(New Rectangle(0, Height \ 2, Width, Math.Max(1, Height \ 2)), Drawing.Color.FromArgb(0, BackColor), Drawing.Color.FromArgb(90, BackColor), LinearGradientMode.Vertical)
                e.Graphics.FillRectangle(fogDownBrush, New Rectangle(0, Height \ 2, Width, Height \ 2))
            End Using
        End Sub
#End Region

#Region "Timer-Oberfläche, Animation, Events"

        Private Sub m_Timer_Tick(sender As Object, e As EventArgs) Handles m_Timer.Tick
            ' The text moves one pixel per tick, about 33 px per second at 30 ms.
            m_scrollingOffset -= 1
            If m_scrollingOffset < -Me.ClientSize.Height Then
                ResetScrollPosition()
            End If
            Animate()
            Invalidate()
        End Sub

        Private Sub Animate()
            ' The counter drives the shooting-star spacing and the cache refresh rates below.
            frameCount += 1

            ' ---- Desktop Weltraum animieren ----
            For Each s In stars
                ' Passing the current size keeps the drift centre correct after a resize.
                s.Move(zoomFactor, SafeClientSize())
                If s.Position.X < 0 OrElse s.Position.X > Me.ClientSize.Width OrElse s.Position.Y < 0 OrElse s.Position.Y > Me.ClientSize.Height Then
                    s.Reset(rnd, SafeClientSize())
                End If
            Next

            ' Finished stars are removed before the spawn check so that they free up slots under
            ' MaxShootingStars.
            shootingStars.RemoveAll(Function(ss) ss.IsFinished)
            ' Spawning needs a free slot, more than 180 ticks since the last spawn (about 5.4 s at
            ' 30 ms), and then a 2% chance per tick.
            If shootingStars.Count < MaxShootingStars AndAlso frameCount - lastShootingStarTime > 180 AndAlso rnd.Next(0, 100) < 2 Then
                shootingStars.Add(New ShootingStar(rnd, SafeClientSize()))
                lastShootingStarTime = frameCount
            End If
            For Each ss In shootingStars
                ss.Move()
            Next

            For Each n In nebula
                n.Move(SafeClientSize())
            Next

            ' Star positions change every tick but are repainted into the cache every 3rd tick;
            ' nebulae are repainted every 30th tick.
            If frameCount Mod 3 = 0 Then UpdateStarField()
            If frameCount Mod 30 = 0 Then UpdateNebulaField()
        End Sub

        Private Sub UpdateStarField()
            If starField Is Nothing Then Return
            Using g As Graphics = Graphics.FromImage(starField)
                ' Clearing to transparent lets the background show through wherever nothing is
                ' drawn.
                g.Clear(Drawing.Color.Transparent)
                For Each s In stars
                    s.Draw(g)
                Next
            End Using
        End Sub

        Private Sub UpdateNebulaField()
            If nebulaField Is Nothing Then Return
            Using g As Graphics = Graphics.FromImage(nebulaField)
                g.Clear(Drawing.Color.Transparent)
                For Each n In nebula
                    n.Draw(g)
                Next
            End Using
        End Sub

        Public Sub Start()
            ' Start always restarts the text from below, even after Stop.
            ResetScrollPosition()
            m_Timer.Start()
        End Sub

        Public Sub [Stop]()
            ' Stopping the timer freezes scrolling and all particle motion, because both run only
            ' on ticks.
            m_Timer.Stop()
        End Sub

        Protected Overrides Sub OnResize(e As EventArgs)
            MyBase.OnResize(e)
            ' The old bitmaps are disposed before they are replaced, and the new ones are filled
            ' at once so the next paint does not show empty layers.
            If starField IsNot Nothing Then starField.Dispose()
            If nebulaField IsNot Nothing Then nebulaField.Dispose()
            starField = New Bitmap(Math.Max(1, Me.ClientSize.Width), Math.Max(1, Me.ClientSize.Height))
            nebulaField = New Bitmap(Math.Max(1, Me.ClientSize.Width), Math.Max(1, Me.ClientSize.Height))
            UpdateStarField()
            UpdateNebulaField()
            Invalidate()
        End Sub
#End Region

    End Class

End Namespace
