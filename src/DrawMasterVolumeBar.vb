''' <summary>
''' Renders a segmented volume meter into a bitmap that becomes the given picture box's image, and
''' keeps a volume level clamped to 0–1. The constructor sizes the segment count from the box width,
''' creates the bitmap and its Graphics, and draws once. Each change of the stored value through
''' Volume redraws and raises ValueChaged. Draw reuses the shared Graphics, which a drawing failure
''' or Close disposes, after which Draw returns early. HitTest and isVolumeUpPosition let the host
''' map mouse positions onto the bar.
''' </summary>
Public Class DrawMasterVolumeBar
    Private HostForm As System.Windows.Forms.Form
    Private picCanvas As System.Windows.Forms.PictureBox
    Event ValueChaged(ByVal Value As Single)
    Dim newBitmap As System.Drawing.Bitmap
    Dim g As System.Drawing.Graphics
    Dim VolumeValue As Single
    Dim CanvasRectangle As System.Drawing.Rectangle
    ''' <summary>
    ''' Left and upper margins offset each segment, the bottom margin is taken off its height twice,
    ''' and left plus right shrink the width used to count segments.
    ''' </summary>
    Public Const LeftMargin = 10
    Public Const RightMargin = 10
    Public Const UpperMargin = 5
    Public Const BottomMargin = 5

    ''' <summary>
    ''' One segment's pitch; with a painted width of 4 this leaves a 1-pixel gap between segments.
    ''' </summary>
    Dim OneVolumeWidth As Integer = 5
    Dim OneVolueDrawingAreaWidth As Integer = 4
    Dim VolumeDisplayCount As Single = 10

    ''' <summary>
    ''' These starting values assume 10 segments; the constructor recomputes both and makes
    ''' LargeChange three small steps.
    ''' </summary>
    Public SmallChange As Single = 1 / VolumeDisplayCount
    Public LargeChange As Single = SmallChange * 2

    ''' <summary>
    ''' CanvasRectangle carries the picture box location, so X and Y are in the coordinates of the
    ''' box's container.
    ''' </summary>
    Public Function HitTest(ByVal X As Integer, ByVal Y As Integer) As Boolean
        Return CanvasRectangle.Contains(X, Y)
    End Function
    Public Function isVolumeUpPosition(ByVal X As Integer) As Boolean

        ' X is taken as a fraction of the whole canvas width, margins ignored: width 120 and X 60
        ' give 0.5, so a volume of 0.3 returns True.
        Dim NowDrag As Single = X / CanvasRectangle.Width
        If NowDrag > Volume Then
            Return True
        Else
            Return False
        End If

    End Function

    Private Function 구간별_볼륨바_색상브러쉬(ByVal Volume As Single) As System.Drawing.Brush
        ' The gradient runs from YellowGreen to Red over a square the width of the canvas, with an
        ' angle in degrees equal to the given fraction times that width.
        Return New System.Drawing.Drawing2D.LinearGradientBrush(
        New System.Drawing.Rectangle(0, 0, CanvasRectangle.Width, CanvasRectangle.Width),
        System.Drawing.Color.YellowGreen, System.Drawing.Color.Red,
        Volume * CanvasRectangle.Width, False)
    End Function
    Private bEnable As Boolean = True
    Public Sub Draw()
        If Me.Enable = False Then Exit Sub
        If HostForm.WindowState = FormWindowState.Minimized Then Exit Sub
        If picCanvas.Width <= 0 Or picCanvas.Height <= 0 Then Exit Sub

        ' g is Nothing when Graphics.FromImage failed in the constructor or a drawing call failed.
        If g Is Nothing Then Exit Sub
        Dim r As Rectangle         'DisplayRectangle
        ' Segment i starts at x = 10 + (i-1)*5, and segments up to Truncate(volume*count) are lit:
        ' 20 segments at volume 0.37 light 7 and leave 13 light gray.
        For i As Integer = 1 To VolumeDisplayCount
            r = New Rectangle((i - 1) * OneVolumeWidth, 0, OneVolueDrawingAreaWidth, CanvasRectangle.Height)
            r.X += LeftMargin
            r.Y += UpperMargin
            r.Height -= BottomMargin * 2
            Dim Display As Boolean = True
            If Volume = 0 Then Display = False

            If i > Math.Truncate(VolumeValue * VolumeDisplayCount) Then
                Display = False
            End If
            Try
                If Display Then
                    Using b = 구간별_볼륨바_색상브러쉬(i / VolumeDisplayCount)
                        g.FillRectangle(b, r)
                    End Using
                Else
                    g.FillRectangle(Brushes.LightGray, r)
                End If
            Catch ex As Exception
                Debug.Print("Volume Drawing GDI Error:" + ex.Message)
                ' Dropping the Graphics and bitmap makes each later Draw return at the Nothing
                ' check.
                If g IsNot Nothing Then
                    g.Dispose()
                    g = Nothing
                End If
                newBitmap = Nothing
                Exit For
            End Try
        Next

    End Sub
    Public Property Volume As Single
        Get
            Return VolumeValue
        End Get
        Set(value As Single)
            Dim preValue As Single = VolumeValue
            VolumeValue = value
            If VolumeValue < 0 Then VolumeValue = 0
            ' Anything above 0.99 snaps to full, so 0.995 becomes 1.
            If VolumeValue > 0.99 Then VolumeValue = 1


            ' Redraw and event happen only when the clamped value differs from the previous one.
            If VolumeValue <> preValue Then
                Draw()
                RaiseEvent ValueChaged(VolumeValue)
            End If
        End Set
    End Property
    Public Property Enable
        Get
            Return bEnable
        End Get
        Set(value)
            bEnable = value
            ' Disabling also hides the picture box.
            Me.picCanvas.Visible = value
        End Set
    End Property
    Public Sub New(ByRef ownerForm As System.Windows.Forms.Form, ByVal picBox As System.Windows.Forms.PictureBox)


        HostForm = ownerForm
        picCanvas = picBox

        CanvasRectangle = New System.Drawing.Rectangle(picBox.Location, picBox.Size)

        ' A 120-pixel-wide box gives (120-20)\5 = 20 segments, SmallChange 0.05 and LargeChange
        ' 0.15.
        VolumeDisplayCount = (CanvasRectangle.Width - LeftMargin - RightMargin) \ OneVolumeWidth
        SmallChange = 1 / VolumeDisplayCount
        LargeChange = SmallChange * 3

        If newBitmap Is Nothing Then
            newBitmap = New Bitmap(CanvasRectangle.Width, CanvasRectangle.Height)
            picCanvas.Image = newBitmap
            Try
                If g IsNot Nothing Then
                    g.Dispose()
                End If
                ' If this fails, the constructor returns with g still Nothing and skips the first
                ' Draw.
                g = Graphics.FromImage(picCanvas.Image)

            Catch ex As Exception
                Debug.Print("Volume Drawing GDI Error:" + ex.Message)
                Exit Sub
            End Try
        End If
        g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.Default
        Draw()
    End Sub

    Public Sub Close()
        ' After this, Draw exits early because g is Nothing.
        If newBitmap IsNot Nothing Then
            newBitmap.Dispose()
            newBitmap = Nothing
        End If
        If g IsNot Nothing Then
            g.Dispose()
            g = Nothing
        End If
    End Sub

End Class
