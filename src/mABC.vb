''' <summary>
''' Sorts text into alphabet groups for a jump bar and draws that bar. ABCGrouping_Locale holds the
''' boundary letters for English or Korean. Its shared GetGroupNoByString maps a string to a group
''' index, reading the instance stored in mCommon.ABCGroupingLocal rather than its own instance.
''' ABCTab reads the same shared letter table. It paints one evenly spaced slot per entry into a
''' PictureBox bitmap, keeps each slot's rectangle, and turns mouse positions back into slot indexes
''' for its ItemClick event.
''' </summary>
Public Class ABCGrouping_Locale

    Private GroupingLocale As GroupingLocale_enum
    Private GroupingLettersEnglish As Char() = {"A", "B", "C", "D", "E", "F", "G", "H", "I", "J", "K", "L", "M", "N", "O", "P", "Q", "R", "S", "T", "U", "V", "W", "X", "Y", "Z", "["}
    Private GroupingLettersKorean As Char() = {"가", "나", "다", "라", "마", "바", "사", "아", "자", "차", "카", "타", "파", "하", ChrW(&HD7A4)}

    Public GroupingLetters As Char()
    Public FirstGroupLetter As Char
    Public LastGroupLetterPulsOne As Char


    ''' <summary>
    ''' Blank or whitespace-only text goes to the last group, the "Etc" slot. Otherwise the
    ''' uppercased first character is placed in the half-open range between two neighbouring
    ''' boundary letters. For example, "zoo" becomes 'Z', which is at least "Z" and below "[",
    ''' giving 25. "42" is below "A", matches no range and also falls to the last group.
    ''' </summary>
    Public Shared Function GetGroupNoByString(text As String) As Integer
        If text.Trim().Length = 0 Then Return mCommon.ABCGroupingLocal.GroupingLetters.Count - 1

        Dim c As Char = text.Trim().ToUpper().Substring(0, 1)
        ' The loop stops one entry short because the last entry is only an upper bound for the
        ' range before it. It is never a group start.
        For x As Integer = 0 To mCommon.ABCGroupingLocal.GroupingLetters.Count - 2
            If c >= mCommon.ABCGroupingLocal.GroupingLetters(x) AndAlso c < mCommon.ABCGroupingLocal.GroupingLetters(x + 1) Then
                Return x
            End If
        Next

        Return mCommon.ABCGroupingLocal.GroupingLetters.Count - 1
    End Function

    Public Enum GroupingLocale_enum
        English
        Korean
    End Enum

    ''' <summary>
    ''' Setting the locale swaps in the whole letter array. The first entry becomes FirstGroupLetter
    ''' and the last entry, the upper bound, becomes LastGroupLetterPulsOne.
    ''' </summary>
    Public Property Locale() As GroupingLocale_enum
        Get
            Return GroupingLocale
        End Get
        Set(ByVal value As GroupingLocale_enum)
            GroupingLocale = value
            Select Case GroupingLocale
                Case GroupingLocale_enum.Korean
                    GroupingLetters = GroupingLettersKorean
                    FirstGroupLetter = GroupingLetters(0)
                    LastGroupLetterPulsOne = GroupingLetters(GroupingLetters.Count - 1)
                Case Else
                    GroupingLetters = GroupingLettersEnglish
                    FirstGroupLetter = GroupingLetters(0)
                    LastGroupLetterPulsOne = GroupingLetters(GroupingLetters.Count - 1)
            End Select
        End Set
    End Property

    Public Sub New()
        GroupingLetters = GroupingLettersEnglish
        Locale = GroupingLocale_enum.English
    End Sub
End Class


Public Class ABCTab

    Private Structure DrawingItemInfo_type
        Dim Index As Integer
        Dim Rect As Rectangle
        Public Sub New(ByVal itemIndex As Integer, itemRect As Rectangle)
            Me.Index = itemIndex
            Me.Rect = itemRect
        End Sub
    End Structure
    Public Delegate Sub ItemClickEventHandler(ByVal ItemNo As Integer, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event ItemClick As ItemClickEventHandler

    Private hostForm As Form
    Private picCanvas As PictureBox
    Private WithEvents cTimer As New Timer
    Private TimeOutValue As Integer = 3000

    Private bVisible As Boolean
    Private bEnabled As Boolean

    Private Const ScrollAmount As Integer = 80
    Private drawFont As New Font("Arial", 9)
    Private drawBrush As New SolidBrush(Color.WhiteSmoke)
    Private sf As New StringFormat()
    Private DrawingItemInfo As New List(Of DrawingItemInfo_type)

    Private newBitmap As Bitmap
    Private g As Graphics

    ''' <summary>
    ''' Paints every slot and records its rectangle in DrawingItemInfo, which DrawingItemHitTest
    ''' searches. A minimized form or a zero-sized box skips drawing, and the old rectangles stay in
    ''' place.
    ''' </summary>
    Private Sub DrawCanvas()
        If hostForm.WindowState = FormWindowState.Minimized Then Exit Sub

        If picCanvas.Width <= 0 Or picCanvas.Height <= 0 Then Exit Sub

        ' The bitmap is kept between draws and only rebuilt after Resize clears it; the old one
        ' that the box still shows is disposed then. The Graphics is recreated with it so drawing
        ' targets the new image.
        If newBitmap Is Nothing Then
            newBitmap = New Bitmap(picCanvas.Width, picCanvas.Height)
            If Not picCanvas.Image Is Nothing Then picCanvas.Image.Dispose()
            picCanvas.Image = newBitmap
            If Not g Is Nothing Then g.Dispose()
            g = Graphics.FromImage(picCanvas.Image)
        End If

        ' The rectangles are rebuilt on every draw, so the hit test always matches the current
        ' size and letter table.
        DrawingItemInfo.Clear()

        g.Clear(Color.Black)
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit


        sf.LineAlignment = StringAlignment.Near
        sf.Alignment = StringAlignment.Center
        sf.LineAlignment = StringAlignment.Center
        sf.Alignment = StringAlignment.Center

        Dim x As Integer
        Dim stringSize As SizeF
        Dim drawingRect As New Rectangle(0, 10, picCanvas.Width, 0)
        stringSize = g.MeasureString("Z", drawFont)

        ' Slot x is stored at list position x, so a hit-test index is also the group index.
        For x = 0 To mCommon.ABCGroupingLocal.GroupingLetters.Count - 1
            drawingRect.Y = GetItemYpos(x)
            drawingRect.Height = GetItemYpos(1)
            ' The last slot is labelled "Etc" instead of its boundary letter, matching the
            ' catch-all group from GetGroupNoByString.
            If x < mCommon.ABCGroupingLocal.GroupingLetters.Count - 1 Then
                stringSize = g.MeasureString(mCommon.ABCGroupingLocal.GroupingLetters(x), drawFont)
                g.DrawString(mCommon.ABCGroupingLocal.GroupingLetters(x), drawFont, drawBrush, drawingRect, sf)
            Else
                stringSize = g.MeasureString("Etc", drawFont)
                g.DrawString("Etc", drawFont, drawBrush, drawingRect, sf)
            End If
            DrawingItemInfo.Add(New DrawingItemInfo_type(x, drawingRect))
        Next

        picCanvas.Refresh()
    End Sub

    ''' <summary>
    ''' Splits the box height evenly across all entries. For example, a height of 270 with 27
    ''' English entries gives 10 per slot, so index 3 starts at 30. The Double product is rounded
    ''' when it is returned as an Integer.
    ''' </summary>
    Private Function GetItemYpos(ByVal itemIndex As Integer) As Integer
        Dim slotHeight As Double = picCanvas.Height / mCommon.ABCGroupingLocal.GroupingLetters.Count
        Return slotHeight * itemIndex
    End Function

    ''' <summary>
    ''' Turns a slot's top into host-form coordinates by adding the box's top and a fixed 10-pixel
    ''' offset. For example, slot 3 in a box at Y 50 gives Y 90.
    ''' </summary>
    Public Function GetItemFormLocation(ByVal itemIndex As Integer) As Point
        Dim y As Integer
        y = GetItemYpos(itemIndex) + picCanvas.Location.Y
        y += 10
        Return New Point(picCanvas.Location.X, y)
    End Function

    Public Sub Resize()
        If hostForm.WindowState = FormWindowState.Minimized Then Exit Sub

        ' Clearing the bitmap makes DrawCanvas allocate one at the new box size.
        newBitmap = Nothing
        DrawCanvas()
    End Sub

    Public Sub Refresh()
        If hostForm.WindowState = FormWindowState.Minimized Then Exit Sub

        DrawCanvas()
    End Sub

    Public Property Visible As Boolean
        Get
            Return bVisible
        End Get
        Set(ByVal value As Boolean)
            bVisible = value
            picCanvas.Visible = value
        End Set
    End Property

    Public Property Enabled() As Boolean
        Get
            Return bEnabled
        End Get
        Set(ByVal value As Boolean)
            bEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' Does nothing until Enabled is set True. bEnabled starts False, so clicks are ignored by
    ''' default.
    ''' </summary>
    Public Sub DecodeMousePos(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If Not bEnabled Then Exit Sub
        Dim r As Integer = DrawingItemHitTest(e.X, e.Y)
        If r >= 0 Then
            RaiseEvent ItemClick(r, e)
        End If
    End Sub

    Private Function DrawingItemHitTest(ByVal X As Integer, ByVal Y As Integer) As Integer
        ' The timer is restarted on every hit test.
        cTimer.Stop()
        cTimer.Start()
        Dim itemIndex As Integer
        Dim di As DrawingItemInfo_type
        ' The first rectangle that contains the point wins. A point outside all slots returns -1,
        ' and no event is raised.
        For itemIndex = 0 To DrawingItemInfo.Count - 1
            di = DrawingItemInfo(itemIndex)
            If di.Rect.Contains(X, Y) Then
                Return itemIndex
            End If
        Next
        Return -1
    End Function

    Private Sub cTimer_Tick(sender As Object, e As EventArgs) Handles cTimer.Tick
    End Sub

    Public Sub New(ByRef ownerForm As Form, picBox As PictureBox)
        hostForm = ownerForm
        picCanvas = picBox
        ' The bar starts hidden but is painted once, so its bitmap is ready when Visible is set
        ' True.
        Visible = False
        DrawCanvas()
    End Sub
End Class
